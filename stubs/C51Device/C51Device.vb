Imports System
Imports System.Globalization
Imports System.IO

''' <summary>
''' Stand-in for the C51 data logger, which these machines lack; not the device's own firmware.
''' It reads request bytes from standard input and writes replies to standard output (socat puts it
''' behind a pseudo-terminal, see stubs/c51-device). It answers the probe 55 01 CRC 00 with "C51",
''' and the log request 02 43 00 00 01 14 CRC with 02 43 00 count and one 11-byte record for each
''' line of the data file named on its command line: format index;value;temperature, and an
''' optional fourth field, the checksum byte to send instead of the right one. Any other bytes get
''' no answer.
''' </summary>
Module C51Device

    Sub Main(args() As String)

        Dim probe() As Byte = {&H55, &H1, 0, 0}
        probe(2) = NuttigeGetallen.CRC_CALC(probe)
        Dim getlog() As Byte = {&H2, &H43, 0, 0, &H1, &H14, 0}
        getlog(6) = NuttigeGetallen.CRC_CALC(getlog)

        Dim input As Stream = Console.OpenStandardInput()
        Dim output As Stream = Console.OpenStandardOutput()
        Dim received As New List(Of Byte)
        Dim b As Integer = input.ReadByte()

        Do While b >= 0
            received.Add(b)
            If EndsWith(received, probe) Then
                received.Clear()
                output.Write(Text.Encoding.ASCII.GetBytes("C51"), 0, 3)
            ElseIf EndsWith(received, getlog) Then
                received.Clear()
                Dim reply() As Byte = LogReply(File.ReadAllLines(args(0)))
                output.Write(reply, 0, reply.Length)
            End If
            output.Flush()
            b = input.ReadByte()
        Loop

    End Sub

    Function EndsWith(received As List(Of Byte), frame() As Byte) As Boolean
        Return received.Count >= frame.Length AndAlso received.Skip(received.Count - frame.Length).SequenceEqual(frame)
    End Function

    ''' <summary>The log reply: header 02 43 00 count, then the records as the C51 stores them.</summary>
    Function LogReply(lines() As String) As Byte()

        Dim records = lines.Where(Function(l) l.Trim() <> "").ToArray()
        Dim reply As New List(Of Byte) From {&H2, &H43, 0, CByte(records.Length)}

        For Each line As String In records
            Dim fields() As String = line.Split(";"c)
            Dim record As New List(Of Byte) From {Byte.Parse(fields(0)), 38}
            record.AddRange(BitConverter.GetBytes(CInt(Decimal.Parse(fields(1), CultureInfo.InvariantCulture) * 10000)))
            record.AddRange(BitConverter.GetBytes(CInt(Decimal.Parse(fields(2), CultureInfo.InvariantCulture) * 10000)))
            record.Add(If(fields.Length > 3, Byte.Parse(fields(3)), NuttigeGetallen.CRC_CALC(record.ToArray())))
            reply.AddRange(record)
        Next

        Return reply.ToArray()
    End Function

End Module
