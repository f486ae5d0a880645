' Reads an encoded download data file from a BinaryReader and turns it into unit ID records,
' EEPROM parameter blocks and flash blocks. LoadData first checks the tool version. It then reads
' a length-prefixed, zero-terminated unit version string, followed by two 3-byte CRC groups: the
' first supplies the seed byte for every rolling decode key, and the second gives the header size.
' FillByteArrayToGDFHHead decodes the header into mudtFileGDFH, whose sizes and byte order table
' drive every later read. Each following 256-byte block is reordered through that table and then
' decoded byte by byte; DecoderTotalReadData does this for the last section and splits it into
' addressed blocks. ToolVersion must be set before LoadData, because both version checks compare
' against it.
Imports System.IO

Friend Class clsDnLdData_CJ_vB
    ''' <summary>
    ''' Set through ToolVersion; both CheckVersion calls in this class pass it as the first
    ''' argument, so it must hold a value before a load starts.
    ''' </summary>
    Private m_SupportToolVersion As String
    ''' <summary>
    ''' In the shown code these three strings are used only through Len, which fixes how many header
    ''' bytes FillByteArrayToGDFHHead reads for each version field.
    ''' </summary>
    Private m_SupportToolVersion_Aux As String
    Private m_FlashDataVersionString As String
    Private m_SupportUnitVersion As String
    '===
    Private mFileName As String
    Private mUnitIDArray As clsUnitIDArray
    Private mFlashDataBlocks As clsDnLdUnitDataArray
    Private mEEPParameterBlocks As clsDnLdUnitDataArray
    '===
    Private mUnitProgramVersion As String
    Private mDataFileVersion As String
    ''' <summary>
    ''' Decoded header, filled by FillByteArrayToGDFHHead; every later step of LoadData and
    ''' DecoderTotalReadData takes its sizes and its byte order table from here.
    ''' </summary>
    Private mudtFileGDFH As FileGDFH
    Private mErrorMessage As String
    Public Sub New()
        MyBase.New()
        ' Starts with a placeholder file name and empty collections, so the properties return
        ' objects even before any load.
        InitSetup("C:\")
    End Sub

    ''' <summary>
    ''' Creates new empty collections instead of clearing the old ones, so objects taken earlier
    ''' from the properties keep their previous contents; it also resets ErrorMessage.
    ''' </summary>
    Public Sub InitSetup(ByVal vFileName As String)
        mErrorMessage = Nothing
        FileName = vFileName

        'Data block initialized
        mUnitIDArray = New clsUnitIDArray
        mFlashDataBlocks = New clsDnLdUnitDataArray
        mEEPParameterBlocks = New clsDnLdUnitDataArray

        ' The decoder table must be allocated before FillByteArrayToGDFHHead writes into it from
        ' ArrayMatrixLowerBoundary to ArrayMatrixUpperBoundary.
        ReDim mudtFileGDFH.m_DataMatrixEncoderArray(LocalConstantDefine.ArrayMatrixUpperBoundary)
        ReDim mudtFileGDFH.m_DataMatrixDecoderArray(LocalConstantDefine.ArrayMatrixUpperBoundary)
    End Sub
    Public ReadOnly Property UnitIDArray() As clsUnitIDArray
        Get
            UnitIDArray = mUnitIDArray
        End Get
    End Property
    Public ReadOnly Property FlashDataBlocks() As clsDnLdUnitDataArray
        Get
            FlashDataBlocks = mFlashDataBlocks
        End Get
    End Property
    Public ReadOnly Property EEPParameterBlocks() As clsDnLdUnitDataArray
        Get
            EEPParameterBlocks = mEEPParameterBlocks
        End Get
    End Property

    Public Property FileName() As String
        Get
            FileName = mFileName
        End Get
        Set(ByVal Value As String)
            mFileName = Value
        End Set
    End Property
    Public ReadOnly Property ErrorMessage() As String
        Get
            ErrorMessage = mErrorMessage
        End Get
    End Property
    Public Property ToolVersion() As String
        Get
            ToolVersion = m_SupportToolVersion
        End Get
        Set(ByVal Value As String)
            m_SupportToolVersion = Value
        End Set
    End Property
    ''' <summary>
    ''' Nothing until a header has been decoded; the value comes from the header, not from
    ''' mDataFileVersion.
    ''' </summary>
    Public ReadOnly Property DataFileVersion() As String
        Get
            DataFileVersion = mudtFileGDFH.m_FlashDataVersion
        End Get
    End Property
    Public ReadOnly Property UnitProgramVersion() As String
        Get
            UnitProgramVersion = mudtFileGDFH.m_SupportUnitVersion
        End Get
    End Property

    ''' <summary>
    ''' Reads the sections strictly in file order, so each read relies on the reader position left
    ''' by the step before. It returns True on success; every failure path throws instead, and
    ''' ErrorMessage is set for the two known messages.
    ''' </summary>
    Public Function LoadData(ByVal vBinReader As BinaryReader, ByVal vDataVersion As String, ByVal vToolVersion As String) As Boolean
        '===

        Dim ByteArray() As Byte
        Dim i_FileOffset As Integer
        Dim k_CRCIndex As Integer
        Dim mFlag_FileOK As Boolean = False
        Dim mChar As Byte
        Dim mLen As Integer
        Dim mString As String
        Dim mByteArrayOfFileGDFH() As Byte
        Dim mDataLength As Integer

        Dim ByteArrayFull() As Byte
        Dim i_DeclaredLen As UShort

        Dim CRCFirst As Byte
        Dim HeaderBlocks As Byte

        Dim i_ByteIndex As Integer
        Dim i_BlockIndex As Integer


        Dim mExceptionObj As Exception

        i_FileOffset = 0

        '========================
        Try

            ' Only the lengths of these arguments matter later, as header field widths: a data
            ' version of 5 characters means 5 header bytes.
            m_FlashDataVersionString = vDataVersion
            m_SupportToolVersion_Aux = vToolVersion


            '===檢查此連線軟體涵蓋的版本 是否大於資料檔版本
            If CheckVersion(m_SupportToolVersion, vToolVersion) = False Then
                Throw New Exception("Tool Version")
            End If

            ' Declared length of the unit version string that follows; it must match the number of
            ' characters actually read.
            i_DeclaredLen = vBinReader.ReadUInt16

            mString = Nothing
            mLen = 0
            ' Reads up to a zero byte and aborts past 501 characters. A lone zero byte leaves
            ' Nothing, whose Len is 0, so it passes only with a declared length of 0.
            mChar = vBinReader.ReadByte
            Do While mChar <> 0
                mString = mString & Chr(mChar)
                mChar = vBinReader.ReadByte
                mLen = mLen + 1
                If mLen > 501 Then
                    Throw New Exception("File Error")
                End If
            Loop
            ' A declared length of 6 followed by six characters and a zero byte passes; five
            ' characters with a declared length of 6 fail.
            If Len(mString) <= 501 And Len(mString) = i_DeclaredLen Then
                m_SupportUnitVersion = mString
            Else
                ByteArrayFull = Nothing
                Throw New Exception("AbnormalFileData")
            End If

            '===CRC1
            i_FileOffset = 0
            ' ReDim(2) gives three elements, so three bytes are read; ReadBytes returns a new
            ' array that replaces the one sized here.
            ReDim ByteArray(2)
            ByteArray = vBinReader.ReadBytes(ByteArray.Length)

            If CheckCRCSum(ByteArray, 0, -1) = False Then
                ByteArrayFull = Nothing
                Throw New Exception("AbnormalFileData")
            End If


            ' The first byte of this CRC group is kept as the seed for every rolling decode key in
            ' this class.
            CRCFirst = ByteArray(0)


            '===CRC1
            ReDim ByteArray(2)
            ByteArray = vBinReader.ReadBytes(ByteArray.Length)

            If CheckCRCSum(ByteArray, 0, -1) = False Then
                ByteArrayFull = Nothing
                Throw New Exception("AbnormalFileData")
            End If

            ' i_FileOffset is still 0 here, so the key is the seed itself. The decoded byte is the
            ' header length in 256-byte units, e.g. 3 gives 768 bytes and 255 gives 65280.
            HeaderBlocks = GetCRCDecoderData_Aux(CByte((CRCFirst + i_FileOffset) Mod 256), ByteArray(0))

            ' The header is read whole and decoded separately; FillByteArrayToGDFHHead receives
            ' the raw seed because header keys start at CRCFirst.
            ReDim mByteArrayOfFileGDFH(HeaderBlocks * 256 - 1)
            mByteArrayOfFileGDFH = vBinReader.ReadBytes(mByteArrayOfFileGDFH.Length)
            i_FileOffset = i_FileOffset + HeaderBlocks * 256
            If FillByteArrayToGDFHHead(mByteArrayOfFileGDFH, CRCFirst) = False Then
                ByteArrayFull = Nothing
                Throw New Exception("AbnormalFileData")
            End If

            ' CLng keeps blocks times 256 from overflowing Integer. For a stream that cannot seek,
            ' RemainingBytes returns Long.MaxValue, so only the negative check can reject.
            If mudtFileGDFH.m_UserIDArrayTotalBlocks < 0 OrElse CLng(mudtFileGDFH.m_UserIDArrayTotalBlocks) * 256 > RemainingBytes(vBinReader) Then
                ByteArrayFull = Nothing
                Throw New Exception("AbnormalFileData")
            End If

            ReDim ByteArray(255)

            ReDim ByteArrayFull(mudtFileGDFH.m_UserIDArrayTotalBlocks * 256 - 1)

            ByteArrayFull = vBinReader.ReadBytes(ByteArrayFull.Length)

            mDataLength = ByteArrayFull.Length
            ' Each 256-byte block is reordered: the byte at position i moves to position
            ' DecoderArray(i). If entry 0 is 5, the block's first byte lands at index 5. ByteArray
            ' is a scratch buffer that is copied back over the block.
            For i_BlockIndex = 0 To mDataLength \ 256 - 1
                For i_ByteIndex = 0 To 255
                    ByteArray(mudtFileGDFH.m_DataMatrixDecoderArray(i_ByteIndex)) = ByteArrayFull(i_BlockIndex * 256 + i_ByteIndex)
                Next

                For i_ByteIndex = 0 To 255
                    ByteArrayFull(i_BlockIndex * 256 + i_ByteIndex) = ByteArray(i_ByteIndex)
                Next
            Next


            ' Rolling key: byte n is decoded with (CRCFirst + n) Mod 256, so a seed of 250 gives
            ' key 4 for byte 10. Reordering comes first, so the key follows the reordered
            ' position.
            k_CRCIndex = CRCFirst
            For i_ByteIndex = 0 To ByteArrayFull.GetUpperBound(0)
                ByteArrayFull(i_ByteIndex) = GetCRCDecoderData(CByte(k_CRCIndex Mod 256), ByteArrayFull(i_ByteIndex))
                k_CRCIndex = k_CRCIndex + 1

            Next

            '=== UnitID add to Array ================
            mUnitIDArray.Clear()

            ' The records must fit inside the decoded area: 40 IDs of 16 bytes need 640 bytes,
            ' which three blocks (768 bytes) hold.
            If mudtFileGDFH.m_TotalUserUnitID < 0 OrElse CLng(mudtFileGDFH.m_TotalUserUnitID) * CLng(mudtFileGDFH.m_UserUnitIDSize) > ByteArrayFull.Length Then
                ByteArrayFull = Nothing
                Throw New Exception("AbnormalFileData")
            End If

            ' Records sit back to back from offset 0, and the same buffer is refilled for each
            ' record before Add_New is called.
            ReDim ByteArray(mudtFileGDFH.m_UserUnitIDSize - 1)
            For i_BlockIndex = 0 To mudtFileGDFH.m_TotalUserUnitID - 1

                Array.Copy(ByteArrayFull, (i_BlockIndex * mudtFileGDFH.m_UserUnitIDSize), ByteArray, 0, mudtFileGDFH.m_UserUnitIDSize)

                mUnitIDArray.Add_New(ByteArray, 8, 3, "")

            Next

            ByteArrayFull = Nothing


            ' The last section holds EEPROM and flash data; its size is bounded by the remaining
            ' stream in the same way as the ID area.
            If mudtFileGDFH.m_EEP_FlashBlockSize < 0 OrElse CLng(mudtFileGDFH.m_EEP_FlashBlockSize) > RemainingBytes(vBinReader) Then
                Throw New Exception("AbnormalFileData")
            End If

            mDataLength = mudtFileGDFH.m_EEP_FlashBlockSize

            ' Rounded up to whole 256-byte blocks because the reordering works only on full
            ' blocks: 1000 becomes 1024, while 1024 stays 1024.
            mDataLength = ((mDataLength + 255) \ 256) * 256

            ReDim ByteArray(mDataLength - 1)


            ByteArray = vBinReader.ReadBytes(ByteArray.Length)
            ' The padding bytes are reordered and decoded too, but only the declared EEPROM and
            ' flash sizes are split into blocks.
            If DecoderTotalReadData(ByteArray, CRCFirst) = True Then
                mFlag_FileOK = True
            Else
                ByteArrayFull = Nothing
                Throw New Exception("AbnormalFileData")
            End If

            LoadData = mFlag_FileOK

        Catch mExceptionObj

            ' Only these two messages set ErrorMessage. Other exceptions, such as reading past the
            ' end of the stream, leave it unchanged.
            If mExceptionObj.Message = "Tool Version" Then
                mErrorMessage = gcsz_Message_LoadData_Error_IncorrectToolVersion
            ElseIf mExceptionObj.Message = "AbnormalFileData" Then
                mErrorMessage = gcsz_Message_LoadData_Error_AbnormalFileData
            End If

            ' The caller receives a new exception that carries only the message text, so it can
            ' match against the same strings.
            Throw New Exception(mExceptionObj.Message)

        End Try

    End Function

    ''' <summary>
    ''' Works in place on the caller's array: it reorders each block, checks the data and the
    ''' declared sizes, decodes with a key restarting at the seed, then refills both collections.
    ''' Any failure or exception returns False; after a failed check the collections keep their old
    ''' contents.
    ''' </summary>
    Private Function DecoderTotalReadData(ByRef vByteData() As Byte, ByVal vCRCFirst As Byte) As Boolean

        Dim mDataOK As Boolean
        Dim DecodeArray() As Byte
        Dim mUnitBlock As clsDownloadUnit
        Dim q_index As Integer
        Dim k_index As Integer
        Dim j_index As Integer
        Dim mBlockLength As Integer
        Dim EEPROMStartAddress As Integer
        Dim mDataLength As Integer

        Dim mExceptionObj As Exception

        mDataOK = False

        Try
            ' EEPROM block addresses are offset by 64, while flash addresses start at 0.
            EEPROMStartAddress = 64

            mDataLength = vByteData.Length
            ReDim DecodeArray(255)
            For k_index = 0 To mDataLength \ 256 - 1
                For q_index = 0 To 255
                    DecodeArray(mudtFileGDFH.m_DataMatrixDecoderArray(q_index)) = _
                    vByteData(k_index * 256 + q_index)
                Next
                For q_index = 0 To 255
                    vByteData(k_index * 256 + q_index) = DecodeArray(q_index)
                Next
            Next

            ' The check runs on the reordered but still encoded bytes; CLng keeps the sum of the
            ' two sizes from overflowing.
            If CheckCRCSum(vByteData, 0, -1) AndAlso CLng(mudtFileGDFH.m_EEPROMParameterDataSize) + CLng(mudtFileGDFH.m_FlashDataSize) <= vByteData.Length Then

                j_index = 0
                For k_index = vByteData.GetLowerBound(0) To vByteData.GetUpperBound(0)
                    ' The key restarts at the seed for this section: a seed of 200 decodes byte 60
                    ' with key 4.
                    vByteData(k_index) = GetCRCDecoderData(CByte((j_index + vCRCFirst) Mod 256), vByteData(k_index))
                    j_index += 1
                Next

                '== Add para to Array
                mEEPParameterBlocks.Clear()

                j_index = 0
                ' EEPROM data comes first. With a unit size of 32 (for illustration) and 100
                ' bytes, the blocks are 32, 32, 32 and 4 long at addresses 64, 96, 128 and 160.
                Do While j_index < mudtFileGDFH.m_EEPROMParameterDataSize
                    If j_index + FlashRomConst.gc_EEPROM_DownLoadUnitSize <= mudtFileGDFH.m_EEPROMParameterDataSize Then
                        mBlockLength = FlashRomConst.gc_EEPROM_DownLoadUnitSize
                    Else
                        mBlockLength = mudtFileGDFH.m_EEPROMParameterDataSize - j_index
                    End If

                    ReDim DecodeArray(mBlockLength - 1)

                    Array.Copy(vByteData, j_index, DecodeArray, 0, ByteArrayLength(DecodeArray))
                    ' Add returns the new member already placed in the collection, so setting its
                    ' fields here fills the stored block.
                    mUnitBlock = mEEPParameterBlocks.Add

                    mUnitBlock.Address = j_index + EEPROMStartAddress

                    mUnitBlock.DownLoadData = DecodeArray

                    ' The DownLoadData setter copies the array, so dropping this reference does
                    ' not affect the stored block.
                    DecodeArray = Nothing

                    j_index += mBlockLength

                Loop
                '== FlashData
                mFlashDataBlocks.Clear()

                q_index = 0
                ' Flash data follows the EEPROM bytes directly. j_index keeps the read offset from
                ' the EEPROM loop, while q_index counts from 0 and becomes the address, which is
                ' relative to the start of the flash data.
                Do While q_index < mudtFileGDFH.m_FlashDataSize
                    If q_index + FlashRomConst.gc_DownLoadUnitSize_New <= mudtFileGDFH.m_FlashDataSize Then
                        mBlockLength = FlashRomConst.gc_DownLoadUnitSize_New
                    Else
                        mBlockLength = mudtFileGDFH.m_FlashDataSize - q_index
                    End If

                    ReDim DecodeArray(mBlockLength - 1)

                    Array.Copy(vByteData, j_index, DecodeArray, 0, ByteArrayLength(DecodeArray))

                    mUnitBlock = mFlashDataBlocks.Add

                    mUnitBlock.Address = q_index

                    mUnitBlock.DownLoadData = DecodeArray

                    DecodeArray = Nothing

                    j_index += mBlockLength
                    q_index += mBlockLength

                Loop

                mDataOK = True
            Else
                mDataOK = False
            End If

        Catch mExceptionObj

            mDataOK = False

        End Try
        DecoderTotalReadData = mDataOK

    End Function

    ''' <summary>
    ''' Little-endian: {&amp;H34, &amp;H12, &amp;H01} gives &amp;H011234 = 70196. The array needs at
    ''' least three elements.
    ''' </summary>
    Public Function ThreeByteDataToInteger(ByRef vByteArray() As Byte) As Integer
        ThreeByteDataToInteger = vByteArray(0) + vByteArray(1) * &H100 + vByteArray(2) * &H10000
    End Function
    ''' <summary>
    ''' Little-endian: {&amp;H10, &amp;H01} gives 272.
    ''' </summary>
    Public Function TwoByteDataToInteger(ByRef vByteArray() As Byte) As Integer
        TwoByteDataToInteger = vByteArray(0) + vByteArray(1) * &H100
    End Function

    ''' <summary>
    ''' Serves as the upper bound in LoadData's size checks; a stream that cannot seek reports
    ''' Long.MaxValue, so those checks cannot reject it.
    ''' </summary>
    Private Function RemainingBytes(ByVal vBinReader As BinaryReader) As Long
        If vBinReader.BaseStream.CanSeek Then
            Return vBinReader.BaseStream.Length - vBinReader.BaseStream.Position
        End If
        Return Long.MaxValue
    End Function

    ''' <summary>
    ''' Decodes the header with GetCRCDecoderData_Aux, using a key that starts at vCRCIndex and
    ''' rises by one per byte, then checks it with CheckCRCSum. Fields are read in a fixed order
    ''' from an offset held in the first byte, and numbers are little-endian. Returns False on a
    ''' failed check, an unaccepted tool version or any error.
    ''' </summary>
    Private Function FillByteArrayToGDFHHead(ByRef vHeadArray() As Byte, ByVal vCRCIndex As Integer) As Boolean
        '==================
        On Error GoTo ErrorHandler
        '==================
        Dim mByteData() As Byte
        Dim mChar As Byte
        Dim mString As String
        Dim mCRCIndex As Integer
        Dim mCounter As Integer

        Dim mReadPointer As Integer

        FillByteArrayToGDFHHead = False

        ' Decodes into a separate array, leaving vHeadArray as it was read.
        ReDim mByteData(ByteArrayLength(vHeadArray) - 1)

        mCRCIndex = vCRCIndex
        For mCounter = LBound(mByteData) To mByteData.GetUpperBound(0)
            mByteData(mCounter) = GetCRCDecoderData_Aux(CByte(mCRCIndex Mod 256), vHeadArray(mCounter))
            mCRCIndex = mCRCIndex + 1
        Next

        If CheckCRCSum(mByteData, 0, -1) = False Then
            Exit Function
        End If

        '===Get GDFH Structure Size
        mReadPointer = mByteData(LBound(mByteData))        '設定起始 pointer

        ' Fields start at the offset stored in the first decoded byte: a first byte of 3 puts the
        ' 2-byte structure size at bytes 3 and 4.
        mudtFileGDFH.m_GDFHStructureSize = mByteData(mReadPointer) + mByteData(mReadPointer + 1) * &H100
        mReadPointer = mReadPointer + 2

        '=== Get Support Unit Version
        mString = Nothing
        ' The width equals the length of the unit version string read from the file prefix;
        ' reading past the end of the header falls into ErrorHandler.
        For mCounter = 0 To Len(m_SupportUnitVersion) - 1
            mChar = mByteData(mReadPointer + mCounter)
            mString = mString & Chr(mChar)
        Next

        mudtFileGDFH.m_SupportUnitVersion = mString
        mReadPointer = mReadPointer + Len(m_SupportUnitVersion)

        '=== Get DAta Version
        mString = Nothing
        ' The width comes from the data version passed to LoadData.
        For mCounter = 0 To Len(m_FlashDataVersionString) - 1
            mChar = mByteData(mReadPointer + mCounter)
            mString = mString & Chr(mChar)
        Next

        mudtFileGDFH.m_FlashDataVersion = mString
        mReadPointer = mReadPointer + Len(m_FlashDataVersionString)

        '=== 檢查此版本要求"此程式版本最小之需求(Version)必須含有此軟體版本"
        '    例:如果資料檔案中的資料要求 "版本最小之需求(Version)必須為1.000(含)以上, 而此版
        '        本軟體為 1.020 則此版本可用
        '        如果此軟體為 0.800, 則此軟體不夠新但無法用於此資料檔
        mString = Nothing
        ' The width comes from the tool version passed to LoadData; an unaccepted value makes the
        ' function return False.
        For mCounter = 0 To Len(m_SupportToolVersion_Aux) - 1
            mChar = mByteData(mReadPointer + mCounter)
            mString = mString & Chr(mChar)
        Next

        If CheckVersion(m_SupportToolVersion, mString) = True Then
            mudtFileGDFH.m_SupportedToolVersion = mString
        Else
            Exit Function
        End If

        mReadPointer = mReadPointer + Len(m_SupportToolVersion_Aux)

        ' Number of 256-byte blocks in the unit ID area, in four bytes: 02 00 00 00 gives 2.
        mudtFileGDFH.m_UserIDArrayTotalBlocks = mByteData(mReadPointer) + mByteData(mReadPointer + 1) * &H100 + mByteData(mReadPointer + 2) * &H10000 + mByteData(mReadPointer + 3) * &H10000 * &H100
        mReadPointer = mReadPointer + 4

        ' A single byte, so each unit ID record is at most 255 bytes long.
        mudtFileGDFH.m_UserUnitIDSize = mByteData(mReadPointer)
        mReadPointer = mReadPointer + 1

        mudtFileGDFH.m_TotalUserUnitID = mByteData(mReadPointer) + mByteData(mReadPointer + 1) * &H100 + mByteData(mReadPointer + 2) * &H10000 + mByteData(mReadPointer + 3) * &H10000 * &H100
        mReadPointer = mReadPointer + 4

        ' The byte order table is stored raw, one byte per entry; the reordering loops index it
        ' from 0 to 255.
        For mCounter = LocalConstantDefine.ArrayMatrixLowerBoundary To LocalConstantDefine.ArrayMatrixUpperBoundary
            mudtFileGDFH.m_DataMatrixDecoderArray(mCounter) = mByteData(mReadPointer)
            mReadPointer = mReadPointer + 1
        Next

        '===EEP+Flash Block Size
        mudtFileGDFH.m_EEP_FlashBlockSize = mByteData(mReadPointer) + mByteData(mReadPointer + 1) * &H100 + mByteData(mReadPointer + 2) * &H10000 + mByteData(mReadPointer + 3) * &H10000 * &H100
        mReadPointer = mReadPointer + 4

        '===EEPROM Parameter Data Size
        mudtFileGDFH.m_EEPROMParameterDataSize = mByteData(mReadPointer) + mByteData(mReadPointer + 1) * &H100
        mReadPointer = mReadPointer + 2

        mudtFileGDFH.m_FlashDataSize = mByteData(mReadPointer) + mByteData(mReadPointer + 1) * &H100 + mByteData(mReadPointer + 2) * &H10000 + mByteData(mReadPointer + 3) * &H10000 * &H100
        mReadPointer = mReadPointer + 4

        '===
        FillByteArrayToGDFHHead = True

        Exit Function
        '==============
ErrorHandler:
        ' Shows the error text and returns with the result still False, as set at the start.
        MsgBox(Err.Description)

    End Function


End Class
