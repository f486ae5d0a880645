' Builds encoded command packets for a unit, sends them over the serial port, and turns the unit's
' replies into configuration values during a download sequence. AutoSendMessageToUnit asks
' PrepareLinkUnit for a link unit that matches a sub-group pattern and carries the payload that
' pattern needs. It then frames the packet with a key byte from mclsRandom and a trailing CRC16,
' and passes it to m_ComPort. The UpLoad functions read mCurrLinkUnit.UnitResponseData, store and
' display the values, and either return True or set FailMessage. PrepareNewFlashBlock and
' PrepareNewEEPBlock feed download blocks through the same send path. mCurrLinkUnit is the shared
' state: each send replaces it, so a response handler must run after the send whose reply it
' reads.
Partial Friend Class frmGPS_Data_Updater_VBN2
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Delegate type whose signature takes one serial-port response message by value.
    ''' </summary>
    Public Delegate Sub Delegate_NewMessage(ByVal vResponseMessage As clsComm_SerPort.udtResponseMessage)



    ''' <summary>
    ''' Result of PrepareNewFlashBlock and PrepareNewEEPBlock: OK when the block was sent,
    ''' SendToUnitError when AutoSendMessageToUnit returned False, and Empty when the download data
    ''' had no block to give.
    ''' </summary>
    Private Enum PrepareDownLoadUnitSts
        enuPrepareDnLd_OK = 0
        enuPrepareDnLd_SendToUnitError = 1
        enuPrepareDnLd_Empty = 2
    End Enum

    ''' <summary>
    ''' Returns True only when PrepareLinkUnit built a unit for vSubPattern and SendDataToUnit
    ''' reported success. An unsupported pattern, a port that is not in link state, or any runtime
    ''' error gives False; a runtime error also shows a critical message box. vCODECFlag set to
    ''' False derives a different key byte, and vRetryFlag both keeps the retry counter and is
    ''' passed inverted to GetLinkMessage.
    ''' </summary>
    Private Function AutoSendMessageToUnit(ByRef vNormalStatusMachineParm As udtNormalStatusMachineParm, ByVal vSubPattern As clsLinkUnit.SubGroupPattern, ByRef vData As Byte(), ByVal vAddress As Integer, _
                                           ByVal vSize As Integer, Optional ByVal vCODECFlag As Boolean = True, Optional ByVal vRetryFlag As Boolean = False) As Boolean
        On Error GoTo ErrHand
        Dim wrtByte As Byte = Nothing
        Dim wrtMessage() As Byte
        Dim wrtStatus As Boolean = False
        Dim wrtData() As Byte
        ' -1 is the starting retry count for a packet that is not a resend.
        Dim wrtReTryCounter As Integer = -1
        ' The previous packet's retry counter carries over only if vRetryFlag is set, otherwise
        ' it becomes -1, so a resent block counts towards the retry limit. When the previous packet
        ' still holds recheck data, its link unit is then released.
        If IsNothing(mCurrLinkUnit) = False Then        ' 報存重試資料
            wrtReTryCounter = IIf(vRetryFlag = True, mCurrLinkUnit.RetryCounter, -1)
            If IsNothing(mCurrLinkUnit.RecheckData) = False Then
                mCurrLinkUnit = Nothing
            End If
        End If
        ' mCurrLinkUnit is replaced even when PrepareLinkUnit returns Nothing, so handlers that
        ' read it after a failed build see Nothing.
        mCurrLinkUnit = PrepareLinkUnit(vNormalStatusMachineParm, vSubPattern, vData, vAddress, vSize)       ' 準備一個封包內容
        If IsNothing(mCurrLinkUnit) = False Then
            mCurrLinkUnit.RetryCounter = wrtReTryCounter                                        ' 加入retry 計數器
            ' The table entry at the current RandomInex is this packet's key byte.
            wrtByte = mclsRandom.CurrentRandomByteData(mclsRandom.RandomInex)           ' 取出密碼
            If vCODECFlag = False Then
                ' Swaps the two nibbles of the key byte and then XORs the result with the original
                ' byte. For example, &H3C becomes &HC0 + &H03 = &HC3, and &HC3 Xor &H3C = &HFF.
                ' The multiply yields an Integer, so the shift cannot overflow before the mask.
                wrtByte = (wrtByte * 16 And 240) + (mclsRandom.CurrentRandomByteData(mclsRandom.RandomInex) \ 16)
                wrtByte = wrtByte Xor mclsRandom.CurrentRandomByteData(mclsRandom.RandomInex)
            End If
            ' The fourth argument is the inverse of vRetryFlag, so the link unit is told whether
            ' this is a first send or a resend.
            wrtData = mCurrLinkUnit.GetLinkMessage(vNormalStatusMachineParm.DataVersion_Newer, True, wrtByte, Not vRetryFlag)       ' 讀取該唯一封包
            ' The index moves on once per built packet and wraps at gcFrameHeadRandomTableSize.
            ' With a size of 16, index 15 becomes 0. It does not move when no link unit was built.
            mclsRandom.RandomInex = (mclsRandom.RandomInex + 1) Mod gcFrameHeadRandomTableSize
            ' ReDim with an upper bound of Length+1 gives Length+2 elements: the packet bytes plus
            ' two slots for the CRC.
            ReDim wrtMessage(wrtData.Length + 1)
            wrtData.CopyTo(wrtMessage, 0)
            ' The CRC is computed over the first Length-2 bytes, the packet without its CRC slots.
            ' A 10-byte packet gives a 12-byte array, with the high CRC byte at index 10 and the
            ' low byte at 11.
            Dim wrtCRCSum As stCRC16 = mduGlobalModule.GetCRCSum(wrtMessage, 0, wrtMessage.Length - 2)
            wrtMessage(wrtMessage.GetUpperBound(0) - 1) = wrtCRCSum.mCRCSum16Hi
            wrtMessage(wrtMessage.GetUpperBound(0)) = wrtCRCSum.mCRCSum16Low
            ' The state is read back after it is assigned, so the send goes ahead only if the port
            ' reports the link state.
            m_ComPort.CommuStats = clsComm_SerPort.enuCommuStats.enuComm_OpenLink
            If m_ComPort.CommuStats = clsComm_SerPort.enuCommuStats.enuComm_OpenLink Then
                ' The two branches differ only in the last SendDataToUnit argument. Frame spacing,
                ' timeout and fast-response length come from the link unit built above.
                If vNormalStatusMachineParm.DataVersion_Newer = True Then       ' 使用 新版傳送
                    If m_ComPort.SendDataToUnit(wrtMessage, mCurrLinkUnit.FrameSpaceInterval, mCurrLinkUnit.TimeOutInterval, mCurrLinkUnit.FastResponseLength, True) = True Then
                        wrtStatus = True
                    End If
                Else                                                            ' 使用舊版傳送
                    If m_ComPort.SendDataToUnit(wrtMessage, mCurrLinkUnit.FrameSpaceInterval, mCurrLinkUnit.TimeOutInterval, mCurrLinkUnit.FastResponseLength, False) = True Then
                        wrtStatus = True
                    End If
                End If
            Else
                wrtStatus = False
            End If
        End If
        Return wrtStatus
' Every runtime error from building, encoding or sending lands here, so the caller sees False
' instead of an exception.
ErrHand:
        MsgBox("程式運作異常<AutoSendMessageToUnit> : " & vbCrLf & Err.Description, MsgBoxStyle.Critical)
        wrtStatus = False
        Return wrtStatus
    End Function

    ''' <summary>
    ''' Returns a new clsLinkUnit set up for vSubPattern, or Nothing for the patterns marked
    ''' unsupported below and for any unlisted pattern. Only the read and write data patterns use
    ''' vAddress or vData. Several payloads depend on state set by earlier steps, such as
    ''' mUnitConfig2.UnitID and mclsRandom.SecurityTable.
    ''' </summary>
    Private Function PrepareLinkUnit(ByRef vNormalStatusMachineParm As udtNormalStatusMachineParm, ByVal vSubPattern As clsLinkUnit.SubGroupPattern, ByRef vData As Byte(), ByVal vAddress As Integer, ByVal vSize As Integer) As clsLinkUnit
        Dim wrtPatternData As Boolean = True
        Dim wrtLinkUnit As clsLinkUnit = New clsLinkUnit        ' 產生一個新的單元
        ' This two-byte pattern stays as the Hello_Ext payload when the unit's HSK data cannot be
        ' found or is not valid.
        Dim wrtDataPtn As Byte() = {&H0, &H1}                   ' 資料樣式
        Select Case vSubPattern                                 ' 依查詢的訊息內容來決定該封包的自屬元件


            ' These commands and queries carry no payload, so only the type code is set.
            Case clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1Status, _
                                clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1SRst, _
                                clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1QAllLicenseDate, clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1SReady, _
                                clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1QID, clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1QPGMVersion, _
                                clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1QMAPVersion, clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1EraseFlash, _
                                clsLinkUnit.SubGroupPattern.enuPtnCodeUCfigQueuyFIG1, clsLinkUnit.SubGroupPattern.enuPtnCodeUCfigQueuyFIG2, _
                                clsLinkUnit.SubGroupPattern.enuPtnCodeUCfigQueuyFIG3
                ' 沒有回應資料,所以不必處理
                wrtLinkUnit.SubGroupTypeCode = vSubPattern

            ' Read requests carry the start address and the byte count to read. vData is not used.
            Case clsLinkUnit.SubGroupPattern.enuPtnCodeUDataQueuyDataPGM, _
                clsLinkUnit.SubGroupPattern.enuPtnCodeUDataQueuyDataRAM, _
                clsLinkUnit.SubGroupPattern.enuPtnCodeUDataQueuyDataEEP, _
                clsLinkUnit.SubGroupPattern.enuPtnCodeUDataQueuyDataFlash
                wrtLinkUnit.SubGroupTypeCode = vSubPattern      ' 設定自屬元件的Pattern
                wrtLinkUnit.Address = vAddress
                wrtLinkUnit.QueuyDataSize = vSize

            ' For the newer data version, the payload is the security table with every byte XORed
            ' with the CRC of the unit's HSK bytes: the high byte on even indices and the low byte
            ' on odd ones. With CRC &H1234, table bytes &HAA, &HBB, &HCC become &HB8, &H8F, &HDE.
            Case clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1Hello_Ext
                If vNormalStatusMachineParm.DataVersion_Newer Then
                    Dim wrtHSKData() As Byte
                    Dim wrtCRCSum As stCRC16
                    Dim wrtUnitID As clsUnitID
                    Dim wrtHSKUnit As clsHSKUnit
                    Dim vIndex As Integer
                    wrtLinkUnit.SubGroupTypeCode = vSubPattern  ' 設定自屬元件的Pattern
                    wrtLinkUnit.DataTable = wrtDataPtn
                    ' The unit record is found by AttachIDName, not by the ID the unit reported.
                    wrtUnitID = mDownloadData_Global.GetUnitID(vNormalStatusMachineParm.AttachIDName)       ' 找出 單元編號資料區
                    If IsNothing(wrtUnitID) = False Then
                        wrtHSKUnit = wrtUnitID.HSKUnit
                        If IsNothing(wrtHSKUnit) = False Then
                            If wrtHSKUnit.DataOK = True Then
                                wrtHSKData = wrtHSKUnit.HSKByteArray
                                wrtCRCSum = mduGlobalModule.GetCRCSum(wrtHSKData, 0, -1)
                                ' The XOR is applied to a copy of the same size, so
                                ' mclsRandom.SecurityTable itself is not modified.
                                ReDim wrtDataPtn(mclsRandom.SecurityTable.GetUpperBound(0))
                                mclsRandom.SecurityTable.CopyTo(wrtDataPtn, 0)
                                ' Arrays start at index 0, so the first byte takes the CRC's high
                                ' byte.
                                For vIndex = LBound(wrtDataPtn) To wrtDataPtn.GetUpperBound(0)
                                    If (vIndex Mod 2) = 0 Then
                                        wrtDataPtn(vIndex) = wrtDataPtn(vIndex) Xor wrtCRCSum.mCRCSum16Hi
                                    Else
                                        wrtDataPtn(vIndex) = wrtDataPtn(vIndex) Xor wrtCRCSum.mCRCSum16Low
                                    End If
                                Next vIndex
                                wrtLinkUnit.DataTable = wrtDataPtn
                            End If
                        End If
                    End If
                Else
                    wrtLinkUnit.SubGroupTypeCode = vSubPattern  ' 設定自屬元件的Pattern
                    wrtLinkUnit.DataTable = mclsRandom.SecurityTable
                End If

            Case clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1Hello
                wrtLinkUnit.SubGroupTypeCode = vSubPattern  ' 設定自屬元件的Pattern
                wrtLinkUnit.DataTable = mclsRandom.SecurityTable

            Case clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1SetSupervisor
                wrtLinkUnit.SubGroupTypeCode = vSubPattern  ' 設定自屬元件的Pattern
                wrtLinkUnit.DataTable = mduGlobalModule.SupervisorByteArray()

            ' The payload is two bytes: the CRC16 of the unit ID string, high byte first.
            ' mUnitConfig2.UnitID is set by UpLoadUserID, so this packet must follow that step.
            Case clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1SSecurity1
                ' 傳送 安全密碼1

                Dim vSourceData() As Byte
                Dim wrtCRCSum As stCRC16
                wrtLinkUnit.SubGroupTypeCode = vSubPattern  ' 設定自屬元件的Pattern
                vSourceData = mduGlobalModule.StringToBytes(mUnitConfig2.UnitID)
                wrtCRCSum = mduGlobalModule.GetCRCSum(vSourceData, 0, -1)
                ' ReDim without Preserve drops the ID bytes and reuses the variable for the two
                ' CRC bytes.
                ReDim vSourceData(1)
                vSourceData(0) = wrtCRCSum.mCRCSum16Hi
                vSourceData(1) = wrtCRCSum.mCRCSum16Low
                wrtLinkUnit.DataTable = vSourceData

            Case clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1SSecurity2
                ' 傳送 安全密碼2

                Dim vSourceData() As Byte
                Dim vTargetData() As Byte
                wrtLinkUnit.SubGroupTypeCode = vSubPattern  ' 設定自屬元件的Pattern
                ReDim vTargetData(3)
                vSourceData = mclsRandom.SecurityTable
                ' Copies table bytes 4 to 7. A security table shorter than 8 bytes makes
                ' Array.Copy throw, and the caller's error handler then returns False.
                Array.Copy(vSourceData, 4, vTargetData, 0, 4)
                wrtLinkUnit.DataTable = vTargetData

            Case clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1SetLecenseDate
                wrtLinkUnit.SubGroupTypeCode = vSubPattern      ' 設定自屬元件的Pattern
                If vNormalStatusMachineParm.DataVersion_Newer = True Then       ' 使用 新版計算
                    ' The licence date is encoded by the same data-version flag that chooses the
                    ' send format.
                    wrtLinkUnit.DataTable = PrepareLicenseByteArray_New(mUnitConfig1.LicenseDate)
                Else                                                            ' 使用  舊版計算
                    wrtLinkUnit.DataTable = PrepareLicenseByteArray_Old(mUnitConfig1.LicenseDate)
                End If

            Case clsLinkUnit.SubGroupPattern.enuPtnCodeDDataSetDataFCB
                ' 將資料反應到電路版內
                Dim vSourceData() As Byte
                Dim vTargetData() As Byte
                Dim vDataSize As Integer
                wrtLinkUnit.SubGroupTypeCode = vSubPattern  ' 設定自屬元件的Pattern
                vSourceData = vNormalStatusMachineParm.DownDataUnit.DownLoadData
                ' The payload is a length byte followed by the block data. Five data bytes give
                ' [5, d0 … d4]. A block longer than 255 bytes cannot fit the length byte and
                ' raises an overflow error.
                vDataSize = mduGlobalModule.ByteArrayLength(vSourceData)
                ReDim vTargetData(vDataSize)
                vTargetData(0) = vDataSize
                Array.Copy(vNormalStatusMachineParm.DownDataUnit.DownLoadData, 0, vTargetData, 1, vDataSize)
                wrtLinkUnit.DataTable = vTargetData

            Case clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1ForceNull
                wrtLinkUnit.SubGroupTypeCode = vSubPattern      ' 設定自屬元件的Pattern
                ' The payload is taken from the shared configuration's ForceNullBytes.
                wrtLinkUnit.DataTable = mduConfigGlobal.mUnitConfigBase.ForceNullBytes

            Case clsLinkUnit.SubGroupPattern.enuPtnCodeDDataSetDataRAM, _
            clsLinkUnit.SubGroupPattern.enuPtnCodeDDataSetDataEEP, _
            clsLinkUnit.SubGroupPattern.enuPtnCodeDDataSetDataFlash, _
            clsLinkUnit.SubGroupPattern.enuPtnCodeDDataSetDataFlash_Real
                Dim vWrtData() As Byte
                ' 將資料反應到電路版內
                wrtLinkUnit.SubGroupTypeCode = vSubPattern      ' 設定自屬元件的Pattern
                wrtLinkUnit.Address = vAddress
                ' The size comes from vData.Length and vSize is not used. An empty vData gives an
                ' empty payload, and a Nothing vData throws into the caller's error handler.
                wrtLinkUnit.QueuyDataSize = vData.Length
                ReDim vWrtData(wrtLinkUnit.QueuyDataSize - 1)
                Array.Copy(vData, 0, vWrtData, 0, wrtLinkUnit.QueuyDataSize)
                wrtLinkUnit.DataTable = vWrtData

            ' These patterns are not built here. The unit is dropped below, and
            ' AutoSendMessageToUnit returns False without sending.
            Case clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1SetAllLecenseDate
                wrtPatternData = False

            Case clsLinkUnit.SubGroupPattern.enuPtnCodeCMD2QHSKId
                wrtPatternData = False

            Case clsLinkUnit.SubGroupPattern.enuPtnCodeDCfigSetFIG1, _
            clsLinkUnit.SubGroupPattern.enuPtnCodeDCfigSetFIG2, _
            clsLinkUnit.SubGroupPattern.enuPtnCodeDCfigSetFIG3, _
            clsLinkUnit.SubGroupPattern.enuPtnCodeDDataSetDataPGM
                ' 將設定值寫入到電路版
                wrtPatternData = False

            Case Else
                wrtPatternData = False
        End Select
        ' Any pattern that cleared the flag returns Nothing instead of a half-configured unit.
        If wrtPatternData = False Then
            wrtLinkUnit = Nothing
        End If
        PrepareLinkUnit = wrtLinkUnit
    End Function

    ''' <summary>
    ''' Decodes a received message with SecurityCODEC, passing the message length minus 2, and
    ''' returns the decoded bytes. When a link unit is current, the decoded bytes are also passed to
    ''' its CheckUnitResponsePackage. The result of that check is not acted on here.
    ''' </summary>
    Private Function UnitMessageOut_WorkPage(ByRef vUnitMessage As Byte()) As Byte()
        Dim ret() As Byte
        ret = SecurityCODEC(vUnitMessage, mduGlobalModule.ByteArrayLength(vUnitMessage) - 2)
        If Not mCurrLinkUnit Is Nothing Then
            If (mCurrLinkUnit.CheckUnitResponsePackage(ret) <> 0) Then
            End If
        End If
        UnitMessageOut_WorkPage = ret
    End Function

    ''' <summary>
    ''' Returns True when every bit of vStatusBit is set in the current link unit's status. With
    ''' vStsErrCheck, no bit of enuDeviceStatusMask may be set either. A vStatusBit of 0 passes the
    ''' bit test for any status. mCurrLinkUnit must not be Nothing.
    ''' </summary>
    Private Function CheckLinkStats(ByVal vStatusBit As clsLinkUnit.DeviceLinkStatus, Optional ByVal vStsErrCheck As Boolean = True) As Boolean
        Dim wrtStatus As clsLinkUnit.DeviceLinkStatus
        Dim ret As Boolean = False
        wrtStatus = mCurrLinkUnit.CheckStatus
        If vStsErrCheck = True Then
            If ((wrtStatus And clsLinkUnit.DeviceLinkStatus.enuDeviceStatusMask) = 0) And ((wrtStatus And vStatusBit) = vStatusBit) Then
                ret = True
            End If
        Else
            If (wrtStatus And vStatusBit) = vStatusBit Then
                ret = True
            End If
        End If
        CheckLinkStats = ret
    End Function

    ''' <summary>
    ''' Sends a packaged NMEA text command after switching the port to GPS state on COMPortName.
    ''' Unlike AutoSendMessageToUnit, no key byte or CRC is added here. Returns True only if the
    ''' port reached the GPS state and the send succeeded.
    ''' </summary>
    Private Function SendNMEAMessageToDevice(ByVal vMessage As String, Optional ByVal vThrowError As Boolean = True, Optional ByVal vShowMwssage As Boolean = False) As Boolean
        Dim ret As Boolean = False
        Dim wrtCMDBytes As Byte()
        wrtCMDBytes = PackageGPSNMEACode(vMessage)
        m_ComPort.NewCommStats(clsComm_SerPort.enuCommuStats.enuComm_OpenGPS, COMPortName, True, vThrowError, vShowMwssage)
        If m_ComPort.CommuStats = clsComm_SerPort.enuCommuStats.enuComm_OpenGPS Then
            If m_ComPort.SendDataToUnit(wrtCMDBytes, enuFrameSpaceInterval.ResponseLongInterval, enuUnitTimeOutInterval.ResponseNormalTimeOut, -1, False) = True Then
                ret = True
            End If
        End If
        SendNMEAMessageToDevice = ret
    End Function

