' Declares the controls, settings and shared state of a Windows Forms window for choosing a data
' file and a COM port and showing a download's progress, clock and messages. Its WithEvents fields
' let Handles clauses elsewhere in the class react to button clicks, four form timers, an extra
' timer and the serial port wrapper's events. The flags, counters and state machine fields are
' class-level, so they carry state between those handlers and across timer ticks. The constructor
' only builds the controls, and Dispose releases the component container before the base form.
Option Strict On
Option Explicit On 

Imports System.IO.Ports
Imports Microsoft.Win32
Imports GPS_Data_Updater_VBN2.clsRandom
Imports GPS_Data_Updater_VBN2.clsComm_SerPort
Imports GPS_Data_Updater_VBN2.clsLinkUnit
Imports GPS_Data_Updater_VBN2.clsELNERO101DnLdData
Imports GPS_Data_Updater_VBN2.clsDnLdData_CJ_vB
Imports GPS_Data_Updater_VBN2.clsDownLoad_Global
Imports GPS_Data_Updater_VBN2.clsUnitConfig1
Imports GPS_Data_Updater_VBN2.clsUnitConfig2
Imports GPS_Data_Updater_VBN2.clsUnitConfig3
Imports GPS_Data_Updater_VBN2.clsSelfPropertys


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmGPS_Data_Updater_VBN2
    Inherits System.Windows.Forms.Form

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	Public WithEvents cmdDownLoadStart As System.Windows.Forms.Button
	Public WithEvents timAutoRunning As System.Windows.Forms.Timer
	Public WithEvents tmrOneSecTimer As System.Windows.Forms.Timer
	Public WithEvents tmrWaitTimeOut As System.Windows.Forms.Timer
	Public WithEvents tmeFrameSpace As System.Windows.Forms.Timer
	Public WithEvents progbDownloadProgress As System.Windows.Forms.ProgressBar
	Public WithEvents lsbxDownloadInformation As System.Windows.Forms.ListBox
	Public WithEvents txtMessage As System.Windows.Forms.TextBox
	Public WithEvents lblDownLoadClock As System.Windows.Forms.Label
	Public WithEvents lblDownLoadPercent As System.Windows.Forms.Label
	Public WithEvents frmWorkingArea As System.Windows.Forms.GroupBox
	Public WithEvents txtFileName As System.Windows.Forms.TextBox
	Public WithEvents cmdBrowser As System.Windows.Forms.Button
	Public WithEvents _Label1_0 As System.Windows.Forms.Label
	Public WithEvents frmFileArea As System.Windows.Forms.GroupBox
	Public WithEvents chkAutoLockEnable As System.Windows.Forms.CheckBox
	Public WithEvents chkComLock As System.Windows.Forms.CheckBox
	Public WithEvents cmdExit As System.Windows.Forms.Button
	Public WithEvents ComboComPort As System.Windows.Forms.ComboBox
	Public WithEvents cmdAutoCommPortScan As System.Windows.Forms.Button
	Public WithEvents cmdHelloDevice As System.Windows.Forms.Button
	Public WithEvents _Label1_5 As System.Windows.Forms.Label
	Public WithEvents frmCommArea As System.Windows.Forms.GroupBox
	Public WithEvents Label1 As Microsoft.VisualBasic.Compatibility.VB6.LabelArray
	Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
	Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

#Region "Const"
    Const mc_UpDate_FileName As String = "GPS Update file Name"
    Const mc_UpDate_COMPortName As String = "GPS Com Port Name"
    ''' <summary>
    ''' Open dialog filter in description|pattern pairs: the first entry shows only .apd files and
    ''' the second shows all files.
    ''' </summary>
    Const mc_UpDate_DataFileName_Filter As String = "GPS 資料檔 (*.apd)|*.apd|All Files (*.*)|*.*"

    ''' <summary>
    ''' Indicator colours for the unknown, working and finished download states are kept as Integer
    ''' values rather than Color values.
    ''' </summary>
    Const mcColorDownload_Unknow As Integer = 12632256
    Const mcColorDownload_Working As Integer = 65535
    Const mcColorDownload_OK As Integer = 65280

#End Region

#Region "Me Gbl Flag"
    Private m_LinkOperation As Boolean
    Private m_PrepareTerminal As Boolean

    Private mAutoRunningTimerStartesFlag As Boolean
#End Region

#Region "mcl..."

    Private mUnitConfig1 As clsUnitConfig1
    Private mUnitConfig2 As clsUnitConfig2
    Private mUnitConfig3 As clsUnitConfig3

    Private mDownloadData As clsELNERO101DnLdData
    Private mDownloadData_CJ_vB As clsDnLdData_CJ_vB
    Private mDownloadData_Global As clsDownLoad_Global

    Private mclsRandom As clsRandom

    Private mCurrLinkUnit As clsLinkUnit

    Private m_PropertySet As clsSelfPropertys

    ''' <summary>
    ''' Starts unlocked with a zero counter, so a new form begins with no port lock and no scan
    ''' attempts counted.
    ''' </summary>
    Private m_COMPortChange_Lock As Boolean = False
    Private m_AutoScanCounter As Integer = 0
#End Region

    ''' <summary>
    ''' Both objects are created by their field initialisers, which run before the constructor body
    ''' calls InitializeComponent, so their Handles clauses are hooked up from the start.
    ''' </summary>
    Private WithEvents m_ComPort As New clsComm_SerPort
    Private WithEvents m_AutoRunTimer As New Timer


#Region "New 2008/11/19"
    ''' <summary>
    ''' Wait limits in seconds for the reset and unit-OK cases.
    ''' </summary>
    Const gc_UnitDoWaitTimeSecs_Reset As Integer = 12
    Const gc_UnitDoWaitTimeSecs_UnitOK As Integer = 40
#End Region

#Region "FSM"
    ''' <summary>
    ''' This field is Public while the other state machine fields are private, so code outside the
    ''' form can read or set the current state.
    ''' </summary>
    Public stm_MyStateMachine As mduGlobalModule.enuStateMachine

    Dim stm_AutoRunningTimerStartesFlag As Boolean

    Dim stm_AutoScanCommPortNo As Integer

    ''' <summary>
    ''' Starts at the unit-OK limit, 40, rather than the 12-second reset limit.
    ''' </summary>
    Dim stm_WaitDeviceTimer As Integer = gc_UnitDoWaitTimeSecs_UnitOK

    Dim stm_HelloOKFlag As Boolean = False

    Dim stm_udtNmlStsMachineParm As udtNormalStatusMachineParm
    Dim stm_AutoScanRetryCounter As Integer = 0
    Dim stm_AutoLockCOMPort As Integer
    Dim stm_WaitString As String
#End Region

	<System.Diagnostics.DebuggerNonUserCode()> _
	Public Sub New()
		InitializeComponent()
	End Sub

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
		' Managed components are released only when Disposing is True, which means Dispose was
		' called explicitly, while MyBase.Dispose runs in both cases.
		If Disposing Then
			Static fTerminateCalled As Boolean
			If Not fTerminateCalled Then
				fTerminateCalled = True
			End If
			' The container is checked first because it may never have been assigned.
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub

End Class
