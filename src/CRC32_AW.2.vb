''' <summary>
''' Computes the standard reflected CRC-32 (polynomial EDB88320, with the register started and
''' finally inverted at all ones), so the text 123456789 yields CBF43926. A 256-entry table is built
''' once in the shared constructor and lets each input byte update the checksum with a single
''' lookup. The byte-array and stream overloads use the same loop, and the string and hex helpers
''' only encode the input or format the result.
''' </summary>
Public Class CRC32_AW

    Private Shared ReadOnly _table() As UInteger
    Private Const Polynomial As UInteger = &HEDB88320UI
    Private Const InitialValue As UInteger = &HFFFFFFFFUI

    Shared Sub New()
        ReDim _table(255)
        ' Each entry is its byte value put through eight shift steps, XORing in the polynomial
        ' whenever the bit shifted out is set.
        For i As UInteger = 0 To 255
            Dim entry As UInteger = i
            For j As Integer = 0 To 7
                If (entry And 1UI) <> 0UI Then
                    entry = (entry >> 1) Xor Polynomial
                Else
                    entry >>= 1
                End If
            Next
            _table(CInt(i)) = entry
        Next
    End Sub

    Public Shared Function Compute(data() As Byte) As UInteger
        Dim crc As UInteger = InitialValue
        For Each b As Byte In data
            Dim index As Byte = CByte((crc And &HFFUI) Xor b)
            crc = (crc >> 8) Xor _table(index)
        Next
        ' Empty input leaves the register at FFFFFFFF, so the result is 0.
        Return Not crc
    End Function

    Public Shared Function Compute(stream As IO.Stream) As UInteger
        Dim crc As UInteger = InitialValue
        Dim b As Integer
        Do
            ' Reads from the stream's current position to its end and leaves the position there.
            b = stream.ReadByte()
            If b = -1 Then Exit Do
            Dim index As Byte = CByte((crc And &HFFUI) Xor CByte(b))
            crc = (crc >> 8) Xor _table(index)
        Loop
        Return Not crc
    End Function

    Public Shared Function ComputeFromString(text As String, Optional encoding As System.Text.Encoding = Nothing) As UInteger
        If encoding Is Nothing Then encoding = System.Text.Encoding.UTF8
        Dim data = encoding.GetBytes(text)
        Return Compute(data)
    End Function

    Public Shared Function ComputeHex(data() As Byte) As String
        ' X8 gives eight uppercase hex digits with leading zeros kept.
        Return Compute(data).ToString("X8")
    End Function

    Public Shared Function ComputeHexFromString(text As String, Optional encoding As System.Text.Encoding = Nothing) As String
        Return ComputeFromString(text, encoding).ToString("X8")
    End Function

End Class