#Region "Operator"


#Region "Normal Status Machine"
    ''' <summary>
    ''' The reply must pass CheckCRCSum. Its last two bytes are dropped and the rest becomes the
    ''' unit ID. Success needs a record for that ID that matches AttachIDName and, for the newer
    ''' data version, valid HSK data. A CRC failure returns False and leaves FailMessage unchanged.
    ''' </summary>
    Private Function UpLoadUserID(ByRef vNormalStatusMachineParm As udtNormalStatusMachineParm) As Boolean
        Dim wrtData() As Byte
        Dim wrtUserID As clsUnitID
        Dim wrtHSKUnit As clsHSKUnit
        Dim ret As Boolean = False
        If CheckCRCSum(mCurrLinkUnit.UnitResponseData, 0, -1) = True Then
            ' Upper bound length-3 keeps length-2 bytes. A 10-byte reply gives an 8-byte ID.
            ReDim wrtData(mduGlobalModule.ByteArrayLength(mCurrLinkUnit.UnitResponseData) - 2 - 1)
            Array.Copy(mCurrLinkUnit.UnitResponseData, 0, wrtData, 0, mduGlobalModule.ByteArrayLength(wrtData))
            mUnitConfig2.UnitID = mduGlobalModule.BytesToString(wrtData, 0)
            Me.ShowDownloadInformation(mUnitConfig2.UnitID, enuUnitInformation.UnitIDCode)      ' 顯示在畫面上
            wrtUserID = mDownloadData_Global.GetUnitID(mUnitConfig2.UnitID)                     ' 找出 單元編號資料區
            ' Cleared first so that a failed lookup cannot leave a previous unit selected.
            vNormalStatusMachineParm.CurrUnitID = Nothing                                       ' 清除參考
            If IsNothing(wrtUserID) = False Then
                If wrtUserID.UnitID = vNormalStatusMachineParm.AttachIDName Then
                    If vNormalStatusMachineParm.DataVersion_Newer = True Then
                        wrtHSKUnit = wrtUserID.HSKUnit
                        If (wrtHSKUnit.DataOK = True) Then
                            vNormalStatusMachineParm.CurrUnitID = wrtUserID         ' 找到該編號,設定目前應使用的編號
                            ret = True
                        Else
                            ' The same fixed failure message is used by all three rejection
                            ' branches of this function.
                            vNormalStatusMachineParm.FailMessage = "   異常狀況 : 本GPS已超過更新授權期限,所以更新權限已調降,故無法更新本資料!!" & vbCrLf & _
                                                                   "   依下列說明處置" & vbCrLf & _
                                                                   "    a. 如資料下載授權期限到期, 請與經銷商聯絡." & vbCrLf & _
                                                                   "    b. 如未超過更新授權期限時, 請與經銷商聯絡."

                        End If
                    Else
                        vNormalStatusMachineParm.CurrUnitID = wrtUserID         ' 找到該編號,設定目前應使用的編號
                        ret = True
                    End If
                Else
                    vNormalStatusMachineParm.FailMessage = "   異常狀況 : 本GPS已超過更新授權期限,所以更新權限已調降,故無法更新本資料!!" & vbCrLf & _
                                                           "   依下列說明處置" & vbCrLf & _
                                                           "    a. 如資料下載授權期限到期, 請與經銷商聯絡." & vbCrLf & _
                                                           "    b. 如未超過更新授權期限時, 請與經銷商聯絡."
                End If
            Else
                vNormalStatusMachineParm.FailMessage = "   異常狀況 : 本GPS已超過更新授權期限,所以更新權限已調降,故無法更新本資料!!" & vbCrLf & _
                                                       "   依下列說明處置" & vbCrLf & _
                                                       "    a. 如資料下載授權期限到期, 請與經銷商聯絡." & vbCrLf & _
                                                       "    b. 如未超過更新授權期限時, 請與經銷商聯絡."
            End If
        End If
        UpLoadUserID = ret
    End Function

    ''' <summary>
    ''' Only the first reply byte is decoded for display, and it is passed as a hex string without a
    ''' leading zero: &amp;H0A becomes "A". An empty reply shows Nothing and returns False.
    ''' </summary>
    Private Function UpLoadUnitStatus(ByRef vNormalStatusMachineParm As udtNormalStatusMachineParm) As Boolean
        Dim wrtData() As Byte
        Dim ret As Boolean = False
        If ByteArrayLength(mCurrLinkUnit.UnitResponseData) >= 1 Then
            ReDim wrtData(mCurrLinkUnit.UnitResponseData.GetUpperBound(0))
            mCurrLinkUnit.UnitResponseData.CopyTo(wrtData, 0)
            Me.ShowDownloadInformation(DecoderUnitStatus(Hex$(wrtData(0)), False), enuUnitInformation.UnitStatus)      ' 顯示在畫面上
            ret = True
        Else
            ' 顯示在畫面上
            Me.ShowDownloadInformation(Nothing, enuUnitInformation.UnitStatus)
        End If
        UpLoadUnitStatus = ret
    End Function

    Private Function UpLoadUnitProgramVersion(ByRef vNormalStatusMachineParm As udtNormalStatusMachineParm) As Boolean
        Dim ret As Boolean = False
        ' The whole reply is taken as the version string, and CheckUnitProgramVersion decides
        ' whether the download may go on.
        mUnitConfigBase.UnitProgramVersion = mduGlobalModule.BytesToString(mCurrLinkUnit.UnitResponseData, 0)
        Me.ShowDownloadInformation(mUnitConfigBase.UnitProgramVersion, enuUnitInformation.UnitProgramVersion)        ' 顯示在畫面上
        If (mDownloadData_Global.CheckUnitProgramVersion(mUnitConfigBase.UnitProgramVersion) = True) Then
            ret = True
        Else
            vNormalStatusMachineParm.FailMessage = gcsz_Message_UpLoadUnitProgVer_Error_VersionError
        End If
        UpLoadUnitProgramVersion = ret
    End Function

    ''' <summary>
    ''' Stores the reply in the old or new licence-date byte array according to the data version,
    ''' then shows the resulting LicenseDate. It also records the current time and resets the
    ''' progress bar to count flash blocks. Any runtime error exits with False and no message.
    ''' </summary>
    Private Function UpLoadLicenseDate(ByRef vNormalStatusMachineParm As udtNormalStatusMachineParm) As Boolean
        On Error GoTo ErrHand
        UpLoadLicenseDate = False
        If vNormalStatusMachineParm.DataVersion_Newer = True Then
            mUnitConfig1.AllLicenseDateByteArray_New = mCurrLinkUnit.UnitResponseData
        Else
            mUnitConfig1.AllLicenseDateByteArray_Old = mCurrLinkUnit.UnitResponseData
        End If
        Me.ShowDownloadInformation(mUnitConfig1.LicenseDate, enuUnitInformation.UnitLimitLicenseDate)        ' 顯示在畫面上
        vNormalStatusMachineParm.StsDowmLoadTimeClock = Now()
        ' The progress bar is sized from TotalFlashBlocks here, before any flash block is sent.
        progbDownloadProgress.Maximum = mDownloadData_Global.TotalFlashBlocks
        progbDownloadProgress.Value = 0

        UpLoadLicenseDate = True
        Exit Function
