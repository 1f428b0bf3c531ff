''' <summary>Which lines of a day's CSV file the chart reads, and how the night view joins two days.</summary>
Public Class ChartRuleTests
    Private Function Open(ByVal night As Boolean) As frmChart
        prisaTix.My.Settings.nightMode = night
        FileClick("Sensor")
        Return OpenChart()
    End Function

    <Fact>
    Sub ReadsOnlySixFieldActivityLinesAndClassifiesStillPosition()
        NewFilePath("Sensor")
        WriteCsv("Sensor", "2026_12_15",
                 "10:00:00;2;300;0;0;0",
                 "10:01:00;2;400;0;0",
                 "10:02:00;3;500;1;2;3",
                 "garbage",
                 "10:03:00;2;abc;0;0;0",
                 "10:04:00;2;0;-15000;0;13000",
                 "10:05:00;2;0;0;0;13000",
                 "10:06:00;2;0;0;0;-13000",
                 "10:07:00;2;0;0;-5;0",
                 "10:08:00;2;0;0;5;0",
                 "10:09:00;2;7;0;-5;0")
        Dim chart As frmChart = Open(False)
        Dim acc() As UInt32 = CType(Field(chart, "AccTab"), UInt32())
        Dim pos() As Byte = CType(Field(chart, "PosTab"), Byte())

        ' Index 600 is 10:00. The five-field, status-3, garbage and non-numeric lines leave AccTab
        ' at 0.
        Assert.Equal({300UI, 0UI, 0UI, 0UI, 0UI, 0UI, 0UI, 0UI, 0UI, 7UI}, acc.Skip(600).Take(10).ToArray())
        ' Still minutes get a position from their three axis fields, from 5 for 10:04 down to 1
        ' for 10:08. 10:09 has the axes of 10:07, which gives 2, but its activity of 7 makes it 0.
        Assert.Equal(New Byte() {0, 0, 0, 0, 5, 4, 3, 2, 1, 0}, pos.Skip(600).Take(10).ToArray())
        chart.Close()
    End Sub

    <Fact>
    Sub NightJoinsPreviousEveningOnlyWhenOneDayEarlier()
        NewFilePath("Sensor")
        WriteCsv("Sensor", "2026_12_11", "20:00:00;2;300;0;0;0")
        WriteCsv("Sensor", "2026_12_14", "20:00:00;2;100;0;0;0", "06:00:00;2;40;0;0;0")
        WriteCsv("Sensor", "2026_12_15", "06:00:00;2;50;0;0;0", "20:00:00;2;60;0;0;0")
        Dim chart As frmChart = Open(True)
        Dim acc() As UInt32 = CType(Field(chart, "AccTab"), UInt32())
        ' The night array starts at noon of the day before. 20:00 on 12-14 sits at 1200 - 720 =
        ' 480 and 06:00 on 12-15 at 360 + 720 = 1080, and the sum of 150 shows that 12-11 and the
        ' other lines are left out.
        Assert.Equal(100UI, acc(20 * 60 - 720))
        Assert.Equal(50UI, acc(6 * 60 + 720))
        Assert.Equal(150L, acc.Sum(Function(a) CLng(a)))

        ' Back moves to the night ending on 12-14, whose evening day 12-13 has no file. 12-11 is
        ' not joined in its place, which leaves only the 40.
        Raise(chart.picBack, "Click")
        acc = CType(Field(chart, "AccTab"), UInt32())
        Assert.Equal(40UI, acc(6 * 60 + 720))
        Assert.Equal(40L, acc.Sum(Function(a) CLng(a)))
        chart.Close()
    End Sub

    <Fact>
    Sub FullWidthNightBarCoversWholeStillRun()
        NewFilePath("Sensor")
        WriteCsv("Sensor", "2026_12_14", Enumerable.Range(0, 30).Select(Function(m) "14:" & m.ToString("00") & ":00;2;0;0;5;0").Concat({"14:30:00;2;50;0;0;0"}).ToArray())
        WriteCsv("Sensor", "2026_12_15", "06:00:00;2;10;0;0;0")
        Dim chart As frmChart = Open(True)
        CallPrivate(chart, "paintChart1", chart.picChart1)

        ' Status 1 is drawn 30 + 60 px above the bottom margin from the first still minute on; the
        ' move's own activity line covers its last pixel.
        Dim bmp As Bitmap = CType(chart.picChart1.Image, Bitmap)
        Dim row As Integer = bmp.Height - 30 - 90
        Dim bar() As Integer = Enumerable.Range(0, bmp.Width).Where(Function(x) bmp.GetPixel(x, row).ToArgb() = Color.FromArgb(27, 198, 180).ToArgb()).ToArray()
        ' With one pixel per minute from the noon start, 14:00 lies 120 px right of x 36, and the
        ' 30 still minutes give 30 pixels.
        Assert.Equal(Enumerable.Range(36 + 120, 30), bar)
        chart.Close()
    End Sub
End Class
