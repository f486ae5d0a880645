''' <summary>
''' Walks download blocks and unit IDs handed in through the write-only properties. Separate cursors
''' for flash and EEPROM blocks start at -1. The Next functions advance a cursor and the Curr
''' functions re-read the block at it, turning the 0-based cursor into the collection's 1-based
''' index. The collections must be assigned before the totals, the cursors or GetUnitID are used,
''' because these members dereference them.
''' </summary>
Friend Class clsDownLoad_Global
    Private mUnitIDArray As clsUnitIDArray
    Private mFlashDataBlocks As clsDnLdUnitDataArray
    Private mEEPParameterBlocks As clsDnLdUnitDataArray

    Private mDataFileVersion As String
    Private mSupportUnitVersion As String
    ''' <summary>
    ''' Cursor values run from -1 (before the first block) to Count - 1.
    ''' </summary>
    Private mFlashBlockIndex As Integer
    Private mEEPParameterBlockIndex As Integer
    Private mFlag_NewerVersion As Boolean

    Private mErrorMessage As String

    Public Sub New()
        MyBase.New()
        mErrorMessage = Nothing
        EEPParameterBlockIndexReset()
        FlashBlockIndexReset()
    End Sub
    Property DataVersion_Newer() As Boolean
        Get
            DataVersion_Newer = mFlag_NewerVersion
        End Get
        Set(ByVal Value As Boolean)
            mFlag_NewerVersion = Value
        End Set
    End Property
    ''' <summary>
    ''' Stores the reference itself, so later changes its owner makes to the collection show here.
    ''' </summary>
    WriteOnly Property UnitIDArray() As clsUnitIDArray
        Set(ByVal Value As clsUnitIDArray)
            mUnitIDArray = Value
        End Set
    End Property
    WriteOnly Property FlashDataBlocks() As clsDnLdUnitDataArray
        Set(ByVal Value As clsDnLdUnitDataArray)
            mFlashDataBlocks = Value
        End Set
    End Property
    WriteOnly Property EEPParameterBlocks() As clsDnLdUnitDataArray
        Set(ByVal Value As clsDnLdUnitDataArray)
            mEEPParameterBlocks = Value
        End Set
    End Property
    Property DataFileVersion() As String
        Get
            DataFileVersion = mDataFileVersion
        End Get
        Set(ByVal Value As String)
            mDataFileVersion = Value
        End Set
    End Property
    Property ErrorMessage() As String
        Get
            ErrorMessage = mErrorMessage
        End Get
        Set(ByVal Value As String)
            mErrorMessage = Value
        End Set
    End Property

    Public ReadOnly Property TotalFlashBlocks() As Integer
        Get
            TotalFlashBlocks = mFlashDataBlocks.Count
        End Get
    End Property
    Public ReadOnly Property TotalEEPParmBlocks() As Integer
        Get
            TotalEEPParmBlocks = mEEPParameterBlocks.Count
        End Get
    End Property
    Public ReadOnly Property FlashBlockIndex() As Integer
        Get
            FlashBlockIndex = mFlashBlockIndex
        End Get
    End Property
    Public ReadOnly Property EEPParmBlockIndex() As Integer
        Get
            EEPParmBlockIndex = mEEPParameterBlockIndex
        End Get
    End Property
    Public Property UnitProgramVersion() As String
        Get
            UnitProgramVersion = mSupportUnitVersion
        End Get
        Set(ByVal Value As String)
            mSupportUnitVersion = Value
        End Set
    End Property

    ''' <summary>
    ''' Call this before walking the list again; the next NextFlashBlock then returns the first
    ''' block.
    ''' </summary>
    Public Sub FlashBlockIndexReset()
        mFlashBlockIndex = -1
    End Sub
    Public Sub EEPParameterBlockIndexReset()
        mEEPParameterBlockIndex = -1
    End Sub
    Public Function NextFlashBlock() As clsDownloadUnit
        ' With 3 blocks, successive calls return items 1, 2 and 3. A fourth call returns Nothing
        ' and steps the cursor back to 2, so CurrFlashBlock still returns the last block.
        mFlashBlockIndex = mFlashBlockIndex + 1
        If mFlashBlockIndex < mFlashDataBlocks.Count Then
            NextFlashBlock = mFlashDataBlocks(mFlashBlockIndex + 1)
        Else
            mFlashBlockIndex = mFlashBlockIndex - 1
            NextFlashBlock = Nothing
        End If
    End Function
    Public Function CurrFlashBlock() As clsDownloadUnit
        ' Returns Nothing before the first NextFlashBlock, while the cursor is still -1.
        If mFlashBlockIndex < mFlashDataBlocks.Count And mFlashBlockIndex >= 0 Then
            CurrFlashBlock = mFlashDataBlocks(mFlashBlockIndex + 1)
        Else
            CurrFlashBlock = Nothing
        End If
    End Function
    Public Function NextEEPParameterBlock() As clsDownloadUnit
        ' Steps the same way as NextFlashBlock; at the end the cursor stays on the last block.
        mEEPParameterBlockIndex = mEEPParameterBlockIndex + 1
        If mEEPParameterBlockIndex < mEEPParameterBlocks.Count Then
            NextEEPParameterBlock = mEEPParameterBlocks(mEEPParameterBlockIndex + 1)
        Else
            mEEPParameterBlockIndex = mEEPParameterBlockIndex - 1
            NextEEPParameterBlock = Nothing
        End If
    End Function
    Public Function CurrEEPParameterBlock() As clsDownloadUnit
        If mEEPParameterBlockIndex < mEEPParameterBlocks.Count And mEEPParameterBlockIndex >= 0 Then
            CurrEEPParameterBlock = mEEPParameterBlocks(mEEPParameterBlockIndex + 1)
        Else
            CurrEEPParameterBlock = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the first unit ID whose CheckUnitID accepts the text, or Nothing when none does.
    ''' </summary>
    Public Function GetUnitID(ByVal vUnitID As String) As clsUnitID

        Dim vUnitIDItem As clsUnitID
        Dim vFoundUnitID As clsUnitID

        vFoundUnitID = Nothing
        For Each vUnitIDItem In mUnitIDArray
            If vUnitIDItem.CheckUnitID(vUnitID) = True Then
                vFoundUnitID = vUnitIDItem
                Exit For
            End If
        Next

        GetUnitID = vFoundUnitID

    End Function

    ''' <summary>
    ''' The unit's version goes first and the stored version second, the same argument order
    ''' LoadData uses for the tool version.
    ''' </summary>
    Public Function CheckUnitProgramVersion(ByVal vUnitVer As String) As Boolean
        '檢查此連線軟體涵蓋的版本 是否大於資料檔版本
        CheckUnitProgramVersion = CheckVersion(vUnitVer, UnitProgramVersion)

    End Function

End Class
