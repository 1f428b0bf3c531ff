Imports System.Threading
Imports System.IO
Imports System.Security.Cryptography

Module modMireza
    ''' <summary>
    ''' Table of decoded advertisers, filled in order of first sighting and located through
    ''' collDevIndex, so the two must be reset together as ScanStart does; the upper bound 1000
    ''' gives 1001 slots while frameLeScan stops adding at 1000 entries.
    ''' </summary>
    Private devices(1000) As mireZa
    ''' <summary>
    ''' Maps a 12-hex-digit device address, used as the Collection key, to its slot number in
    ''' devices.
    ''' </summary>
    Private collDevIndex As New Collection()

    ''' <summary>
    ''' One advertiser as decoded by frameLeScan; being a structure, GetDevice and the events hand
    ''' out copies that do not follow later updates of the slot.
    ''' </summary>
    Public Structure mireZa
        Dim Name As String 'nazwa urządzenia odczytywana z chipa
        Dim Addr As String 'adres mac urządzenia
        Dim Manuf As UInt16 'informacja o producencie
        Dim Flags As Byte 'flagi odczytane

        ''' <summary>
        ''' Smoothed in frameLeScan, where 0 means no reading yet, so a slot cleared by ScanStart
        ''' takes the next reading unaveraged.
        ''' </summary>
        Dim Rssi As SByte 'siła odbieranego sygnału
        Dim Time As Date 'czas odebrania sygnału

        ''' <summary>
        ''' Signed level taken from the advertising structure of type 0x0A, with the sign restored
        ''' by hand in frameLeScan.
        ''' </summary>
        Dim Power As SByte 'poziom nadawania

        ''' <summary>
        ''' Holds the raw service bytes decoded as UTF-8 text, not a hex string.
        ''' </summary>
        Dim Uuid As String 'standardowa Uuid rekordu
        Dim Data As Byte() 'dane ostatnio odczytane
    End Structure

    ''' <summary>
    ''' 128-bit UUIDs are written as 32 hex digits with the most significant byte first, 16-bit ones
    ''' as 4 digits; ReadByType reverses them into the little-endian order it sends and rejects any
    ''' other length with ERROR_BAD_ARG.
    ''' </summary>
    Public Const UUID_LOGIN_CONTROL_SERVICE = "A477E47394DF4E22A81BCF8A6748898C" 'usługa login
    Public Const UUID_LOGIN_FEATURES = "A477E47494DF4E22A81BCF8A6748898C" 'charakterystyki usługi 
    Public Const UUID_LOGIN_PASSWORD = "A466164E6877D539D38CB26BFA7B7455"
    Public Const UUID_LOGIN_SET_PASSWORD = "A4B4AB98DA12FFD665732D8F8679DB2D"

    Public Const UUID_EEPROM_SERVICE = "0000CB4A5EFD45BEB5BE158DF376D8AD" ' eeprom
    Public Const UUID_EEPROM_PAGE = "0000CB4D5EFD45BEB5BE158DF376D8AD"
    Public Const UUID_EEPROM_CONTROL = "0000CB4C5EFD45BEB5BE158DF376D8AD"

    Public Const UUID_ACC_SERVICE = "04710C44C624DE89C1BC4396089D1886"
    Public Const UUID_ACC_CHAR = "04710C434C624DE89C1BC439689D1886"

    Public Const UUID_FIRMWARE_REVISION = "2A26"
    Public Const UUID_REMOTE_SERVICE = "56D9E5C0A5F811E3A5E20800200C9A66"
    Public Const UUID_REMOTE_SETUP = "56D9E5C1A5F811E3A5E20800200C9A66"
    Public Const UUID_REMOTE_SETUP_CFG = "56D9E5C2A5F811E3A5E20800200C9A66"

    Public Const UUID_UUID_SERVICE = "E6F132C0A9D211E3A5E20800200C9A66"
    Public Const UUID_UUID_CHARACTERISTIC = "E6F132C1A9D211E3A5E20800200C9A66"

    Public Const UUID_DEVICE_INFO_SERVICE = "180A"
    Public Const UUID_DEVICE_MODEL_NUMBER = "2A24"

    Public Const UUID_SENSOR_SERVICE = "D3D48370BB0411E3A5E20800200C9A66"
    Public Const UUID_SENSOR_CHARACTERISTIC = "D3D48371BB0411E3A5E20800200C9A66"

    Public Const UUID_DEVICE_NAME = "2A00"
    Public Const UUID_TX_POWER_LEVEL = "2A07"
    Public Const UUID_BATT = "2A19"
    Public Const UUID_FIRMWARE = "2A28"

    ''' <summary>
    ''' Record type numbers written as the second CSV column by SaveCsvFile.
    ''' </summary>
    Public Const RECORD_TIME = 0
    Public Const RECORD_TEMP_HUM = 1
    Public Const RECORD_ACC = 2
    Public Const RECORD_POS = 3
    Public Const RECORD_RELAY = 4
    Public Const RECORD_DEVICE = 5
    Public Const RECORD_TEMP_ALARM = 6
    Public Const RECORD_HUM_ALARM = 7
    Public Const RECORD_MOT_ALARM = 8

    Public Const RECORD_TIME_LEN = 0
    Public Const RECORD_TEMP_HUM_LEN = 4
    Public Const RECORD_ACC_LEN = 6
    Public Const RECORD_POS_LEN = 5
    Public Const RECORD_RELAY_LEN = 4
    Public Const RECORD_DEVICE_LEN = 5
    Public Const RECORD_TEMP_ALARM_LEN = 6
    Public Const RECORD_HUM_ALARM_LEN = 7
    Public Const RECORD_MOT_ALARM_LEN = 8

    Public Const ACC_AC = &H0   'zmiennopradowe
    Public Const ACC_DC = &H80   'stałoprądowe
    Public Const ACC_1Hz = &H10
    Public Const ACC_10Hz = &H20
    Public Const ACC_25Hz = &H30
    Public Const ACC_50Hz = &H40
    Public Const ACC_100Hz = &H50
    Public Const ACC_HF = &H8

    ''' <summary>
    ''' Device families, compared with the high byte of Manuf (manuf And &amp;HFF00) by
    ''' DeviceDescription and GetTemperature.
    ''' </summary>
    Public Const DEVICE_NAV = &H8000
    Public Const DEVICE_BASIC = &H8100
    Public Const DEVICE_ELECTRICITY_METER = &H8200
    Public Const DEVICE_ACTIVITY_METER = &H8300
    Public Const DEVICE_BREATH_MONITOR = &H8400
    Public Const DEVICE_CONTROL_ID = &H8800
    Public Const DEVICE_ALARM_SENSOR_1 = &H9100
    Public Const DEVICE_ALARM_SENSOR_2 = &H9200
    Public Const DEVICE_ALARM_SENSOR_3 = &H9300
    Public Const DEVICE_REMOTE_A = &HA000
    Public Const DEVICE_REMOTE_B = &HA100
    Public Const DEVICE_SCANNER = &HA200
    Public Const DEVICE_RELAY_A = &HB000
    Public Const DEVICE_RELAY_B = &HB100
    Public Const DEVICE_CONTROL_POINT = &HB200
    Public Const DEVICE_CARE_RELAY = &HB300
    Public Const DEVICE_CARE_DISPLAY = &HB400
    Public Const DEVICE_LAN = &HC000
    Public Const DEVICE_ALARM_BASE = &HC100

    Public Const DEVICE_TYPE_ACC = &H8100
    Public Const DEVICE_TYPE_REMOTE = &H8300

    ''' <summary>
    ''' Negative results of the command helpers; a 0 result from the read helpers means the reply
    ''' carried no value.
    ''' </summary>
    Public Const ERROR_CMD = -2
    Public Const ERROR_BAD_ARG = -3
    Public Const ERROR_RESP = -4
    Public Const ERROR_TIMEOUT = -5

    ''' <summary>
    ''' Results of the latest characteristic read: the handle found by ReadByType and the value
    ''' bytes from ReadByType, ReadByH or ReadBlob. Every read overwrites both, so a handle must be
    ''' copied before the next lookup, as Login and WriteFirmware do.
    ''' </summary>
    Public CharacteristicHandle As UInt16
    Public CharacteristicValue As Byte()

    ''' <summary>
    ''' Own address and name, filled by Init; MakeAdvFrame needs MyAddr to hold at least 12 hex
    ''' digits.
    ''' </summary>
    Public MyAddr As String
    Public MyName As String

    ''' <summary>
    ''' Raised from frameLeScan, which runs inside the process output handler on a thread-pool
    ''' thread rather than the UI thread.
    ''' </summary>
    Public Event NewDevice(ByVal device As mireZa)
    Public Event NewData(ByVal device As mireZa)
    Public Event NewName(ByVal device As mireZa)

    ''' <summary>
    ''' Handshake between a waiting caller and InterProcOutputHandler: callers set 0 before writing
    ''' a line and spin until the handler stores 1 for success, -1 for failure or ERROR_CMD for a
    ''' transport failure.
    ''' </summary>
    Dim Result As Integer
    ''' <summary>
    ''' Connection handle text reported by LE_connection_complete; SendCmd also sets it, and the
    ''' handler accepts acl lines only from this connection.
    ''' </summary>
    Dim CurrConnection As String
    Dim usbInterface As Integer
    ''' <summary>
    ''' Standard input of the tool process, created in CMDAutomate; nothing can be sent before Init
    ''' has waited for the link.
    ''' </summary>
    Dim SW As System.IO.StreamWriter

    ''' <summary>
    ''' Payload of the last command_complete or acl reply as hex text without quotes; the read
    ''' helpers parse it two characters per byte.
    ''' </summary>
    Dim ReturnString As String
    ''' <summary>
    ''' Raw reply text kept when a write request is answered by a reply starting with 01.
    ''' </summary>
    Public ErrorString As String

    ''' <summary>
    ''' Progress events shared by SendFirmware and ReadEepromData; the firmware loop reaches 100,
    ''' the EEPROM loop stops at 99.
    ''' </summary>
    Public Event EvnFirmwarePercent(ByVal percent As Byte)
    Public Event EvnFirmwarePrograming()

    Public Pswd As String

    ''' <summary>
    ''' RC4 state: permutation and two indices, set by RC4_Init and advanced by every RC4_Val call,
    ''' so one keystream must come from one Init with no other caller in between.
    ''' </summary>
    Dim RC4_S(0 To 255) As Integer
    Dim RC4_i As Integer
    Dim RC4_j As Integer

    Dim CMDThread As Thread
    Dim exitMode As Boolean
    ''' <summary>
    ''' Polled between the steps of ReadEepromData; a UI handler that sets it during the DoEvents
    ''' waits makes the download return 0.
    ''' </summary>
    Public Halt As Boolean

    ''' <summary>
    ''' Address-to-display-name map keyed by upper-case colon-separated addresses such as
    ''' 00:11:22:33:AA:BB, the form AddToNames builds and SaveCsvFile looks up.
    ''' </summary>
    Public Names As New SortedList(Of String, String)

    ''' <summary>
    ''' Starts the tool on its own thread and pumps the message loop until the handler reports the
    ''' USB link: "usb on" gives 1 and a transport failure gives ERROR_CMD. Command returns
    ''' CInt(True), which is -1, on success, so each step is compared with -1. After a reset the rln
    ''' reply text becomes MyName and the rba reply, without its first five characters, becomes
    ''' MyAddr.
    ''' </summary>
    Public Function Init(ByVal usbIndex As Integer) As Boolean

        Result = 0

        usbInterface = usbIndex
        CMDThread = New Thread( _
              New ThreadStart(AddressOf CMDAutomate))
        CMDThread.Start()

        Do While Result = 0
            Application.DoEvents()
        Loop
        If Result <> 1 Then
            Return False
        End If

        If Command("reset") <> -1 Then Return False

        If Command("rln") <> -1 Then Return False

        MyName = ReturnString

        If Command("rba") <> -1 Then Return False
        MyAddr = ReturnString.Substring(5)

        Return True 'OK

    End Function

    ''' <summary>
    ''' Resets the dongle, then sends quit and waits with no time limit until the handler sees the
    ''' "Adieu!" line and sets Result to 1. Only an explicit reset failure (Command returning 0)
    ''' aborts; a reset timeout (ERROR_TIMEOUT) still goes on to quit.
    ''' </summary>
    Public Function Deinit() As Boolean

        If Command("reset") = 0 Then Return False

        Result = 0
        SW.WriteLine("quit")
        Do While Result = 0
            Application.DoEvents()
        Loop


        Return True

    End Function

    ''' <summary>
    ''' Returns 0 when the event-mask command fails. Otherwise it returns the Result left by the
    ''' first reply to le_create_connection: 1 on a successful completion line, -1 on a failed one,
    ''' or ERROR_TIMEOUT after 2000 ms. When LE_connection_complete succeeds, the handler stores the
    ''' new handle in CurrConnection.
    ''' </summary>
    Public Function Connect(ByVal addr As String) As Integer

        ' Cleared so Disconnect sends nothing unless a new connection handle is reported.
        CurrConnection = ""

        If Command("set_event_mask 0x20001fffffffffff") = 0 Then Return 0

        Result = 0  '0 - timeout; 1-success; -1-fail
        If Command("le_create_connection 40 40 peer pub 0x" & addr & " " & _
                     "pub 6 6 0 200 2 24") = ERROR_TIMEOUT Then
            'rozłączam po timeout connect
            Command("leccc")
            Result = ERROR_TIMEOUT
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Sends d with the current handle only when one is known; the result is True in both cases,
    ''' and CurrConnection keeps its text afterwards.
    ''' </summary>
    Public Function Disconnect() As Boolean

        If CurrConnection <> "" Then
            Command("d " & CurrConnection)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Forgets every device seen so far, so each address reported after this raises NewDevice
    ''' again.
    ''' </summary>
    Public Sub ScanStart()

        ' ReDim without Preserve zeroes every slot, including Rssi, so averaging starts afresh.
        ReDim devices(1000)
        collDevIndex.Clear()

        Command("le_scan")

    End Sub

    Public Sub ScanStop()

        Command("lesse d d")

    End Sub

    ''' <summary>
    ''' Sends, in this order, the advertising parameters, the 29-byte frame from MakeAdvFrame and
    ''' the enable command; the Command results are not checked.
    ''' </summary>
    Public Sub AdvStart(ByVal flags As Short, ByVal pswd As String)

        Command("lesap 64 128 cu pub pub 0 37&38&39 allow_all")
        Command("lesad 29 " & MakeAdvFrame(flags, pswd))
        Command("lesae e")

    End Sub

    Public Sub AdvStop()


        Command("lesae d")

    End Sub

    ''' <summary>
    ''' An unknown address yields a default mireZa whose strings are Nothing and numbers 0, so a
    ''' caller can test Addr for Nothing.
    ''' </summary>
    Public Function GetDevice(ByVal addr As String) As mireZa
        'metoda zwraca obiekt mireZa o zadanym adresie

        Dim device As mireZa

        If collDevIndex.Contains(addr) Then
            device = devices(collDevIndex(addr))
        End If

        Return device
    End Function

    ''' <summary>
    ''' Both wrappers use the handle left by Connect or the last SendCmd; ReadByUuid searches the
    ''' whole handle range 1 to 65535 and takes the first match of that type.
    ''' </summary>
    Public Function ReadByHandle(ByVal handle As UInt16) As Integer
        Return ReadByH(CurrConnection, handle)
    End Function

    Public Function ReadByUuid(ByVal uuid As String) As Integer
        Return ReadByType(CurrConnection, 1, 65535, uuid)
    End Function

    ''' <summary>
    ''' Sends request opcode 0x0A with the little-endian handle and expects a reply starting with
    ''' 0x0B, whose remaining hex digits become CharacteristicValue. Example: reply 0b1234 has 3
    ''' bytes, Count becomes 1 and the value is {0x12, 0x34}, so the result is 2. A first part of 22
    ''' bytes may be followed by more, so ReadBlob appends parts at offsets 22, 44 and so on until
    ''' one comes back shorter.
    ''' </summary>
    Public Function ReadByH(ByVal connection As String, ByVal handle As UInt16) As Integer

        'metoda odczytuje komplet danych związany z handle
        Dim cmd(2) As Byte
        Dim Count As Integer

        cmd(0) = &HA
        cmd(1) = handle And 255
        cmd(2) = handle >> 8

        If SendCmd(connection, cmd) <> 1 Then
            Return ERROR_CMD
        End If

        If ReturnString.Length < 2 Then
            Return ERROR_RESP
        End If

        If ReturnString.Substring(0, 2) <> "0b" Then
            Return ERROR_RESP
        End If

        Count = ReturnString.Length / 2
        ' A reply holding only the opcode byte returns 0 and leaves CharacteristicValue from the
        ' previous read untouched.
        If Count < 2 Then
            Return 0
        End If
        Count -= 2

        ' ReDim takes the upper bound, so Count (bytes minus 2) gives one element per value byte,
        ' the opcode being dropped.
        ReDim CharacteristicValue(Count)

        For i As Integer = 0 To Count
            CharacteristicValue(i) = Val("&h" & ReturnString.Substring(2 + 2 * i, 2))
        Next

        ' Count below 21 means fewer than 22 value bytes, so the value fitted in one reply and no
        ' blob reads follow.
        If Count < 21 Then
            Return CharacteristicValue.Length
        End If

        Dim offset As UInt16

        offset = 22 ' &H16

        ' Ends on the first part shorter than 22 bytes or on any error code; errors are not passed
        ' on, and the bytes gathered so far are counted.
        Do While ReadBlob(connection, handle, offset) = 22
            offset += 22
        Loop

        Return CharacteristicValue.Length

    End Function

    ''' <summary>
    ''' Sends opcode 0x0C with little-endian handle and offset, requires a reply starting with 0x0D,
    ''' and appends the part to CharacteristicValue with ReDim Preserve. Returns the number of bytes
    ''' appended (Count + 1), which ReadByH compares with 22. Example: a 23-byte reply gives Count
    ''' 21, appends 22 bytes and returns 22, so another part is requested.
    ''' </summary>
    Private Function ReadBlob(ByVal connection As String, ByVal handle As UInt16, ByVal offset As UInt16) As Integer

        'metoda odczytuje komplet danych związany z handle
        Dim cmd(4) As Byte
        Dim Count As Integer
        Dim oldindex As Integer

        cmd(0) = &HC
        cmd(1) = handle And 255
        cmd(2) = handle >> 8
        cmd(3) = offset And 255
        cmd(4) = offset >> 8

        If SendCmd(connection, cmd) <> 1 Then
            'timeout
            Return ERROR_CMD
        End If


        If ReturnString.Length < 2 Then
            Return ERROR_RESP
        End If

        If ReturnString.Substring(0, 2) <> "0d" Then
            Return ERROR_RESP
        End If

        Count = ReturnString.Length / 2
        If Count < 2 Then
            Return 0
        End If
        Count -= 2

        oldindex = CharacteristicValue.Length
        ReDim Preserve CharacteristicValue(oldindex + Count)

        For i As Integer = 0 To Count
            CharacteristicValue(oldindex + i) = Val("&h" & ReturnString.Substring(2 + 2 * i, 2))
        Next

        Return Count + 1

    End Function

    ''' <summary>
    ''' Builds a read-by-type request: opcode 8, first and last handle little-endian, then the UUID
    ''' bytes from the last digit pair to the first, so 2A00 is sent as 00 2A. A reply starting with
    ''' 09 carries a length byte, the 2-byte handle and the value, stored in CharacteristicHandle
    ''' and CharacteristicValue, and the value length is returned. A reply starting with 0108 is the
    ''' error reply to opcode 8: the handle it names is stored and 0 returned.
    ''' </summary>
    Public Function ReadByType(ByVal connection As String, ByVal firstHandle As UInt16, ByVal lastHandle As UInt16, ByVal UUID As String) As Integer

        'metoda odczytuje typ 128 jeśli UUID.Length=32 (table V 3.0.2)
        'metoda odczytuje typ 16 jeśli UUID.Length=4
        Dim cmd() As Byte
        Dim i As Integer
        Dim Count As Integer

        If UUID.Length = 4 Then
            ReDim cmd(6)
            cmd(0) = 8
            cmd(1) = firstHandle And 255
            cmd(2) = firstHandle >> 8
            cmd(3) = lastHandle And 255
            cmd(4) = lastHandle >> 8
            cmd(5) = Val("&h" & UUID.Substring(2, 2))
            cmd(6) = Val("&h" & UUID.Substring(0, 2))
        ElseIf UUID.Length = 32 Then
            ReDim cmd(20)
            cmd(0) = 8
            cmd(1) = firstHandle And 255
            cmd(2) = firstHandle >> 8
            cmd(3) = lastHandle And 255
            cmd(4) = lastHandle >> 8
            cmd(5) = Val("&h" & UUID.Substring(30, 2))
            cmd(6) = Val("&h" & UUID.Substring(28, 2))
            cmd(7) = Val("&h" & UUID.Substring(26, 2))
            cmd(8) = Val("&h" & UUID.Substring(24, 2))
            cmd(9) = Val("&h" & UUID.Substring(22, 2))
            cmd(10) = Val("&h" & UUID.Substring(20, 2))
            cmd(11) = Val("&h" & UUID.Substring(18, 2))
            cmd(12) = Val("&h" & UUID.Substring(16, 2))
            cmd(13) = Val("&h" & UUID.Substring(14, 2))
            cmd(14) = Val("&h" & UUID.Substring(12, 2))
            cmd(15) = Val("&h" & UUID.Substring(10, 2))
            cmd(16) = Val("&h" & UUID.Substring(8, 2))
            cmd(17) = Val("&h" & UUID.Substring(6, 2))
            cmd(18) = Val("&h" & UUID.Substring(4, 2))
            cmd(19) = Val("&h" & UUID.Substring(2, 2))
            cmd(20) = Val("&h" & UUID.Substring(0, 2))
        Else
            Return ERROR_BAD_ARG
        End If

        If SendCmd(connection, cmd) <> 1 Then
            Return ERROR_CMD
        End If

        ' Fewer than four reply bytes cannot hold opcode, length and handle.
        If ReturnString.Length < 8 Then
            Return ERROR_RESP
        End If

        If (ReturnString.Substring(0, 4) = "0108") Then
            CharacteristicHandle = Val("&h" & ReturnString.Substring(6, 2))
            CharacteristicHandle = CharacteristicHandle << 8
            CharacteristicHandle = CharacteristicHandle Or Val("&h" & ReturnString.Substring(4, 2))
            Return 0
        End If

        If (ReturnString.Substring(0, 2) <> "09") Then
            Return ERROR_RESP
        End If

        ' The handle is little-endian: characters 4-5 are the low byte, 6-7 the high byte, so
        ' reply 09030c00ab gives handle 0x000C.
        CharacteristicHandle = Val("&h" & ReturnString.Substring(6, 2))
        CharacteristicHandle = CharacteristicHandle << 8
        CharacteristicHandle = CharacteristicHandle Or Val("&h" & ReturnString.Substring(4, 2))

        ' Opcode, length and handle take four bytes, so bytes minus 5 is the last value index; the
        ' 5-byte example gives index 0, the single value byte 0xAB.
        Count = ReturnString.Length / 2
        If Count < 5 Then
            Return 0
        End If
        Count -= 5

        ReDim CharacteristicValue(Count)

        For i = 0 To Count
            CharacteristicValue(i) = Val("&h" & ReturnString.Substring(8 + 2 * i, 2))
        Next

        Return CharacteristicValue.Length

    End Function

    ''' <summary>
    ''' Write with response and a timeout in milliseconds; 1 means the reply was not an error reply.
    ''' </summary>
    Public Function WriteAck(ByVal handle As UInt16, ByVal data() As Byte, Optional ByVal TimeOut As UInt32 = 3000) As Integer
        Return WriteByHandleAck(CurrConnection, handle, data, TimeOut)
    End Function

    ''' <summary>
    ''' Write without response: returns 1 once the line is written to the tool, so nothing confirms
    ''' delivery.
    ''' </summary>
    Public Function WriteNoAck(ByVal handle As UInt16, ByVal data() As Byte) As Integer
        Return WriteByHandleNoAck(CurrConnection, handle, data)
    End Function

    ''' <summary>
    ''' Prefixes the data with opcode 0x12 and the little-endian handle in an array of data.Length +
    ''' 3 bytes; handle 0x0025 with data {1, 2} gives 12 25 00 01 02.
    ''' </summary>
    Public Function WriteByHandleAck(ByVal connection As String, ByVal handle As UInt16, ByVal data() As Byte, ByVal TimeOut As UInt32)

        'metoda zapisuje dane dla podanego handle
        Dim cmd(data.Length + 2) As Byte

        cmd(0) = &H12
        cmd(1) = handle And 255
        cmd(2) = handle >> 8
        Array.Copy(data, 0, cmd, 3, data.Length)

        Return SendCmd(connection, cmd, 0, TimeOut)

    End Function

    ''' <summary>
    ''' Same layout with opcode 0x52; SendCmd is told not to wait, so SendFirmware can send packets
    ''' back to back.
    ''' </summary>
    Public Function WriteByHandleNoAck(ByVal connection As String, ByVal handle As UInt16, ByVal data() As Byte)
        'metoda zapisuje dane dla podanego handle
        Dim cmd(data.Length + 2) As Byte

        cmd(0) = &H52
        cmd(1) = handle And 255
        cmd(2) = handle >> 8
        Array.Copy(data, 0, cmd, 3, data.Length)

        Return SendCmd(connection, cmd, 1)

    End Function

    ''' <summary>
    ''' Encodes cmd as one aclr line: connection handle, byte count as four hex digits and each byte
    ''' as a \x escape, so {0x0A, 0x03, 0x00} becomes aclr &lt;handle&gt; s ptp 0x0003 les
    ''' "\x0a\x03\x00". It then waits up to TimeOut ms for an acl line from this connection. For
    ''' write requests (0x12) a reply starting with 01 returns -1 with the text in ErrorString; any
    ''' other reply returns 1 and stays in ReturnString for the caller to parse.
    ''' </summary>
    Private Function SendCmd(ByVal connection As String, ByVal cmd() As Byte, _
                Optional ByVal NoAck As Boolean = False, Optional ByVal TimeOut As UInt32 = 3000) As Integer
        Dim cmdstr As String
        Dim i As Integer
        Dim timer As Stopwatch

        timer = New Stopwatch

        cmdstr = "aclr " & connection & " s ptp 0x" & cmd.Length.ToString("X4") & " les """
        For i = 0 To cmd.Length - 1
            cmdstr &= "\x" & cmd(i).ToString("x2")
        Next
        cmdstr &= """"

        ' Reset before writing so that a reply to the previous command cannot end this wait;
        ' setting CurrConnection makes the handler accept acl lines from this connection.
        Result = 0  '0 - timeout; 1-success; -1-fail
        CurrConnection = connection
        SW.WriteLine(cmdstr)

        ' No-ack writes return without waiting; a reply arriving later only overwrites
        ' ReturnString and Result, which the next sender resets first.
        If NoAck Then
            Return 1
        End If

        timer.Start()

        Do While Result = 0
            If timer.ElapsedMilliseconds > TimeOut Then
                timer.Stop()
                Return ERROR_TIMEOUT
            End If
            ' DoEvents keeps the UI responsive and lets UI handlers run, such as one setting Halt,
            ' while the handler thread changes Result.
            Application.DoEvents()
        Loop
        timer.Stop()

        If cmd(0) <> &H12 Then
            Return 1
        Else
            If ReturnString.Substring(0, 2) = "01" Then
                'handle error
                ErrorString = ReturnString
                Return -1
            Else
                Return 1
            End If
        End If

    End Function

    ''' <summary>
    ''' Sends one text line and waits up to 2000 ms for the handler to change Result. The result is
    ''' CInt(Result = 1): VB turns True into -1 and False into 0, so -1 means success, 0 an error
    ''' reply and ERROR_TIMEOUT no reply. Scan report lines leave Result alone, so they do not end
    ''' the wait.
    ''' </summary>
    Public Function Command(ByVal cmd As String) As Integer

        Dim timer As Stopwatch
        timer = New Stopwatch

        Result = 0  '0 - timeout; 1-success; -1-fail

        SW.WriteLine(cmd)

        timer.Start()
        Do While Result = 0
            If timer.ElapsedMilliseconds > 2000 Then
                timer.Stop()
                Return ERROR_TIMEOUT
            End If
            Application.DoEvents()
        Loop
        timer.Stop()

        Return CInt(Result = 1)

    End Function


    ''' <summary>
    ''' Starts the tool with redirected input and output, no window and the dongle number from
    ''' usbInterface in its arguments, then begins asynchronous line reading so each output line
    ''' reaches InterProcOutputHandler. The thread ends right afterwards; the process and SW stay in
    ''' use.
    ''' </summary>
    Private Sub CMDAutomate()

        Dim p As Process
        Dim psi As ProcessStartInfo 'to allow redirection of the standard output & input
        p = New Process()
        AddHandler p.OutputDataReceived, AddressOf InterProcOutputHandler

        psi = New ProcessStartInfo()
        psi.FileName = "btcli.exe"
        psi.Arguments = " /K usb \\.\csr" & usbInterface.ToString() & " -t"
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.UseShellExecute = False
        psi.CreateNoWindow = True

        p.StartInfo = psi
        p.Start()
        SW = p.StandardInput

        p.BeginOutputReadLine()

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread for each output line. A transport failure, "usb on" and
    ''' "Adieu!" end the waits in Init and Deinit; other lines are split on spaces and dispatched on
    ''' their second word. Completion and acl replies store ReturnString before setting Result, so
    ''' the caller reads the payload only after its wait ends.
    ''' </summary>
    Public Sub InterProcOutputHandler(ByVal sendingProcess As Object, ByVal outLine As DataReceivedEventArgs)

        Static f As String  'Zmienna, do której przekazujemy zdarzeniem dane z konsoli

        'Zdarzenie otrzymywane z drugiej konsoli (handler)
        If String.IsNullOrEmpty(outLine.Data) Then Exit Sub 'Data pusta? to nas to nie interesuje, wychodzimy

        f = outLine.Data 'Przekazanie danych do funkcji, bez tego nie działa dobrze. Jest to czasami potrzebne żeby uniknąć błędów

        If InStr(f, "HCI TRANSPORT FAILED") > 0 Then
            Result = ERROR_CMD
            Exit Sub
        End If


        If f.StartsWith("usb on") Then
            Result = 1
            Exit Sub
        End If

        If InStr(f, "Adieu!") > 0 Then
            Result = 1
            Exit Sub
        End If


        Dim Komendy() As String = f.Split(" ")
        If Komendy.Length < 2 Then Exit Sub
        Select Case Komendy(1)
            Case "LE_advertising_report"
                frameLeScan(f)
            Case "LE_connection_complete"
                ' Word 2 is the status and word 3 the new connection handle.
                If Komendy(2) = "success" Then
                    CurrConnection = Komendy(3)
                    Result = 1
                Else
                    Result = -1
                End If

            Case "command_complete"

                ' Word 4 is the status; an optional word 5 carries returned data, such as the text
                ' read by rln and rba, and without it ReturnString keeps its previous value.
                If Komendy(4) = "success" Then
                    If Komendy.Length > 5 Then ReturnString = Komendy(5)
                    Result = 1
                Else
                    Result = -1
                End If

            ' The case is empty, so a disconnection line changes nothing, not even CurrConnection.
            Case "disconnection_complete"
            Case "acl"
                ' Only lines from CurrConnection count; word 7 is the quoted hex payload with its
                ' first and last character removed, so "0b1234" in quotes becomes 0b1234.
                If Komendy(2) = CurrConnection Then
                    ReturnString = Komendy(7).Substring(1, Komendy(7).Length - 2)
                    Result = 1

                End If
        End Select


    End Sub

    Private Sub frameMyName(ByVal inData As String)
        'obsluga komendy rln

        Dim komendy() As String = inData.Split(" ")
        If komendy.Length < 7 Then Exit Sub

        If komendy(4) <> "success" Then Exit Sub

        komendy = inData.Split(Chr(&H22))
        If komendy.Length < 3 Then Exit Sub

        MyName = komendy(1)

    End Sub

    Private Sub frameMyAddr(ByVal inData As String)
        'obsluga komendy rba

        Dim komendy() As String = inData.Split(" ")
        If komendy.Length < 6 Then Exit Sub

        If komendy(4) <> "success" Then Exit Sub

        MyAddr = komendy(5).Substring(5)
        Result = 1

    End Sub

    ''' <summary>
    ''' Decodes an LE_advertising_report line: word 9 is 0x plus the 12-digit address, word 11 the
    ''' data length, word 13 the quoted hex data and word 15 the RSSI. Unknown addresses get a slot
    ''' only when word 5 is cu and the address is 14 characters including 0x. The data is walked as
    ''' length-type-value structures that update the slot, then NewName, and NewDevice or NewData,
    ''' are raised.
    ''' </summary>
    Private Sub frameLeScan(ByVal inData As String)

        Dim komendy() As String = inData.Split(" ")
        If komendy.Length < 16 Then Exit Sub

        If komendy(1) <> "LE_advertising_report" Then Exit Sub

        Dim addr As String = komendy(9).Substring(2)

        Dim index As Integer
        Dim newPair As Boolean
        Dim nameChanged As Boolean

        If collDevIndex.Contains(komendy(9).Substring(2)) Then
            index = collDevIndex(addr)
        Else
            If komendy(5) <> "cu" Then Exit Sub 'brak pary

            index = collDevIndex.Count
            If index >= 1000 Then Exit Sub
            If komendy(9).Length <> 14 Then Exit Sub

            devices(index).Addr = addr

            collDevIndex.Add(index, addr)
            newPair = True

        End If

        Dim rawData As String = komendy(13).Substring(1, komendy(13).Length - 2)
        If rawData.Length = 0 Then Exit Sub

        ' Word 11 counts bytes while rawData has two hex digits per byte, so a length of 5
        ' requires 10 characters.
        If rawData.Length <> 2 * Val(komendy(11)) Then Exit Sub

        Dim z As Integer = (rawData.Length / 2) - 1
        Dim rawByte(z) As Byte
        For i As Integer = 0 To z
            rawByte(i) = Val("&h" & rawData.Substring(2 * i, 2))
        Next

        Dim ndx As Integer = 0

        ' Exponential smoothing with weight 0.2 for the new reading: previous -60 and new -70 give
        ' -62; a 0 slot takes the first reading as it is.
        If devices(index).Rssi = 0 Then
            devices(index).Rssi = Val(komendy(15))
        Else
            devices(index).Rssi = (0.8 * devices(index).Rssi) + (0.2 * Val(komendy(15)))
        End If

        Dim dataType As Byte
        Dim manufDataLen As Integer
        Dim devName As String

        ' Each structure is a length byte L, a type byte and L-1 payload bytes, and ndx moves on
        ' by L+1; data 02 01 06 stores 0x06 in Flags and moves ndx from 0 to 3.
        Do
            dataType = rawByte(ndx + 1)
            If dataType = 1 Then 'Flags
                devices(index).Flags = rawByte(ndx + 2)
            ElseIf dataType = &H7 Then 'UUID128 services available
                devices(index).Uuid = System.Text.Encoding.UTF8.GetString(rawByte, ndx + 2, rawByte(ndx) - 1)
            ElseIf dataType = &H9 Then 'Device name
                devName = System.Text.Encoding.UTF8.GetString(rawByte, ndx + 2, rawByte(ndx) - 1)
                If devName <> devices(index).Name Then
                    devices(index).Name = devName
                    nameChanged = True
                End If
            ElseIf dataType = &HA Then 'Tx power level
                ' Restores the sign by hand: 0xF4 becomes 244 - 256 = -12.
                If (rawByte(ndx + 2) And &H80) > 0 Then
                    devices(index).Power = rawByte(ndx + 2) - &H100
                Else
                    devices(index).Power = rawByte(ndx + 2)
                End If
            ElseIf dataType = &HFF Then 'manufacturer specific data
                ' Manuf is the first two payload bytes read little-endian; when bit 3 is set it is
                ' replaced by 0xB410 plus bit 2 of the second byte, so 08 91 gives 0x9108 and then
                ' 0xB410.
                devices(index).Manuf = rawByte(ndx + 3)
                devices(index).Manuf = devices(index).Manuf << 8
                devices(index).Manuf = devices(index).Manuf Or rawByte(ndx + 2)
                If (devices(index).Manuf And &H8) Then
                    devices(index).Manuf = &HB410 Or (rawByte(ndx + 3) And 4)
                End If

                ' L covers the type byte and the two Manuf bytes, so L-3 data bytes follow; with
                ' none, Data becomes Nothing. Time is stamped only for these structures.
                manufDataLen = rawByte(ndx) - 3

                If manufDataLen > 0 Then
                    ReDim devices(index).Data(manufDataLen - 1)
                    Array.Copy(rawByte, ndx + 4, devices(index).Data, 0, manufDataLen)
                Else
                    devices(index).Data = Nothing
                End If

                devices(index).Time = DateTime.Now
            End If

            ' The loop stops once ndx reaches the last byte index z, so a structure starting
            ' exactly at z is not read.
            ndx += rawByte(ndx) + 1

        Loop Until (ndx >= z)

        ' NewName fires before NewDevice or NewData, and each handler receives a copy of the slot.
        If nameChanged Then
            RaiseEvent NewName(devices(index))
        End If

        If newPair Then
            RaiseEvent NewDevice(devices(index))
        Else
            RaiseEvent NewData(devices(index))
        End If

    End Sub

    ''' <summary>
    ''' Encrypts the first 16 bytes of data as one AES block in ECB mode, where the iv argument
    ''' plays no part. The key is keystr cut or padded with Chr(0) to 16 characters, UTF-8 encoded,
    ''' then trimmed or zero-extended to 16 bytes by ReDim Preserve; this matters when a character
    ''' encodes to more than one byte. data must hold at least 16 bytes.
    ''' </summary>
    Public Function AesPswd(ByVal data() As Byte, ByVal keystr As String) As Byte()

        Dim key(0 To 15) As Byte
        Dim iv(0 To 15) As Byte
        Dim output(0 To 15) As Byte

        Dim myRijndael As RijndaelManaged
        Dim encoding As System.Text.Encoding
        Dim encryptor As ICryptoTransform

        myRijndael = New System.Security.Cryptography.RijndaelManaged
        encoding = System.Text.Encoding.UTF8
        If keystr.Length > 16 Then keystr = keystr.Substring(0, 16)
        Do While (keystr.Length < 16)
            keystr &= Chr(0)
        Loop
        key = encoding.GetBytes(keystr)
        ReDim Preserve key(15)
        myRijndael.Mode = System.Security.Cryptography.CipherMode.ECB
        encryptor = myRijndael.CreateEncryptor(key, iv)
        encryptor.TransformBlock(data, 0, 16, output, 0)

        Return output

    End Function

    ''' <summary>
    ''' Builds the 29-byte advertising payload as a 0x-prefixed hex string. Local time as whole
    ''' seconds since the Unix epoch fills frame bytes 17-20 with bytes 2, 3, 0 and 1 of the
    ''' little-endian count. A 16-byte block of those bytes and MyAddr digit pairs is AES-encrypted
    ''' with pswd; its last 8 cipher bytes, reversed, fill frame bytes 21-28.
    ''' </summary>
    Public Function MakeAdvFrame(ByVal flags As Short, ByVal pswd As String) As String

        ' tableV-3.0.6
        Dim data(0 To 15) As Byte

        Dim frameIn(0 To 28) As Byte
        Dim frameOut As String

        Dim time As Date
        Dim diff As TimeSpan
        Dim diffSec As Long
        Dim diffByte() As Byte

        ' Now is local time, so the seconds count is local rather than UTC.
        time = Now()

        diff = time.Subtract(New Date(1970, 1, 1))
        diffSec = diff.TotalSeconds

        diffByte = BitConverter.GetBytes(diffSec)

        'tableV-3.0.6
        frameIn(0) = &H2
        frameIn(1) = &H1 '2 
        frameIn(2) = &H6 '4 
        frameIn(3) = &H19 '5
        frameIn(4) = &HFF
        frameIn(5) = &H0 '6
        frameIn(6) = &HF0 '7
        frameIn(7) = &H0 '8
        frameIn(8) = &H10 '9
        frameIn(9) = &H0 '10 flags MSB
        frameIn(10) = &H0 '11 flags MMSB
        frameIn(11) = &H0 '12 flags MMMSB
        frameIn(12) = &H0 '13 flags LSB
        frameIn(13) = &H0 '14 
        frameIn(14) = &H0 '15 
        frameIn(15) = &H0 '16
        frameIn(16) = &H0 '17
        frameIn(17) = diffByte(2) '18
        frameIn(18) = diffByte(3) '19
        frameIn(19) = diffByte(0) '21 czas LSB
        frameIn(20) = diffByte(1) '22 czas LSB

        ' Block bytes 12-15 take frame bytes 12 down to 9, bytes 8-11 frame bytes 20 down to 17,
        ' and bytes 0-7 address digit pairs with bytes 2 and 6 set to 0; MyAddr needs at least 12
        ' characters.
        data(15) = frameIn(9)
        data(14) = frameIn(10)
        data(13) = frameIn(11)
        data(12) = frameIn(12)
        data(11) = frameIn(17)
        data(10) = frameIn(18)
        data(9) = frameIn(19)
        data(8) = frameIn(20)
        data(7) = Val("&h" & MyAddr.Substring(6, 2)) 'mac
        data(6) = 0 'mac
        data(5) = Val("&h" & MyAddr.Substring(10, 2)) 'mac
        data(4) = Val("&h" & MyAddr.Substring(8, 2)) 'mac
        data(3) = Val("&h" & MyAddr.Substring(4, 2)) 'mac
        data(2) = 0
        data(1) = Val("&h" & MyAddr.Substring(2, 2)) 'mac
        data(0) = Val("&h" & MyAddr.Substring(0, 2)) 'mac

        data = AesPswd(data, pswd)

        ' Cipher byte 15 lands in frame byte 21 and cipher byte 8 in frame byte 28; cipher bytes
        ' 0-7 are not sent.
        For i As Integer = 0 To 7
            frameIn(21 + i) = data(15 - i)
        Next

        frameOut = "0x"

        ' Output order is reversed: frame byte 28 is the first pair after 0x and frame byte 0 the
        ' last.
        For i As Integer = 28 To 0 Step -1
            frameOut &= frameIn(i).ToString("X2")
        Next

        Return frameOut

    End Function

    ''' <summary>
    ''' Returns the Polish message for a known key and an empty string for any other key.
    ''' </summary>
    Public Function GetStringMsg(ByVal key As String) As String

        Dim lang As String

        lang = System.Globalization.CultureInfo.CurrentCulture.ToString.ToUpper.Substring(0, 2)

        Select Case key
            Case "dongle_find"
                Return "Wyszukiwanie dongla USB ..."
            Case "device_find"
                Return "Wyszukiwanie urządzeń ..."
            Case "dongle_no"
                Return "Nie znaleziono dongla Bluetooth Low Energy !"
            Case "connecting"
                Return "Łączenie ..."
            Case "no_connect"
                Return "Nie udało się nawiązać połączenia !"
            Case "pswd"
                Return "Podaj hasło ..."
            Case "connect_error"
                Return "Wystąpił błąd podczas nawiązywania połączenia !"
            Case "bad_pswd"
                Return "Podane hasło nie jest prawidłowe !"
            Case "read_data"
                Return "Odczytywanie danych ..."
            Case "prepare_data"
                Return "Weryfikacja danych ..."
            Case "read_error"
                Return "Błąd odczytu danych "
            Case "write_error"
                Return "Błąd zapisu danych ..."
            Case "no_data"
                Return "Pamięć urządzenia jest pusta !"
            Case "success"
                Return "Operacja zakończyła się sukcesem."
        End Select

        Return ""

    End Function

    ''' <summary>
    ''' Only the high byte of manuf selects the family: 0x9108 gives 0x9100, Care Sensor 1, and the
    ''' 0xB410 form from frameLeScan gives 0xB400, Care Display. Unlisted families give a question
    ''' mark.
    ''' </summary>
    Public Function DeviceDescription(ByVal manuf As UInt16) As String

        Select Case (manuf And &HFF00)
            Case DEVICE_NAV
                Return "Nav"
            Case DEVICE_BASIC
                Return "Basic"
            Case DEVICE_ELECTRICITY_METER
                Return "Energy Meter"
            Case DEVICE_ACTIVITY_METER
                Return "Activity Meter"
            Case DEVICE_BREATH_MONITOR
                Return "Breath Monitor"
            Case DEVICE_CONTROL_ID
                Return "Control ID"
            Case DEVICE_ALARM_SENSOR_1
                Return "Care Sensor 1"
            Case DEVICE_ALARM_SENSOR_2
                Return "Care Sensor 2"
            Case DEVICE_ALARM_SENSOR_3
                Return "Care Sensor 3"
            Case DEVICE_REMOTE_A
                Return "Remote Control A"
            Case DEVICE_REMOTE_B
                Return "Remote Control B"
            Case DEVICE_SCANNER
                Return "Remote Scanner"
            Case DEVICE_RELAY_A
                Return "Remote Relay A"
            Case DEVICE_RELAY_B
                Return "Remote Relay B"
            Case DEVICE_CARE_RELAY
                Return "Care Relay"
            Case DEVICE_CONTROL_POINT
                Return "Control Point"
            Case DEVICE_LAN
                Return "LAN"
            Case DEVICE_ALARM_BASE
                Return "Alarm Base"
            Case DEVICE_CARE_DISPLAY
                Return "Care Display"
        End Select

        Return "?"

    End Function

    ''' <summary>
    ''' Optionally advertises the MakeAdvFrame payload for about 400 ms before connecting. It then
    ''' reads the 2-byte login setting, where a clear bit 0 in the second byte means no password is
    ''' needed. Otherwise the 16 bytes of the password characteristic are AES-encrypted with pswd
    ''' and written back, and the setting is read again: a set bit 7 in its first byte means
    ''' success. Connection errors disconnect; a wrong or empty password only shows a message.
    ''' </summary>
    Public Function Login(ByVal addr As String, ByVal pswd As String, ByVal adv As Boolean) As Boolean

        Dim handlePswd As UInt16
        Dim handleSet As UInt16

        Dim timer As Stopwatch
        timer = New Stopwatch

        If adv Then
            Command("lesap 64 128 cu pub pub 0 37&38&39 allow_all")
            Command("lesad 29 " & MakeAdvFrame(0, pswd))
            Command("lesae e")
            timer.Start()
            Do While timer.ElapsedMilliseconds < 400
                Application.DoEvents()
            Loop
            timer.Stop()
            Command("lesae d")
        End If

        If Connect(addr) <> 1 Then
            MsgBox(GetStringMsg("no_connect"))
            Return False
        End If

        If ReadByUuid(UUID_LOGIN_SET_PASSWORD) <> 2 Then GoTo ErrorConnect
        If (CharacteristicValue(1) And 1) = 0 Then Return True

        handleSet = CharacteristicHandle

        If ReadByUuid(UUID_LOGIN_PASSWORD) <> 16 Then GoTo ErrorConnect

        handlePswd = CharacteristicHandle

        ' An empty password goes straight to the wrong-password message without writing anything.
        If pswd = "" Then GoTo Err1

        ' CharacteristicValue still holds the 16 bytes just read from the password characteristic,
        ' and they are what gets encrypted.
        If WriteAck(handlePswd, AesPswd(CharacteristicValue, pswd)) <> 1 Then GoTo ErrorConnect
        If ReadByHandle(handleSet) < 1 Then GoTo ErrorConnect
        If (CharacteristicValue(0) And &H80) <> 0 Then Return True

Err1:
        MsgBox(GetStringMsg("bad_pswd"), vbExclamation, "")
        Return False

ErrorConnect:
        Disconnect()
        MsgBox(GetStringMsg("connect_error"), vbCritical + vbOKOnly, "")
        Return False

    End Function

    ''' <summary>
    ''' Chooses the decoder by device family: sensor 1 returns the raw little-endian word unscaled,
    ''' sensors 2 and 3 use their converters, and other families give 0. index is the byte offset in
    ''' b, and two bytes are read from there.
    ''' </summary>
    Public Function GetTemperature(ByVal b() As Byte, ByVal index As UInt32, ByVal manuf As UInt16) As Single
        'Odebranie temperatury z obiektu klasy mireZa na podstawie atrybutów Manuf i Data. Dla nieobsługiwanych 
        'urządzeń i atrybutów zwracana jest temperatura 0.0

        Select Case (manuf And &HFF00)
            Case DEVICE_ALARM_SENSOR_1
                Return BitConverter.ToUInt16(b, index)
            Case DEVICE_ALARM_SENSOR_2
                Return GetTemp_Dev92(b, index)
            Case DEVICE_ALARM_SENSOR_3
                Return GetTemp_Dev93(b, index)
            Case Else
                Return 0.0
        End Select

    End Function

    '------------------------------------------------------
    '   Konwersja temperatury czujnika ALERT 1_Temperature
    '   Sensor DS1822
    '------------------------------------------------------
    Private Function GetTemp_Dev92(ByVal b() As Byte, ByVal index As UInt32) As Single

        ' Low byte in 1/16-degree steps plus the high byte's low nibble in 16-degree steps, with
        ' bit 4 of the high byte as sign: 91 01 gives 145 * 0.0625 + 16 = 25.0625, and F0 1F gives
        ' 15 + 240 - 256 = -1; results are clamped to -30..70.
        Dim value As Single

        value = b(index)                        'odczytuję młodszy bajt
        value *= 0.0625
        value += (16 * (b(index + 1) And &HF))  'odczytuję starszy bajt
        If (b(index + 1) And &H10) = &H10 Then  'jeśli bit znaku temp=1 (w starszym bajcie)
            value -= 256
        End If

        If value < -30 Then value = -30
        If value > 70 Then value = 70

        Return value

    End Function

    '------------------------------------------------------
    '   Konwersja temperatury czujnika ALERT 3_Temp_Mois
    '   Sensor SHT21
    '------------------------------------------------------
    Private Function GetTemp_Dev93(ByVal b() As Byte, ByVal index As UInt32) As Single

        ' Scales the little-endian word as 702.88 * raw / 65536 - 46.85, so raw 0x2000 (8192)
        ' gives 87.86 - 46.85 = 41.01; results are clamped to -30..70.
        Dim raw As UInt32
        Dim value As Single

        raw = BitConverter.ToUInt16(b, index)
        value = 702.88 * raw
        value = value / 65536 - 46.85

        If value < -30 Then value = -30
        If value > 70 Then value = 70

        Return value

    End Function

    '----------------------------------------------------------------
    '   Konwersja wilgotności czujnika ALERT 3_Temp_Mois
    '   Sensor SHT21
    '----------------------------------------------------------------
    Public Function GetHumidity(ByVal b() As Byte, ByVal index As UInt32) As Single

        ' Computes 500 * raw / 65536 - 6: raw 0x2000 gives 62.5 - 6 = 56.5, and raw 0x4000 would
        ' give 119, clamped to 100; the floor is 1.
        Dim raw As UInt32
        Dim value As Single

        raw = BitConverter.ToUInt16(b, index)
        value = 500 * raw
        value = value / 65536 - 6

        If value > 100 Then value = 100
        If value < 1 Then value = 1

        Return value

    End Function

    ''' <summary>
    ''' Fills the caller-sized array from the start of the file, then XORs every byte with a fresh
    ''' RC4 keystream. The array length, not the file length, decides how many bytes are read and
    ''' decrypted. A missing file throws from File.Open.
    ''' </summary>
    Public Function ReadFepFile(ByVal name As String, ByRef firmware() As Byte) As Boolean

        Dim i As UInt32
        Dim fs As System.IO.FileStream
        fs = System.IO.File.Open(name, IO.FileMode.Open)
        fs.Read(firmware, 0, firmware.Length)
        fs.Close()

        ' Reinitialised for each file, so decryption always starts at the same keystream position.
        RC4_Init()
        For i = 0 To firmware.Length - 1
            firmware(i) = firmware(i) Xor RC4_Val()
        Next

        Return True

    End Function

    ''' <summary>
    ''' Produces one keystream byte: step i, add S(i) to j, swap S(i) and S(j), then return S at
    ''' (S(i) + S(j)) mod 256. In VB And binds looser than +, so the index reads (S(i) + S(j)) And
    ''' 255.
    ''' </summary>
    Private Function RC4_Val() As Byte

        Dim tmp As Byte

        RC4_i = (RC4_i + 1) And 255
        RC4_j = (RC4_j + RC4_S(RC4_i)) And 255
        tmp = RC4_S(RC4_i)
        RC4_S(RC4_i) = RC4_S(RC4_j)
        RC4_S(RC4_j) = tmp

        Return RC4_S(RC4_S(RC4_i) + RC4_S(RC4_j) And 255)

    End Function

    ''' <summary>
    ''' Key scheduling starts S as the identity, then for each i swaps S(i) with S(j), where j
    ''' accumulates S(i) and key byte i Mod 8. The first 307 keystream bytes are generated and
    ''' thrown away, so the first byte XORed by ReadFepFile is the 308th. j is a local and starts at
    ''' 0 on every call.
    ''' </summary>
    Public Sub RC4_Init()

        Dim i As Integer
        Dim j As Integer
        Dim tmp As Byte
        Dim xkey(0 To 8) As Byte

        xkey(0) = &H0
        xkey(1) = &H0
        xkey(2) = &H0
        xkey(3) = &H0
        xkey(4) = &H0
        xkey(5) = &H0
        xkey(6) = &H0
        xkey(7) = &H0


        For i = 0 To 255
            RC4_S(i) = i
        Next

        For i = 0 To 255
            j = (j + RC4_S(i) + xkey(i Mod 8)) Mod 256
            tmp = RC4_S(i)
            RC4_S(i) = RC4_S(j)
            RC4_S(j) = tmp
        Next

        RC4_i = 0
        RC4_j = 0

        For i = 1 To 307
            RC4_Val()
        Next

    End Sub

    Public Function ReadImgFile(ByVal name As String, ByRef firmware() As Byte) As Boolean

        Dim StrIn As String = ""
        Dim StrIns() As String
        Dim Index As UInt16

        FileOpen(1, name, OpenMode.Input)

        Do While Not EOF(1)
            Input(1, StrIn)
            If StrIn.Substring(0, 1) = "@" Then
                StrIns = Split(StrIn, " ")
                Index = Val("&h" & Mid(StrIns(0), 2) & "&") 'Wyodrębnienie adresu do Integer
                firmware(Index) = Val("&h" & Mid(StrIns(3), 3)) 'Wyodrębnienie danych od DO za wyłączonych z adresem, wstawiane do bajtu bez spacji.
                'Wyodrębnienie danych od DO za wyłączonych z adresem, wstawiane do bajtu ze spacjami.
                firmware(Index + 1) = Val("&h" & StrIns(3).Substring(0, 2))
            End If
        Loop

        FileClose(1)
        Return True

    End Function

    ''' <summary>
    ''' Header layout: bytes 0-1 hold a CRC of the header, byte 3 the entry count N, and entry p
    ''' starts at 6 + 8p with start offset (bytes 0-1), length (4-5) and expected CRC (6-7), all
    ''' little-endian. Each entry's range must match its CRC, then header bytes 2 to 8N + 5 must
    ''' match bytes 0-1. With N = 2 that checks 20 bytes from offset 2; N = 0 is rejected.
    ''' </summary>
    Public Function ImgCheckCrc(ByVal firmware() As Byte) As Boolean

        Dim A As UInt16
        Dim B As UInt16
        Dim Crc(0 To 10) As Byte
        Dim crcImg As UInt16
        Dim CalcL As UInt16
        Dim pCrc As UInt16

        If firmware(3) = 0 Then Return False
        For pCrc = 0 To firmware(3) - 1
            CalcL = firmware(7 + (pCrc * 8))
            CalcL = CalcL << 8
            CalcL = CalcL Or firmware(6 + (pCrc * 8))
            crcImg = firmware(11 + (pCrc * 8))
            crcImg = crcImg << 8
            crcImg = crcImg Or firmware(10 + (pCrc * 8))
            A = firmware(13 + (pCrc * 8))
            A = A << 8
            A = A Or firmware(12 + (pCrc * 8))
            If A <> (ImgCrc(firmware, CalcL, crcImg)) Then Return False
        Next
        A = firmware(1)
        A = A << 8
        A = A Or firmware(0)
        crcImg = firmware(3)
        crcImg *= 8 : crcImg += 4
        B = 2
        If ImgCrc(firmware, B, crcImg) = A Then Return True Else Return False

    End Function

    ''' <summary>
    ''' CRC-16 over length bytes from index, using the reflected polynomial 0xA001 from a zero
    ''' start; the 16-bit result is then bit-reversed into D. Returns 0 when the range would run
    ''' past offset 65536.
    ''' </summary>
    Private Function ImgCrc(ByVal firmware() As Byte, ByVal index As UInt16, ByVal length As UInt16) As UInt16

        Dim B As UInt16
        Dim iA As UInt16
        Dim A As UInt16
        Dim D As UInt16
        Dim H As Byte
        Dim i As UInt16

        iA = 0
        A = 0
        D = 0
        H = 0
        ImgCrc = 0

        If (length - 1) > (65536 - index) Then
            Exit Function
        End If

        For i = 0 To length - 1
            B = firmware((i + index))
            A = A Xor B
            For H = 0 To 7
                If (A And 1) Then
                    A = (A >> 1)
                    A = A Xor &HA001
                Else
                    A = (A >> 1)
                End If
            Next
        Next

        ' Each pass shifts D right and puts the top bit of iA into bit 15, so after 16 passes bit
        ' 15 of A sits in bit 0 of D.
        iA = A 'Temp_y
        For H = 0 To 15 '&HA001
            If iA And &H8000 Then
                iA = iA << 1
                D = D >> 1
                D = D Xor &H8000
            Else
                iA = iA << 1
                D = D >> 1
            End If
        Next

        ImgCrc = D

    End Function

    ''' <summary>
    ''' Steps run in this order: look up the page and control handles, patch the image with the
    ''' device's calibration through CopyCsKey, stream it with SendFirmware, raise
    ''' EvnFirmwarePrograming, then write 55 55 to the control handle with a 15 s timeout. A failed
    ''' step returns False without undoing the writes already made.
    ''' </summary>
    Public Function WriteFirmware(ByVal img() As Byte) As Boolean

        Dim h_page As UInt16
        Dim h_control As UInt16
        Dim cmd() As Byte 'Firmware Command Array

        If ReadByUuid(UUID_EEPROM_PAGE) < 0 Then
            Return False
        End If
        h_page = CharacteristicHandle

        If ReadByUuid(UUID_EEPROM_CONTROL) < 0 Then
            Return False
        End If
        h_control = CharacteristicHandle

        If Not CopyCsKey(img, h_page, h_control) Then
            MsgBox("Firmware nie jest przeznaczony dla tego urząadzenia !", vbCritical + vbOKOnly, "")
            Return False
        End If

        If Not SendFirmware(img, h_page, h_control) Then
            Return False
        End If

#If DEBUG Then
        Debug.Print("end")
#End If

        RaiseEvent EvnFirmwarePrograming()

        cmd = {&H55, &H55}

        If WriteAck(h_control, cmd, 15000) <> 1 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Finds the image entry tagged 156,159 or 132,159; its first two bytes, little-endian, give
    ''' crcFW, the image offset of the calibration page. It reads the device's own entry table
    ''' (count in byte 3, at most 15) and finds the entry with the same tag. Its key-register
    ''' address must match the image's, and its page must match the image in bytes 0, 30 and 31,
    ''' with bits of bytes 28-29 a subset of the image's.
    ''' </summary>
    Private Function CopyCsKey(ByRef img() As Byte, ByVal h_page As UInt16, ByVal h_control As UInt16) As Boolean

        Dim cmd() As Byte
        Dim cs_key(0 To 1) As Byte 'Zawartość Addr 08 li bajt
        Dim AddrImg_tmp(0 To 1) As Byte 'Zawartość Addr 08 LSB Bajt
        Dim AddrKeyReg(0 To 1) As Byte 'Zawartość Addr 08 li bajt
        Dim i As Integer
        Dim EN_Crc As Byte
        Dim AddrCrcReg As UInt16 'Adres CRC w FW
        Dim crcFW As UInt16

        '-------Sprwawdzam czy firmware jest przeznaczony dla słuchawki----
        For i = 0 To img(3) - 1
            ' Entries are 8 bytes long from offset 6, and their bytes 2-3 hold the tag compared
            ' here.
            If ((img(8 + (8 * i)) = 156) And (img(9 + (8 * i)) = 159)) Then
                AddrCrcReg = (6 + (8 * i))
                Exit For
            End If
            If ((img(8 + (8 * i)) = 132) And (img(9 + (8 * i)) = 159)) Then
                AddrCrcReg = (6 + (8 * i))
                Exit For
            End If
        Next
        ' AddrCrcReg of 0 means no tagged entry was found, since a real entry never starts below
        ' offset 6.
        If AddrCrcReg = 0 Then
            Return False
        Else
            crcFW = img(AddrCrcReg + 1)
            crcFW *= 256
            crcFW += img(AddrCrcReg)
        End If
        '--------------------------------------------------------------------

        '-------------Odczytuję Addr=08-LSB Bajt-----------------------------
        cmd = {0, 1}
        If WriteAck(h_control, cmd) <> 1 Then
            Return False
        End If
        '--------------------------------------------------------------------

        '-------------Odczytuję Addr=08-MSB Bajt-----------------------------
        cmd = {&H3, &H1, &H0, &H0, &H4, &H0}
        If WriteAck(h_control, cmd) <> 1 Then
            Return False
        End If
        '--------------------------------------------------------------------

        '---------------odczytuję ostatni addres i tożsamość każdego symbolu kalibracji---------
        If ReadByHandle(h_page) < 3 Then
            Return False
        End If
        ' Byte 3 of the page is the device's entry count; counts above 15 are refused, and the
        ' next request asks for 8 bytes per entry.
        EN_Crc = CharacteristicValue(3) 'EN_Crc värde i decimal
        If EN_Crc > 15 Then
            Return False
        End If
        '--------------------------------------------------------
        '---------------Czytanie rejestr-------------------------------
        cmd = {&H3, &H1, &H6, &H0, EN_Crc * 8, &H0}
        If WriteAck(h_control, cmd) <> 1 Then
            Return False
        End If

        If ReadByHandle(h_page) < 0 Then
            Return False
        End If

        For i = 0 To EN_Crc - 1
            ' And binds tighter than Or, so the test reads (156 and 159) or (132 and 159), the
            ' same tags as the image search.
            If ((CharacteristicValue(2 + (8 * i)) = 156) And (CharacteristicValue(3 + (8 * i)) = 159) Or (CharacteristicValue(2 + (8 * i)) = 132) And (CharacteristicValue(3 + (8 * i)) = 159)) Then
                AddrKeyReg(0) = CharacteristicValue(4 + (8 * i))
                AddrKeyReg(1) = CharacteristicValue(5 + (8 * i))
                AddrImg_tmp(0) = CharacteristicValue(0 + (8 * i))
                AddrImg_tmp(1) = CharacteristicValue(1 + (8 * i))
                cs_key(0) = CharacteristicValue(6 + (8 * i))
                cs_key(1) = CharacteristicValue(7 + (8 * i))
                '-----------------Przesyłam Addr do ustalenia Check Sum-------------
                If AddrKeyReg(0) <> img(AddrCrcReg + 4) Then Return False
                If AddrKeyReg(1) <> img(AddrCrcReg + 5) Then Return False
                cmd = {&H3, &H1, AddrImg_tmp(0), AddrImg_tmp(1), AddrKeyReg(0), AddrKeyReg(1)}
                If WriteAck(h_control, cmd) <> 1 Then Return False
                If ReadByHandle(h_page) < 0 Then Return False
                If CharacteristicValue(0) <> img(crcFW) Then Return False
                '----------------Konwertuję Pomocnicze Check Sum-------------------
                If CharacteristicValue(30) <> img(crcFW + 30) Then Return False
                If CharacteristicValue(31) <> img(crcFW + 31) Then Return False
                '------------------------------------------------------------------
                If ((CharacteristicValue(28) And Not img(crcFW + 28)) Or (CharacteristicValue(29) And Not img(crcFW + 29))) <> 0 Then Return False
                ' Copies the whole page just read over the image, so crcFW plus the page length
                ' must stay inside img.
                Array.Copy(CharacteristicValue, 0, img, crcFW, CharacteristicValue.Length)
                '-----------------Konwertuję Check Sum kontrolującą dla wszystkiego Firmware's plik------
                img(AddrCrcReg + 6) = cs_key(0)
                img(AddrCrcReg + 7) = cs_key(1)
                ' Recomputes the header CRC over 8N + 4 bytes from offset 2, exactly the range
                ' ImgCheckCrc verifies, because entry bytes inside the header have just changed.
                cs_key = BitConverter.GetBytes(ImgCrc(img, 2, ((8 * img(3)) + 4)))
                img(0) = cs_key(0) '8 lsb
                img(1) = cs_key(1) '8 msb
                Return True

            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' After two control commands it sends 480 blocks of 128 bytes, 61,440 in all, to the page
    ''' handle: six 20-byte writes without response, then one 8-byte write with response. The
    ''' acknowledged write ending each block is the only wait, which paces the unacknowledged
    ''' packets. i runs on through the whole image, so firmware must hold at least 61,440 bytes;
    ''' block 240 reports 50 percent.
    ''' </summary>
    Private Function SendFirmware(ByVal firmware() As Byte, ByVal h_page As UInt16, ByVal h_control As UInt16) As Boolean

        Dim k As UInt32
        Dim i As UInt32
        Dim packet As UInt32
        Dim j As UInt32
        Dim cmd() As Byte

        cmd = {&H2, &H1}
        If WriteAck(h_control, cmd) <> 1 Then
            Return False
        End If

        cmd = {&H3, &H1, &H0, &H0}
        If WriteAck(h_control, cmd) <> 1 Then
            Return False
        End If


        For j = 1 To 480

            RaiseEvent EvnFirmwarePercent(j * 100 / 480)

            ReDim cmd(19)
            For packet = 0 To 5
                For k = 0 To 19
                    cmd(k) = firmware(i)
                    i += 1
                Next
                If WriteNoAck(h_page, cmd) <> 1 Then
                    Return False
                End If
            Next
            ReDim cmd(7)
            For k = 0 To 7
                cmd(k) = firmware(i)
                i += 1
            Next
            If WriteAck(h_page, cmd) <> 1 Then
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Writes the mode (09 01 when circular, 08 01 otherwise) and then 01 01 when enabled or 02 01
    ''' when not; True only when both writes are acknowledged.
    ''' </summary>
    Public Function DataToEeprom(ByVal enabled As Boolean, ByVal circular As Boolean) As Boolean

        Dim handle As UInt16
        Dim cmd() As Byte

        If ReadByUuid(UUID_EEPROM_CONTROL) < 0 Then
            Return False
        End If
        handle = CharacteristicHandle

        If circular Then
            cmd = {&H9, &H1}

        Else
            cmd = {&H8, &H1}

        End If

        If WriteAck(handle, cmd) <> 1 Then
            Return False
        End If

        If enabled Then
            cmd = {&H1, &H1}

        Else
            cmd = {&H2, &H1}

        End If

        Return WriteAck(handle, cmd) = 1 'TRUE

    End Function

    ''' <summary>
    ''' Sends 04 01 followed by the four low bytes of the time as little-endian seconds since the
    ''' Unix epoch, then several control commands, and reads a 16-bit value from the control handle.
    ''' That value minus 0x80, kept to 16 bits, is written back as the start address: 0x0100 gives
    ''' 0x0080, and 0x0000 wraps to 0xFF80. data must hold 65536 bytes.
    ''' </summary>
    Public Function ReadEepromData(ByVal time As DateTime, ByRef data() As Byte) As Long

        Dim handleCtrl As UInt16
        Dim handlePage As UInt16
        Dim cmd() As Byte
        Dim i As Integer
        Dim DataCount As Long
        Dim TimeDiff As TimeSpan
        Dim TimeDiffSec As Long
        Dim TimeDiffByte() As Byte
        Dim DataRead As Integer

        TimeDiff = time.Subtract(New Date(1970, 1, 1))
        TimeDiffSec = TimeDiff.TotalSeconds

        ' Cleared on entry, so a Halt set before the call has no effect.
        Halt = False

        If ReadByUuid(UUID_EEPROM_PAGE) < 0 Then
            Return 0
        End If
        handlePage = CharacteristicHandle

        If Halt Then Return 0

        If ReadByUuid(UUID_EEPROM_CONTROL) < 0 Then
            Return 0
        End If

        handleCtrl = CharacteristicHandle

        ReDim cmd(5)
        cmd(0) = 4
        cmd(1) = 1
        TimeDiffByte = BitConverter.GetBytes(TimeDiffSec)
        Array.Copy(TimeDiffByte, 0, cmd, 2, 4)

        If WriteAck(handleCtrl, cmd) <> 1 Then
            Return 0
        End If

        cmd = {&H2, &H1}

        If WriteAck(handleCtrl, cmd) <> 1 Then
            Return 0
        End If

        If Halt Then Return 0

        cmd = {&HB, &H1}

        If WriteAck(handleCtrl, cmd) <> 1 Then
            Return 0
        End If

        If Halt Then Return 0

        cmd = {&H7, &H1, &H11, &H0}
        If WriteAck(handleCtrl, cmd) <> 1 Then
            Return 0
        End If

        If Halt Then Return 0

        cmd = {&H7, &H1, &H10, &H0}

        If WriteAck(handleCtrl, cmd) <> 1 Then
            Return 0
        End If

        If Halt Then Return 0

        If ReadByHandle(handleCtrl) < 1 Then
            Return 0
        End If

        If Halt Then Return 0

        DataCount = BitConverter.ToInt16(CharacteristicValue, 0)
        DataCount -= &H80
        DataCount = (DataCount And &HFFFF)

        cmd = {&H3, &H1, &H0, &H0}
        cmd(2) = (DataCount And &HFF)
        cmd(3) = (DataCount >> 8) And &HFF

        If WriteAck(handleCtrl, cmd) <> 1 Then
            Return 0
        End If

        DataCount = &HFF80

        ' Page i lands at 0xFF80 - 128i, so page 511 fills offset 0. Each page is scanned from its
        ' last 8-byte record to its first for a time record (high nibble A) with byte 5 equal to
        ' 0, and the result counts bytes from that record to the end. Example: i = 2 and DataRead
        ' = 0 give 0x80 + 0x100 = 384, the record sitting at 65536 - 384. With no match all
        ' 0x10000 bytes are returned.
        For i = 0 To 512 - 1

            RaiseEvent EvnFirmwarePercent(i * 100 / 512)

            If ReadByHandle(handlePage) < 128 Then
                Return 0
            End If
            If Halt Then Return 0
            Array.Copy(CharacteristicValue, 0, data, DataCount, 128)
            DataCount -= 128
            For DataRead = 120 To 0 Step -8
                Debug.Print(DataRead & "  " & Hex(CharacteristicValue(DataRead)) & "  " & Hex(CharacteristicValue(DataRead) And &HF0))
                If (CharacteristicValue(DataRead) And &HF0) = &HA0 Then
                    Debug.Print(DataRead)
                    If CharacteristicValue(DataRead + 5) = 0 Then
                        Return (&H80 - DataRead + (i * &H80))
                    End If
                End If
            Next
        Next

        Return &H10000

    End Function

    ''' <summary>
    ''' Sends 04 02 with the time seconds, where ReadEepromData sends 04 01, then returns the result
    ''' of DataToEeprom(True, True).
    ''' </summary>
    Public Function ClearEepromData(ByVal time As DateTime) As Boolean

        Dim handle As UInt16
        Dim cmd() As Byte
        Dim TimeDiffByte() As Byte
        Dim TimeDiff As TimeSpan
        Dim TimeDiffSec As Long

        TimeDiff = time.Subtract(New Date(1970, 1, 1))
        TimeDiffSec = TimeDiff.TotalSeconds

        If ReadByUuid(UUID_EEPROM_CONTROL) < 0 Then
            Return False
        End If
        handle = CharacteristicHandle

        ReDim cmd(5)
        cmd(0) = 4
        cmd(1) = 2
        TimeDiffByte = BitConverter.GetBytes(TimeDiffSec)
        Array.Copy(TimeDiffByte, 0, cmd, 2, 4)

        If WriteAck(handle, cmd) <> 1 Then
            Return False
        End If

        Return DataToEeprom(True, True)

    End Function

    ''' <summary>
    ''' Accepts data that starts with a time record (high nibble A); bytes 1-4 are little-endian
    ''' seconds since the Unix epoch, formatted as HH:mm dd-MM-yyyy. Any other first byte gives an
    ''' empty string.
    ''' </summary>
    Public Function DataStartTime(ByVal data() As Byte) As String

        Dim seconds As Long
        Dim startTime As DateTime

        If (data(0) And &HF0) <> &HA0 Then
            Return ""
        End If

        seconds = data(4)
        seconds = seconds << 8
        seconds = seconds Or data(3)
        seconds = seconds << 8
        seconds = seconds Or data(2)
        seconds = seconds << 8
        seconds = seconds Or data(1)

        startTime = New DateTime(1970, 1, 1)
        Return startTime.AddSeconds(seconds).ToString("HH:mm dd-MM-yyyy")

    End Function

    ''' <summary>
    ''' Writes 07 01 11 00 to the control handle, reads the value back and sets BuffType True only
    ''' when its first byte is 1. A handle of 0 counts as not found, and BuffType is assigned only
    ''' on success.
    ''' </summary>
    Public Function ReadArchivType(ByRef BuffType As Boolean) As Boolean

        Dim cmd() As Byte
        Dim handle As UInt16

        If ReadByUuid(UUID_EEPROM_CONTROL) < 0 Then
            Return False
        End If
        handle = CharacteristicHandle

        If handle = 0 Then
            Return False
        End If

        cmd = {7, 1, &H11, 0}
        If WriteAck(handle, cmd) <> 1 Then
            Return False
        End If

        If ReadByHandle(handle) < 1 Then
            Return False
        End If

        If CharacteristicValue(0) = 1 Then
            BuffType = True
        Else
            BuffType = False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Sets bit 2 in the second byte of the login setting and writes it back. It then pads the
    ''' certificate with Chr(0) to 16 characters and writes its ASCII bytes to the same handle,
    ''' which CharacteristicHandle still holds because writes leave it unchanged. The padding
    ''' reaches the caller through ByRef, and characters outside ASCII are written as question
    ''' marks.
    ''' </summary>
    Public Function WriteCertificate(ByRef certyficate As String) As Boolean
        'WARNING: no check certificate !!!
        'Metoda nie sprawdza czy hasło jest prawidłowe. Hasło musi być sprawdzone wcześniej

        Dim data() As Byte

        If ReadByUuid(UUID_LOGIN_SET_PASSWORD) < 2 Then Return False

        CharacteristicValue(1) = CharacteristicValue(1) Or 4

        If WriteAck(CharacteristicHandle, CharacteristicValue) <> 1 Then Return False

        Do While certyficate.Length < 16
            certyficate = certyficate & Chr(0)
        Loop

        data = System.Text.Encoding.ASCII.GetBytes(certyficate)

        If WriteAck(CharacteristicHandle, data) <> 1 Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Looks up both login handles and sets bit 2 in the setting's second byte. It writes a fixed
    ''' 16-byte test block to the password handle and reads 16 bytes back. The certificate matches
    ''' when those bytes equal the test block AES-encrypted by AesPswd with the certificate as key.
    ''' The certificate is padded with Chr(0) to 16 characters through ByRef.
    ''' </summary>
    Public Function TestCertificate(ByRef certyficate As String) As Boolean
        Dim handleCrt As UInt16
        Dim handleSet As UInt16
        Dim TstData() As Byte
        Dim CrtData() As Byte
        Dim ndx As Integer

        If ReadByUuid(UUID_LOGIN_SET_PASSWORD) < 0 Then
            Return False
        End If
        handleSet = CharacteristicHandle

        If ReadByUuid(UUID_LOGIN_PASSWORD) < 0 Then
            Return False
        End If
        handleCrt = CharacteristicHandle

        If handleSet = 0 Then
            Return False
        End If

        If handleCrt = 0 Then
            Return False
        End If

        If ReadByHandle(handleSet) < 2 Then
            Return False
        End If

        CharacteristicValue(1) = CharacteristicValue(1) Or 4

        If WriteAck(handleSet, CharacteristicValue) <> 1 Then
            Return False
        End If

        TstData = New Byte() {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8, &H9, &H0, &H1, &H2, &H3, &H4, &H5, &H6}

        If WriteAck(handleCrt, TstData) <> 1 Then
            Return False
        End If

        If ReadByHandle(handleCrt) <> 16 Then
            Return False
        End If

        If CharacteristicValue.Length <> 16 Then
            Return False
        End If

        CrtData = CharacteristicValue

        Do While certyficate.Length < 16
            certyficate = certyficate & Chr(0)
        Loop

        TstData = AesPswd(TstData, certyficate)

        For ndx = 0 To 15
            If TstData(ndx) <> CrtData(ndx) Then Return False
        Next

        Return True

    End Function

    ''' <summary>
    ''' Turns the archive in Data(65536 - DataLen .. 65535), as left by ReadEepromData, into
    ''' semicolon-separated lines appended to one file per day named yyyy_MM_dd.csv under Path.
    ''' Records are 8 bytes and dispatched on the high nibble of their first byte. Time records set
    ''' CurrentRecord; sample records use SampleTime, which advances one minute per sample written.
    ''' temperature and humidity are Static, so values decoded in one call carry into the next.
    ''' </summary>
    Public Function SaveCsvFile(ByVal Path As String, ByRef Data() As Byte, ByVal DataLen As UInt32, ByVal manuf As UInt16) As Boolean

        Static temperature(2) As Single
        Static humidity(2) As Single

        Dim i As Long
        Dim Bufor(7) As Byte
        Dim ArchivDate As Date
        Dim ArchivYet As Boolean
        Dim CurrentRecord As DateTime
        Dim SampleTime As DateTime

        Dim Accelerometer As UInt64
        Dim AddressStr As String

        Dim seconds As Long
        Dim hour As Integer
        Dim relayState As Integer

        Dim DataStream As StreamWriter

        ' Lines written before the first file is opened go to StreamWriter.Null and are lost.
        DataStream = System.IO.StreamWriter.Null

        ' Looks for the first time record with byte 5 equal to 0, the same test ReadEepromData
        ' stops on.
        i = 65536 - DataLen

        Do While i < 65536
            If ((Data(i) And &HF0) = &HA0) And (Data(i + 5) = 0) Then
                'Pierwszy wpis w archiwum; More = 0
                Exit Do
            Else
                i += 8
            End If
        Loop

        ' Without such a record the start time comes from RestoreTime and parsing restarts from
        ' the first record; ArchivDate starts as the default Date, so the first real date opens a
        ' file.
        If i >= 65536 Then
            'Porzucam archiwum
            CurrentRecord = RestoreTime(Data, DataLen)
            If Not (ArchivDate = CurrentRecord.Date) Then
                If ArchivYet Then DataStream.Close()
                ArchivDate = CurrentRecord.Date
                DataStream = New StreamWriter(Path & "\" & CurrentRecord.ToString("yyyy_MM_dd") & ".csv", True)
                ArchivYet = True
                i = 65536 - DataLen
            End If
            SampleTime = CurrentRecord
        End If

        Do While (i <= 65528)

            Array.Copy(Data, i, Bufor, 0, 8)
            i += 8

            ' Types by high nibble: 0xA time and events, 5 accelerometer, 6 impulses or position,
            ' 8 and 9 device reports, 0xB temperature and humidity; other types are skipped.
            Select Case Bufor(0) >> 4

                Case &HA
                    'Odebrany czas
                    seconds = Bufor(4)
                    seconds = (seconds << 8)
                    seconds = (seconds Or Bufor(3))
                    seconds = (seconds << 8)
                    seconds = (seconds Or Bufor(2))
                    seconds = (seconds << 8)
                    seconds = (seconds Or Bufor(1))
                    CurrentRecord = New Date(1970, 1, 1)
                    CurrentRecord = CurrentRecord.AddSeconds(seconds)
                    ' With bit 7 of byte 5 clear the record is a plain time stamp that also resets
                    ' the sample clock; with it set the record is an event stamped with this time.
                    If (Bufor(5) And &H80) = 0 Then
                        SampleTime = CurrentRecord
                    End If

                    If Not (ArchivDate = CurrentRecord.Date) Then
                        If ArchivYet Then DataStream.Close()
                        ArchivDate = CurrentRecord.Date
                        DataStream = New StreamWriter(Path & "\" & CurrentRecord.ToString("yyyy_MM_dd") & ".csv", True)
                        ArchivYet = True
                    End If

                    'Potwierdzenie przekaźników
                    If (Bufor(5) And &H80) = &H80 Then
                        ' Event codes 130-137 in byte 5: even codes write state 1 and odd codes
                        ' state 0, with bytes 6-7 shown as temperature, humidity or a raw word.
                        Select Case Bufor(5)
                            Case 130
                                'R_B = True
                                DataStream.WriteLine(CurrentRecord.ToString("HH:mm:ss") & ";" & RECORD_TEMP_ALARM.ToString & ";1;" & GetTemperature(Bufor, 6, manuf).ToString("#0.000"))
                            Case 131
                                'R_B = False
                                DataStream.WriteLine(CurrentRecord.ToString("HH:mm:ss") & ";" & RECORD_TEMP_ALARM.ToString & ";0;" & GetTemperature(Bufor, 6, manuf).ToString("#0.000"))
                            Case 132
                                'M_B = True
                                DataStream.WriteLine(CurrentRecord.ToString("HH:mm:ss") & ";" & RECORD_HUM_ALARM.ToString & ";1;" & GetHumidity(Bufor, 6).ToString("#0.00"))
                            Case 133
                                'M_B = False
                                DataStream.WriteLine(CurrentRecord.ToString("HH:mm:ss") & ";" & RECORD_HUM_ALARM.ToString & ";0;" & GetHumidity(Bufor, 6).ToString("#0.00"))
                            Case 136
                                'M
                                DataStream.WriteLine(CurrentRecord.ToString("HH:mm:ss") & ";" & RECORD_MOT_ALARM.ToString & ";1;" & BitConverter.ToUInt16(Bufor, 6).ToString)
                            Case 137
                                'M
                                DataStream.WriteLine(CurrentRecord.ToString("HH:mm:ss") & ";" & RECORD_MOT_ALARM.ToString & ";0;" & BitConverter.ToUInt16(Bufor, 6).ToString)
                        End Select
                    End If

                    'Alarmy
                    If (Bufor(5) And &HFE) = &H90 Then

                        ' Byte 5 equal to 0x90 or 0x91 writes a relay line with bit 0 as the
                        ' state.
                        DataStream.WriteLine(CurrentRecord.ToString("HH:mm:ss") & ";" & RECORD_RELAY.ToString & ";" & (Bufor(5) And &H1))

                    End If

                Case 5
                    'Akcelerometr
                    Accelerometer = Bufor(4)
                    Accelerometer = (Accelerometer << 8)
                    Accelerometer = (Accelerometer Or Bufor(3))
                    Accelerometer = (Accelerometer << 8)
                    Accelerometer = (Accelerometer Or Bufor(2))
                    Accelerometer = (Accelerometer << 8)
                    Accelerometer = (Accelerometer Or Bufor(1))
                    ' Bytes 1-4 form a little-endian 32-bit count; hour is 12 bits, byte 6's low
                    ' nibble above byte 5, so 0x03 and 0x20 give 0x320 = 800. Byte 7 and byte 6's
                    ' high nibble follow as extra columns.
                    hour = Bufor(6) And &HF
                    hour = (hour << 8) Or Bufor(5)
                    DataStream.WriteLine(SampleTime.ToString("HH:mm:ss") & ";" & RECORD_ACC.ToString & ";" & Accelerometer.ToString & _
                                         ";" & hour.ToString & ";" & Bufor(7) & ";" & (Bufor(6) >> 4).ToString)
                    SampleTime = SampleTime.AddMinutes(1)

                Case 6
                    'BITS - impulsy
                    If (Bufor(0) And &HF) = 0 Then
                        'Odeebrany czas
                        Accelerometer = Bufor(3)
                        ' Subtype 0 builds a 24-bit value from bytes 1-3 and writes its integer
                        ' square root, so 0x000190 (400) writes 20, followed by bytes 4-6; subtype
                        ' 1 writes three big-endian signed words through ByteToInt16.
                        Accelerometer = (Accelerometer << 8)
                        Accelerometer = (Accelerometer Or Bufor(2))
                        Accelerometer = (Accelerometer << 8)
                        Accelerometer = (Accelerometer Or Bufor(1))
                        relayState = Bufor(6)
                        relayState = (relayState << 8)
                        relayState = (relayState Or Bufor(1))
                        DataStream.WriteLine(SampleTime.ToString("HH:mm:ss") & ";" & RECORD_ACC.ToString & ";" & Int(Math.Sqrt(Accelerometer)).ToString & _
                                             ";" & Bufor(4).ToString & ";" & Bufor(5).ToString & ";" & Bufor(6).ToString)
                        SampleTime = SampleTime.AddMinutes(1)
                    Else
                        If (Bufor(0) And &HF) = 1 Then
                            'Pozycja
                            DataStream.WriteLine(SampleTime.ToString("HH:mm:ss") & ";" & RECORD_POS.ToString & ";" & ByteToInt16(Bufor, 1).ToString & _
                                                 ";" & ByteToInt16(Bufor, 3).ToString & ";" & ByteToInt16(Bufor, 5).ToString)
                        End If
                    End If

                ' The address is 00 followed by bytes 1-5 in upper-case hex, the key form of
                ' Names, so a saved name replaces it in the output.
                Case 8
                    'Relay8
                    AddressStr = "00:" & Bufor(1).ToString("X2") & ":" & Bufor(2).ToString("X2") & ":" & Bufor(3).ToString("X2") & _
                                         ":" & Bufor(4).ToString("X2") & ":" & Bufor(5).ToString("X2")
                    ' Bytes 6 and 7 are signed, so 0xFF is written as -1.
                    If (Bufor(6) And &H80) Then
                        relayState = Bufor(6) - 256
                    Else
                        relayState = Bufor(6)
                    End If
                    If (Bufor(7) And &H80) Then
                        hour = Bufor(7) - 256
                    Else
                        hour = Bufor(7)
                    End If
                    If Names.ContainsKey(AddressStr) Then AddressStr = Names(AddressStr)
                    DataStream.WriteLine(CurrentRecord.ToString("HH:mm:ss") & ";" & RECORD_DEVICE.ToString & ";" & AddressStr & ";" & relayState.ToString & ";" & hour)

                Case 9
                    'Relay42
                    AddressStr = "00:" & Bufor(1).ToString("X2") & ":" & Bufor(2).ToString("X2") & ":" & Bufor(3).ToString("X2") & _
                                         ":" & Bufor(4).ToString("X2") & ":" & Bufor(5).ToString("X2")
                    If (Bufor(6) And &H80) Then
                        relayState = Bufor(6) - 256
                    Else
                        relayState = Bufor(6)
                    End If
                    If (Bufor(7) And &H80) Then
                        hour = Bufor(7) - 256
                    Else
                        hour = Bufor(7)
                    End If
                    If Names.ContainsKey(AddressStr) Then AddressStr = Names(AddressStr)
                    DataStream.WriteLine(CurrentRecord.ToString("HH:mm:ss") & ";" & RECORD_DEVICE.ToString & ";" & AddressStr & ";" & relayState.ToString & ";" & hour)

                Case &HB
                    'Temp_humid
                    If Bufor(5) = 1 Then
                        ' Byte 5 selects the kind: 1 fills the three temperatures and 2 the three
                        ' humidities, from the words at offsets 3, 1 and 6.
                        temperature(0) = GetTemperature(Bufor, 3, manuf)
                        temperature(1) = GetTemperature(Bufor, 1, manuf)
                        temperature(2) = GetTemperature(Bufor, 6, manuf)
                    Else
                        If Bufor(5) = 2 Then
                            humidity(0) = GetHumidity(Bufor, 3)
                            humidity(1) = GetHumidity(Bufor, 1)
                            humidity(2) = GetHumidity(Bufor, 6)
                        End If
                    End If
                    'Jeżeli następny rekord nie '06' to 'boom'
                    Dim Boom As Boolean = True
                    ' Boom is cleared only when the next record is also type 0xB with a smaller
                    ' byte 5; a byte-5 value of 2 followed by 1 writes nothing yet.
                    If i < 65535 Then
                        If (Data(i) And &HF0) = &HB0 Then
                            If Data(i + 5) < Bufor(5) Then Boom = False
                        End If
                    End If

                    If Boom Then

                        ' (x And y) equals 0xFF only when both bytes are 0xFF, so such a slot is
                        ' skipped; each slot written takes its own minute and may open a new day's
                        ' file.
                        If (Bufor(3) And Bufor(4)) <> &HFF Then
                            'Sensor N/A
                            If Not (ArchivDate = SampleTime.Date) Then
                                If ArchivYet Then DataStream.Close()
                                ArchivDate = SampleTime.Date
                                DataStream = New StreamWriter(Path & "\" & SampleTime.ToString("yyyy_MM_dd") & ".csv", True)
                                ArchivYet = True
                            End If
                            DataStream.WriteLine(SampleTime.ToString("HH:mm:ss") & ";" & RECORD_TEMP_HUM.ToString & ";" & temperature(0).ToString("#0.000") & ";" & humidity(0).ToString("#0.00"))
                            SampleTime = SampleTime.AddMinutes(1)
                        End If

                        If (Bufor(1) And Bufor(2)) <> &HFF Then
                            'Sensor N/A
                            If Not (ArchivDate = SampleTime.Date) Then
                                If ArchivYet Then DataStream.Close()
                                ArchivDate = SampleTime.Date
                                DataStream = New StreamWriter(Path & "\" & SampleTime.ToString("yyyy_MM_dd") & ".csv", True)
                                ArchivYet = True
                            End If
                            DataStream.WriteLine(SampleTime.ToString("HH:mm:ss") & ";" & RECORD_TEMP_HUM.ToString & ";" & temperature(1).ToString("#0.000") & ";" & humidity(1).ToString("#0.00"))
                            SampleTime = SampleTime.AddMinutes(1)
                        End If

                        If (Bufor(6) And Bufor(7)) <> &HFF Then
                            'Sensor N/A
                            If Not (ArchivDate = SampleTime.Date) Then
                                If ArchivYet Then DataStream.Close()
                                ArchivDate = SampleTime.Date
                                DataStream = New StreamWriter(Path & "\" & SampleTime.ToString("yyyy_MM_dd") & ".csv", True)
                                ArchivYet = True
                            End If
                            DataStream.WriteLine(SampleTime.ToString("HH:mm:ss") & ";" & RECORD_TEMP_HUM.ToString & ";" & temperature(2).ToString("#0.000") & ";" & humidity(2).ToString("#0.00"))
                            SampleTime = SampleTime.AddMinutes(1)
                        End If

                    End If

            End Select
        Loop

        ' Closes the file open last; earlier files were closed when the day changed.
        DataStream.Close()

        Return True

    End Function

    ''' <summary>
    ''' Takes the first time record's seconds, or Now when there is none, and walks backwards from
    ''' the record before it. It subtracts one minute for each record of type 6, 8 or 0xB, down to
    ''' but not including the first record. Example: records B, 6 and A at 12:00 at the start give
    ''' 11:59, the leading B not counted.
    ''' </summary>
    Private Function RestoreTime(ByRef Data() As Byte, ByVal DataLen As UInt32) As DateTime
        Dim i As Long
        Dim Bufor(7) As Byte
        Dim seconds As Long
        Dim startTime As DateTime

        i = 65536 - DataLen
        Do While i < 65536
            If (Data(i) And &HF0) = &HA0 Then
                'Odnaleziono archiwum dla tej konsoli.
                Exit Do
            Else
                i += 8
            End If
        Loop

        If i < 65536 Then
            Array.Copy(Data, i, Bufor, 0, 8)

            seconds = Bufor(4)
            seconds = seconds << 8
            seconds = seconds Or Bufor(3)
            seconds = seconds << 8
            seconds = seconds Or Bufor(2)
            seconds = seconds << 8
            seconds = seconds Or Bufor(1)

            startTime = New DateTime(1970, 1, 1)
            RestoreTime = startTime.AddSeconds(seconds)
        Else
            RestoreTime = Now()
        End If

        i -= 8
        Do While i > 65536 - DataLen
            Select Case Data(i) >> 4
                Case 6
                    RestoreTime = RestoreTime.AddMinutes(-1)
                Case 8
                    RestoreTime = RestoreTime.AddMinutes(-1)
                Case &HB
                    RestoreTime = RestoreTime.AddMinutes(-1)
            End Select
            i -= 8
        Loop

    End Function

    ''' <summary>
    ''' Reads a big-endian signed word: FF FE gives -2; shifts on Short drop high bits without
    ''' overflow checks.
    ''' </summary>
    Private Function ByteToInt16(ByVal b() As Byte, ByVal index As Integer) As Short

        ByteToInt16 = b(index)
        ByteToInt16 = ByteToInt16 << 8
        ByteToInt16 = ByteToInt16 Or b(index + 1)

    End Function

    ''' <summary>
    ''' Reloads Names from devices.txt in the shared application-data folder under mireZa, one
    ''' address,name pair per line. A missing folder or file leaves Names empty. SortedList.Add
    ''' throws on a repeated address and a line without a comma throws on tmpNames(1); the Finally
    ''' still closes the reader.
    ''' </summary>
    Public Sub ReadNames()

        Dim basePath As String
        Dim stream As System.IO.StreamReader = Nothing
        Dim tmpName As String
        Dim tmpNames() As String

        Names.Clear()

        basePath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\mireZa\"

        If Not System.IO.Directory.Exists(basePath) Then
            Exit Sub
        End If

        basePath &= "devices.txt"

        If Not System.IO.File.Exists(basePath) Then
            Exit Sub
        End If

        Try
            stream = System.IO.File.OpenText(basePath)
            Do While Not stream.EndOfStream
                tmpName = stream.ReadLine
                tmpNames = tmpName.Split(",")
                Names.Add(tmpNames(0), tmpNames(1))
            Loop
        Finally
            stream.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Overwrites devices.txt with one address,name line per entry in key order, creating the
    ''' folder first; ReadNames reads the same format back.
    ''' </summary>
    Public Sub WriteNames()

        Dim basePath As String
        Dim stream As System.IO.StreamWriter = Nothing

        basePath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\mireZa\"

        If Not System.IO.Directory.Exists(basePath) Then
            System.IO.Directory.CreateDirectory(basePath)
        End If

        basePath &= "devices.txt"

        Try
            stream = System.IO.File.CreateText(basePath)
            For i As Integer = 0 To Names.Count - 1
                stream.WriteLine(Names.Keys(i) & "," & Names.Values(i))
            Next
        Finally
            stream.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Turns a 12-hex-digit address into the colon form used as the Names key, so 00112233aabb
    ''' becomes 00:11:22:33:AA:BB, replacing any earlier name; shorter addresses throw from
    ''' Substring.
    ''' </summary>
    Public Sub AddToNames(ByVal addr As String, ByVal name As String)

        Dim key As String


        key = addr.Substring(0, 2) & ":" & addr.Substring(2, 2) & ":" & addr.Substring(4, 2) & ":" & _
            addr.Substring(6, 2) & ":" & addr.Substring(8, 2) & ":" & addr.Substring(10, 2)

        key = key.ToUpper

        If Names.ContainsKey(key) Then Names.Remove(key)

        Names.Add(key, name)

    End Sub

End Module
