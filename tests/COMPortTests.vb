''' <summary>
''' Drives COMPort.SearchPorts with recording callbacks that each append their own name and the port
''' to calls, so the assertions check the exact order of callbacks, while a symlink made with ln and
''' later deleted plays a port that appears and vanishes.
''' </summary>
Public Class COMPortTests

    <Fact>
    Sub SearchPorts_ReportsPortsAndDevicesThatComeAndGo_AndRemoveCommPortListProbesAgain()
        Const link As String = "/dev/ttyUSB16"
        Dim calls As New List(Of String)
        Dim note = Function(what As String) New Func(Of String, Byte)(Function(p)
                                                                          calls.Add(what & " " & p)
                                                                          ' The check callback answers 0 only for the link,
                                                                          ' and the expected calls show that only that answer
                                                                          ' is followed by add device.
                                                                          Return If(what = "check" AndAlso p <> link, 1, 0)
                                                                      End Function)
        Dim port As New COMPortUtils.COMPort With {.checkFunction = note("check"), .addPortFunction = note("add port"),
            .removePortFunction = note("remove port"), .addDeviceFunction = note("add device"), .removeDeviceFunction = note("remove device")}
        ' The first search takes in the ports already present, and clearing calls afterwards
        ' leaves only the changes.
        port.SearchPorts()
        calls.Clear()

        Process.Start("ln", "-sf /dev/null " & link).WaitForExit()
        port.SearchPorts()
        Assert.Equal({"add port " & link, "check " & link, "add device " & link}, calls)
        Assert.True(port.addedPort And port.addedDevice)
        Assert.Equal(link, port.LastDevice)

        calls.Clear()
        IO.File.Delete(link)
        port.SearchPorts()
        Assert.Equal({"remove device " & link, "remove port " & link}, calls)
        Assert.True(port.removedPort And port.removedDevice)
        Assert.DoesNotContain(link, port.DeviceList)

        calls.Clear()
        ' After RemoveCommPortList, every listed port is checked again in GetPortNames order, not
        ' only the new ones.
        port.RemoveCommPortList()
        port.SearchPorts()
        Assert.Equal(SerialPort.GetPortNames.Select(Function(p) "check " & p), calls.Where(Function(c) c.StartsWith("check")))
    End Sub

End Class
