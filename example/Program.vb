''' <summary>
''' Builds a form with three controls and registers one text per control on a single AeroToolTip
''' that carries a shared title and information icon. It then runs the form on the message loop, and
''' Main returns once that form closes.
''' </summary>
Module Program
    Sub Main()
        Dim Frm As New Form With {.Text = "ElroDorTools example", .ClientSize = New Size(300, 150)}
        Dim Save As New Button With {.Name = "Save", .Text = "Save", .Location = New Point(20, 20)}
        Dim FileName As New TextBox With {.Name = "FileName", .Location = New Point(20, 60), .Width = 200}
        Dim Remember As New CheckBox With {.Name = "Remember", .Text = "Remember", .Location = New Point(20, 100)}
        Frm.Controls.AddRange({Save, FileName, Remember})
        ' Title and Image are set once on the tip, so each of the three controls shows the same
        ' title and icon.
        Dim Tip As New ElroDor.Tools.AeroToolTip.AeroToolTip With {.Title = "ElroDorTools", .Image = ElroDor.Tools.AeroToolTip.AeroToolTip.ImageMode.Information}
        Tip.SetToolTip(Save, "Saves the file under the name below.")
        Tip.SetToolTip(FileName, "The name of the file.")
        Tip.SetToolTip(Remember, "Keeps the name for the next start.")
        ' A click on Save hides its tip.
        AddHandler Save.Click, Sub() Tip.HideAll()
        Application.Run(Frm)
    End Sub
End Module
