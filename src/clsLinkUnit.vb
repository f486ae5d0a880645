''' <summary>
''' Builds the request frames sent to one device over a link and checks the replies that come back.
''' The caller picks a request with SubGroupTypeCode, which also fixes the frame spacing, the reply
''' timeout and FastResponseLength. It then fills Address, QueuyDataSize or DataTable as that
''' request needs and calls GetLinkMessage for the bytes to send, which can also count RetryCounter
''' down. The reply goes to CheckUnitResponsePackage, which matches it against the same stored code,
''' so the code must not change between sending and checking. That method keeps the status byte for
''' CheckStatus and copies any payload into UnitResponseData and RecheckData.
''' </summary>
Friend Class clsLinkUnit

    ''' <summary>
    ''' Byte positions within a reply: the echoed request code at 1, the status at 2 and the payload
    ''' from 3 onward. Byte 0 is not examined by the checker.
    ''' </summary>
    Private Enum DeviceDataReturnIndex
        enuFunctionIndex = 1
        enuUNitStatus = 2
        enuUNitDataField = 3
    End Enum

    ''' <summary>
    ''' Request numbers within each main group. Values repeat across groups, so a value alone does
    ''' not say which request is meant; the code actually sent is the SubGroupPattern value.
    ''' </summary>
    Public Enum SubGroupType
        enuSGroupHello_Ext = 0
        enuSGroupQStatus = 1
        enuSGroupSRst = 2
        enuSGroupQAllLicenseDate = 3
        enuSGroupSReady = 4
        enuSGroupQID = 5
        enuSGroupQPGMVersion = 6
        enuSGroupQMAPVersion = 7
        enuSGroupHello = 8
        enuSGroupSetSupervisor = 9
        enuSGroupSSecurity1 = 10
        enuSGroupSSecurity2 = 11
        enuSGroupSetLecenseDate = 12
        enuSGroupSetAllLecenseDate = 13
        enuSGroupEraseFlash = 14
        enuSGroupForceNull = 15

        enuSGroupQHSKId = 0

        enuSGroupSetFIG1 = 0
        enuSGroupSetFIG2 = 1
        enuSGroupSetFIG3 = 2
        enuSGroupQueuyFIG1 = 0
        enuSGroupQueuyFIG2 = 1
        enuSGroupQueuyFIG3 = 2

        enuSGroupSetDataPGM = 0
        enuSGroupSetDataRAM = 1
        enuSGroupSetDataEEP = 2
        enuSGroupSetDataFlash = 3
        enuSGroupSetDataFlash_Real = 11
        enuSGroupSetDataFCB = 10
        enuSGroupQueuyDataPGM = 0
        enuSGroupQueuyDataRAM = 1
        enuSGroupQueuyDataEEP = 2
        enuSGroupQueuyDataFlash = 3
    End Enum

    ''' <summary>
    ''' Codes written as the first byte of every request frame and expected back at reply index 1.
    ''' Each is its MainGroupType base plus its SubGroupType number, e.g.
    ''' enuPtnCodeDDataSetDataFlash_Real is &amp;H30 + 11 = 59 and enuPtnCodeUCfigQueuyFIG2 is
    ''' &amp;H28 + 1 = 41.
    ''' </summary>
    Public Enum SubGroupPattern
        enuPtnCodeCMD1Hello_Ext = 0
        enuPtnCodeCMD1Status = 1
        enuPtnCodeCMD1SRst = 2
        enuPtnCodeCMD1QAllLicenseDate = 3
        enuPtnCodeCMD1SReady = 4
        enuPtnCodeCMD1QID = 5
        enuPtnCodeCMD1QPGMVersion = 6
        enuPtnCodeCMD1QMAPVersion = 7
        enuPtnCodeCMD1Hello = 8
        enuPtnCodeCMD1SetSupervisor = 9
        enuPtnCodeCMD1SSecurity1 = 10
        enuPtnCodeCMD1SSecurity2 = 11
        enuPtnCodeCMD1SetLecenseDate = 12
        enuPtnCodeCMD1SetAllLecenseDate = 13
        enuPtnCodeCMD1EraseFlash = 14
        enuPtnCodeCMD1ForceNull = 15

        enuPtnCodeCMD2QHSKId = 16

        enuPtnCodeDCfigSetFIG1 = 32
        enuPtnCodeDCfigSetFIG2 = 33
        enuPtnCodeDCfigSetFIG3 = 34

        enuPtnCodeUCfigQueuyFIG1 = 40
        enuPtnCodeUCfigQueuyFIG2 = 41
        enuPtnCodeUCfigQueuyFIG3 = 42

        enuPtnCodeDDataSetDataPGM = 48
        enuPtnCodeDDataSetDataRAM = 49
        enuPtnCodeDDataSetDataEEP = 50
        enuPtnCodeDDataSetDataFlash = 51
        enuPtnCodeDDataSetDataFlash_Real = 59
        enuPtnCodeDDataSetDataFCB = 58
        enuPtnCodeUDataQueuyDataPGM = 52
        enuPtnCodeUDataQueuyDataRAM = 53
        enuPtnCodeUDataQueuyDataEEP = 54
        enuPtnCodeUDataQueuyDataFlash = 55
    End Enum

    ''' <summary>
    ''' Bases added to a SubGroupType number to form a SubGroupPattern code; the data set codes
    ''' &amp;H3A and &amp;H3B lie above the query base &amp;H34 because their numbers are 10 and 11.
    ''' </summary>
    Public Enum MainGroupType
        enuGroupCommand = &H0
        enuGroupCommand_2 = &H10
        enuGroupDownLoadFIG = &H20
        enuGroupUploadFIG = &H28
        enuGroupSetData = &H30
        enuGroupQueuyData = &H34
    End Enum

    ''' <summary>
    ''' Bits of the status byte at reply index 2: the low nibble holds link state bits and the high
    ''' nibble error bits. enuDeviceStatusMask (&amp;HF0) isolates the error bits, and a masked
    ''' value of enuDeviceStatusNone means no error was flagged.
    ''' </summary>
    Public Enum DeviceLinkStatus
        enuDeviceStatusMask = &HF0
        enuDeviceStatusNone = &H0
        enuLinkSts_Security_0 = &H1
        enuLinkSts_Security_1 = &H2
        enuLinkSts_Super = &H4
        enuLinkSts_Hello = &H8
        enuLinkSts_Err_CMD = &H10
        enuLinkSts_Err_Size = &H20
        enuLinkSts_Err_Data = &H40
        enuLinkSts_Err_Write = &H80
    End Enum

    Private Const gcLinkRetryTimes As Integer = 3

    ''' <summary>
    ''' Recomputed whenever SubGroupTypeCode is set: 4 for the two flash data writes and -1 for
    ''' every other code.
    ''' </summary>
    Private mFastResponseLength As Integer
    Private mSubGroupType As SubGroupPattern

    Private mAddress As Integer
    Private mQueuyDataSize As Integer
    Private mDataTable() As Byte
    Private mRecheckDataBuffer() As Byte

    ''' <summary>
    ''' Sends left for the current request, counted down by GetLinkMessage and never below 0;
    ''' callers may reset it through RetryCounter.
    ''' </summary>
    Private mRetryCounter As Integer

    Private mFrameSpaceInterval As enuFrameSpaceInterval
    Private mUnitTimeOutInterval As enuUnitTimeOutInterval

    ''' <summary>
    ''' Raw status byte of the last reply at least five bytes long, kept whole with its link state
    ''' bits, even when the echoed code did not match.
    ''' </summary>
    Private mUnitLinkStatus As Byte
    Private mUnitResponseData() As Byte


    Private Sub Class_Initialize_Renamed()
        ' Set through the property rather than the field, so the intervals and FastResponseLength
        ' start out valid, using the EraseFlash timing until another code is chosen.
        SubGroupTypeCode = SubGroupPattern.enuPtnCodeCMD1EraseFlash
        mRetryCounter = gcLinkRetryTimes
        mAddress = 0
        mUnitLinkStatus = 0
        mUnitResponseData = Nothing
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        mUnitResponseData = Nothing
    End Sub

    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    Public ReadOnly Property FastResponseLength() As Integer
        Get
            FastResponseLength = mFastResponseLength
        End Get
    End Property

    Public ReadOnly Property MaxLinkRetryTimes() As Integer
        Get
            MaxLinkRetryTimes = gcLinkRetryTimes
        End Get
    End Property

    Public Property DataTable() As Byte()
        Get
            DataTable = mDataTable
        End Get
        Set(ByVal Value() As Byte)
            ' Stores a copy sized to the input, so later changes to the caller's array do not
            ' reach the frame; Value must not be Nothing. The getter hands out the stored array
            ' itself.
            ReDim mDataTable(Value.GetUpperBound(0))
            System.Array.Copy(Value, 0, mDataTable, 0, ByteArrayLength(Value))
        End Set
    End Property

    Public Property UnitResponseData() As Byte()
        Get
            UnitResponseData = mUnitResponseData
        End Get
        Set(ByVal Value() As Byte)
            ' Copied the same way as DataTable; CheckUnitResponsePackage fills it with the payload
            ' of each error-free reply that carries data.
            ReDim mUnitResponseData(Value.GetUpperBound(0))
            System.Array.Copy(Value, 0, mUnitResponseData, 0, ByteArrayLength(Value))
        End Set
    End Property

    Public Property Address() As Integer
        Get
            Address = mAddress
        End Get
        Set(ByVal Value As Integer)
            mAddress = Value
        End Set
    End Property

    Public Property QueuyDataSize() As Integer
        Get
            QueuyDataSize = mQueuyDataSize
        End Get
        Set(ByVal Value As Integer)
            mQueuyDataSize = Value
        End Set
    End Property

    Public Property RetryCounter() As Integer
        Get
            RetryCounter = mRetryCounter
        End Get
        Set(ByVal Value As Integer)
            mRetryCounter = Value
        End Set
    End Property

    Public Property RecheckData() As Byte()
        Get
            RecheckData = mRecheckDataBuffer
        End Get
        Set(ByVal Value() As Byte)
            ' A Nothing value fails at GetUpperBound and On Error jumps to PROC_NothingData, past
            ' both assignments, so the stored buffer is left as it was; an empty array clears it
            ' to Nothing.
            On Error GoTo PROC_NothingData
            If Value.GetUpperBound(0) >= 0 Then
                ReDim mRecheckDataBuffer(Value.GetUpperBound(0))
                System.Array.Copy(Value, 0, mRecheckDataBuffer, 0, ByteArrayLength(Value))
            Else
                mRecheckDataBuffer = Nothing
