' Shows a hover popup for registered controls, drawing it with a custom fading window when
' AeroEnabled is True and with a standard WinForms ToolTip otherwise. SetToolTip hooks each
' control's MouseEnter and MouseLeave and stores its text under the control's Name. MouseEnter
' arms DelayTimer, whose Tick builds a fresh Fshx, copies every setting onto it through Update,
' places it under the cursor and shows it. MouseLeave closes the window and resets the timer,
' while RealClosing re-arms the timer with RehowDelay unless the close came from leaving. DWM
' holds native declarations for dwmapi and UxTheme.
Imports System.Drawing
Imports System.Drawing.Image
Imports ElroDor.Custom.Forms
Imports System.Windows.Forms
Imports ElroDor.Custom
Imports ElroDor.Custom.DialogIcons
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Namespace AeroToolTip
Public Class AeroToolTip
#Region "Variables"
    ''' <summary>
    ''' These shared bitmaps are read once from DialogIcons, and GetImage hands out these same
    ''' instances to every AeroToolTip.
    ''' </summary>
    Public Shared Information As Bitmap = DialogIcons.Information
    Public Shared Crital As Bitmap = DialogIcons.Crital
    Public Shared Alarm As Bitmap = DialogIcons.Alarm
    Public Shared Question As Bitmap = DialogIcons.Question
    ''' <summary>
    ''' Every DelayTimer tick replaces this with a new instance, and because the field is WithEvents
    ''' the RealClosing handler moves to whichever instance is current.
    ''' </summary>
    Private WithEvents Fsh As New Fshx
    Public Enum ImageMode
        None = 0
        Information = 1
        Question = 2
        Alarm = 3
        Crital = 4
        CustomImage = 5
    End Enum
#End Region
#Region "Properties"
#Region "Inherited Propertes"
    Protected Property FrmHyperAero As ElroDor.Fixed.Forms.HyperAero
        Get
            Return Fsh
        End Get
        Set(value As ElroDor.Fixed.Forms.HyperAero)
            Fsh = value
        End Set
    End Property
    <Category("Sound"), Description("A sound for playing on start.")>
    Public Property CustomSound As IO.Stream
        Get
            Return _CustomSound
        End Get
        Set(value As IO.Stream)
            _CustomSound = value
        End Set
    End Property
    Private _CustomSound As IO.Stream
    <Category("Sound"), Description("Location of a sound for playing on start."), DefaultValue("")>
    Public Property CustomSoundLocation As String
        Get
            Return _CustomSoundLocation
        End Get
        Set(value As String)
            _CustomSoundLocation = value
        End Set
    End Property
    Private _CustomSoundLocation As String
    ''' <summary>
    ''' Field initializers run in declaration order, so Fsh already exists here, and this default
    ''' and the others below are read from that first Fshx instance.
    ''' </summary>
    Dim speedv As Integer = FrmHyperAero.SpeedOfFade
    <Category("Animation"), Bindable(False), Browsable(True), DesignOnly(False), [ReadOnly](False), DefaultValue(80), Description("The speed of fade.")>
    Public Property SpeedOfFade As Integer
        Get
            Return speedv
        End Get
        Set(value As Integer)
            ' Values of 100 or more are stored as 99, so 150 becomes 99, while lower values,
            ' negatives included, are kept unchanged.
            If value >= 100 Then
                value = 99
            End If
            speedv = value
        End Set
    End Property
    <Category("Animation"), Bindable(False), Browsable(True), DesignOnly(False), [ReadOnly](False), Description("Window's opacity before Fade Animation."), DefaultValue(GetType(Double), "0")>
    Protected Property BeforeFadeOpacity As Double = FrmHyperAero.BeforeFadeOpacity
    <Category("Animation"), Bindable(False), Browsable(True), DesignOnly(False), [ReadOnly](False), Description("Window's opacity after Animation finish."), DefaultValue(GetType(Double), "1")>
    Protected Property RealOpacity As Double = FrmHyperAero.RealOpacity
    <Category("Sound"), Description("Mode of a sound that played on start."), DefaultValue(GetType(ElroDor.Fixed.Forms.HyperAero.SoundMode), "InformationSound")>
    Public Property StartSoundMode As ElroDor.Fixed.Forms.HyperAero.SoundMode = FrmHyperAero.StartSoundMode
    <Category("Animation"), Description("Value to add to Opacity (Speed Of Fade 2)"), DefaultValue(GetType(Double), "0.04")>
    Public Property SpeedOfFade2 As Double = FrmHyperAero.SpeedOfFade2
    <Category("Animation"), Description("Value to remove from Opacity (Speed Of End Fade)"), DefaultValue(GetType(Double), "0.2")>
    Public Property SpeedOfEndFade As Double = FrmHyperAero.SpeedOfEndFade
