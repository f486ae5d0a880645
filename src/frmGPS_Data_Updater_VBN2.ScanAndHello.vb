' Runs three states of the form's state machine: auto-scanning the serial ports for a GPS unit, a
' hello test that confirms the unit answers, and loading a data file before linking to the unit.
' The two handlers that talk to a unit each take one of three events. A timer tick sends a hello
' through HelloToDevice. A received frame is split by UnPackageGPSNMEAString and checked for a
' first field of ASACK. A frame timeout is the third event. The handlers share the current port
' index stm_AutoScanCommPortNo, the retry count stm_AutoScanRetryCounter, the locked port
' stm_AutoLockCOMPort, and the success and failure next states in stm_udtNmlStsMachineParm. They
' leave a state through SetToNewStatsMachine, or through AttentionTimeOutMessage when a message
' box has just reported an error.
Option Strict Off
Option Explicit On

Partial Friend Class frmGPS_Data_Updater_VBN2
	Inherits System.Windows.Forms.Form
	
    '*****************************************************************************
    '* 管理行為定義 - 自動掃描
    '* ==========================================================================
    '* Name                              Type            Range           Remark
    '* Auto Scan com port                Integer         0 ~ 16          掃描那一個通信埠
    '*****************************************************************************
	
	'*****************************************************************************
	'* Normal State Machine Data Parameter - 變數型態定義
	'*****************************************************************************
	
	'*****************************************************************************
	'* 管理行為定義 - 自動掃描
	'*****************************************************************************
	Public Sub StateMachine_AutoScan(ByVal venvWorkingEvent As mduGlobalModule.envWorkingEvent, Optional ByRef vByteArry() As Byte = Nothing)
        ' Fields that UnPackageGPSNMEAString splits out of one received frame: field 0 is compared
        ' with ASACK, field 1 is shown as the unit ID and field 2 is decoded as the unit status.
        Dim strDecodedString() As String
        Dim UnitStats As String
        ' True only when the decoded result could not be indexed at all. That sends the frame into
        ' the retry path rather than the reply-checking path.
        Dim vHasError As Boolean
        Dim myLastIndex As Integer


        Try
            ' Any event other than the three cases below falls through the Select and changes
            ' nothing.
            Select Case venvWorkingEvent
                '--------------------------------------------------------------------------
                Case envWorkingEvent.enuAutoRunningTimer
                    ' While AutoRunning is False a tick does nothing, so the scan stays on its
                    ' current port until automatic running resumes.
                    If (AutoRunning = True) Then
                        ' A True result leaves the port and retry count unchanged, and the
                        ' received-message or frame-timeout case below decides what happens next.
                        ' A False result skips this port at once.
                        If (HelloToDevice(True, False, False) = False) Then
                            '----------------------------------------------------------------------
                            stm_AutoScanCommPortNo = AutoScanCommPortIncress(stm_AutoScanCommPortNo)
                            stm_AutoScanRetryCounter = 0
                            ' This end-of-scan test compares against ComboComPort.Items.Count and
                            ' fails to enuMachineState_Ready, while the received-message branches
                            ' compare against myComPortMax and fail to FaileNextState.
                            If stm_AutoScanCommPortNo >= ComboComPort.Items.Count Then
                                MsgBox(gcsz_MsgBox_AutoScan_Error_Message, MsgBoxStyle.Exclamation)
                                AttentionTimeOutMessage(enuStateMachine.enuMachineState_Ready, gcsz_Message_AutoScan_Error_Message)
                                '----------------------------------------------------------------------
                            End If
                        End If
                    End If
                    '--------------------------------------------------------------------------
                Case envWorkingEvent.enuReceivedUnitMessage
                    ' vByteArry is optional, so a caller raising this event without bytes passes
                    ' Nothing into the decoder.
                    strDecodedString = UnPackageGPSNMEAString(vByteArry)
                    vHasError = False
                    ' This -1 stays when GetUpperBound throws, but vHasError, not this value, marks
                    ' that case.
                    myLastIndex = -1
                    Try
                        ' GetUpperBound throws when UnPackageGPSNMEAString returns Nothing. The
                        ' catch turns that into vHasError = True, so an undecodable frame counts as
                        ' a retry. A zero-length array does not throw: its upper bound is -1, and
                        ' it goes to the no-reply branch below, which moves to the next port at
                        ' once without retrying.
                        myLastIndex = strDecodedString.GetUpperBound(0)
                    Catch ex As Exception
                        vHasError = True
                    End Try

                    ' Three outcomes follow. A non-empty result with ASACK first is a found unit.
                    ' A non-empty result with any other first field, or an empty result, rejects
                    ' the port. An undecodable result is retried.
                    If (vHasError = False) Then
                        If myLastIndex >= 0 Then
                            ' UCase makes the match case-insensitive, so a first field of "asack"
                            ' or "AsAck" also counts as an acknowledgement.
                            If UCase(strDecodedString(0)) = "ASACK" Then
                                '----------------------------------------------------------------------
                                UnitStats = " : GPS記錄資訊 = 不明"
                                ' The upper bound decides how much is shown. For ASACK,ID,STATUS
                                ' the bound is 2, so the ID and the decoded status are shown. For
                                ' ASACK,ID it is 1, so only the ID is shown and UnitStats keeps
                                ' its unknown text. For ASACK alone it is 0, so the ID shows as
                                ' unknown.
                                If strDecodedString.GetUpperBound(0) >= 2 Then
                                    If (strDecodedString(1) <> "") Then
                                        ' An empty ID field is replaced by gcsz_UnitID_UnKnow
                                        ' rather than shown blank.
                                        ShowDownloadInformation(strDecodedString(1), enuUnitInformation.UnitIDCode)
                                    Else
                                        ShowDownloadInformation(gcsz_UnitID_UnKnow, enuUnitInformation.UnitIDCode)
                                    End If
                                    ' DecoderUnitStatus is called twice on the same field. The
                                    ' True result becomes the suffix of the success message, and
                                    ' the False result fills the status display.
                                    UnitStats = DecoderUnitStatus(strDecodedString(2), True)
                                    ShowDownloadInformation(DecoderUnitStatus(strDecodedString(2), False), enuUnitInformation.UnitStatus)
                                ElseIf strDecodedString.GetUpperBound(0) >= 1 Then
                                    If (strDecodedString(1) <> "") Then
                                        ShowDownloadInformation(strDecodedString(1), enuUnitInformation.UnitIDCode)
                                    Else
                                        ShowDownloadInformation(gcsz_UnitID_UnKnow, enuUnitInformation.UnitIDCode)
                                    End If
                                Else
                                    ShowDownloadInformation(gcsz_UnitID_UnKnow, enuUnitInformation.UnitIDCode)
                                End If
                                '----------------------------------------------------------------------
                                If (chkAutoLockEnable.CheckState = CheckState.Checked) Then
                                    If (chkComLock.CheckState <> CheckState.Checked) Then
                                        chkComLock.CheckState = CheckState.Checked
                                        ' The lock port is taken from ComboComPort.SelectedIndex,
                                        ' and later branches compare it with
                                        ' stm_AutoScanCommPortNo.
                                        stm_AutoLockCOMPort = ComboComPort.SelectedIndex
                                    End If
                                End If
                                '----------------------------------------------------------------------
                                m_ComPort.CommuStats = m_ComPort.NewCommStats(clsComm_SerPort.enuCommuStats.enuComm_Close, COMPortName, True, True, False)
                                '----------------------------------------------------------------------
                                ShowDownLoadMessage_OK("與GPS連線成功" & UnitStats)
                                '----------------------------------------------------------------------
                                MsgBox(gcsz_MsgBox_AutoScan_OK_Message, MsgBoxStyle.Information)
                                '----------------------------------------------------------------------
                                SetToNewStatsMachine(stm_udtNmlStsMachineParm.SuccessNextState)
                            Else
                                '----------------------------------------------------------------------
                                If (chkComLock.CheckState = CheckState.Checked) Then
                                    '----------------------------------------------------------------------
                                    If (stm_AutoScanCommPortNo <> stm_AutoLockCOMPort) Then
                                        ' With the lock on, a wrong reply from another port sends
                                        ' the scan back to the locked port with a fresh retry
                                        ' count. A wrong reply from the locked port itself ends
                                        ' the scan in FaileNextState.
                                        AutoScanCommPortReFresh(stm_AutoLockCOMPort)
                                        stm_AutoScanCommPortNo = stm_AutoLockCOMPort
                                        stm_AutoScanRetryCounter = 0
                                    Else
                                        MsgBox(gcsz_MsgBox_AutoScan_Error_Message, MsgBoxStyle.Exclamation)
                                        '----------------------------------------------------------------------
                                        AttentionTimeOutMessage(stm_udtNmlStsMachineParm.FaileNextState, gcsz_Message_AutoScan_Error_Message)
                                    End If
                                    '----------------------------------------------------------------------
                                Else
                                    '----------------------------------------------------------------------
                                    stm_AutoScanCommPortNo = AutoScanCommPortIncress(stm_AutoScanCommPortNo)
                                    stm_AutoScanRetryCounter = 0
                                    ' Without the lock, the scan steps on and reports failure only
                                    ' once the index reaches myComPortMax. For example, with
                                    ' myComPortMax 4, a rejection on port 3 that steps the index
                                    ' to 4 ends the scan.
                                    If stm_AutoScanCommPortNo >= myComPortMax Then
                                        MsgBox(gcsz_MsgBox_AutoScan_Error_Message, MsgBoxStyle.Exclamation)
                                        AttentionTimeOutMessage(stm_udtNmlStsMachineParm.FaileNextState, gcsz_Message_AutoScan_Error_Message)
                                    End If
                                    '----------------------------------------------------------------------
                                End If
                            End If
                        Else
                            ' An empty decoded array takes the same lock-or-advance path as a
                            ' frame whose first field is not ASACK, with no retry.
                            If (chkComLock.CheckState = CheckState.Checked) Then
                                '----------------------------------------------------------------------
                                If (stm_AutoScanCommPortNo <> stm_AutoLockCOMPort) Then
                                    AutoScanCommPortReFresh(stm_AutoLockCOMPort)
                                    stm_AutoScanCommPortNo = stm_AutoLockCOMPort
                                    stm_AutoScanRetryCounter = 0
                                Else
                                    MsgBox(gcsz_MsgBox_AutoScan_Error_Message, MsgBoxStyle.Exclamation)
                                    '----------------------------------------------------------------------
                                    AttentionTimeOutMessage(stm_udtNmlStsMachineParm.FaileNextState, gcsz_Message_AutoScan_Error_Message)
                                End If
                                '----------------------------------------------------------------------
                            Else
                                '----------------------------------------------------------------------
                                stm_AutoScanCommPortNo = AutoScanCommPortIncress(stm_AutoScanCommPortNo)
                                stm_AutoScanRetryCounter = 0
                                If stm_AutoScanCommPortNo >= myComPortMax Then
                                    MsgBox(gcsz_MsgBox_AutoScan_Error_Message, MsgBoxStyle.Exclamation)
                                    AttentionTimeOutMessage(stm_udtNmlStsMachineParm.FaileNextState, gcsz_Message_AutoScan_Error_Message)
                                End If
                                '----------------------------------------------------------------------
                            End If
                        End If

                    Else

                        ' The counter counts undecodable frames on the current port and is set to
                        ' 0 whenever the port changes. From 0, the first and second bad frames
                        ' give 1 and 2 and retry, and the third gives 3 and gives up on the port.
                        stm_AutoScanRetryCounter = stm_AutoScanRetryCounter + 1
                        If (stm_AutoScanRetryCounter >= 3) Then
                            '----------------------------------------------------------------------
                            If (chkComLock.CheckState = CheckState.Checked) Then
                                '----------------------------------------------------------------------
                                If (stm_AutoScanCommPortNo <> stm_AutoLockCOMPort) Then
                                    ' After three bad frames the same lock rule applies: go back
                                    ' to the locked port if elsewhere, or end the scan if already
                                    ' on it.
                                    AutoScanCommPortReFresh(stm_AutoLockCOMPort)
                                    stm_AutoScanCommPortNo = stm_AutoLockCOMPort
                                    stm_AutoScanRetryCounter = 0
                                Else
                                    MsgBox(gcsz_MsgBox_AutoScan_Error_Message, MsgBoxStyle.Exclamation)
                                    '----------------------------------------------------------------------
                                    AttentionTimeOutMessage(stm_udtNmlStsMachineParm.FaileNextState, gcsz_Message_AutoScan_Error_Message)
                                End If
                                '----------------------------------------------------------------------
                            Else
                                '----------------------------------------------------------------------
                                stm_AutoScanCommPortNo = AutoScanCommPortIncress(stm_AutoScanCommPortNo)
                                stm_AutoScanRetryCounter = 0
                                ' The end-of-scan bound here is myComPortMax, the same as in the
                                ' other received-message branches.
                                If stm_AutoScanCommPortNo >= myComPortMax Then
                                    MsgBox(gcsz_MsgBox_AutoScan_Error_Message, MsgBoxStyle.Exclamation)
                                    AttentionTimeOutMessage(stm_udtNmlStsMachineParm.FaileNextState, gcsz_Message_AutoScan_Error_Message)
                                End If
                                '----------------------------------------------------------------------
                            End If
                        Else
                            ' Below three failures, AutoScanCommPortIncress is given one less than
                            ' the current index, whereas the branches that leave a port give it
                            ' the current index.
                            stm_AutoScanCommPortNo = AutoScanCommPortIncress(stm_AutoScanCommPortNo - 1)
                        End If
                    End If

                    '--------------------------------------------------------------------------
                Case envWorkingEvent.enuFrameTimeOut
                    '----------------------------------------------------------------------
                    If (chkComLock.CheckState = CheckState.Checked) Then
                        '----------------------------------------------------------------------
                        If (stm_AutoScanCommPortNo <> stm_AutoLockCOMPort) Then
                            ' A frame timeout is handled like a rejected reply. With the lock on,
                            ' the scan returns to the locked port or ends.
                            AutoScanCommPortReFresh(stm_AutoLockCOMPort)
                            stm_AutoScanCommPortNo = stm_AutoLockCOMPort
                            stm_AutoScanRetryCounter = 0
                        Else
                            ' An auto-scan frame timeout that ends the scan goes to
                            ' enuMachineState_Ready rather than to FaileNextState.
                            MsgBox(gcsz_MsgBox_AutoScan_Error_Message, MsgBoxStyle.Exclamation)
                            '----------------------------------------------------------------------
                            AttentionTimeOutMessage(enuStateMachine.enuMachineState_Ready, gcsz_Message_AutoScan_Error_Message)
                        End If
                        '----------------------------------------------------------------------
                    Else
                        '----------------------------------------------------------------------
                        stm_AutoScanCommPortNo = AutoScanCommPortIncress(stm_AutoScanCommPortNo)
                        stm_AutoScanRetryCounter = 0
                        ' The same Items.Count bound as the timer case, with failure to
                        ' enuMachineState_Ready.
                        If stm_AutoScanCommPortNo >= ComboComPort.Items.Count Then
                            MsgBox(gcsz_MsgBox_AutoScan_Error_Message, MsgBoxStyle.Exclamation)
                            AttentionTimeOutMessage(enuStateMachine.enuMachineState_Ready, gcsz_Message_AutoScan_Error_Message)
                        End If
                        '----------------------------------------------------------------------
                    End If

                    '--------------------------------------------------------------------------
            End Select


        Catch ex As Exception
            ' Exceptions from any branch are passed on to the caller unchanged in type.
            Throw ex
        End Try


    End Sub
	'*****************************************************************************
	'* GPS Ready 測試
	'*****************************************************************************
	Public Sub StateMachine_HelloToDevice(ByVal venvWorkingEvent As mduGlobalModule.envWorkingEvent, Optional ByRef vByteArry() As Byte = Nothing)
        ' Keeps the unknown-status text unless the ASACK reply carries a third field.
        Dim UnitStats As String

        Dim strDecodedString() As String
        Dim vHasError As Boolean
        Dim myLastIndex As Integer


        Try
            Select Case venvWorkingEvent
                '--------------------------------------------------------------------------
                Case envWorkingEvent.enuAutoRunningTimer
                    If (AutoRunning = True) Then
                        ' The hello call differs by goal. When success leads to Ready, the port
                        ' status is first set through NewCommStats to enuComm_Close and
                        ' HelloToDevice gets True as its third argument. Otherwise the status is
                        ' left alone and the third argument is False.
                        If stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_Ready Then
                            '----------------------------------------------------------------------
                            m_ComPort.CommuStats = m_ComPort.NewCommStats(clsComm_SerPort.enuCommuStats.enuComm_Close, COMPortName, True, True, False)
                            ' A send failure ends the test at once in FaileNextState, with no
                            ' retry.
                            If (HelloToDevice(False, True, True) = False) Then
                                '----------------------------------------------------------------------
                                ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_SendFaile)
                                SetToNewStatsMachine(stm_udtNmlStsMachineParm.FaileNextState)
                            Else
                                ShowDownLoadMessage_Normal(gcsz_Message_HelloToDevice_Prepare)
                                ShowWorkingMessage(gcsz_Message_Error_OperProgram_SendFaile, False, vbCrLf)
                                '----------------------------------------------------------------------
                            End If
                        Else
                            ' Used when success leads anywhere other than Ready, such as
                            ' enuMachineState_LoadData.
                            If (HelloToDevice(False, True, False) = False) Then
                                ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_SendFaile)
                                SetToNewStatsMachine(stm_udtNmlStsMachineParm.FaileNextState)
                            Else
                                ShowDownLoadMessage_Normal(gcsz_Message_HelloToDevice_Prepare)
                            End If
                        End If
                        '----------------------------------------------------------------------
                    Else
                        '----------------------------------------------------------------------
                        ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_NullAutoTime)
                        ' Unlike the auto scan, which just waits, a tick with AutoRunning False
                        ' fails this state at once.
                        SetToNewStatsMachine(stm_udtNmlStsMachineParm.FaileNextState)
                        '----------------------------------------------------------------------
                    End If

                    '--------------------------------------------------------------------------
                Case envWorkingEvent.enuReceivedUnitMessage
                    ' Decoding and field handling match the auto-scan case, but a rejection here
                    ' never moves to another port.
                    strDecodedString = UnPackageGPSNMEAString(vByteArry)
                    vHasError = False
                    myLastIndex = -1
                    Try
                        myLastIndex = strDecodedString.GetUpperBound(0)
                    Catch ex As Exception
                        vHasError = True
                    End Try

                    If (vHasError = False) Then
                        If myLastIndex >= 0 Then
                            ' The same case-insensitive ASACK test as in the auto scan.
                            If UCase(strDecodedString(0)) = "ASACK" Then
                                '----------------------------------------------------------------------
                                UnitStats = " : GPS記錄資訊 = 不明"
                                ' Same field-count rule as the auto scan: bound 2 shows the ID and
                                ' status, bound 1 the ID only, and bound 0 an unknown ID.
                                If strDecodedString.GetUpperBound(0) >= 2 Then
                                    If (strDecodedString(1) <> "") Then
                                        ShowDownloadInformation(strDecodedString(1), enuUnitInformation.UnitIDCode)
                                    Else
                                        ShowDownloadInformation(gcsz_UnitID_UnKnow, enuUnitInformation.UnitIDCode)
                                    End If
                                    UnitStats = DecoderUnitStatus(strDecodedString(2), True)
                                    ShowDownloadInformation(DecoderUnitStatus(strDecodedString(2), False), enuUnitInformation.UnitStatus)
                                ElseIf strDecodedString.GetUpperBound(0) >= 1 Then
                                    If (strDecodedString(1) <> "") Then
                                        ShowDownloadInformation(strDecodedString(1), enuUnitInformation.UnitIDCode)
                                    Else
                                        ShowDownloadInformation(gcsz_UnitID_UnKnow, enuUnitInformation.UnitIDCode)
                                    End If
                                Else
                                    ShowDownloadInformation(gcsz_UnitID_UnKnow, enuUnitInformation.UnitIDCode)
                                End If
                                '----------------------------------------------------------------------
                                If stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_Ready Then
                                    ' Only two success targets are handled. Ready gets an OK
                                    ' message box and the transition, and LoadData gets two
                                    ' progress messages and the transition. Any other
                                    ' SuccessNextState leaves the machine in this state.
                                    ShowDownLoadMessage_OK("GPS連線成功" & UnitStats)
                                    '----------------------------------------------------------------------
                                    MsgBox(gcsz_MsgBox_HelloToDevice_OK_Message, MsgBoxStyle.Information)
                                    '----------------------------------------------------------------------
                                    SetToNewStatsMachine(stm_udtNmlStsMachineParm.SuccessNextState)
                                    '----------------------------------------------------------------------
                                ElseIf stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_LoadData Then
                                    ShowDownLoadMessage_Normal("GPS連線成功" & UnitStats)
                                    ShowDownLoadMessage_Normal(gcsz_Message_LoadData_Prepare)
                                    '----------------------------------------------------------------------
                                    SetToNewStatsMachine(stm_udtNmlStsMachineParm.SuccessNextState)
                                    '----------------------------------------------------------------------
                                End If
                            Else
                                ' A reply whose first field is not ASACK fails the test directly.
                                ShowDownLoadMessage_Abnormal(gcsz_MsgBox_HelloToDevice_Error_Message)
                                SetToNewStatsMachine(stm_udtNmlStsMachineParm.FaileNextState)
                            End If
                        Else
                            ' An empty decoded array fails the same way as a wrong first field.
                            ShowDownLoadMessage_Abnormal(gcsz_MsgBox_HelloToDevice_Error_Message)
                            SetToNewStatsMachine(stm_udtNmlStsMachineParm.FaileNextState)

                        End If

                    Else
                        ' This counter is the one the auto scan uses, and this method never sets
                        ' it to 0. Retries here start from whatever value the auto scan left.
                        stm_AutoScanRetryCounter = stm_AutoScanRetryCounter + 1
                        ' Three undecodable frames end the test with a message box and
                        ' FaileNextState.
                        If (stm_AutoScanRetryCounter >= 3) Then
                            MsgBox(gcsz_MsgBox_HelloToDevice_Error_Message, MsgBoxStyle.Exclamation)
                            AttentionTimeOutMessage(stm_udtNmlStsMachineParm.FaileNextState, gcsz_Message_NormalTimeout_Error_Message)
                        Else
                            ' Below the limit, the same one-less-than-current index is passed as
                            ' in the auto-scan retry.
                            stm_AutoScanCommPortNo = AutoScanCommPortIncress(stm_AutoScanCommPortNo - 1)
                        End If
                    End If

                    '--------------------------------------------------------------------------
                Case envWorkingEvent.enuFrameTimeOut
                    ' A frame timeout fails the hello test without any retry.
                    AttentionTimeOutMessage(stm_udtNmlStsMachineParm.FaileNextState, gcsz_MsgBox_HelloToDevice_Error_Message)

                    '--------------------------------------------------------------------------
            End Select


        Catch ex As Exception
            Throw ex
        End Try


    End Sub

    ''' <summary>
    ''' Loads the data file on a tick and chains into linking to the unit. Success is routed so that
    ''' the link is followed by attaching.
    ''' </summary>
    Public Sub StateMachine_LoadData(ByVal venvWorkingEvent As mduGlobalModule.envWorkingEvent)

        ' Only the timer event is handled. There is no Try block, so an exception from the load or
        ' the display calls goes straight to the caller.
        Select Case venvWorkingEvent
            Case envWorkingEvent.enuAutoRunningTimer
                If (AutoRunning = True) Then
                    ShowDownLoadMessage_Normal(gcsz_Message_LoadData_Prepare)
                    ' On failure, the error text comes from mDownloadData_Global.ErrorMessage,
                    ' which the loader is expected to have set.
                    If (LoadDataFromFile_APD() = True) Then
                        ' Copies the loaded data's newer-version flag into the shared state
                        ' parameters so later states can read it.
                        stm_udtNmlStsMachineParm.DataVersion_Newer = mDownloadData_Global.DataVersion_Newer
                        ShowDownLoadMessage_Normal(gcsz_Message_LoadData_OK)
                        ShowDownloadInformation(mDownloadData_Global.DataFileVersion, enuUnitInformation.MapFileVersion)
                        ' SuccessNextState is written before the transition, so the state entered
                        ' next already sees enuMachineState_AttachToDevice_Ext as its success
                        ' target.
                        stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_AttachToDevice_Ext
                        SetToNewStatsMachine(enuStateMachine.enuMachineState_LinkToDevice)
                        ' The one-second timer is enabled after the transition, so its ticks
                        ' arrive in the link state.
                        tmrOneSecTimer.Enabled = True
                    Else
                        ShowDownLoadMessage_Abnormal(mDownloadData_Global.ErrorMessage)
                        SetToNewStatsMachine(stm_udtNmlStsMachineParm.FaileNextState)
                    End If
                Else
                    '--------------------------------------------------------------------------
                    ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_NullAutoTime)
                    SetToNewStatsMachine(stm_udtNmlStsMachineParm.FaileNextState)
                    '--------------------------------------------------------------------------
                End If

                '--------------------------------------------------------------------------
        End Select


    End Sub


End Class
