''' <summary>
''' Lists nearby devices found by a timed scan, followed by folders that hold CSV files. Device rows
''' always come first, and devicesCount marks where they end, so any row at or past that index is a
''' folder. A scan initialises the dongle once, starts advertising and scanning, and adds rows as
''' modMireza raises NewName. The timer then ends the scan and appends the folders. A double-click
''' either opens a folder or logs in to a device, and after the device session the folder rows are
''' rebuilt.
''' </summary>
Public Class frmScan
    ''' <summary>
    ''' Set once Init succeeds, so later scans skip Init and FormClosing knows whether Deinit is
    ''' needed.
    ''' </summary>
    Private dongleFind As Boolean
    ''' <summary>
    ''' Number of device rows at the top of lsvDevices; the click, right-click and rebuild code use
    ''' it as the boundary to the folder rows.
    ''' </summary>
    Private devicesCount As Integer
    Private devicesIndex(999) As Integer

    Private Sub frmScan_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Deinit runs only if some scan got the dongle to initialise.
        If dongleFind Then modMireza.Deinit()
    End Sub

    Private Sub frmScan_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim myDir As String = New IO.FileInfo(Application.ExecutablePath).DirectoryName

        Me.Text = AppName
        ' With the check off, handlers for modMireza events may update controls without Invoke,
        ' whichever thread raises them.
        CheckForIllegalCrossThreadCalls = False

        pnlTitle.BackColor = Color.FromArgb(51, 56, 60)

        picScan.BackColor = FindColor

        txtAdvPswd.BackColor = Color.FromArgb(51, 56, 60)

        txtAdvPswd.MaxLength = 16

        lsvDevices.ShowItemToolTips = True

        ' Firmware progress from modMireza is shown in lblWait as a percentage.
        AddHandler modMireza.EvnFirmwarePercent, AddressOf ShowPercent


        ' The logo is optional: it is centred vertically in the title panel if it fits, otherwise
        ' pinned to the top.
        If IO.File.Exists(myDir + "\logo.png") Then
            picLogo.Image = New Bitmap(IO.Path.Combine(myDir, "logo.png"))

            If picLogo.Height <= pnlTitle.Height Then
                ' BitMap height
                picLogo.Top = (pnlTitle.Height - picLogo.Height) / 2
            Else
                picLogo.Height = picLogo.Height
                picLogo.Top = 0
            End If

            ' The logo is right-aligned with a 20 px margin; Resize repeats this placement.
            picLogo.Left = Me.Width - picLogo.Width - 20
        End If
        ' At startup no scan has run, so devicesCount is 0 and every row ShowFiles adds counts as
        ' a folder.
        AddHandler modMireza.NewName, AddressOf NewDevice
        ShowFiles()
    End Sub

    Private Sub frmScan_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        pnlTitle.Width = Me.Width
        lsvDevices.Width = Me.Width - 8
        ' The list fills the form down to 34 px above its bottom edge.
        lsvDevices.Height = Me.Height - lsvDevices.Top - 34

        picLogo.Left = Me.Width - picLogo.Width - 20
    End Sub

    Private Sub picScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picScan.Click

        ShowAction(True)

        lblWait.Text = GetStringMsg("dongle_find")
        ' return if no dongle
        If dongleFind = False Then
            ' Init is tried only while no dongle is known; on failure the controls are restored
            ' and the scan never starts.
            If modMireza.Init(0) = False Then
                ShowAction(False)
                MsgBox(GetStringMsg("dongle_no"), MsgBoxStyle.Critical)
                Exit Sub
            End If
        End If

        dongleFind = True
        ' Clearing also drops the folder rows; the timer adds them back once the scan ends.
        lsvDevices.Items.Clear()
        ' The text box password, up to 16 characters, is used for advertising here and for Login
        ' later.
        modMireza.AdvStart(0, txtAdvPswd.Text)

        modMireza.ScanStart()
        timScan.Enabled = True

        devicesCount = 0
    End Sub

    Private Sub NewDevice(ByVal device As modMireza.mireZa)
        Dim iconKey As String
        Dim lvi As ListViewItem
        Dim man As UInt16 = device.Manuf

        ' Only reports with bit 15 of Manuf set are listed. The icon key uses the first two hex
        ' digits of Manuf, and bit 2 prefers a "deve_" icon. For example, &HA304 gives "deve_a3"
        ' if that icon exists, then "dev_a3", then "dev_0".
        If (device.Manuf And &H8000) = &H8000 Then
            If DeviceShow(man) Then
                If (device.Manuf And &H4) = &H4 Then
                    iconKey = "deve_" & Hex$(man).Substring(0, 2).ToLower
                    If Not imlIcons.Images.ContainsKey(iconKey) Then
                        iconKey = "dev_" & Hex$(man).Substring(0, 2).ToLower
                    End If
                Else
                    iconKey = "dev_" & Hex$(man).Substring(0, 2).ToLower
                End If

                If Not imlIcons.Images.ContainsKey(iconKey) Then
                    iconKey = "dev_0"
                End If

                ' Reports without a name are dropped. Tag keeps the address that GetDevice and
                ' Login receive on double-click.
                If device.Name <> "" Then
                    Debug.Print(device.Name & "   " & device.Manuf.ToString("X4"))
                    lvi = lsvDevices.Items.Add(device.Name, iconKey)
                    lvi.Tag = device.Addr
                    lvi.ToolTipText = MakeToolTip(device)
                    ' Counting each device row keeps the folder rows appended later past this
                    ' boundary.
                    devicesCount = devicesCount + 1
                End If
            End If
        End If
    End Sub

    Private Sub timScan_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timScan.Tick
        ' Static keeps the count between ticks. Ticks 0 to 9 show 0% to 90%, and the eleventh
        ' stops advertising and scanning and resets the count for the next scan.
        Static tickCount As Integer

        If tickCount < 10 Then
            lblWait.Text = (tickCount * 10) & "%"
            tickCount += 1
        Else
            tickCount = 0

            modMireza.AdvStop()
            modMireza.ScanStop()

            timScan.Enabled = False

            ShowAction(False)
            ' Folders are appended after the device rows, at indexes from devicesCount on.
            ShowFiles()

        End If
    End Sub

    Private Function MakeToolTip(ByVal device As modMireza.mireZa) As String
        Dim tip As String
        Dim man As UInt16
        Dim dat As UInt16
        Dim num As Int32

        ' Addr needs at least 12 characters, which are split into pairs; "a1b2c3d4e5f6" becomes
        ' "A1:B2:C3:D4:E5:F6".
        tip = device.Addr.Substring(0, 2) & ":" & device.Addr.Substring(2, 2) & ":" & device.Addr.Substring(4, 2) & ":" & device.Addr.Substring(6, 2) & ":" & device.Addr.Substring(8, 2) & ":" & device.Addr.Substring(10, 2)
        tip = tip.ToUpper

        tip = tip & vbNewLine & "-----------------------------"

        ' Bit 2 of Manuf is the same bit that selects the "deve_" icon in NewDevice.
        If (device.Manuf And 4) Then
            tip = tip & vbNewLine
            tip = tip & vbNewLine & "BATT: LOW !"
            tip = tip & vbNewLine
            tip = tip & vbNewLine & "-----------------------------"
        End If

        tip = tip & vbNewLine & "Tx Power: " & device.Power.ToString & " dBm"
        tip = tip & vbNewLine & "Rx Rssi: " & device.Rssi.ToString & " dBm"

        ' With no payload, the tip holds only the address, power and RSSI.
        If IsNothing(device.Data) Then
            Return tip
        End If

        ' The high byte selects the sensor type. All three types read temperature at offset 6 and
        ' packed axes at offset 4; only SENSOR_3 also reads humidity at offset 8.
        man = CUShort(device.Manuf And &HFF00)
        If man = DEVICE_ALARM_SENSOR_3 Then
            tip = tip & vbNewLine & "Temp: " & GetTemperature(device.Data, 6, man).ToString("#0.00") & "°C"
            tip = tip & vbNewLine & "Humidity: " & GetHumidity(device.Data, 8).ToString("#0.00") & "%"

            dat = BitConverter.ToUInt16(device.Data, 4)
            ' When bit 15 of the word is set, all three axes are shown as unknown.
            If (dat And &H8000) Then
                tip = tip & vbNewLine & "XYZ: [?,?,?]"
            Else
                ' Each axis is a 5-bit field (bits 10-14, 5-9 and 0-4), and a set bit 4 subtracts
                ' 31. So 30 gives -1, 16 gives -15 and 15 stays 15.
                num = (dat >> 10) And &H1F
                If (num And &H10) > 0 Then num -= 31
                tip = tip & vbNewLine & "XYZ: [" & num.ToString

                num = (dat >> 5) And &H1F
                If (num And &H10) > 0 Then num -= 31
                tip = tip & "," & num.ToString

                num = dat And &H1F
                If (num And &H10) > 0 Then num -= 31
                tip = tip & "," & num.ToString & "]"
            End If

        ElseIf man = DEVICE_ALARM_SENSOR_2 Then
            tip = tip & vbNewLine & "Temp: " & GetTemperature(device.Data, 6, man).ToString("#0.00") & "°C"

            dat = BitConverter.ToUInt16(device.Data, 4)
            If (dat And &H8000) Then
                tip = tip & vbNewLine & "XYZ: [?,?,?]"
            Else
                ' Same axis decoding as for SENSOR_3.
                num = (dat >> 10) And &H1F
                If (num And &H10) > 0 Then num -= 31
                tip = tip & vbNewLine & "XYZ: [" & num.ToString

                num = (dat >> 5) And &H1F
                If (num And &H10) > 0 Then num -= 31
                tip = tip & "," & num.ToString

                num = dat And &H1F
                If (num And &H10) > 0 Then num -= 31
                tip = tip & "," & num.ToString & "]"
            End If

        ElseIf man = DEVICE_ALARM_SENSOR_1 Then
            tip = tip & vbNewLine & "Temp: " & GetTemperature(device.Data, 6, man).ToString("#0.00") & "°C"

            dat = BitConverter.ToUInt16(device.Data, 4)
            If (dat And &H8000) Then
                tip = tip & vbNewLine & "XYZ: [?,?,?]"
            Else
                ' Same axis decoding as for SENSOR_3.
                num = (dat >> 10) And &H1F
                If (num And &H10) > 0 Then num -= 31
                tip = tip & vbNewLine & "XYZ: [" & num.ToString

                num = (dat >> 5) And &H1F
                If (num And &H10) > 0 Then num -= 31
                tip = tip & "," & num.ToString

                num = dat And &H1F
                If (num And &H10) > 0 Then num -= 31
                tip = tip & "," & num.ToString & "]"
            End If
        End If

        Return tip
    End Function

    Private Sub lsvDevices_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.LabelEditEventArgs) Handles lsvDevices.AfterLabelEdit

        ' LabelEdit is switched off again so that only the rename menu can start an edit.
        lsvDevices.LabelEdit = False

        ' Under Mono the edit box keeps the Return's line feed in the label, and a click elsewhere
        ' clears the selection before the edit ends: the item comes from e.Item, the name without it.
        Dim item As ListViewItem = lsvDevices.Items(e.Item)
        Dim label As String = If(e.Label Is Nothing, Nothing, e.Label.TrimEnd(ControlChars.Lf))

        ' A Nothing label means the edit ended without a new text, so the name stays as it was.
        If label Is Nothing Then
            Exit Sub
        ElseIf label = "" Then
            ' An empty name is rejected and the old label stays.
            e.CancelEdit = True
            Exit Sub
        ElseIf label <> item.SubItems(0).Text Then
            ' Directory.Move throws if the new name already exists or is not a valid folder name;
            ' the edit is then cancelled and the folder keeps its name.
            Try
                ' Each folder row's text is the folder name under FilePath, so renaming the row
                ' renames the folder.
                IO.Directory.Move(FilePath & "\" & item.SubItems(0).Text, FilePath & "\" & label)
            Catch ex As Exception
                e.CancelEdit = True
                Exit Sub
            End Try
        End If
        ' The item shows the name as it is on disk, not the label with its line feed.
        e.CancelEdit = True
        item.Text = label
    End Sub

    Private Sub lsvDevices_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lsvDevices.DoubleClick
        Dim advertising As Boolean

        ' Double-clicks are ignored while a scan or connection shows the wait picture.
        If picWait.Visible Then Exit Sub
        ' open file
        If lsvDevices.SelectedItems(0).Index >= devicesCount Then
            ' FileClick receives the folder name relative to FilePath.
            FileClick(lsvDevices.SelectedItems(0).SubItems(0).Text)
            Exit Sub
        End If

        ' login to device
        CurrDevice = modMireza.GetDevice(lsvDevices.SelectedItems(0).Tag)
        ' The device's icon is kept in DeviceImage for use after login.
        DeviceImage = imlIcons.Images(lsvDevices.SelectedItems(0).ImageKey)
        If IsNothing(CurrDevice) Then Exit Sub

        lblWait.Text = GetStringMsg("connecting")

        ShowAction(True)

        DevicePswd = txtAdvPswd.Text

        ' check if advertising is needed
        If ((CurrDevice.Manuf And &HFF00) = DEVICE_CONTROL_POINT) Or ((CurrDevice.Manuf And &HFF00) = DEVICE_SCANNER) Or ((CurrDevice.Manuf And &HFF00) = DEVICE_CARE_RELAY) Then
            ' Login is asked to advertise only for the control point, scanner and care relay
            ' types.
            advertising = True
        End If

        If modMireza.Login(lsvDevices.SelectedItems(0).Tag, DevicePswd, advertising) = False Then
            ' A failed login disconnects and restores the controls, leaving the list untouched.
            modMireza.Disconnect()
            ShowAction(False)
            Exit Sub
        End If

        lblWait.Text = GetStringMsg("read_data")

        DeviceClick()
        ShowAction(False)


        ' Removing from the last row down keeps the remaining indexes valid; the device rows
        ' before devicesCount stay, and the folders are read from disk again.
        For i As Integer = lsvDevices.Items.Count - 1 To devicesCount Step -1
            lsvDevices.Items(i).Remove()
        Next
        ShowFiles()
    End Sub

    ''' <summary>
    ''' Toggles the busy state. picWait.Visible doubles as the busy flag that DoubleClick checks.
    ''' </summary>
    Sub ShowAction(ByVal show As Boolean)
        If show Then
            lblWait.Visible = True
            picWait.Visible = True
            picScan.Enabled = False
            txtAdvPswd.Enabled = False

            Me.Cursor = Cursors.WaitCursor
        Else
            picWait.Visible = False
            lblWait.Visible = False
            picScan.Enabled = True
            txtAdvPswd.Enabled = True

            Me.Cursor = Cursors.Default
        End If
    End Sub

    Private Sub ShowFiles()
        Dim dirs() As String
        Dim files() As String
        Dim path As String
        Dim progLen As Integer

        ' With FilePath empty, no folders are listed.
        If FilePath = "" Then Exit Sub

        If IO.Directory.Exists(FilePath) Then
            dirs = IO.Directory.GetDirectories(FilePath)

            progLen = Len(FilePath)

            For Each path In dirs
                files = IO.Directory.GetFiles(path, "*.csv")
                If files.Length > 0 Then
                    ' Only subfolders with at least one CSV file are listed, by name relative to
                    ' FilePath; "C:\data\run1" under "C:\data" becomes "run1".
                    lsvDevices.Items.Add(path.Substring(progLen + 1), "folder")
                End If
            Next path
        End If
    End Sub

    Private Sub ShowPercent(ByVal percent As Byte)
        lblWait.Text = percent & "%"
    End Sub

    Private Sub lsvDevices_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lsvDevices.MouseClick
        If e.Button = MouseButtons.Right Then
            ' The context menu opens only on folder rows.
            If lsvDevices.SelectedItems(0).Index >= devicesCount Then
                cmsFile.Show(lsvDevices, e.Location)
            End If
        End If
    End Sub

    Private Sub mnuName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuName.Click
        ' Editing is enabled for this one edit; AfterLabelEdit disables it again.
        lsvDevices.LabelEdit = True
        lsvDevices.SelectedItems(0).BeginEdit()
    End Sub

    Private Sub mnuOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpen.Click
        FileClick(lsvDevices.SelectedItems(0).SubItems(0).Text)
    End Sub

    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click

        If MsgBox("Czy usunąć folder" & lsvDevices.SelectedItems(0).SubItems(0).Text, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ' The folder and its contents are deleted recursively. Folder rows sit after the
            ' device rows, so removing one leaves devicesCount correct.
            System.IO.Directory.Delete(FilePath & "\" & lsvDevices.SelectedItems(0).SubItems(0).Text, True)
            lsvDevices.Items.Remove(lsvDevices.SelectedItems(0))
        End If
    End Sub


End Class