#End Region
#Region "Aero Glass"
    <Category("Aero"), Description("Is Aero Glass Enabled?"), DefaultValue(True)>
    Public Property AeroEnabled As Boolean = True
    <Category("Aero"), Description("Sets Labels Glow Value."), DefaultValue(9)>
    Public Property GlowValue As Integer = FrmHyperAero.GlowValue
#End Region
#Region "Alerts"
    Private rtlv As Boolean
    <Bindable(False), Browsable(True), DesignOnly(False), [ReadOnly](False), DefaultValue(False), Category("Appearance"), Description("Is show text right to left?")>
    Public Property RightToLeft As Boolean
        Get
            Return rtlv
        End Get
        Set(value As Boolean)
            rtlv = value
        End Set
    End Property
    Private backColorv As Color = FrmHyperAero.BackColor
    <Bindable(False), Browsable(True), DesignOnly(False), [ReadOnly](False), DefaultValue(GetType(Color), "control"), Category("Appearance"), Description("Set the backgroundimage to nothing and set backColor to have solid background.")>
    Public Property BackColor As Color
        Get
            Return backColorv
        End Get
        Set(value As Color)
            backColorv = value
        End Set
    End Property
    Private foreColorv As Color = FrmHyperAero.ForeColor
    <Bindable(False), Browsable(True), DesignOnly(False), [ReadOnly](False), DefaultValue(GetType(Color), "white"), Category("Appearance"), Description("The color of the text.")>
    Public Property ForeColor As Color
        Get
            Return foreColorv
        End Get
        Set(value As Color)
            foreColorv = value
        End Set
    End Property
#End Region
#End Region
#Region "Subs & Functions"
    ''' <summary>
    ''' Pushes every stored setting onto the current Fsh. It must run after Fsh is recreated in the
    ''' tick handler, because a new instance starts with its own defaults. RightToLeft sets both
    ''' RightToLeftLayout and the RightToLeft enum value.
    ''' </summary>
    Protected Overridable Sub Update()
        FrmHyperAero.RealOpacity = RealOpacity
        FrmHyperAero.BeforeFadeOpacity = BeforeFadeOpacity
        FrmHyperAero.SpeedOfEndFade = SpeedOfEndFade
        FrmHyperAero.SpeedOfFade = SpeedOfFade
        FrmHyperAero.SpeedOfFade2 = SpeedOfFade2
        FrmHyperAero.CustomSound = CustomSound
        FrmHyperAero.CustomSoundLocation = CustomSoundLocation
        FrmHyperAero.StartSoundMode = StartSoundMode
        FrmHyperAero.RightToLeftLayout = RightToLeft
        If RightToLeft Then
            Fsh.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Else
            Fsh.RightToLeft = System.Windows.Forms.RightToLeft.No
        End If
        FrmHyperAero.BackColor = BackColor
        FrmHyperAero.ForeColor = ForeColor
        FrmHyperAero.GlowValue = GlowValue
        FrmHyperAero.AeroEnabled = AeroEnabled
    End Sub
    ''' <summary>
    ''' CustomImage and None both give Nothing, because the tick handler supplies CustomImage
    ''' itself. Any integer cast to ImageMode outside 0 to 5 throws ArgumentException.
    ''' </summary>
    Public Shared Function GetImage(Mode As ImageMode) As Bitmap
        Select Case Mode
            Case ImageMode.Information
                Return Information
            Case ImageMode.Question
                Return Question
            Case ImageMode.Alarm
                Return Alarm
            Case ImageMode.Crital
                Return Crital
            Case ImageMode.CustomImage, ImageMode.None
                Return Nothing
            Case Else
                Throw New ArgumentException("The Mode is N/A.", "Mode")
        End Select
    End Function
#End Region
#Region "New Only Vars"
    ''' <summary>
    ''' The body runs after all field initializers, so DelayTimer already exists. The timer starts
    ''' disabled with ShowDelay as its interval (500 by default), and RightToLeft copies the first
    ''' form's setting.
    ''' </summary>
    Public Sub New()
        DelayTimer.Enabled = False
        DelayTimer.Interval = ShowDelay
        If FrmHyperAero.RightToLeft = System.Windows.Forms.RightToLeft.Yes Then
            RightToLeft = True
        Else
            RightToLeft = False
        End If
    End Sub
    Private WithEvents DelayTimer As New Timer
