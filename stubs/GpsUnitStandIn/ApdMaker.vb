' Stand-in for the maker's packing tool, written for this project's tests: writes an .apd data
' file in the layout the program's two loaders read (new format "TCJB01", old format "TYAT01").
'
' File layout, in order:
'  1-3. three strings, each a UInt16 LE length, the text and a 0 byte: data version, tool version
'       list, unit program version list.
'  4.   seed record: seed, CRC-16 of the seed.
'  5.   header length record: header blocks (of 256 bytes) Xor header key(seed), CRC-16 of that byte.
'  6.   header: byte j = header key(seed + j) Xor plain byte j; the plain header ends in the CRC-16 of
'       everything before it. Header key: CRC-8 table (new) or data key (old).
'  7.   unit-ID area: records of one size, then padding; byte j Xor data key(seed + j); then every
'       256-byte block is scrambled with the permutation stored in the header.
'  8.   EEPROM then flash data, padded; byte j Xor data key(seed + j); the last two bytes of the
'       rounded-up area are the CRC-16 of the encoded bytes before them; then scrambled per block.
Module ApdMaker

    Private Const StructureSizeNew As Integer = 279
    Private Const StructureSizeOld As Integer = 275
    Private Const HskSize As Integer = 8

    Private Class UnitEntry
        Public Id As String
        Public Licence As Date
        Public Hsk As Byte()
    End Class

    Public Sub Run(ByVal options As Dictionary(Of String, List(Of String)))
        Dim newFormat As Boolean
        Select Case RequireOption(options, "format")
            Case "new" : newFormat = True
            Case "old" : newFormat = False
            Case Else : Throw New ArgumentException("--format must be new or old")
        End Select

        Dim dataVersion As String = RequireOption(options, "data-version")
        Dim toolVersions As String = RequireOption(options, "tool-versions")
        Dim programVersions As String = GetOption(options, "program-versions", "")
        CheckText("--data-version", dataVersion, 1, 13)
        CheckText("--tool-versions", toolVersions, 1, 501)
        CheckText("--program-versions", programVersions, 0, 501)

        Dim seed As Integer = CInt(GetOption(options, "seed", "77"))
        If seed < 0 OrElse seed > 255 Then Throw New ArgumentException("--seed must be 0..255")

        Dim units As New List(Of UnitEntry)
        If options.ContainsKey("unit") Then
            For Each text As String In options("unit")
                units.Add(ReadUnit(text, newFormat))
            Next
        End If

        Dim eeprom As Byte() = New Byte() {}
        Dim flash As Byte() = New Byte() {}
        If GetOption(options, "eeprom") IsNot Nothing Then eeprom = File.ReadAllBytes(GetOption(options, "eeprom"))
        If GetOption(options, "flash") IsNot Nothing Then flash = File.ReadAllBytes(GetOption(options, "flash"))
        If eeprom.Length > &HFFFF Then Throw New ArgumentException("EEPROM data over 65535 bytes")
        If Not newFormat AndAlso flash.Length + eeprom.Length + 2 > &HFFFFFF Then Throw New ArgumentException("data too large for the old format")

        Dim outPath As String = RequireOption(options, "out")
        Dim bytes As Byte() = BuildFile(newFormat, dataVersion, toolVersions, programVersions, seed, units, eeprom, flash)
        File.WriteAllBytes(outPath, bytes)
        Console.WriteLine("wrote {0}: {1} format, {2} bytes, {3} unit(s), EEPROM {4} bytes, flash {5} bytes, seed {6}",
                          outPath, If(newFormat, "new", "old"), bytes.Length, units.Count, eeprom.Length, flash.Length, seed)
    End Sub

    Private Sub CheckText(ByVal name As String, ByVal text As String, ByVal minLength As Integer, ByVal maxLength As Integer)
        If text.Length < minLength OrElse text.Length > maxLength Then
            Throw New ArgumentException(String.Format("{0} must be {1} to {2} characters", name, minLength, maxLength))
        End If
        For Each c As Char In text
            If AscW(c) < &H20 OrElse AscW(c) > &H7E Then Throw New ArgumentException(name & " must be printable ASCII")
        Next
    End Sub

    Private Function ReadUnit(ByVal text As String, ByVal newFormat As Boolean) As UnitEntry
        Dim parts As String() = text.Split(","c)
        If parts.Length < 2 OrElse parts.Length > 3 Then Throw New ArgumentException("--unit takes ID,YYYY/MM/DD[,HSK]: " & text)
        Dim unit As New UnitEntry With {.Id = parts(0), .Licence = ParseDate(parts(1))}
        CheckText("unit ID", unit.Id, 1, 200)
        If parts.Length = 3 Then
            If Not newFormat Then Throw New ArgumentException("a handshake code is for the new format only: " & text)
            unit.Hsk = ParseHex(parts(2))
            If unit.Hsk.Length <> HskSize Then Throw New ArgumentException("the handshake code needs 16 hex digits: " & text)
            If Crc8(unit.Hsk) <> 0 Then
                Console.Error.WriteLine("warning: handshake code of {0} does not end in the CRC-8 of its first 7 bytes " &
                                        "(the program treats it as no code); a last byte of {1:X2} would make it valid",
                                        unit.Id, Crc8(Slice(unit.Hsk, 0, HskSize - 1)))
            End If
        ElseIf newFormat Then
            ' No code for this unit: eight &HFF bytes, whose CRC-8 is not 0, so the program sees none.
            unit.Hsk = New Byte() {&HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF}
        End If
        Return unit
    End Function

    Private Function BuildFile(ByVal newFormat As Boolean, ByVal dataVersion As String, ByVal toolVersions As String,
                               ByVal programVersions As String, ByVal seed As Integer, ByVal units As List(Of UnitEntry),
                               ByVal eeprom As Byte(), ByVal flash As Byte()) As Byte()
        Dim permutation As Byte() = MakePermutation(seed)

        ' Unit-ID records, all of one size: IDs padded with spaces to the longest.
        Dim idWidth As Integer = 0
        For Each unit As UnitEntry In units
            idWidth = Math.Max(idWidth, unit.Id.Length)
        Next
        Dim records As New List(Of Byte)
        Dim recordSize As Integer = 0
        For Each unit As UnitEntry In units
            Dim record As Byte() = UnitRecord(unit, idWidth, newFormat)
            recordSize = record.Length
            records.AddRange(record)
        Next
        If recordSize > 255 Then Throw New ArgumentException("unit ID too long")
        Dim idBlocks As Integer = (records.Count + 255) \ 256
        Dim idArea As Byte() = ScrambleBlocks(KeyEncode(Pad(records.ToArray(), idBlocks * 256), seed), permutation)

        ' EEPROM and flash area: data, padding, and the CRC of the encoded bytes in the last two.
        Dim areaSize As Integer = eeprom.Length + flash.Length + 2
        Dim rounded As Integer = ((areaSize + 255) \ 256) * 256
        Dim dataArea As Byte() = KeyEncode(Pad(Concat(eeprom, flash), rounded), seed)
        Dim areaCrc As Byte() = Crc16Bytes(dataArea, 0, rounded - 2)
        dataArea(rounded - 2) = areaCrc(0)
        dataArea(rounded - 1) = areaCrc(1)
        dataArea = ScrambleBlocks(dataArea, permutation)

        ' Header.
        Dim header As New List(Of Byte)
        ' The new header starts with a pointer to its fields and carries the three strings; its
        ' counts and sizes are 4 bytes wide where the old header's are 3.
        Dim width As Integer = If(newFormat, 4, 3)
        If newFormat Then
            header.Add(1)                                   ' start pointer: fields begin at byte 1
            AddLE(header, StructureSizeNew, 2)
            header.AddRange(Ascii(programVersions))
            header.AddRange(Ascii(dataVersion))
            header.AddRange(Ascii(toolVersions))
        Else
            AddLE(header, StructureSizeOld, 2)
        End If
        AddLE(header, idBlocks, width)
        header.Add(CByte(recordSize))
        AddLE(header, units.Count, width)
        header.AddRange(permutation)
        AddLE(header, areaSize, width)
        AddLE(header, eeprom.Length, 2)
        AddLE(header, flash.Length, width)
        Dim headerBlocks As Integer = (header.Count + 2 + 255) \ 256
        Dim plainHeader As Byte() = Pad(header.ToArray(), headerBlocks * 256)
        Dim headerCrc As Byte() = Crc16Bytes(plainHeader, 0, plainHeader.Length - 2)
        plainHeader(plainHeader.Length - 2) = headerCrc(0)
        plainHeader(plainHeader.Length - 1) = headerCrc(1)
        Dim encodedHeader(plainHeader.Length - 1) As Byte
        For j As Integer = 0 To plainHeader.Length - 1
            encodedHeader(j) = HeaderKey(seed + j, newFormat) Xor plainHeader(j)
        Next

        ' Whole file.
        Dim output As New List(Of Byte)
        AddString(output, dataVersion)
        AddString(output, toolVersions)
        AddString(output, programVersions)
        output.AddRange(CheckedByte(CByte(seed)))
        output.AddRange(CheckedByte(HeaderKey(seed, newFormat) Xor CByte(headerBlocks)))
        output.AddRange(encodedHeader)
        output.AddRange(idArea)
        output.AddRange(dataArea)
        Return output.ToArray()
    End Function

    ''' <summary>
    ''' New: ID, CRC(ID), day, month, year-2000, handshake code. Old: the same without the code.
    ''' A and B, the CRC of all that, are appended, and every byte before them is masked: new even
    ''' bytes with A and odd with B, old even with B and odd with A (as each loader unmasks).
    ''' </summary>
    Private Function UnitRecord(ByVal unit As UnitEntry, ByVal idWidth As Integer, ByVal newFormat As Boolean) As Byte()
        Dim idBytes As Byte() = Ascii(unit.Id.PadRight(idWidth))
        Dim body As New List(Of Byte)(idBytes)
        body.AddRange(Crc16Bytes(idBytes))
        body.Add(CByte(unit.Licence.Day))
        body.Add(CByte(unit.Licence.Month))
        body.Add(CByte(unit.Licence.Year - 2000))
        If newFormat Then body.AddRange(unit.Hsk)
        Dim ab As Byte() = Crc16Bytes(body.ToArray())
        Dim evenMask As Byte = If(newFormat, ab(0), ab(1))
        Dim oddMask As Byte = If(newFormat, ab(1), ab(0))
        Dim record As New List(Of Byte)
        For j As Integer = 0 To body.Count - 1
            record.Add(body(j) Xor If(j Mod 2 = 0, evenMask, oddMask))
        Next
        record.AddRange(ab)
        Return record.ToArray()
    End Function

    ''' <summary>
    ''' A fixed shuffle of 0..255 from the seed, so the same inputs give the same file.
    ''' </summary>
    Private Function MakePermutation(ByVal seed As Integer) As Byte()
        Dim permutation(255) As Byte
        For i As Integer = 0 To 255
            permutation(i) = CByte(i)
        Next
        Dim random As New Random(seed)
        For i As Integer = 255 To 1 Step -1
            Dim j As Integer = random.Next(i + 1)
            Dim t As Byte = permutation(i)
            permutation(i) = permutation(j)
            permutation(j) = t
        Next
        Return permutation
    End Function

    ''' <summary>
    ''' The loader puts file byte i of a block at position permutation(i), so file byte i is taken
    ''' from position permutation(i).
    ''' </summary>
    Private Function ScrambleBlocks(ByVal data As Byte(), ByVal permutation As Byte()) As Byte()
        Dim scrambled(data.Length - 1) As Byte
        For block As Integer = 0 To data.Length \ 256 - 1
            For i As Integer = 0 To 255
                scrambled(block * 256 + i) = data(block * 256 + permutation(i))
            Next
        Next
        Return scrambled
    End Function

    Private Function KeyEncode(ByVal data As Byte(), ByVal seed As Integer) As Byte()
        Dim encoded(data.Length - 1) As Byte
        For j As Integer = 0 To data.Length - 1
            encoded(j) = DataKey(seed + j) Xor data(j)
        Next
        Return encoded
    End Function

    Private Function HeaderKey(ByVal index As Integer, ByVal newFormat As Boolean) As Byte
        Return If(newFormat, HeaderKeyNew(index), DataKey(index))
    End Function

    Private Function CheckedByte(ByVal value As Byte) As Byte()
        Dim one As Byte() = {value}
        Return Concat(one, Crc16Bytes(one))
    End Function

    Private Function Pad(ByVal data As Byte(), ByVal size As Integer) As Byte()
        Dim padded(size - 1) As Byte
        Array.Copy(data, padded, data.Length)
        Return padded
    End Function

    Private Sub AddLE(ByVal target As List(Of Byte), ByVal value As Integer, ByVal size As Integer)
        For i As Integer = 0 To size - 1
            target.Add(CByte((value >> (8 * i)) And &HFF))
        Next
    End Sub

    Private Sub AddString(ByVal target As List(Of Byte), ByVal text As String)
        AddLE(target, text.Length, 2)
        target.AddRange(Ascii(text))
        target.Add(0)
    End Sub

    Private Function Ascii(ByVal text As String) As Byte()
        Return Encoding.ASCII.GetBytes(text)
    End Function

End Module
