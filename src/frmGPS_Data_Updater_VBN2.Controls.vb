' Builds the updater window and turns user actions, timer ticks and serial-port replies into
' events for StateMachine_WorkPage, which does the actual work. The layout is three group boxes: a
' working area for download progress and messages, a file area for choosing a file, and a
' communication area for port choice, scanning, device query and exit. Replies from m_ComPort
' arrive through an event and are passed with Invoke onto the form's thread before they reach the
' state machine. AutoRunning pairs a flag with timAutoRunning, and the tick handler turns the
' timer off before each step. CritialLock disables the controls that start work while a link
' operation runs and enables them again afterwards.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text


Partial Friend Class frmGPS_Data_Updater_VBN2
        Inherits System.Windows.Forms.Form
        ''' <summary>
        ''' Held as an Integer rather than a System.Drawing.Color, so any use must convert it before
        ''' it can be given to a control as a colour.
        ''' </summary>
        Const mcColorDownload_Abnormal As Integer = &HFF ' 雙色時的顏色 'Red色

#Region "Windows Form 設計工具產生的程式碼 "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGPS_Data_Updater_VBN2))
        Me.cmdDownLoadStart = New System.Windows.Forms.Button
        Me.lsbxDownloadInformation = New System.Windows.Forms.ListBox
        Me.txtMessage = New System.Windows.Forms.TextBox
        Me.txtFileName = New System.Windows.Forms.TextBox
        Me.cmdBrowser = New System.Windows.Forms.Button
        Me.cmdExit = New System.Windows.Forms.Button
        Me.ComboComPort = New System.Windows.Forms.ComboBox
        Me.cmdAutoCommPortScan = New System.Windows.Forms.Button
        Me.cmdHelloDevice = New System.Windows.Forms.Button
        Me.frmWorkingArea = New System.Windows.Forms.GroupBox
        Me.progbDownloadProgress = New System.Windows.Forms.ProgressBar
        Me.lblDownLoadClock = New System.Windows.Forms.Label
        Me.lblDownLoadPercent = New System.Windows.Forms.Label
        Me.frmFileArea = New System.Windows.Forms.GroupBox
        Me._Label1_0 = New System.Windows.Forms.Label
        Me.frmCommArea = New System.Windows.Forms.GroupBox
        Me.chkAutoLockEnable = New System.Windows.Forms.CheckBox
        Me.chkComLock = New System.Windows.Forms.CheckBox
        Me._Label1_5 = New System.Windows.Forms.Label
        Me.timAutoRunning = New System.Windows.Forms.Timer(Me.components)
        Me.tmrOneSecTimer = New System.Windows.Forms.Timer(Me.components)
        Me.tmrWaitTimeOut = New System.Windows.Forms.Timer(Me.components)
        Me.tmeFrameSpace = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New Microsoft.VisualBasic.Compatibility.VB6.LabelArray(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.frmWorkingArea.SuspendLayout()
        Me.frmFileArea.SuspendLayout()
        Me.frmCommArea.SuspendLayout()
        CType(Me.Label1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdDownLoadStart
        '
        Me.cmdDownLoadStart.AccessibleDescription = Nothing
        Me.cmdDownLoadStart.AccessibleName = Nothing
        resources.ApplyResources(Me.cmdDownLoadStart, "cmdDownLoadStart")
        Me.cmdDownLoadStart.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDownLoadStart.BackgroundImage = Nothing
        Me.cmdDownLoadStart.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDownLoadStart.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDownLoadStart.Name = "cmdDownLoadStart"
        Me.ToolTip1.SetToolTip(Me.cmdDownLoadStart, resources.GetString("cmdDownLoadStart.ToolTip"))
        Me.cmdDownLoadStart.UseVisualStyleBackColor = False
        '
        'lsbxDownloadInformation
        '
        Me.lsbxDownloadInformation.AccessibleDescription = Nothing
        Me.lsbxDownloadInformation.AccessibleName = Nothing
        resources.ApplyResources(Me.lsbxDownloadInformation, "lsbxDownloadInformation")
        Me.lsbxDownloadInformation.BackColor = System.Drawing.SystemColors.Window
        Me.lsbxDownloadInformation.BackgroundImage = Nothing
        Me.lsbxDownloadInformation.Cursor = System.Windows.Forms.Cursors.Default
        Me.lsbxDownloadInformation.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lsbxDownloadInformation.Items.AddRange(New Object() {resources.GetString("lsbxDownloadInformation.Items"), resources.GetString("lsbxDownloadInformation.Items1"), resources.GetString("lsbxDownloadInformation.Items2"), resources.GetString("lsbxDownloadInformation.Items3"), resources.GetString("lsbxDownloadInformation.Items4"), resources.GetString("lsbxDownloadInformation.Items5")})
        Me.lsbxDownloadInformation.Name = "lsbxDownloadInformation"
        Me.ToolTip1.SetToolTip(Me.lsbxDownloadInformation, resources.GetString("lsbxDownloadInformation.ToolTip"))
        '
        'txtMessage
        '
        Me.txtMessage.AcceptsReturn = True
        Me.txtMessage.AccessibleDescription = Nothing
        Me.txtMessage.AccessibleName = Nothing
        resources.ApplyResources(Me.txtMessage, "txtMessage")
        Me.txtMessage.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.txtMessage.BackgroundImage = Nothing
        Me.txtMessage.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMessage.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.ReadOnly = True
        Me.ToolTip1.SetToolTip(Me.txtMessage, resources.GetString("txtMessage.ToolTip"))
        '
        'txtFileName
        '
        Me.txtFileName.AcceptsReturn = True
        Me.txtFileName.AccessibleDescription = Nothing
        Me.txtFileName.AccessibleName = Nothing
        resources.ApplyResources(Me.txtFileName, "txtFileName")
        Me.txtFileName.BackColor = System.Drawing.SystemColors.Window
        Me.txtFileName.BackgroundImage = Nothing
        Me.txtFileName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtFileName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtFileName.Name = "txtFileName"
        Me.ToolTip1.SetToolTip(Me.txtFileName, resources.GetString("txtFileName.ToolTip"))
        '
        'cmdBrowser
        '
        Me.cmdBrowser.AccessibleDescription = Nothing
        Me.cmdBrowser.AccessibleName = Nothing
        resources.ApplyResources(Me.cmdBrowser, "cmdBrowser")
        Me.cmdBrowser.BackColor = System.Drawing.SystemColors.Control
        Me.cmdBrowser.BackgroundImage = Nothing
        Me.cmdBrowser.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdBrowser.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdBrowser.Name = "cmdBrowser"
        Me.ToolTip1.SetToolTip(Me.cmdBrowser, resources.GetString("cmdBrowser.ToolTip"))
        Me.cmdBrowser.UseVisualStyleBackColor = False
        '
        'cmdExit
        '
        Me.cmdExit.AccessibleDescription = Nothing
        Me.cmdExit.AccessibleName = Nothing
        resources.ApplyResources(Me.cmdExit, "cmdExit")
        Me.cmdExit.BackColor = System.Drawing.SystemColors.Control
        Me.cmdExit.BackgroundImage = Nothing
        Me.cmdExit.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdExit.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdExit.Name = "cmdExit"
        Me.ToolTip1.SetToolTip(Me.cmdExit, resources.GetString("cmdExit.ToolTip"))
        Me.cmdExit.UseVisualStyleBackColor = False
        '
        'ComboComPort
        '
        Me.ComboComPort.AccessibleDescription = Nothing
        Me.ComboComPort.AccessibleName = Nothing
        resources.ApplyResources(Me.ComboComPort, "ComboComPort")
        Me.ComboComPort.BackColor = System.Drawing.SystemColors.Window
        Me.ComboComPort.BackgroundImage = Nothing
        Me.ComboComPort.Cursor = System.Windows.Forms.Cursors.Default
        Me.ComboComPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboComPort.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ComboComPort.Items.AddRange(New Object() {resources.GetString("ComboComPort.Items")})
        Me.ComboComPort.Name = "ComboComPort"
        Me.ToolTip1.SetToolTip(Me.ComboComPort, resources.GetString("ComboComPort.ToolTip"))
        '
        'cmdAutoCommPortScan
        '
        Me.cmdAutoCommPortScan.AccessibleDescription = Nothing
        Me.cmdAutoCommPortScan.AccessibleName = Nothing
        resources.ApplyResources(Me.cmdAutoCommPortScan, "cmdAutoCommPortScan")
        Me.cmdAutoCommPortScan.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAutoCommPortScan.BackgroundImage = Nothing
        Me.cmdAutoCommPortScan.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAutoCommPortScan.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAutoCommPortScan.Name = "cmdAutoCommPortScan"
        Me.ToolTip1.SetToolTip(Me.cmdAutoCommPortScan, resources.GetString("cmdAutoCommPortScan.ToolTip"))
        Me.cmdAutoCommPortScan.UseVisualStyleBackColor = False
        '
        'cmdHelloDevice
        '
        Me.cmdHelloDevice.AccessibleDescription = Nothing
        Me.cmdHelloDevice.AccessibleName = Nothing
        resources.ApplyResources(Me.cmdHelloDevice, "cmdHelloDevice")
        Me.cmdHelloDevice.BackColor = System.Drawing.SystemColors.Control
        Me.cmdHelloDevice.BackgroundImage = Nothing
        Me.cmdHelloDevice.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdHelloDevice.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdHelloDevice.Name = "cmdHelloDevice"
        Me.ToolTip1.SetToolTip(Me.cmdHelloDevice, resources.GetString("cmdHelloDevice.ToolTip"))
        Me.cmdHelloDevice.UseVisualStyleBackColor = False
        '
        'frmWorkingArea
        '
        Me.frmWorkingArea.AccessibleDescription = Nothing
        Me.frmWorkingArea.AccessibleName = Nothing
        resources.ApplyResources(Me.frmWorkingArea, "frmWorkingArea")
        Me.frmWorkingArea.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.frmWorkingArea.BackgroundImage = Nothing
        Me.frmWorkingArea.Controls.Add(Me.cmdDownLoadStart)
        Me.frmWorkingArea.Controls.Add(Me.progbDownloadProgress)
        Me.frmWorkingArea.Controls.Add(Me.lsbxDownloadInformation)
        Me.frmWorkingArea.Controls.Add(Me.txtMessage)
        Me.frmWorkingArea.Controls.Add(Me.lblDownLoadClock)
        Me.frmWorkingArea.Controls.Add(Me.lblDownLoadPercent)
        Me.frmWorkingArea.Font = Nothing
        Me.frmWorkingArea.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frmWorkingArea.Name = "frmWorkingArea"
        Me.frmWorkingArea.TabStop = False
        Me.ToolTip1.SetToolTip(Me.frmWorkingArea, resources.GetString("frmWorkingArea.ToolTip"))
        '
        'progbDownloadProgress
        '
        Me.progbDownloadProgress.AccessibleDescription = Nothing
        Me.progbDownloadProgress.AccessibleName = Nothing
        resources.ApplyResources(Me.progbDownloadProgress, "progbDownloadProgress")
        Me.progbDownloadProgress.BackgroundImage = Nothing
        Me.progbDownloadProgress.Font = Nothing
        Me.progbDownloadProgress.Name = "progbDownloadProgress"
        Me.ToolTip1.SetToolTip(Me.progbDownloadProgress, resources.GetString("progbDownloadProgress.ToolTip"))
        '
        'lblDownLoadClock
        '
        Me.lblDownLoadClock.AccessibleDescription = Nothing
        Me.lblDownLoadClock.AccessibleName = Nothing
        resources.ApplyResources(Me.lblDownLoadClock, "lblDownLoadClock")
        Me.lblDownLoadClock.BackColor = System.Drawing.SystemColors.Control
        Me.lblDownLoadClock.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDownLoadClock.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDownLoadClock.Name = "lblDownLoadClock"
        Me.ToolTip1.SetToolTip(Me.lblDownLoadClock, resources.GetString("lblDownLoadClock.ToolTip"))
        '
        'lblDownLoadPercent
        '
        Me.lblDownLoadPercent.AccessibleDescription = Nothing
        Me.lblDownLoadPercent.AccessibleName = Nothing
        resources.ApplyResources(Me.lblDownLoadPercent, "lblDownLoadPercent")
        Me.lblDownLoadPercent.BackColor = System.Drawing.SystemColors.Control
        Me.lblDownLoadPercent.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDownLoadPercent.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDownLoadPercent.Name = "lblDownLoadPercent"
        Me.ToolTip1.SetToolTip(Me.lblDownLoadPercent, resources.GetString("lblDownLoadPercent.ToolTip"))
        '
        'frmFileArea
        '
        Me.frmFileArea.AccessibleDescription = Nothing
        Me.frmFileArea.AccessibleName = Nothing
        resources.ApplyResources(Me.frmFileArea, "frmFileArea")
        Me.frmFileArea.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.frmFileArea.BackgroundImage = Nothing
        Me.frmFileArea.Controls.Add(Me.txtFileName)
        Me.frmFileArea.Controls.Add(Me.cmdBrowser)
        Me.frmFileArea.Controls.Add(Me._Label1_0)
        Me.frmFileArea.Font = Nothing
        Me.frmFileArea.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frmFileArea.Name = "frmFileArea"
        Me.frmFileArea.TabStop = False
        Me.ToolTip1.SetToolTip(Me.frmFileArea, resources.GetString("frmFileArea.ToolTip"))
        '
        '_Label1_0
        '
        Me._Label1_0.AccessibleDescription = Nothing
        Me._Label1_0.AccessibleName = Nothing
        resources.ApplyResources(Me._Label1_0, "_Label1_0")
        Me._Label1_0.BackColor = System.Drawing.Color.Transparent
        Me._Label1_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label1_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.SetIndex(Me._Label1_0, CType(0, Short))
        Me._Label1_0.Name = "_Label1_0"
        Me.ToolTip1.SetToolTip(Me._Label1_0, resources.GetString("_Label1_0.ToolTip"))
        '
        'frmCommArea
        '
        Me.frmCommArea.AccessibleDescription = Nothing
        Me.frmCommArea.AccessibleName = Nothing
        resources.ApplyResources(Me.frmCommArea, "frmCommArea")
        Me.frmCommArea.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.frmCommArea.BackgroundImage = Nothing
        Me.frmCommArea.Controls.Add(Me.chkAutoLockEnable)
        Me.frmCommArea.Controls.Add(Me.chkComLock)
        Me.frmCommArea.Controls.Add(Me.cmdExit)
        Me.frmCommArea.Controls.Add(Me.ComboComPort)
        Me.frmCommArea.Controls.Add(Me.cmdAutoCommPortScan)
        Me.frmCommArea.Controls.Add(Me.cmdHelloDevice)
        Me.frmCommArea.Controls.Add(Me._Label1_5)
        Me.frmCommArea.Font = Nothing
        Me.frmCommArea.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frmCommArea.Name = "frmCommArea"
        Me.frmCommArea.TabStop = False
        Me.ToolTip1.SetToolTip(Me.frmCommArea, resources.GetString("frmCommArea.ToolTip"))
        '
        'chkAutoLockEnable
        '
        Me.chkAutoLockEnable.AccessibleDescription = Nothing
        Me.chkAutoLockEnable.AccessibleName = Nothing
        resources.ApplyResources(Me.chkAutoLockEnable, "chkAutoLockEnable")
        Me.chkAutoLockEnable.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.chkAutoLockEnable.BackgroundImage = Nothing
        Me.chkAutoLockEnable.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAutoLockEnable.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAutoLockEnable.Name = "chkAutoLockEnable"
        Me.ToolTip1.SetToolTip(Me.chkAutoLockEnable, resources.GetString("chkAutoLockEnable.ToolTip"))
        Me.chkAutoLockEnable.UseVisualStyleBackColor = False
        '
        'chkComLock
        '
        Me.chkComLock.AccessibleDescription = Nothing
        Me.chkComLock.AccessibleName = Nothing
        resources.ApplyResources(Me.chkComLock, "chkComLock")
        Me.chkComLock.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.chkComLock.BackgroundImage = Nothing
        Me.chkComLock.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkComLock.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkComLock.Name = "chkComLock"
        Me.ToolTip1.SetToolTip(Me.chkComLock, resources.GetString("chkComLock.ToolTip"))
        Me.chkComLock.UseVisualStyleBackColor = False
        '
        '_Label1_5
        '
        Me._Label1_5.AccessibleDescription = Nothing
        Me._Label1_5.AccessibleName = Nothing
        resources.ApplyResources(Me._Label1_5, "_Label1_5")
        Me._Label1_5.BackColor = System.Drawing.Color.Transparent
        Me._Label1_5.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label1_5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.SetIndex(Me._Label1_5, CType(5, Short))
        Me._Label1_5.Name = "_Label1_5"
        Me.ToolTip1.SetToolTip(Me._Label1_5, resources.GetString("_Label1_5.ToolTip"))
        '
        'timAutoRunning
        '
        Me.timAutoRunning.Interval = 20
        '
        'tmrOneSecTimer
        '
        Me.tmrOneSecTimer.Interval = 1000
        '
        'tmrWaitTimeOut
        '
        Me.tmrWaitTimeOut.Interval = 1000
        '
        'tmeFrameSpace
        '
        Me.tmeFrameSpace.Interval = 30
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        resources.ApplyResources(Me.OpenFileDialog1, "OpenFileDialog1")
        '
        'frmGPS_Data_Updater_VBN2
        '
        Me.AccessibleDescription = Nothing
        Me.AccessibleName = Nothing
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.BackgroundImage = Nothing
        Me.Controls.Add(Me.frmWorkingArea)
        Me.Controls.Add(Me.frmFileArea)
        Me.Controls.Add(Me.frmCommArea)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmGPS_Data_Updater_VBN2"
        Me.ToolTip1.SetToolTip(Me, resources.GetString("$this.ToolTip"))
        Me.frmWorkingArea.ResumeLayout(False)
        Me.frmWorkingArea.PerformLayout()
        Me.frmFileArea.ResumeLayout(False)
        Me.frmFileArea.PerformLayout()
        Me.frmCommArea.ResumeLayout(False)
        Me.frmCommArea.PerformLayout()
        CType(Me.Label1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
#End Region

#Region " Private function"
        ''' ****************************************************************
        ' '' <Method>     FileBrowser()    </Method>
        ' '' <Abstract>
        '' '''     Select the fileName and the path through browser
        ' '' </Abstract>
        ' '' <Argument> vFileNamePath:  ByVal As String </Argument>
        ' '' <Argument> vFilter:     ByRef As String </Argument>
        ' '' <Argument> vOpenFlag: ByVal As Boolean </Argument>
        ' '' <Return> String </Return>
        ' '' <Exception>      Nothing     </Exception>
        ''' ****************************************************************
        Private Function FileBrowser(ByVal vFileNamePath As String, ByRef vFilter As String, ByVal vOpenFlag As Boolean) As String
            ' 定義當前選擇路徑
            Dim vSelectDialog As FileDialog = Nothing
            ' 檔案命令
            If vOpenFlag Then
                ' 產生物件
                OpenFileDialog1.Multiselect = False
                ' The dialog is chosen only when vOpenFlag is True. Otherwise vSelectDialog stays
                ' Nothing, no dialog is shown, and the function returns vFileNamePath unchanged.
                ' Cancelling the dialog also returns the path that was passed in. vFilter is ByRef
                ' but is only read.
                vSelectDialog = OpenFileDialog1
            End If
            ' 不是 Nothing 時
            If Not IsNothing(vSelectDialog) Then
                ' 篩選檔案
                vSelectDialog.Filter = vFilter
                ' 設定檔名
                vSelectDialog.FileName = vFileNamePath
                ' 選取檔案 成功時
                If vSelectDialog.ShowDialog = Windows.Forms.DialogResult.OK Then   ' Display the Dialog
                    ' 成功時
                    vFileNamePath = vSelectDialog.FileName
                End If
            End If
            ' 回傳值
            FileBrowser = vFileNamePath
        End Function
        ''' ****************************************************************
        ' '' <Method>     CheckFileExists()    </Method>
        ' '' <Abstract>
        '' '''     檢查檔案是否存在
        ' '' </Abstract>
        ' '' <Argument> vFileName: ByRef As String </Argument>
        ' '' <Return> Boolean </Return>
        ' '' <Exception>     Nothing      </Exception>
        ''' ****************************************************************
        Private Function CheckFileExists(ByRef vFileName As String) As Boolean
            ' Returns False for a path that names a directory or does not exist, so callers can
            ' treat any False as "no usable file".
            CheckFileExists = My.Computer.FileSystem.FileExists(vFileName)
        End Function
        ''' ****************************************************************
        ' '' <Method>     SecurityCODEC()    </Method>
        ' '' <Abstract>
        '' '''     Encoding/Decoding some data who is not important with the all zero data.
        ' '' </Abstract>
        ' '' <Argument> puchMsg:     ByRef As Byte() </Argument>
        ' '' <Argument> vLen:         ByVal As Integer = - 1 </Argument>
        ' '' <Return> Byte() </Return>
        ' '' <Exception>    Nothing      </Exception>
        ''' ****************************************************************
        Public Function SecurityCODEC(ByRef puchMsg() As Byte, Optional ByVal vLen As Integer = -1) As Byte()
            ' Forwards the same array reference to mclsRandom ByRef, so that method may change or
            ' replace the caller's array. vLen defaults to -1 and is passed on as is; its meaning
            ' is decided inside mclsRandom.
            SecurityCODEC = mclsRandom.SecurityCODEC(puchMsg, vLen)
        End Function
        ''' <summary>
        ''' Gives the number of entries in the port list, not a port number. With three entries such
        ''' as COM1, COM4 and COM9 it returns 3.
        ''' </summary>
        Private ReadOnly Property myComPortMax() As Integer
            Get
                ' Counts every item, including the one loaded from resources at design time.
                myComPortMax = ComboComPort.Items.Count
            End Get
        End Property

        ''' ****************************************************************
        ' '' <Method>     AutoRunning()    </Method>
        ' '' <Abstract>
        '' '''     定時器其啓動標誌位
        ' '' </Abstract>
        ' '' <Argument> Value:  ByVal As Boolean </Argument>
        ' '' <Return> Boolean </Return>
        ' '' <Exception>    Nothing     </Exception>
        ''' ****************************************************************
        Private Property AutoRunning() As Boolean
            Get
                ' Reports the flag, not timAutoRunning.Enabled. The two differ while a tick is
                ' being handled, because the tick handler turns the timer off but leaves the flag
                ' True.
                AutoRunning = stm_AutoRunningTimerStartesFlag
            End Get
            Set(ByVal Value As Boolean)
                ' 當命令啓動時
                If Value Then
                    ' 先停止
                    timAutoRunning.Stop()
                    ' 再啓動
                    stm_AutoRunningTimerStartesFlag = True
                    ' Stop followed by Enabled = True restarts the 20 ms interval from zero, so
                    ' the first tick comes one full interval after arming. The flag is set before
                    ' the timer is enabled, so that first tick finds it True.
                    timAutoRunning.Enabled = True
                Else
                    ' 否則
                    timAutoRunning.Stop()
                    ' Clearing the flag also neutralises a tick that is already queued, because
                    ' the tick handler checks this flag before acting.
                    stm_AutoRunningTimerStartesFlag = False
                End If
            End Set
        End Property
    ''' ****************************************************************
    ' '' <Method>     COMPortName       </Method>
    ' '' <Abstract>
    '' '''     取得串口名稱
    ' '' </Abstract>
    ' '' <Return> String </Return>
    ' '' <Exception>     Nothing     </Exception>
    ''' ****************************************************************
    Private ReadOnly Property COMPortName() As String
        Get
            ' The combo is a DropDownList, so its text is always the selected item's text, or
            ' empty when nothing is selected.
            COMPortName = ComboComPort.Text
        End Get
    End Property

        ''' ****************************************************************
        ' '' <Method>     CommResponseMessage()    </Method>
        ' '' <Abstract>
        '' '''     該多數是從緩衝區返回到狀態集，內部時動態的
        ' '' </Abstract>
        ' '' <Argument> vResponseMessage: ByVal As clsComm_SerPort.udtResponseMessage </Argument>
        ' '' <Return> Nothing </Return>
        ' '' <Exception>     Nothing     </Exception>
        ''' ****************************************************************
        Private Sub CommResponseMessage(ByVal vResponseMessage As clsComm_SerPort.udtResponseMessage) Handles m_ComPort.CommResponseMessage
        ' Invoke runs the handler on the thread that owns the form and waits for it to finish.
        ' This keeps the state machine and the controls it updates on the UI thread, and the
        ' thread raising the event is held until the step completes.
        Invoke(New Delegate_NewMessage(AddressOf Invoke_CommResponseMessage), New Object() {vResponseMessage})
    End Sub
    ''' ****************************************************************
    ' '' <Method>     Invoke_CommResponseMessage()    </Method>
    ' '' <Abstract>
    '' '''     該多數是從緩衝區返回到狀態集，內部時動態的
    ' '' </Abstract>
    ' '' <Argument> vResponseMessage:  ByVal As clsComm_SerPort.udtResponseMessage </Argument>
    ' '' <Return> Nothing </Return>
    ' '' <Exception>    Nothing     </Exception>
    ''' ****************************************************************
    Private Sub Invoke_CommResponseMessage(ByVal vResponseMessage As clsComm_SerPort.udtResponseMessage)
        ' 動態時 
            Select Case vResponseMessage.m_MessageType
                ' A frame-space event means a unit message has been received; its buffer goes to
                ' the state machine as enuReceivedUnitMessage. Message types not listed in this
                ' Select fall through and are ignored.
                Case clsComm_SerPort.enuCommuEventType.enuCommEvent_FrameSpace

                    ' DoEvents lets waiting window messages (repaints, clicks, timer ticks) run
                    ' before the state-machine step. Those handlers can therefore reach
                    ' StateMachine_WorkPage first, re-entering it while this reply is still
                    ' pending.
                    System.Windows.Forms.Application.DoEvents()
                    StateMachine_WorkPage(envWorkingEvent.enuReceivedUnitMessage, vResponseMessage.m_BufferArray)

                ' A timeout is forwarded with whatever buffer came with it, so the state machine
                ' can see partial data.
                Case clsComm_SerPort.enuCommuEventType.enuCommEvent_TimeOut

                    System.Windows.Forms.Application.DoEvents()
                    ' Same DoEvents-then-dispatch order as the other cases, so re-entrancy applies
                    ' here too.
                    StateMachine_WorkPage(envWorkingEvent.enuFrameTimeOut, vResponseMessage.m_BufferArray)

                ' End of transmission is forwarded as enuFrameTrxEnd together with its buffer.
                Case clsComm_SerPort.enuCommuEventType.enuCommEvent_TrxEnd

                    System.Windows.Forms.Application.DoEvents()
                    ' The state machine receives the buffer exactly as delivered in the event.
                    StateMachine_WorkPage(envWorkingEvent.enuFrameTrxEnd, vResponseMessage.m_BufferArray)
            End Select
    End Sub
    ''' ****************************************************************
    ' '' <Method>     timAutoRunning_Tick     </Method>
    ' '' <Abstract>
    '' '''     獲得感測器資料的定時器事件處理函數
    ' '' </Abstract>
    ' '' <Argument> eventSender:  ByVal As System.Object       </Argument>
    ' '' <Argument> eventArgs:     ByVal As System.EventArgs   </Argument>
    ' '' <Return> Nothing </Return>
    ' '' <Exception>    Nothing   </Exception>
    ''' ****************************************************************
    Private Sub timAutoRunning_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles timAutoRunning.Tick
        ' 定時器有啓動 (防止在定時器處理過程中再次啓動定時器)
            If stm_AutoRunningTimerStartesFlag Then
                ' 暫時關閉定時器
                timAutoRunning.Enabled = False
                ' No buffer is passed for timer events. The timer stays off after this call unless
                ' something arms it again, for example through AutoRunning = True, so each arming
                ' produces at most one step.
                StateMachine_WorkPage(envWorkingEvent.enuAutoRunningTimer, Nothing)
            End If
    End Sub
    ''' ****************************************************************
    ' '' <Method>     tmrOneSecTimer_Tick    </Method>
    ' '' <Abstract>
    '' '''     定時器事件（One Second）
    ' '' </Abstract>
    ' '' <Argument> eventSender:  ByVal As System.Object     </Argument>
    ' '' <Argument> eventArgs:     ByVal As System.EventArgs </Argument>
    ' '' <Return> Nothing </Return>
    ' '' <Exception>   Nothing    </Exception>
    ''' ****************************************************************
    Private Sub tmrOneSecTimer_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrOneSecTimer.Tick
        ' Forwards every one-second tick with no flag check. It acts whenever tmrOneSecTimer is
        ' enabled, and enabling it happens outside this handler.
        StateMachine_WorkPage(envWorkingEvent.enuOneSecondTimer, Nothing)
    End Sub
    ''' ****************************************************************
    ' '' <Method>     cmdDownLoadStart_Click    </Method>
    ' '' <Abstract>
    '' '''     開始下載資料
    ' '' </Abstract>
    ' '' <Argument> eventSender:  ByVal As System.Object     </Argument>
    ' '' <Argument> eventArgs:     ByVal As System.EventArgs </Argument>
    ' '' <Return> Nothing </Return>
    ' '' <Exception>     Nothing   </Exception>
    ''' ****************************************************************
        Private Sub cmdDownLoadStart_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDownLoadStart.Click
        ' The click only raises an event; whether a download actually starts is decided by the
        ' state machine. While CritialLock holds, this button is disabled and the click cannot
        ' occur.
        StateMachine_WorkPage(envWorkingEvent.enuStartDownLoadRequest, Nothing)
        End Sub
    ''' ****************************************************************
    ' '' <Method>     cmdExit_Click    </Method>
    ' '' <Abstract>
    '' '''     退出程序
    ' '' </Abstract>
    ' '' <Argument> eventSender:  ByVal As System.Object      </Argument>
    ' '' <Argument> eventArgs:     ByVal As System.EventArgs  </Argument>
    ' '' <Return> Nothing </Return>
    ' '' <Exception>    Nothing    </Exception>
    ''' ****************************************************************
        Private Sub cmdExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExit.Click
            ' Close raises the form's closing events, so any closing handlers still run. This
            ' button is not disabled by CritialLock, so it works during a link operation.
            Me.Close()
        End Sub
    ''' ****************************************************************
    ' '' <Method>     cmdHelloDevice_Click    </Method>
    ' '' <Abstract>
    '' '''     get Device information
    ' '' </Abstract>
    ' '' <Argument> eventSender:  ByVal As System.Object      </Argument>
    ' '' <Argument> eventArgs:     ByVal As System.EventArgs  </Argument>
    ' '' <Return> Nothing </Return>
    ' '' <Exception>   Nothing     </Exception>
    ''' ****************************************************************
        Private Sub cmdHelloDevice_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdHelloDevice.Click
        ' Forwarded as a hello request with no data. The button is disabled while CritialLock
        ' holds.
        StateMachine_WorkPage(envWorkingEvent.enuHelloToDeviceRequest, Nothing)
        End Sub
    ''' ****************************************************************
    ' '' <Method>     cmdBrowser_Click    </Method>
    ' '' <Abstract>
    '' '''     Browser the Files
    ' '' </Abstract>
    ' '' <Argument> eventSender:  ByVal As System.Object      </Argument>
    ' '' <Argument> eventArgs:    ByVal As System.EventArgs   </Argument>
    ' '' <Return> Nothing </Return>
    ' '' <Exception>   Nothing    </Exception>
    ''' ****************************************************************
        Private Sub cmdBrowser_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBrowser.Click
        ' Browsing is routed through the state machine rather than calling FileBrowser here, so
        ' the state machine controls when a file may be chosen.
        StateMachine_WorkPage(envWorkingEvent.enuBrowserMapFileRequest, Nothing)
        End Sub
    ''' ****************************************************************
    ' '' <Method>     cmdAutoCommPortScan_Click    </Method>
    ' '' <Abstract>
    '' '''     Autoscan all comport
    ' '' </Abstract>
    ' '' <Argument> eventSender:  ByVal As System.Object       </Argument>
    ' '' <Argument> eventArgs:     ByVal As System.EventArgs   </Argument>
    ' '' <Return> Nothing </Return>
    ' '' <Exception>      Nothing      </Exception>
    ''' ****************************************************************
        Private Sub cmdAutoCommPortScan_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAutoCommPortScan.Click
        ' Forwarded as an auto-scan request. The button is disabled while CritialLock holds, so a
        ' scan cannot be requested during one already running.
        StateMachine_WorkPage(envWorkingEvent.enuAutoScanRequest, Nothing)
        End Sub

    ''' ****************************************************************
    ' '' <Method>     ComboComPort_SelectedIndexChanged    </Method>
    ' '' <Abstract>
    '' '''     串口切換
    ' '' </Abstract>
    ' '' <Argument> eventSender:  ByVal As System.Object        </Argument>
    ' '' <Argument> eventArgs:    ByVal As System.EventArgs    </Argument>
    ' '' <Return> Nothing </Return>
    ' '' <Exception>    Nothing   </Exception>
    ''' ****************************************************************
    Private Sub ComboComPort_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ComboComPort.SelectedIndexChanged
        ' 不是在Lock狀態時
        If Not m_COMPortChange_Lock Then
            ' 你只要知道，它、改變了串口開關“Name”就可以了
            m_ComPort.ComPortName = ComboComPort.Text
        End If
    End Sub
    ''' ****************************************************************
    ' '' <Method>     chkAutoLockEnable_CheckStateChanged    </Method>
    ' '' <Abstract>
    '' '''     CheckAutoLockState
    ' '' </Abstract>
    ' '' <Argument> eventSender:  ByVal As System.Object        </Argument>
    ' '' <Argument> eventArgs:     ByVal As System.EventArgs   </Argument>
    ' '' <Return> Nothing </Return>
    ' '' <Exception>    Nothing   </Exception>
    ''' ****************************************************************
    Private Sub chkAutoLockEnable_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkAutoLockEnable.CheckStateChanged
        ' 它的狀態為“選中”時
        If chkAutoLockEnable.CheckState = CheckState.Checked Then
            ' 顯示可用
            chkComLock.Enabled = True
        Else
            ' 否則特定顯示為不可用
            chkComLock.Enabled = False
        End If
    End Sub
        ''' ****************************************************************
        ' '' <Method>     CritialLock    </Method>
        ' '' <Abstract>
        '' '''    Lock the Screen while the Counting is running.
        ' '' </Abstract>
        ' '' <Argument> vLock:  ByVal As Boolean = True </Argument>
        ' '' <Return> Nothing </Return>
        ' '' <Exception>    Nothing    </Exception>
        ''' ****************************************************************
        Private Sub CritialLock(Optional ByRef vLock As Boolean = True)
            ' vLock is ByRef and optional but is only read. Calling with no argument locks.
            If vLock Then
                ' The busy flag is set before the controls are disabled, so code that checks
                ' m_LinkOperation sees the busy state immediately.
                m_LinkOperation = True

                ' Disables the port choice so the port cannot change during an operation. The two
                ' lock check boxes are left as they are.
                ComboComPort.Enabled = False
                cmdAutoCommPortScan.Enabled = False
                cmdHelloDevice.Enabled = False
                cmdBrowser.Enabled = False
                ' Disables the five controls that start work. cmdExit stays enabled.
                cmdDownLoadStart.Enabled = False
                ' Sets the wait cursor on the form only, not application-wide.
                Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
            Else
                ' Clears the busy flag before the controls are re-enabled.
                m_LinkOperation = False

                ' Re-enables all five controls without checking their earlier state, so a control
                ' disabled for some other reason before locking becomes enabled here.
                ComboComPort.Enabled = True
                cmdAutoCommPortScan.Enabled = True
                cmdHelloDevice.Enabled = True
                cmdBrowser.Enabled = True
                cmdDownLoadStart.Enabled = True
                ' Restores the default cursor, undoing the wait cursor set when locking.
                Me.Cursor = System.Windows.Forms.Cursors.Default
            End If

        End Sub

        ''' <summary>
        ''' Sends Nothing to ShowDownloadInformation for five unit-information entries in turn: ID
        ''' code, program version, flash version, status and license limit date.
        ''' </summary>
        Private Sub ResetUnitDeviceInformationDisplay()
            ' Each call names its entry explicitly with the enum, so the order of these calls does
            ' not decide which display entry each one affects.
            ShowDownloadInformation(Nothing, enuUnitInformation.UnitIDCode)
            ShowDownloadInformation(Nothing, enuUnitInformation.UnitProgramVersion)
            ShowDownloadInformation(Nothing, enuUnitInformation.UnitFlashVersion)
            ShowDownloadInformation(Nothing, enuUnitInformation.UnitStatus)
            ' A new enuUnitInformation entry would need its own line here to be reset along with
            ' the others.
            ShowDownloadInformation(Nothing, enuUnitInformation.UnitLimitLicenseDate)
        End Sub

#End Region
End Class
