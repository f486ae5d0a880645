' Runs the device update as a chain of state-machine steps on the form. Each step either makes a
' local decision or fills the shared stm_udtNmlStsMachineParm record and hands it to
' StatsMachine_DownloadNormal or StatsMachine_DownloadDataBlocks. Most steps name their successor
' in SuccessNextState. The order is: link, extended hello, a series of queries, first security
' setting, map version query, flash erase, flash block download, parameter block download and
' license date check, then either a second security setting plus license write or a direct jump to
' device reset. Failures go to FaileNextState, which these handlers read but never set.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32.SafeHandles
Partial Friend Class frmGPS_Data_Updater_VBN2
	Inherits System.Windows.Forms.Form
    '========================================================ONLY FOR CHANGE CLASS=====================================================
    '========================================================ONLY FOR CHANGE CLASS=====================================================

    '========================================================ONLY FOR ASSIGN VALUE TO STATE MACHINE=====================================================
    '========================================================ONLY FOR ASSIGN VALUE TO STATE MACHINE=====================================================


    Public Sub StateMachine_LinkToDevice(ByVal venvWorkingEvent As envWorkingEvent, Optional ByRef vByteArry() As Byte = Nothing)
        ' Handles three events of the linking step: the auto-run timer starts the link, a received
        ' unit message is parsed as the reply, and a frame timeout reports failure. vByteArry is
        ' read only on the received-message event.
        Dim vGPSResult() As String
        Dim vHasError As Boolean
        Dim vException As Exception
        Dim vGPSResultLastIndex As Integer
        Select Case venvWorkingEvent
            Case envWorkingEvent.enuAutoRunningTimer
                If AutoRunning = True Then
                    stm_udtNmlStsMachineParm.AttachIDName = Nothing
                    ' AttachIDName is cleared before each link attempt so an ID from an earlier
                    ' unit is not kept. A False return from LinkToDevice goes to the failure
                    ' state; otherwise ShowWorkingMessage is called with a line break.
                    If LinkToDevice(False, True, True) = False Then Call SetToNewStatsMachine(stm_udtNmlStsMachineParm.FaileNextState) Else Call ShowWorkingMessage(Nothing, False, vbCrLf)
                Else
                    ' With auto-run off, the timer event is treated as an operating error rather
                    ' than ignored, as in the other timer-driven steps.
                    Call ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_NullAutoTime)
                    Call SetToNewStatsMachine(stm_udtNmlStsMachineParm.FaileNextState)
                End If

            Case envWorkingEvent.enuReceivedUnitMessage
                ' The reply bytes are split into string fields: field 0 is checked as the reply
                ' keyword and field 1, when present, is used as the unit ID.
                vGPSResult = UnPackageGPSNMEAString(vByteArry)
                vHasError = False
                vGPSResultLastIndex = -1
                Try
                    ' GetUpperBound raises when the parse returned no array, which is how a
                    ' missing result is detected; the index then stays at -1.
                    vGPSResultLastIndex = vGPSResult.GetUpperBound(0)
                Catch vException
                    vHasError = True
                End Try
                ' Both conditions are true together only in that caught case, because the index is
                ' set to -1 before the Try and is not changed when GetUpperBound throws.
                If vHasError = True And vGPSResultLastIndex < 0 Then
                    Call ShowDownLoadMessage_Abnormal(gcsz_Message_LinkToDevice_Error_Message)
                    Call SetToNewStatsMachine(stm_udtNmlStsMachineParm.FaileNextState)
                    Exit Sub
                End If

                ' The keyword is upper-cased before comparing, so ASACK in any letter case counts
                ' as an acknowledgement.
                If UCase(vGPSResult(0)) = "ASACK" Then
                    Call ShowDownLoadMessage_Normal(gcsz_Message_LinkToDevice_OK)
                    ' The ID field is optional. With only one field, or a Nothing second field,
                    ' the unknown-ID text is shown and AttachIDName keeps its earlier value, which
                    ' the timer branch sets to Nothing.
                    If vGPSResult.GetUpperBound(0) >= 1 Then
                        If vGPSResult(1) <> Nothing Then
                            ' The stored ID is trimmed, but the display call on the next line gets
                            ' the untrimmed field.
                            stm_udtNmlStsMachineParm.AttachIDName = Trim(vGPSResult(1))
                            Call ShowDownloadInformation(vGPSResult(1), enuUnitInformation.UnitIDCode)
                        Else
                            Call ShowDownloadInformation(gcsz_UnitID_UnKnow, enuUnitInformation.UnitIDCode)
                        End If
                    Else
                        Call ShowDownloadInformation(gcsz_UnitID_UnKnow, enuUnitInformation.UnitIDCode)
                    End If
                    ' CritialLock is called with True only after an accepted acknowledgement, just
                    ' before moving to the extended hello step.
                    Call CritialLock(True)
                    If stm_udtNmlStsMachineParm.DataVersion_Newer = True Then
                        Call SetToNewStatsMachine(enuStateMachine.enuMachineState_AttachToDevice_Ext)
                    Else
                        Call SetToNewStatsMachine(enuStateMachine.enuMachineState_AttachToDevice_Ext)
                    End If
                Else
                    ' Note the normal machine will not find this unless some data bytes are received
                    Call ShowDownLoadMessage_Abnormal(gcsz_Message_LinkToDevice_Error_Message)
                    ' Any other first field ends the link step with the standard link failure
                    ' message.
                    Call SetToNewStatsMachine(stm_udtNmlStsMachineParm.FaileNextState)
                End If
            Case envWorkingEvent.enuFrameTimeOut
                ' A frame timeout is passed to AttentionTimeOutMessage with the same failure state
                ' and message as a bad reply.
                Call Me.AttentionTimeOutMessage(stm_udtNmlStsMachineParm.FaileNextState, gcsz_Message_LinkToDevice_Error_Message)
        End Select
    End Sub

	''' <summary>
	''' Sets up the extended hello exchange, the one device step whose CheckStatus is the hello link
	''' status. Like the other exchange steps, it only fills the shared record with next state,
	''' display number, messages, expected status and command pattern, then passes it to
	''' StatsMachine_DownloadNormal.
	''' </summary>
	Public Sub StateMachine_AttachToDevice_Ext()
		stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_UpLoadLicenseDate
		stm_udtNmlStsMachineParm.DisplayMessageType = enuDownLoadStepType.DownLoadNo_AttachToDevice_Ext
		stm_udtNmlStsMachineParm.PrepareMessage = gcsz_Message_AttachToDevice_Prepare
		stm_udtNmlStsMachineParm.SuccessMessage = gcsz_Message_AttachToDevice_OK
		stm_udtNmlStsMachineParm.FailMessage = gcsz_Message_AttachToDevice_Error_Message
		stm_udtNmlStsMachineParm.FailMessageBox = gcsz_MsgBox_AttachToDevice_Error_Message
		stm_udtNmlStsMachineParm.CheckStatus = clsLinkUnit.DeviceLinkStatus.enuLinkSts_Hello
		stm_udtNmlStsMachineParm.CurrSubGroupPattern = clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1Hello_Ext
		Call StatsMachine_DownloadNormal(stm_udtNmlStsMachineParm)
	End Sub
	
	''' <summary>
	''' Queries the unit's license date with the CMD1QAllLicenseDate pattern and no expected device
	''' status. Its messages are inline literals rather than shared constants, and the same failure
	''' text appears again in the user ID step.
	''' </summary>
	Public Sub StateMachine_UpLoadLicenseDate()
		stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_UpLoadUserID
		stm_udtNmlStsMachineParm.DisplayMessageType = enuDownLoadStepType.DownLoadNo_UpLoadLicenseDate
		stm_udtNmlStsMachineParm.PrepareMessage = "GPS連結設定(02)."
		stm_udtNmlStsMachineParm.SuccessMessage = "GPS連結設定(02)完成."
		stm_udtNmlStsMachineParm.FailMessage = "   異常狀況 : 無法完成GPS設定(02)!!" & vbCrLf & _
		"   依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
		stm_udtNmlStsMachineParm.FailMessageBox = "異常狀況(GPS設定失敗)"
		stm_udtNmlStsMachineParm.CheckStatus = clsLinkUnit.DeviceLinkStatus.enuDeviceStatusNone
		stm_udtNmlStsMachineParm.CurrSubGroupPattern = clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1QAllLicenseDate
		Call StatsMachine_DownloadNormal(stm_udtNmlStsMachineParm)
	End Sub
	
	''' <summary>
	''' Queries the unit ID. It has the same shape as the license date step and differs only in
	''' pattern, display number and step number in the messages.
	''' </summary>
	Public Sub StateMachine_UpLoadUserID()
		stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_UpLoadUnitStats
		stm_udtNmlStsMachineParm.DisplayMessageType = enuDownLoadStepType.DownLoadNo_UpLoadUserID
		stm_udtNmlStsMachineParm.PrepareMessage = "GPS連結設定(03)."
		stm_udtNmlStsMachineParm.SuccessMessage = "GPS連結設定(03)完成."
		stm_udtNmlStsMachineParm.FailMessage = "   異常狀況 : 無法完成GPS設定(03)!!" & vbCrLf & _
		"   依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
		stm_udtNmlStsMachineParm.FailMessageBox = "異常狀況(GPS設定失敗)"
		stm_udtNmlStsMachineParm.CheckStatus = clsLinkUnit.DeviceLinkStatus.enuDeviceStatusNone
		stm_udtNmlStsMachineParm.CurrSubGroupPattern = clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1QID
		Call StatsMachine_DownloadNormal(stm_udtNmlStsMachineParm)
	End Sub
	
	''' <summary>
	''' Reads the unit status with no expected device status, then moves on to the program version
	''' query.
	''' </summary>
	Public Sub StateMachine_UpLoadUnitStats()
		stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_UpLoadUnitProgVer
		stm_udtNmlStsMachineParm.DisplayMessageType = enuDownLoadStepType.DownLoadNo_UpLoadUnitStats
		stm_udtNmlStsMachineParm.PrepareMessage = gcsz_Message_UpLoadUnitStats_Prepare
		stm_udtNmlStsMachineParm.SuccessMessage = gcsz_Message_UpLoadUnitStats_OK
		stm_udtNmlStsMachineParm.FailMessage = gcsz_Message_UpLoadUnitStats_Error_Message
		stm_udtNmlStsMachineParm.FailMessageBox = gcsz_MsgBox_UpLoadUnitStats_Error_Message
		stm_udtNmlStsMachineParm.CheckStatus = clsLinkUnit.DeviceLinkStatus.enuDeviceStatusNone
		stm_udtNmlStsMachineParm.CurrSubGroupPattern = clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1Status
		Call StatsMachine_DownloadNormal(stm_udtNmlStsMachineParm)
	End Sub
	
	''' <summary>
	''' Reads the unit's program version. On success it goes to the first security setting, whose
	''' Security_1 status the later map, erase and download steps check for through CheckStatus.
	''' </summary>
	Public Sub StateMachine_UpLoadUnitProgVer()
		stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_SetSecu_1
		stm_udtNmlStsMachineParm.DisplayMessageType = enuDownLoadStepType.DownLoadNo_UpLoadUnitProgVer
		stm_udtNmlStsMachineParm.PrepareMessage = gcsz_Message_UpLoadUnitProgVer_Prepare
		stm_udtNmlStsMachineParm.SuccessMessage = gcsz_Message_UpLoadUnitProgVer_OK
		stm_udtNmlStsMachineParm.FailMessage = gcsz_Message_UpLoadUnitProgVer_Error_Message
		stm_udtNmlStsMachineParm.FailMessageBox = gcsz_MsgBox_UpLoadUnitProgVer_Error_Message
		stm_udtNmlStsMachineParm.CheckStatus = clsLinkUnit.DeviceLinkStatus.enuDeviceStatusNone
		stm_udtNmlStsMachineParm.CurrSubGroupPattern = clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1QPGMVersion
		Call StatsMachine_DownloadNormal(stm_udtNmlStsMachineParm)
	End Sub
	
	''' <summary>
	''' Sets the first security level. From here through the data downloads, CheckStatus stays
	''' enuLinkSts_Security_1.
	''' </summary>
	Public Sub StateMachine_SetSecu_1()
		stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_UpLoadUnitMapVersion
		stm_udtNmlStsMachineParm.DisplayMessageType = enuDownLoadStepType.DownLoadNo_SetSecu_1
		stm_udtNmlStsMachineParm.PrepareMessage = gcsz_Message_SetSecu_1_Prepare
		stm_udtNmlStsMachineParm.SuccessMessage = gcsz_Message_SetSecu_1_OK
		stm_udtNmlStsMachineParm.FailMessage = gcsz_Message_SetSecu_1_Error_Message
		stm_udtNmlStsMachineParm.FailMessageBox = gcsz_MsgBox_SetSecu_1_Error_Message
		stm_udtNmlStsMachineParm.CheckStatus = clsLinkUnit.DeviceLinkStatus.enuLinkSts_Security_1
		stm_udtNmlStsMachineParm.CurrSubGroupPattern = clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1SSecurity1
		Call StatsMachine_DownloadNormal(stm_udtNmlStsMachineParm)
	End Sub
	
	''' <summary>
	''' Queries the map version with Security_1 still expected, before the flash is erased.
	''' </summary>
	Public Sub StateMachine_UpLoadUnitMapVersion()
		stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_EraseFlash
		stm_udtNmlStsMachineParm.DisplayMessageType = enuDownLoadStepType.DownLoadNo_UpLoadUnitMapVersion
		stm_udtNmlStsMachineParm.PrepareMessage = gcsz_Message_UpLoadUnitMapVersion_Prepare
		stm_udtNmlStsMachineParm.SuccessMessage = gcsz_Message_UpLoadUnitMapVersion_OK
		stm_udtNmlStsMachineParm.FailMessage = gcsz_Message_UpLoadUnitMapVersion_Error_Message
		stm_udtNmlStsMachineParm.FailMessageBox = gcsz_MsgBox_UpLoadUnitMapVersion_Error_Message
		stm_udtNmlStsMachineParm.CheckStatus = clsLinkUnit.DeviceLinkStatus.enuLinkSts_Security_1
		stm_udtNmlStsMachineParm.CurrSubGroupPattern = clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1QMAPVersion
		Call StatsMachine_DownloadNormal(stm_udtNmlStsMachineParm)
	End Sub
	
	''' <summary>
	''' Erases the device flash. On success it goes to the local preparation step, so the erase
	''' comes before any block is sent.
	''' </summary>
	Public Sub StateMachine_EraseFlash()
		stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_PrepareFlashDataBlocks
		stm_udtNmlStsMachineParm.DisplayMessageType = enuDownLoadStepType.DownLoadNo_EraseFlash
		stm_udtNmlStsMachineParm.PrepareMessage = gcsz_Message_EraseFlash_Prepare
		stm_udtNmlStsMachineParm.SuccessMessage = gcsz_Message_EraseFlash_OK
		stm_udtNmlStsMachineParm.FailMessage = gcsz_Message_EraseFlash_Error_Message
		stm_udtNmlStsMachineParm.FailMessageBox = gcsz_MsgBox_EraseFlash_Error_Message
		stm_udtNmlStsMachineParm.CheckStatus = clsLinkUnit.DeviceLinkStatus.enuLinkSts_Security_1
		stm_udtNmlStsMachineParm.CurrSubGroupPattern = clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1EraseFlash
		Call StatsMachine_DownloadNormal(stm_udtNmlStsMachineParm)
	End Sub
	
	''' <summary>
	''' Runs locally with no device exchange. It rewinds the flash block index in
	''' mDownloadData_Global so the download starts from the first block, then switches to the
	''' download state. Only the timer event is handled; other events do nothing.
	''' </summary>
	Public Sub StateMachine_PrepareFlashDataBlocks(ByVal venvWorkingEvent As envWorkingEvent)
        Select Case venvWorkingEvent
            Case envWorkingEvent.enuAutoRunningTimer
                If AutoRunning = True Then
                    Call ShowDownLoadMessage_Normal(gcsz_Message_PrepareFlashDataBlocks_Prepare)
                    Call mDownloadData_Global.FlashBlockIndexReset()
                    stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_DownloadFlashDataBlocks
                    ' SuccessNextState is set first and then used for the switch, so the record
                    ' already names the download state when that step starts.
                    Call SetToNewStatsMachine(stm_udtNmlStsMachineParm.SuccessNextState)
                    ' The download's prepare message is shown here, right after the switch,
                    ' instead of by the download step itself.
                    Call ShowDownLoadMessage_Normal(gcsz_Message_DownloadFlashDataBlocks_Prepare)
                Else
                    Call ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_NullAutoTime)
                    Call SetToNewStatsMachine(stm_udtNmlStsMachineParm.FaileNextState)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Hands the flash block download to StatsMachine_DownloadDataBlocks. The True flag is used for
    ''' flash blocks, while the old parameter-block path passes False.
    ''' </summary>
    Public Sub StateMachine_DownloadFlashDataBlocks()
        stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_PrepareEEPParmBlocks
        stm_udtNmlStsMachineParm.DisplayMessageType = enuDownLoadStepType.DownLoadNo_DownloadFlashDataBlocks
        stm_udtNmlStsMachineParm.PrepareMessage = gcsz_Message_DownloadFlashDataBlocks_Prepare
        stm_udtNmlStsMachineParm.SuccessMessage = gcsz_Message_DownloadFlashDataBlocks_OK
        stm_udtNmlStsMachineParm.FailMessage = gcsz_Message_DownloadFlashDataBlocks_Error_Message
        stm_udtNmlStsMachineParm.FailMessageBox = gcsz_MsgBox_DownloadFlashDataBlocks_Error_Message
        stm_udtNmlStsMachineParm.CheckStatus = clsLinkUnit.DeviceLinkStatus.enuLinkSts_Security_1
        stm_udtNmlStsMachineParm.CurrSubGroupPattern = clsLinkUnit.SubGroupPattern.enuPtnCodeDDataSetDataFlash
        Call StatsMachine_DownloadDataBlocks(stm_udtNmlStsMachineParm, True)
    End Sub

    ''' <summary>
    ''' Rewinds the parameter block index, then picks one of two download paths by
    ''' DataVersion_Newer. Both paths share CheckLicenseDates as their successor.
    ''' </summary>
    Public Sub StateMachine_PrepareEEPParmBlocks(ByVal venvWorkingEvent As envWorkingEvent)
        Select Case venvWorkingEvent
            Case envWorkingEvent.enuAutoRunningTimer
                If AutoRunning = True Then
                    Call ShowDownLoadMessage_Normal(gcsz_Message_PrepareEEPParmBlocks_Prepare)
                    Call mDownloadData_Global.EEPParameterBlockIndexReset()
                    stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_CheckLicenseDates
                    If stm_udtNmlStsMachineParm.DataVersion_Newer = True Then
                        ' Only the newer path stages a block here. Its FCB step sends through
                        ' StatsMachine_DownloadNormal instead of the block routine, so the first
                        ' parameter block after the reset is put into DownDataUnit now.
                        stm_udtNmlStsMachineParm.DownDataUnit = mDownloadData_Global.NextEEPParameterBlock()
                        Call SetToNewStatsMachine(enuStateMachine.enuMachineState_DownLoad_FCBData)
                    Else
                        Call SetToNewStatsMachine(enuStateMachine.enuMachineState_DownLoadEEParmBlocks)
                    End If
                    Call ShowDownLoadMessage_Normal(gcsz_Message_DownLoadEEParmBlocks_Prepare)
                Else
                    Call ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_NullAutoTime)
                    Call SetToNewStatsMachine(stm_udtNmlStsMachineParm.FaileNextState)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Sends the staged parameter block as one FCB transfer. It reuses the parameter-block display
    ''' number and messages, so the user sees the same step as on the older path.
    ''' </summary>
    Public Sub StateMachine_DownLoad_New_FCBData()
        stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_CheckLicenseDates
        stm_udtNmlStsMachineParm.DisplayMessageType = enuDownLoadStepType.DownLoadNo_DownLoadEEParmBlocks
        stm_udtNmlStsMachineParm.PrepareMessage = gcsz_Message_DownLoadEEParmBlocks_Prepare
        stm_udtNmlStsMachineParm.SuccessMessage = gcsz_Message_DownLoadEEParmBlocks_OK
        stm_udtNmlStsMachineParm.FailMessage = gcsz_Message_DownLoadEEParmBlocks_Error_Message
        stm_udtNmlStsMachineParm.FailMessageBox = gcsz_MsgBox_DownLoadEEParmBlocks_Error_Message
        stm_udtNmlStsMachineParm.CheckStatus = clsLinkUnit.DeviceLinkStatus.enuLinkSts_Security_1
        stm_udtNmlStsMachineParm.CurrSubGroupPattern = clsLinkUnit.SubGroupPattern.enuPtnCodeDDataSetDataFCB
        Call StatsMachine_DownloadNormal(stm_udtNmlStsMachineParm)
    End Sub

    ''' <summary>
    ''' Older path: sends the parameter blocks with the EEP pattern through the block routine, with
    ''' False for the parameter block set.
    ''' </summary>
    Public Sub StateMachine_DownLoad_Old_EEParmBlocks()
        stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_CheckLicenseDates
        stm_udtNmlStsMachineParm.DisplayMessageType = enuDownLoadStepType.DownLoadNo_DownLoadEEParmBlocks
        stm_udtNmlStsMachineParm.PrepareMessage = gcsz_Message_DownLoadEEParmBlocks_Prepare
        stm_udtNmlStsMachineParm.SuccessMessage = gcsz_Message_DownLoadEEParmBlocks_OK
        stm_udtNmlStsMachineParm.FailMessage = gcsz_Message_DownLoadEEParmBlocks_Error_Message
        stm_udtNmlStsMachineParm.FailMessageBox = gcsz_MsgBox_DownLoadEEParmBlocks_Error_Message
        stm_udtNmlStsMachineParm.CheckStatus = clsLinkUnit.DeviceLinkStatus.enuLinkSts_Security_1
        stm_udtNmlStsMachineParm.CurrSubGroupPattern = clsLinkUnit.SubGroupPattern.enuPtnCodeDDataSetDataEEP
        Call StatsMachine_DownloadDataBlocks(stm_udtNmlStsMachineParm, False)
    End Sub

    ''' <summary>
    ''' Decides whether the license date must be written. It compares only the date parts, through
    ''' DateValue, of the unit's license date and mUnitConfig1.LicenseDate.
    ''' </summary>
    Public Sub StateMachine_CheckLicenseDates(ByVal venvWorkingEvent As envWorkingEvent)
        Select Case venvWorkingEvent
            Case envWorkingEvent.enuAutoRunningTimer
                If AutoRunning = True Then
                    Call ShowDownLoadMessage_Normal("GPS連結設定(13).")
                    ' If the unit's date is later, the configuration takes that date and the chain
                    ' goes on through the second security setting and the license write. An equal
                    ' or earlier unit date skips straight to device reset. For example, a unit
                    ' date one day after the configured date takes the write path.
                    If DateValue(stm_udtNmlStsMachineParm.CurrUnitID.UnitLicenseDate) > DateValue(mUnitConfig1.LicenseDate) Then
                        mUnitConfig1.LicenseDate = DateValue(stm_udtNmlStsMachineParm.CurrUnitID.UnitLicenseDate)
                        stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_SetSecu_2
                    Else
                        stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_ResetDevice
                    End If
                    Call ShowDownLoadMessage_Normal("GPS連結設定(13)完成.")
                    ' The chosen state is stored in SuccessNextState before the switch, as in the
                    ' other local steps.
                    Call SetToNewStatsMachine(stm_udtNmlStsMachineParm.SuccessNextState)
                Else
                    ' Same auto-run-off failure as the other timer steps, but with an inline
                    ' message.
                    Call ShowDownLoadMessage_Abnormal("程式運作異常<01>")
                    Call SetToNewStatsMachine(stm_udtNmlStsMachineParm.FaileNextState)
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Sets the second security level. This step and the license write expect the Security_0 link
    ''' status instead of Security_1.
    ''' </summary>
    Public Sub StateMachine_SetSecu_2()
        stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_DownLoadLicenseDate
        stm_udtNmlStsMachineParm.DisplayMessageType = enuDownLoadStepType.DownLoadNo_SetSecu_2
        stm_udtNmlStsMachineParm.PrepareMessage = gcsz_Message_SetSecu_2_Prepare
        stm_udtNmlStsMachineParm.SuccessMessage = gcsz_Message_SetSecu_2_OK

        stm_udtNmlStsMachineParm.FailMessage = gcsz_Message_SetSecu_2_Error_Message
        stm_udtNmlStsMachineParm.FailMessageBox = gcsz_MsgBox_SetSecu_2_Error_Message
        stm_udtNmlStsMachineParm.CheckStatus = clsLinkUnit.DeviceLinkStatus.enuLinkSts_Security_0
        stm_udtNmlStsMachineParm.CurrSubGroupPattern = clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1SSecurity2
        Call StatsMachine_DownloadNormal(stm_udtNmlStsMachineParm)
    End Sub

    ''' <summary>
    ''' Writes the license date to the unit and ends the chain at device reset on success. Its
    ''' failure text warns that the unit may not work unless the update is run again.
    ''' </summary>
    Public Sub StateMachine_DownLoadLicenseDate()
        stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_ResetDevice
        stm_udtNmlStsMachineParm.DisplayMessageType = enuDownLoadStepType.DownLoadNo_DownLoadLicenseDate
        stm_udtNmlStsMachineParm.PrepareMessage = "自動更新GPS下載授權期限."
        stm_udtNmlStsMachineParm.SuccessMessage = "完成自動更新GPS下載授權期限."
        stm_udtNmlStsMachineParm.FailMessage = "   異常狀況 : 無法完成GPS資料設定(15)!!" & vbCrLf & _
        "    注意 : 若不重新執行資料更新, GPS可能無法使用, 請依下列說明處置" & vbCrLf & _
        "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & _
        "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & _
        "    c. 使用<開始傳送>按鍵重新執行資料更新."
        stm_udtNmlStsMachineParm.FailMessageBox = "異常狀況(資料設定失敗)"
        stm_udtNmlStsMachineParm.CheckStatus = clsLinkUnit.DeviceLinkStatus.enuLinkSts_Security_0
        stm_udtNmlStsMachineParm.CurrSubGroupPattern = clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1SetLecenseDate
        Call StatsMachine_DownloadNormal(stm_udtNmlStsMachineParm)
    End Sub
End Class
