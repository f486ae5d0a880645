' Drives a serial-link GPS unit through a chain of timer-driven and frame-driven states. Each
' handler acts on one envWorkingEvent for one state and moves on through SetToNewStatsMachine,
' which also re-arms AutoRunning. The reset path sends a reset command and waits through a
' countdown with the port closed. It then reopens the port in GPS mode and sends a hello sentence
' every second until an ASACK reply with an accepted status arrives or the countdown runs out. The
' single-frame and block download handlers take their messages and next states from a
' udtNormalStatusMachineParm record, CRC-check and link-check each reply, and route to
' SuccessNextState or FaileNextState. The handlers share stm_WaitDeviceTimer, stm_HelloOKFlag,
' stm_AutoScanRetryCounter, tmrOneSecTimer and m_ComPort.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Threading

Partial Friend Class frmGPS_Data_Updater_VBN2
	Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Sends the reset command on the auto-run event. When that frame ends, it switches to DoWait
    ''' with the one-second timer stopped. A timeout goes to the record's failure state.
    ''' </summary>
    Sub StateMachine_ResetDevice(ByVal venvWorkingEvent As envWorkingEvent)


        ' Passed ByRef as the payload; the reset command carries no data, so it stays Nothing.
        Dim vByteArry As Byte()
		vByteArry = Nothing
		Select Case venvWorkingEvent
			Case envWorkingEvent.enuAutoRunningTimer	'Add 06.01.2008
                If AutoRunning Then
                    ShowDownLoadMessage_Normal(gcsz_Message_ResetDevice_Prepare)
                    ' A failed send ends the sequence at Ready and closes the port rather than
                    ' waiting for a frame timeout.
                    If Not AutoSendMessageToUnit(stm_udtNmlStsMachineParm, clsLinkUnit.SubGroupPattern.enuPtnCodeCMD1SRst, vByteArry, 0, 0, True, False) Then
                        StatsMachine_ReturnToReady(True)
                    End If
                End If
			Case envWorkingEvent.enuFrameTrxEnd

                ShowDownLoadMessage_Normal(gcsz_Message_ResetDevice_OK)
                stm_HelloOKFlag = False
                ' This UnitOK value is replaced by the reset countdown when DoWait's auto-run
                ' branch runs.
                stm_WaitDeviceTimer = gc_UnitDoWaitTimeSecs_UnitOK
                tmrOneSecTimer.Enabled = False
                ' SetToNewStatsMachine sets AutoRunning back to True, and DoWait's
                ' enuAutoRunningTimer branch checks that flag before it starts the countdown.
                SetToNewStatsMachine(enuStateMachine.enuMachineState_DoWait)
                ShowDownLoadMessage_Normal(gcsz_Message_WaitDeviceOK_Prepare)

			Case envWorkingEvent.enuFrameTimeOut
				AttentionTimeOutMessage(stm_udtNmlStsMachineParm.FaileNextState, gcsz_Message_ResetDevice_Error_Message)
		End Select
	End Sub
	''' <summary>
	''' Waits with the port closed while the unit restarts. The auto-run event starts a countdown,
	''' the one-second event counts it down, and when it runs out control passes to WaitDeviceOK.
	''' </summary>
	Sub StateMachine_DoWait(ByVal venvWorkingEvent As envWorkingEvent, Optional ByRef vByteArry As Byte() = Nothing)

		Select Case venvWorkingEvent
			Case envWorkingEvent.enuAutoRunningTimer	'Add 06.01.2008
                If AutoRunning Then
                    tmrOneSecTimer.Enabled = False
                    ' The start time is kept only for the elapsed-seconds display; the countdown
                    ' itself lives in stm_WaitDeviceTimer.
                    stm_udtNmlStsMachineParm.StsDowmLoadTimeClock = Now()
                    stm_HelloOKFlag = False
                    stm_WaitDeviceTimer = gc_UnitDoWaitTimeSecs_Reset

                    tmrOneSecTimer.Enabled = True
                    ' Closing the port here keeps it closed for the whole wait; WaitDeviceOK
                    ' reopens it in GPS mode.
                    m_ComPort.CommuStats = m_ComPort.NewCommStats(clsComm_SerPort.enuCommuStats.enuComm_Close, COMPortName, True, True, False)
                Else
                    StatsMachine_ReturnToReady(True)
                    ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_NullAutoTime)
                End If

            Case envWorkingEvent.enuReceivedUnitMessage
                ' Messages received while waiting are parsed and the result is dropped, so nothing
                ' that arrives now ends the wait early.
                Call UnPackageGPSNMEAString(vByteArry)

            Case envWorkingEvent.enuOneSecondTimer
                ' The counter is decremented before the test. A start value of 5 shows elapsed
                ' time on four ticks and moves to WaitDeviceOK on the fifth; a start of 0 or less
                ' moves on at the first tick.
                stm_WaitDeviceTimer -= 1
                If stm_WaitDeviceTimer > 0 Then
                    ' Shows the seconds since StsDowmLoadTimeClock, which count up, not the
                    ' remaining countdown.
                    ShowWorkingMessage(CStr(DateDiff(DateInterval.Second, _
                    stm_udtNmlStsMachineParm.StsDowmLoadTimeClock, Now())), True, " : ")    'Add 12.22.2008

                Else
                    stm_HelloOKFlag = False
                    stm_WaitDeviceTimer = gc_UnitDoWaitTimeSecs_UnitOK
                    tmrOneSecTimer.Enabled = False
                    ' Allows three failed hello sends in WaitDeviceOK. Failures take the counter 2
                    ' to 1 to 0 to -1, and only a failure seen with it already below zero aborts.
                    stm_AutoScanRetryCounter = 2
                    SetToNewStatsMachine(enuStateMachine.enuMachineState_WaitDeviceOK)

                    ShowDownLoadMessage_Normal(gcsz_Message_WaitDeviceOK_Prepare)
                End If
        End Select
	End Sub
	''' <summary>
	''' Polls the unit with a hello sentence each second until it answers ASACK with an accepted
	''' status, then finishes at Ready on the next tick. Running out of countdown or send retries
	''' also returns to Ready.
	''' </summary>
	Sub StateMachine_WaitDeviceOK(ByVal venvWorkingEvent As envWorkingEvent, Optional ByRef vByteArry As Byte() = Nothing)

        Select Case venvWorkingEvent
            'Add 06.01.2008
            Case envWorkingEvent.enuAutoRunningTimer
                If AutoRunning Then

                    ' Default status text, meaning unknown, kept in stm_WaitString until an ASACK
                    ' reply supplies the decoded one.
                    stm_WaitString = " : GPS記錄資訊 = 不明"
                    'sending 16
                    tmrOneSecTimer.Enabled = False
                    stm_udtNmlStsMachineParm.StsDowmLoadTimeClock = Now()

                    stm_HelloOKFlag = False
                    stm_WaitDeviceTimer = gc_UnitDoWaitTimeSecs_UnitOK
                    ' Here the close state is assigned directly instead of going through
                    ' NewCommStats as the other branches do.
                    m_ComPort.CommuStats = clsComm_SerPort.enuCommuStats.enuComm_Close

                    tmrOneSecTimer.Enabled = True
                Else
                    StatsMachine_ReturnToReady(True)
                    ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_NullAutoTime)
                End If

            Case envWorkingEvent.enuReceivedUnitMessage
                Dim strArry() As String
                ' The parsed array may be Nothing, so GetUpperBound below can throw; that is
                ' caught and treated as no usable reply.
                strArry = UnPackageGPSNMEAString(vByteArry)
                Dim vError As Boolean
                vError = False
                Dim vUpper As Integer
                vUpper = -1
                Try
                    vUpper = strArry.GetUpperBound(0)
                Catch ex As Exception
                    vError = True
                End Try
                ' At least three fields are needed because the status is read from index 2.
                If Not vError And vUpper >= 2 Then
                    ' Replies other than ASACK are ignored and the countdown carries on.
                    If UCase(strArry(0)) = "ASACK" Then

                        'Add 06.01.2008
                        Try
                            ' The port is closed as soon as the acknowledgement arrives; any error
                            ' while closing is ignored.
                            m_ComPort.CommuStats = m_ComPort.NewCommStats(clsComm_SerPort.enuCommuStats.enuComm_Close, COMPortName, True, True, False)
                        Catch ex As Exception
                        End Try
                        Dim vUnitStatus As String
                        ' Decoded without the lead text so it can be compared with the normal and
                        ' download-licence-expired texts. A status with several flags comes back
                        ' comma-joined and matches neither, so it takes the error route.
                        vUnitStatus = DecoderUnitStatus(strArry(2), False)
                        If vUnitStatus = "正常" Or vUnitStatus = "資料下載授權期限到期" Then
                            ' Setting the flag stops the countdown, and the next one-second tick
                            ' takes the finished branch.
                            stm_HelloOKFlag = True
                            stm_WaitString = DecoderUnitStatus(strArry(2), True)
                            ShowDownloadInformation(DecoderUnitStatus(strArry(2), False), enuUnitInformation.UnitStatus)
                        Else
                            ' Passes False because the port was already closed above.
                            StatsMachine_ReturnToReady(False)
                            '錯誤信息5
                            ShowDownLoadMessage_Abnormal(gcsz_Message_WaitDeviceOK_Error_Flash)
                            MsgBox(gcsz_MsgBox_WaitDeviceOK_Error_Flash, MsgBoxStyle.Exclamation)
                        End If

                    End If
                End If

            Case envWorkingEvent.enuOneSecondTimer
                If Not stm_HelloOKFlag Then
                    stm_WaitDeviceTimer -= 1
                    If stm_WaitDeviceTimer > 0 Then
                        ' Any exception while opening or sending is swallowed, so such a tick only
                        ' counts down without ending the sequence.
                        Try
                            ShowWorkingMessage(CStr(DateDiff(DateInterval.Second, _
                            stm_udtNmlStsMachineParm.StsDowmLoadTimeClock, Now())), True, " : ")    'Add 12.22.2008

                            ' When the named port is not among the system's serial ports, nothing
                            ' is sent this tick but the countdown still runs.
                            If TestCommPortAvailable_Ex Then

                                If Me.m_ComPort.CommuStats <> clsComm_SerPort.enuCommuStats.enuComm_OpenGPS Then
                                    Me.m_ComPort.CommuStats = Me.m_ComPort.NewCommStats(clsComm_SerPort.enuCommuStats.enuComm_OpenGPS, COMPortName, True, False, False)
                                End If
                                If Me.m_ComPort.CommuStats = clsComm_SerPort.enuCommuStats.enuComm_OpenGPS Then
                                    ' Only a failed send uses up a retry; a send that succeeds but
                                    ' gets no answer just waits for the next tick.
                                    If Not HelloToDevice(True, True, False) Then
                                        If stm_AutoScanRetryCounter < 0 Then
                                            StatsMachine_ReturnToReady(True)
                                            ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_SendFaile)
                                        Else
                                            stm_AutoScanRetryCounter -= 1
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Else
                        ' The countdown ran out with no accepted ASACK reply.
                        StatsMachine_ReturnToReady(True)
                        ShowDownLoadMessage_Abnormal(gcsz_Message_WaitDeviceOK_Error_Message)
                        MsgBox(gcsz_MsgBox_WaitDeviceOK_Error_Message, MsgBoxStyle.Critical)
                    End If
                Else
                    ' Reached on the tick after an accepted ASACK, so success is reported here
                    ' rather than in the reply handler.
                    StatsMachine_ReturnToReady(True)
                    ShowDownLoadMessage_OK(gcsz_Message_DownLoadFinish_Message)
                    MsgBox(gcsz_MsgBox_DownLoadFinish_Message, MsgBoxStyle.Information)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Returns the machine to Ready, closing the port first when asked; exceptions from either step
    ''' go to the caller.
    ''' </summary>
    Private Sub StatsMachine_ReturnToReady(ByVal vCommClose As Boolean)

        If vCommClose Then
            Try
                m_ComPort.CommuStats = m_ComPort.NewCommStats(clsComm_SerPort.enuCommuStats.enuComm_Close, COMPortName, True, True, False)
            Catch ex As Exception
                Throw ex
            End Try
        End If

        Try
            SetToNewStatsMachine(enuStateMachine.enuMachineState_Ready)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Every state change also sets AutoRunning to True, which each shown handler checks before
    ''' acting on enuAutoRunningTimer.
    ''' </summary>
    Private Sub SetToNewStatsMachine(Optional ByRef vNewStsMachine As enuStateMachine = enuStateMachine.enuMachineState_Ready)

        stm_MyStateMachine = vNewStsMachine
        AutoRunning = True          'Add 06.01.2008
    End Sub

    ''' <summary>
    ''' Runs one command/reply exchange described by the record. The auto-run event sends
    ''' CurrSubGroupPattern with HostImageData, and the reply is checked and routed to
    ''' SuccessNextState or FaileNextState. The record is ByRef, so RealDeviceData set here reaches
    ''' the caller.
    ''' </summary>
    Private Function StatsMachine_DownloadNormal(ByRef vNormalStatusMachineParm As udtNormalStatusMachineParm) As Boolean
        StatsMachine_DownloadNormal = False
        Select Case vNormalStatusMachineParm.EventType
            Case envWorkingEvent.enuAutoRunningTimer
                ' When AutoRunning is False the event is ignored and False is returned.
                If AutoRunning Then

                    ' The two attach states pass False as the sixth argument of
                    ' AutoSendMessageToUnit; every other state passes True.
                    If vNormalStatusMachineParm.CurrStatusMachine = enuStateMachine.enuMachineState_AttachToDevice_Ext Or _
                        vNormalStatusMachineParm.CurrStatusMachine = enuStateMachine.enuMachineState_AttachToDevice Then
                        StatsMachine_DownloadNormal = AutoSendMessageToUnit(vNormalStatusMachineParm, vNormalStatusMachineParm.CurrSubGroupPattern, vNormalStatusMachineParm.HostImageData, 0, 0, False, False)
                    Else
                        StatsMachine_DownloadNormal = AutoSendMessageToUnit(vNormalStatusMachineParm, vNormalStatusMachineParm.CurrSubGroupPattern, vNormalStatusMachineParm.HostImageData, 0, 0, True, False)
                    End If
                    If Not StatsMachine_DownloadNormal Then
                        ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_SendFaile)
                        SetToNewStatsMachine(vNormalStatusMachineParm.FaileNextState)
                    Else
                        ShowDownLoadMessage_Normal(vNormalStatusMachineParm.PrepareMessage)
                    End If
                End If

            Case envWorkingEvent.enuReceivedUnitMessage
                StatsMachine_DownloadNormal = False
                ' The reply must pass the CRC check on DeviceImageData and then the link check
                ' against CheckStatus before any state-specific handling.
                If CheckCRCSum(vNormalStatusMachineParm.DeviceImageData, 0, -1) Then

                    vNormalStatusMachineParm.RealDeviceData = UnitMessageOut_WorkPage(vNormalStatusMachineParm.DeviceImageData)
                    If CheckLinkStats(vNormalStatusMachineParm.CheckStatus, True) Then
                        Select Case vNormalStatusMachineParm.CurrStatusMachine
                            ' Command-only states need nothing beyond a valid reply. States not
                            ' named in this Select leave the result False and take the failure
                            ' route.
                            Case enuStateMachine.enuMachineState_AttachToDevice_Ext, enuStateMachine.enuMachineState_SetSecu_1, enuStateMachine.enuMachineState_AttachToDevice, _
                                enuStateMachine.enuMachineState_EraseFlash, enuStateMachine.enuMachineState_DownLoad_FCBData, enuStateMachine.enuMachineState_SetSecu_2, enuStateMachine.enuMachineState_DownLoadLicenseDate

                                StatsMachine_DownloadNormal = True
                            Case enuStateMachine.enuMachineState_UpLoadUserID
                                ' Each upload state succeeds only if its parser accepts
                                ' RealDeviceData.
                                StatsMachine_DownloadNormal = UpLoadUserID(vNormalStatusMachineParm)
                            Case enuStateMachine.enuMachineState_UpLoadUnitStats
                                StatsMachine_DownloadNormal = UpLoadUnitStatus(vNormalStatusMachineParm)
                            Case enuStateMachine.enuMachineState_UpLoadUnitProgVer
                                StatsMachine_DownloadNormal = UpLoadUnitProgramVersion(vNormalStatusMachineParm)
                            Case enuStateMachine.enuMachineState_UpLoadLicenseDate
                                StatsMachine_DownloadNormal = UpLoadLicenseDate(vNormalStatusMachineParm)
                            Case enuStateMachine.enuMachineState_UpLoadUnitMapVersion
                                StatsMachine_DownloadNormal = UpLoadMapDataVersion(vNormalStatusMachineParm)
                        End Select
                    End If
                End If

                ' Every reply, good or bad, leads to a state change, so this handler never waits
                ' for a second reply.
                If StatsMachine_DownloadNormal Then
                    ShowDownLoadMessage_Normal(vNormalStatusMachineParm.SuccessMessage)
                    SetToNewStatsMachine(vNormalStatusMachineParm.SuccessNextState)
                Else
                    ShowDownLoadMessage_Abnormal(vNormalStatusMachineParm.FailMessage)
                    SetToNewStatsMachine(vNormalStatusMachineParm.FaileNextState)
                End If

            Case envWorkingEvent.enuFrameTimeOut
                ' A timeout is not retried here, unlike in the block download.
                AttentionTimeOutMessage(vNormalStatusMachineParm.FaileNextState, vNormalStatusMachineParm.FailMessage)
        End Select
    End Function

    ''' <summary>
    ''' Sends a data image one block per exchange, using PrepareNewFlashBlock when vFlashDataType is
    ''' True and PrepareNewEEPBlock otherwise. Each good reply triggers the next block. A bad reply
    ''' or timeout resends the current block until retries run out.
    ''' </summary>
    Private Function StatsMachine_DownloadDataBlocks(ByRef vNormalStatusMachineParm As udtNormalStatusMachineParm, Optional ByVal vFlashDataType As Boolean = True) As Boolean
        StatsMachine_DownloadDataBlocks = False
        Dim vPrepareDownLoadResult As PrepareDownLoadUnitSts

        Select Case vNormalStatusMachineParm.EventType
            Case envWorkingEvent.enuAutoRunningTimer
                If AutoRunning Then
                    If vFlashDataType Then
                        ' First argument True and second False here and after a good reply; the
                        ' resend paths pass False, True instead.
                        vPrepareDownLoadResult = PrepareNewFlashBlock(vNormalStatusMachineParm, True, False)
                    Else
                        vPrepareDownLoadResult = PrepareNewEEPBlock(vNormalStatusMachineParm, True, False)
                    End If
                    ' Any other result means a block was sent, and the state stays unchanged until
                    ' the reply.
                    Select Case vPrepareDownLoadResult
                        Case PrepareDownLoadUnitSts.enuPrepareDnLd_SendToUnitError
                            ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_PrepareFlashOrEEPToDevice)
                            SetToNewStatsMachine(vNormalStatusMachineParm.FaileNextState)
                        Case PrepareDownLoadUnitSts.enuPrepareDnLd_Empty        'Download finished
                            ShowDownLoadMessage_Normal(vNormalStatusMachineParm.SuccessMessage)
                            SetToNewStatsMachine(vNormalStatusMachineParm.SuccessNextState)
                    End Select
                Else
                    ' Unlike StatsMachine_DownloadNormal, a cleared AutoRunning flag counts as a
                    ' failure here.
                    ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_NullAutoTime)
                    SetToNewStatsMachine(vNormalStatusMachineParm.FaileNextState)
                End If


            Case envWorkingEvent.enuReceivedUnitMessage
                StatsMachine_DownloadDataBlocks = False
                If CheckCRCSum(vNormalStatusMachineParm.DeviceImageData, 0, -1) Then
                    vNormalStatusMachineParm.RealDeviceData = UnitMessageOut_WorkPage(vNormalStatusMachineParm.DeviceImageData)
                    If CheckLinkStats(vNormalStatusMachineParm.CheckStatus, True) Then
                        StatsMachine_DownloadDataBlocks = True
                    End If
                End If      'Check CRC
                ' The result is reset and then set True for every outcome except a send error, so
                ' True means the transfer went on or finished.
                If StatsMachine_DownloadDataBlocks Then     'Link To Device Successful
                    'Next 1 Frame
                    StatsMachine_DownloadDataBlocks = False
                    If vFlashDataType Then
                        vPrepareDownLoadResult = PrepareNewFlashBlock(vNormalStatusMachineParm, True, False)
                    Else
                        vPrepareDownLoadResult = PrepareNewEEPBlock(vNormalStatusMachineParm, True, False)
                    End If
                    Select Case vPrepareDownLoadResult
                        Case PrepareDownLoadUnitSts.enuPrepareDnLd_SendToUnitError
                            ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_PrepareFlashOrEEPToDevice)
                            SetToNewStatsMachine(vNormalStatusMachineParm.FaileNextState)
                        Case PrepareDownLoadUnitSts.enuPrepareDnLd_Empty        'Download finished
                            ShowDownLoadMessage_Normal(vNormalStatusMachineParm.SuccessMessage)
                            SetToNewStatsMachine(vNormalStatusMachineParm.SuccessNextState)
                            StatsMachine_DownloadDataBlocks = True
                        Case Else
                            StatsMachine_DownloadDataBlocks = True
                    End Select
                Else
                    'try again

                    mCurrLinkUnit.RetryCounter += 1
                    ' A block's RetryCounter starts at -1 and is incremented before the test, so
                    ' with MaxLinkRetryTimes = 3 the first four failures resend and the fifth
                    ' aborts. Bad replies and timeouts add to the same counter.
                    If mCurrLinkUnit.RetryCounter <= mCurrLinkUnit.MaxLinkRetryTimes Then
                        If vFlashDataType Then
                            vPrepareDownLoadResult = PrepareNewFlashBlock(vNormalStatusMachineParm, False, True)
                        Else
                            vPrepareDownLoadResult = PrepareNewEEPBlock(vNormalStatusMachineParm, False, True)
                        End If
                        Select Case vPrepareDownLoadResult
                            Case PrepareDownLoadUnitSts.enuPrepareDnLd_SendToUnitError
                                ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_PrepareFlashOrEEPToDevice)
                                SetToNewStatsMachine(vNormalStatusMachineParm.FaileNextState)
                            Case PrepareDownLoadUnitSts.enuPrepareDnLd_Empty        'Download finished
                                ShowDownLoadMessage_Normal(vNormalStatusMachineParm.SuccessMessage)
                                SetToNewStatsMachine(vNormalStatusMachineParm.SuccessNextState)
                                StatsMachine_DownloadDataBlocks = True
                            Case Else
                                StatsMachine_DownloadDataBlocks = True
                        End Select
                    Else
                        ShowDownLoadMessage_Abnormal(vNormalStatusMachineParm.FailMessage)
                        SetToNewStatsMachine(vNormalStatusMachineParm.FaileNextState)
                    End If
                End If
            Case envWorkingEvent.enuFrameTimeOut
                'try again

                mCurrLinkUnit.RetryCounter += 1
                ' Timeouts share the retry count with bad replies; once it is used up, the timeout
                ' handler gets the failure state and message.
                If mCurrLinkUnit.RetryCounter <= mCurrLinkUnit.MaxLinkRetryTimes Then
                    If vFlashDataType Then
                        vPrepareDownLoadResult = PrepareNewFlashBlock(vNormalStatusMachineParm, False, True)
                    Else
                        vPrepareDownLoadResult = PrepareNewEEPBlock(vNormalStatusMachineParm, False, True)
                    End If
                    Select Case vPrepareDownLoadResult
                        Case PrepareDownLoadUnitSts.enuPrepareDnLd_SendToUnitError
                            ShowDownLoadMessage_Abnormal(gcsz_Message_Error_OperProgram_PrepareFlashOrEEPToDevice)
                            SetToNewStatsMachine(vNormalStatusMachineParm.FaileNextState)

                        Case PrepareDownLoadUnitSts.enuPrepareDnLd_Empty        'Download finished
                            ShowDownLoadMessage_Normal(vNormalStatusMachineParm.SuccessMessage)
                            SetToNewStatsMachine(vNormalStatusMachineParm.SuccessNextState)
                            StatsMachine_DownloadDataBlocks = True
                        Case Else
                            StatsMachine_DownloadDataBlocks = True
                    End Select
                Else
                    AttentionTimeOutMessage(vNormalStatusMachineParm.FaileNextState, vNormalStatusMachineParm.FailMessage)
                End If

            Case envWorkingEvent.enuOneSecondTimer
                ' One-second ticks only refresh the progress and elapsed clock; they don't drive
                ' the transfer.
                ShowDownloadProgress()
                ShowDownloadTimeClock(vNormalStatusMachineParm.StsDowmLoadTimeClock)


        End Select

    End Function

    'UnitStatusString is the Hex String to indicator the Unit Status
    Private Function DecoderUnitStatus(ByVal vStsString As String, Optional ByRef vMessageLeadRequest As Boolean = True) As String

        ' Reads the status field as one hex byte and joins the text for each flag set,
        ' comma-separated in the order UID, flash, system, licence. No flag gives the normal text,
        ' so "00" yields gcsz_UnitStatus_Normal, prefixed with the lead when vMessageLeadRequest
        ' is True.
        Dim vByteData As Byte
        Dim vResultString As String
        vResultString = Nothing
        ' With Option Strict Off the "&H" string is converted to Byte, so a field that is not hex
        ' or is above FF throws here.
        vByteData = "&H" & vStsString
        Dim vStatsEnum As enuWorkingStats
        vStatsEnum = vByteData

        '2010.02.23.新增
        If (vStatsEnum And enuWorkingStats.enuError_UID) <> 0 Then
            ' Comparing with Nothing treats an empty string as equal, so a comma is added only
            ' after a first entry.
            If vResultString <> Nothing Then vResultString &= ","
            vResultString &= gcsz_UnitStatus_Error_UID

        End If
        If (vStatsEnum And enuWorkingStats.enuError_Flash) <> 0 Then
            If vResultString <> Nothing Then vResultString &= ","
            vResultString &= gcsz_UnitStatus_Error_Flash
        End If
        ' Masks bits 0, 1 and 3 together (11 is binary 1011); any one of them adds the system-unit
        ' text.
        If (vStatsEnum And CType(11, enuWorkingStats)) <> 0 Then
            If vResultString <> Nothing Then vResultString &= ","
            vResultString &= gcsz_UnitStatus_Error_SYSUnit
        End If

        ' Add enuError_LicenseOver 2010.04.12

        If (vStatsEnum And enuWorkingStats.enuError_LicenseOver) <> 0 Then
            If vResultString <> Nothing Then vResultString &= ","
            vResultString &= gcsz_UnitStatus_Error_LicenseOver
        End If

        If vResultString = Nothing Then
            vResultString = gcsz_UnitStatus_Normal
        End If
        If vMessageLeadRequest Then
            vResultString = " : GPS記錄資訊 = " & vResultString
        End If
        DecoderUnitStatus = vResultString

    End Function

    ''' <summary>
    ''' Selects the given port only when it is below myComPortMax, and re-arms AutoRunning for a new
    ''' scan.
    ''' </summary>
    Private Sub AutoScanCommPortReFresh(ByVal vCommPortNo As Integer)
        If vCommPortNo < myComPortMax Then
            Call ChangeCommPortNoToPresent(vCommPortNo)
            AutoRunning = True              'Rescan Device Add 06.01.2008
        End If

    End Sub

    ''' <summary>
    ''' Returns the next port number even when it reaches myComPortMax, in which case no port is
    ''' selected and AutoRunning is unchanged. With myComPortMax 8, input 7 returns 8 and changes
    ''' nothing else.
    ''' </summary>
    Private Function AutoScanCommPortIncress(ByVal vCommPortNo As Integer) As Integer
        vCommPortNo += 1

        If vCommPortNo < myComPortMax Then
            Call ChangeCommPortNoToPresent(vCommPortNo)
            AutoRunning = True              'Rescan Device Add 06.01.2008
        End If
        AutoScanCommPortIncress = vCommPortNo

    End Function
    ''' <summary>
    ''' True only when COMPortName equals one of the serial port names the system currently reports;
    ''' an empty list gives False.
    ''' </summary>
    Private Function TestCommPortAvailable_Ex() As Boolean
        TestCommPortAvailable_Ex = False
        For Each vPortName As String In My.Computer.Ports.SerialPortNames
            If vPortName = COMPortName Then
                TestCommPortAvailable_Ex = True
                Exit For
            End If
        Next

    End Function
    ''' <summary>
    ''' Returns the send result of the fixed $GSHLO sentence; WaitDeviceOK calls it on each tick
    ''' until the unit answers.
    ''' </summary>
    Private Function HelloToDevice(Optional ByVal vClearUnitImage As Boolean = False, Optional ByVal vThrowError As Boolean = True, Optional ByVal vShowMwssage As Boolean = False) As Boolean

        HelloToDevice = SendNMEAMessageToDevice("$GSHLO", vThrowError, vShowMwssage)

    End Function

    ''' <summary>
    ''' Works like HelloToDevice but sends the $GSLNK sentence.
    ''' </summary>
    Private Function LinkToDevice(Optional ByVal vClearUnitImage As Boolean = False, Optional ByVal vThrowError As Boolean = True, Optional ByVal vShowMwssage As Boolean = False) As Boolean

        LinkToDevice = SendNMEAMessageToDevice("$GSLNK", vThrowError, vShowMwssage)

    End Function
End Class
