' Hosts three DotProgressBar items in a StatusStrip: a fixed value with its percentage,
' the Lines style, and one spinning endlessly.
Module Program
    Sub Main()
        Dim fixedBar As New DotProgressBar()
        fixedBar.Value = 37
        fixedBar.ShowPercentage = True
        Dim linesBar As New DotProgressBar()
        linesBar.Style = Style.Lines
        linesBar.Value = 60
        Dim spinningBar As New DotProgressBar()

        Dim strip As New StatusStrip()
        strip.Items.AddRange(New ToolStripItem() {linesBar, spinningBar, fixedBar})
        Dim form As New Form()
        form.Text = "DotProgressBar"
        form.Controls.Add(strip)
        spinningBar.StartGoing()
        Application.Run(form)
    End Sub
End Module
