' Stand-in for the btcli console tool, the USB Bluetooth Low Energy dongle it drives and the sensors
' around it; none of them is here. It reads commands from standard input and prints the lines that
' modMireza parses. The devices come from the file named by BTCLI_DEVICES, one a line, fields split
' by ';': address; name; type (4 hex digits); manufacturer data (hex); Tx power; RSSI; password;
' memory file (one 8-byte record as 16 hex digits a line, oldest first, relative to the devices file).
Module btcli
    Const DongleName As String = "btcli"
    Const DongleAddr As String = "00025B0A11CE"

    Const H_NAME As UInt16 = &H3
    Const H_SET_PASSWORD As UInt16 = &H10
    Const H_PASSWORD As UInt16 = &H12
    Const H_CONTROL As UInt16 = &H20
    Const H_PAGE As UInt16 = &H22

    Class Device
        Public Addr, Name, Pswd As String
        Public Manuf As UInt16
        Public ManufData() As Byte
        Public Power, Rssi As SByte
        Public Memory(65535) As Byte
        Public WritePtr, PageAddr As Integer
        Public Register As Byte
        Public Circular, Recording, LoggedIn As Boolean
        Public Clock As Date
        Public Challenge(15) As Byte
        Public LastHandle As UInt16
        Public LastValue() As Byte
    End Class

    Dim devices As New List(Of Device)
    Dim characteristics As New Dictionary(Of String, UInt16) From {
        {"2A00", H_NAME},
        {"A4B4AB98DA12FFD665732D8F8679DB2D", H_SET_PASSWORD},
        {"A466164E6877D539D38CB26BFA7B7455", H_PASSWORD},
        {"0000CB4C5EFD45BEB5BE158DF376D8AD", H_CONTROL},
        {"0000CB4D5EFD45BEB5BE158DF376D8AD", H_PAGE}}
    Dim scanning, advertised As Boolean
    Dim connected As Device
    Dim connection As String
    Dim connectionCount As Integer
    Dim random As New Random()
    Dim outLock As New Object

    Sub Main()
        Dim file As String = Environment.GetEnvironmentVariable("BTCLI_DEVICES")
        If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then
            Say("usb open: HCI TRANSPORT FAILED")
            Return
        End If
        LoadDevices(file)
        Say("usb on " & String.Join(" ", Environment.GetCommandLineArgs(), 1, Environment.GetCommandLineArgs().Length - 1))

        Dim scanTimer As New Threading.Timer(AddressOf Advertise, Nothing, 0, 300)
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Exit Do
            If Not Execute(line.Trim()) Then Exit Do
        Loop
        scanTimer.Dispose()
    End Sub

    Sub Say(ByVal line As String)
        SyncLock outLock
            Console.WriteLine(line)
            Console.Out.Flush()
        End SyncLock
    End Sub

    Sub LoadDevices(ByVal file As String)
        For Each line As String In IO.File.ReadAllLines(file)
            Dim f() As String = line.Split(";"c)
            If f.Length < 8 Then Continue For
            Dim d As New Device With {.Addr = f(0).Trim().ToUpper(), .Name = f(1), .Manuf = Convert.ToUInt16(f(2), 16),
                .ManufData = HexBytes(f(3)), .Power = SByte.Parse(f(4)), .Rssi = SByte.Parse(f(5)), .Pswd = f(6)}
            For i As Integer = 0 To d.Memory.Length - 1
                d.Memory(i) = &HFF
            Next
            If f(7).Trim() <> "" Then
                For Each record As String In IO.File.ReadAllLines(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(file)), f(7).Trim()))
                    If record.Trim() = "" Then Continue For
                    HexBytes(record).CopyTo(d.Memory, d.WritePtr)
                    d.WritePtr += 8
                Next
            End If
            devices.Add(d)
        Next
    End Sub

    Function HexBytes(ByVal hex As String) As Byte()
        hex = hex.Trim()
        Dim b(hex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To b.Length - 1
            b(i) = Convert.ToByte(hex.Substring(2 * i, 2), 16)
        Next
        Return b
    End Function

    Function ToHex(ByVal b As IEnumerable(Of Byte)) As String
        Dim s As New Text.StringBuilder
        For Each x As Byte In b
            s.Append(x.ToString("x2"))
        Next
        Return s.ToString()
    End Function

    Sub Complete(ByVal cmd As String, Optional ByVal ret As String = "")
        Say("event command_complete " & cmd & " 1 success " & ret)
    End Sub

    ''' <summary>Runs one command line; False after quit.</summary>
    Function Execute(ByVal line As String) As Boolean
        Dim t() As String = line.Split(" "c)
        Select Case t(0)
            Case ""
            Case "quit"
                Say("Adieu!")
                Return False
            Case "reset", "set_event_mask", "lesap", "lesad", "leccc"
                Complete(t(0))
            Case "lesae"
                If t(1) = "e" Then advertised = True
                Complete(t(0))
            Case "le_scan"
                scanning = True
                Complete(t(0))
            Case "lesse"
                scanning = False
                Complete(t(0))
            Case "rln"
                Complete(t(0), DongleName)
            Case "rba"
                Complete(t(0), "addr=" & DongleAddr)
            Case "le_create_connection"
                Dim d As Device = devices.Find(Function(x) "0X" & x.Addr = t(5).ToUpper())
                ' Remote scanners, control points and care relays connect only after seeing the
                ' dongle's advertisement.
                If d IsNot Nothing AndAlso ((d.Manuf And &HFF00) = &HA200 OrElse (d.Manuf And &HFF00) = &HB200 OrElse (d.Manuf And &HFF00) = &HB300) AndAlso Not advertised Then d = Nothing
                advertised = False
                If d Is Nothing Then
                    Say("event LE_connection_complete failure 0x0000 " & t(5))
                Else
                    connectionCount += 1
                    connected = d
                    connection = "0x" & (&H40 + connectionCount).ToString("x4")
                    Say("event LE_connection_complete success " & connection & " " & t(5))
                End If
            Case "d"
                If connected IsNot Nothing AndAlso t(1) = connection Then connected.LoggedIn = False
                connected = Nothing
                Complete(t(0))
            Case "aclr"
                Dim q As Integer = line.IndexOf(""""c)
                Dim req As New List(Of Byte)
                For Each part As String In line.Substring(q + 1).TrimEnd(""""c).Split(New String() {"\x"}, StringSplitOptions.RemoveEmptyEntries)
                    req.Add(Convert.ToByte(part, 16))
                Next
                If connected IsNot Nothing AndAlso t(1) = connection Then Att(connected, req.ToArray())
            Case Else
                Say("event command_complete " & t(0) & " 1 unknown_command")
        End Select
        Return True
    End Function

    Sub Advertise(ByVal state As Object)
        If Not scanning Then Return
        For Each d As Device In devices.ToArray()
            Dim adv As New List(Of Byte) From {2, 1, 6}
            If d.Name <> "" Then
                Dim n() As Byte = Text.Encoding.UTF8.GetBytes(d.Name)
                adv.Add(CByte(n.Length + 1))
                adv.Add(9)
                adv.AddRange(n)
            End If
            adv.AddRange(New Byte() {2, &HA, CByte(d.Power And &HFF)})
            adv.AddRange(New Byte() {CByte(d.ManufData.Length + 3), &HFF, CByte(d.Manuf And &HFF), CByte(d.Manuf >> 8)})
            adv.AddRange(d.ManufData)
            Say("event LE_advertising_report 1 report_0 event_type cu address_type pub address 0x" & d.Addr &
                " length " & adv.Count & " data [" & ToHex(adv) & "] rssi " & d.Rssi)
        Next
    End Sub

    Sub Att(ByVal d As Device, ByVal req() As Byte)
        Dim handle As UInt16 = CUShort(req(1) Or (CInt(req(2)) << 8))
        Dim resp As New List(Of Byte)
        Select Case req(0)
            Case &H8
                ' Read By Type: the UUID arrives little-endian, 2 or 16 bytes.
                Dim uuid(req.Length - 6) As Byte
                Array.Copy(req, 5, uuid, 0, uuid.Length)
                Array.Reverse(uuid)
                Dim h As UInt16
                If characteristics.TryGetValue(ToHex(uuid).ToUpper(), h) Then
                    Dim value() As Byte = Read(d, h)
                    resp.AddRange(New Byte() {9, CByte(value.Length + 2), CByte(h And &HFF), CByte(h >> 8)})
                    resp.AddRange(value)
                Else
                    ' Here a UUID with no match gets error code 1, Invalid Handle. A Bluetooth ATT
                    ' server answers this case with Attribute Not Found, 0x0A.
                    resp.AddRange(New Byte() {1, 8, req(1), req(2), 1})
                End If
            Case &HA
                ' Any handle can be read here, and an unknown one gives an empty value. A
                ' Bluetooth ATT server returns an Invalid Handle error instead.
                d.LastHandle = handle
                d.LastValue = Read(d, handle)
                If handle = H_PAGE Then d.PageAddr = (d.PageAddr - 128) And &HFFFF
                resp.Add(&HB)
                resp.AddRange(d.LastValue.Take(22))
            Case &HC
                Dim value() As Byte = If(handle = d.LastHandle, d.LastValue, Read(d, handle))
                resp.Add(&HD)
                ' Here an offset past the value's end gives an empty answer, not the Invalid
                ' Offset error of a Bluetooth ATT server.
                resp.AddRange(value.Skip(req(3) Or (CInt(req(4)) << 8)).Take(22))
            Case &H12, &H52
                Dim data(req.Length - 4) As Byte
                Array.Copy(req, 3, data, 0, data.Length)
                Write(d, handle, data)
                If req(0) = &H52 Then Return
                ' Writes to any handle are acknowledged here, even to handles the stub does not
                ' serve. A Bluetooth ATT server rejects unknown handles.
                resp.Add(&H13)
            Case Else
                resp.AddRange(New Byte() {1, req(0), req(1), req(2), 6})
        End Select
        Say("event acl " & connection & " rx l2cap 0x0004 " & resp.Count & " [" & ToHex(resp) & "]")
    End Sub

    Function Read(ByVal d As Device, ByVal handle As UInt16) As Byte()
        Select Case handle
            Case H_NAME
                Return Text.Encoding.UTF8.GetBytes(d.Name)
            Case H_SET_PASSWORD
                Return New Byte() {If(d.LoggedIn, &H80, 0), If(d.Pswd <> "", 1, 0)}
            Case H_PASSWORD
                random.NextBytes(d.Challenge)
                Return CType(d.Challenge.Clone(), Byte())
            Case H_CONTROL
                If d.Register = &H10 Then Return BitConverter.GetBytes(CUShort(d.WritePtr))
                If d.Register = &H11 Then Return New Byte() {If(d.Circular, 1, 0)}
                Return New Byte() {0}
            Case H_PAGE
                Dim page(127) As Byte
                For i As Integer = 0 To 127
                    page(i) = d.Memory((d.PageAddr + i) And &HFFFF)
                Next
                Return page
        End Select
        Return New Byte() {}
    End Function

    Sub Write(ByVal d As Device, ByVal handle As UInt16, ByVal data() As Byte)
        Select Case handle
            Case H_PASSWORD
                d.LoggedIn = d.Pswd <> "" AndAlso Encrypt(d.Challenge, d.Pswd).SequenceEqual(data)
            Case H_CONTROL
                If data.Length < 2 Then Return
                Select Case data(0)
                    Case 1
                        d.Recording = True
                    Case 2
                        d.Recording = False
                    Case 3
                        If data.Length >= 4 Then d.PageAddr = data(2) Or (CInt(data(3)) << 8)
                    Case 4
                        If data.Length < 6 Then Return
                        d.Clock = New Date(1970, 1, 1).AddSeconds(BitConverter.ToUInt32(data, 2))
                        If data(1) = 2 Then
                            ' Empty the memory and write one start record: 0xA0, the time, byte 5 zero.
                            For i As Integer = 0 To d.Memory.Length - 1
                                d.Memory(i) = &HFF
                            Next
                            d.Memory(0) = &HA0
                            Array.Copy(data, 2, d.Memory, 1, 4)
                            d.Memory(5) = 0
                            d.Memory(6) = 0
                            d.Memory(7) = 0
                            d.WritePtr = 8
                        End If
                    Case 7
                        If data.Length >= 3 Then d.Register = data(2)
                    Case 8
                        d.Circular = False
                    Case 9
                        d.Circular = True
                End Select
        End Select
    End Sub

    Function Encrypt(ByVal block() As Byte, ByVal pswd As String) As Byte()
        ' AES-128-ECB with the password as the key, cut or padded with zeros to 16 bytes.
        Dim key(15) As Byte
        Dim p() As Byte = Text.Encoding.UTF8.GetBytes(pswd)
        Array.Copy(p, key, Math.Min(16, p.Length))
        Using aes As Aes = Aes.Create()
            aes.Mode = CipherMode.ECB
            aes.Padding = PaddingMode.None
            aes.Key = key
            Return aes.CreateEncryptor().TransformFinalBlock(block, 0, 16)
        End Using
    End Function
End Module