ErrHand:
    End Function


    ''' <summary>
    ''' The trimmed reply is compared with DataFileVersion. A result of 0 or more asks the user to
    ''' confirm, and Cancel sets FailMessage. A negative result continues without asking. Any
    ''' exception is swallowed and returns False.
    ''' </summary>
    Private Function UpLoadMapDataVersion(ByRef vNormalStatusMachineParm As udtNormalStatusMachineParm) As Boolean
        Dim ret As Boolean = False
        Try
            mUnitConfigBase.UnitMapVersion = mduGlobalModule.BytesToString(mCurrLinkUnit.UnitResponseData, 0)
            mUnitConfigBase.UnitMapVersion = Trim(mUnitConfigBase.UnitMapVersion)
            Me.ShowDownloadInformation(mUnitConfigBase.UnitMapVersion, enuUnitInformation.UnitFlashVersion)        ' 顯示在畫面上
            If mduGlobalModule.CheckVersionNumber(mUnitConfigBase.UnitMapVersion, mDownloadData_Global.DataFileVersion) >= 0 Then
                If MsgBox(gcsz_MsgBox_UpLoadUnitMapVersion_Warnning_OldMapVersion, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                    ret = True
                Else
                    vNormalStatusMachineParm.FailMessage = gcsz_Message_UpLoadUnitMapVersion_Error_OldMapVersion
                End If
            Else
                ret = True
            End If
        Catch ex As System.Exception
        End Try
        UpLoadMapDataVersion = ret
    End Function

#Region "Prepare Flash DataBlock"

    ''' <summary>
    ''' vNextUnit = True advances to the next flash block. False fetches the current block again,
    ''' which together with vRetryFlag resends it while keeping its retry count. The block is sent
    ''' with the codec flag on.
    ''' </summary>
    Private Function PrepareNewFlashBlock(ByRef vNormalStatusMachineParm As udtNormalStatusMachineParm, Optional ByVal vNextUnit As Boolean = True, Optional ByVal vRetryFlag As Boolean = False) As PrepareDownLoadUnitSts
        Dim ret As PrepareDownLoadUnitSts = PrepareDownLoadUnitSts.enuPrepareDnLd_OK
        Dim wrtDownLoadUnit As clsDownloadUnit
        If vNextUnit = True Then
            wrtDownLoadUnit = mDownloadData_Global.NextFlashBlock()              ' 取出一個新的資料區間
        Else
            wrtDownLoadUnit = mDownloadData_Global.CurrFlashBlock()
        End If
        If IsNothing(wrtDownLoadUnit) = False Then                      ' 找到 一個資料區間
            With wrtDownLoadUnit
                If AutoSendMessageToUnit(vNormalStatusMachineParm, clsLinkUnit.SubGroupPattern.enuPtnCodeDDataSetDataFlash, .DownLoadData, .Address, .DownLoadData.Length, True, vRetryFlag) = False Then
                    ret = PrepareDownLoadUnitSts.enuPrepareDnLd_SendToUnitError        ' 設定傳送失敗的訊息
                End If
            End With
        Else
            ret = PrepareDownLoadUnitSts.enuPrepareDnLd_Empty       ' 設定為沒有下一個資料區間
        End If
        PrepareNewFlashBlock = ret
    End Function

    ''' <summary>
    ''' Works like PrepareNewFlashBlock but takes EEP parameter blocks and sends them with the EEP
    ''' write pattern.
    ''' </summary>
    Private Function PrepareNewEEPBlock(ByRef vNormalStatusMachineParm As udtNormalStatusMachineParm, Optional ByVal vNextUnit As Boolean = True, Optional ByVal vRetryFlag As Boolean = False) As PrepareDownLoadUnitSts
        Dim ret As PrepareDownLoadUnitSts = PrepareDownLoadUnitSts.enuPrepareDnLd_OK
        Dim wrtDownLoadUnit As clsDownloadUnit
        If vNextUnit = True Then
            wrtDownLoadUnit = mDownloadData_Global.NextEEPParameterBlock       ' 取出EEP資料
        Else
            wrtDownLoadUnit = mDownloadData_Global.CurrEEPParameterBlock
        End If
        If IsNothing(wrtDownLoadUnit) = False Then                      ' 找到 一個資料區間
            With wrtDownLoadUnit
                If AutoSendMessageToUnit(vNormalStatusMachineParm, clsLinkUnit.SubGroupPattern.enuPtnCodeDDataSetDataEEP, .DownLoadData, .Address, mduGlobalModule.ByteArrayLength(.DownLoadData), True, vRetryFlag) = False Then
                    ret = PrepareDownLoadUnitSts.enuPrepareDnLd_SendToUnitError        ' 設定傳送失敗的訊息
                End If
            End With
        Else
            ret = PrepareDownLoadUnitSts.enuPrepareDnLd_Empty       ' 設定為沒有下一個資料區間
        End If
        PrepareNewEEPBlock = ret
    End Function

