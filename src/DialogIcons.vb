Namespace Global.ElroDor.Custom
Public Class DialogIcons
#Region "Variables"
    ''' <summary>
    ''' The framework's own dialog icons, so they load under Mono too.
    ''' </summary>
    Public Shared Information As Bitmap = SystemIcons.Information.ToBitmap
    Public Shared Crital As Bitmap = SystemIcons.Error.ToBitmap
    Public Shared Alarm As Bitmap = SystemIcons.Warning.ToBitmap
    Public Shared Question As Bitmap = SystemIcons.Question.ToBitmap
#End Region
End Class
End Namespace
