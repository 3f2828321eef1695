<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
''' <summary>
''' xUnit creates a fresh instance for each test, so every test gets its own Tip and Btn. Dispose
''' then hides tips and disposes all open forms. Parallel runs are off because the tests share
''' Application.OpenForms and the mouse position.
''' </summary>
Public Class AeroToolTipTests
    Implements IDisposable
#Region "Helpers"
    ''' <summary>
    ''' A button that the tests hover as the pointer would.
    ''' </summary>
    Class HoverButton
        Inherits Button
        Sub Hover()
            ' Calls the protected handlers directly, raising MouseEnter and MouseLeave without
            ' moving the pointer.
            OnMouseEnter(EventArgs.Empty)
        End Sub
        Sub Unhover()
            OnMouseLeave(EventArgs.Empty)
        End Sub
    End Class
    ''' <summary>
    ''' Counts the bytes that a sound player reads.
    ''' </summary>
    Class SoundStream
        Inherits IO.MemoryStream
        Public BytesRead As Integer
        Sub New()
            ' A stream of 100 zero bytes.
            MyBase.New(New Byte(99) {})
        End Sub
        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Read = MyBase.Read(buffer, offset, count)
            ' Read is the function's own result variable, so every byte handed out is added to the
            ' count.
            BytesRead += Read
        End Function
    End Class
    ''' <summary>
    ''' Short delays keep the tests quick. With a ShowDelay of 200 ms and SpeedOfFade 90, Fade ticks
    ''' every 10 ms, and the sound is off unless a test turns it on.
    ''' </summary>
    Dim Tip As New AeroToolTip With {.ShowDelay = 200, .EndDelay = 300, .RehowDelay = 100, .SpeedOfFade = 90, .StartSoundMode = ElroDor.Fixed.Forms.HyperAero.SoundMode.None}
    Dim Btn As New HoverButton With {.Name = "Btn"}
    ''' <summary>
    ''' Pumps the message loop until Done or Ms pass; returns Done.
    ''' </summary>
    Shared Function WaitFor(Done As Func(Of Boolean), Optional Ms As Integer = 3000) As Boolean
        Dim Deadline As Date = Now.AddMilliseconds(Ms)
        ' DoEvents lets timer ticks and form messages run on the test thread. Done is checked once
        ' more at the end, so the result reflects the final state even after the deadline.
        Do Until Done() OrElse Now > Deadline
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Return Done()
    End Function
    Shared Function Shown() As Fshx
        ' The first open tip form, or Nothing if no tip is showing.
        Return Application.OpenForms.OfType(Of Fshx).FirstOrDefault
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
        Tip.HideAll()
        ' ToList copies the collection first, because disposing a form removes it from OpenForms
        ' during the loop.
        For Each F As Form In Application.OpenForms.OfType(Of Form).ToList
            F.Dispose()
        Next
    End Sub
