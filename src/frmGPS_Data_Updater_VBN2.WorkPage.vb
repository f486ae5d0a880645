' Loads an update data file into download-data objects and runs the download through a
' state-machine dispatcher on this form. LoadDataFromFile_APD reads two length-checked,
' zero-terminated header strings. It picks one of two loader classes by tool version and copies
' the loaded blocks into mDownloadData_Global, whose flash block index ShowDownloadProgress later
' reads. StateMachine_WorkPage stores each event in stm_udtNmlStsMachineParm and routes it by
' stm_MyStateMachine to one handler per state, and StateMachine_Ready starts scans, port tests and
' downloads by choosing the next state. Load restores saved settings and enters Ready, and closing
' asks first during a link operation, then saves settings and ends the process.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports System.IO
Partial Friend Class frmGPS_Data_Updater_VBN2
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the chosen loader's LoadData returns True. On a thrown error it
    ''' returns False and leaves a message in mDownloadData_Global.ErrorMessage for the caller to
    ''' show.
    ''' </summary>
    Private Function LoadDataFromFile_APD() As Boolean

        Dim vBinReader As System.IO.BinaryReader = Nothing
        Dim vReadByte As Byte 'Ascii
        Dim vCharCount As Integer
        Dim vFileName As String
        Dim vFileStream As FileStream = Nothing
        Dim vResult As Boolean

        Try

            ' vResult is set again only from a LoadData call, so any exception before or inside
            ' loading leaves the result False.
            vResult = False
            ' Both loader fields are cleared and a new global holder is made on every call, so
            ' blocks from an earlier file are no longer held by these fields, and the Catch block
            ' always has a holder for its message.
            If Not mDownloadData Is Nothing Then
                mDownloadData = Nothing
            End If
            If Not mDownloadData_CJ_vB Is Nothing Then
                mDownloadData_CJ_vB = Nothing
            End If
            If Not mDownloadData_Global Is Nothing Then
                mDownloadData_Global = Nothing
            End If
            mDownloadData_Global = New clsDownLoad_Global

            vFileName = Trim(txtFileName.Text)
            If System.IO.File.Exists(vFileName) Then

                vFileStream = New FileStream(vFileName, FileMode.Open, FileAccess.Read)
                vBinReader = New System.IO.BinaryReader(vFileStream)

                Dim vHeaderLength As UInt16
                Dim vHeaderString As String
                Dim vDataVersion As String
                Dim vToolVersion As String

                ' Header layout: a UInt16 length, then one byte per character ended by a zero
                ' byte. For example, length 5 followed by five non-zero bytes and a 0 passes, but
                ' the same bytes with length 6 throw "File Error".
                vHeaderLength = vBinReader.ReadUInt16
                vHeaderString = Nothing
                ' vCharCount counts the bytes read after the first one, so 13 characters before
                ' the zero pass and a 14th raises the count to 14 and throws.
                vCharCount = 0
                vReadByte = vBinReader.ReadByte
                Do Until vReadByte = 0
                    ' Each byte becomes one character through Chr; nothing here decodes multi-byte
                    ' text.
                    vHeaderString = vHeaderString & Chr(vReadByte)
                    vReadByte = vBinReader.ReadByte
                    vCharCount = vCharCount + 1
                    If vCharCount > 13 Then
                        Throw New Exception("File Error")
                    End If
                Loop

                If (vHeaderString.Length > 13) Or (vHeaderString.Length <> vHeaderLength) Then
                    Throw New Exception("File Error")
                End If

                ' The data version string is kept apart, since vHeaderString is reused for the
                ' second header.
                vDataVersion = vHeaderString

                vHeaderLength = vBinReader.ReadUInt16
                vHeaderString = Nothing
                vCharCount = 0
                vReadByte = vBinReader.ReadByte
                ' The tool version list uses the same layout, capped at 501 characters.
                Do Until vReadByte = 0
                    vHeaderString = vHeaderString & Chr(vReadByte)
                    vReadByte = vBinReader.ReadByte
                    vCharCount = vCharCount + 1
                    If vCharCount > 501 Then
                        Throw New Exception("File Error")
                    End If
                Loop

                If (vHeaderString.Length > 501) Or (vHeaderString.Length <> vHeaderLength) Then
                    Throw New Exception("File Error")
                End If

                vToolVersion = vHeaderString

                ' vHeaderString still holds the tool version list here. The first matching tool
                ' version wins. The reader is handed over positioned just after the second zero
                ' byte, so LoadData must continue reading from there.
                If CheckVersion(def_ToolVersion_Old, vHeaderString) Then
                    ' This path uses the older loader and marks the global holder as not newer,
                    ' which picks the copy branch below.
                    mDownloadData = New clsELNERO101DnLdData
                    mDownloadData.FileName = Trim(txtFileName.Text)
                    mDownloadData.ToolVersion = def_ToolVersion_Old
                    vResult = mDownloadData.LoadData(vBinReader, vDataVersion, vToolVersion)
                    mDownloadData_Global.DataVersion_Newer = False

                ElseIf CheckVersion(def_ToolVersion, vHeaderString) Then
                    ' This path uses the other loader and marks the data as newer. Only one of the
                    ' two loader fields is filled on any load.
                    mDownloadData_CJ_vB = New clsDnLdData_CJ_vB
                    mDownloadData_CJ_vB.FileName = Trim(txtFileName.Text)
                    mDownloadData_CJ_vB.ToolVersion = def_ToolVersion
                    vResult = mDownloadData_CJ_vB.LoadData(vBinReader, vDataVersion, vToolVersion)
                    mDownloadData_Global.DataVersion_Newer = True

                Else
                    Throw New Exception("Tool Version")
                End If

                ' The same six properties are copied from whichever loader ran, so later code can
                ' read mDownloadData_Global without knowing which loader was used.
                If mDownloadData_Global.DataVersion_Newer = True Then
                    mDownloadData_Global.UnitIDArray = mDownloadData_CJ_vB.UnitIDArray
                    mDownloadData_Global.FlashDataBlocks = mDownloadData_CJ_vB.FlashDataBlocks
                    mDownloadData_Global.EEPParameterBlocks = mDownloadData_CJ_vB.EEPParameterBlocks
                    mDownloadData_Global.DataFileVersion = mDownloadData_CJ_vB.DataFileVersion
                    mDownloadData_Global.ErrorMessage = mDownloadData_CJ_vB.ErrorMessage
                    mDownloadData_Global.UnitProgramVersion = mDownloadData_CJ_vB.UnitProgramVersion
                Else
                    mDownloadData_Global.UnitIDArray = mDownloadData.UnitIDArray
                    mDownloadData_Global.FlashDataBlocks = mDownloadData.FlashDataBlocks
                    mDownloadData_Global.EEPParameterBlocks = mDownloadData.EEPParameterBlocks
                    mDownloadData_Global.DataFileVersion = mDownloadData.DataFileVersion
                    mDownloadData_Global.ErrorMessage = mDownloadData.ErrorMessage
                    mDownloadData_Global.UnitProgramVersion = mDownloadData.UnitProgramVersion
                End If

                ' The block indexes are reset after the new blocks are assigned, so
                ' ShowDownloadProgress and later states read indexes for this file and not for an
                ' earlier load.
                mDownloadData_Global.EEPParameterBlockIndexReset()
                mDownloadData_Global.FlashBlockIndexReset()
            Else
                Throw New Exception("File Nofound")
            End If

        Catch ex As Exception
            '檔案內容錯誤

            If ex.Message = "File Error" Then
                ' Errors are told apart by exact message text, so the strings thrown above must
                ' stay identical to these. Any other exception is a file that could not be opened
                ' when no reader was made, else a content error, such as running out of bytes
                ' before a zero byte.
                mDownloadData_Global.ErrorMessage = gcsz_Message_LoadData_Error_AbnormalFileData
            ElseIf ex.Message = "Tool Version" Then '版本不符
                ' A tool version that matches neither constant ends here, even though both headers
                ' were read correctly.
                mDownloadData_Global.ErrorMessage = gcsz_Message_LoadData_Error_IncorrectToolVersion
            ElseIf ex.Message = "File Nofound" OrElse IsNothing(vBinReader) Then
                '檔案無法開啟
                mDownloadData_Global.ErrorMessage = gcsz_Message_LoadData_Error_FileNotFound
            ElseIf ex.Message = "AbnormalFileData" OrElse Not IsNothing(vBinReader) Then
                mDownloadData_Global.ErrorMessage = gcsz_Message_LoadData_Error_AbnormalFileData
            End If

        Finally
            ' Runs on success and on every throw. The reader is closed before the stream it wraps,
            ' and each is checked first because an early failure may leave either one unset.
            If Not IsNothing(vBinReader) Then
                vBinReader.Close()
                vBinReader = Nothing
            End If
            If Not IsNothing(vFileStream) Then
                vFileStream.Close()
                vFileStream = Nothing
            End If
        End Try

        LoadDataFromFile_APD = vResult

    End Function


    ''' <summary>
    ''' Order matters here: m_PropertySet must exist before SelfPropertys_Init reads from it, and
    ''' the port list is filled first so that a restored port name can match an item.
    ''' </summary>
    Private Sub frmGPS資料更新_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim vCommPortName As String

        m_PropertySet = New clsSelfPropertys(Me.Text)
        m_LinkOperation = False
        mUnitConfigBase = New clsUnitConfigBase

        ' Each frame height is converted to twips, summed with 500 twips, and converted back to
        ' pixels, so the window height follows the three frames.
        Me.Height =
                VB6.TwipsToPixelsY((VB6.PixelsToTwipsY(frmCommArea.Height)) +
                                VB6.PixelsToTwipsY(frmFileArea.Height) +
                                VB6.PixelsToTwipsY(frmWorkingArea.Height) + 500)

        Call SetupPageFaceDisplayInformation()

        mUnitConfig1 = New clsUnitConfig1
        mUnitConfig2 = New clsUnitConfig2
        mUnitConfig3 = New clsUnitConfig3
        mclsRandom = New clsRandom

        ' This default is passed as the fallback to GetValue in SelfPropertys_Init, so it stays
        ' only when no saved file name exists.
        txtFileName.Text = UCase("C:\a.apd")

        ComboComPort.Items.Clear()
        For Each vCommPortName In My.Computer.Ports.SerialPortNames
            ComboComPort.Items.Add(vCommPortName)
        Next

        Call SelfPropertys_Init()

        ' The form always starts in Ready, the state that StateMachine_Ready handles.
        Call SetToNewStatsMachine(enuStateMachine.enuMachineState_Ready)

    End Sub


    ''' <summary>
    ''' Closing is questioned only while m_LinkOperation is set, and a Windows shutdown or Task
    ''' Manager close always goes through. Cancel is copied back to eventArgs at the end, since the
    ''' local copy alone changes nothing.
    ''' </summary>
    Private Sub frmGPS資料更新_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim Cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason

        If UnloadMode <> CloseReason.WindowsShutDown And
                UnloadMode <> CloseReason.TaskManagerClosing And
                m_LinkOperation Then
            ' 在特定的作業中, 予以攔截
            If MsgBox(gcsz_WouldYouEndProgram,
                            MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo) =
                            MsgBoxResult.Yes Then

                MsgBox(gcsz_UserExitMessage,
                                MsgBoxStyle.Exclamation, Nothing)
                ' On Yes the user is told the program is exiting and the close goes ahead.
                Cancel = False
            Else
                Cancel = True
            End If
        Else
            Cancel = False
        End If

        eventArgs.Cancel = Cancel
    End Sub
    ''' <summary>
    ''' Runs after any accepted close, so settings are saved on every path that reaches here.
    ''' </summary>
    Private Sub frmGPS資料更新_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        Call SelfUnload()

    End Sub

    ''' <summary>
    ''' Saves settings first, then drops resources. The End statement after these calls stops the
    ''' whole process, so nothing after it in the close sequence runs.
    ''' </summary>
    Private Sub SelfUnload()

        Call SelfPropertys_Save()
        Call RelessResource()
        mUnitConfigBase = Nothing
        End
    End Sub


    Private Sub SelfPropertys_Init()

        ' The second argument is the value to fall back on, so a missing saved key keeps the
        ' current text.
        txtFileName.Text = m_PropertySet.GetValue(mc_UpDate_FileName, txtFileName.Text)

        ' Any error while restoring the port is swallowed, which leaves the port fields as they
        ' were before.
        Try
            m_ComPort.ComPortName = m_PropertySet.GetValue(mc_UpDate_COMPortName, m_ComPort.ComPortName)
            ' The states use the port chosen in the list, so the saved port is chosen there too.
            ComboComPort.Text = m_PropertySet.GetValue(mc_UpDate_COMPortName, ComboComPort.Text)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SelfPropertys_Save()

        ' Uses the same keys that SelfPropertys_Init reads, and SavePropertys writes both values
        ' out together.
        m_PropertySet.SetValue(mc_UpDate_FileName, txtFileName.Text)
        m_PropertySet.SetValue(mc_UpDate_COMPortName, ComboComPort.Text)
        m_PropertySet.SavePropertys()

    End Sub


    Private Sub SetupPageFaceDisplayInformation()
        ' All captions and tooltips come from global string constants, not from the form designer.
        Me.Text = gcsz_App_Caption

        Label1(5).Text = gcsz_Label_AutoScanPort
        Label1(0).Text = gcsz_Label_FilePathName
        cmdAutoCommPortScan.Text = gcsz_Button_AutoScan
        cmdHelloDevice.Text = gcsz_Button_PortTest
        cmdExit.Text = gcsz_Button_Exit
        cmdBrowser.Text = gcsz_Button_Browser
        cmdDownLoadStart.Text = gcsz_Button_DownLoad

        ToolTip1.SetToolTip(cmdAutoCommPortScan, gcsz_ToolTipTxt_Button_AutoScan)
        ToolTip1.SetToolTip(cmdHelloDevice, gcsz_ToolTipTxt_Button_PortTest)
        ToolTip1.SetToolTip(cmdExit, gcsz_ToolTipTxt_Button_Exit)
        ToolTip1.SetToolTip(cmdBrowser, gcsz_ToolTipTxt_Button_Browser)
        ToolTip1.SetToolTip(cmdDownLoadStart, gcsz_ToolTipTxt_Button_DownLoad)
        ToolTip1.SetToolTip(ComboComPort, gcsz_ToolTipTxt_Combo_ComboComPort)
        ToolTip1.SetToolTip(txtFileName, gcsz_ToolTipTxt_Text_FileName)
        ToolTip1.SetToolTip(lsbxDownloadInformation, gcsz_ToolTipTxt_Text_DownloadInfo)
        ToolTip1.SetToolTip(txtMessage, gcsz_ToolTipTxt_Label_Message)
        ToolTip1.SetToolTip(progbDownloadProgress, gcsz_ToolTipTxt_Progress)

        ' These six lines act as labelled slots. ShowDownloadInformation later keeps the text
        ' before each line's first colon and replaces the rest.
        lsbxDownloadInformation.Items.Clear()
        lsbxDownloadInformation.Items.Add(gcsz_ListBox_Line_1)
        lsbxDownloadInformation.Items.Add(gcsz_ListBox_Line_2)
        lsbxDownloadInformation.Items.Add(gcsz_ListBox_Line_3)
        lsbxDownloadInformation.Items.Add(gcsz_ListBox_Line_4)
        lsbxDownloadInformation.Items.Add(gcsz_ListBox_Line_5)
        lsbxDownloadInformation.Items.Add(gcsz_ListBox_Line_6)

    End Sub
    Private Sub RelessResource()

        ' Sets m_PrepareTerminal and drops the port, config and random objects while the form is
        ' closing.
        m_PrepareTerminal = True
        mUnitConfig2 = Nothing
        m_ComPort = Nothing
        mclsRandom = Nothing

    End Sub


    Private Function ShowDownloadProgress() As Double
        Dim vref As Double

        ' A negative block index is shown as 0. Example: FlashBlockIndex 45 with Maximum 180 gives
        ' 45 / 180 = 0.25, shown as "25.0%" and returned as 0.25.
        progbDownloadProgress.Value = IIf(mDownloadData_Global.FlashBlockIndex >= 0,
                                      mDownloadData_Global.FlashBlockIndex, 0)

        If progbDownloadProgress.Value >= 0 Then
            vref = progbDownloadProgress.Value
        Else
            vref = 0
        End If

        vref = vref / progbDownloadProgress.Maximum

        lblDownLoadPercent.Text = VB6.Format(vref, "0.0%")
        ShowDownloadProgress = vref

    End Function
    Private Sub ShowDownloadTimeClock(ByVal vStartDate As Date)
        Dim vDateDiff As Integer
        Dim vstr As String
        Dim vStrArry() As String

        ' Elapsed seconds are split into minutes and seconds, each passed to FillLeadZero with
        ' width 2. For example, 125 s gives 2 and 5. Minutes do not wrap at 60, so 3725 s gives 62
        ' minutes.
        vDateDiff = Math.Abs(CInt(DateDiff(DateInterval.Second, vStartDate, Now)))
        vstr = FillLeadZero((vDateDiff \ 60), 2)
        vstr = vstr & " : " & FillLeadZero((vDateDiff Mod 60), 2)
        lblDownLoadClock.Text = vstr

        ' Only the text before the first colon is kept, so each tick replaces the earlier timer
        ' suffix instead of adding another. A colon inside the message itself would cut it short
        ' at that point.
        vStrArry = Split(txtMessage.Text, ":")
        txtMessage.Text = vStrArry(0) & ": (計時: " & vstr & " , 進度: " & lblDownLoadPercent.Text & ")"
    End Sub
    Private Sub ShowDownloadInformation(ByRef vMessage As String,
                                        ByRef vItenID As enuUnitInformation)

        ' The enuUnitInformation value is used directly as a list index, so it selects one of the
        ' lines added in SetupPageFaceDisplayInformation.
        Dim vstr As String = lsbxDownloadInformation.Items(vItenID).ToString
        Dim vStrArry() As String

        vStrArry = Split(vstr, ":")
        vstr = vStrArry(0) & ": " & vMessage
        lsbxDownloadInformation.Items(vItenID) = vstr
    End Sub


    Private Sub ShowDownLoadMessage_Abnormal(ByRef vMessage As String)
        ' The color comes from mcColorDownload_Abnormal as an OLE color value; only the text color
        ' differs between the three message helpers.
        txtMessage.ForeColor = ColorTranslator.FromOle(mcColorDownload_Abnormal)
        Call ShowWorkingMessage(vMessage)

    End Sub
    Private Sub ShowDownLoadMessage_OK(ByRef vMessage As String)
        ' A fixed OLE color value is converted through ColorTranslator.FromOle.
        txtMessage.ForeColor = ColorTranslator.FromOle(16711680)
        Call ShowWorkingMessage(vMessage)

    End Sub
    Private Sub ShowDownLoadMessage_Normal(ByRef vMessage As String)
        txtMessage.ForeColor = Color.Black
        Call ShowWorkingMessage(vMessage)
    End Sub
    Private Sub ShowWorkingMessage(Optional ByRef vMessage As String = Nothing,
                                   Optional ByRef vAppend As Boolean = False,
                                   Optional ByRef vAppendStr As String = vbNewLine)

        Dim vStrArry() As String
        Dim vStr As String

        ' Append mode keeps only the part before the first separator, so the box holds at most two
        ' parts. Example: "A" & vbNewLine & "B", appended with "C", becomes "A" & vbNewLine & "C".
        If vAppend Then
            vStrArry = Split(txtMessage.Text, vAppendStr)
            vStr = vStrArry(0)
            vStr = vStr & vAppendStr & vMessage
        Else
            ' With no arguments vMessage is Nothing, and setting a TextBox's Text to Nothing
            ' leaves it empty, which is how callers clear the box.
            vStr = vMessage
        End If

        txtMessage.Text = vStr

    End Sub


    Private Sub AttentioneExceptTripOutMessage(ByRef vNewStats As enuStateMachine,
                                     Optional ByRef vMessage As String = Nothing)

        '[XXIII]	異常執行狀況 : 資料傳輸中毀損!!
        '              a.	拔除連結線並等待5秒後,再重新插上連結線.
        '              b.	檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動.
        '              c.	使用<開始傳送>按鍵重新執行資料更新.

        If vMessage = Nothing Then
            Call ShowDownLoadMessage_Abnormal(
                                        gcsz_Message_ExceptToReady_Error_Message)
        Else
            Call ShowDownLoadMessage_Abnormal(vMessage)
        End If
        Call SetToNewStatsMachine(vNewStats)


    End Sub
    Private Sub AttentionTimeOutMessage(ByRef vNewStats As enuStateMachine,
                                     Optional ByRef vMessage As String = Nothing)

        If vMessage = Nothing Then
            Call ShowDownLoadMessage_Abnormal(gcsz_Message_NormalTimeout_Error_Message)
        Else
            Call ShowDownLoadMessage_Abnormal(vMessage)
        End If
        ' The modal box blocks, so the state changes only after the user dismisses it.
        Call MsgBox(gcsz_MsgBox_NormalTimeout_Error_Message, MsgBoxStyle.Critical)
        Call SetToNewStatsMachine(vNewStats)


    End Sub

    ''' <summary>
    ''' Selects the port at this list position and returns its name. An index past the end makes
    ''' SelectedIndex throw, which is caught and returns "". For example, with three ports, index 3
    ''' gives "".
    ''' </summary>
    Private Function ChangeCommPortNoToPresent(ByVal vCommNo As Byte) As String
        Dim vRef As String

        Try
            Me.ComboComPort.SelectedIndex = vCommNo
            vRef = Me.ComboComPort.Text
        Catch ex As Exception
            vRef = ""
        End Try
        ChangeCommPortNoToPresent = vRef

    End Function


    Public Sub StateMachine_WorkPage(ByVal venvWorkingEvent As envWorkingEvent,
                                        Optional ByRef vByteArry() As Byte = Nothing)

        Try
            ' The parameter record is filled before dispatch, because handlers such as
            ' StateMachine_Ready read EventType from it. It is not read from the arguments.
            If Not IsNothing(vByteArry) Then
                stm_udtNmlStsMachineParm.DeviceImageData = vByteArry
            Else
                stm_udtNmlStsMachineParm.DeviceImageData = Nothing
            End If
            stm_udtNmlStsMachineParm.HostImageData = Nothing
            stm_udtNmlStsMachineParm.EventType = venvWorkingEvent
            stm_udtNmlStsMachineParm.CurrStatusMachine = stm_MyStateMachine
            ' The failure target is reset to Ready on every event, before any handler runs.
            stm_udtNmlStsMachineParm.FaileNextState = enuStateMachine.enuMachineState_Ready

            ' Only the handler for the current state runs. An event that arrives while in a state
            ' not listed here does nothing.
            Select Case stm_MyStateMachine
                Case enuStateMachine.enuMachineState_Ready
                    Call StateMachine_Ready()
                Case enuStateMachine.enuMachineState_AutoScan
                    Call StateMachine_AutoScan(venvWorkingEvent, vByteArry)
                Case enuStateMachine.enuMachineState_HelloToDevice
                    Call StateMachine_HelloToDevice(venvWorkingEvent, vByteArry)
                Case enuStateMachine.enuMachineState_LoadData
                    Call StateMachine_LoadData(venvWorkingEvent)
                Case enuStateMachine.enuMachineState_LinkToDevice
                    Call StateMachine_LinkToDevice(venvWorkingEvent, vByteArry)
                    '================================'
                    '資訊項目:	行新資訊
                Case enuStateMachine.enuMachineState_AttachToDevice_Ext
                    Call StateMachine_AttachToDevice_Ext()
                Case enuStateMachine.enuMachineState_UpLoadLicenseDate
                    Call StateMachine_UpLoadLicenseDate()
                Case enuStateMachine.enuMachineState_UpLoadUserID
                    Call StateMachine_UpLoadUserID()
                Case enuStateMachine.enuMachineState_UpLoadUnitStats
                    Call StateMachine_UpLoadUnitStats()
                Case enuStateMachine.enuMachineState_UpLoadUnitProgVer
                    Call StateMachine_UpLoadUnitProgVer()
                Case enuStateMachine.enuMachineState_SetSecu_1
                    Call StateMachine_SetSecu_1()
                Case enuStateMachine.enuMachineState_UpLoadUnitMapVersion
                    Call StateMachine_UpLoadUnitMapVersion()
                Case enuStateMachine.enuMachineState_EraseFlash
                    Call StateMachine_EraseFlash()
                Case enuStateMachine.enuMachineState_PrepareFlashDataBlocks
                    Call StateMachine_PrepareFlashDataBlocks(venvWorkingEvent)
                Case enuStateMachine.enuMachineState_DownloadFlashDataBlocks
                    Call StateMachine_DownloadFlashDataBlocks()
                Case enuStateMachine.enuMachineState_PrepareEEPParmBlocks
                    Call StateMachine_PrepareEEPParmBlocks(venvWorkingEvent)
                Case enuStateMachine.enuMachineState_DownLoadEEParmBlocks
                    Call StateMachine_DownLoad_Old_EEParmBlocks()
                Case enuStateMachine.enuMachineState_DownLoad_FCBData
                    Call StateMachine_DownLoad_New_FCBData()
                Case enuStateMachine.enuMachineState_CheckLicenseDates
                    Call StateMachine_CheckLicenseDates(venvWorkingEvent)
                Case enuStateMachine.enuMachineState_SetSecu_2
                    Call StateMachine_SetSecu_2()
                Case enuStateMachine.enuMachineState_DownLoadLicenseDate
                    Call StateMachine_DownLoadLicenseDate()
                Case enuStateMachine.enuMachineState_ResetDevice
                    Call StateMachine_ResetDevice(venvWorkingEvent)

                    '================================'
                    '下一狀態:    為用於要求大量資料連續傳送之狀態, 資料來源: 動態產生
                Case enuStateMachine.enuMachineState_DoWait
                    Call StateMachine_DoWait(venvWorkingEvent, vByteArry)
                Case enuStateMachine.enuMachineState_WaitDeviceOK
                    Call StateMachine_WaitDeviceOK(venvWorkingEvent, vByteArry)
            End Select

        Catch ex As Exception
            ' On any handler exception the port is asked to close, and errors from that close are
            ' ignored. The machine is then forced back to Ready before the message box is shown.
            Try
                m_ComPort.CommuStats = m_ComPort.NewCommStats(clsComm_SerPort.enuCommuStats.enuComm_Close,
                                                   COMPortName, True, True, False)
            Catch exx As Exception

            End Try
            Call AttentioneExceptTripOutMessage(enuStateMachine.enuMachineState_Ready)
            Call MessageBox.Show(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Handles events while idle. Exceptions are rethrown to the handler in StateMachine_WorkPage,
    ''' which resets the state to Ready.
    ''' </summary>
    Public Sub StateMachine_Ready()
        Dim vCommPortName As String

        Try
            Select Case stm_udtNmlStsMachineParm.EventType
                '========1==========2=========3========5=========6=========7=========8=========9========
                Case envWorkingEvent.enuAutoRunningTimer
                    Call CritialLock(False)

                Case envWorkingEvent.enuAutoScanRequest
                    ' When the lock box is checked, the current selection index is saved in
                    ' stm_AutoLockCOMPort.
                    If chkComLock.CheckState = CheckState.Checked Then
                        ' Must be read before the list is refilled, since Items.Clear drops the
                        ' selection, or the locked port would be lost.
                        stm_AutoLockCOMPort = ComboComPort.SelectedIndex
                    End If
                    '檢查COM Port 的配置狀態
                    m_COMPortChange_Lock = True
                    ' m_COMPortChange_Lock is True only while the list is cleared and refilled
                    ' from the current port names.
                    ComboComPort.Items.Clear()

                    For Each vCommPortName In My.Computer.Ports.SerialPortNames
                        ComboComPort.Items.Add(vCommPortName)
                    Next
                    m_COMPortChange_Lock = False


                    Call ResetUnitDeviceInformationDisplay()
                    Call ShowDownLoadMessage_Normal(gcsz_Message_AutoScan_Prepare)
                    stm_AutoScanRetryCounter = 0
                    ' The scan counters start at zero and the first listed port is selected before
                    ' switching to AutoScan.
                    stm_AutoScanCommPortNo = 0

                    ChangeCommPortNoToPresent(stm_AutoScanCommPortNo)

                    stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_Ready

                    Call SetToNewStatsMachine(enuStateMachine.enuMachineState_AutoScan)

                Case envWorkingEvent.enuHelloToDeviceRequest
                    stm_AutoScanRetryCounter = 0
                    Call ResetUnitDeviceInformationDisplay()

                    ' A port test and a download both enter HelloToDevice. The only difference is
                    ' SuccessNextState: Ready here, LoadData for a download.
                    stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_Ready

                    Call SetToNewStatsMachine(enuStateMachine.enuMachineState_HelloToDevice)

                Case envWorkingEvent.enuBrowserMapFileRequest
                    ' FileBrowser receives the current path and the filter, and its result
                    ' replaces the path text.
                    txtFileName.Text = FileBrowser(txtFileName.Text,
                                      mc_UpDate_DataFileName_Filter, True)

                Case envWorkingEvent.enuStartDownLoadRequest
                    Call ResetUnitDeviceInformationDisplay()
                    Call ShowWorkingMessage()
                    ' Lets the cleared message and list repaint before the state changes.
                    Application.DoEvents()
                    progbDownloadProgress.Value = 0

                    stm_udtNmlStsMachineParm.SuccessNextState = enuStateMachine.enuMachineState_LoadData

                    Call SetToNewStatsMachine(enuStateMachine.enuMachineState_HelloToDevice)

                Case envWorkingEvent.enuFrameTimeOut

                    Call AttentionTimeOutMessage(enuStateMachine.enuMachineState_Ready)

                Case envWorkingEvent.enuOneSecondTimer

                    ' In Ready the one-second timer turns itself off on its first tick.
                    tmrOneSecTimer.Enabled = False

            End Select
        Catch ex As Exception
            Throw ex
        End Try


    End Sub

End Class
