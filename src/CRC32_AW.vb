Imports System.IO
Imports System.Text

''' <summary>
''' Native CRC32 Implementation ohne externe Abhängigkeiten.
''' Verwendet IEEE 802.3 Polynomial (0xEDB88320).
''' </summary>
Public Class CRC32_AW
    Private Shared ReadOnly _table() As UInteger
    Private Const Polynomial As UInteger = &HEDB88320UI
    Private Const InitialValue As UInteger = &HFFFFFFFFUI

    ' Statischer Constructor initialisiert Lookup-Tabelle
    Shared Sub New()
        ' An upper bound of 255 gives 256 entries, one for each byte value.
        ReDim _table(255)

        For i As UInteger = 0 To 255
            Dim crc As UInteger = i

            For j As Integer = 0 To 7
                ' Reflected bit order: the shift goes right and the polynomial is applied when the
                ' low bit is set.
                If (crc And 1UI) <> 0 Then
                    crc = (crc >> 1) Xor Polynomial
                Else
                    crc >>= 1
                End If
            Next

            _table(CInt(i)) = crc
        Next
    End Sub

    ''' <summary>
    ''' Berechnet CRC32-Checksumme aus Byte-Array (Batch-Modus).
    ''' </summary>
    Public Shared Function Compute(data() As Byte) As UInteger
        Dim crc As UInteger = InitialValue

        For Each b As Byte In data
            ' The low byte of the running CRC XOR the input byte picks the table entry.
            Dim index As Byte = CByte((crc And &HFFUI) Xor b)
            crc = (crc >> 8) Xor _table(index)
        Next

        ' Final inversion: empty input gives 0, and "123456789" gives CBF43926.
        Return Not crc
    End Function

    ''' <summary>
    ''' Berechnet CRC32 inkrementell aus Stream (speichereffizient).
    ''' </summary>
    Public Shared Function Compute(stream As Stream) As UInteger
        Dim crc As UInteger = InitialValue

        Do
            ' Reads one byte per call from the current position to the end, without rewinding the
            ' stream.
            Dim nextByte As Integer = stream.ReadByte()
            If nextByte = -1 Then
                Exit Do
            End If
            Dim index As Byte = CByte((crc And &HFFUI) Xor CByte(nextByte))
            crc = (crc >> 8) Xor _table(index)
        Loop

        Return Not crc
    End Function

    ''' <summary>
    ''' Berechnet CRC32 aus String (Standard: UTF-8).
    ''' </summary>
    Public Shared Function ComputeFromString(text As String, Optional encoding As Encoding = Nothing) As UInteger
        ' UTF-8 is the default; the same text in another encoding gives a different checksum.
        If encoding Is Nothing Then encoding = System.Text.Encoding.UTF8
        Return Compute(encoding.GetBytes(text))
    End Function

    ''' <summary>
    ''' Berechnet CRC32 und gibt als Hex-String zurück (8 Zeichen, große Buchstaben).
    ''' </summary>
    Public Shared Function ComputeHex(data() As Byte) As String
        ' X8 pads to eight uppercase hex digits, e.g. 0 becomes 00000000.
        Return Compute(data).ToString("X8")
    End Function

    ''' <summary>
    ''' Berechnet CRC32 aus String und gibt als Hex-String zurück.
    ''' </summary>
    Public Shared Function ComputeHexFromString(text As String, Optional encoding As Encoding = Nothing) As String
        Return ComputeFromString(text, encoding).ToString("X8")
    End Function
End Class
