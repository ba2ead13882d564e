Imports System
Imports System.IO.Ports
Public Module COMPortUtils


    ''' <summary>
    ''' Tracks serial ports by polling port names, and reports additions and removals through the
    ''' optional callbacks below. The timer has Tick and Interval, so it is a Windows Forms timer.
    ''' SearchPorts and every callback run on the UI thread and block it while they run.
    ''' </summary>
    Public Class COMPort

        Public COMTimer As New Timer
        Public Shared COMPortBusy As Boolean = False 'flag to indicate if comport is busy (for instance when setting checksum or storing data)
        Public COMPortList As New List(Of String) 'List with COM Ports
        Public LastCOMPort As String = "" 'Last COM Port
        Public DeviceList As New List(Of String) 'List with Supported Devices
        Public LastDevice As String = ""

        Public checkFunction As Func(Of String, Byte)  'function that accepts string (commport string) and returns a byte (0 if found a supported device)
        Public removeDeviceFunction As Func(Of String, Byte)   'function that accepts string (commport string) and returns a byte (0 if removal succesful)
        Public removePortFunction As Func(Of String, Byte)   'function that accepts string (commport string) and returns a byte (0 if removal succesful)
        Public addDeviceFunction As Func(Of String, Byte)   'function that accepts string (commport string) and returns a byte (0 if addition succesful)
        Public addPortFunction As Func(Of String, Byte)   'function that accepts string (commport string) and returns a byte (0 if addition succesful)
        Public addedPort As Boolean = False
        Public removedPort As Boolean = False
        Public addedDevice As Boolean = False
        Public removedDevice As Boolean = False


        ''' <summary>
        ''' The add pass runs when a present port is not listed, so a port that goes while another
        ''' comes is found too. The list then holds every present port, and the remove pass runs when
        ''' it holds more. The outer loop repeats until both counts match.
        ''' </summary>
        Public Sub SearchPorts()

            Dim i As Integer = 0
            Dim comPortsArray As String()

            Do
                'ADD NEW device/Port
                comPortsArray = SerialPort.GetPortNames 'get list of comports

                If comPortsArray.Any(Function(p) Not COMPortList.Contains(p)) Then     'if new com port is found!!
                    i = 0
                    Do While i < comPortsArray.Length
                        If COMPortList.Contains(comPortsArray(i)) = False Then
                            COMPortList.Add(comPortsArray(i))
                            LastCOMPort = comPortsArray(i)
                            addedPort = True

                            ' An unset callback throws NullReferenceException here, which is
                            ' caught, so every callback is optional.
                            Try
                                addPortFunction.Invoke(comPortsArray(i))
                            Catch nre As NullReferenceException
                            End Try

                            Try
                                ' A return of 0 from checkFunction marks the port as a supported
                                ' device.
                                If checkFunction.Invoke(comPortsArray(i)) = 0 Then

                                    DeviceList.Add(comPortsArray(i))
                                    LastDevice = comPortsArray(i)
                                    addedDevice = True

                                    Try
                                        addDeviceFunction.Invoke(comPortsArray(i))
                                    Catch nre As NullReferenceException
                                    End Try
                                End If
                            Catch nre As NullReferenceException
                            End Try
                        End If
                        i += 1
                    Loop

                End If

                'REMOVE device/port
                If (COMPortList.Count > comPortsArray.Length) Then
                    ' Removing an item shifts the next one into index i, so i only advances when
                    ' the port at i is still present.
                    i = 0
                    Do
                        If DeviceList.Count > i Then
                            If comPortsArray.Contains(DeviceList.Item(i)) = False Then
                                Try
                                    removeDeviceFunction.Invoke(DeviceList.Item(i))
                                Catch nre As NullReferenceException
                                End Try
                                DeviceList.Remove(DeviceList.Item(i))
                                removedDevice = True
                            End If
                        End If

                        If comPortsArray.Contains(COMPortList.Item(i)) = False Then
                            Try
                                removePortFunction.Invoke(COMPortList.Item(i))
                            Catch nre As NullReferenceException
                            End Try
                            COMPortList.Remove(COMPortList.Item(i))
                            removedPort = True
                        Else
                            i += 1
                        End If
                    Loop Until comPortsArray.Length = COMPortList.Count
                End If
            Loop Until COMPortList.Count = comPortsArray.Length

        End Sub

        ''' <summary>
        ''' Empties the list, so the next SearchPorts treats every present port as new and runs the
        ''' check on each again.
        ''' </summary>
        Public Sub RemoveCommPortList()

            Dim i As Integer
            For i = COMPortList.Count - 1 To 0 Step -1
                COMPortList.Remove(COMPortList.Item(i))
            Next

        End Sub

    End Class


End Module