#End Region
#Region "Added By Me"
#Region "Properties"
    ''' <summary>
    ''' This one value serves as the popup window's caption and as OldToolTip's title.
    ''' </summary>
    Property Title As String = System.Windows.Forms.Application.CompanyName

    <Category("Delay"), DefaultValue(5000), Description("Time of delay to hide ToolTip.")>
    Public Property EndDelay As Integer = 5000
    Public Property RehowDelay As Integer = 250
    Public Property Image As ImageMode = ImageMode.None
    '
    ' Summary:
    '     Gets or sets the image that the Image component displays.
    '
    ' Returns:
    '     An System.Drawing.Image that represents the image displayed by the Image component.
    Public Property CustomImage As Bitmap
    '
    ' Summary:
    '     Gets or sets the font of the text displayed by the control.
    '
    ' Returns:
    '     The font to apply to the text displayed by the control. The default is the value
    '     of the System.Windows.Forms.Control.DefaultFont property.
    Public Property Font As Font = FrmHyperAero.Font
    ''' <summary>
    ''' Setting this recomputes the other delays: 500 gives ShowDelay 500, EndDelay 5000 and
    ''' RehowDelay 250. The halving yields a Double that is rounded to even on assignment, so 3
    ''' gives 2 and 5 gives 2.
    ''' </summary>
    Property AutomaticDelay As Integer
        Get
            Return AutomaticDelayv
        End Get
        Set(value As Integer)
            AutomaticDelayv = value
            ShowDelay = value
            EndDelay = value * 10
            RehowDelay = value / 2
        End Set
    End Property
    Private AutomaticDelayv As Integer = 500, ShowDelayv As Integer = 500
    ''' <summary>
    ''' Writing the timer interval here makes a change apply to the next wait.
    ''' </summary>
    Property ShowDelay As Integer
        Get
            Return ShowDelayv
        End Get
        Set(value As Integer)
            ShowDelayv = value
            DelayTimer.Interval = value
        End Set
    End Property
#End Region
    '
    ' Summary:
    '     Associates the Alert to a control already placed on a form.
    '
    ' Parameters:
    '   Control:
    '     A System.Windows.Forms.Control object to which the Alert will be associated
    '
    '   Text:
    '     A string containing the description of the Alert.
    Public Sub SetToolTip(Control As Windows.Forms.Control, Text As String)
        ' Texts are keyed by Control.Name, so two controls with the same name share one entry and
        ' the last call wins.
        AddHandler Control.MouseEnter, AddressOf Controls_MouseEnter
        AddHandler Control.MouseLeave, AddressOf Controls_MouseLeave
        ToolTips.Item(Control.Name) = Text
    End Sub
    ''' <summary>
    ''' The leave handler ignores its sender, so passing Me just closes the popup window or clears
    ''' every OldToolTip entry.
    ''' </summary>
    Public Sub HideAll()
        Controls_MouseLeave(Me, New EventArgs)
    End Sub
    ''' <summary>
    ''' The MouseLeave handler stays attached unless CompleteRemove is True, so a popup that is
    ''' still open can close when the pointer leaves.
    ''' </summary>
    Public Sub RemoveToolTip(Control As Windows.Forms.Control, Optional CompleteRemove As Boolean = False)
        RemoveHandler Control.MouseEnter, AddressOf Controls_MouseEnter
        If CompleteRemove Then
            RemoveHandler Control.MouseLeave, AddressOf Controls_MouseLeave
        End If
        ToolTips.Remove(Control.Name)
    End Sub
    ''' <summary>
    ''' On the Aero path this only arms the timer, and the tick later reads CurrentName, set at the
    ''' end here, to find the text. On the fallback path the standard ToolTip is refreshed and given
    ''' the text, and it applies its own delays. The name lookups are late-bound.
    ''' </summary>
    Private Sub Controls_MouseEnter(sender As Object, e As System.EventArgs)
        If AeroEnabled Then
            DelayTimer.Enabled = True
        Else
            UpdateOldToolTip()
            OldToolTip.SetToolTip(sender, ToolTips.Item(sender.name))
        End If
        CurrentName = sender.name
    End Sub
    Private Sub Controls_MouseLeave(sender As Object, e As System.EventArgs)
        If AeroEnabled Then
            If Fsh.Visible Then
                ' The flag marks this close as caused by leaving, so RealClosing will not re-arm
                ' the timer for a reshow.
                IsLeaved = True
            End If
            Fsh.Close()
            DelayTimer.Enabled = False
            ' Restores the interval, because RealClosing may have switched it to RehowDelay.
            DelayTimer.Interval = ShowDelay
        Else
            OldToolTip.RemoveAll()
        End If
    End Sub
    Private Sub UpdateOldToolTip()
        OldToolTip.ForeColor = ForeColor
        OldToolTip.BackColor = BackColor
        OldToolTip.ReshowDelay = RehowDelay
        OldToolTip.AutoPopDelay = EndDelay
        OldToolTip.InitialDelay = ShowDelay
        OldToolTip.ToolTipTitle = Title
    End Sub

    Private Sub DelayTimer_Tick(sender As Object, e As System.EventArgs) Handles DelayTimer.Tick
        ' A missing key returns Nothing, which equals "" in Visual Basic, so unknown and empty
        ' texts both exit here. The timer stays enabled and keeps ticking until the pointer
        ' leaves.
        If ToolTips.Item(CurrentName) = "" Then
            Exit Sub
        End If
        Fsh = New Fshx
        Update()
        Fsh.Font = Font
        ' The window opens 20 pixels below the cursor, in screen coordinates.
        Fsh.Location = New Point(Control.MousePosition.X, Control.MousePosition.Y + 20)
        Fsh.RealTop = Fsh.Top
        Fsh.L1.Text = ToolTips.Item(CurrentName)
        Fsh.Text = Title
        Fsh.TEnd.Interval = EndDelay
        If Image <> ImageMode.CustomImage Then
            ' Any mode other than CustomImage goes through GetImage, so None leaves the picture
            ' empty.
            Fsh.P1.Image = GetImage(Image)
        Else
            Fsh.P1.Image = CustomImage
        End If
        Fsh.Show()
        ' Disabling the timer after Show means one hover produces one window, until RealClosing or
        ' another MouseEnter arms it again.
        DelayTimer.Enabled = False
    End Sub
    Dim IsLeaved As Boolean
    ''' <summary>
    ''' When the window closes while the pointer is still over the control, the timer restarts with
    ''' RehowDelay so the popup reappears. After a leave the flag is cleared and nothing reopens.
    ''' </summary>
    Private Sub Fsh_RealClosing(Sender As Object, ByRef e As System.Windows.Forms.FormClosingEventArgs) Handles Fsh.RealClosing
        If IsLeaved Then
            IsLeaved = False
        Else
            DelayTimer.Interval = RehowDelay
            DelayTimer.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' This collection maps control names to popup texts; SetToolTip fills it and RemoveToolTip
    ''' deletes from it.
    ''' </summary>
    Dim ToolTips As New Specialized.NameValueCollection
    ''' <summary>
    ''' This holds the name of the control last entered, which the tick handler uses as its lookup
    ''' key.
    ''' </summary>
    Dim CurrentName As String
