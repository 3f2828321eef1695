Namespace Global.ElroDor.Custom.Forms
Public Class Fshx
    Inherits ElroDor.Fixed.Forms.HyperAero
#Region "Variables"
    Public P1 As New PictureBox With {.Size = New Size(32, 32), .SizeMode = PictureBoxSizeMode.Zoom}
    Public L1 As New Label With {.AutoSize = True}
    ''' <summary>
    ''' Closes the tip when it ticks; started when the tip shows.
    ''' </summary>
    Public WithEvents TEnd As New Timer
    ''' <summary>
    ''' The top that the tip stands at once shown.
    ''' </summary>
    Public RealTop As Integer
#End Region
#Region "Properties"
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property
#End Region
#Region "New Only Vars"
    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.Manual
        TopMost = True
        ShowInTaskbar = False
        Controls.Add(P1)
        Controls.Add(L1)
    End Sub
#End Region
#Region "Subs & Functions"
    ''' <summary>
    ''' Sizes the tip to the icon and the text beside it.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        P1.Location = New Point(8, 8)
        L1.Location = New Point(If(P1.Image Is Nothing, 8, P1.Right + 8), 8)
        ClientSize = New Size(L1.Right + 8, Math.Max(P1.Bottom, L1.Bottom) + 8)
        ' Right to left, where the OS does not mirror the form (WS_EX_LAYOUTRTL), the tip does.
        If RightToLeft = RightToLeft.Yes AndAlso (CreateParams.ExStyle And &H400000) = 0 Then
            P1.Left = ClientSize.Width - P1.Right
            L1.Left = ClientSize.Width - L1.Right
        End If
    End Sub
    Protected Overrides Sub OnShown(e As EventArgs)
        Top = RealTop
        TEnd.Start()
        MyBase.OnShown(e)
    End Sub
    Private Sub TEnd_Tick(sender As Object, e As EventArgs) Handles TEnd.Tick
        TEnd.Stop()
        Close()
    End Sub
#End Region
End Class
End Namespace
