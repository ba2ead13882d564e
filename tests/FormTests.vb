<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class FormTests

    ''' <summary>Pumps the window's events until done() holds or the seconds run out.</summary>
    Friend Shared Function WaitFor(done As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        Do Until done() OrElse Date.Now > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return done()
    End Function

    <Fact>
    Sub Start_OpensTheWindowListsThePortsAndWatchesThem()
        Using f As New Form1
            f.Show()
            Dim ports() As String = SerialPort.GetPortNames
            Assert.Equal("ObneLio Data Retrieval", f.Text)
            Assert.Equal(ports, f.CommSelect.Items.Cast(Of String).ToArray())
            Assert.True(WaitFor(Function() ports.All(Function(p) f.Txtvalues.Text.Contains(p & " is "))), f.Txtvalues.Text)
        End Using
    End Sub

End Class
