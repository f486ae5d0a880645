' Declares two private nested types for the form: an enum naming six kinds of unit information,
' and a structure that bundles what one state-machine step carries. That covers the current state
' and event, three byte buffers, the next states and messages for success and failure, a
' timestamp, and the results of a link check.
Option Strict Off
Option Explicit On
Imports Microsoft.Win32
Partial Friend Class frmGPS_Data_Updater_VBN2
	Inherits System.Windows.Forms.Form

    Private Enum enuUnitInformation
        MapFileVersion
        UnitFlashVersion
        UnitIDCode
        UnitProgramVersion
        UnitStatus
        UnitLimitLicenseDate
    End Enum

    Private Structure udtNormalStatusMachineParm
        Dim CurrStatusMachine As enuStateMachine
        Dim EventType As envWorkingEvent

        Dim HostImageData() As Byte
        Dim DeviceImageData() As Byte
        Dim RealDeviceData() As Byte

        Dim CurrSubGroupPattern As clsLinkUnit.SubGroupPattern
        Dim DisplayMessageType As enuDownLoadStepType

        ''' <summary>
        ''' The next state and the messages come in success and failure pairs, so each step holds
        ''' both possible outcomes together.
        ''' </summary>
        Dim SuccessNextState As enuStateMachine
        Dim FaileNextState As enuStateMachine
        Dim PrepareMessage As String
        Dim SuccessMessage As String
        Dim FailMessage As String
        Dim FailMessageBox As String
        Dim StsDowmLoadTimeClock As Date
        ''udtNormalStatusMachineParm
        Dim DownDataUnit As clsDownloadUnit
        Dim CurrUnitID As clsUnitID
        Dim AttachIDName As String
        Dim CheckStatus As clsLinkUnit.DeviceLinkStatus
        Dim DataVersion_Newer As Boolean

    End Structure
End Class
