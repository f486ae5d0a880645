' Holds the layout constants for three generations of unit configuration tables, and converts
' license dates between Date values and byte arrays in two layouts. Each enum numbers its own
' warning message codes from 1, so a member name shared across enums has a different value in
' each. Reading either layout back gives that day at 23:59:59, or the Date default when the bytes
' cannot be read.
Option Strict Off
Option Explicit On
Module mduConfigGlobal
    ''' <summary>
    ''' The two security-level slots are 4 bytes each and sit back to back, at offsets 0 and 4 of
    ''' the table.
    ''' </summary>
    Enum ConstDefine_Config1
        enuMyTableFullSize = 64
        enuSizeforSecurityLevel = 4
        enuLocationforSecurityLevel_1 = 0
        enuLocationforSecurityLevel_2 = 4
        enuLicenseDateArrayTableSize_New = 4
        enuLicenseDateArrayTableSize_Old = 5

        enuRealTableSize_New = 34
        enuRealTableSize_Old = 38
        enuUnitOperationAutoSpeedLimit = 1

        ''-------------------------------------------------------
        '' Warning message coding define
        ''-------------------------------------------------------
        enuTableAbnormalMessageNo_Size = 1
        enuTableAbnormalMessageNo_LicenseDateFormat = 2
        enuTableAbnormalMessageNo_AllLicenseDateSum = 3
    End Enum
    Enum ConstDefine_Config2
        enuMyTableFullSize = 32
        enuMyTableVersion = 1
        enuUnitIDSize = 10
        enuMyTableSize = 17
        enuUnitSystemOption_AutoPlayAlarmNo = 1
        ''-------------------------------------------------------
        '' Warning message coding define
        ''-------------------------------------------------------
        enuTableAbnormalMessageNo_Size = 1
        enuTableAbnormalMessageNo_TableSum = 2
        enuTableAbnormalMessageNo_TableVersion = 3
        enuTableAbnormalMessageNo_UnitIDSum1 = 4
        enuTableAbnormalMessageNo_UnitIDSum2 = 5
    End Enum
    '' New Version 3
    Enum ConstDefine_Config3
        enuMyTableFullSize = 16
        enuMyTableSize = 8
        enuMyTableVersion = 1
        ''-------------------------------------------------------
        '' enuUnitUserOption_00 define
        ''-------------------------------------------------------
        enuUnitUserOptionMode_AlarmSpeedCheckEnable = 1
        enuUnitUserOptionMode_AlarmNormalEnable = 2
        enuUnitUserOptionMode_AlarmSpeedTracking = 4
        enuUnitUserOptionMode_AlarmSpeedMute = 8
        enuUnitUserOptionMode_WarningEnable = 16
        enuUnitUserOptionMode_ServiceEnable = 32
        enuUnitUserOptionMode_AutoSpeedLimitEnable = 64
        enuUnitUserOption_DemoPlayEnable = 128
        ''-------------------------------------------------------
        '' Warning message coding define
        ''-------------------------------------------------------
        enuTableAbnormalMessageNo_Size = 1
        enuTableAbnormalMessageNo_TableSum = 2
        enuTableAbnormalMessageNo_TableVersion = 3
    End Enum

    Public mUnitConfigBase As clsUnitConfigBase

    ''' <summary>
    ''' Builds 3 bytes in day, month, year order, with the year stored as an offset from 2000, so 29
    ''' Feb 2004 gives {29, 2, 4}. A year outside 2000 to 2255 does not fit a Byte and raises an
    ''' overflow error.
    ''' </summary>
    Public Function LicenseDateToByteArray_New(ByVal vDate As Date) As Byte()
        Dim mDateArray(2) As Byte
        '' PC_Def (0~2): cYY = WORD:0..4095  7*16=112
        '                cMM = WORD:0..15
        '                cDD = WORD:0..31
        ''29 Feb 2004 ;  

        mDateArray(2) = Year(vDate) - 2000
        mDateArray(1) = Month(vDate)
        mDateArray(0) = DateAndTime.Day(vDate)
        Return mDateArray
    End Function

    ''' <summary>
    ''' Builds 4 bytes in year, month, day, hour order, so 29 Feb 2004 at 14:30 gives {4, 2, 29, 14}
    ''' and the minutes are dropped.
    ''' </summary>
    Public Function LicenseDateToByteArray_Old(ByVal vDate As Date) As Byte()
        Dim mDateArray(3) As Byte
        '' PC_Def (0~2): cYY = WORD:0..4095  7*16=112
        '                cMM = WORD:0..15
        '                cDD = WORD:0..31
        ''29 Feb 2004 ;  

        mDateArray(0) = Year(vDate) - 2000
        mDateArray(1) = Month(vDate)
        mDateArray(2) = DateAndTime.Day(vDate)
        mDateArray(3) = Hour(vDate)
        Return mDateArray
    End Function

    Public Function ByteArrayToLicenseDate_New(ByRef vByteData() As Byte) As Date
        ByteArrayToLicenseDate_New = Nothing
        'PC_Def (0~3): cYY = WORD:0..4095  7*16=112
        '                cMM = WORD:0..15
        '                cDD = WORD:0..31
        '                cHO = WORD:0..31

        On Error GoTo GeneralError

        ' Needs ByteArrayLength to report at least 3 (table size 4 minus 1). CDate then parses a
        ' year/month/day string, so {29, 2, 4} becomes 29 Feb 2004 23:59:59.
        If ByteArrayLength(vByteData) >= ConstDefine_Config1.enuLicenseDateArrayTableSize_New - 1 Then
            ByteArrayToLicenseDate_New = CDate(CStr(2000 + vByteData(2)) & "/" & CStr(vByteData(1)) & "/" & CStr(vByteData(0)) & " 23:59:59")
                Return ByteArrayToLicenseDate_New

        End If
' This is reached by falling through when the array is too short and by any error, such as an
' impossible day, so both cases return the Date default.
GeneralError:
        Return Nothing

    End Function

    Public Function ByteArrayToLicenseDate_Old(ByRef vByteData() As Byte) As Date
        ByteArrayToLicenseDate_Old = Nothing
        ''PC_Def (0~3): cYY = WORD:0..4095  7*16=112
        '                cMM = WORD:0..15
        '                cDD = WORD:0..31
        '                cHO = WORD:0..31

        On Error GoTo GeneralError

        ' Needs at least 4 (table size 5 minus 1), but only the first three bytes are read, so the
        ' stored hour is ignored.
        If ByteArrayLength(vByteData) >= ConstDefine_Config1.enuLicenseDateArrayTableSize_Old - 1 Then
            ByteArrayToLicenseDate_Old = CDate(CStr(2000 + vByteData(0)) & "/" & CStr(vByteData(1)) & "/" & CStr(vByteData(2)) & " 23:59:59")
                Return ByteArrayToLicenseDate_Old
        End If
GeneralError:
        Return Nothing

    End Function
End Module
