' Shared declarations and helpers for a block-by-block download exchange with a device. The enums
' name the block steps, device replies, machine states and events, and a set of table-driven
' checksums and byte-packing routines build and check frames. Outgoing data is written into a byte
' array by the Fill* routines, each taking a write position and returning the next one; incoming
' data is read back by the Load* routines, which advance a ByRef position. CRC16_2 is the core
' 16-bit check, which GetCRCSum and CheckCRCSum call on a copied slice of a message, while SumCRC8
' and GetIntelTableSum give two other byte checksums. The module-level byte tables are shared
' state read by these checksum routines.
Imports VB = Microsoft.VisualBasic

Module mduGlobalModule
    '--MyTimingFunction--
    '--宣告全域資料為搜尋韌體版本號----->

    '  BlockStatus 4 Notify Unit

    Public Structure BlockOperHeader   '各 Step 所使用的參數設定
        ''' <summary>
        ''' Fields of one block step record. mintBlockType takes values from enuBlockType, whose
        ''' step order GetNextBlockType defines. mintResponseCondition records which
        ''' enuResponCondition case a reply fell into.
        ''' </summary>
        Public mblnBlockAbort As Boolean
        Public mblnBlockDataValid As Boolean
        Public mintBlockType As enuBlockType
        Public mintSubBlockNo As Integer
        Public mstrBlockStatusString As String
        Public mbytBlockByteData() As Byte
        Public mbytRetryCounter As Integer
        Public mintResponseCondition As enuResponCondition
    End Structure

    '[Enum] 設定階段意義
    Public Enum enuBlockType
        ''' <summary>
        ''' GetNextBlockType walks these in the order Hello, Start, IDCheck, MapDataCommand, Datas,
        ''' EndOfData, EndOfDownload, then back to BlockNullType. BlockTypeDatas sits between
        ''' MapDataCommand and EndOfData in that walk even though its value is far above both.
        ''' </summary>
        BlockNullType = &H0
        BlockTypeHelloMessage = &H1     'First Layer 設爲 Application
        BlockTypeStartMessage = &H2
        BlockTypeIDCheck = &H3
        BlockTypeMapDataCommand = &H4
        BlockTypeEndOfData = &H5            '此 Last Block  設爲任何 unit Link Unit 錯誤，(Device 不回應) 的調整狀態！
        BlockTypeEndOfDownload = &H6
        BlockTypeDatas = 100000            'First Layer 設爲 Application
    End Enum

    Public Enum enuUnitSysOption
        ''' <summary>
        ''' Each member is a single distinct bit, so options combine with Or into one byte and can
        ''' be tested with GetBitField or changed with SetBitField.
        ''' </summary>
        enuSysOption_AutoPlayAlarmNo = &H1          '當有發生警報，是否自動顯示。
        enuSysOption_Bit1 = &H2
        enuSysOption_Bit2 = &H4
        enuSysOption_Bit3 = &H8
        enuSysOption_Bit4 = &H10
        enuSysOption_Bit5 = &H20
        enuSysOption_Bit6 = &H40
        enuSysOption_Bit7 = &H80
    End Enum

    Public Enum enuWorkingStats
        ''' <summary>
        ''' One distinct bit per member, so several status conditions can be held in one byte and
        ''' read with GetBitField.
        ''' </summary>
        enuError_ROMID = &H1
        enuError_EEP = &H2
        enuError_UID = &H4
        enuError_UnitInfo = &H8
        enuError_Flash = &H10
        enuError_13 = &H20
        enuError_14 = &H40
        enuError_LicenseOver = &H80
    End Enum

    Public Enum enuDeviceResponse   '*>[29E] 旧的定义保留
        '[Enum] 回傳指令
        DeviceNoResponse = 0    '沒有回應或資料錯誤
        ''' <summary>
        ''' ACK is 1 and NACK is 2 here, while enuResponCondition swaps them (NACK 1, ACK 2), so
        ''' values must not be converted between the two enums by number.
        ''' </summary>
        DeviceACK = 1           '允許下個步驟
        DeviceNACK = 2          '資料錯誤DeviceACK
        DeviceWithData = 3      '回傳資料
        DeviceResponUnknow = 4  '回傳的首個字元, 不是A, Y, N, 2.
    End Enum

    Public Enum enuResponCondition
        enuNoResponse = 0       '沒有回應或資料錯誤
        enuNACKResponse = 1     '資料錯誤
        enuACKResponse = 2      '允許下個步驟
        enuDataResponseWithChecksum = 3 '回傳資料並已求和測試為正確
        enuDataResponseWithoutAnyCheck = 4 '回應旳資料【不】做任何求和與相等測試
    End Enum

    Public Enum enuUnitTimeOutInterval      '各種設備過時值
        '*>[30H] [20091119] 由於Feedback 資料傳入，必須支援 65秒timeout
        UnitNoResponseInterval = -1
        ResponseNormalTimeOut = 300                 'Device delay 3 Seconds
        ResponseLongTimeOut = 2000                  'Device delay 20 Seconds
        '*>[38I] [20100322]
        '   檢通訊時間調整為 55秒使用！
        '*>[55] [20110113]
        '   恢復為 65 秒
        ResponseLongLongTimeOut = 55000
        ResponseLongLongTimeOutx = 65000
    End Enum

    Public Enum enuFrameSpaceInterval
        ResponseShortInterval = 5                   'Device delay 500 mS
        ResponseNormalInterval = 10                 'Device delay 1.0 Seconds
        ResponseLongInterval = 20                   'Device delay 2 Seconds
    End Enum

    Public Enum enuCommFrameControlCode
        ''' <summary>
        ''' Byte values that open and close a frame on the link.
        ''' </summary>
        CommFrameHead = &H2
        CommFrameEnd = &H3
    End Enum

    Public Enum enuCommConnect
        Comm_Close = &H0
        Comm_Open = &H1
    End Enum

    '[Enum] Device 內部狀態機
    Public Enum enuStateMachine
        ''' <summary>
        ''' Each state has an explicit value, running 0 to 24 with no gaps or repeats, so adding a
        ''' member means picking an unused number by hand.
        ''' </summary>
        enuMachineState_Ready = 0                       '初始値
        enuMachineState_AutoScan = 1                    '自動掃瞄中
        enuMachineState_HelloToDevice = 2               '第一次試呼
        enuMachineState_LoadData = 3                    '載入資料中...
        enuMachineState_LinkToDevice = 4                '連接設備中...
        enuMachineState_AttachToDevice_Ext = 5          '開始監測設備中...
        enuMachineState_UpLoadLicenseDate = 6
        enuMachineState_UpLoadUserID = 7
        enuMachineState_UpLoadUnitStats = 8             '載入設備的運作狀態
        enuMachineState_UpLoadUnitProgVer = 9           '載入設備的程式版本
        enuMachineState_SetSecu_1 = 10
        enuMachineState_UpLoadUnitMapVersion = 11       '載入設備的資料版本
        enuMachineState_AttachToDevice = 12             '第二次試呼
        enuMachineState_EraseFlash = 13
        enuMachineState_PrepareFlashDataBlocks = 14     'OK, 試呼需要
        enuMachineState_DownloadFlashDataBlocks = 15 '針對該 Block 要求下載 Flash Block Data
        enuMachineState_PrepareEEPParmBlocks = 16       '告知要做 EEX Data Block
        enuMachineState_DownLoadEEParmBlocks = 17       '針對該 Block 要求下載 EEX Block Data
        enuMachineState_DownLoad_FCBData = 18           '針對 Panel assign unit data, Pannel 有效
        enuMachineState_CheckLicenseDates = 19
        enuMachineState_SetSecu_2 = 20
        enuMachineState_DownLoadLicenseDate = 21
        enuMachineState_ResetDevice = 22
        enuMachineState_DoWait = 23
        enuMachineState_WaitDeviceOK = 24               'Device的開機作業已經完成 
    End Enum

    '[Enum] 工作事件
    Public Enum envWorkingEvent
        ''' <summary>
        ''' Being 0, enuIDSetState_Null is also the value an unassigned variable of this type holds.
        ''' </summary>
        enuIDSetState_Null = 0
        enuAutoRunningTimer = 1         '自動掃瞄中
        enuOneSecondTimer = 2           '一秒計時器
        enuReceivedUnitMessage = 3      '收到設備來物件
        enuFrameTrxEnd = 4              '已收完整一物件，開始處理
        enuFrameTimeOut = 5             '物件尚未完成，此時來一秒計時器！
        enuAutoScanRequest = 6
        enuHelloToDeviceRequest = 7
        enuBrowserMapFileRequest = 8
        enuStartDownLoadRequest = 9
    End Enum

    Public Enum enuHelpMessage
        ''' <summary>
        ''' None is -1, so an unassigned variable of this type holds 0, which is ToolVersion rather
        ''' than None.
        ''' </summary>
        enuHlpMsg_None = -1
        enuHlpMsg_ToolVersion = 0
        enuHlpMsg_DataFileName = 1
        enuHlpMsg_DataVersion = 2
        enuHlpMsg_UnitID = 3
        enuHlpMsg_OperMsg = 4
    End Enum

    Public Enum enuCheckID
        enuCheckID_No = &H0
        enuCheckID_Yes = &H1
        enuCheckID_ByFlashDataVersion = &H2
    End Enum

    Public Enum enuDownLoadStatus
        ''' <summary>
        ''' enuDownLoad_Null is 0 and therefore the default of an unassigned status variable.
        ''' </summary>
        enuDownLoad_Null = &H0
        enuDownLoad_Progress = &H1
        enuDownLoad_OK = &H2
        enuDownLoad_Error = &H3
    End Enum

    ''' <summary>
    ''' Link unit addresses take 4 bytes in the new layout and 3 in the old; FillThreeByteData and
    ''' LoadThreeData handle a 3-byte value.
    ''' </summary>
    Public Const gcLinkUnitAddressSize_New As Integer = 4
    Public Const gcLinkUnitAddressSize_Old As Integer = 3    '*>[27] 需要支援 3 Bytes 'Device 位址地 Byte 數

    ''' <summary>
    ''' Holds the two bytes CRC16_2 leaves in HiSum and LowSum; Sum_OK treats a record with both
    ''' bytes zero as a passing check.
    ''' </summary>
    Public Structure stCRC16
        Public mCRCSum16Low As Byte
        Public mCRCSum16Hi As Byte
    End Structure
    Public Const gc_TimeoutUnitInterval As Integer = 100
    Public Const gc_TimeOutMaxCounter As Integer = 3
    Public Const gc_FrameSpaceTimeMax As Integer = &H50

    '------------------全域變數--------------------
    Public m_HSK_CRC_8_Tbl() As Byte = {
        &H0, &H5E, &HBC, &HE2, &H61, &H3F, &HDD, &H83, &HC2, &H9C, &H7E, &H20, &HA3, &HFD, &H1F, &H41,
        &H9D, &HC3, &H21, &H7F, &HFC, &HA2, &H40, &H1E, &H5F, &H1, &HE3, &HBD, &H3E, &H60, &H82, &HDC,
        &H23, &H7D, &H9F, &HC1, &H42, &H1C, &HFE, &HA0, &HE1, &HBF, &H5D, &H3, &H80, &HDE, &H3C, &H62,
        &HBE, &HE0, &H2, &H5C, &HDF, &H81, &H63, &H3D, &H7C, &H22, &HC0, &H9E, &H1D, &H43, &HA1, &HFF,
        &H46, &H18, &HFA, &HA4, &H27, &H79, &H9B, &HC5, &H84, &HDA, &H38, &H66, &HE5, &HBB, &H59, &H7,
        &HDB, &H85, &H67, &H39, &HBA, &HE4, &H6, &H58, &H19, &H47, &HA5, &HFB, &H78, &H26, &HC4, &H9A,
        &H65, &H3B, &HD9, &H87, &H4, &H5A, &HB8, &HE6, &HA7, &HF9, &H1B, &H45, &HC6, &H98, &H7A, &H24,
        &HF8, &HA6, &H44, &H1A, &H99, &HC7, &H25, &H7B, &H3A, &H64, &H86, &HD8, &H5B, &H5, &HE7, &HB9,
        &H8C, &HD2, &H30, &H6E, &HED, &HB3, &H51, &HF, &H4E, &H10, &HF2, &HAC, &H2F, &H71, &H93, &HCD,
        &H11, &H4F, &HAD, &HF3, &H70, &H2E, &HCC, &H92, &HD3, &H8D, &H6F, &H31, &HB2, &HEC, &HE, &H50,
        &HAF, &HF1, &H13, &H4D, &HCE, &H90, &H72, &H2C, &H6D, &H33, &HD1, &H8F, &HC, &H52, &HB0, &HEE,
        &H32, &H6C, &H8E, &HD0, &H53, &HD, &HEF, &HB1, &HF0, &HAE, &H4C, &H12, &H91, &HCF, &H2D, &H73,
        &HCA, &H94, &H76, &H28, &HAB, &HF5, &H17, &H49, &H8, &H56, &HB4, &HEA, &H69, &H37, &HD5, &H8B,
        &H57, &H9, &HEB, &HB5, &H36, &H68, &H8A, &HD4, &H95, &HCB, &H29, &H77, &HF4, &HAA, &H48, &H16,
        &HE9, &HB7, &H55, &HB, &H88, &HD6, &H34, &H6A, &H2B, &H75, &H97, &HC9, &H4A, &H14, &HF6, &HA8,
        &H74, &H2A, &HC8, &H96, &H15, &H4B, &HA9, &HF7, &HB6, &HE8, &HA, &H54, &HD7, &H89, &H6B, &H35
    }    '*>[29] [20091020] 增加監督資料
    ''' <summary>
    ''' Sixteen bytes, read only through SupervisorByteArray and the copies it returns; the array
    ''' must keep at least 16 entries because that routine indexes 0 to &amp;HF without checking.
    ''' </summary>
    Public mSupervisorCode() As Byte = {
        &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0
    }    '*>[29] [20091020] 增加監督資料
    ''' <summary>
    ''' Lookup table for CRC16_2, indexed by the running high byte Xor the next message byte, so it
    ''' needs an entry for every byte value 0 to 255. Its entry is Xor-ed with the running low byte
    ''' to form the new high byte.
    ''' </summary>
    Public auchCRCHiTable() As Byte = {
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40,
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41,
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41,
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40,
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41,
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40,
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40,
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41,
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41,
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40,
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40,
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41,
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40,
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41,
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41,
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40
    }
    ''' <summary>
    ''' Companion table for CRC16_2: the entry at the same index becomes the new low byte directly.
    ''' GetCRCDecoderData also reads it.
    ''' </summary>
    Public auchCRCLoTable() As Byte = {
        &H0, &HC0, &HC1, &H1, &HC3, &H3, &H2, &HC2, &HC6, &H6, &H7, &HC7, &H5, &HC5, &HC4, &H4,
        &HCC, &HC, &HD, &HCD, &HF, &HCF, &HCE, &HE, &HA, &HCA, &HCB, &HB, &HC9, &H9, &H8, &HC8,
        &HD8, &H18, &H19, &HD9, &H1B, &HDB, &HDA, &H1A, &H1E, &HDE, &HDF, &H1F, &HDD, &H1D, &H1C, &HDC,
        &H14, &HD4, &HD5, &H15, &HD7, &H17, &H16, &HD6, &HD2, &H12, &H13, &HD3, &H11, &HD1, &HD0, &H10,
        &HF0, &H30, &H31, &HF1, &H33, &HF3, &HF2, &H32, &H36, &HF6, &HF7, &H37, &HF5, &H35, &H34, &HF4,
        &H3C, &HFC, &HFD, &H3D, &HFF, &H3F, &H3E, &HFE, &HFA, &H3A, &H3B, &HFB, &H39, &HF9, &HF8, &H38,
        &H28, &HE8, &HE9, &H29, &HEB, &H2B, &H2A, &HEA, &HEE, &H2E, &H2F, &HEF, &H2D, &HED, &HEC, &H2C,
        &HE4, &H24, &H25, &HE5, &H27, &HE7, &HE6, &H26, &H22, &HE2, &HE3, &H23, &HE1, &H21, &H20, &HE0,
        &HA0, &H60, &H61, &HA1, &H63, &HA3, &HA2, &H62, &H66, &HA6, &HA7, &H67, &HA5, &H65, &H64, &HA4,
        &H6C, &HAC, &HAD, &H6D, &HAF, &H6F, &H6E, &HAE, &HAA, &H6A, &H6B, &HAB, &H69, &HA9, &HA8, &H68,
        &H78, &HB8, &HB9, &H79, &HBB, &H7B, &H7A, &HBA, &HBE, &H7E, &H7F, &HBF, &H7D, &HBD, &HBC, &H7C,
        &HB4, &H74, &H75, &HB5, &H77, &HB7, &HB6, &H76, &H72, &HB2, &HB3, &H73, &HB1, &H71, &H70, &HB0,
        &H50, &H90, &H91, &H51, &H93, &H53, &H52, &H92, &H96, &H56, &H57, &H97, &H55, &H95, &H94, &H54,
        &H9C, &H5C, &H5D, &H9D, &H5F, &H9F, &H9E, &H5E, &H5A, &H9A, &H9B, &H5B, &H99, &H59, &H58, &H98,
        &H88, &H48, &H49, &H89, &H4B, &H8B, &H8A, &H4A, &H4E, &H8E, &H8F, &H4F, &H8D, &H4D, &H4C, &H8C,
        &H44, &H84, &H85, &H45, &H87, &H47, &H46, &H86, &H82, &H42, &H43, &H83, &H41, &H81, &H80, &H40
    }

    '   取得使用者所下的指令，將其毙递出。
    '   參數:Maxargs =此函式所能回傳的最大參數個數，目前
    '   定義為10個。參數値的型態為Variant，值為ParamArray.

    Public Const gcTableSizeForUnitConfig1 As Integer = &H40
    Public Const gcTableSizeForUnitConfig2 As Integer = &H20
    Public Const gcTableSizeForUnitConfig3 As Integer = &H10

    Public Const gcTableSizeForUnitConfig4 As Integer = &H90
    Public Const gcTableSizeForSoundConstant As Integer = &H90

    Public Const gintDownLoadStatusSize As Integer = &HF

    ''' <summary>
    ''' Splits the process command line into comma-separated arguments, returned in a 1-based Object
    ''' array with element 0 left empty. Quotes are removed and only the outer blanks are trimmed,
    ''' so spaces inside an argument are kept. Runs of commas count as one separator, so empty
    ''' fields are skipped. Example: x, "y",,z gives elements 1 to 3 as "x", " y" and "z".
    ''' </summary>
    Public Function GetCommandLine(Optional ByRef MaxArgs = Nothing) As Object
        Dim s As Object
        Dim c, l As Object
        Dim CmdLine As Object
        Dim i As Object
        Dim strChar As Object
        Dim blnInArg As Object
        Dim strTemp As String
        '產生函式的傳回值的大小。
        On Error GoTo CmdLineError
        ' When MaxArgs is omitted or Nothing it becomes 10; because it is ByRef, a variable passed
        ' in is changed too.
        If IsNothing(MaxArgs) Then
            MaxArgs = 10
        End If
        ' Sized for arguments at indexes 1 to MaxArgs; it is trimmed to the real count after the
        ' loop.
        ReDim CmdLine(MaxArgs)
        '初始化變數
        i = 0
        blnInArg = False
        '取得引數列的回傳物件
        s = Command()
        '將回傳物件的內容置入字串s
        '去掉字串內所有雙括號
        s = Replace(s, """", "")
        '將字串s內空白字元去掉
        s = Trim(s)
        '讀取字串s的長度
        l = Len(s)
        '取得所有的指定選項
        For c = 1 To l Step 1
            '取得字串s的第c個字元
            strChar = Mid(s, c, 1)
            '將字串s的每個字元做比較
            If strChar <> "," Then
                ' A non-comma right after a comma, or at the start, opens a new argument. Once
                ' MaxArgs arguments exist the scan stops, so later arguments are dropped while the
                ' last kept one is complete.
                If Not blnInArg Then      '判斷變數是否為真
                    '比較變數i與 MaxArgs
                    If i = MaxArgs Then Exit For         '當i=maxargs時離開for..next迴圈
                    '變數互相累加
                    i = i + 1                   '當不符合任一條件時將變數i+1
                    blnInArg = True             '將變數blnInArg設定為"TRUE"
                End If                        '結束if敘述
                ' Concatenating onto Nothing gives just the character, so each slot starts empty
                ' without explicit initialisation.
                CmdLine(i) = CmdLine(i) & strChar  '將得到的值帶入cmdlist(i)
            Else                                  '設定else條件
                blnInArg = False
                '變數blnInArg設為false
            End If                                 '結束if敘述
        Next c
        '判斷變數i是否大於等於1
        If i >= 1 Then
            ' Shrinks the array to indexes 0 to i, keeping the collected values.
            ReDim Preserve CmdLine(i)
        Else
            ' With no argument found, callers still get element 1 as an empty string.
            ReDim CmdLine(1)
            CmdLine(1) = ""
        End If
        GetCommandLine = CmdLine
        Exit Function
CmdLineError:
        strTemp = Err.Description
        ' On any error the partial result is discarded and the same empty-argument shape is
        ' returned.
        ReDim CmdLine(1)
        CmdLine(1) = ""
        GetCommandLine = CmdLine
    End Function


    ''' <summary>
    ''' Table-driven 8-bit checksum. Starting from 0, each byte is Xor-ed with the running value,
    ''' and the result indexes m_HSK_CRC_8_Tbl to give the new running value. It runs over every
    ''' element of puchMsg from its lower to its upper bound.
    ''' </summary>
    Public Function SumCRC8(ByRef puchMsg() As Byte, ByRef usDataLen As Integer) As Byte
        '// ***********************************************
        '// 計算 Device 所用的 SUM CRC
        '//  puchMsg : 資料串列
        '//  usDataLen : 所需求算的資數
        '// ***********************************************

        Dim i As Integer
        Dim CRC8Value As Byte   '*>[29] [20091022]
        CRC8Value = 0
        For i = puchMsg.GetLowerBound(0) To puchMsg.GetUpperBound(0)
            ' The index is a Byte Xor a Byte, so it always falls within the table's 256 entries.
            CRC8Value = m_HSK_CRC_8_Tbl(CRC8Value Xor puchMsg(i))
        Next

        SumCRC8 = CRC8Value
    End Function


    ''' <summary>
    ''' Table-driven 16-bit CRC over at most the first usDataLen elements of puchMsg, with both
    ''' running bytes starting at &amp;HFF. Each step indexes both tables with the high byte Xor the
    ''' data byte. The new high byte is the old low byte Xor the Hi-table entry, and the new low
    ''' byte is the Lo-table entry. If usDataLen exceeds the array, the loop ends at the upper
    ''' bound.
    ''' </summary>
    Public Function CRC16_2(ByRef puchMsg() As Byte, ByRef usDataLen As Integer, _
            ByRef HiSum As Byte, ByRef LowSum As Byte) As Boolean

        '// ***********************************************
        '// 計算 1 MBytes 以下所用的 CRC
        '//  puchMsg : 資料串列
        '//  usDataLen : 所需求算的資數
        '// ***********************************************

        On Error GoTo ExitHSect
        Dim i, j, uIndex As Integer
        Dim uchCRCHi As Byte
        Dim uchCRCLo As Byte

        uchCRCHi = &HFF
        uchCRCLo = &HFF
        i = 0
        For j = puchMsg.GetLowerBound(0) To puchMsg.GetUpperBound(0)
            ' With a usDataLen of 0 or less, no byte is processed, the result stays &HFF, &HFF,
            ' and the function returns False.
            If i >= usDataLen Then Exit For
            uIndex = uchCRCHi Xor puchMsg(j)
            uchCRCHi = uchCRCLo Xor auchCRCHiTable(uIndex)
            uchCRCLo = auchCRCLoTable(uIndex)
            i = i + 1
        Next
        HiSum = uchCRCHi
        LowSum = uchCRCLo
        ' Or-ing the bytes gives zero only if both are zero; Sum_OK applies the same rule to an
        ' stCRC16, and CheckCRCSum passes on this result.
        CRC16_2 = ((HiSum Or LowSum) = 0)

        Exit Function
        '//----------------
ExitHSect:
        ' An exception, such as one from a Nothing array, shows a critical message box and reports
        ' False instead of propagating.
        MsgBox("程式運作異常<SumOperation> : " & vbNewLine & Err.Description, MsgBoxStyle.Critical)
        CRC16_2 = False
    End Function

    ''' <summary>
    ''' Computes the CRC of a slice of puchMsg and returns only its two result bytes. With usDataLen
    ''' &gt; 0, the slice is usDataLen bytes from vIndex; otherwise it runs from vIndex to the end.
    ''' For example, a 10-byte message with vIndex 2 gives an 8-byte slice. There is no error
    ''' handler, so a slice reaching past the array makes Array.Copy throw to the caller.
    ''' </summary>
    Public Function GetCRCSum(ByRef puchMsg() As Byte, Optional ByVal vIndex As Integer = 0, Optional ByVal usDataLen As Integer = -1) As stCRC16
        Dim tatgetdata() As Byte
        Dim t As stCRC16

        '*>[12D] [20100319] 修正取 crc 問題.
        If usDataLen > 0 Then
            ReDim tatgetdata(usDataLen - 1)
        Else
            ReDim tatgetdata(ByteArrayLength(puchMsg) - 1 - vIndex)
        End If
        System.Array.Copy(puchMsg, vIndex, tatgetdata, 0, ByteArrayLength(tatgetdata))

        ' Hi and Low are written straight into the fields of t because they are passed ByRef.
        CRC16_2(tatgetdata, ByteArrayLength(tatgetdata), t.mCRCSum16Hi, t.mCRCSum16Low)
        '*>[12D]
        GetCRCSum = t
    End Function

    ''' <summary>
    ''' Uses the same slice rule as GetCRCSum, but passes only when CRC16_2 finds both result bytes
    ''' zero. An index outside puchMsg is caught and reported as False rather than thrown.
    ''' </summary>
    Public Function CheckCRCSum(ByRef puchMsg() As Byte, Optional ByVal vIndex As Integer = 0, Optional ByVal usDataLen As Integer = -1) As Boolean
        'Purpose of this function is to compare the Target CRC sum value and
        'the actured CRC sum value.
        Dim tatgetCRCSum16Hi As Byte
        Dim tatgetCRCSum16Low As Byte
        Dim tatgetdata() As Byte
        Dim i As Integer

        On Error GoTo ExitSection
        If usDataLen > 0 Then
            ReDim tatgetdata(usDataLen - 1)
        Else
            ' With no length given, the slice runs from vIndex to the last element. A vIndex at
            ' the end gives an empty slice, and one past the end gives an invalid size; both end
            ' in False.
            ReDim tatgetdata(puchMsg.GetUpperBound(0) - vIndex)
        End If

        ' Copies element by element, so a slice reaching past puchMsg raises an error that the
        ' handler turns into False.
        For i = 0 To tatgetdata.GetUpperBound(0)
            tatgetdata(i) = puchMsg(vIndex + i)
        Next

        CheckCRCSum = CRC16_2(tatgetdata, tatgetdata.GetUpperBound(0) + 1, tatgetCRCSum16Hi, tatgetCRCSum16Low)
        Exit Function
ExitSection:
        CheckCRCSum = False
    End Function

    '-------------Program Remake become VB.Net object--------
    Public Function GetCRCDecoderData(ByRef vIndex As Byte, ByRef vSourceData As Byte) As Byte
        ' Xors vSourceData with the auchCRCLoTable entry at vIndex; applying it twice with the
        ' same index restores the original byte, since Xor undoes itself.
        GetCRCDecoderData = auchCRCLoTable(vIndex) Xor vSourceData
    End Function

    Public Function GetCRCDecoderData_Aux(ByRef vIndex As Byte, ByRef vSourceData As Byte) As Byte
        ' Same as GetCRCDecoderData but keyed by m_HSK_CRC_8_Tbl; repeating it with the same index
        ' also restores the byte.
        GetCRCDecoderData_Aux = m_HSK_CRC_8_Tbl(vIndex) Xor vSourceData
    End Function

    ''' <summary>
    ''' Pads on the left with "0" until the length reaches vSize, e.g. ("7", 3) gives "007". Strings
    ''' already that long, or a vSize of 0 or less, come back unchanged.
    ''' </summary>
    Public Function FillLeadZero(ByRef cString As String, ByRef vSize As Integer) As String
        Dim tdata As String

        tdata = cString
        Do While (Len(tdata) < vSize)
            tdata = "0" & tdata
        Loop
        FillLeadZero = tdata
    End Function

    ''' <summary>
    ''' Pads on the right with "0" up to vSize, e.g. ("7", 3) gives "700"; longer strings are not
    ''' cut.
    ''' </summary>
    Public Function FillPostZero(ByRef cString As String, ByRef vSize As Integer) As String
        Dim tdata As String

        tdata = cString
        Do While (Len(tdata) < vSize)
            tdata = tdata & "0"
        Loop
        FillPostZero = tdata
    End Function

    ''' <summary>
    ''' Right-aligns by prepending spaces up to vSize, e.g. ("ab", 4) gives "  ab"; longer strings
    ''' pass through.
    ''' </summary>
    Public Function FillLeadSpace(ByVal cString As String, ByVal vSize As Integer) As String
        Dim tdata As String

        tdata = cString
        Do While (Len(tdata) < vSize)
            tdata = " " & tdata
        Loop
        FillLeadSpace = tdata
    End Function

    ''' <summary>
    ''' Left-aligns by appending spaces up to vSize, e.g. ("ab", 4) gives "ab  "; longer strings
    ''' pass through.
    ''' </summary>
    Public Function FillPostSpace(ByVal cString As String, ByVal vSize As Integer) As String
        Dim tdata As String

        tdata = cString
        Do While (Len(tdata) < vSize)
            tdata = tdata & " "
        Loop
        FillPostSpace = tdata
    End Function

    Public Function ConverterByteToASC(ByRef vByteData As Byte) As String
        ' Gives two uppercase hex digits, e.g. 10 gives "0A". Prefixing "00" and keeping the right
        ' two characters supplies the missing leading zero.
        ConverterByteToASC = Microsoft.VisualBasic.Right("00" & Hex(vByteData), 2)
    End Function

    ''' <summary>
    ''' Writes one byte at vPointer and returns the next free position, so calls can be chained by
    ''' feeding each result back in. vData must convert to 0..255, or the conversion throws.
    ''' </summary>
    Public Function FillByteData(ByRef vByteArray() As Byte, ByRef vData As Object, ByRef vPointer As Integer) As Integer
        vByteArray(vPointer) = CType(vData, Byte)
        FillByteData = vPointer + 1
    End Function

    ''' <summary>
    ''' Writes a 16-bit value low byte first, e.g. &amp;H1234 becomes &amp;H34 then &amp;H12, and
    ''' returns vPointer + 2. For values outside 0..&amp;HFFFF, one part does not fit a Byte and the
    ''' assignment throws.
    ''' </summary>
    Public Function FillWordData(ByRef vByteArray() As Byte, ByRef vData As Object, ByRef vPointer As Integer) As Integer
        vByteArray(vPointer) = CType(vData, Integer) Mod (&H100)
        vByteArray(vPointer + 1) = CType(vData, Integer) \ (&H100)
        FillWordData = vPointer + 2
    End Function

    ''' <summary>
    ''' Writes the low three bytes least significant first, e.g. &amp;H123456 becomes &amp;H56,
    ''' &amp;H34, &amp;H12, and returns vPointer + 3. The Mod on each byte drops anything above
    ''' &amp;HFFFFFF. A negative value yields negative remainders, which do not fit a Byte and
    ''' throw.
    ''' </summary>
    Public Function FillThreeByteData(ByRef vByteArray() As Byte, ByRef vData As Object, ByRef vPointer As Integer) As Integer
        vByteArray(vPointer) = CType(vData, Integer) Mod (&H100)
        vByteArray(vPointer + 1) = (CType(vData, Integer) \ (&H100)) Mod (&H100)
        vByteArray(vPointer + 2) = (CType(vData, Integer) \ (&H10000)) Mod (&H100)
        FillThreeByteData = vPointer + 3
    End Function

    ''' <summary>
    ''' Gives the step after vBlockType in the order Hello, Start, IDCheck, MapDataCommand, Datas,
    ''' EndOfData, EndOfDownload, then BlockNullType. BlockNullType itself, and any value not
    ''' listed, also map to BlockNullType.
    ''' </summary>
    Public Function GetNextBlockType(ByVal vBlockType As enuBlockType) As enuBlockType
        Dim tNextBlockType As enuBlockType
        tNextBlockType = enuBlockType.BlockNullType
        Select Case vBlockType
            Case enuBlockType.BlockTypeHelloMessage
                tNextBlockType = enuBlockType.BlockTypeStartMessage
            Case enuBlockType.BlockTypeStartMessage
                tNextBlockType = enuBlockType.BlockTypeIDCheck
            Case enuBlockType.BlockTypeIDCheck
                tNextBlockType = enuBlockType.BlockTypeMapDataCommand
            Case enuBlockType.BlockTypeMapDataCommand
                tNextBlockType = enuBlockType.BlockTypeDatas
            Case enuBlockType.BlockTypeDatas
                tNextBlockType = enuBlockType.BlockTypeEndOfData
            Case enuBlockType.BlockTypeEndOfData
                tNextBlockType = enuBlockType.BlockTypeEndOfDownload
            Case enuBlockType.BlockTypeEndOfDownload
                tNextBlockType = enuBlockType.BlockNullType
        End Select
        GetNextBlockType = tNextBlockType

    End Function


    '------------------------------------------------------------------------------
    '   Byte串列轉換成 String 輸出 -- Start

    '   Byte串列轉換成 String 輸出
    Public Function BytesToString(ByRef vByteArray() As Byte, Optional ByRef vStartIndex As Integer = 0) As String
        ' Builds a string with one Chr per byte from vStartIndex to the end. If vStartIndex is at
        ' or past the end, tByteArray stays Nothing, reading its bounds raises an error, and the
        ' handler returns Nothing.
        Dim tByteArray() As Byte = Nothing
        Dim tCounter As Integer
        Dim strTempString As String
        strTempString = Nothing
        On Error GoTo ExitSection
        If vStartIndex < ByteArrayLength(vByteArray) Then

            ReDim tByteArray(ByteArrayLength(vByteArray) - 1 - vStartIndex)
            System.Array.Copy(vByteArray, vStartIndex, tByteArray, 0, ByteArrayLength(tByteArray))
        End If

        For tCounter = tByteArray.GetLowerBound(0) To tByteArray.GetUpperBound(0)
            strTempString = strTempString & Chr(tByteArray(tCounter))
        Next
        BytesToString = strTempString
' Normal completion also falls through this label, so both paths return strTempString.
ExitSection:
        BytesToString = strTempString
    End Function


    '   Byte串列轉換成 Hex String 輸出
    Public Function ByteArrayToHexStringX(ByRef vByteData() As Byte) As String
        ' Joins each byte as two uppercase hex digits separated by commas, e.g. {1, &HAB} gives
        ' "01,AB"; an empty array gives Nothing.
        Dim tCounter As Integer
        Dim strTemp As String
        strTemp = Nothing
        For tCounter = vByteData.GetLowerBound(0) To vByteData.GetUpperBound(0)
            ' Comparing with Nothing treats it as the empty string, so a comma is added only once
            ' something has been written.
            If strTemp <> Nothing Then
                strTemp = strTemp & ","
            End If
            strTemp = strTemp & Right("00" & Hex(vByteData(tCounter)), 2)
        Next
        ByteArrayToHexStringX = strTemp
    End Function
    '   Byte串列轉換成 Hex String 輸出 -- End
    '------------------------------------------------------------------------------
    '   純粹為單一個 Byte 判斷該位是否有效. BitPattern 為所需判斷的字元值
    '-----------------------------------------------------------------------------
    '     Read Bit Status
    Public Function GetBitField(ByVal vOrgByte As Byte, ByVal vBitPattern As Byte) As Boolean
        ' True only when every bit set in vBitPattern is also set in vOrgByte. For example, byte
        ' &H01 with pattern &H03 gives False, and a zero pattern always gives True.
        GetBitField = ((vOrgByte And vBitPattern) = vBitPattern)
    End Function
    '    Set Bit Status
    Public Function SetBitField(ByVal vOrgByte As Byte, ByVal vBitFlag As Boolean, _
                                ByVal vBitPattern As Byte) As Byte
        ' Sets the pattern bits when vBitFlag is True, otherwise clears them, leaving the other
        ' bits as they were; e.g. (&HF0, False, &H30) gives &HC0.
        If vBitFlag Then
            SetBitField = vOrgByte Or vBitPattern
        Else
            SetBitField = vOrgByte And (Not vBitPattern)
        End If
    End Function
    ' 字串 to Byte
    Public Function StringToBytes(ByVal vString As String) As Byte()
        Dim tByteArray() As Byte
        Dim i As Integer
        ' Gives one byte per character via Asc; an empty string makes ReDim(-1), a zero-length
        ' array, and the loop does not run.
        ReDim tByteArray(Len(vString) - 1)
        For i = 1 To Len(vString)
            tByteArray(i - 1) = Asc(Mid(vString, i, 1))
        Next
        StringToBytes = tByteArray
    End Function
    Public Function LoadByteData(ByRef vByteArray() As Byte, ByRef vPointer As Integer) As Byte
        ' Reads the byte at vPointer and leaves vPointer on the following byte.
        vPointer = vPointer + 1
        LoadByteData = vByteArray(vPointer - 1)
    End Function
    Public Function LoadWordData(ByRef vByteArray() As Byte, ByRef vPointer As Integer) As Integer
        ' Reads two bytes most significant first, e.g. &H12, &H34 gives &H1234, and advances
        ' vPointer by 2. This is the reverse of the byte order FillWordData writes.
        Dim tTemp As Integer
        tTemp = 0
        vPointer = vPointer + 2
        tTemp = vByteArray(vPointer - 2) * 256
        LoadWordData = tTemp + vByteArray(vPointer - 1)
    End Function
    Public Function LoadThreeData(ByRef vByteArray() As Byte, ByRef vPointer As Integer) As Integer
        ' Reads three bytes most significant first, e.g. &H12, &H34, &H56 gives &H123456, and
        ' advances vPointer by 3. This is the reverse of FillThreeByteData's order.
        Dim tTemp As Integer
        tTemp = 0
        vPointer = vPointer + 3
        tTemp = vByteArray(vPointer - 3) * 65536
        tTemp = tTemp + vByteArray(vPointer - 2) * 256
        LoadThreeData = tTemp + vByteArray(vPointer - 1)
    End Function
    Public Function FillNBytesData(ByRef vByteArray() As Byte, ByRef vData() As Byte, ByRef vPointer As Integer) As Integer
        ' Copies all of vData into vByteArray from vPointer through FillByteData and returns the
        ' position after the last byte; an empty vData returns vPointer unchanged.
        Dim tPointer As Integer
        Dim i As Integer
        tPointer = vPointer
        For i = vData.GetLowerBound(0) To vData.GetUpperBound(0)
            tPointer = FillByteData(vByteArray, vData(i), tPointer)
        Next
        FillNBytesData = tPointer
    End Function
    Public Function LoadNBytesData(ByRef vByteArray() As Byte, ByVal vSize As Integer, ByRef vPointer As Integer) As Byte()
        ' Returns vSize bytes starting at vPointer and advances vPointer past them; a vSize of 0
        ' or less returns Nothing and leaves vPointer alone.
        Dim vDataArray() As Byte = Nothing
        Dim i As Integer
        If vSize > 0 Then
            ReDim vDataArray(vSize - 1)
            For i = vDataArray.GetLowerBound(0) To vDataArray.GetUpperBound(0)
                vDataArray(i) = vByteArray(vPointer)
                vPointer = vPointer + 1
            Next
        End If
        LoadNBytesData = vDataArray
    End Function

    Public Function Sum_OK(ByRef vCRCSum16 As stCRC16) As Boolean
        ' Uses the same pass rule as CRC16_2: both CRC bytes must be zero.
        Sum_OK = ((vCRCSum16.mCRCSum16Low Or vCRCSum16.mCRCSum16Hi) = 0)
    End Function
    '    ' 取得 Checksum 結果
    Public Function GetIntelTableSum(ByRef vOrgByte() As Byte, Optional ByVal vSize As Integer = -1) As Byte
        ' Starts at 1, subtracts each of the first tSize bytes and keeps the low 8 bits, so the
        ' result is 0 exactly when the bytes add up to 1 modulo 256. Example: &H10 and &HF1 sum to
        ' &H101, and 1 - &H101 = -&H100, whose low byte is 0. A vSize of 0 or less covers the
        ' whole array; a larger vSize than the array raises an error to the caller.
        Dim i As Integer
        Dim sum As Integer
        Dim tSize As Integer
        sum = 1
        If vSize <= 0 Then
            tSize = ByteArrayLength(vOrgByte)
        Else
            tSize = vSize
        End If
        For i = 0 To tSize - 1
            sum = sum - vOrgByte(i)
        Next
        ' And on a negative Integer keeps its two's-complement low byte, so the result always fits
        ' a Byte.
        GetIntelTableSum = sum And &HFF
    End Function
    ' Check Sum對於每一頁處理
    Public Function CheckIntelTableSum(ByRef vOrgByte() As Byte, Optional ByVal vSize As Integer = -1) As Boolean
        ' Passes when GetIntelTableSum is 0, that is, when the covered bytes sum to 1 modulo 256.
        CheckIntelTableSum = IIf(GetIntelTableSum(vOrgByte, vSize) = 0, True, False)
    End Function

    Public Function SwapByteNibble(ByVal vSByte As Byte) As Byte
        ' Exchanges the two 4-bit halves, e.g. &H3A gives &HA3. The low nibble moves up by
        ' multiplying by 16 and masking, and the high nibble moves down by integer division.
        SwapByteNibble = ((vSByte * &H10) And &HF0) + (vSByte \ &H10)
    End Function


    Public Function SupervisorByteArray() As Byte()
        ' Returns a fresh 16-byte copy of mSupervisorCode, so changes to the result leave the
        ' module array untouched.
        Dim tSupervisorCode(&HF) As Byte
        Dim i As Integer
        For i = 0 To &HF
            tSupervisorCode(i) = mSupervisorCode(i)
        Next
        SupervisorByteArray = tSupervisorCode
    End Function

    ''' <summary>
    ''' Compares only the last run of digits in each string, because every non-digit restarts the
    ''' collected text at "0". E.g. new "V1.23" yields 23 and old "V1.5" yields 5, so the result is
    ''' 1; equal numbers give 0 and a smaller new number gives -1. A digit run too long for an
    ''' Integer makes the conversion throw, and the Catch leaves that number at 0.
    ''' </summary>
    Public Function CheckVersionNumber(ByRef vNewVersion As String, ByRef vOldVersion As String) As Integer
        Dim vCounter As Integer
        Dim vNewVersionNumber As Integer
        Dim vTempString As String
        Dim strTestChar As String
        Dim vOldVersionNumber As Integer
        Dim i As Integer
        i = 0
        Try
            vNewVersionNumber = 0

            ' Assigning 0 to the String stores "0", so a string with no digits converts to 0
            ' rather than failing.
            vTempString = 0
            For vCounter = 1 To Len(vNewVersion)
                strTestChar = Mid(vNewVersion, vCounter, 1)
                If IsNumeric(strTestChar) Then
                    vTempString = vTempString & strTestChar
                Else
                    vTempString = 0
                End If
            Next
            vNewVersionNumber = CType(vTempString, Integer)
        Catch ex As Exception

        End Try
        Try
            vOldVersionNumber = 0

            vTempString = 0
            For vCounter = 1 To Len(vOldVersion)
                strTestChar = Mid(vOldVersion, vCounter, 1)
                If IsNumeric(strTestChar) Then
                    vTempString = vTempString & strTestChar
                Else
                    vTempString = 0
                End If
            Next
            vOldVersionNumber = CType(vTempString, Integer)
        Catch ex As Exception
        End Try
        If vNewVersionNumber = vOldVersionNumber Then
            i = 0
        ElseIf vNewVersionNumber > vOldVersionNumber Then
            i = 1
        Else
            i = -1
        End If
        CheckVersionNumber = i
    End Function

    Public Function ByteArrayLength(ByRef vByteArray() As Byte) As Integer
        '取得 ByteArray 的 array長度
        On Error Resume Next
        ' A Nothing array raises an error here, which Resume Next skips, so Nothing reports length
        ' 0. GetCRCSum, BytesToString and GetIntelTableSum size their work from this value.
        ByteArrayLength = vByteArray.GetLength(0)
        If Err.Number <> 0 Then
            ByteArrayLength = 0
        End If
    End Function

    ''' <summary>
    ''' Returns True when the part of vBeCheckVersion before its first dot equals, ignoring case,
    ''' the part before the first dot of any comma-separated entry in vVersionSource; the rest of
    ''' each version is ignored. E.g. "abc.12" against "XYZ.1,ABC.9" gives True.
    ''' </summary>
    Public Function CheckVersion(ByVal vBeCheckVersion As String, ByVal vVersionSource As String) As Boolean
        Dim i As Integer, strTemp As String, strVersion() As String
        Dim strAry() As String '這程式是用來搜尋vb內部版本號小數點以下
        Dim strVersionName As String
        Dim tReturn As Boolean
        tReturn = False

        strAry = Split(vBeCheckVersion, ".")
        strVersionName = UCase(strAry(0))
        strVersion = Split(vVersionSource, ",")
        For i = strVersion.GetLowerBound(0) To strVersion.GetUpperBound(0)
            strTemp = strVersion(i)
            strAry = Split(strTemp, ".")
            If strVersionName = UCase(strAry(0)) Then
                tReturn = True
                Exit For
            End If
        Next

        CheckVersion = tReturn
    End Function


End Module