#End Region

#End Region

#End Region

#Region "Public function"

    ''' <summary>
    ''' The checksum is computed over the whole converted array before it is resized to exactly 4
    ''' bytes, with the checksum at index 3. A 3-byte conversion gives [b0, b1, b2, sum]. Bytes
    ''' beyond index 3 would be cut, and index 3 overwritten.
    ''' </summary>
    Public Function PrepareLicenseByteArray_New(ByRef vDate As Date) As Byte()
        Dim wrtData() As Byte
        Dim wrtSum As Byte
        wrtData = mduConfigGlobal.LicenseDateToByteArray_New(vDate)
        wrtSum = mduGlobalModule.GetIntelTableSum(wrtData, -1)
        ReDim Preserve wrtData(3)
        wrtData(wrtData.GetUpperBound(0)) = wrtSum
        PrepareLicenseByteArray_New = wrtData
    End Function

    ''' <summary>
    ''' Same scheme with 5 bytes: the checksum goes at index 4 after the converted bytes.
    ''' </summary>
    Public Function PrepareLicenseByteArray_Old(ByRef vDate As Date) As Byte()
        Dim wrtData() As Byte
        Dim wrtSum As Byte
        wrtData = mduConfigGlobal.LicenseDateToByteArray_Old(vDate)
        wrtSum = mduGlobalModule.GetIntelTableSum(wrtData, -1)
        ReDim Preserve wrtData(4)
        wrtData(wrtData.GetUpperBound(0)) = wrtSum
        Return wrtData

    End Function

