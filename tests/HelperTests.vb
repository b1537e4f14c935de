Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' These are checks of the shared helper functions and of the dot progress bar.
''' </summary>
Public Class HelperTests
    <Fact>
    Public Sub GermanNamesConversionsAndVersion()
        ' Any month number outside 1 to 12 gives "Monat falsch".
        Assert.Equal({"Januar", "März", "Dezember", "Monat falsch"}, {1, 3, 12, 13}.Select(Function(m) Funktionen.getMonthName(m)))
        Assert.Equal({"Sonntag", "Montag", "Samstag"}, {DayOfWeek.Sunday, DayOfWeek.Monday, DayOfWeek.Saturday}.Select(Function(d) Funktionen.getDayOfWeekString(d)))
        ' Only single-digit values get a leading zero. 10 and -12 come back unchanged.
        Assert.Equal({"05", "10", "-12"}, {5, 10, -12}.Select(Function(i) Funktionen.leadingZero(i)))
        Assert.Equal({1, 0}, {True, False}.Select(Function(b) Funktionen.bool2Int(b)))
        ' Only 1 maps to True, so 2 gives False.
        Assert.Equal({True, False, False}, {1, 0, 2}.Select(Function(i) Funktionen.int2Bool(i)))
        Assert.Equal({"true", "false"}, {True, False}.Select(Function(b) Funktionen.bool2str(b)))
        ' The comparison is case-sensitive, so "True" gives False.
        Assert.Equal({True, False, False}, {"true", "false", "True"}.Select(Function(s) Funktionen.str2Bool(s)))
        Assert.Equal("1.0", Funktionen.getVersionNumber())
        Assert.Equal("01.11.2014", Funktionen.getBuildDate())
        ' 1411011 is the first format with a busTerminates line, so the version stamped in files
        ' must be at least that.
        Assert.True(Funktionen.getInternalVersion() >= 1411011)
    End Sub

    <Fact>
    Public Sub ProgressDotsMoveInForeColour()
        Using form As New Form()
            ' The test looks for the dots by their ForeColor, so red makes them easy to tell from
            ' the background.
            Dim bar As New DotProgressbar With {.ForeColor = Color.Red, .Dock = DockStyle.Fill}
            form.Controls.Add(bar)
            form.Show()
            ' The bar draws into an inner PictureBox, and the test samples the middle row of that
            ' image.
            Dim picture As PictureBox = CType(bar.Controls.Find("PictureBox1", True)(0), PictureBox)
            Dim dots = Function() As List(Of Integer)
                           Dim image As Bitmap = CType(picture.Image, Bitmap), xs As New List(Of Integer)
                           For x As Integer = 0 To image.Width - 1
                               If image.GetPixel(x, image.Height \ 2).ToArgb() = Color.Red.ToArgb() Then xs.Add(x)
                           Next
                           Return xs
                       End Function
            ' DoEvents lets the bar's timer draw. Waiting up to 5 seconds allows for a slow first
            ' frame.
            Dim deadline As Date = Now.AddSeconds(5)
            Do Until dots().Count > 0 OrElse Now > deadline
                Application.DoEvents()
            Loop
            Dim first As List(Of Integer) = dots()
            Assert.NotEmpty(first)
            ' After about 250 ms of timer ticks, the red pixels must have moved.
            For i As Integer = 1 To 10
                Threading.Thread.Sleep(25)
                Application.DoEvents()
            Next
            Assert.NotEqual(first, dots())
        End Using
    End Sub
End Class
