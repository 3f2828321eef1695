Namespace Global.ElroDor.Fixed.Forms
''' <summary>
''' A form that fades in when it loads and can play a start sound. It extends DWM glass over its
''' client area and draws its labels over a dark glow. A user close is held back until a fade out
''' has finished.
''' </summary>
Public Class HyperAero
    Inherits Form
#Region "Variables"
    Public Enum SoundMode
        None = 0
        InformationSound = 1
        CustomSound = 2
    End Enum
    ''' <summary>
    ''' Raised once a close, when the fade out has ended and the form really closes.
    ''' </summary>
    Public Event RealClosing(Sender As Object, ByRef e As FormClosingEventArgs)
    ''' <summary>
    ''' Both timers tick every 100 - SpeedOfFade ms, so the default 80 gives one tick every 20 ms.
    ''' Fade raises the opacity after load, and EndFade lowers it after a user close.
    ''' </summary>
    Private WithEvents Fade As New Timer, EndFade As New Timer
    ''' <summary>
    ''' Set only by EndFade_Tick once the opacity reaches 0, so the Close it calls next passes
    ''' through OnFormClosing instead of being cancelled again.
    ''' </summary>
    Dim RealClose As Boolean
#End Region
#Region "Properties"
    Public Property SpeedOfFade As Integer = 80
    Public Property BeforeFadeOpacity As Double = 0
    Public Property RealOpacity As Double = 1
    Public Property StartSoundMode As SoundMode = SoundMode.InformationSound
    ''' <summary>
    ''' Added to Opacity on each Fade tick. From 0 to 1 at 0.04 this takes 25 ticks, which is about
    ''' half a second at 20 ms per tick.
    ''' </summary>
    Public Property SpeedOfFade2 As Double = 0.04
    ''' <summary>
    ''' Taken from Opacity on each EndFade tick. At 0.2 a fully opaque form reaches 0 in five ticks.
    ''' </summary>
    Public Property SpeedOfEndFade As Double = 0.2
    Public Property GlowValue As Integer = 9
    Public Property AeroEnabled As Boolean = True
    Public Property CustomSound As IO.Stream
    Public Property CustomSoundLocation As String
#End Region
#Region "New Only Vars"
    Public Sub New()
        ForeColor = Color.White
    End Sub
#End Region
#Region "Subs & Functions"
    Protected Overrides Sub OnLoad(e As EventArgs)
        If AeroEnabled Then
            Try
                If ElroDor.Tools.DWM.DwmIsCompositionEnabled Then
                    ' Margins of -1 on every side extend the glass frame across the whole client
                    ' area.
                    Dim Margins As New ElroDor.Tools.DWM.MARGINS With {.Left = -1, .Right = -1, .Top = -1, .Bottom = -1}
                    ElroDor.Tools.DWM.DwmExtendFrameIntoClientArea(Handle, Margins)
                    Dim Options As New ElroDor.Tools.DWM.WTA_OPTIONS
                    Options.Flags = ElroDor.Tools.DWM.WTNCA_NODRAWCAPTION Or ElroDor.Tools.DWM.WTNCA_NODRAWICON Or ElroDor.Tools.DWM.WTNCA_NOSYSMENU
                    Options.Mask = Options.Flags
                    ' Mask names the flags that apply, so caption text, icon and system menu are
                    ' all hidden from the non-client area.
                    ElroDor.Tools.DWM.SetWindowThemeAttribute(Handle, ElroDor.Tools.DWM.WindowThemeAttributeType.WTA_NONCLIENT, Options, 8)
                End If
            Catch ex As DllNotFoundException
                ' No DWM on this OS: the form stays plain.
            End Try
            ' Room for the glow around the labels' text.
            For Each L As Label In Controls.OfType(Of Label)()
                L.Padding = New Padding(GlowValue)
            Next
        End If
        ' Set before the form is first shown, so it appears at BeforeFadeOpacity, and Fade then
        ' raises it toward RealOpacity.
        Opacity = BeforeFadeOpacity
        Fade.Interval = 100 - SpeedOfFade
        Fade.Start()
        Select Case StartSoundMode
            Case SoundMode.InformationSound
                Media.SystemSounds.Asterisk.Play()
            Case SoundMode.CustomSound
                ' A stream takes precedence over CustomSoundLocation. Rewinding it lets the same
                ' stream play in full again, even after an earlier read left it at its end.
                If CustomSound IsNot Nothing Then
                    CustomSound.Position = 0
                    Call New Media.SoundPlayer(CustomSound).Play()
                Else
                    Call New Media.SoundPlayer(CustomSoundLocation).Play()
                End If
        End Select
        MyBase.OnLoad(e)
    End Sub
    Private Sub Fade_Tick(sender As Object, e As EventArgs) Handles Fade.Tick
        ' The last step is clamped so the opacity lands exactly on RealOpacity. From 0.2 with
        ' steps of 0.1 toward 0.6, this gives 0.3, 0.4, 0.5 and then 0.6, and Fade stops.
        If Opacity + SpeedOfFade2 >= RealOpacity Then
            Opacity = RealOpacity
            Fade.Stop()
        Else
            Opacity += SpeedOfFade2
        End If
    End Sub
    ''' <summary>
    ''' A close is held back while EndFade takes the opacity to 0; then the form closes for real.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Second pass, after the fade out: RealClosing is raised and the close goes ahead.
        If RealClose Then
            RaiseEvent RealClosing(Me, e)
        ElseIf e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            ' Stopped so that an unfinished fade in cannot raise the opacity while EndFade lowers
            ' it.
            Fade.Stop()
            EndFade.Interval = 100 - SpeedOfFade
            EndFade.Start()
        End If
        MyBase.OnFormClosing(e)
    End Sub
    Private Sub EndFade_Tick(sender As Object, e As EventArgs) Handles EndFade.Tick
        ' From 0.6 at 0.3, the first tick gives 0.3. On the next tick 0.3 - 0.3 is not above 0, so
        ' the opacity is set to 0 and the form closes.
        If Opacity - SpeedOfEndFade > 0 Then
            Opacity -= SpeedOfEndFade
        Else
            EndFade.Stop()
            Opacity = 0
            RealClose = True
            ' Re-enters OnFormClosing, this time with RealClose set.
            Close()
        End If
    End Sub
    Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
        If TypeOf e.Control Is Label Then
            ' Only labels added directly to this form get the glow painting; labels inside child
            ' containers are not hooked.
            AddHandler e.Control.Paint, AddressOf Label_Paint
        End If
        MyBase.OnControlAdded(e)
    End Sub
    ''' <summary>
    ''' Draws a label's text again over a dark glow GlowValue px wide.
    ''' </summary>
    Private Sub Label_Paint(sender As Object, e As PaintEventArgs)
        ' With Aero off or no glow width, the label's own drawing is left as it is.
        If Not AeroEnabled OrElse GlowValue <= 0 Then
            Exit Sub
        End If
        Dim L As Label = sender
        ' Wipes the text the label has already drawn, so that only the path drawn below is
        ' visible.
        e.Graphics.Clear(L.BackColor)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using Path As New Drawing2D.GraphicsPath, Format As New StringFormat
            If L.RightToLeft = RightToLeft.Yes Then
                Format.FormatFlags = StringFormatFlags.DirectionRightToLeft
            End If
            ' The em size is in pixels, points × DpiY / 72, so 12 pt at 96 DPI gives 16 px. The
            ' layout box is the client area inside Padding, which OnLoad sets to GlowValue so the
            ' glow has room.
            Path.AddString(L.Text, L.Font.FontFamily, L.Font.Style, e.Graphics.DpiY * L.Font.SizeInPoints / 72, New Rectangle(L.Padding.Left, L.Padding.Top, L.ClientSize.Width - L.Padding.Horizontal, L.ClientSize.Height - L.Padding.Vertical), Format)
            ' The widest pen is drawn first, and each pen has alpha 255 \ GlowValue, so the
            ' strokes overlap and darken toward the text. For GlowValue 9 this gives alpha 28 and
            ' widths from 18 down to 2.
            For i As Integer = GlowValue To 1 Step -1
                Using Glow As New Pen(Color.FromArgb(255 \ GlowValue, Color.Black), i * 2)
                    Glow.LineJoin = Drawing2D.LineJoin.Round
                    e.Graphics.DrawPath(Glow, Path)
                End Using
            Next
            Using Text As New SolidBrush(L.ForeColor)
                ' Filled last so the text sits on top of the glow.
                e.Graphics.FillPath(Text, Path)
            End Using
        End Using
    End Sub
#End Region
End Class
End Namespace
