''' <summary>
''' Holds program-wide values and the actions behind the device list. DeviceShow filters scanned
''' types, and FileClick opens a chart for a saved folder. DeviceClick saves the connected device's
''' memory as CSV files in a folder named after the device under FilePath, then empties the memory,
''' disconnects and shows one message.
''' </summary>
Module modMain
    Public Const AppName As String = "prisaTix"
    Public FindColor As Color = Color.FromArgb(0, 150, 200) 'kolor przycisku skanowania

    'folder z katalogami danych, po jednym na urządzenie
    Public FilePath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments) & "\" & AppName

    Public CurrDevice As modMireza.mireZa
    Public DeviceImage As Image
    Public DevicePswd As String

    Public Function DeviceShow(ByVal manuf As UInt16) As Boolean
        'pokazywane są tylko urządzenia znane modułowi modMireza
        Return modMireza.DeviceDescription(manuf) <> "?"
    End Function

    Public Sub FileClick(ByVal name As String)
        Dim frm As New frmChart

        frm.DeviceName = name
        frm.Show()
    End Sub

    Public Sub DeviceClick()
        'odczyt pamięci urządzenia po zalogowaniu; CurrDevice jest ustawione
        Dim data(65535) As Byte
        Dim dataLen As Long
        Dim path As String
        Dim msg As String = "success"

        dataLen = modMireza.ReadEepromData(Now, data)
        ' A zero length counts as a failed read: nothing is saved and the memory is left as it is,
        ' but the link is still closed below.
        If dataLen = 0 Then
            msg = "read_error"
        Else
            path = FilePath & "\" & CurrDevice.Name
            System.IO.Directory.CreateDirectory(path)
            modMireza.ReadNames()
            modMireza.SaveCsvFile(path, data, dataLen, CurrDevice.Manuf)
            If Not modMireza.ClearEepromData(Now) Then msg = "write_error"
        End If

        modMireza.Disconnect()
        MsgBox(GetStringMsg(msg))
    End Sub

End Module
