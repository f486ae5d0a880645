Option Strict Off
Option Explicit On

''' <summary>
''' Holds the user option flags and three speed-related bytes, with defaults set on creation and a
''' checksummed byte table format for storing them.
''' </summary>
Friend Class clsUnitConfig3
	''' <summary>
	''' Flag byte; each of the eight Boolean properties below reads or writes one bit of it, chosen
	''' by an index from ConstDefine_Config3.
	''' </summary>
	Private mUnitUserOption As Byte
	''' <summary>
	''' These three bytes are stored as table bytes 4, 5 and 6 in declaration order, with defaults
	''' 40, 2 and 2.
	''' </summary>
	Private mUnitUserSpeedMute As Byte
	Private mUnitUserAlarmSpeedOverride As Byte
	Private mUnitUserSpeedLimitOverride As Byte
	'
	Public Property UserOptionMode_AlarmSpeedCheckEnable() As Boolean
		Get
			UserOptionMode_AlarmSpeedCheckEnable = GetBitField(mUnitUserOption, ConstDefine_Config3.enuUnitUserOptionMode_AlarmSpeedCheckEnable)
		End Get
		Set(ByVal Value As Boolean)
			mUnitUserOption = SetBitField(mUnitUserOption, Value, ConstDefine_Config3.enuUnitUserOptionMode_AlarmSpeedCheckEnable)
		End Set
	End Property
	
	Public Property UserOptionMode_AlarmNormalEnable() As Boolean
		Get
			UserOptionMode_AlarmNormalEnable = GetBitField(mUnitUserOption, ConstDefine_Config3.enuUnitUserOptionMode_AlarmNormalEnable)
		End Get
		Set(ByVal Value As Boolean)
			mUnitUserOption = SetBitField(mUnitUserOption, Value, ConstDefine_Config3.enuUnitUserOptionMode_AlarmNormalEnable)
		End Set
	End Property
	
	Public Property UnitUserOptionMode_AlarmSpeedTracking() As Boolean
		Get
			UnitUserOptionMode_AlarmSpeedTracking = GetBitField(mUnitUserOption, ConstDefine_Config3.enuUnitUserOptionMode_AlarmSpeedTracking)
		End Get
		Set(ByVal Value As Boolean)
			mUnitUserOption = SetBitField(mUnitUserOption, Value, ConstDefine_Config3.enuUnitUserOptionMode_AlarmSpeedTracking)
		End Set
	End Property
	
	Public Property UnitUserOptionMode_AlarmSpeedMute() As Boolean
		Get
			UnitUserOptionMode_AlarmSpeedMute = GetBitField(mUnitUserOption, ConstDefine_Config3.enuUnitUserOptionMode_AlarmSpeedMute)
		End Get
		Set(ByVal Value As Boolean)
			mUnitUserOption = SetBitField(mUnitUserOption, Value, ConstDefine_Config3.enuUnitUserOptionMode_AlarmSpeedMute)
		End Set
	End Property
	
	Public Property UnitUserOptionMode_WarningEnable() As Boolean
		Get
			UnitUserOptionMode_WarningEnable = GetBitField(mUnitUserOption, ConstDefine_Config3.enuUnitUserOptionMode_WarningEnable)
		End Get
		Set(ByVal Value As Boolean)
			mUnitUserOption = SetBitField(mUnitUserOption, Value, ConstDefine_Config3.enuUnitUserOptionMode_WarningEnable)
		End Set
	End Property
	
	Public Property UnitUserOptionMode_ServiceEnable() As Boolean
		Get
			UnitUserOptionMode_ServiceEnable = GetBitField(mUnitUserOption, ConstDefine_Config3.enuUnitUserOptionMode_ServiceEnable)
		End Get
		Set(ByVal Value As Boolean)
			mUnitUserOption = SetBitField(mUnitUserOption, Value, ConstDefine_Config3.enuUnitUserOptionMode_ServiceEnable)
		End Set
	End Property
	
	Public Property UnitUserOptionMode_AutoSpeedLimitEnable() As Boolean
		Get
			UnitUserOptionMode_AutoSpeedLimitEnable = GetBitField(mUnitUserOption, ConstDefine_Config3.enuUnitUserOptionMode_AutoSpeedLimitEnable)
		End Get
		Set(ByVal Value As Boolean)
			mUnitUserOption = SetBitField(mUnitUserOption, Value, ConstDefine_Config3.enuUnitUserOptionMode_AutoSpeedLimitEnable)
		End Set
	End Property
	
	Public Property UserOption_DemoPlayEnable() As Boolean
		Get
			UserOption_DemoPlayEnable = GetBitField(mUnitUserOption, ConstDefine_Config3.enuUnitUserOption_DemoPlayEnable)
		End Get
		Set(ByVal Value As Boolean)
			mUnitUserOption = SetBitField(mUnitUserOption, Value, ConstDefine_Config3.enuUnitUserOption_DemoPlayEnable)
		End Set
	End Property
	'=================================================
	Public Property UserSpeedMute() As Byte
		Get
			' Any byte value is accepted; no range is checked here or when the table is parsed.
			UserSpeedMute = mUnitUserSpeedMute
		End Get
		Set(ByVal Value As Byte)
			mUnitUserSpeedMute = Value
		End Set
	End Property
	
	Public Property AlarmSpeedOverride() As Byte
		Get
			AlarmSpeedOverride = mUnitUserAlarmSpeedOverride
		End Get
		Set(ByVal Value As Byte)
			mUnitUserAlarmSpeedOverride = Value
		End Set
	End Property
	Public Property SpeedLimitOverride() As Byte
		Get
			SpeedLimitOverride = mUnitUserSpeedLimitOverride
		End Get
		Set(ByVal Value As Byte)
			mUnitUserSpeedLimitOverride = Value
		End Set
	End Property
	Public ReadOnly Property UserOptionVersion() As Byte
		Get
			' Fixed at 1 and not part of the byte table, whose version byte comes from
			' enuMyTableVersion.
			UserOptionVersion = 1
		End Get
	End Property
	
	''' <summary>
	''' Restores the defaults; 254 is binary 11111110, so every flag bit is set except the lowest,
	''' whichever property that bit belongs to.
	''' </summary>
	Public Sub SetDefaultValue()
		mUnitUserOption = 254
		UserSpeedMute = 40
		AlarmSpeedOverride = 2
		SpeedLimitOverride = 2
	End Sub
	''' <summary>
	''' Header bytes 0 to 2, the flag byte and the three speed bytes in 3 to 6, then a checksum over
	''' bytes 1 to 6 in bytes 7 and 8; the rest of the 17-byte array stays zero.
	''' </summary>
	Private Function GetMyByteArray() As Byte()
		Dim msg(16) As Byte
		Dim ByteCount As Integer
		Dim crc16 As stCRC16
		ByteCount = 0
		ByteCount = FillByteData(msg, ConstDefine_Config3.enuMyTableFullSize, ByteCount) 'Byte 0
		ByteCount = FillByteData(msg, ConstDefine_Config3.enuMyTableSize, ByteCount) 'Byte 1
		ByteCount = FillByteData(msg, ConstDefine_Config3.enuMyTableVersion, ByteCount) 'Byte 2
		
		ByteCount = FillByteData(msg, mUnitUserOption, ByteCount) 'Byte 3
		' Reads through the properties, which return the fields unchanged, so the output matches
		' writing the fields directly.
		ByteCount = FillByteData(msg, UserSpeedMute, ByteCount) 'Byte 4
		ByteCount = FillByteData(msg, AlarmSpeedOverride, ByteCount) 'Byte 5
		ByteCount = FillByteData(msg, SpeedLimitOverride, ByteCount) 'Byte 6
		crc16 = GetCRCSum(msg, 1, 6)
		ByteCount = FillByteData(msg, crc16.mCRCSum16Hi, ByteCount)
		ByteCount = FillByteData(msg, crc16.mCRCSum16Low, ByteCount)
		
		GetMyByteArray = msg
	End Function
	Private Sub SetMyByteArray(ByRef vData() As Byte)
		Dim ByteCount As Integer
		Dim ByteSize As Byte
		Dim DataVersion As Integer
		ByteCount = 0
		' Checks run in order: length against the full size, checksum over the range ending at the
		' size byte, then version; the first failure shows its number and no field changes.
		If ByteArrayLength(vData) + 1 >= ConstDefine_Config3.enuMyTableFullSize Then
			ByteSize = LoadByteData(vData, ByteCount) 'Byte 0
			ByteSize = LoadByteData(vData, ByteCount) 'Byte 1
			' The size read from byte 1 is the end of the checked range, mirroring the 6 the
			' writer passes.
			If CheckCRCSum(vData, 1, ByteSize) Then
				DataVersion = LoadByteData(vData, ByteCount) 'Byte 2
				If DataVersion = ConstDefine_Config3.enuMyTableVersion Then
					' All four values are assigned together only after both checks pass, so a
					' rejected table never leaves a mix of old and new values.
					mUnitUserOption = LoadByteData(vData, ByteCount) 'Byte 3
					UserSpeedMute = LoadByteData(vData, ByteCount) 'Byte 4
					AlarmSpeedOverride = LoadByteData(vData, ByteCount) 'Byte 5
					SpeedLimitOverride = LoadByteData(vData, ByteCount) 'Byte 6
				Else
					ShowAbnormalMessage(ConstDefine_Config3.enuTableAbnormalMessageNo_TableVersion)
				End If
			Else
				ShowAbnormalMessage(ConstDefine_Config3.enuTableAbnormalMessageNo_TableSum)
			End If
		Else
			ShowAbnormalMessage(ConstDefine_Config3.enuTableAbnormalMessageNo_Size)
		End If
	End Sub
	Private Sub ShowAbnormalMessage(ByVal vAbnormalNo As Integer)
		' Shown with a plain OK box, unlike the critical-style CFG2 message.
		MsgBox("Unit CFG3 Table abnormal : " & vAbnormalNo, MsgBoxStyle.OkOnly)
	End Sub
	
	Private Sub Class_Initialize_Renamed()
		' A new object starts from SetDefaultValue, so these defaults remain whenever a later
		' table is rejected.
		SetDefaultValue()
	End Sub
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
End Class
