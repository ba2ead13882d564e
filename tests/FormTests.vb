<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The window's jobs, against the C51 stand-in started at a port of the test's own.</summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' Holds every process a test starts, so that Dispose can end those still running before the
    ''' next test.
    ''' </summary>
    ReadOnly devices As New List(Of Process)
    ''' <summary>
    ''' The stubs folder, four levels above the test assembly's output folder.
    ''' </summary>
    ReadOnly stubs As String = IO.Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory & "/../../../../stubs")

    ''' <summary>Pumps the window's events until done() holds or the seconds run out.</summary>
    Friend Shared Function WaitFor(done As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        Do Until done() OrElse Date.Now > deadline
            ' DoEvents lets the window's timers and handlers run on this thread during the wait.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        ' Checked once more, so a condition met right at the deadline still counts.
        Return done()
    End Function

    ''' <summary>Starts a socat pseudo-terminal at port, through stubs/c51-device when records are given.</summary>
    Function Attach(port As String, ParamArray records() As String) As Process
        Dim data As String = IO.Path.GetTempFileName()
        ' One record per line, as index;value;temperature with an optional checksum; the file is
        ' written even without records, and then nothing reads it.
        IO.File.WriteAllLines(data, records)
        ' With records, the c51-device script answers at the port; without them, a bare socat
        ' terminal takes in everything it gets and never answers.
        Dim device As Process = If(records.Length > 0,
            Process.Start(stubs & "/c51-device", port & " " & data),
            Process.Start("socat", "-u PTY,link=" & port & ",rawer OPEN:/dev/null"))
        devices.Add(device)
        ' The link appears only once socat is up, so no test probes before the port exists.
        Assert.True(WaitFor(Function() IO.File.Exists(port)), port)
        Return device
    End Function

    ''' <summary>Ends socat the way it removes its link.</summary>
    Shared Sub Unplug(device As Process)
        ' kill without a signal option sends SIGTERM, which lets socat exit normally; waiting for
        ' the process afterwards means the link is gone before the caller goes on.
        Process.Start("kill", device.Id.ToString()).WaitForExit()
        device.WaitForExit()
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        For Each device As Process In devices.Where(Function(d) Not d.HasExited)
            Unplug(device)
        Next
    End Sub

    Shared Function Probed(f As Form1, line As String) As Boolean
        Return WaitFor(Function() f.Txtvalues.Text.Contains(line))
    End Function

    Shared Function AllProbed(f As Form1) As Boolean
        ' Passes once every port that GetPortNames lists has its "is" line, whatever the verdict.
        Return WaitFor(Function() SerialPort.GetPortNames.All(Function(p) f.Txtvalues.Text.Contains(p & " is ")))
    End Function

    Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        ' Recursive: yields every nested control, with children before their parent.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) AllControls(c).Concat({c}))
    End Function

    ''' <summary>Hands the first other window that opens (a dialog the click waits in) to answer.</summary>
    Shared Sub AnswerDialog(answer As Action(Of Form))
        Dim poll As New Timer With {.Interval = 200}
        AddHandler poll.Tick, Sub()
                                  ' Any open form that is not a Form1 is taken as the dialog.
                                  Dim dialog As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(o) TypeOf o IsNot Form1)
                                  ' The timer stops before answer runs, so the dialog is answered
                                  ' only once; the poll must be started before the click, because
                                  ' the click waits in the dialog.
                                  If dialog IsNot Nothing Then poll.Stop() : answer(dialog)
                              End Sub
        poll.Start()
    End Sub

    <Fact>
    Sub Start_OpensTheWindowListsThePortsAndWatchesThem()
        Using f As New Form1
            f.Show()
            Assert.Equal("ObneLio Data Retrieval", f.Text)
            Assert.Equal(SerialPort.GetPortNames, f.CommSelect.Items.Cast(Of String).ToArray())
            Assert.True(AllProbed(f), f.Txtvalues.Text)
        End Using
    End Sub

    <Fact>
    Sub Probe_NamesAndSelectsTheC51_AndASilentOrLongReplyPortUnknown()
        Attach("/dev/ttyUSB11", "0;1;20")
        Attach("/dev/ttyUSB12")
        ' This port reads the four probe bytes, answers with six, and stays open; like the silent
        ' port, it must count as unknown.
        devices.Add(Process.Start("socat", "PTY,link=/dev/ttyUSB18,rawer SYSTEM:'head -c 4 >/dev/null; printf 123456; sleep 60'"))
        Using f As New Form1
            f.Show()
            ' The trailing newline makes the match cover the whole line.
            Assert.True(Probed(f, "/dev/ttyUSB11 is C51" & vbNewLine), f.Txtvalues.Text)
            Assert.True(Probed(f, "/dev/ttyUSB12 is unknown device" & vbNewLine), f.Txtvalues.Text)
            Assert.True(Probed(f, "/dev/ttyUSB18 is unknown device" & vbNewLine), f.Txtvalues.Text)
            Assert.Equal("/dev/ttyUSB11", f.CommSelect.SelectedItem)
        End Using
    End Sub

    <Fact>
    Sub Removal_WritesTheRemovedPortAndRefreshesTheList()
        Dim device As Process = Attach("/dev/ttyUSB13", "0;1;20")
        Using f As New Form1
            f.Show()
            Assert.True(Probed(f, "/dev/ttyUSB13 is C51"), f.Txtvalues.Text)
            Unplug(device)
            Assert.True(Probed(f, "Removed port /dev/ttyUSB13" & vbNewLine), f.Txtvalues.Text)
            Assert.DoesNotContain("/dev/ttyUSB13", f.CommSelect.Items.Cast(Of String))
        End Using
    End Sub

    <Fact>
    Sub Scan_ClearsTheTextAndProbesAgain()
        Attach("/dev/ttyUSB14", "0;1;20")
        Using f As New Form1
            f.Show()
            Assert.True(Probed(f, "/dev/ttyUSB14 is C51"), f.Txtvalues.Text)
            f.Btnscan.PerformClick()
            Assert.Equal("", f.Txtvalues.Text)
            Assert.True(Probed(f, "/dev/ttyUSB14 is C51"), f.Txtvalues.Text)
            Attach("/dev/ttyUSB17", "0;1;20")
            Assert.True(Probed(f, "/dev/ttyUSB17 is C51"), f.Txtvalues.Text)
            ' A one-second wait on a condition that never holds gives a second Added line time to
            ' appear.
            WaitFor(Function() False, 1)
            Assert.Single(f.Txtvalues.Lines, "Added port /dev/ttyUSB17")
        End Using
    End Sub

    <Fact>
    Sub ReadLog_ShowsEachRecordRoundedByItsStep_AndSavesTheText()
        ' Each value goes out as an Int32 of value times 10000, so -123.45 is sent as -1234500 and
        ' shown rounded away from zero at step 0.1 as -123.5, and 8.2544 at step 0.001 shows
        ' 8.254; the third record carries checksum 0, and its line shows only its number.
        Attach("/dev/ttyUSB15", "0;-123.45;21.34", "7;1413.4;25", "44;6.9;22.6;0", "11;8.2544;19.4")
        ' A fresh name in the temp folder, so that a file from an earlier run cannot pass the
        ' check.
        Dim saved As String = IO.Path.GetTempPath() & Guid.NewGuid().ToString() & ".csv"
        Using f As New Form1
            f.Show()
            Assert.True(Probed(f, "/dev/ttyUSB15 is C51"), f.Txtvalues.Text)
            f.CommSelect.SelectedItem = "/dev/ttyUSB15"
            AnswerDialog(Sub(dialog)
                             ' The first combo box with empty text takes the path, and then the
                             ' Save button is clicked.
                             AllControls(dialog).OfType(Of ComboBox).First(Function(c) c.Text = "").Text = saved
                             AllControls(dialog).OfType(Of Button).First(Function(b) b.Text = "Save").PerformClick()
                         End Sub)
            f.BtnReadlog.PerformClick()
            Assert.Equal({"1  -123.5  mV 21.3 °C", "2  1413  µS/cm 25 °C", "3", "4  8.254  mg/l 19.4 °C", "5  0  mV 0 °C"}, f.Txtvalues.Lines.Take(5))
            Assert.Equal(51, f.Txtvalues.Lines.Length)
            Assert.Equal(f.Txtvalues.Text & Environment.NewLine, IO.File.ReadAllText(saved))
        End Using
    End Sub

    <Fact>
    Sub ReadLog_WithNoPortSelected_ShowsTheMessageAndGoesOn()
        Using f As New Form1
            f.Show()
            Assert.True(AllProbed(f), f.Txtvalues.Text)
            ' With no selection, the read takes its error path.
            f.CommSelect.SelectedIndex = -1
            Dim shown As Form = Nothing
            AnswerDialog(Sub(dialog)
                             shown = dialog
                             dialog.Close()
                         End Sub)
            f.BtnReadlog.PerformClick()
            Assert.Equal("Error", shown.Text)
            ' The message is looked for among the dialog's non-public instance fields that hold
            ' strings.
            Assert.Contains("No com port selected", shown.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Select(Function(field) TryCast(field.GetValue(shown), String)))
            Assert.False(f.IsDisposed)
        End Using
    End Sub
End Class
