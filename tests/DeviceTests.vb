''' <summary>The device jobs through frmScan and the btcli stand-in: scan, read, close.</summary>
Public Class DeviceTests
    ''' <summary>
    ''' Start is two minutes before midnight, so the Memory records give 23:58 and 23:59 on 12-14
    ''' and 00:00 on 12-15. The first start record carries 0 in byte 5 and the midnight one carries
    ''' 1. The array's first entry is the memory file named in each device line.
    ''' </summary>
    Private Shared ReadOnly Start As Date = New Date(2026, 12, 14, 23, 58, 0)

    ''' <summary>A start record, two activity minutes, a time record at midnight, one more minute.</summary>
    Private Shared ReadOnly Memory() As String = {"mem.txt",
        "A0" & BitConverter.ToString(BitConverter.GetBytes(CUInt((Start - New Date(1970, 1, 1)).TotalSeconds))).Replace("-", "") & "000000",
        "5064000000100005", "5000000000100005",
        "A0" & BitConverter.ToString(BitConverter.GetBytes(CUInt((Start.AddMinutes(2) - New Date(1970, 1, 1)).TotalSeconds))).Replace("-", "") & "010000",
        "5032000000100005"}

    Private Function Scan() As frmScan
        Dim frm As New frmScan
        frm.Show()
        Raise(frm.picScan, "Click")
        WaitUntil(Function() Not frm.timScan.Enabled)
        Return frm
    End Function

    Private Function Read(ByVal frm As frmScan, ByVal name As String, ByVal pswd As String) As List(Of String)
        frm.txtAdvPswd.Text = pswd
        frm.lsvDevices.Items.Cast(Of ListViewItem).First(Function(i) i.Text = name).Selected = True
        Using dlg As New Dialogs
            ' A double-click on a device runs the connect, login with txtAdvPswd and read path.
            ' The message it shows is read back from dlg.Texts.
            Raise(frm.lsvDevices, "DoubleClick")
            Return dlg.Texts
        End Using
    End Function

    Private Function BtcliCount() As Integer
        ' Counts every process whose command line holds btcli.exe by reading /proc. It works only
        ' on Linux and also sees btcli processes left by earlier tests.
        Return Directory.GetDirectories("/proc").Count(Function(d)
                                                            Try
                                                                Return File.ReadAllText(d & "/cmdline").Contains("btcli.exe")
                                                            Catch
                                                                Return False
                                                            End Try
                                                        End Function)
    End Function

    <Fact>
    Sub ScanWithoutDongleSaysSo()
        ' Without BTCLI_DEVICES the btcli stub prints HCI TRANSPORT FAILED and stops, which the
        ' scan must report as dongle_no.
        Environment.SetEnvironmentVariable("BTCLI_DEVICES", Nothing)
        NewFilePath()
        Dim frm As New frmScan
        frm.Show()
        Using dlg As New Dialogs
            Raise(frm.picScan, "Click")
            Assert.Equal({GetStringMsg("dongle_no")}, dlg.Texts)
        End Using
        frm.Close()
    End Sub

    <Fact>
    Sub ScanListsNamedDevicesOfKnownTypesThenFolders()
        ' A3 has no name and type 8500 fails DeviceShow, so only A1 and A2 are listed, ahead of
        ' the saved folder.
        Devices({"0000000000A1;Sensor A;9304;000000008F0B1E191D1A;-4;-61;;",
                 "0000000000A2;Relay;B000;;0;-70;;",
                 "0000000000A3;;9100;0000000000801900;-8;-80;;",
                 "0000000000A4;Odd;8500;;0;-70;;"})
        NewFilePath("Saved")
        WriteCsv("Saved", "2026_12_15")

        Dim frm As frmScan = Scan()

        Assert.Equal({"Sensor A", "Relay", "Saved"}, ItemTexts(frm))
        Assert.Equal({"deve_93", "dev_b0", "folder"}, frm.lsvDevices.Items.Cast(Of ListViewItem).Select(Function(i) i.ImageKey))
        Assert.StartsWith("00:00:00:00:00:A1", frm.lsvDevices.Items(0).ToolTipText)
        Assert.Contains("XYZ: [2,-3,15]", frm.lsvDevices.Items(0).ToolTipText)
        frm.Close()
    End Sub

    <Fact>
    Sub ReadWritesOneCsvFilePerDayAndEmptiesDevice()
        ' The btcli stub connects type B200 only after the dongle advertises. The password is not
        ' ASCII, so the key the app derives must match the stub's UTF-8 bytes for the login to
        ' pass.
        Devices({"0000000000B1;Point;B200;;0;-60;hasło;mem.txt"}, Memory)
        Dim dir As String = NewFilePath()
        Dim frm As frmScan = Scan()

        Assert.Equal({GetStringMsg("success")}, Read(frm, "Point", "hasło"))
        ' The midnight time record splits the read into two day files. The activity bytes 0x64 and
        ' 0x32 give 100 and 50.
        Assert.Equal({"23:58:00;2;100;16;5;0", "23:59:00;2;0;16;5;0"}, File.ReadAllLines(Path.Combine(dir, "Point", "2026_12_14.csv")))
        Assert.Equal({"00:00:00;2;50;16;5;0"}, File.ReadAllLines(Path.Combine(dir, "Point", "2026_12_15.csv")))
        ' The device and its new data folder are both listed under the name Point.
        Assert.Equal({"Point", "Point"}, ItemTexts(frm))

        FileClick("Point")
        Assert.Equal("Point", OpenChart().Text)
        OpenChart().Close()

        ' The first read emptied the memory, so a second read adds no lines to the 12-14 file.
        Assert.Equal({GetStringMsg("success")}, Read(frm, "Point", "hasło"))
        Assert.Equal(2, File.ReadAllLines(Path.Combine(dir, "Point", "2026_12_14.csv")).Length)
        frm.Close()
    End Sub

    <Fact>
    Sub WrongOrEmptyPasswordWritesNothing()
        Devices({"0000000000C1;Meter;8300;;0;-60;secret;mem.txt"}, Memory)
        Dim dir As String = NewFilePath()
        Dim frm As frmScan = Scan()

        Assert.Equal({GetStringMsg("bad_pswd")}, Read(frm, "Meter", "wrong"))
        Assert.Equal({GetStringMsg("bad_pswd")}, Read(frm, "Meter", ""))
        ' A failed login creates no folder.
        Assert.False(Directory.Exists(Path.Combine(dir, "Meter")))
        frm.Close()
    End Sub

    <Fact>
    Sub ClosingAfterScanQuitsBtcli()
        Devices({"0000000000D1;Sensor;9300;;0;-60;;"})
        NewFilePath()
        ' An earlier test's btcli may still be ending after its quit.
        WaitUntil(Function() BtcliCount() = 0, 3000)
        Dim before As Integer = BtcliCount()
        Dim frm As frmScan = Scan()
        ' Scanning starts one btcli process, and closing the form must end it.
        Assert.Equal(before + 1, BtcliCount())

        frm.Close()
        WaitUntil(Function() BtcliCount() = before, 3000)
        Assert.Equal(before, BtcliCount())
    End Sub

    <Fact>
    Sub PageIsReadInSeveralBlobPieces()
        Dim records As New List(Of String) From {"mem.txt"}
        ' 16 records of 8 bytes fill exactly one 128-byte page.
        For i As Integer = 0 To 15
            records.Add((&H1122334455660000L + i).ToString("X16"))
        Next
        Devices({"0000000000E1;Sensor;9300;;0;-60;;mem.txt"}, records.ToArray())
        Assert.True(modMireza.Init(0))
        Assert.Equal(1, modMireza.Connect("0000000000E1"))

        modMireza.ReadByUuid(modMireza.UUID_EEPROM_CONTROL)
        ' Control command 3 sets the page address from bytes 2 and 3, here 0.
        Assert.Equal(1, modMireza.WriteAck(modMireza.CharacteristicHandle, {3, 1, 0, 0}))
        modMireza.ReadByUuid(modMireza.UUID_EEPROM_PAGE)
        ' A Read answer carries 22 bytes, so 128 needs five more Read Blob answers at offsets 22,
        ' 44, 66, 88 and 110. The stub serves them from the value kept at the Read, though that
        ' Read already moved its page address back by 128.
        Assert.Equal(128, modMireza.ReadByHandle(modMireza.CharacteristicHandle))
        Assert.Equal(String.Join("", records.Skip(1)), BitConverter.ToString(modMireza.CharacteristicValue).Replace("-", ""))

        modMireza.Disconnect()
        modMireza.Deinit()
    End Sub
End Class