#End Region
#Region "Tests"
    <Fact>
    Sub TipOpensBelowThePointerAfterShowDelay()
        Dim Sound As New SoundStream
        ' The stream is left at its end, so the final assertion passes only if HyperAero rewinds
        ' it to 0 and the player reads all 100 bytes.
        Sound.Position = Sound.Length
        Tip.Title = "Title"
        Tip.Image = AeroToolTip.ImageMode.Information
        Tip.StartSoundMode = ElroDor.Fixed.Forms.HyperAero.SoundMode.CustomSound
        Tip.CustomSound = Sound
        Tip.BackColor = Color.Navy
        Tip.ForeColor = Color.Yellow
        Tip.Font = New Font(FontFamily.GenericSansSerif, 12)
        Tip.SpeedOfFade2 = 0.1
        Tip.SetToolTip(Btn, "A text long enough to need a wider tip than a short one.")
        Dim Start As Date = Now
        Btn.Hover()
        Assert.True(WaitFor(Function() Shown() IsNot Nothing))
        ' The ShowDelay of 200 ms, with 10 ms of slack for timer and clock granularity.
        Assert.True((Now - Start).TotalMilliseconds >= 190)
        Dim F As Fshx = Shown()
        ' The tip's top-left corner sits at the pointer, 20 px lower.
        Assert.Equal(New Point(Control.MousePosition.X, Control.MousePosition.Y + 20), F.Location)
        Assert.Equal("Title", F.Text)
        Assert.Equal("A text long enough to need a wider tip than a short one.", F.L1.Text)
        Assert.Same(AeroToolTip.Information, F.P1.Image)
        Assert.True(F.L1.Right <= F.ClientSize.Width)
        Assert.Equal(Color.Navy, F.BackColor)
        Assert.Equal(Color.Yellow, F.ForeColor)
        Assert.Equal(12, F.Font.Size)
        ' The fade starts from BeforeFadeOpacity and rises by 0.1 per 10 ms tick, so just after
        ' the show it is still under half.
        Assert.True(F.Opacity < 0.5)
        ' An exact comparison works because Fade_Tick assigns RealOpacity itself on its last step.
        Assert.True(WaitFor(Function() F.Opacity = 1))
        Assert.True(WaitFor(Function() Sound.BytesRead = Sound.Length))
    End Sub
    <Fact>
    Sub TipEndsAfterEndDelayAndComesBack()
        Dim Closings As Integer
        Tip.SetToolTip(Btn, "Text")
        Btn.Hover()
        Assert.True(WaitFor(Function() Shown() IsNot Nothing))
        Dim F As Fshx = Shown()
        AddHandler F.RealClosing, Sub() Closings += 1
        ' The tip closes by itself after the EndDelay of 300 ms, fades out, and is disposed.
        Assert.True(WaitFor(Function() F.IsDisposed))
        Assert.Equal(1, Closings)
        ' Btn is never unhovered, so a new tip form appears while the pointer is still counted as
        ' inside.
        Assert.True(WaitFor(Function() Shown() IsNot Nothing))
        Assert.NotSame(F, Shown())
    End Sub
    <Fact>
    Sub LeaveAndHideAllCloseTheTip()
        Tip.SetToolTip(Btn, "Text")
        Btn.Hover()
        Btn.Unhover()
        ' Leaving before the ShowDelay has passed cancels the pending show.
        Assert.False(WaitFor(Function() Shown() IsNot Nothing, 500))
        Btn.Hover()
        Assert.True(WaitFor(Function() Shown() IsNot Nothing))
        Btn.Unhover()
        Assert.True(WaitFor(Function() Shown() Is Nothing))
        ' After a leave has closed the tip, no new one comes back by itself.
        Assert.False(WaitFor(Function() Shown() IsNot Nothing, 500))
        Btn.Hover()
        Assert.True(WaitFor(Function() Shown() IsNot Nothing))
        Tip.HideAll()
        Assert.True(WaitFor(Function() Shown() Is Nothing))
        Assert.False(WaitFor(Function() Shown() IsNot Nothing, 500))
    End Sub
    <Fact>
    Sub RemovedControlShowsNoTip()
        Tip.SetToolTip(Btn, "Text")
        Btn.Hover()
        Assert.True(WaitFor(Function() Shown() IsNot Nothing))
        ' Removing the text while the tip is shown still leaves the leave handler in place, so the
        ' Unhover below closes the tip.
        Tip.RemoveToolTip(Btn)
        Btn.Unhover()
        Assert.True(WaitFor(Function() Shown() Is Nothing))
        Btn.Hover()
        Assert.False(WaitFor(Function() Shown() IsNot Nothing, 500))
        ' CompleteRemove takes the leave handler too: the tip showing stays until EndDelay.
        Dim Other As New HoverButton With {.Name = "Other"}
        Tip.SetToolTip(Other, "Text")
        Other.Hover()
        Assert.True(WaitFor(Function() Shown() IsNot Nothing))
        Tip.RemoveToolTip(Other, True)
        Other.Unhover()
        ' 150 ms is less than the EndDelay of 300, so the tip must still be open.
        Assert.False(WaitFor(Function() Shown() Is Nothing, 150))
    End Sub
    <Fact>
    Sub StandardToolTipWhenAeroIsOff()
        Tip.AeroEnabled = False
        Tip.Title = "Title"
        Tip.ForeColor = Color.Yellow
        Tip.BackColor = Color.Navy
        Tip.SetToolTip(Btn, "Text")
        Btn.Hover()
        ' With Aero off no tip form is used. The settings go to a standard ToolTip held in the
        ' private field OldToolTip, which is read here by reflection.
        Assert.False(WaitFor(Function() Shown() IsNot Nothing, 500))
        Dim Std As ToolTip = GetType(AeroToolTip).GetField("OldToolTip", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Tip)
        Assert.Equal("Text", Std.GetToolTip(Btn))
        Assert.Equal("Title", Std.ToolTipTitle)
        Assert.Equal(Color.Yellow, Std.ForeColor)
        Assert.Equal(Color.Navy, Std.BackColor)
        ' InitialDelay, AutoPopDelay and ReshowDelay carry ShowDelay, EndDelay and RehowDelay in
        ' that order.
        Assert.Equal({200, 300, 100}, {Std.InitialDelay, Std.AutoPopDelay, Std.ReshowDelay})
        Btn.Unhover()
        ' Leaving the control clears its text on the standard tip.
        Assert.Equal("", Std.GetToolTip(Btn))
    End Sub
    <Fact>
    Sub GetImageGivesTheDialogIcons()
        Assert.Same(ElroDor.Custom.DialogIcons.Information, AeroToolTip.GetImage(AeroToolTip.ImageMode.Information))
        Assert.Same(ElroDor.Custom.DialogIcons.Question, AeroToolTip.GetImage(AeroToolTip.ImageMode.Question))
        Assert.Same(ElroDor.Custom.DialogIcons.Alarm, AeroToolTip.GetImage(AeroToolTip.ImageMode.Alarm))
        Assert.Same(ElroDor.Custom.DialogIcons.Crital, AeroToolTip.GetImage(AeroToolTip.ImageMode.Crital))
        ' The four shared images are all loaded and each one is a different Bitmap.
        Assert.Equal(4, {AeroToolTip.Information, AeroToolTip.Question, AeroToolTip.Alarm, AeroToolTip.Crital}.Where(Function(B) B IsNot Nothing).Distinct.Count)
        Assert.Null(AeroToolTip.GetImage(AeroToolTip.ImageMode.None))
        Assert.Null(AeroToolTip.GetImage(AeroToolTip.ImageMode.CustomImage))
        ' A value outside ImageMode throws an ArgumentException instead of returning Nothing.
        Assert.Throws(Of ArgumentException)(Function() AeroToolTip.GetImage(CType(9, AeroToolTip.ImageMode)))
    End Sub
    <Fact>
    Sub DelaySettings()
        Tip.AutomaticDelay = 500
        ' From 500 ms, EndDelay becomes ten times as long and RehowDelay half as long.
        Assert.Equal({500, 5000, 250}, {Tip.ShowDelay, Tip.EndDelay, Tip.RehowDelay})
        Tip.SpeedOfFade = 150
        ' Values above 99 are stored as 99.
        Assert.Equal(99, Tip.SpeedOfFade)
        ' A new tip waits its reported ShowDelay of 500 ms before the first show.
        Dim Fresh As New AeroToolTip With {.StartSoundMode = ElroDor.Fixed.Forms.HyperAero.SoundMode.None}
        Fresh.SetToolTip(Btn, "Text")
        Btn.Hover()
        Assert.False(WaitFor(Function() Shown() IsNot Nothing, 400))
        ' The tip still shows, but only after the 400 ms check has passed.
        Assert.True(WaitFor(Function() Shown() IsNot Nothing))
    End Sub
    <Fact>
    Sub LabelsGlowWhereAeroIsOn()
        Tip.GlowValue = 6
        Tip.SetToolTip(Btn, "Text")
        Btn.Hover()
        Assert.True(WaitFor(Function() Shown() IsNot Nothing))
        Dim L1 As Label = Shown().L1
        ' OnLoad sets the padding to GlowValue.
        Assert.Equal(New Padding(6), L1.Padding)
        Using Drawn As New Bitmap(L1.Width, L1.Height)
            L1.DrawToBitmap(Drawn, L1.ClientRectangle)
            ' Above the text only the glow is dark.
            Assert.True(Enumerable.Range(0, L1.Width * 6).Any(Function(I) Drawn.GetPixel(I Mod L1.Width, I \ L1.Width).GetBrightness < L1.BackColor.GetBrightness - 0.1))
        End Using
    End Sub
    <Fact>
    Sub ShowFollowsImageRightToLeftAndSoundSettings()
        Dim Sound As New SoundStream
        Dim Custom As New Bitmap(16, 16)
        Tip.Image = AeroToolTip.ImageMode.CustomImage
        Tip.CustomImage = Custom
        Tip.RightToLeft = True
        Tip.CustomSound = Sound
        Tip.SetToolTip(Btn, "Text")
        Btn.Hover()
        Assert.True(WaitFor(Function() Shown() IsNot Nothing))
        Dim F As Fshx = Shown()
        Assert.Same(Custom, F.P1.Image)
        ' In right to left layout the image is placed to the right of the text.
        Assert.True(F.P1.Left > F.L1.Right)
        ' StartSoundMode is still None from the field initializer, so setting CustomSound alone
        ' plays nothing.
        Assert.False(WaitFor(Function() Sound.BytesRead > 0, 300))
    End Sub
    <Fact>
    Sub FadesInStepsAndHoldsTheCloseBackUntilFadedOut()
        Dim Closings As Integer
        ' Fades from 0.2 to 0.6 by 0.1 every 50 ms, and fades out by 0.3 per tick.
        Dim Frm As New ElroDor.Fixed.Forms.HyperAero With {.BeforeFadeOpacity = 0.2, .RealOpacity = 0.6, .SpeedOfFade2 = 0.1, .SpeedOfFade = 50, .SpeedOfEndFade = 0.3, .StartSoundMode = ElroDor.Fixed.Forms.HyperAero.SoundMode.None}
        AddHandler Frm.RealClosing, Sub() Closings += 1
        Dim Seen As New List(Of Double)
        Frm.Show()
        Assert.True(WaitFor(Function()
                                Seen.Add(Math.Round(Frm.Opacity, 2))
                                Return Frm.Opacity >= 0.6
                            End Function))
        ' The rounded, distinct samples should show every fade-in step from 0.2 to 0.6, with none
        ' skipped.
        Assert.Equal({0.2, 0.3, 0.4, 0.5, 0.6}, Seen.Distinct)
        Frm.Close()
        ' The user close is cancelled while EndFade runs, so the form is not yet disposed.
        Assert.False(Frm.IsDisposed)
        ' Two EndFade ticks take the opacity from 0.6 to 0.3 and then to 0. The real close that
        ' follows disposes the shown form.
        Assert.True(WaitFor(Function() Frm.IsDisposed))
        ' RealClosing is raised exactly once for the whole held-back close.
        Assert.Equal(1, Closings)
    End Sub
#End Region
End Class
