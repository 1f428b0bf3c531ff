' Charts one day of per-minute readings for a device, taken from files in a folder named after
' that device. Load picks a wide layout (one pixel per minute) or a narrow one (two minutes per
' pixel) from the screen width, lists and sorts the files and starts at the last one. MakeForm
' sets the theme colours and the scale image, then MakeChart loads data and paintChart draws the
' chosen layout. readData fills the shared arrays AccTab and PosTab, indexed by minute of day,
' which every paint method reads. In night mode the chart runs from noon of the previous file's
' day to noon of the current one.
Imports System.Drawing.Drawing2D
Imports System.IO

Public Class frmChart
    Public DeviceName As String
    Dim nightMode As Boolean
    Dim weekMode As Boolean
    Dim Files() As String
    Dim fileIndex As Integer

    ''' <summary>
    ''' Reading per minute of day, index 0 to 1439, where hour * 60 + minute gives the index; index
    ''' 1440 is the array's inclusive upper bound and is never filled.
    ''' </summary>
    Dim AccTab(1440) As UInt32
    ''' <summary>
    ''' Status code 1 to 5 for minutes whose reading was zero; 0 means no status.
    ''' </summary>
    Dim PosTab(1440) As Byte
    ''' <summary>
    ''' Sum of the readings from one readData call divided by 1440, so in night mode it reflects
    ''' only the file read last.
    ''' </summary>
    Dim AccAvg As UInt64
    ''' <summary>
    ''' Layout chosen by Load, 1 for wide or 2 for narrow; paintChart also sends 3 to paintChart3.
    ''' </summary>
    Dim mode As Integer
    'kolory
    Dim colorText, colorLine, colorAcc, colorPos As Color
    ''' <summary>
    ''' Left margin in pixels: minute column X is drawn at X + Xo, and Yo keeps the baseline Yo + 2
    ''' pixels above the bottom.
    ''' </summary>
    Dim Xo As Integer = 36
    Dim Yo As Integer = 30

    Private Sub frmChart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        colorLine = Color.Gray
        ' A width of 1508 is 1440 minute columns plus margins; narrower screens get 720 columns,
        ' two minutes each.
        If Screen.PrimaryScreen.Bounds.Width > 1508 Then
            mode = 1

            Me.Width = 1508 + 10
            picChart1.Width = 1508 + 4
            ' The right edge of the second date label lines up with the last column, at Xo + 1440
            ' = 1476.
            lblDate2.Left = Xo + 1440 - lblDate2.Width
            lblDay2.Left = Xo + 1440 - lblDay2.Width
        Else
            mode = 2
            Me.Width = 798
            picChart1.Width = 792
            lblDate2.Left = Xo + 720 - lblDate2.Width
            lblDay2.Left = Xo + 720 - lblDay2.Width
        End If
        nightMode = My.Settings.nightMode
        Files = Directory.GetFiles(FilePath & "\" & DeviceName)
        ' fileIndex and the back and next buttons step through this sorted order, which is treated
        ' as date order.
        Array.Sort(Files)
        ' An empty folder gives -1 here; MakeChart then draws nothing.
        fileIndex = Files.Length - 1
        Me.Text = DeviceName
        MakeForm()
    End Sub
    Private Sub MakeForm()
        If nightMode Then
            picNight.Image = My.Resources.btn_day2_n
            picWeek.Image = My.Resources.btn_7d_n
            picBack.Image = My.Resources.btn_back
            picNext.Image = My.Resources.btn_next
            colorText = Color.FromArgb(162, 179, 195)
            ' Only night mode spans two dates, so only then are the second labels shown.
            lblDate2.Visible = True
            lblDay2.Visible = True

            ' colorPos is set only in night mode, the only mode that draws status bars.
            colorPos = Color.FromArgb(27, 198, 180)
            colorAcc = Color.FromArgb(230, 253, 17)
            Me.BackColor = Color.FromArgb(50, 55, 59)

        Else
            picNight.Image = My.Resources.btn_night
            picWeek.Image = My.Resources.btn_7d_d
            picBack.Image = My.Resources.btn_back_d
            picNext.Image = My.Resources.btn_next_d
            colorAcc = Color.FromArgb(250, 98, 0)
            colorText = Color.Black
            lblDate2.Visible = False
            lblDay2.Visible = False
            Me.BackColor = Color.White
        End If
        lblDate1.ForeColor = colorText
        lblDate2.ForeColor = colorText
        lblDay1.ForeColor = colorText
        lblDay2.ForeColor = colorText
        ' The background scale depends on both layout and theme; case 3 leaves it unchanged.
        Select Case mode
            Case 1
                If nightMode Then
                    picChart1.BackgroundImage = My.Resources.scale_nh
                Else
                    picChart1.BackgroundImage = My.Resources.scale_dh

                End If
            Case 2
                If nightMode Then
                    picChart1.BackgroundImage = My.Resources.scale_nm
                Else
                    picChart1.BackgroundImage = My.Resources.scale_dm

                End If
            Case 3

        End Select
        MakeChart()
    End Sub
    ''' <summary>
    ''' Reading the folder again here picks up files added since Load and returns to the last file.
    ''' </summary>
    Private Sub frmChart_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        Files = Directory.GetFiles(FilePath & "\" & DeviceName)
        Array.Sort(Files)
        fileIndex = Files.Length - 1
        MakeChart()
        Me.Text = DeviceName

    End Sub
    ''' <summary>
    ''' Takes the ten characters ending four before the end of the name and splits them on
    ''' underscores into year, month and day; Val turns text that is not a number into 0, which New
    ''' Date rejects with an exception.
    ''' </summary>
    Private Function getDate(ByVal file As String) As Date
        Dim fDate = file.Substring(file.Length - 14, 10)
        Dim Tab() As String = Split(fDate, "_")
        Return New Date(Val(Tab(0)), Val(Tab(1)), Val(Tab(2)))
    End Function

    ''' <summary>
    ''' In night mode the current file fills minutes 720 to 1439 with its morning half, and the
    ''' previous file adds its afternoon into 0 to 719 only if it is exactly one day earlier;
    ''' otherwise that half stays zero.
    ''' </summary>
    Private Sub MakeChart()
        Dim d1, d2 As Date
        ' An empty folder leaves fileIndex at -1, and this check stops any indexing into Files.
        If fileIndex < 0 Then Exit Sub
        d1 = getDate(Files(fileIndex))
        If nightMode Then
            readData(Files(fileIndex), 2)
            d2 = d1.AddDays(-1)
            If fileIndex > 0 Then
                If d2 = getDate(Files(fileIndex - 1)) Then
                    readData(Files(fileIndex - 1), 1)
                End If
            End If
            lblDate1.Text = d2.ToString("dd-MM-yyyy")
            lblDay1.Text = d2.ToString("dddd")
            lblDate2.Text = d1.ToString("dd-MM-yyyy")
            lblDay2.Text = d1.ToString("dddd")
        Else
            readData(Files(fileIndex), 0)

            lblDate1.Text = d1.ToString("dd-MM-yyyy")
            lblDay1.Text = d1.ToString("dddd")
        End If
        paintChart()
    End Sub

    ''' <summary>
    ''' Each line is split on semicolons, with a time, a record type, a reading, then three axis
    ''' values; only lines of type RECORD_ACC with exactly six fields are used. Modes 0 and 2 clear
    ''' both arrays first, so mode 1 must run after mode 2 to add to the same data.
    ''' </summary>
    Private Function readData(ByVal file As String, ByVal mode As Byte) As Boolean
        If mode = 0 Or mode = 2 Then
            ReDim AccTab(1440)
            ReDim PosTab(1440)
        End If
        FileOpen(1, file, OpenMode.Input)
        AccAvg = 0
        Do Until EOF(1)

            Dim line As String = LineInput(1)
            Dim result() As String = line.Split(";")
            If result.Length > 2 Then
                Try
                    If result(1) = RECORD_ACC And result.Length = 6 Then
                        Dim date1 As Date = Date.Parse(result(0))
                        Dim Acc As Long = Int64.Parse(result(2))
                        ' A record at 13:05 gives m = 5 + 60 * 13 = 785.
                        Dim m As Integer = date1.Minute + 60 * date1.Hour

                        Dim status As Byte
                        ' The first test that matches sets the status: an absolute X above 14000
                        ' gives 5 before Z is checked, then Z above 12000 gives 4, Z below -12000
                        ' gives 3, a negative Y gives 2, and anything else gives 1.
                        If Acc = 0 Then
                            Dim X, Y, Z As Short
                            X = Short.Parse(result(3))
                            Y = Short.Parse(result(4))
                            Z = Short.Parse(result(5))
                            If Math.Abs(X) > 14000 Then
                                status = 5
                            ElseIf Z > 12000 Then
                                status = 4
                            ElseIf Z < -12000 Then
                                status = 3
                            ElseIf Y < 0 Then
                                status = 2
                            Else
                                status = 1
                            End If
                        Else
                            status = 0
                        End If

                        Select Case mode
                            Case 0
                                ' A later record for the same minute overwrites the earlier one.
                                AccTab(m) = Acc
                                If Acc = 0 Then PosTab(m) = status
                                AccAvg += Acc
                            Case 1
                                ' The previous day's afternoon moves to the first half: minute 785
                                ' lands at index 65.
                                If m >= 720 Then
                                    AccAvg += Acc
                                    AccTab(m - 720) = Acc
                                    If Acc = 0 Then PosTab(m - 720) = status
                                End If
                            Case 2
                                ' The current day's morning moves to the second half: minute 300
                                ' lands at index 1020.
                                If m < 720 Then
                                    AccAvg += Acc
                                    AccTab(m + 720) = Acc
                                    If Acc = 0 Then PosTab(m + 720) = status
                                End If
                        End Select

                    End If
                Catch ex As Exception
                End Try
            End If
        Loop
        FileClose(1)
        ' The divisor is always 1440, whatever the number of minutes that had records.
        AccAvg = AccAvg / 1440
        Return True
    End Function
    ''' <summary>
    ''' Draws its own axis, with long ticks every 60 pixels, short ticks every 20 and a time label
    ''' every 60 pixels, for three minutes per pixel.
    ''' </summary>
    Private Sub paintChart3(ByRef pic As PictureBox)
        Dim bmpChart As New Bitmap(pic.Width, pic.Height)
        Dim myGraphic = Graphics.FromImage(bmpChart)
        Dim p1 As New Pen(colorLine, 1)
        Dim posPen As New Pen(colorLine, 3)
        Dim font As New Font("Arial", 8)
        Dim brush As New SolidBrush(colorText)
        Dim strFormat As New StringFormat()
        Dim h As UInteger = 30
        Dim rect As New RectangleF(2, bmpChart.Height - h + 8, 80, 30)
        Dim accPen As New Pen(Color.OrangeRed, 1)
        myGraphic.DrawLine(posPen, 8, bmpChart.Height - h, pic.Width - 8, bmpChart.Height - h)
        myGraphic.DrawLine(p1, 9 + 7, 20, 9 + 7, bmpChart.Height - h + 8)
        myGraphic.DrawLine(p1, 489 + 7, 20, 489 + 7, bmpChart.Height - h + 8)

        For i As Integer = 1 To 7
            myGraphic.DrawLine(p1, i * 60 + 7 + 9, bmpChart.Height - h, i * 60 + 7 + 9, bmpChart.Height - h + 8)
        Next
        For i As Integer = 1 To 23
            myGraphic.DrawLine(p1, i * 20 + 7 + 9, bmpChart.Height - h, i * 20 + 7 + 9, bmpChart.Height - h + 4)
        Next
        myGraphic.DrawString("00:00", font, brush, rect, strFormat)
        rect.X = 62
        myGraphic.DrawString("03:00", font, brush, rect, strFormat)
        rect.X = 122
        myGraphic.DrawString("06:00", font, brush, rect, strFormat)
        rect.X = 182
        myGraphic.DrawString("09:00", font, brush, rect, strFormat)
        rect.X = 242
        myGraphic.DrawString("12:00", font, brush, rect, strFormat)
        rect.X = 302
        myGraphic.DrawString("15:00", font, brush, rect, strFormat)
        rect.X = 362
        myGraphic.DrawString("18:00", font, brush, rect, strFormat)
        rect.X = 422
        myGraphic.DrawString("21:00", font, brush, rect, strFormat)
        rect.X = 482
        myGraphic.DrawString("24:00", font, brush, rect, strFormat)
        Dim z As UInt32
        For X = 2 To 477
            ' Averages the nine minutes centred on minute 3X; X = 2 uses minutes 2 to 10 and X =
            ' 477 ends at 1435, inside the array.
            z = ((AccTab(3 * X - 4) + AccTab(3 * X - 3) + AccTab(3 * X - 2) + AccTab(3 * X - 1) + AccTab(3 * X) + AccTab(3 * X + 1) + AccTab(3 * X + 2) + AccTab(3 * X + 3) + AccTab(3 * X + 4)) / 9)
            ' The nine-minute average is divided by 3 to give the bar height.
            z = CUInt(z / 3)
            myGraphic.DrawLine(accPen, X + 7 + 9, bmpChart.Height - h - 2, X + 7 + 9, bmpChart.Height - z - h - 2)
        Next
        pic.SizeMode = PictureBoxSizeMode.AutoSize
        pic.Image = bmpChart
    End Sub
    Private Sub paintChart2(ByRef pic As PictureBox)
        Dim bmpChart As New Bitmap(pic.Width, pic.Height)
        Dim myGraphic = Graphics.FromImage(bmpChart)
        Dim accPen As New Pen(colorAcc, 1)
        Dim posPen As New Pen(colorPos, 3)
        Dim stopPen As New Pen(Color.Red, 3)
        Dim z As UInteger
        Dim vertStatus As Byte
        Dim xStop As Integer
        ' Column X covers minutes 2X - 1 and 2X, so X from 2 to 717 stays within the array even
        ' for the seven-minute average.
        For X = 2 To 717
            If nightMode Then
                ' Night mode averages the two minutes of the column, and week mode divides the
                ' result by 4 again.
                z = ((AccTab(2 * X - 1) + AccTab(2 * X)) / 2)
                If weekMode Then z = CUInt(z / 4)
                myGraphic.DrawLine(accPen, X + Xo, bmpChart.Height - Yo - 2, X + Xo, bmpChart.Height - z - Yo - 2)
                ' A still column after a status was seen draws a bar from xStop, the last column
                ' that was moving or had no status, to X. Its height is Yo + status * 30 + 60
                ' above the bottom, so status 5 sits 240 pixels up and is drawn red.
                If z = 0 And vertStatus > 0 And nightMode Then
                    If vertStatus = 5 Then
                        myGraphic.DrawLine(stopPen, Xo + xStop, bmpChart.Height - Yo - (vertStatus * 30) - 60, Xo + X, bmpChart.Height - Yo - (vertStatus * 30) - 60)
                    Else
                        myGraphic.DrawLine(posPen, Xo + xStop, bmpChart.Height - Yo - (vertStatus * 30) - 60, Xo + X, bmpChart.Height - Yo - (vertStatus * 30) - 60)
                    End If
                Else
                    xStop = X
                End If
                ' The column takes the larger of its two minutes' statuses; vertStatus keeps that
                ' value until another nonzero status replaces it, and it affects only later
                ' columns.
                If PosTab(2 * X - 1) > 0 Or PosTab(2 * X) > 0 Then
                    vertStatus = PosTab(2 * X - 1)
                    If PosTab(2 * X) > vertStatus Then vertStatus = PosTab(2 * X)
                End If
            Else
                ' Day mode uses a seven-minute average around minute 2X; X = 100 averages minutes
                ' 197 to 203.
                z = ((AccTab(2 * X - 3) + AccTab(2 * X - 2) + AccTab(2 * X - 1) + AccTab(2 * X) + AccTab(2 * X + 1) + AccTab(2 * X + 2) + AccTab(2 * X + 3)) / 7)
                myGraphic.DrawLine(accPen, X + Xo, bmpChart.Height - Yo - 2, X + Xo, bmpChart.Height - z - Yo - 2)
            End If
            myGraphic.DrawLine(accPen, X + Xo, bmpChart.Height - Yo - 2, X + Xo, bmpChart.Height - z - Yo - 2)
        Next
        myGraphic.Dispose()
        accPen.Dispose()
        posPen.Dispose()
        stopPen.Dispose()
        ' The old bitmap is disposed before it is replaced so each redraw does not keep the
        ' previous image in memory.
        If pic.Image IsNot Nothing Then pic.Image.Dispose()
        pic.SizeMode = PictureBoxSizeMode.AutoSize
        pic.Image = bmpChart
    End Sub
    Private Sub paintChart1(ByRef pic As PictureBox)
        Dim bmpChart As New Bitmap(pic.Width, pic.Height)
        Dim myGraphic = Graphics.FromImage(bmpChart)
        Dim accPen As New Pen(colorAcc, 1)
        Dim posPen As New Pen(colorPos, 3)
        Dim stopPen As New Pen(Color.Red, 3)
        Dim z As UInteger
        Dim vertStatus As Byte
        Dim xStop As Integer
        For X = 2 To 1437
            If nightMode Then
                z = AccTab(X)
            Else
                ' A five-minute centred average, so X = 600 averages minutes 598 to 602; X starts
                ' at 2 so that X - 2 is never negative.
                z = ((AccTab(X - 2) + AccTab(X - 1) + AccTab(X) + AccTab(X + 1) + AccTab(X + 2)) / 5)
            End If
            myGraphic.DrawLine(accPen, X + Xo, bmpChart.Height - Yo - 2, X + Xo, bmpChart.Height - z - Yo - 2)
            ' The bar is drawn at the first moving minute after a still one. It runs from xStop,
            ' the first minute of the still run, and the status is then cleared.
            If vertStatus > 0 And z > 0 And nightMode Then
                If vertStatus = 5 Then
                    myGraphic.DrawLine(stopPen, Xo + xStop, bmpChart.Height - Yo - (vertStatus * 30) - 60, Xo + X, bmpChart.Height - Yo - (vertStatus * 30) - 60)
                Else
                    myGraphic.DrawLine(posPen, Xo + xStop, bmpChart.Height - Yo - (vertStatus * 30) - 60, Xo + X, bmpChart.Height - Yo - (vertStatus * 30) - 60)
                End If
                vertStatus = 0
            End If
            ' A status starts a run at X only when none is open; later statuses in the same run
            ' only change the bar's height.
            If PosTab(X) <> 0 Then
                If vertStatus = 0 Then xStop = X
                vertStatus = PosTab(X)
            End If
        Next
        myGraphic.Dispose()
        accPen.Dispose()
        posPen.Dispose()
        stopPen.Dispose()
        If pic.Image IsNot Nothing Then pic.Image.Dispose()
        pic.SizeMode = PictureBoxSizeMode.AutoSize
        pic.Image = bmpChart
    End Sub

    ''' <summary>
    ''' Chooses the paint method from the layout set in Load.
    ''' </summary>
    Private Sub paintChart()
        Select Case mode
            Case 1
                paintChart1(picChart1)
            Case 2
                paintChart2(picChart1)
            Case 3
                paintChart3(picChart1)
        End Select

    End Sub
    ''' <summary>
    ''' Stacks seven chart boxes 120 pixels apart, each 1472 pixels wide, and paints each from the
    ''' same arrays, so all seven show the same data.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        picChart1.Image = Nothing

        picChart1.Left = 12
        picChart2.Left = 12
        picChart3.Left = 12
        picChart4.Left = 12
        picChart5.Left = 12
        picChart6.Left = 12
        picChart7.Left = 12


        picChart1.Width = 1472
        picChart2.Width = 1472
        picChart3.Width = 1472
        picChart4.Width = 1472
        picChart5.Width = 1472
        picChart6.Width = 1472
        picChart7.Width = 1472

        picChart1.Height = 100
        picChart2.Height = 100
        picChart3.Height = 100
        picChart4.Height = 100
        picChart5.Height = 100
        picChart6.Height = 100
        picChart7.Height = 100

        picChart1.Top = 63
        picChart2.Top = 183
        picChart3.Top = 303
        picChart4.Top = 423
        picChart5.Top = 543
        picChart6.Top = 663
        picChart7.Top = 783

        paintChart1(picChart1)
        paintChart1(picChart2)
        paintChart1(picChart3)
        paintChart1(picChart4)
        paintChart1(picChart5)
        paintChart1(picChart6)
        paintChart1(picChart7)
    End Sub

    Private Sub picBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picBack.Click
        ' fileIndex stays within 0 to Files.Length - 1, or -1 when the folder is empty.
        If fileIndex <= 0 Then Exit Sub
        fileIndex -= 1
        readData(Files(fileIndex), 0)
        MakeChart()
    End Sub

    Private Sub picNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picNext.Click
        ' Stops at the last file; for an empty folder fileIndex is -1, which equals Files.Length -
        ' 1, so this also exits.
        If fileIndex = Files.Length - 1 Then Exit Sub
        fileIndex += 1
        readData(Files(fileIndex), 0)
        MakeChart()
    End Sub

    Private Sub picNight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picNight.Click
        nightMode = Not nightMode
        ' The theme is saved in the settings, so the next Load starts with it.
        My.Settings.nightMode = nightMode
        MakeForm()
    End Sub

    Private Sub picWeek_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picWeek.Click
        ' Week mode is not saved and changes only the narrow night-mode bars, which paintChart2
        ' divides by 4.
        weekMode = Not weekMode
        MakeForm()
    End Sub
End Class
