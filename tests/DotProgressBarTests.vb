' Each test hosts DotProgressBar items as a program does: in a StatusStrip on a shown Form,
' read back through StatusStrip.DrawToBitmap.
Public Class DotProgressBarTests

    ''' <summary>
    ''' Builds the host that every test relies on. The bars go into one StatusStrip, and that strip
    ''' is the form's only control, so Snap can fetch it as Controls(0).
    ''' </summary>
    Private Shared Function Shown(ParamArray bars() As ToolStripItem) As Form
        Dim strip As New StatusStrip()
        strip.Items.AddRange(bars)
        Dim form As New Form()
        form.Controls.Add(strip)
        form.Show()
        ' One message pass after Show lets pending layout and paint messages run before a test
        ' reads item Bounds or pixels.
        Application.DoEvents()
        Return form
    End Function

    Private Shared Function Snap(form As Form) As Bitmap
        Dim strip As Control = form.Controls(0)
        Dim bmp As New Bitmap(strip.Width, strip.Height)
        ' Captures the strip in its own coordinates. ToolStripItem.Bounds is relative to the
        ' owning strip, so an item's Bounds index straight into this bitmap.
        strip.DrawToBitmap(bmp, New Rectangle(Point.Empty, strip.Size))
        Return bmp
    End Function

    ' Runs the message loop until done() or three seconds have passed.
    Private Shared Sub Pump(done As Func(Of Boolean))
        Dim watch = Stopwatch.StartNew()
        ' done() is checked before each pass, so a condition that is already true returns at once.
        ' The 3000 ms cap means a condition that never holds falls through to the test's
        ' assertions instead of hanging.
        While Not done() AndAlso watch.ElapsedMilliseconds < 3000
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        End While
    End Sub

    ' Any ink of the green ForeColor, dim or full.
    Private Shared Function Ink(c As Color) As Boolean
        ' The sum is computed as Integer, so Byte arithmetic cannot underflow. Pure Color.Green
        ' (0,128,0) scores 128, and any grey pixel scores 0.
        Return CInt(c.G) - (CInt(c.R) + c.B) \ 2 > 20
    End Function

    ' The core of a dot drawn at (near) full alpha.
    Private Shared Function Full(c As Color) As Boolean
        ' Color.Green (0,128,0) passes. A dot blended toward a lighter background pushes R and B
        ' past 60 and fails.
        Return c.R < 60 AndAlso c.B < 60 AndAlso c.G < 170
    End Function

    Private Shared Function Red(c As Color) As Boolean
        ' Integer subtraction keeps the sign. Color.Red scores 255, green ink scores negative and
        ' greys score 0.
        Return CInt(c.R) - c.G > 80
    End Function

    ' The connected groups of pixels in area that pass test.
    Private Shared Function Blobs(bmp As Bitmap, area As Rectangle, test As Func(Of Color, Boolean)) As List(Of List(Of Point))
        ' seen is shared across all seeds, so each pixel joins at most one blob and no pixel is
        ' counted twice.
        Dim seen As New HashSet(Of Point)
        Dim found As New List(Of List(Of Point))
        ' The scan goes row by row, top to bottom. Each blob's first point b(0) is therefore its
        ' topmost, then leftmost, pixel, and the spin test compares these seeds.
        For Each start In From y In Enumerable.Range(area.Top, area.Height), x In Enumerable.Range(area.Left, area.Width) Select New Point(x, y)
            If Not test(bmp.GetPixel(start.X, start.Y)) OrElse Not seen.Add(start) Then Continue For
            Dim blob As New List(Of Point) From {start}
            Dim i = 0
            ' Breadth-first growth that uses blob itself as the queue. i walks forward while
            ' neighbours are appended, and the loop stops once every added pixel has been
            ' expanded.
            While i < blob.Count
                ' Only four neighbours are checked, so pixels touching diagonally form separate
                ' blobs. Points outside area are skipped, so no blob reaches beyond it.
                For Each p In {New Point(blob(i).X + 1, blob(i).Y), New Point(blob(i).X - 1, blob(i).Y), New Point(blob(i).X, blob(i).Y + 1), New Point(blob(i).X, blob(i).Y - 1)}
                    If area.Contains(p) AndAlso test(bmp.GetPixel(p.X, p.Y)) AndAlso seen.Add(p) Then blob.Add(p)
                Next
                i += 1
            End While
            found.Add(blob)
        Next
        Return found
    End Function

    <Fact>
    Public Sub Host_InitGivesAnImageItemInGreenThatPaintsARingOfElementsDots()
        Dim bar As New DotProgressBar()
        Assert.Equal(ToolStripItemDisplayStyle.Image, bar.DisplayStyle)
        Assert.Equal(Color.Green, bar.ForeColor)
        Using form = Shown(bar)
            ' A default item must show exactly seven separate inked dots within its own Bounds.
            Assert.Equal(7, Blobs(Snap(form), bar.Bounds, AddressOf Ink).Count)
        End Using
    End Sub

    <Fact>
    Public Sub Drawing_StaysInsideTheItemAndCentredForDotsAndLines()
        Dim dots As New DotProgressBar() With {.Value = 50}
        Dim lines As New DotProgressBar() With {.Value = 50, .Style = Style.Lines}
        Using form = Shown(dots, lines)
            Dim bmp = Snap(form)
            Dim strip = New Rectangle(Point.Empty, bmp.Size)
            ' Ink counted inside both items' Bounds must equal ink over the whole strip, so
            ' nothing may be painted outside the items.
            Dim inItems = {dots, lines}.Sum(Function(bar) Blobs(bmp, bar.Bounds, AddressOf Ink).Sum(Function(b) b.Count))
            Assert.Equal(Blobs(bmp, strip, AddressOf Ink).Sum(Function(b) b.Count), inItems)
            For Each bar In {dots, lines}
                Dim drawn = Blobs(bmp, bar.Bounds, AddressOf Ink).SelectMany(Function(b) b).ToList()
                ' The midpoint of the inked extent must lie within two pixels of the item centre.
                ' For example, Left 10 and Width 30 give a centre of 25, and ink spanning 14..36
                ' has midpoint 25, so it passes.
                Assert.InRange((drawn.Min(Function(p) p.X) + drawn.Max(Function(p) p.X)) / 2 - (bar.Bounds.Left + bar.Width / 2), -2, 2)
                Assert.InRange((drawn.Min(Function(p) p.Y) + drawn.Max(Function(p) p.Y)) / 2 - (bar.Bounds.Top + bar.Height / 2), -2, 2)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Progress_IsTheShareOfValueInTheRangeAndLightsThatManyDots()
        Dim bar As New DotProgressBar()
        Dim changes = 0
        ' changes checks that ValueChanged fires exactly once for one assignment.
        AddHandler bar.ValueChanged, Sub() changes += 1
        bar.Value = 37
        Assert.Equal(37, bar.Progress)
        Assert.Equal(1, changes)
        bar.Value = 100
        Assert.Equal(100, bar.Progress)
        bar.Value = 101
        ' A value above Maximum is expected to reset Value to 0, not to clamp it at 100.
        Assert.Equal(0, bar.Value)
        Using form = Shown(bar)
            ' At value 0 no dot is drawn at full alpha. At 50, four dots must be.
            Assert.Empty(Blobs(Snap(form), bar.Bounds, AddressOf Full))
            bar.Value = 50
            Assert.Equal(4, Blobs(Snap(form), bar.Bounds, AddressOf Full).Count)
        End Using
        bar.Maximum = 150
        bar.Minimum = 50
        bar.Value = 100
        ' Progress is the share of the range: (100-50)/(150-50) = 50. Below, (0-(-50))/(50-(-50))
        ' = 50, so a negative Minimum must work too.
        Assert.Equal(50, bar.Progress)
        bar.Maximum = 50
        bar.Minimum = -50
        bar.Value = 0
        Assert.Equal(50, bar.Progress)
    End Sub

    <Fact>
    Public Sub ShowPercentage_DrawsTheProgressInFontColorCentredOnTheItem()
        Dim bar As New DotProgressBar() With {.AutoSize = False, .Width = 48, .Value = 37, .FontColor = Color.Red}
        bar.Init()
        Dim raised = False
        AddHandler bar.ShowPercentageChanged, Sub() raised = True
        ' A plain bar sits before the tested one, so its red text must land at a nonzero Left. All
        ' red in the strip must fall inside the tested bar.
        Using form = Shown(New DotProgressBar(), bar)
            Dim strip = New Rectangle(Point.Empty, form.Controls(0).Size)
            Assert.Empty(Blobs(Snap(form), strip, AddressOf Red))
            bar.ShowPercentage = True
            Assert.True(raised)
            Dim bmp = Snap(form)
            Dim text = Blobs(bmp, strip, AddressOf Red).SelectMany(Function(b) b).ToList()
            Assert.NotEmpty(text)
            Assert.Equal(text.Count, Blobs(bmp, bar.Bounds, AddressOf Red).Sum(Function(b) b.Count))
            ' The mean text X may sit between 1 pixel left and 5 pixels right of the item centre.
            Assert.InRange(text.Average(Function(p) p.X) - (bar.Bounds.Left + bar.Width / 2), -1, 5)
        End Using
    End Sub

    <Fact>
    Public Sub Lines_DrawSpokesAroundAHubOfMiddleCircleSizeInBackColor()
        Dim bar As New DotProgressBar() With {.Style = Style.Lines, .Value = 99, .BackColor = Color.Blue}
        Dim raised = False
        AddHandler bar.MiddleCircleSizeChanged, Sub() raised = True
        Using form = Shown(bar)
            ' Integer division picks the centre pixel. With the default hub it must be exactly
            ' BackColor; with MiddleCircleSize 0 a full spoke must cover it.
            Dim centre = New Point(bar.Bounds.Left + bar.Width \ 2, bar.Bounds.Top + bar.Height \ 2)
            Dim bmp = Snap(form)
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(centre.X, centre.Y).ToArgb())
            ' Value 99 must light all seven spokes at full alpha.
            Assert.Equal(7, Blobs(bmp, bar.Bounds, AddressOf Full).Count)
            bar.MiddleCircleSize = 0
            Assert.True(raised)
            Assert.True(Full(Snap(form).GetPixel(centre.X, centre.Y)))
        End Using
    End Sub

    <Fact>
    Public Sub StartGoing_SpinsOverElementsAndStopGoingRestoresTheRange()
        Dim bar As New DotProgressBar() With {.RotationSpeed = 50}
        bar.StopGoing()
        bar.Value = 30
        Assert.Equal({0, 100, 30}, {bar.Minimum, bar.Maximum, bar.Value})
        Using form = Shown(bar)
            bar.StartGoing()
            Assert.True(bar.IsGoing)
            ' StartGoing replaces the range with 0..7 and Value 0. The earlier StopGoing call,
            ' made while not spinning, must leave the range untouched.
            Assert.Equal({0, 7, 0}, {bar.Minimum, bar.Maximum, bar.Value})
            Pump(Function() bar.Value = 1)
            Dim one = Snap(form)
            Pump(Function() bar.Value = 2)
            Dim two = Snap(form)
            Assert.Equal(2, bar.Value)
            ' Different seed pixels for the full dots show that the lit pattern moved between step
            ' 1 and step 2.
            Assert.NotEqual(Blobs(one, bar.Bounds, AddressOf Full).Select(Function(b) b(0)), Blobs(two, bar.Bounds, AddressOf Full).Select(Function(b) b(0)))
            ' The loop waits for either 0 or 7, so the wrap is caught whichever value appears. The
            ' assertion then requires 0.
            Pump(Function() bar.Value = 0 OrElse bar.Value = 7)
            Assert.Equal(0, bar.Value)
            bar.StopGoing()
            ' StopGoing must restore the range 0..100 and the Value 30 that were in place before
            ' spinning.
            Assert.Equal({0, 100, 30}, {bar.Minimum, bar.Maximum, bar.Value})
            Dim watch = Stopwatch.StartNew()
            ' Pumping for 200 ms with Value still 30 shows that the spin timer stopped.
            Pump(Function() watch.ElapsedMilliseconds > 200)
            Assert.Equal(30, bar.Value)
        End Using
    End Sub

    <Fact>
    Public Sub Init_CalledAgain_KeepsOneStepPerTickAndTheSavedRange()
        Dim bar As New DotProgressBar() With {.Width = 40, .RotationSpeed = 100}
        bar.Init()
        bar.Value = 30
        Dim times As New List(Of Long)
        Dim watch = Stopwatch.StartNew()
        Using form = Shown(bar)
            bar.StartGoing()
            AddHandler bar.ValueChanged, Sub() times.Add(watch.ElapsedMilliseconds)
            Pump(Function() times.Count = 4)
            ' Zipping times.Skip(1) with times pairs each time with the one before it, giving
            ' three gaps. Each gap must stay between 40 and 1000 ms, so an extra Init call cannot
            ' double the steps per tick.
            Assert.All(times.Skip(1).Zip(times, Function(a, b) a - b), Sub(gap) Assert.InRange(gap, 40L, 1000L))
            bar.StopGoing()
            Assert.Equal({0, 100, 30}, {bar.Minimum, bar.Maximum, bar.Value})
        End Using
    End Sub

    <Fact>
    Public Sub Disabling_PausesTheSpinAndDimsEveryDot()
        Dim bar As New DotProgressBar() With {.RotationSpeed = 50}
        Using form = Shown(bar)
            bar.StartGoing()
            Pump(Function() bar.Value = 2)
            ' While disabled, Value must hold at 2 for 300 ms and no dot may draw at full alpha.
            ' Re-enabling must resume the steps.
            bar.Enabled = False
            Dim watch = Stopwatch.StartNew()
            Pump(Function() watch.ElapsedMilliseconds > 300)
            Assert.Equal(2, bar.Value)
            Assert.Empty(Blobs(Snap(form), bar.Bounds, AddressOf Full))
            bar.Enabled = True
            Pump(Function() bar.Value <> 2)
            Assert.NotEqual(2, bar.Value)
        End Using
    End Sub

    <Fact>
    Public Sub ElementsAndBallSize_SetTheDotsAndRefuseValuesBelowOne()
        Dim bar As New DotProgressBar() With {.Elements = 4, .BallSize = 3}
        ' Assigning 0 to Elements or BallSize must throw OverflowException.
        Assert.Throws(Of OverflowException)(Sub() bar.Elements = 0)
        Assert.Throws(Of OverflowException)(Sub() bar.BallSize = 0)
        Using form = Shown(bar)
            Dim dots = Blobs(Snap(form), bar.Bounds, AddressOf Ink)
            Assert.Equal(4, dots.Count)
            ' With BallSize 3, each of the four dots must have 1 to 9 ink pixels, which is at most
            ' a 3×3 square.
            Assert.All(dots, Sub(dot) Assert.InRange(dot.Count, 1, 9))
        End Using
    End Sub

    <Fact>
    Public Sub Designer_OffersTheItemForAStatusStripWithItsToolboxBitmap()
        Dim type = GetType(DotProgressBar)
        Dim availability = CType(Attribute.GetCustomAttribute(type, GetType(Design.ToolStripItemDesignerAvailabilityAttribute)), Design.ToolStripItemDesignerAvailabilityAttribute)
        Assert.Equal(Design.ToolStripItemDesignerAvailability.StatusStrip, availability.ItemAdditionVisibility)
        Dim bitmap = CType(Attribute.GetCustomAttribute(type, GetType(ToolboxBitmapAttribute)), ToolboxBitmapAttribute)
        ' The toolbox bitmap resolved for the type must be 16×16.
        Assert.Equal(New Size(16, 16), bitmap.GetImage(type).Size)
    End Sub
End Class
