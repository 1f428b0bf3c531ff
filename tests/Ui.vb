''' <summary>
''' What a user does to the forms (clicks, double-clicks, label edits, answering a message box), and
''' the folders and btcli device files that the tests make.
''' </summary>
Module Ui
    Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance

    ''' <summary>Raises a control's event as the user's action would, e.g. Raise(picBack, "Click").</summary>
    Sub Raise(ByVal ctrl As Control, ByVal name As String, Optional ByVal args As EventArgs = Nothing)
        ctrl.GetType().GetMethods(Hidden).First(Function(m) m.Name = "On" & name).Invoke(ctrl, {If(args, EventArgs.Empty)})
    End Sub

    Function Field(ByVal obj As Object, ByVal name As String) As Object
        Return obj.GetType().GetField(name, Hidden).GetValue(obj)
    End Function

    Function CallPrivate(ByVal obj As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return obj.GetType().GetMethod(name, Hidden).Invoke(obj, args)
    End Function

    Sub WaitUntil(ByVal done As Func(Of Boolean), Optional ByVal ms As Integer = 15000)
        Dim timer As Stopwatch = Stopwatch.StartNew()
        Do Until done() OrElse timer.ElapsedMilliseconds > ms
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>A new, empty FilePath; each folder given gets the csv files named after it.</summary>
    Function NewFilePath(ByVal ParamArray folders() As String) As String
        FilePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(FilePath)
        For Each f As String In folders
            Directory.CreateDirectory(Path.Combine(FilePath, f))
        Next
        Return FilePath
    End Function

    Sub WriteCsv(ByVal folder As String, ByVal day As String, ByVal ParamArray lines() As String)
        File.WriteAllLines(Path.Combine(FilePath, folder, day & ".csv"), lines)
    End Sub

    ''' <summary>Points btcli at a devices file holding these lines; memories are (file, records).</summary>
    Sub Devices(ByVal lines() As String, ByVal ParamArray memories()() As String)
        Dim dir As String = NewFilePath()
        For Each m As String() In memories
            File.WriteAllLines(Path.Combine(dir, m(0)), m.Skip(1))
        Next
        File.WriteAllLines(Path.Combine(dir, "devices.txt"), lines)
        Environment.SetEnvironmentVariable("BTCLI_DEVICES", Path.Combine(dir, "devices.txt"))
    End Sub

    Function OpenChart() As frmChart
        Return Application.OpenForms.OfType(Of frmChart).Last()
    End Function

    Function ItemTexts(ByVal frm As frmScan) As String()
        Return frm.lsvDevices.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray()
    End Function

    ''' <summary>While it lives, answers Yes to every message box and keeps its text.</summary>
    Class Dialogs
        Implements IDisposable
        Public ReadOnly Texts As New List(Of String)
        Private WithEvents timer As New Timer With {.Interval = 100, .Enabled = True}

        Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                If f.GetType().Name = "MessageBoxForm" AndAlso f.DialogResult = DialogResult.None Then
                    Texts.Add(CStr(Field(f, "msgbox_text")))
                    f.DialogResult = DialogResult.Yes
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            timer.Dispose()
        End Sub
    End Class
End Module
