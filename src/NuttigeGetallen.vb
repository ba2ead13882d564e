Imports System
Public Module NuttigeGetallen


    ''' <summary>
    ''' CRC-8 over every byte of buffer: polynomial 0x07 (x^8+x^2+x+1), start value 0, no
    ''' reflection and no final XOR. The bytes "123456789" give &amp;HF4.
    ''' </summary>
    Public Function CRC_CALC(ByVal buffer() As Byte) As Byte

        Dim crc As Integer = 0
        Dim i As Integer

        For Each b As Byte In buffer
            crc = crc Xor b
            For i = 0 To 7
                If (crc And &H80) <> 0 Then
                    crc = ((crc << 1) Xor &H7) And &HFF
                Else
                    crc = (crc << 1) And &HFF
                End If
            Next
        Next

        Return crc
    End Function

    ''' <summary>
    ''' Rounds value to the nearest multiple of stap (afronden: halves away from zero). Decimal keeps
    ''' the seven digits of a Single exact, so 23.45 with stap 0.1 gives 23.5.
    ''' </summary>
    Public Function AfrondenS(ByVal value As Single, ByVal stap As Single) As Single

        Return Math.Round(CDec(value) / CDec(stap), MidpointRounding.AwayFromZero) * CDec(stap)
    End Function


End Module
