Imports System
Imports System.IO.Ports
Imports System.Threading

Public Structure TABLE_MeasurementFormat_type
    Dim numbersFormat As Short        'waarden in aantal decimalen na de komma
    Dim unitString As String            'Unit
End Structure

Public Structure MEASUREMENT_Channel_Value_type
    Dim measurementFormatIndex As Byte        'waarden in aantal decimalen na de komma
    Dim temperatureFormatIndex As Byte        'waarden in aantal decimalen na de komma
    Dim number As Single                'RAW data getal opgeslagen door datalogger 
    Dim temperature As Single           'Temperatuur genomen van het RAW data getal


End Structure

''' <summary>
''' One 11-byte log record: format index, temperature format index, 4-byte number, 4-byte
''' temperature, then a checksum over those first 10 bytes.
''' </summary>
Public Structure MEASUREMENT_Store_data_type
    Dim value As MEASUREMENT_Channel_Value_type        'opgeslagen RAW data van de datalogger
    Dim checksum As Byte        'opgeslagen RAW data van de datalogger
End Structure

Public Class Form1
    Dim port As COMPortUtils.COMPort

    'Measurement types for the Professional C51.X40
    '0.1 resolutie voor V(Eh) and O2 values
    '0.001 resolutie voor µS/cm values
    '0.01 resolutie voor µS/cm values
    '0.01 resolutie voor PPM values
    '0.001 resolutie voor µg/l values
    '0.1 resolutie for the pH-values
    Private measurementUnits() As String = {"mV", "mV", "%O₂", "%O₂", "µS/cm", "µS/cm", "µS/cm", "µS/cm", "mS/cm", "mS/cm", "mS/cm", "mg/l", "mg/l", "mg/l", "mg/l", " g/l", " g/l", " g/l", "Mê.cm", "Mê.cm", "kê.cm", "kê.cm", "kê.cm", "ê.cm ", "ê.cm ", " SAL", "ng/l", "ng/l", "ng/l", "µg/l", "µg/l", "µg/l", "mg/l", "mg/l", "mg/l", " g/l", " g/l", " g/l", "°C", "K", "F", "hPa", "pH", "pH", "pH", "ppmO₂", "ppmO₂", "ppmCl", "ppmCl"}
    ''' <summary>
    ''' These are parallel tables indexed by measurementFormatIndex: measurementUnits holds the unit
    ''' text and measurementResolutions the rounding step. Both have 49 entries, so an index above 48
    ''' throws and ends in the catch of BtnReadlog_Click.
    ''' </summary>
    Private measurementResolutions() As Single = {0.1, 1, 0.1, 1, 0.001, 0.01, 0.1, 1, 0.01, 0.1, 1, 0.001, 0.01, 0.1, 1, 0.01, 0.1, 1, 0.1, 0.01, 1, 0.1, 0.01, 1, 0.1, 0.1, 0.01, 0.1, 1, 0.01, 0.1, 1, 0.01, 0.1, 1, 0.01, 0.1, 1, 0.1, 0.1, 0.1, 1, 0.001, 0.01, 0.1, 0.01, 0.1, 0.01, 0.1}


    ''' <summary>
    ''' The first tick finds COMPortList empty, so every port present at start is probed.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        CommSelect.DataSource = SerialPort.GetPortNames

        port = New COMPortUtils.COMPort()

        port.checkFunction = AddressOf checkParameters
        port.removePortFunction = AddressOf removePort


        ' Each probe sleeps 200 ms on the UI thread, so several new ports delay one tick by 200 ms
        ' each.
        port.COMTimer.Interval = 500
        AddHandler port.COMTimer.Tick, AddressOf port.SearchPorts
        port.COMTimer.Enabled = True

    End Sub
    Public Function removePort(ByVal port As String) As Byte

        Txtvalues.AppendText("Removed port " & port & vbNewLine)
        CommSelect.DataSource = SerialPort.GetPortNames
        Return 0
    End Function
    Public Function checkParameters(ByVal port As String) As Byte
        ' The refresh would select the first port again: the port selected before it is kept, so a C51
        ' found by an earlier probe stays selected.
        Dim selectedPort As Object = CommSelect.SelectedItem
        CommSelect.DataSource = SerialPort.GetPortNames
        If selectedPort IsNot Nothing Then CommSelect.SelectedItem = selectedPort

        Dim BAUDRATE As Integer = 19200
        Dim listports() As String = SerialPort.GetPortNames
        While SerialPort.GetPortNames.Length > listports.Length

        End While

        Dim cp As New SerialPort(port, BAUDRATE, Parity.None, 8, StopBits.One)
        Dim CHECKBuffer(3) As Byte
        Dim Write_Buffer(3) As Byte

        Txtvalues.AppendText("Added port " & port & vbNewLine)
        ' The frame is four bytes, with the last one left 0. The CRC is computed over all four
        ' while bytes 2 and 3 are still 0.
        Write_Buffer(0) = &H55
        Write_Buffer(1) = &H1
        Write_Buffer(2) = NuttigeGetallen.CRC_CALC(Write_Buffer)

        Try
            cp.Open()
            cp.Write(Write_Buffer, 0, Write_Buffer.Length)
            Thread.Sleep(200)
            If cp.BytesToRead > 0 Then cp.Read(CHECKBuffer, 0, Math.Min(cp.BytesToRead, CHECKBuffer.Length))
        Catch ex As Exception
        Finally
            cp.Close()
        End Try

        ' CHECKBuffer starts zeroed, so a missing or late reply, or a port that cannot be opened,
        ' also lands in the unknown branch.
        If CHECKBuffer(0) = &H43 Then
            Txtvalues.AppendText(port & " is C51" & vbNewLine)
            CommSelect.SelectedItem = port

        Else
            Txtvalues.AppendText(port & " is unknown device" & vbNewLine)
            Return 1
        End If

        Return 0
    End Function

    '------------------------------------------------------------------------------------------------------COMPORT LOG READ BUTTON
    Private Sub BtnReadlog_Click(sender As Object, e As EventArgs) Handles BtnReadlog.Click
        Try
            Dim Savefiles As New SaveFileDialog
            Dim BAUDRATE As Integer = 19200
            Dim cp As New SerialPort(CommSelect.SelectedItem, BAUDRATE, Parity.None, 8, StopBits.One)
            ' Seven-byte request. The CRC in the last byte is computed while that byte is still 0.
            Dim GETLOG_Buffer(6) As Byte
            ' A full reply is 4 header bytes plus 50 records of 11 bytes, which is 554 bytes.
            Dim Read_Buffer(570) As Byte
            Dim PC51EstoredData As MEASUREMENT_Store_data_type
            Dim channelnumbersarray(4) As Integer
            Dim channelCRCsarray(9) As Byte


            Txtvalues.Clear()


            GETLOG_Buffer(0) = &H2      'stx
            GETLOG_Buffer(1) = &H43     'getCRC
            GETLOG_Buffer(2) = &H0      'Adress 
            GETLOG_Buffer(3) = &H0      'data
            GETLOG_Buffer(4) = &H1      'startrecord
            GETLOG_Buffer(5) = &H14     'Most recent is 20, older index is lower.
            GETLOG_Buffer(GETLOG_Buffer.Length - 1) = NuttigeGetallen.CRC_CALC(GETLOG_Buffer)



            cp.ReadTimeout = 5000
            Try
                cp.Open()
                cp.Write(GETLOG_Buffer, 0, GETLOG_Buffer.Length)
                Thread.Sleep(1000)
                ' Only bytes received within the 1 s wait are read, and the rest of Read_Buffer stays
                ' 0.
                cp.Read(Read_Buffer, 0, cp.BytesToRead)
            Finally
                cp.Close()
            End Try

            If (Read_Buffer(0) = &H2) And (Read_Buffer(1) = &H43) Then  'header valid

                Dim i As Byte
                Dim ii As Integer = 1
                ' Records start after the 4-byte header. Reply bytes 2 and 3 are not checked.
                Dim n As Integer = 4

                For ii = 1 To 50


                    Txtvalues.AppendText(ii.ToString)


                    For i = 0 To 9
                        ' Copied before n moves, because the checksum covers the record's first 10
                        ' bytes.
                        channelCRCsarray(i) = Read_Buffer(n + i)
                    Next

                    PC51EstoredData.value.measurementFormatIndex = Read_Buffer(n)
                    n = n + 1
                    PC51EstoredData.value.temperatureFormatIndex = Read_Buffer(n)
                    n = n + 1

                    ' Little-endian into a signed 32-bit value: bytes 10 27 00 00 give 10000. A
                    ' top byte of 0x80 or more gives a negative value.
                    channelnumbersarray(0) = Read_Buffer(n)
                    n = n + 1
                    channelnumbersarray(1) = Read_Buffer(n)
                    n = n + 1
                    channelnumbersarray(2) = Read_Buffer(n)
                    n = n + 1
                    channelnumbersarray(3) = Read_Buffer(n)
                    n = n + 1
                    'number
                    PC51EstoredData.value.number = channelnumbersarray(0) + (channelnumbersarray(1) << 8) + (channelnumbersarray(2) << 16) + (channelnumbersarray(3) << 24)

                    channelnumbersarray(0) = Read_Buffer(n)
                    n = n + 1
                    channelnumbersarray(1) = Read_Buffer(n)
                    n = n + 1
                    channelnumbersarray(2) = Read_Buffer(n)
                    n = n + 1
                    channelnumbersarray(3) = Read_Buffer(n)
                    'temperature
                    PC51EstoredData.value.temperature = channelnumbersarray(0) + (channelnumbersarray(1) << 8) + (channelnumbersarray(2) << 16) + (channelnumbersarray(3) << 24)

                    n = n + 1

                    PC51EstoredData.checksum = Read_Buffer(n)

                    n = n + 1


                    ' Raw values carry four decimals: 123456 becomes 12.3456. Single keeps 24 bits
                    ' of mantissa, so raw values above 16777216 lose their last digits.
                    PC51EstoredData.value.number /= 10000     'waarde met decimaal omzetten
                    PC51EstoredData.value.temperature /= 10000

                    ' A record that fails its checksum shows only its number.
                    If PC51EstoredData.checksum = NuttigeGetallen.CRC_CALC(channelCRCsarray) Then 'CRC correct dan verdelen naar PC51EstoredData
                        PC51EstoredData.value.number = NuttigeGetallen.AfrondenS(PC51EstoredData.value.number, measurementResolutions(PC51EstoredData.value.measurementFormatIndex))
                        PC51EstoredData.value.temperature = NuttigeGetallen.AfrondenS(PC51EstoredData.value.temperature, 0.1)
                        Txtvalues.AppendText("  " & Format(PC51EstoredData.value.number, "####0.###") & "  " & measurementUnits(PC51EstoredData.value.measurementFormatIndex) & " " & PC51EstoredData.value.temperature.ToString & " °C")
                    End If

                    Txtvalues.AppendText(vbNewLine)
                Next

            End If

            ' The dialog appears even when the header check fails, and the file then holds
            ' whatever the text box shows.
            Savefiles.Filter = "csv files (*.csv)|*.csv"
            Savefiles.FilterIndex = 1
            Savefiles.RestoreDirectory = True

            If Savefiles.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Dim savingfile As String = Savefiles.FileName
                Dim writer As New IO.StreamWriter(savingfile, False)
                writer.WriteLine(Txtvalues.Text)
                writer.Close()
            End If
        Catch ex As Exception
            ' Any exception in the block ends here, whether from opening the port, indexing the reply
            ' or writing the file. With a port selected, the message is the exception's own.
            MessageBox.Show(If(CommSelect.SelectedItem Is Nothing, "No com port selected", ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

    End Sub


    Private Sub Btnscan_Click(sender As Object, e As EventArgs) Handles Btnscan.Click

        Txtvalues.Clear()

        CommSelect.DataSource = SerialPort.GetPortNames

        ' A fresh COMPort starts with empty lists, so its first tick probes every present port
        ' again. The old one stops, so no port is reported twice.
        port.COMTimer.Enabled = False
        port = New COMPortUtils.COMPort()

        port.checkFunction = AddressOf checkParameters
        port.removePortFunction = AddressOf removePort


        port.COMTimer.Interval = 500
        AddHandler port.COMTimer.Tick, AddressOf port.SearchPorts
        port.COMTimer.Enabled = True

    End Sub

End Class