#End Region

    ''' <summary>
    ''' Download step numbers, from -1 for the initial state through 20.
    ''' </summary>
    Private Enum enuDownLoadStepType
        DownLoadNo_Init = -1
        DownLoadNo_Hello = 0
        DownLoadNo_LoadData = 1
        DownLoadNo_LinkToDevice = 2
        DownLoadNo_AttachToDevice_Ext = 3
        DownLoadNo_UpLoadLicenseDate = 4
        DownLoadNo_UpLoadUserID = 5
        DownLoadNo_UpLoadUnitStats = 6
        DownLoadNo_UpLoadUnitProgVer = 7
        DownLoadNo_SetSecu_1 = 8
        DownLoadNo_UpLoadUnitMapVersion = 9
        DownLoadNo_EraseFlash = 10
        DownLoadNo_PrepareFlashDataBlocks = 11
        DownLoadNo_DownloadFlashDataBlocks = 12
        DownLoadNo_PrepareEEPParmBlocks = 13
        DownLoadNo_DownLoadEEParmBlocks = 14
        DownLoadNo_CheckLicenseDates = 15
        DownLoadNo_SetSecu_2 = 16
        DownLoadNo_HSKIdCode = 17
        DownLoadNo_DownLoadLicenseDate = 18
        DownLoadNo_ResetDevice = 19
        DownLoadNo_WaitDeviceOK = 20
    End Enum


    ''' <summary>
    ''' Overall condition of a download: unknown, working, succeeded or failed.
    ''' </summary>
    Private Enum enuDownLoadCondition
        DownLoad_UnKnow = 0
        DownLoad_Working = 1
        DownLoad_OK = 2
        DownLoad_Faile = 3
    End Enum



End Class
