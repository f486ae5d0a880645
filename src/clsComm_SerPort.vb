''' <summary>
''' A serial port that opens at the GPS or link speed and sends one frame at a time. Each outcome is
''' reported through CommResponseMessage: TrxEnd, FrameSpace with the bytes, or TimeOut.
''' </summary>
Friend Class clsComm_SerPort
    Inherits IO.Ports.SerialPort
    Public Event CommResponseMessage(ByVal vArgCommEvent As udtResponseMessage)

    Const mc_BaudRate_Comm_GPS As Integer = 9600
    Const mc_BaudRate_Comm_Link As Integer = 115200

    Public Enum enuCommuStats As Integer
        enuComm_Close
        enuComm_OpenGPS
        enuComm_OpenLink
    End Enum

    Public Enum enuCommFrameStateMachine As Integer
        enuFrameState_Null
        enuFrameState_Ready
        enuFrameState_SendMessage
        enuFrameState_WaitMessage
        enuFrameState_ReceivedMessage
    End Enum

    Public Enum enuCommuEventType As Integer
        enuCommEvent_TrxEnd
        enuCommEvent_FrameSpace
        enuCommEvent_TimeOut
    End Enum

    Private Enum enuThreadJoinFlag As Integer
        Thread_Join_Start = 1
        Thread_Join_Srip = 0
        Thread_Join_Stop = -1
    End Enum


    Private Enum enuStartTimerOperFlag As Integer
        TimerOper_Unknow = -1
        TimerOper_Start = 0
        TimerOper_Stop = 1
    End Enum

    Public Structure udtResponseMessage

        Public m_MessageType As enuCommuEventType
        Public m_BufferArray() As Byte
    End Structure

    Private WithEvents m_Timer_Normal_Tx As Timers.Timer
    Private m_Stats_Comm As enuCommuStats
    Private m_StateMachine_CommFrame As enuCommFrameStateMachine
    Private m_TimeValue_FrameTimeOut As enuUnitTimeOutInterval

    Const gc_CommRecBufferSize As Integer = 2048
    Private m_Array_CommRec(gc_CommRecBufferSize) As Byte
    Private m_Index_CommRecWrite As Integer
    Private mTestFlag As Boolean
    Private mTestCounter As Integer
    Private mFastResponseLength As Integer
    Private m_Flag_Rx_Wait As Boolean = False
    Private m_Flag_TimeOut_Normal As Boolean = False
    Private m_AuxThreadTx As Threading.Thread
    Private Const mc_WaitSleepLoop_NewUSB As Integer = 1
    Private Const mc_WaitSleepLoop_OldUSB As Integer = 3
    Public m_TstCount_Aux As Integer = 0

    Sub New()
        ' A one-shot timer, so each wait gets a single timeout tick. The 500 ms value is replaced
        ' on every wait.
        m_Timer_Normal_Tx = New Timers.Timer With {.AutoReset = False, .Interval = 500, .Enabled = False}
        ' An infinite read timeout. Read is only called after bytes are already pending.
        Me.ReadTimeout = -1
        Me.ResetMe()
        mTestFlag = False
        mTestCounter = 0
    End Sub
    Public ReadOnly Property Tst_CNT As Integer
        Get
            Tst_CNT = m_TstCount_Aux
        End Get
    End Property

    ReadOnly Property FastResponseLength() As Integer
        Get
            FastResponseLength = mFastResponseLength
        End Get
    End Property

    Property CommTestFlag() As Boolean
        Get
            CommTestFlag = mTestFlag
        End Get
        Set(ByVal Value As Boolean)
            mTestFlag = Value
        End Set

    End Property

    Public Property CommuStats() As enuCommuStats
        Get
            CommuStats = m_Stats_Comm
        End Get
        Set(ByVal Value As enuCommuStats)


            ' The current port name is passed, so only the open or close state changes. Errors are
            ' always thrown.
            m_Stats_Comm = CommOpenClose(Value, Me.ComPortName, True)
        End Set
    End Property

    Public Property ComPortName() As String
        Get
            Try
                ComPortName = Me.PortName.ToUpper
            Catch vExcep As Exception
                Throw vExcep
            End Try

        End Get
        Set(ByVal value As String)
            Dim vStr_NewCOMName As String = value
            Try
                ' An open port is closed and the state reset to Close. The port is left closed,
                ' and the settings applied are those for Close (9600 baud).
                If Me.PortName <> vStr_NewCOMName Then
                    Try
                        If Me.IsOpen Then
                            Me.RtsEnable = False
                            Me.DtrEnable = False
                            Me.ClosePort()
                        End If
                        Me.ResetMe()
                        Me.PortName = vStr_NewCOMName
                        Me.CommSettings(Me.CommuStats)
                    Catch ex As Exception
                        Throw ex
                    End Try
                End If
            Catch vExcep_General As Exception
                Throw vExcep_General
            End Try

        End Set
    End Property

    Private Sub ClosePort()
        Try
            If Me.IsOpen Then
                Me.DiscardInBuffer()
                Me.DiscardOutBuffer()
                System.Threading.Thread.Sleep(0)
                Me.Close()
            End If
            ' This wait runs even if the port was already closed, so every call costs at least 250
            ' ms.
            System.Threading.Thread.Sleep(250)
        Catch vExcep As Exception

        Finally
            ' If the first close failed or left the port open, it is tried again here, and any
            ' error from this retry is thrown.
            Try
                If Me.IsOpen Then
                    Me.DiscardInBuffer()
                    Me.DiscardOutBuffer()
                    Me.Close()
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(300)
                End If
            Catch vExcep_General As Exception
                Throw vExcep_General
            End Try
        End Try
    End Sub


    Private Function ResetMe() As enuCommuStats
        m_Flag_Rx_Wait = False
        m_Timer_Normal_Tx.Enabled = False
        m_Stats_Comm = enuCommuStats.enuComm_Close
        m_StateMachine_CommFrame = enuCommFrameStateMachine.enuFrameState_Null
        m_Index_CommRecWrite = -1
        ResetMe = m_Stats_Comm
    End Function

    Public Function NewCommStats(ByVal vNewCommSts As enuCommuStats, ByVal vCOMName As String, ByVal vForceUpDateSts As Boolean, ByVal vThrowError As Boolean, ByVal vShowMwssage As Boolean) As enuCommuStats

        Try

            NewCommStats = Me.CommOpenClose(vNewCommSts, vCOMName, vThrowError, vShowMwssage)
            ' Without vForceUpDateSts, m_Stats_Comm is not updated, so the same request runs again
            ' on the next call.
            If vForceUpDateSts Then
                m_Stats_Comm = NewCommStats
            End If
        Catch excep As Exception

            If vThrowError Then
                Throw excep
            End If
        End Try
    End Function

    Private Sub CommSettings(ByVal vComStats As enuCommuStats)

        Try

            ' The 100 ms pause happens only when the speed changes from the current state. Closed
            ' always pauses.
            If vComStats = enuCommuStats.enuComm_OpenGPS Then
                Me.BaudRate = mc_BaudRate_Comm_GPS
                If Me.m_Stats_Comm <> enuCommuStats.enuComm_OpenGPS Then
                    Threading.Thread.Sleep(100)
                End If
            ElseIf vComStats = enuCommuStats.enuComm_OpenLink Then
                Me.BaudRate = mc_BaudRate_Comm_Link
                If Me.m_Stats_Comm <> enuCommuStats.enuComm_OpenLink Then
                    Threading.Thread.Sleep(100)
                End If
            Else
                Me.BaudRate = mc_BaudRate_Comm_GPS
                Threading.Thread.Sleep(100)
            End If

            Me.Parity = IO.Ports.Parity.None
            Me.DataBits = 8
            Me.StopBits = IO.Ports.StopBits.One
            Me.ReadTimeout = -1

            Me.Handshake = IO.Ports.Handshake.None


            Me.RtsEnable = False
            Me.DtrEnable = False

        Catch vExcep As Exception
            Throw vExcep
        End Try

    End Sub

    Private Sub OpenPort(ByVal vCommSet As enuCommuStats)

        Try
            Me.CommSettings(vCommSet)
            If Not Me.IsOpen Then
                Me.Open()
            End If
            ' Stale bytes in either buffer are dropped, so they are not read as the reply to the
            ' first send.
            Me.DiscardOutBuffer()

            Me.EmptyToReceiveBuffer()

        Catch vExcep As Exception
            Throw vExcep
        End Try
    End Sub

    Private Function CommOpenClose(ByVal vCommuStats As enuCommuStats, ByVal vCOMName As String, Optional ByVal vThrowError As Boolean = True, Optional ByVal vShowMwssage As Boolean = False) As enuCommuStats
        Dim vCommRunstats As enuCommuStats

        Try
            vCommRunstats = m_Stats_Comm

            If vCOMName <> Me.ComPortName Then
                Me.ComPortName = vCOMName
            End If

            ' Nothing happens when the requested state equals the current one. A port-name change
            ' above has already reset the state to Close, so an open request reopens the port.
            If vCommuStats <> m_Stats_Comm Then


                Select Case vCommuStats

                    Case enuCommuStats.enuComm_Close
                        If Me.IsOpen Then
                            Me.ClosePort()
                        End If
                        mTestFlag = False
                        mTestCounter = 0
                        vCommRunstats = Me.ResetMe()
                    Case enuCommuStats.enuComm_OpenGPS
                        Me.OpenPort(enuCommuStats.enuComm_OpenGPS)
                        Me.m_StateMachine_CommFrame = enuCommFrameStateMachine.enuFrameState_Ready
                        vCommRunstats = enuCommuStats.enuComm_OpenGPS
                        mTestFlag = False
                        mTestCounter = 0
                    Case enuCommuStats.enuComm_OpenLink
                        Me.OpenPort(enuCommuStats.enuComm_OpenLink)
                        Me.m_StateMachine_CommFrame = enuCommFrameStateMachine.enuFrameState_Ready
                        vCommRunstats = enuCommuStats.enuComm_OpenLink
                        mTestFlag = False
                        mTestCounter = 0
                End Select

            End If

        Catch vExcep_CommOpenClose As Exception

            If vThrowError Then
                Throw vExcep_CommOpenClose
            End If

        End Try
        ' On a swallowed error this returns the state from before the call.
        CommOpenClose = vCommRunstats
    End Function

    Public Function SendDataToUnit(ByRef vByteData() As Byte, ByVal vFrameSpaceInterval As enuFrameSpaceInterval, ByVal vTimeOut As enuUnitTimeOutInterval, ByVal vFastResponse As Integer, ByVal vComm_USB As Boolean) As Boolean
        Dim csWriteData() As Byte = Nothing
        Dim vRetFlag As Boolean = False
        Dim vResponseMessage As udtResponseMessage
        ' This counts every call, including refused ones.
        m_TstCount_Aux = m_TstCount_Aux + 1

        Try
            If Me.IsOpen Then
                ' A send is refused, returning False with no event, unless the port is open and
                ' the frame state is Ready. The state stays SendMessage until the worker sets
                ' Ready, so a second send during a wait is refused.
                If Me.m_StateMachine_CommFrame = enuCommFrameStateMachine.enuFrameState_Ready AndAlso _
                (m_Stats_Comm = enuCommuStats.enuComm_OpenGPS Or m_Stats_Comm = enuCommuStats.enuComm_OpenLink) Then

                    ' This must run before mFastResponseLength is set, because it resets that
                    ' value to -1.
                    Me.EmptyToReceiveBuffer()

                    mFastResponseLength = vFastResponse

                    Me.DiscardOutBuffer()
                    m_StateMachine_CommFrame = enuCommFrameStateMachine.enuFrameState_SendMessage
                    ReDim csWriteData(vByteData.GetUpperBound(0))
                    vByteData.CopyTo(csWriteData, 0)
                    '-------------------------------------------------------
                    Me.m_TimeValue_FrameTimeOut = vTimeOut

                    ' In no-response mode, state goes back to Ready before the write. TrxEnd is
                    ' raised on the caller's thread with a Nothing buffer.
                    If Me.m_TimeValue_FrameTimeOut = enuUnitTimeOutInterval.UnitNoResponseInterval Then
                        m_Flag_Rx_Wait = False
                        m_StateMachine_CommFrame = enuCommFrameStateMachine.enuFrameState_Ready
                        vResponseMessage.m_MessageType = enuCommuEventType.enuCommEvent_TrxEnd
                        vResponseMessage.m_BufferArray = Nothing
                        Write(csWriteData, 0, csWriteData.Length)
                        System.Threading.Thread.Sleep(0)
                        RaiseEvent CommResponseMessage(vResponseMessage)
                    Else
                        m_Flag_Rx_Wait = True
                        m_Flag_TimeOut_Normal = False
                        ' The worker starts before Write, so the timer and the polling loop are
                        ' already running when the first reply byte can arrive. Events from this
                        ' path are raised on the worker thread, not the UI thread.
                        m_AuxThreadTx = New Threading.Thread(AddressOf Me.WaitResponse)
                        m_AuxThreadTx.Start(vComm_USB)
                        Write(csWriteData, 0, csWriteData.Length)
                    End If
                    vRetFlag = True

                End If
            End If

        Catch vExcep_Write As Exception

            Throw vExcep_Write

        End Try

        SendDataToUnit = vRetFlag

    End Function

    Private Sub WaitResponse(ByVal vComm_USB As Boolean)
        Dim vByteNoRead As Integer
        Dim vByteArr() As Byte
        Dim vFlag_TimeOut As Boolean = False

        Try
            Try
                Me.m_Timer_Normal_Tx.Stop()
                ' m_TimeValue_FrameTimeOut is used directly as the one-shot interval in
                ' milliseconds.
                m_Timer_Normal_Tx.Interval = m_TimeValue_FrameTimeOut
                Threading.Thread.Sleep(0)
                Me.m_Flag_TimeOut_Normal = False
                Me.m_Timer_Normal_Tx.Enabled = True
                ' This spins with Sleep(0) until a byte arrives or the timer handler sets the
                ' timeout flag.
                While Me.BytesToRead = 0

                    If Me.m_Flag_TimeOut_Normal Then
                        vFlag_TimeOut = True
                        Exit While
                    End If

                    Threading.Thread.Sleep(0)
                End While

                If Not vFlag_TimeOut Then
                    Do
                        vByteNoRead = Me.BytesToRead
                        If Me.mFastResponseLength >= 0 Then
                            ' A fast-response length of n ends the wait once n + 1 bytes are
                            ' pending, e.g. 5 stops at 6 bytes. The value -1 skips this check.
                            If vByteNoRead = Me.mFastResponseLength + 1 Then
                                Exit Do
                            End If
                        End If
                        If vComm_USB Then
                            Threading.Thread.Sleep(mc_WaitSleepLoop_NewUSB)
                        Else
                            Threading.Thread.Sleep(mc_WaitSleepLoop_OldUSB)
                        End If
                    Loop Until vByteNoRead = Me.BytesToRead
                    vByteNoRead = Me.BytesToRead
                    ' vByteNoRead is at least 1 here, so the array holds exactly the pending
                    ' bytes.
                    ReDim vByteArr(vByteNoRead - 1)
                    Me.Read(vByteArr, 0, vByteNoRead)
                    m_StateMachine_CommFrame = enuCommFrameStateMachine.enuFrameState_Ready

                    Dim vRtnMessage As udtResponseMessage
                    vRtnMessage.m_MessageType = enuCommuEventType.enuCommEvent_FrameSpace
                    vRtnMessage.m_BufferArray = vByteArr
                    RaiseEvent CommResponseMessage(vRtnMessage)

                Else
                    m_StateMachine_CommFrame = enuCommFrameStateMachine.enuFrameState_Ready
                    Dim vRtnMessage As udtResponseMessage
                    vRtnMessage.m_MessageType = enuCommuEventType.enuCommEvent_TimeOut
                    vRtnMessage.m_BufferArray = Nothing
                    RaiseEvent CommResponseMessage(vRtnMessage)
                End If
            Catch vExcep As Exception
                ' State returns to Ready before rethrowing, so later sends are not blocked.
                m_StateMachine_CommFrame = enuCommFrameStateMachine.enuFrameState_Ready
                Throw vExcep
            End Try

        Finally
            ' Clearing this makes any later timer tick a no-op. It is left alone when the event
            ' above has already started the next send's wait, or that wait could never time out.
            If m_AuxThreadTx Is Threading.Thread.CurrentThread Then m_Flag_Rx_Wait = False
        End Try

    End Sub


    Public Sub EmptyToReceiveBuffer()

        Try
            Me.DiscardInBuffer()
            m_Index_CommRecWrite = -1
            ' -1 turns off the fast-response exit until the next send sets it.
            Me.mFastResponseLength = -1

        Catch vExcep As Exception
            Throw vExcep
        End Try

    End Sub


    Private Sub m_Timer_Normal_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_Timer_Normal_Tx.Elapsed
        ' Only a send that is waiting for a reply can be marked as timed out. A tick after
        ' WaitResponse has cleared m_Flag_Rx_Wait changes nothing.
        If m_Flag_Rx_Wait Then
            m_Flag_TimeOut_Normal = True
        End If
    End Sub
End Class