#End Region
    ''' <summary>
    ''' This standard ToolTip is used only when AeroEnabled is False and is configured by
    ''' UpdateOldToolTip before each use.
    ''' </summary>
    Dim OldToolTip As New ToolTip
End Class
End Namespace
''' <summary>
''' These are native declarations for extending the DWM frame, checking composition and setting
''' window theme attributes.
''' </summary>
Class DWM
    ''' <summary>
    ''' The WTNCA values are distinct bits that are meant to be combined with Or in WTA_OPTIONS.
    ''' </summary>
    Public Shared WTNCA_NODRAWCAPTION As UInteger = 1
    Public Shared WTNCA_NODRAWICON As UInteger = 2
    Public Shared WTNCA_NOSYSMENU As UInteger = 4
    Public Shared WTNCA_NOMIRRORHELP As UInteger = 8

    Public Enum WindowThemeAttributeType
        WTA_NONCLIENT = 1
    End Enum

    ''' <summary>
    ''' Sequential layout keeps the four fields in the order the native MARGINS structure expects.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure MARGINS
        Public Left As Integer
        Public Right As Integer
        Public Top As Integer
        Public Bottom As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure WTA_OPTIONS
        ''' <summary>
        ''' Flags carries the bit values to apply, and Mask selects which of those bits the call
        ''' changes.
        ''' </summary>
        Public Flags As UInteger
        Public Mask As UInteger
    End Structure

    ''' <summary>
    ''' With PreserveSig set to False, a failing HRESULT is raised as an exception. For
    ''' DwmIsCompositionEnabled, the native out BOOL becomes the return value.
    ''' </summary>
    <DllImport("dwmapi.dll", PreserveSig:=False)> _
    Public Shared Sub DwmExtendFrameIntoClientArea(ByVal hWnd As IntPtr, ByRef Margins As MARGINS)
    End Sub

    <DllImport("dwmapi.dll", PreserveSig:=False)> _
    Public Shared Function DwmIsCompositionEnabled() As Boolean
    End Function
    ''' <summary>
    ''' The size argument is the byte size of WTA_OPTIONS, which is two UInteger fields or 8 bytes,
    ''' usually taken from Marshal.SizeOf.
    ''' </summary>
    Public Declare Function SetWindowThemeAttribute Lib "UxTheme.dll" (ByVal hWnd As IntPtr, ByVal wtype As WindowThemeAttributeType, ByRef attributes As WTA_OPTIONS, ByVal size As UInteger) As Integer

End Class
