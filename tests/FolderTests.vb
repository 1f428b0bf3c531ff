''' <summary>The jobs on saved data folders: list, open, chart, rename, delete, and the logo.</summary>
Public Class FolderTests
    ''' <summary>
    ''' Each test starts in day view, because the setting is shared between tests and
    ''' ChartButtonsStepNightAndWeek saves it as true.
    ''' </summary>
    Sub New()
        prisaTix.My.Settings.nightMode = False
    End Sub

    <Fact>
    Sub StartListsOnlyFoldersHoldingCsvFiles()
        ' Notes holds only a text file, so it is not listed.
        NewFilePath("Sensor", "Notes")
        WriteCsv("Sensor", "2026_12_15")
        File.WriteAllText(Path.Combine(FilePath, "Notes", "a.txt"), "")

        Dim frm As New frmScan
        frm.Show()
        Assert.Equal(AppName, frm.Text)
        Assert.Equal({"Sensor"}, ItemTexts(frm))
        Assert.Equal("folder", frm.lsvDevices.Items(0).ImageKey)
        frm.Close()
    End Sub

    <Fact>
    Sub DoubleClickOpensNewestDay()
        NewFilePath("Sensor")
        WriteCsv("Sensor", "2026_12_14")
        WriteCsv("Sensor", "2026_12_15")
        Dim frm As New frmScan
        frm.Show()

        frm.lsvDevices.Items(0).Selected = True
        Raise(frm.lsvDevices, "DoubleClick")

        Dim chart As frmChart = OpenChart()
        Assert.Equal("Sensor", chart.Text)
        ' The newest day file opens, and its date is shown as day, month and year joined by
        ' dashes.
        Assert.Equal("15-12-2026", chart.lblDate1.Text)
        Assert.Equal(New Date(2026, 12, 15).ToString("dddd"), chart.lblDay1.Text)
        chart.Close()

        ' A folder emptied after it was listed opens a blank chart.
        Array.ForEach(Directory.GetFiles(Path.Combine(FilePath, "Sensor")), AddressOf File.Delete)
        ' The item is still selected, and the chart must open and step back even with no day
        ' files.
        Raise(frm.lsvDevices, "DoubleClick")
        chart = OpenChart()
        Raise(chart.picBack, "Click")
        Assert.Equal("Sensor", chart.Text)
        chart.Close()
        frm.Close()
    End Sub

    <Fact>
    Sub ChartButtonsStepNightAndWeek()
        NewFilePath("Sensor")
        WriteCsv("Sensor", "2026_12_14", "23:00:00;2;200;0;0;0")
        WriteCsv("Sensor", "2026_12_15", "01:00:00;2;100;0;0;0")
        Dim frm As New frmScan
        frm.Show()
        frm.lsvDevices.Items(0).Selected = True
        frm.mnuOpen.PerformClick()
        Dim chart As frmChart = OpenChart()

        Raise(chart.picBack, "Click")
        Assert.Equal("14-12-2026", chart.lblDate1.Text)
        ' There is no file before 12-14, so a second Back keeps 12-14. Likewise the second Next
        ' stays on 15-12.
        Raise(chart.picBack, "Click")
        Assert.Equal("14-12-2026", chart.lblDate1.Text)
        Raise(chart.picNext, "Click")
        Raise(chart.picNext, "Click")
        Assert.Equal("15-12-2026", chart.lblDate1.Text)

        ' Night view shows the evening of 12-14 with the morning of 12-15, so both date labels are
        ' filled.
        Raise(chart.picNight, "Click")
        Assert.Equal("14-12-2026", chart.lblDate1.Text)
        Assert.Equal("15-12-2026", chart.lblDate2.Text)
        Assert.True(chart.lblDate2.Visible)
        ' Saving and reloading shows that switching to night view stored the setting.
        prisaTix.My.Settings.Save()
        prisaTix.My.Settings.Reload()
        Assert.True(prisaTix.My.Settings.nightMode)

        Dim before As Integer = AccPixels(chart)
        Raise(chart.picWeek, "Click")
        ' The week view still draws activity, but in fewer pixels than the night view.
        Assert.InRange(AccPixels(chart), 1, before - 1)
        chart.Close()

        FileClick("Sensor")
        ' A chart opened later starts in night view from the stored setting.
        Assert.True(OpenChart().lblDate2.Visible)
        OpenChart().Close()
        frm.Close()
    End Sub

    ''' <summary>
    ''' Counts the pixels of exactly the colour the test takes as the activity bars'.
    ''' </summary>
    Private Function AccPixels(ByVal chart As frmChart) As Integer
        Dim bmp As Bitmap = CType(chart.picChart1.Image, Bitmap)
        Dim count As Integer
        For x As Integer = 0 To bmp.Width - 1
            For y As Integer = 0 To bmp.Height - 1
                If bmp.GetPixel(x, y).ToArgb() = Color.FromArgb(230, 253, 17).ToArgb() Then count += 1
            Next
        Next
        Return count
    End Function

    <Fact>
    Sub RenameMovesFolderAndEmptyNameCancels()
        NewFilePath("Old")
        WriteCsv("Old", "2026_12_15")
        Dim frm As New frmScan
        frm.Show()
        frm.lsvDevices.Items(0).Selected = True
        Raise(frm.lsvDevices, "MouseClick", New MouseEventArgs(MouseButtons.Right, 1, 10, 10, 0))
        ' A right click on a selected item shows the folder menu, whose Name entry starts the
        ' label edit.
        Assert.True(frm.cmsFile.Visible)
        frm.mnuName.PerformClick()

        ' Under Mono a label ended with Return keeps its line feed.
        Dim empty As New LabelEditEventArgs(0, vbLf)
        ' A label of only a line feed counts as empty, so the edit is cancelled and the folder
        ' keeps its name.
        Raise(frm.lsvDevices, "AfterLabelEdit", empty)
        Assert.True(empty.CancelEdit)
        Assert.Equal({"Old"}, Directory.GetDirectories(FilePath).Select(Function(d) Path.GetFileName(d)))

        ' A click on the list's empty area clears the selection before the edit ends.
        frm.lsvDevices.SelectedItems.Clear()
        ' With no selection, the rename has to find the folder through the event's item index. The
        ' line feed is dropped, giving New.
        Raise(frm.lsvDevices, "AfterLabelEdit", New LabelEditEventArgs(0, "New" & vbLf))
        Assert.Equal({"New"}, Directory.GetDirectories(FilePath).Select(Function(d) Path.GetFileName(d)))
        Assert.True(File.Exists(Path.Combine(FilePath, "New", "2026_12_15.csv")))
        Assert.Equal({"New"}, ItemTexts(frm))

        ' A name that is already taken cancels the edit.
        Directory.CreateDirectory(Path.Combine(FilePath, "Taken"))
        Dim taken As New LabelEditEventArgs(0, "Taken" & vbLf)
        Raise(frm.lsvDevices, "AfterLabelEdit", taken)
        ' The edit is cancelled, and New keeps both its file and its list item.
        Assert.True(taken.CancelEdit)
        Assert.True(File.Exists(Path.Combine(FilePath, "New", "2026_12_15.csv")))
        Assert.Equal({"New"}, ItemTexts(frm))
        frm.Close()
    End Sub

    <Fact>
    Sub DeleteRemovesFolderWhenAnsweredYes()
        NewFilePath("Gone")
        WriteCsv("Gone", "2026_12_15")
        Dim frm As New frmScan
        frm.Show()
        frm.lsvDevices.Items(0).Selected = True

        Using dlg As New Dialogs
            ' Exactly one message appears, the delete question. The dialog helper's answer then
            ' removes both the folder and its list item.
            frm.mnuDelete.PerformClick()
            Assert.Single(dlg.Texts)
        End Using
        Assert.False(Directory.Exists(Path.Combine(FilePath, "Gone")))
        Assert.Empty(frm.lsvDevices.Items)
        frm.Close()
    End Sub

    <Fact>
    Sub LogoBesideProgramShowsAtRightOfTitle()
        NewFilePath()
        Dim logo As String = Path.Combine(New FileInfo(Application.ExecutablePath).DirectoryName, "logo.png")
        Using bmp As New Bitmap(40, 20)
            bmp.Save(logo, Imaging.ImageFormat.Png)
        End Using
        Try
            Dim frm As New frmScan
            frm.Show()
            Assert.Equal(New Size(40, 20), frm.picLogo.Image.Size)
            ' The logo sits 20 px from the form's right edge. With a 500 px wide form its left is
            ' 500 - 40 - 20 = 440.
            Assert.Equal(frm.Width - 40 - 20, frm.picLogo.Left)
            frm.Close()
        Finally
            ' The logo file is removed even if an assert fails, so it cannot show up in other
            ' tests.
            File.Delete(logo)
        End Try
    End Sub
End Class