PROC_NothingData:
            End If
        End Set
    End Property

    Public ReadOnly Property CheckStatus() As Byte
        Get
            CheckStatus = mUnitLinkStatus
        End Get
    End Property

    Public Property SubGroupTypeCode() As SubGroupPattern
        Get
            SubGroupTypeCode = mSubGroupType
        End Get
        Set(ByVal Value As SubGroupPattern)
            mSubGroupType = Value
            mFastResponseLength = -1
            ' Queries that return data get the long spacing with the normal timeout. Hello,
            ' configuration writes and most data writes get the short spacing with a long timeout.
            ' EraseFlash gets the longest timeout and SRst the no-response interval.
            ' enuPtnCodeCMD2QHSKId matches no case and keeps whatever intervals the previous code
            ' set.
            Select Case mSubGroupType
                Case SubGroupPattern.enuPtnCodeUDataQueuyDataPGM, SubGroupPattern.enuPtnCodeUDataQueuyDataRAM, SubGroupPattern.enuPtnCodeUDataQueuyDataEEP, SubGroupPattern.enuPtnCodeUDataQueuyDataFlash, _
                        SubGroupPattern.enuPtnCodeCMD1QID, SubGroupPattern.enuPtnCodeCMD1QPGMVersion, SubGroupPattern.enuPtnCodeCMD1QMAPVersion, _
                        SubGroupPattern.enuPtnCodeCMD1QAllLicenseDate, _
                        SubGroupPattern.enuPtnCodeUCfigQueuyFIG1, SubGroupPattern.enuPtnCodeUCfigQueuyFIG2, SubGroupPattern.enuPtnCodeUCfigQueuyFIG3
                    mFrameSpaceInterval = enuFrameSpaceInterval.ResponseLongInterval
                    mUnitTimeOutInterval = enuUnitTimeOutInterval.ResponseNormalTimeOut
                Case SubGroupPattern.enuPtnCodeCMD1EraseFlash
                    mFrameSpaceInterval = enuFrameSpaceInterval.ResponseNormalInterval
                    mUnitTimeOutInterval = enuUnitTimeOutInterval.ResponseLongLongTimeOutx
                Case SubGroupPattern.enuPtnCodeCMD1Status, SubGroupPattern.enuPtnCodeCMD1SReady, SubGroupPattern.enuPtnCodeCMD1SSecurity1, SubGroupPattern.enuPtnCodeCMD1SSecurity2, _
                        SubGroupPattern.enuPtnCodeCMD1SetSupervisor, _
                        SubGroupPattern.enuPtnCodeCMD1SetLecenseDate, _
                        SubGroupPattern.enuPtnCodeDDataSetDataRAM
                    mFrameSpaceInterval = enuFrameSpaceInterval.ResponseNormalInterval
                    mUnitTimeOutInterval = enuUnitTimeOutInterval.ResponseNormalTimeOut
                Case SubGroupPattern.enuPtnCodeCMD1ForceNull
                    mFrameSpaceInterval = enuFrameSpaceInterval.ResponseLongInterval
                    mUnitTimeOutInterval = enuUnitTimeOutInterval.ResponseNormalTimeOut
                Case SubGroupPattern.enuPtnCodeCMD1Hello, SubGroupPattern.enuPtnCodeCMD1Hello_Ext, _
                        SubGroupPattern.enuPtnCodeDCfigSetFIG1, SubGroupPattern.enuPtnCodeDCfigSetFIG2, SubGroupPattern.enuPtnCodeDCfigSetFIG3, _
                        SubGroupPattern.enuPtnCodeDDataSetDataPGM, SubGroupPattern.enuPtnCodeDDataSetDataEEP, _
                        SubGroupPattern.enuPtnCodeDDataSetDataFCB, _
                        SubGroupPattern.enuPtnCodeCMD1SetAllLecenseDate
                    mFrameSpaceInterval = enuFrameSpaceInterval.ResponseShortInterval
                    mUnitTimeOutInterval = enuUnitTimeOutInterval.ResponseLongTimeOut
                Case SubGroupPattern.enuPtnCodeDDataSetDataFlash, SubGroupPattern.enuPtnCodeDDataSetDataFlash_Real
                    mFastResponseLength = 4
                    mFrameSpaceInterval = enuFrameSpaceInterval.ResponseShortInterval
                    mUnitTimeOutInterval = enuUnitTimeOutInterval.ResponseLongTimeOut
                Case SubGroupPattern.enuPtnCodeCMD1SRst
                    mFrameSpaceInterval = enuFrameSpaceInterval.ResponseNormalInterval
                    mUnitTimeOutInterval = enuUnitTimeOutInterval.UnitNoResponseInterval
            End Select
        End Set
    End Property

    Public ReadOnly Property FrameSpaceInterval() As enuFrameSpaceInterval
        Get
            FrameSpaceInterval = mFrameSpaceInterval
        End Get
    End Property

    Public ReadOnly Property TimeOutInterval() As enuUnitTimeOutInterval
        Get
            TimeOutInterval = mUnitTimeOutInterval
        End Get
    End Property

    ''' <summary>
    ''' Builds the frame for the current code. Parameterless commands and queries are the code
    ''' alone. Hello, security, supervisor, license, ForceNull, configuration writes and the FCB
    ''' write are the code followed by DataTable. Memory queries and writes add an address and a
    ''' size, and vFlag_NewVersion picks their layout.
    ''' </summary>
    Public Function GetLinkMessage(ByVal vFlag_NewVersion As Boolean, Optional ByVal vAutoEncoderReq As Boolean = False, Optional ByVal vEncoderHeadCode As Byte = 0, Optional ByVal vAutoCountDown As Boolean = True) As Byte()
        Dim vTempBuf() As Byte

        Select Case mSubGroupType
            Case SubGroupPattern.enuPtnCodeCMD1QID, SubGroupPattern.enuPtnCodeCMD1QPGMVersion, SubGroupPattern.enuPtnCodeCMD1QMAPVersion, SubGroupPattern.enuPtnCodeCMD1QAllLicenseDate, _
                    SubGroupPattern.enuPtnCodeCMD1Status, SubGroupPattern.enuPtnCodeCMD1SReady, SubGroupPattern.enuPtnCodeCMD1SRst, _
                    SubGroupPattern.enuPtnCodeCMD1EraseFlash, _
                    SubGroupPattern.enuPtnCodeUCfigQueuyFIG1, SubGroupPattern.enuPtnCodeUCfigQueuyFIG2, SubGroupPattern.enuPtnCodeUCfigQueuyFIG3

                vTempBuf = PrepareSubGroupOnlyGroupType(mSubGroupType)
            Case SubGroupPattern.enuPtnCodeUDataQueuyDataPGM, SubGroupPattern.enuPtnCodeUDataQueuyDataRAM, SubGroupPattern.enuPtnCodeUDataQueuyDataEEP, SubGroupPattern.enuPtnCodeUDataQueuyDataFlash
                If vFlag_NewVersion Then
                    vTempBuf = PrepareSubGroupMessageWithAddressAndSize_New(mSubGroupType)
                Else
                    vTempBuf = PrepareSubGroupMessageWithAddressAndSize_Old(mSubGroupType)
                End If
            Case SubGroupPattern.enuPtnCodeCMD1Hello_Ext, SubGroupPattern.enuPtnCodeCMD1Hello, _
                    SubGroupPattern.enuPtnCodeCMD1SetSupervisor, SubGroupPattern.enuPtnCodeCMD1SSecurity1, SubGroupPattern.enuPtnCodeCMD1SSecurity2, _
                    SubGroupPattern.enuPtnCodeCMD1SetLecenseDate, SubGroupPattern.enuPtnCodeCMD1SetAllLecenseDate, _
                    SubGroupPattern.enuPtnCodeCMD1ForceNull, _
                    SubGroupPattern.enuPtnCodeDCfigSetFIG1, SubGroupPattern.enuPtnCodeDCfigSetFIG2, SubGroupPattern.enuPtnCodeDCfigSetFIG3, _
                    SubGroupPattern.enuPtnCodeDDataSetDataFCB

                vTempBuf = PrepareSubGroupMessageWithData(mSubGroupType)
            Case SubGroupPattern.enuPtnCodeDDataSetDataPGM, SubGroupPattern.enuPtnCodeDDataSetDataRAM, SubGroupPattern.enuPtnCodeDDataSetDataEEP, SubGroupPattern.enuPtnCodeDDataSetDataFlash, SubGroupPattern.enuPtnCodeDDataSetDataFlash_Real
                If vFlag_NewVersion Then
                    vTempBuf = PrepareSubGroupMessageWithAddressAndSizeAndDatas_New(mSubGroupType)
                Else
                    vTempBuf = PrepareSubGroupMessageWithAddressAndSizeAndDatas_Old(mSubGroupType)
                End If
            Case Else
                vTempBuf = Nothing
        End Select

        Dim vdata() As Byte
        ' With encoding, vEncoderHeadCode takes index 0 and the frame shifts up one byte before
        ' the whole buffer goes to SecurityCODEC. Without it the caller gets a copy of the frame.
        If vAutoEncoderReq Then
            ReDim vdata(vTempBuf.GetUpperBound(0) + 1)
            vdata(0) = vEncoderHeadCode
            System.Array.Copy(vTempBuf, 0, vdata, 1, ByteArrayLength(vTempBuf))
            vdata = frmGPS_Data_Updater_VBN2.SecurityCODEC(vdata, -1)
        Else
            ReDim vdata(vTempBuf.GetUpperBound(0))
            System.Array.Copy(vTempBuf, 0, vdata, 0, ByteArrayLength(vTempBuf))
        End If
        ' Counts one send per call when vAutoCountDown is set and stops at 0: starting from 3,
        ' successive calls leave 2, 1, 0, 0.
        If vAutoCountDown Then mRetryCounter = IIf(mRetryCounter - 1 > 0, mRetryCounter - 1, 0)
        GetLinkMessage = vdata
    End Function

    Private Function PrepareSubGroupOnlyGroupType(ByVal vSGroupType As SubGroupPattern) As Byte()
        Dim vbuf(0) As Byte

        vbuf(0) = vSGroupType
        PrepareSubGroupOnlyGroupType = vbuf
    End Function

    ''' <summary>
    ''' Upper bound equals the table length, so an 8-byte DataTable gives a 9-byte frame with the
    ''' code at index 0.
    ''' </summary>
    Private Function PrepareSubGroupMessageWithData(ByVal vSGroupType As SubGroupPattern) As Byte()
        Dim vbuf(1 + ByteArrayLength(mDataTable) - 1) As Byte

        vbuf(0) = vSGroupType
        System.Array.Copy(mDataTable, 0, vbuf, 1, ByteArrayLength(mDataTable))

        PrepareSubGroupMessageWithData = vbuf
    End Function

    ''' <summary>
    ''' Six-byte query frame: the code, four address bytes with the most significant first, then
    ''' only the low byte of QueuyDataSize, so a size of 300 is sent as 44.
    ''' </summary>
    Private Function PrepareSubGroupMessageWithAddressAndSize_New(ByVal vSGroupType As SubGroupPattern) As Byte()
        Dim vbuf(5) As Byte
        Dim vaddr As Integer
        Dim i As Integer
        Dim vTableIndex As Integer

        vTableIndex = 0
        vaddr = mAddress        '起始記憶體位址
        vbuf(vTableIndex) = vSGroupType
        vTableIndex = vTableIndex + 1
        ' Fills the address slots from the last one backward, taking the low byte each time:
        ' address &H12345 gives bytes 1 to 4 = &H00, &H01, &H23, &H45.
        For i = gcLinkUnitAddressSize_New To 1 Step -1      '寫入 4 點記憶體位址資料
            vbuf(vTableIndex + (i - 1)) = vaddr Mod 256
            vaddr = vaddr \ 256
        Next i
        vbuf(vTableIndex + gcLinkUnitAddressSize_New) = QueuyDataSize Mod 256

        PrepareSubGroupMessageWithAddressAndSize_New = vbuf
    End Function

    ''' <summary>
    ''' Five-byte form of the same query with three address bytes: &amp;H12345 becomes &amp;H01,
    ''' &amp;H23, &amp;H45, and address bits above the low 24 are not sent.
    ''' </summary>
    Private Function PrepareSubGroupMessageWithAddressAndSize_Old(ByVal vSGroupType As SubGroupPattern) As Byte()
        Dim vbuf(4) As Byte
        Dim vaddr As Integer
        Dim i As Integer
        Dim vTableIndex As Integer

        vTableIndex = 0
        vaddr = mAddress        '起始記憶體位址
        vbuf(vTableIndex) = vSGroupType
        vTableIndex = vTableIndex + 1
        For i = gcLinkUnitAddressSize_Old To 1 Step -1      '寫入 3 點記憶體位址資料
            vbuf(vTableIndex + (i - 1)) = vaddr Mod 256
            vaddr = vaddr \ 256
        Next i
        vbuf(vTableIndex + gcLinkUnitAddressSize_Old) = QueuyDataSize Mod 256

        PrepareSubGroupMessageWithAddressAndSize_Old = vbuf
    End Function

    ''' <summary>
    ''' Write frame of 6 + DataTable length bytes: the code, four address bytes with the most
    ''' significant first, the DataTable length Mod 256, then the data from index 6.
    ''' </summary>
    Private Function PrepareSubGroupMessageWithAddressAndSizeAndDatas_New(ByVal vSGroupType As SubGroupPattern) As Byte()
        Dim vbuf(5 + mDataTable.Length) As Byte
        Dim vaddr As Integer
        Dim i As Integer
        Dim vTableIndex As Integer

        vTableIndex = 0
        vaddr = mAddress        '起始記憶體位址
        vbuf(vTableIndex) = vSGroupType
        vTableIndex = vTableIndex + 1
        For i = gcLinkUnitAddressSize_New To 1 Step -1      '寫入 4 點記憶體位址資料
            vbuf(vTableIndex + (i - 1)) = vaddr Mod 256
            vaddr = vaddr \ 256
        Next i
        vbuf(vTableIndex + gcLinkUnitAddressSize_New) = mDataTable.Length Mod 256
        System.Array.Copy(mDataTable, 0, vbuf, 6, mDataTable.Length)

        PrepareSubGroupMessageWithAddressAndSizeAndDatas_New = vbuf
    End Function

    ''' <summary>
    ''' Three-address-byte variant: 5 + DataTable length bytes with the data from index 5 and the
    ''' same size byte rule.
    ''' </summary>
    Private Function PrepareSubGroupMessageWithAddressAndSizeAndDatas_Old(ByVal vSGroupType As SubGroupPattern) As Byte()
        Dim vbuf(4 + mDataTable.Length) As Byte
        Dim vaddr As Integer
        Dim i As Integer
        Dim vTableIndex As Integer

        vTableIndex = 0
        vaddr = mAddress        '起始記憶體位址
        vbuf(vTableIndex) = vSGroupType
        vTableIndex = vTableIndex + 1
        For i = gcLinkUnitAddressSize_Old To 1 Step -1      '寫入 3 點記憶體位址資料
            vbuf(vTableIndex + (i - 1)) = vaddr Mod 256
            vaddr = vaddr \ 256
        Next i
        vbuf(vTableIndex + gcLinkUnitAddressSize_Old) = mDataTable.Length Mod 256
        'voltage Datas
        System.Array.Copy(mDataTable, 0, vbuf, 5, ByteArrayLength(mDataTable))

        PrepareSubGroupMessageWithAddressAndSizeAndDatas_Old = vbuf
    End Function


    ''' <summary>
    ''' Returns enuDeviceStatusMask for replies shorter than five bytes or whose byte 1 differs from
    ''' the current code. An error-free reply returns enuDeviceStatusNone when exactly five bytes
    ''' long, and enuDeviceStatusMask again once a payload has been taken from a longer one.
    ''' Otherwise the masked error bits come back.
    ''' </summary>
    Public Function CheckUnitResponsePackage(ByRef vMessage() As Byte) As Byte
        Dim vData() As Byte = Nothing
        Dim vRetMessage As Byte = DeviceLinkStatus.enuDeviceStatusMask

        '只查核狀態::enuLinkSts_Err_CMD + enuLinkSts_Err_Size + enuLinkSts_Err_Write + enuLinkSts_Err_Data
        '查核項目:
        '   長度, 
        '   派送代號
        '   狀態代號(終止檢查動作代號)
        '   資料(取出資料,設定資料給上層)

        If ByteArrayLength(vMessage) >= 5 Then
            mUnitLinkStatus = vMessage(DeviceDataReturnIndex.enuUNitStatus)
            If vMessage(DeviceDataReturnIndex.enuFunctionIndex) = mSubGroupType Then
                vRetMessage = vMessage(DeviceDataReturnIndex.enuUNitStatus) And DeviceLinkStatus.enuDeviceStatusMask
                If vRetMessage = DeviceLinkStatus.enuDeviceStatusNone And ByteArrayLength(vMessage) > 5 Then
                    ' The payload leaves out the first three bytes and the last two: a 9-byte
                    ' reply gives 4 bytes, indices 3 through 6.
                    ReDim vData(ByteArrayLength(vMessage) - 1 - 5)
                    System.Array.Copy(vMessage, DeviceDataReturnIndex.enuUNitDataField, vData, 0, ByteArrayLength(vData))
                    UnitResponseData = vData
                    vRetMessage = DeviceLinkStatus.enuDeviceStatusMask
                End If
            End If
        End If

        ' Runs on every path, so RecheckData receives the payload just taken, or Nothing, which
        ' its setter ignores.
        RecheckData = vData
        CheckUnitResponsePackage = vRetMessage
    End Function
End Class
