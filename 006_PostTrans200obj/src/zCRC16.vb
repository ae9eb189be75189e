''' <summary>
''' CRC-16 (polynomial 0xA001, the reflected 0x8005 of CRC-16/ARC) used to detect a changed data row.
''' </summary>
Public Class zCRC16
    Const polynomial As UShort = &HA001US
    Private table(255) As UShort

    Public Sub New()
        For i As Integer = 0 To 255
            Dim value As UShort = 0
            Dim temp As UShort = CUShort(i)
            For j As Integer = 0 To 7
                If ((value Xor temp) And 1US) <> 0 Then
                    value = CUShort((value >> 1) Xor polynomial)
                Else
                    value >>= 1
                End If
                temp >>= 1
            Next
            table(i) = value
        Next
    End Sub

    Public Function ComputeChecksum(ByVal bytes As Byte()) As UShort
        Dim crc As UShort = 0
        For Each b As Byte In bytes
            Dim index As Byte = CByte((crc Xor b) And &HFF)
            crc = CUShort((crc >> 8) Xor table(index))
        Next
        Return crc
    End Function

    ''' <summary>
    ''' The checksum of the text's UTF-8 bytes, e.g. "123456789" gives 47933 (&amp;HBB3D).
    ''' </summary>
    Public Function ComputeChecksumFromString(ByVal text As String) As Long
        If text Is Nothing Then text = ""
        Return ComputeChecksum(System.Text.Encoding.UTF8.GetBytes(text))
    End Function
End Class
