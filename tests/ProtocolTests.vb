''' <summary>The rules under the device jobs: which types are listed, the tooltip's decoding of the
''' advertisement, the sensors' conversions and the records that SaveCsvFile writes.</summary>
Public Class ProtocolTests
    <Fact>
    Sub DeviceShowTakesOnlyKnownTypes()
        Assert.True(DeviceShow(&H9304))
        Assert.True(DeviceShow(&HB200))
        Assert.False(DeviceShow(&H8500))
        Assert.False(DeviceShow(&H1234))
    End Sub

    Private Function Tip(ByVal manuf As UInt16, ByVal data() As Byte) As String
        Dim d As New modMireza.mireZa With {.Addr = "a1b2c3d4e5f6", .Manuf = manuf, .Power = -4, .Rssi = -61, .Data = data}
        Return CStr(CallPrivate(New frmScan, "MakeToolTip", d))
    End Function

    <Fact>
    Sub ToolTipDecodesAdvertisedData()
        ' The temperature comes from bytes 6 and 7 and the humidity from bytes 8 and 9, giving the
        ' same results as GetTemperature and GetHumidity below.
        Dim t As String = Tip(&H9304, {0, 0, 0, 0, &H8F, &HB, &H1E, &H19, &H1D, &H1A})
        Assert.StartsWith("A1:B2:C3:D4:E5:F6", t)
        Assert.Contains("BATT: LOW !", t)
        Assert.Contains("Tx Power: -4 dBm" & vbNewLine & "Rx Rssi: -61 dBm", t)
        Assert.Contains("Temp: " & (22.11).ToString("#0.00") & "°C", t)
        Assert.Contains("Humidity: " & (45.0).ToString("#0.00") & "%", t)
        Assert.EndsWith("XYZ: [2,-3,15]", t)

        ' Type 9200 shows no battery or humidity line, and its bytes 6 and 7, 0x0190, give 25.00.
        t = Tip(&H9200, {0, 0, 0, 0, 0, &H80, &H90, &H1})
        Assert.DoesNotContain("BATT", t)
        Assert.DoesNotContain("Humidity", t)
        Assert.EndsWith("Temp: " & (25.0).ToString("#0.00") & "°C" & vbNewLine & "XYZ: [?,?,?]", t)

        Assert.EndsWith("Temp: " & (25.0).ToString("#0.00") & "°C" & vbNewLine & "XYZ: [1,1,1]", Tip(&H9100, {0, 0, 0, 0, &H21, &H4, &H19, 0}))
        Assert.EndsWith("Rx Rssi: -61 dBm", Tip(&H8300, Nothing))
    End Sub

    <Fact>
    Sub TemperatureAndHumidityPerSensorType()
        Assert.Equal(22.11, GetTemperature({&H1E, &H19}, 0, &H9300), 2)
        ' For type 9300 the asserts fix the range from -30 at 0x0000 to 70 at 0xFFFF.
        Assert.Equal(-30.0, GetTemperature({0, 0}, 0, &H9300), 2)
        Assert.Equal(70.0, GetTemperature({&HFF, &HFF}, 0, &H9300), 2)
        ' For type 9200 the bytes fit a little-endian count of sixteenths: 0x0190 = 400 gives
        ' 25.0, while 0x0F00 reads 70.
        Assert.Equal(25.0, GetTemperature({&H90, &H1}, 0, &H9200), 2)
        Assert.Equal(-1.0, GetTemperature({&HF0, &H1F}, 0, &H9200), 2)
        Assert.Equal(70.0, GetTemperature({0, &HF}, 0, &H9200), 2)
        Assert.Equal(25.0, GetTemperature({0, &H19, 0}, 1, &H9100), 2)
        Assert.Equal(0.0, GetTemperature({&H1E, &H19}, 0, &H8300), 2)

        Assert.Equal(45.0, GetHumidity({&H1D, &H1A}, 0), 2)
        Assert.Equal(1.0, GetHumidity({0, 0}, 0), 2)
        Assert.Equal(100.0, GetHumidity({&HFF, &HFF}, 0), 2)
    End Sub

    <Fact>
    Sub ShortToolLinesAreSkipped()
        Dim line As DataReceivedEventArgs = CType(Activator.CreateInstance(GetType(DataReceivedEventArgs), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {"ok"}, Nothing), DataReceivedEventArgs)
        ' A two-character line must pass the handler without an exception. The event args are
        ' built through their non-public constructor.
        modMireza.InterProcOutputHandler(Nothing, line)
    End Sub

    Private Function Time(ByVal d As Date, ByVal byte5 As Byte) As Byte()
        Dim s() As Byte = BitConverter.GetBytes(CUInt((d - New Date(1970, 1, 1)).TotalSeconds))
        ' A time record is 0xA0, the seconds since 1970 in BitConverter's byte order, byte 5, then
        ' zeros.
        Return {&HA0, s(0), s(1), s(2), s(3), byte5, 0, 0}
    End Function

    ''' <summary>Saves the records as the newest end of the memory into a new folder, which it returns.</summary>
    Private Function Save(ByVal records()() As Byte, ByVal manuf As UInt16) As String
        Dim data(65535) As Byte
        For i As Integer = 0 To records.Length - 1
            ' Records fill the top of the buffer, so the newest ends at 65535. Seven records start
            ' at 65536 - 56 = 65480.
            records(i).CopyTo(data, 65536 - 8 * records.Length + 8 * i)
        Next
        Dim dir As String = NewFilePath()
        SaveCsvFile(dir, data, CUInt(8 * records.Length), manuf)
        Return dir
    End Function

    <Fact>
    Sub SaveCsvFileWritesOneFilePerDay()
        Dim records()() As Byte = {
            Time(New Date(2026, 12, 14, 23, 59, 0), 0),
            New Byte() {&H50, &HE8, &H3, 0, 0, &H34, &H21, 7},
            Time(New Date(2026, 12, 15, 0, 0, 0), 1),
            New Byte() {&HB0, &HFF, &HFF, &H1D, &H1A, 2, &HFF, &HFF},
            New Byte() {&HB0, &HFF, &HFF, &H1E, &H19, 1, &HFF, &HFF},
            New Byte() {&H80, &H11, &H22, &H33, &H44, &H55, &HFF, 5},
            New Byte() {&H80, &H11, &H22, &H33, &H44, &H66, 1, 2}}
        ' Names maps addresses to names for the 0x80 lines, and it is cleared so that no earlier
        ' entry applies.
        modMireza.Names.Clear()
        modMireza.Names.Add("00:11:22:33:44:55", "Kitchen")

        Dim dir As String = Save(records, &H9300)

        ' 0xE8 0x03 is 1000 little-endian, the activity of the 23:59 minute.
        Assert.Equal({"23:59:00;2;1000;308;7;2"}, File.ReadAllLines(Path.Combine(dir, "2026_12_14.csv")))
        ' The two 0xB0 records join into one status-1 line: temperature 22.112 from 1E 19 and
        ' humidity 45.00 from 1D 1A. Each 0x80 record gives a status-5 line, named from Names when
        ' possible, with 0xFF shown as -1.
        Assert.Equal({"00:00:00;1;" & (22.112).ToString("#0.000") & ";" & (45.0).ToString("#0.00"),
                      "00:00:00;5;Kitchen;-1;5",
                      "00:00:00;5;00:11:22:33:44:66;1;2"}, File.ReadAllLines(Path.Combine(dir, "2026_12_15.csv")))
    End Sub

    <Fact>
    Sub SaveCsvFileStartsAtRecordWithoutMoreAndTakesLargeImpulses()
        Dim records()() As Byte = {
            Time(New Date(2026, 12, 13, 10, 0, 0), 1),
            New Byte() {&H50, &HE8, &H3, 0, 0, &H34, &H21, 7},
            Time(New Date(2026, 12, 14, 10, 0, 0), 0),
            New Byte() {&H60, 0, 0, &H90, 1, 2, 3, 0}}

        Dim dir As String = Save(records, &H8300)

        ' Only the day of the time record whose byte 5 is 0 is written, and the 12-13 run before
        ' it is dropped.
        Assert.Equal({"2026_12_14.csv"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)))
        Assert.Equal({"10:00:00;2;3072;1;2;3"}, File.ReadAllLines(Path.Combine(dir, "2026_12_14.csv")))
    End Sub
End Class
