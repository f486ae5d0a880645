''' <summary>
''' Parses a download data file read through a BinaryReader into a list of unit IDs, a set of EEPROM
''' parameter blocks and a set of flash data blocks. InitSetup allocates the collections and the
''' decoder table that LoadData fills, so it has to run first; the constructor runs it. LoadData
''' checks the tool version, reads a zero-terminated version string and two checked 3-byte fields,
''' then has FillByteArrayToGDFHHead decode a header into the shared mudtFileGDFH structure, whose
''' sizes and 256-entry reorder table drive every later step. The unit-ID area and the block area
''' are each reordered in 256-byte rows with that table and then passed byte by byte through
''' GetCRCDecoderData, with an index that starts at the first checked byte; DecoderTotalReadData
''' then splits the block area into EEPROM and flash chunks. Failures are turned into messages in
''' mErrorMessage and thrown again.
''' </summary>
Friend Class clsELNERO101DnLdData
    
    ''' <summary>
    ''' Set through ToolVersion before LoadData is called; LoadData passes it to CheckVersion
    ''' together with the tool version it is given.
    ''' </summary>
    Private m_SupportToolVersion As String
    Private m_SupportToolVersion_Aux As String
    Private m_FlashDataVersionString As String
    
    Private mFileName As String
    Private mUnitIDArray As clsUnitIDArray
    ''' <summary>
    ''' Filled by DecoderTotalReadData with flash chunks whose addresses start at 0; InitSetup
    ''' replaces it with an empty collection.
    ''' </summary>
    Private mFlashDataBlocks As clsDnLdUnitDataArray
    ''' <summary>
    ''' Filled by DecoderTotalReadData with EEPROM chunks whose addresses start at 112.
    ''' </summary>
    Private mEEPParameterBlocks As clsDnLdUnitDataArray
    
    Private mUnitProgramVersion As String
    Private mDataFileVersion As String
    Private mFlashBlockIndex As Integer
    Private mEEPParameterBlockIndex As Integer
    
    ''' <summary>
    ''' Header state shared by LoadData, FillByteArrayToGDFHHead and DecoderTotalReadData: sizes,
    ''' counts and the reorder table read from the file. Its arrays must be allocated by InitSetup
    ''' before the header is parsed.
    ''' </summary>
    Private mudtFileGDFH As mduFlashDownloadModule.FileGDFH
    Private mErrorMessage As String
    
    
    Private Sub Class_Initialize_Renamed()
        
        ' Uses the root path as the default file name until the caller sets FileName.
        Call InitSetup(("C:\"))
        
    End Sub
    
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    
    ''' <summary>
    ''' Clears and drops all three collections, so UnitIDArray, FlashDataBlocks and
    ''' EEPParameterBlocks return Nothing until InitSetup runs again.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        
        If mUnitIDArray Is Nothing = False Then
            mUnitIDArray.Clear()
            mUnitIDArray = Nothing
        End If
        If mFlashDataBlocks Is Nothing = False Then
            mFlashDataBlocks.Clear()
            mFlashDataBlocks = Nothing
        End If
        If mEEPParameterBlocks Is Nothing = False Then
            mEEPParameterBlocks.Clear()
            mEEPParameterBlocks = Nothing
        End If
        
    End Sub
    
    ''' <summary>
    ''' Resets the object for a new load. It drops any collections from an earlier load, so data
    ''' read before this call is no longer reachable through the properties.
    ''' </summary>
    Public Sub InitSetup(ByVal vFileName As String)
        
        mErrorMessage = Nothing
        Me.FileName = vFileName
        mUnitIDArray = New clsUnitIDArray
        
        mFlashDataBlocks = New clsDnLdUnitDataArray
        mEEPParameterBlocks = New clsDnLdUnitDataArray
        
        ' VB array bounds are inclusive, so each array has ArrayMatrixUpperBoundary + 1 elements.
        ' The header parser writes the decoder table from the lower to the upper boundary, and the
        ' reorder loops read indexes 0 to 255.
        mudtFileGDFH.m_DataMatrixEncoderArray = New Integer(LocalConstantDefine.ArrayMatrixUpperBoundary) {}
        mudtFileGDFH.m_DataMatrixDecoderArray = New Integer(LocalConstantDefine.ArrayMatrixUpperBoundary) {}
        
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
    
    ''' <summary>
    ''' Set only for a tool-version mismatch or malformed file data; other exceptions leave it as it
    ''' was (Nothing after InitSetup).
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            ErrorMessage = mErrorMessage
        End Get
    End Property
    
    Public Property ToolVersion() As String
        Get
            ToolVersion = Me.m_SupportToolVersion
        End Get
        Set(ByVal Value As String)
            Me.m_SupportToolVersion = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Returns the version string that the caller passed to LoadData, not a value read from the
    ''' file.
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
    ''' Reads the whole file in a fixed order. It either returns True or throws, because every
    ''' failing check throws and the catch block throws again, so callers have to catch.
    ''' </summary>
    Public Function LoadData(ByVal vBinReader As System.IO.BinaryReader, ByVal vDataVersion As String, ByVal vToolVersion As String) As Boolean
        
        Dim CRCFirst, HeaderBlocks As Byte
        Dim tBuffer01 As Byte()
        Dim ByteIndex As Integer
        Dim i, j, vCRCIndex As Integer
        Dim tBuffer02 As Byte()
        Dim tRemainDataLen As Integer
        Dim vReturnValue As Boolean = False
        
        Dim vUnitProgramVersion As String
        Dim vLen As Integer
        Dim tOneByteBuf As Byte
        Dim vDeclaredLen As Integer
        
        Try
            mudtFileGDFH.m_FlashDataVersion = vDataVersion
            Me.m_FlashDataVersionString = mudtFileGDFH.m_FlashDataVersion
            Me.m_SupportToolVersion_Aux = vToolVersion
            mudtFileGDFH.m_SupportedToolVersion = Me.m_SupportToolVersion_Aux
            If mduGlobalModule.CheckVersion(Me.m_SupportToolVersion, vToolVersion) = False Then
                Throw New Exception("Tool Version")
            End If
            
            ' BinaryReader reads the two bytes little-endian; the string that follows must have
            ' exactly this many characters.
            vDeclaredLen = vBinReader.ReadUInt16
            vUnitProgramVersion = Nothing
            vLen = 0
            ' Builds the string one byte at a time until a zero byte. The exception is thrown once
            ' a 502nd non-zero byte has been appended, and a stream that ends early makes ReadByte
            ' throw.
            tOneByteBuf = vBinReader.ReadByte
            Do While tOneByteBuf <> 0
                vUnitProgramVersion = vUnitProgramVersion & Chr(tOneByteBuf)
                tOneByteBuf = vBinReader.ReadByte
                vLen = vLen + 1
                If vLen > 501 Then
                    Throw New Exception("File Error")
                End If
            Loop
            ' Len of Nothing is 0, so an empty string is accepted only when the declared length is
            ' 0. For example, the bytes for "V1.0" followed by a zero, with a declared length of
            ' 4, are accepted.
            If (Len(vUnitProgramVersion) <= 501) And (Len(vUnitProgramVersion) = vDeclaredLen) Then
                mudtFileGDFH.m_SupportUnitVersion = vUnitProgramVersion
            Else
                tBuffer02 = Nothing
                Throw New Exception("AbnormalFileData")
            End If
            ByteIndex = 0
            ' ReDim tBuffer01(2) makes three elements, so ReadBytes asks for three bytes, and
            ' CheckCRCSum is run over all of them.
            ReDim tBuffer01(2)
            tBuffer01 = vBinReader.ReadBytes(tBuffer01.Length)
            If mduGlobalModule.CheckCRCSum(tBuffer01, 0, -1) = False Then
                tBuffer02 = Nothing
                Throw New Exception("AbnormalFileData")
            End If
            ' The first byte of the first checked triple seeds the decoding index for the header,
            ' the unit-ID area and the block area.
            CRCFirst = tBuffer01(0)
    
            ReDim tBuffer01(2)
            tBuffer01 = vBinReader.ReadBytes(tBuffer01.Length)
            If mduGlobalModule.CheckCRCSum(tBuffer01, 0, -1) = False Then
                tBuffer02 = Nothing
                Throw New Exception("AbnormalFileData")
            End If
            ' The header length comes from the second triple, decoded with index CRCFirst mod 256.
            ' For example, a decoded value of 2 makes the header read 512 bytes.
            HeaderBlocks = mduGlobalModule.GetCRCDecoderData((CRCFirst + ByteIndex) Mod 256, tBuffer01(0))
            ReDim tBuffer02(HeaderBlocks * 256 - 1)
            tBuffer02 = vBinReader.ReadBytes(tBuffer02.Length)
            ByteIndex = ByteIndex + HeaderBlocks * 256
            If FillByteArrayToGDFHHead(tBuffer02, CRCFirst) = False Then
                tBuffer02 = Nothing
                Throw New Exception("AbnormalFileData")
            End If
            
            ' The product is computed in Long so a large block count cannot overflow Integer. On a
            ' stream that cannot seek, RemainingDataLength returns Long.MaxValue and this check
            ' always passes.
            If CLng(mudtFileGDFH.m_UserIDArrayTotalBlocks) * 256 > RemainingDataLength(vBinReader) Then
                tBuffer02 = Nothing
                Throw New Exception("AbnormalFileData")
            End If
            ReDim tBuffer01(255)
            ReDim tBuffer02(mudtFileGDFH.m_UserIDArrayTotalBlocks * 256 - 1)
            tBuffer02 = vBinReader.ReadBytes(tBuffer02.Length)
            ' Uses the number of bytes actually returned, which can be smaller than requested at
            ' the end of the stream.
            tRemainDataLen = tBuffer02.Length
            ' Every unit ID must fit in the area that was read; for example, 10 IDs of 16 bytes
            ' need 160 bytes, which fits in one 256-byte block.
            If CLng(mudtFileGDFH.m_TotalUserUnitID) * CLng(mudtFileGDFH.m_UserUnitIDSize) > tRemainDataLen Then
                tBuffer02 = Nothing
                Throw New Exception("AbnormalFileData")
            End If
            
            ' Reorders each full 256-byte row: the byte at position j moves to position
            ' DecoderArray(j) in the scratch row, which is then copied back. A short trailing row
            ' is not reordered.
            For i = 0 To ((tRemainDataLen \ 256) - 1)
                For j = 0 To 255
                    tBuffer01(mudtFileGDFH.m_DataMatrixDecoderArray(j)) = tBuffer02(i * 256 + j)
                Next
                For j = 0 To 255
                    tBuffer02(i * 256 + j) = tBuffer01(j)
                Next
            Next

            ' After reordering, each byte is decoded with an index that starts at CRCFirst and
            ' goes up by one per byte, mod 256, just as the header was decoded.
            vCRCIndex = CRCFirst
            For j = 0 To tBuffer02.GetUpperBound(0)
                tBuffer02(j) = mduGlobalModule.GetCRCDecoderData(vCRCIndex Mod 256, tBuffer02(j))
                vCRCIndex = vCRCIndex + 1
            Next
            
            mUnitIDArray.Clear()
            ' The same buffer object is refilled and passed to Add_Old for each entry.
            ReDim tBuffer01(mudtFileGDFH.m_UserUnitIDSize - 1)
            For i = 0 To mudtFileGDFH.m_TotalUserUnitID - 1
                System.Array.Copy(tBuffer02, i * mudtFileGDFH.m_UserUnitIDSize, tBuffer01, 0, mudtFileGDFH.m_UserUnitIDSize)
                Call mUnitIDArray.Add_Old(tBuffer01, 8, 3, "")
            Next i
            tBuffer02 = Nothing
            ' --- FlashBlockData ---
            tRemainDataLen = mudtFileGDFH.m_EEP_FlashBlockSize
            ' Rounds the block area up to a whole number of 256-byte rows; for example, 1000
            ' becomes 1024.
            tRemainDataLen = ((tRemainDataLen + 255) \ 256) * 256
            If CLng(tRemainDataLen) > RemainingDataLength(vBinReader) Then
                tBuffer02 = Nothing
                Throw New Exception("AbnormalFileData")
            End If
            ReDim tBuffer01(tRemainDataLen - 1)
            tBuffer01 = vBinReader.ReadBytes(tBuffer01.Length)
            ' Reordering, the checksum test, decoding and splitting into chunks all happen inside
            ' DecoderTotalReadData, on this buffer in place.
            If DecoderTotalReadData(tBuffer01, CRCFirst) = True Then
                vReturnValue = True
            Else
                tBuffer02 = Nothing
                Throw New Exception("AbnormalFileData")
            End If
        Catch expError As Exception
            ' Only these two message texts get a user message. The new exception keeps just the
            ' message text, so callers can tell failures apart only by that text.
            If expError.Message = "Tool Version" Then
                mErrorMessage = gcsz_Message_LoadData_Error_IncorrectToolVersion
                
            ElseIf expError.Message = "AbnormalFileData" Then
                mErrorMessage = gcsz_Message_LoadData_Error_AbnormalFileData
                
            End If
            Throw New Exception(expError.Message)
        End Try
        LoadData = vReturnValue
        
    End Function
    
    ''' <summary>
    ''' Returns False instead of throwing. vByteData is changed in place, so after a failure the
    ''' caller's array may be reordered or partly decoded, and the collections may be partly filled.
    ''' </summary>
    Private Function DecoderTotalReadData(ByRef vByteData As Byte(), ByVal vCRCFirst As Byte) As Boolean
        Dim tBuffer01 As Byte()
        Dim DnLdUnit As clsDownloadUnit
        Dim vAddress As Integer
        Dim i, j, k As Integer
        Dim vByteOffset As Integer
        Dim vReturnValue As Boolean = False
        Dim vDataLength As Integer
        
        ' --- DecoderData for DataMatrix and CRC ---
        Try
            ' EEPROM chunk addresses are this base plus their offset in the data, so the first
            ' chunk gets 112.
            vAddress = 112
            vDataLength = vByteData.Length

            ReDim tBuffer01(255)
            ' Same 256-byte row reordering as LoadData uses for the unit-ID area. Here the
            ' checksum is tested after reordering but before the byte-by-byte decoding.
            For j = 0 To ((vDataLength \ 256) - 1)
                For k = 0 To 255
                    tBuffer01(mudtFileGDFH.m_DataMatrixDecoderArray(k)) = vByteData(j * 256 + k)
                Next
                For k = 0 To 255
                    vByteData(j * 256 + k) = tBuffer01(k)
                Next
            Next
            
            ' Both declared sizes must fit in the buffer together, so that the copies below stay
            ' within its bounds.
            If mduGlobalModule.CheckCRCSum(vByteData, 0, -1) = True AndAlso _
               CLng(mudtFileGDFH.m_EEPROMParameterDataSize) + CLng(mudtFileGDFH.m_FlashDataSize) <= vByteData.Length Then
                vByteOffset = 0
                For i = vByteData.GetLowerBound(0) To vByteData.GetUpperBound(0)
                    ' The index is CRCFirst at offset 0 and goes up by one per byte, wrapping at
                    ' 256.
                    vByteData(i) = GetCRCDecoderData((vByteOffset + vCRCFirst) Mod 256, vByteData(i))
                    vByteOffset = vByteOffset + 1
                Next
                
                mEEPParameterBlocks.Clear()
                ' From here vByteOffset is the read position in vByteData. It carries on from
                ' the end of the EEPROM part into the flash part.
                vByteOffset = 0
                ' Splits the EEPROM part into chunks of gc_EEPROM_DownLoadUnitSize, with a shorter
                ' last chunk. If that size were 128 and the EEPROM size 300, the chunks would be
                ' 128, 128 and 44 bytes at addresses 112, 240 and 368.
                Do While vByteOffset < mudtFileGDFH.m_EEPROMParameterDataSize
                    If (vByteOffset + FlashRomConst.gc_EEPROM_DownLoadUnitSize) <= mudtFileGDFH.m_EEPROMParameterDataSize Then
                        k = FlashRomConst.gc_EEPROM_DownLoadUnitSize
                    Else
                        k = mudtFileGDFH.m_EEPROMParameterDataSize - vByteOffset
                    End If
                    
                    ' A new array is made for each chunk, so each unit gets its own data array.
                    ReDim tBuffer01(k - 1)
                    System.Array.Copy(vByteData, vByteOffset, tBuffer01, 0, tBuffer01.Length)
                    DnLdUnit = mEEPParameterBlocks.Add("")
                    With DnLdUnit
                        .Address = vByteOffset + vAddress
                        .DownLoadData = tBuffer01
                    End With
                    tBuffer01 = Nothing
                    vByteOffset = vByteOffset + k
                Loop
                
                ' ============= FlashDataBlocks =============
                
                mFlashDataBlocks.Clear()
                vAddress = 0
                ' The flash part begins in vByteData right after the EEPROM bytes, because
                ' vByteOffset is not reset, while flash addresses restart at 0. A flash size of 0
                ' adds no blocks and still returns True.
                Do While vAddress < mudtFileGDFH.m_FlashDataSize
                    If (vAddress + FlashRomConst.gc_DownLoadUnitSize_Old) <= mudtFileGDFH.m_FlashDataSize Then
                        k = FlashRomConst.gc_DownLoadUnitSize_Old
                    Else
                        k = mudtFileGDFH.m_FlashDataSize - vAddress
                    End If
                    
                    ReDim tBuffer01(k - 1)
                    ' The copy length is what ByteArrayLength reports for the new chunk buffer.
                    System.Array.Copy(vByteData, vByteOffset, tBuffer01, 0, mduGlobalModule.ByteArrayLength(tBuffer01))
                    DnLdUnit = mFlashDataBlocks.Add("")
                    With DnLdUnit
                        .Address = vAddress
                        .DownLoadData = tBuffer01
                    End With
                    tBuffer01 = Nothing
                    vByteOffset = vByteOffset + k
                    vAddress = vAddress + k
                Loop
                vReturnValue = True
            Else
                vReturnValue = False
                
            End If
            
        Catch expError As Exception
            ' Any exception here, such as an index out of range, is reported only as False.
            vReturnValue = False
        End Try
        DecoderTotalReadData = vReturnValue
    End Function
    ''' <summary>
    ''' Gives the bytes left in a seekable stream; when the length cannot be known it returns
    ''' Long.MaxValue, so size checks never reject.
    ''' </summary>
    Private Function RemainingDataLength(ByVal vBinReader As System.IO.BinaryReader) As Long
        If vBinReader.BaseStream.CanSeek Then
            Return vBinReader.BaseStream.Length - vBinReader.BaseStream.Position
        End If
        Return Long.MaxValue
    End Function
    Public Function ThreeByteDataToInteger(ByRef vByteArray As Byte()) As Integer
        ' Little-endian: bytes 01 02 03 (hex) give 030201 hex, which is 197121. Each byte is
        ' converted with CInt first, so the sum is computed as Integer.
        ThreeByteDataToInteger = CInt(vByteArray(0)) + CInt(vByteArray(1)) * &H100S + CInt(vByteArray(2)) * &H10000
    End Function
    Public Function TwoByteDataToInteger(ByRef vByteArray As Byte()) As Integer
        ' Little-endian: bytes 34 12 (hex) give 1234 hex, which is 4660.
        TwoByteDataToInteger = CInt(vByteArray(0)) + CInt(vByteArray(1)) * &H100S
    End Function
    
    ''' <summary>
    ''' Decodes into a copy, so vHeadArray is left unchanged. Fields are read little-endian in this
    ''' order: 2-byte structure size, 3-byte block count, 1-byte ID size, 3-byte ID count, the
    ''' decoder table, 3-byte block-area size, 2-byte EEPROM size and 3-byte flash size.
    ''' </summary>
    Private Function FillByteArrayToGDFHHead(ByRef vHeadArray As Byte(), ByVal vCRCIndex As Integer) As Boolean
        
        Dim vByteBuff As Byte()
        Dim vCurrCRCIndex, i, j, k As Integer
        Dim vReturnValue As Boolean = False
        
        Try
            ReDim vByteBuff(vHeadArray.Length - 1)
            vCurrCRCIndex = vCRCIndex
            For i = vByteBuff.GetLowerBound(0) To vByteBuff.GetUpperBound(0)
                vByteBuff(i) = mduGlobalModule.GetCRCDecoderData(vCurrCRCIndex Mod 256, vHeadArray(i))
                vCurrCRCIndex = vCurrCRCIndex + 1
            Next
            ' The checksum covers the whole decoded header. A header too short for the field
            ' layout makes an index out of range, which the catch turns into False, and the fields
            ' written before that keep their new values.
            If mduGlobalModule.CheckCRCSum(vByteBuff, 0, -1) = True Then
                j = vByteBuff.GetLowerBound(0)
                mudtFileGDFH.m_GDFHStructureSize = (vByteBuff(j + 1) * &H100 + vByteBuff(j))
                j = j + 2
                mudtFileGDFH.m_UserIDArrayTotalBlocks = (vByteBuff(j + 2) * &H10000 + vByteBuff(j + 1) * &H100 + vByteBuff(j))
                j = j + 3
                mudtFileGDFH.m_UserUnitIDSize = (vByteBuff(j))
                j = j + 1
                mudtFileGDFH.m_TotalUserUnitID = (vByteBuff(j + 2) * &H10000 + vByteBuff(j + 1) * &H100 + vByteBuff(j))
                j = j + 3
                For k = LocalConstantDefine.ArrayMatrixLowerBoundary To LocalConstantDefine.ArrayMatrixUpperBoundary
                    ' Table entries are single bytes (0 to 255), so they are always valid indexes
                    ' into the 256-byte scratch rows used for reordering.
                    mudtFileGDFH.m_DataMatrixDecoderArray(k) = vByteBuff(j)
                    j = j + 1
                Next
                mudtFileGDFH.m_EEP_FlashBlockSize = (vByteBuff(j + 2) * &H10000 + vByteBuff(j + 1) * &H100 + vByteBuff(j))
                j = j + 3
                mudtFileGDFH.m_EEPROMParameterDataSize = (vByteBuff(j + 1) * &H100 + vByteBuff(j))
                j = j + 2
                mudtFileGDFH.m_FlashDataSize = (vByteBuff(j + 2) * &H10000 + vByteBuff(j + 1) * &H100 + vByteBuff(j))
                j = j + 3
                
                vReturnValue = True
            Else
                vReturnValue = False
                
            End If
        Catch expError As Exception
            vReturnValue = False
            
        End Try
        FillByteArrayToGDFHHead = vReturnValue
        
    End Function
    
End Class
