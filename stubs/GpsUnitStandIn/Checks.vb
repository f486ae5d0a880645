' Stand-in for the GPS unit and for the maker's packing tool, written for this project's tests.
' The check sums both sides share, each computed from its algorithm:
'  - CRC-16/MODBUS (reflected polynomial &HA001, start &HFFFF). The low byte of the CRC goes first
'    on the wire and in files, the high byte second; a run over data plus those two bytes ends at 0.
'  - CRC-8 Dallas/Maxim (reflected polynomial &H8C, start 0), used for the handshake code and, as a
'    key table, for the file header.
'  - The one-byte sum of the licence date records: 1 minus every byte, kept to 8 bits.
'  - The NMEA check: Xor of every character between "$" and "*".
Module Checks

    Public ReadOnly Crc16Table As Integer() = ReflectedTable(&HA001)
    Public ReadOnly Crc8Table As Integer() = ReflectedTable(&H8C)

    ''' <summary>
    ''' The table of a reflected CRC: entry i is i shifted out eight times through the polynomial.
    ''' </summary>
    Private Function ReflectedTable(ByVal poly As Integer) As Integer()
        Dim table(255) As Integer
        For i As Integer = 0 To 255
            Dim c As Integer = i
            For bit As Integer = 1 To 8
                If (c And 1) <> 0 Then
                    c = (c >> 1) Xor poly
                Else
                    c = c >> 1
                End If
            Next
            table(i) = c
        Next
        Return table
    End Function

    ''' <summary>
    ''' Key byte used for the data areas of a file: the high byte of CRC-16 table entry i.
    ''' </summary>
    Public Function DataKey(ByVal i As Integer) As Byte
        Return CByte(Crc16Table(i And &HFF) >> 8)
    End Function

    ''' <summary>
    ''' Key byte used for the header of a new-format file: CRC-8 table entry i.
    ''' </summary>
    Public Function HeaderKeyNew(ByVal i As Integer) As Byte
        Return CByte(Crc8Table(i And &HFF))
    End Function

    Public Function Crc16(ByVal data As Byte(), Optional ByVal start As Integer = 0, Optional ByVal count As Integer = -1) As Integer
        If count < 0 Then count = data.Length - start
        Dim crc As Integer = &HFFFF
        For i As Integer = start To start + count - 1
            crc = (crc >> 8) Xor Crc16Table((crc Xor data(i)) And &HFF)
        Next
        Return crc
    End Function

    ''' <summary>
    ''' The two CRC bytes in wire order: low byte, then high byte.
    ''' </summary>
    Public Function Crc16Bytes(ByVal data As Byte(), Optional ByVal start As Integer = 0, Optional ByVal count As Integer = -1) As Byte()
        Dim crc As Integer = Crc16(data, start, count)
        Return New Byte() {CByte(crc And &HFF), CByte(crc >> 8)}
    End Function

    Public Function Crc8(ByVal data As Byte()) As Byte
        Dim crc As Byte = 0
        For Each b As Byte In data
            crc = CByte(Crc8Table(crc Xor b))
        Next
        Return crc
    End Function

    Public Function DateSum(ByVal data As Byte(), ByVal count As Integer) As Byte
        Dim sum As Integer = 1
        For i As Integer = 0 To count - 1
            sum -= data(i)
        Next
        Return CByte(sum And &HFF)
    End Function

    Public Function SwapNibbles(ByVal b As Integer) As Integer
        Return ((b << 4) And &HF0) Or ((b >> 4) And &HF)
    End Function

    Public Function NmeaSum(ByVal body As String) As Integer
        Dim sum As Integer = 0
        For Each c As Char In body
            sum = sum Xor (AscW(c) And &HFF)
        Next
        Return sum
    End Function

    Public Function Concat(ParamArray parts As Byte()()) As Byte()
        Dim all As New List(Of Byte)
        For Each part As Byte() In parts
            all.AddRange(part)
        Next
        Return all.ToArray()
    End Function

    Public Function Slice(ByVal data As Byte(), ByVal start As Integer, ByVal count As Integer) As Byte()
        Dim part(count - 1) As Byte
        Array.Copy(data, start, part, 0, count)
        Return part
    End Function

    Public Function HexText(ByVal data As Byte()) As String
        Return BitConverter.ToString(data).Replace("-", " ")
    End Function

    Public Function ParseHex(ByVal text As String) As Byte()
        text = text.Replace(" ", "")
        If text.Length Mod 2 <> 0 Then Throw New ArgumentException("odd number of hex digits: " & text)
        Dim data(text.Length \ 2 - 1) As Byte
        For i As Integer = 0 To data.Length - 1
            data(i) = Convert.ToByte(text.Substring(i * 2, 2), 16)
        Next
        Return data
    End Function

    ''' <summary>
    ''' Reads yyyy/MM/dd; the year must be 2000 to 2255 to fit the one-byte year of the records.
    ''' </summary>
    Public Function ParseDate(ByVal text As String) As Date
        Dim d As Date = Date.ParseExact(text.Trim(), "yyyy/M/d", Globalization.CultureInfo.InvariantCulture)
        If d.Year < 2000 OrElse d.Year > 2255 Then Throw New ArgumentException("year out of 2000..2255: " & text)
        Return d
    End Function

    Public Function DateText(ByVal d As Date) As String
        Return d.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
    End Function

End Module
