' Stand-in for the GPS unit, written for this project's tests: answers the program on one end of a
' pseudo-terminal pair (socat), in GPS mode (NMEA sentences) and then in link mode (coded frames).
' Every reply is computed from what arrived and from the unit's state; the memory it holds is
' written to --out DIR after each change.
Module GpsUnit

    ' Pattern codes the program sends.
    Private Const CodeHelloExt As Integer = 0
    Private Const CodeStatus As Integer = 1
    Private Const CodeReset As Integer = 2
    Private Const CodeAllLicenceDates As Integer = 3
    Private Const CodeId As Integer = 5
    Private Const CodeProgramVersion As Integer = 6
    Private Const CodeMapVersion As Integer = 7
    Private Const CodeSecurity1 As Integer = 10
    Private Const CodeSecurity2 As Integer = 11
    Private Const CodeSetLicenceDate As Integer = 12
    Private Const CodeEraseFlash As Integer = 14
    Private Const CodeSetEeprom As Integer = 50
    Private Const CodeSetFlash As Integer = 51
    Private Const CodeSetFcb As Integer = 58

    ' Link status: state bits in the low nibble, error bits in the high one.
    Private Const LinkSecurity0 As Integer = &H1
    Private Const LinkSecurity1 As Integer = &H2
    Private Const LinkHello As Integer = &H8
    Private Const ErrCode As Integer = &H10
    Private Const ErrSize As Integer = &H20
    Private Const ErrData As Integer = &H40
    Private Const ErrState As Integer = &H80

    Private Const IdleMs As Integer = 100
    Private Const FlashLimit As Integer = &H1000000
    Private Const EepromLimit As Integer = &H10000

    ' Identity.
    Private mId As String
    Private mHsk As Byte()
    Private mProgram As String
    Private mMap As String
    Private mLicence(2) As Date         ' licence, first, last
    Private mStatus As Byte
    Private mNewFlavour As Boolean
    Private mOutDir As String

    ' State.
    Private mGpsMode As Boolean = True
    Private mLink As Integer = 0
    Private mTable As Byte()
    Private mFlash As Byte() = New Byte() {}
    Private mEeprom As Byte() = New Byte() {}
    Private mFcb As Byte() = New Byte() {}
    Private mChanged As Boolean = False

    ' Port (one stream per direction: Mono's FileStream shares one buffer between reads and writes,
    ' so a read on one thread during a write on another could hand back the written bytes) and the
    ' bytes the reader thread has collected.
    Private mPortIn As FileStream
    Private mPortOut As FileStream
    Private ReadOnly mLock As New Object
    Private ReadOnly mPending As New List(Of Byte)
    Private mClosed As Boolean = False

    Public Function Run(ByVal options As Dictionary(Of String, List(Of String))) As Integer
        Dim configFile As String = GetOption(options, "config")
        If configFile IsNot Nothing Then options = MergeConfig(configFile, options)

        mId = RequireOption(options, "id")
        mProgram = GetOption(options, "program", "")
        mMap = GetOption(options, "map", "")
        mStatus = Convert.ToByte(GetOption(options, "status", "00"), 16)
        Select Case GetOption(options, "flavour", "new")
            Case "new" : mNewFlavour = True
            Case "old" : mNewFlavour = False
            Case Else : Throw New ArgumentException("--flavour must be new or old")
        End Select
        If GetOption(options, "hsk") IsNot Nothing Then
            mHsk = ParseHex(GetOption(options, "hsk"))
            If mHsk.Length <> 8 Then Throw New ArgumentException("--hsk needs 16 hex digits")
        ElseIf mNewFlavour Then
            Throw New ArgumentException("--hsk is required for the new flavour")
        End If
        Dim dates As String() = GetOption(options, "license", "2030/12/31,2020/01/01,2020/01/01").Split(","c)
        If dates.Length <> 3 Then Throw New ArgumentException("--license takes LICENCE,FIRST,LAST")
        For i As Integer = 0 To 2
            mLicence(i) = ParseDate(dates(i))
        Next
        mOutDir = GetOption(options, "out")
        If mOutDir IsNot Nothing Then Directory.CreateDirectory(mOutDir)

        Dim portPath As String = RequireOption(options, "port")
        mPortIn = New FileStream(portPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 4096)
        mPortOut = New FileStream(portPath, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 4096)
        Dim reader As New Threading.Thread(AddressOf ReadPort) With {.IsBackground = True}
        reader.Start()

        SaveAll()
        Log(String.Format("unit {0} ({1} flavour) on {2}, GPS mode", mId, If(mNewFlavour, "new", "old"), portPath))
        Serve()
        Log("stopped")
        Return 0
    End Function

    ''' <summary>
    ''' key=value lines ("#" starts a comment); options given on the command line win.
    ''' </summary>
    Private Function MergeConfig(ByVal path As String, ByVal options As Dictionary(Of String, List(Of String))) As Dictionary(Of String, List(Of String))
        Dim merged As New Dictionary(Of String, List(Of String))
        For Each line As String In File.ReadAllLines(path)
            Dim text As String = line.Trim()
            If text = "" OrElse text.StartsWith("#") Then Continue For
            Dim at As Integer = text.IndexOf("="c)
            If at <= 0 Then Throw New ArgumentException("config line is not key=value: " & line)
            AddOption(merged, text.Substring(0, at).Trim(), text.Substring(at + 1).Trim())
        Next
        For Each pair As KeyValuePair(Of String, List(Of String)) In options
            merged(pair.Key) = pair.Value
        Next
        Return merged
    End Function

    Private Sub ReadPort()
        Dim buffer(4095) As Byte
        Try
            Do
                Dim count As Integer = mPortIn.Read(buffer, 0, buffer.Length)
                If count <= 0 Then Exit Do
                SyncLock mLock
                    For i As Integer = 0 To count - 1
                        mPending.Add(buffer(i))
                    Next
                    Threading.Monitor.PulseAll(mLock)
                End SyncLock
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        End Try
        SyncLock mLock
            mClosed = True
            Threading.Monitor.PulseAll(mLock)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Takes bytes as they come. GPS mode works line by line; link mode takes a frame once the CRC
    ''' over everything received closes to 0, or, after IdleMs without more bytes, as a bad frame.
    ''' </summary>
    Private Sub Serve()
        Dim received As New List(Of Byte)
        Do
            Dim fresh As Byte()
            SyncLock mLock
                If mPending.Count = 0 AndAlso Not mClosed Then
                    Threading.Monitor.Wait(mLock, IdleMs)
                End If
                If mPending.Count = 0 AndAlso mClosed Then
                    Log("port closed")
                    Exit Do
                End If
                fresh = mPending.ToArray()
                mPending.Clear()
            End SyncLock

            If fresh.Length = 0 Then
                ' IdleMs passed without a byte: whatever link bytes are held are a bad frame.
                If Not mGpsMode AndAlso received.Count > 0 Then
                    HandleFrame(received.ToArray())
                    received.Clear()
                End If
                Continue Do
            End If

            received.AddRange(fresh)
            If mGpsMode Then
                TakeLines(received)
            ElseIf received.Count >= 4 AndAlso Crc16(received.ToArray()) = 0 Then
                HandleFrame(received.ToArray())
                received.Clear()
            ElseIf IsSentence(received) Then
                ' A sentence while linked (the program starting over): back to GPS mode.
                Log("NMEA sentence in link mode: link dropped")
                ResetLink()
                TakeLines(received)
            End If
        Loop
        mPortOut.Dispose()
    End Sub

    Private Sub ResetLink()
        mGpsMode = True
        mLink = 0
        mTable = Nothing
    End Sub

    ' ---------------------------------------------------------------- GPS mode

    Private Function IsSentence(ByVal received As List(Of Byte)) As Boolean
        If received.Count < 6 OrElse received(0) <> AscW("$"c) OrElse received(received.Count - 1) <> 10 Then Return False
        Return ReadSentence(Encoding.ASCII.GetString(received.ToArray()).TrimEnd(ChrW(13), ChrW(10))) IsNot Nothing
    End Function

    Private Sub TakeLines(ByVal received As List(Of Byte))
        Do While mGpsMode
            Dim lineEnd As Integer = received.IndexOf(10)
            If lineEnd < 0 Then Exit Do
            Dim line As String = Encoding.ASCII.GetString(received.GetRange(0, lineEnd).ToArray()).TrimEnd(ChrW(13))
            received.RemoveRange(0, lineEnd + 1)
            HandleSentence(line)
        Loop
        If received.Count > 1024 Then received.Clear()
    End Sub

    ''' <summary>
    ''' The text between "$" and "*" when the two hex digits after "*" equal its Xor, else Nothing.
    ''' </summary>
    Private Function ReadSentence(ByVal line As String) As String
        Dim start As Integer = line.IndexOf("$"c)
        If start < 0 Then Return Nothing
        Dim star As Integer = line.IndexOf("*"c, start)
        If star < 0 OrElse star + 3 > line.Length Then Return Nothing
        Dim body As String = line.Substring(start + 1, star - start - 1)
        Dim sum As Integer
        If Not Integer.TryParse(line.Substring(star + 1, 2), Globalization.NumberStyles.HexNumber, Nothing, sum) Then Return Nothing
        If sum <> NmeaSum(body) Then Return Nothing
        Return body
    End Function

    Private Sub HandleSentence(ByVal line As String)
        Dim body As String = ReadSentence(line)
        If body Is Nothing Then
            Log("GPS  < " & Printable(line) & "  (bad sentence, ignored)")
            Return
        End If
        Select Case body.Split(","c)(0).ToUpperInvariant()
            Case "GSHLO"
                SendSentence(line, "ASACK," & mId & "," & mStatus.ToString("X2"))
            Case "GSLNK"
                SendSentence(line, "ASACK," & mId)
                mGpsMode = False
                mLink = 0
                mTable = Nothing
                Log("link mode")
            Case Else
                Log("GPS  < " & Printable(line) & "  (unknown, ignored)")
        End Select
    End Sub

    Private Sub SendSentence(ByVal request As String, ByVal body As String)
        Dim text As String = "$" & body & "*" & NmeaSum(body).ToString("X2") & vbCrLf
        Send(Encoding.ASCII.GetBytes(text))
        Log("GPS  < " & Printable(request) & "  > " & text.TrimEnd())
    End Sub

    ' ---------------------------------------------------------------- link mode

    ''' <summary>
    ''' Byte 0 is the key and stays. A key whose nibbles are equal selects the rolling key (t starts
    ''' at the key; next t = nibble-swapped t + 1, kept to 8 bits); any other key selects the 16-byte
    ''' security table from entry (key Xor key\16) And 15 on. The same call decodes and encodes.
    ''' </summary>
    Private Function Codec(ByVal data As Byte()) As Byte()
        Dim result(data.Length - 1) As Byte
        If data.Length = 0 Then Return result
        Dim key As Integer = data(0)
        result(0) = data(0)
        If (SwapNibbles(key) Xor key) = 0 Then
            Dim t As Integer = key
            For i As Integer = 1 To data.Length - 1
                result(i) = CByte(data(i) Xor t)
                t = (SwapNibbles(t) + 1) And &HFF
            Next
        Else
            Dim table As Byte() = If(mTable, New Byte(15) {})
            Dim t As Integer = (key Xor (key \ 16)) And 15
            For i As Integer = 1 To data.Length - 1
                result(i) = data(i) Xor table(t)
                t = (t + 1) And 15
            Next
        End If
        Return result
    End Function

    Private Sub HandleFrame(ByVal frame As Byte())
        Dim key As Byte = frame(0)
        Dim errors As Integer = 0
        Dim code As Integer = 0
        Dim reply As Byte() = New Byte() {}
        Dim note As String = ""

        If frame.Length < 4 OrElse Crc16(frame) <> 0 Then
            errors = ErrData
            If frame.Length >= 2 Then code = Codec(frame)(1)
            note = "bad CRC"
        ElseIf mTable Is Nothing AndAlso (SwapNibbles(key) Xor key) <> 0 Then
            ' A table key before any Hello_Ext: there is no table to read the frame with.
            errors = ErrState
            code = Codec(frame)(1)
            note = "no security table yet"
        Else
            Dim message As Byte() = Codec(Slice(frame, 0, frame.Length - 2))
            code = message(1)
            Dim payload As Byte() = Slice(message, 2, message.Length - 2)
            If code = CodeReset Then
                ' No reply: the unit restarts into GPS mode.
                ResetLink()
                Log(String.Format("LINK < key {0:X2} code {1} reset, no reply; GPS mode", key, code))
                Return
            End If
            errors = Perform(code, payload, reply, note)
            If errors <> 0 Then reply = New Byte() {}
        End If

        Dim plain As Byte() = Concat(New Byte() {key, CByte(code), CByte(mLink Or errors)}, reply)
        Dim encoded As Byte() = Codec(plain)
        Send(Concat(encoded, Crc16Bytes(encoded)))
        ' Saved after the reply has gone, so writing the files never delays it.
        If mChanged Then
            SaveAll()
            mChanged = False
        End If
        Log(String.Format("LINK < key {0:X2} code {1} {2} bytes  > status {3:X2}{4}{5}",
                          key, code, frame.Length, mLink Or errors,
                          If(reply.Length > 0, ", " & reply.Length & " data bytes", ""),
                          If(note <> "", " (" & note & ")", "")))
    End Sub

    ''' <summary>
    ''' Carries out one command. Returns the error bits (0 when done); reply gets the data to send
    ''' and note a word for the log. Every check comes before any change, so a frame with an error
    ''' changes nothing.
    ''' </summary>
    Private Function Perform(ByVal code As Integer, ByVal payload As Byte(), ByRef reply As Byte(), ByRef note As String) As Integer
        Select Case code
            Case CodeHelloExt
                note = "Hello_Ext"
                If payload.Length <> 16 Then Return ErrSize
                Dim table As Byte() = CType(payload.Clone(), Byte())
                If mNewFlavour Then
                    Dim mask As Byte() = Crc16Bytes(mHsk)
                    For i As Integer = 0 To 15
                        table(i) = table(i) Xor mask(i Mod 2)
                    Next
                End If
                If Crc16(table) <> 0 Then Return ErrData
                mTable = table
                mLink = LinkHello

            Case CodeStatus, CodeAllLicenceDates, CodeId, CodeProgramVersion
                note = "query"
                If (mLink And LinkHello) = 0 Then Return ErrState
                If payload.Length <> 0 Then Return ErrSize
                reply = QueryReply(code)

            Case CodeMapVersion
                note = "map version"
                If (mLink And LinkSecurity1) = 0 Then Return ErrState
                If payload.Length <> 0 Then Return ErrSize
                reply = Encoding.ASCII.GetBytes(mMap)

            Case CodeSecurity1
                note = "security 1"
                If (mLink And LinkHello) = 0 Then Return ErrState
                If payload.Length <> 2 Then Return ErrSize
                Dim expected As Byte() = Crc16Bytes(Encoding.ASCII.GetBytes(mId))
                If payload(0) <> expected(0) OrElse payload(1) <> expected(1) Then Return ErrData
                mLink = mLink Or LinkSecurity1

            Case CodeSecurity2
                note = "security 2"
                If (mLink And LinkSecurity1) = 0 Then Return ErrState
                If payload.Length <> 4 Then Return ErrSize
                For i As Integer = 0 To 3
                    If payload(i) <> mTable(4 + i) Then Return ErrData
                Next
                mLink = mLink Or LinkSecurity0

            Case CodeSetLicenceDate
                note = "set licence date"
                If (mLink And LinkSecurity0) = 0 Then Return ErrState
                If payload.Length <> If(mNewFlavour, 4, 5) Then Return ErrSize
                Dim licence As Date
                If DateSum(payload, payload.Length) <> 0 OrElse Not ReadDateRecord(payload, licence) Then Return ErrData
                mLicence(0) = licence
                note &= " " & DateText(licence)
                mChanged = True

            Case CodeEraseFlash
                note = "erase flash"
                If (mLink And LinkSecurity1) = 0 Then Return ErrState
                If payload.Length <> 0 Then Return ErrSize
                mFlash = New Byte() {}
                mChanged = True

            Case CodeSetEeprom, CodeSetFlash
                If (mLink And LinkSecurity1) = 0 Then Return ErrState
                Dim addressSize As Integer = If(mNewFlavour, 4, 3)
                If payload.Length < addressSize + 2 Then Return ErrSize
                Dim address As Long = 0
                For i As Integer = 0 To addressSize - 1
                    address = address * 256 + payload(i)
                Next
                Dim data As Byte() = Slice(payload, addressSize + 1, payload.Length - addressSize - 1)
                If data.Length > 256 OrElse (data.Length And &HFF) <> payload(addressSize) Then Return ErrSize
                If code = CodeSetFlash Then
                    If address + data.Length > FlashLimit Then Return ErrSize
                    mFlash = WriteImage(mFlash, CInt(address), data)
                    note = String.Format("flash {0} bytes at 0x{1:X}", data.Length, address)
                Else
                    If address + data.Length > EepromLimit Then Return ErrSize
                    mEeprom = WriteImage(mEeprom, CInt(address), data)
                    note = String.Format("EEPROM {0} bytes at 0x{1:X}", data.Length, address)
                End If
                mChanged = True

            Case CodeSetFcb
                If (mLink And LinkSecurity1) = 0 Then Return ErrState
                If payload.Length < 2 Then Return ErrSize
                Dim data As Byte() = Slice(payload, 1, payload.Length - 1)
                If data.Length > 256 OrElse (data.Length And &HFF) <> payload(0) Then Return ErrSize
                mFcb = data
                note = String.Format("FCB {0} bytes", data.Length)
                mChanged = True

            Case Else
                note = "unknown code"
                Return ErrCode
        End Select
        Return 0
    End Function

    Private Function QueryReply(ByVal code As Integer) As Byte()
        Select Case code
            Case CodeStatus
                Return New Byte() {mStatus}
            Case CodeAllLicenceDates
                Dim all As New List(Of Byte)
                For Each d As Date In mLicence
                    all.AddRange(DateRecord(d))
                Next
                Return all.ToArray()
            Case CodeId
                Dim idBytes As Byte() = Encoding.ASCII.GetBytes(mId)
                Return Concat(idBytes, Crc16Bytes(idBytes))
            Case Else
                Return Encoding.ASCII.GetBytes(mProgram)
        End Select
    End Function

    ''' <summary>
    ''' New flavour: day, month, year-2000, sum. Old flavour: year-2000, month, day, hour 0, sum.
    ''' </summary>
    Private Function DateRecord(ByVal d As Date) As Byte()
        Dim record As Byte()
        If mNewFlavour Then
            record = New Byte() {CByte(d.Day), CByte(d.Month), CByte(d.Year - 2000), 0}
        Else
            record = New Byte() {CByte(d.Year - 2000), CByte(d.Month), CByte(d.Day), 0, 0}
        End If
        record(record.Length - 1) = DateSum(record, record.Length - 1)
        Return record
    End Function

    Private Function ReadDateRecord(ByVal record As Byte(), ByRef d As Date) As Boolean
        Dim year, month, day As Integer
        If mNewFlavour Then
            day = record(0) : month = record(1) : year = record(2) + 2000
        Else
            year = record(0) + 2000 : month = record(1) : day = record(2)
        End If
        If month < 1 OrElse month > 12 OrElse day < 1 OrElse day > Date.DaysInMonth(year, month) Then Return False
        d = New Date(year, month, day)
        Return True
    End Function

    ''' <summary>
    ''' Copies data into image at address, growing it as needed; bytes never written read &HFF.
    ''' </summary>
    Private Function WriteImage(ByVal image As Byte(), ByVal address As Integer, ByVal data As Byte()) As Byte()
        If address + data.Length > image.Length Then
            Dim grown(address + data.Length - 1) As Byte
            For i As Integer = image.Length To grown.Length - 1
                grown(i) = &HFF
            Next
            Array.Copy(image, grown, image.Length)
            image = grown
        End If
        Array.Copy(data, 0, image, address, data.Length)
        Return image
    End Function

    ' ---------------------------------------------------------------- output

    Private Sub Send(ByVal data As Byte())
        mPortOut.Write(data, 0, data.Length)
        mPortOut.Flush()
    End Sub

    Private Sub SaveAll()
        If mOutDir Is Nothing Then Return
        File.WriteAllBytes(Path.Combine(mOutDir, "flash.bin"), mFlash)
        File.WriteAllBytes(Path.Combine(mOutDir, "eeprom.bin"), mEeprom)
        File.WriteAllBytes(Path.Combine(mOutDir, "fcb.bin"), mFcb)
        File.WriteAllText(Path.Combine(mOutDir, "license.txt"),
                          DateText(mLicence(0)) & vbLf & DateText(mLicence(1)) & vbLf & DateText(mLicence(2)) & vbLf)
    End Sub

    Private Function Printable(ByVal text As String) As String
        Dim shown As New StringBuilder
        For Each c As Char In text
            shown.Append(If(AscW(c) >= &H20 AndAlso AscW(c) <= &H7E, c, "?"c))
        Next
        Return shown.ToString()
    End Function

    Private Sub Log(ByVal text As String)
        Console.Out.WriteLine(Date.Now.ToString("HH:mm:ss.fff") & " " & text)
        Console.Out.Flush()
    End Sub

End Module
