Option Strict Off
Option Explicit On

''' <summary>
''' Holds a unit ID and a system-option byte, and turns them into, or restores them from, a
''' checksummed byte table exposed as MyByteArray.
''' </summary>
Friend Class clsUnitConfig2
	Private mUnitID As String
	'=================================================
	'Version 02
	Private mUnitSystemOption As Byte
	'
	Public Property MyByteArray() As Byte()
		Get
			' Each read builds a new table from the current fields, so the result reflects any
			' changes made since the last read.
			MyByteArray = GetMyByteArray()
		End Get
		Set(ByVal Value As Byte())
			' Parsing replaces the fields only after every check passes; otherwise a numbered
			' message is shown and the old values stay.
			SetMyByteArray(Value)
		End Set
	End Property
	
	Public Property UnitID() As String
		Get
			UnitID = mUnitID
		End Get
		Set(ByVal Value As String)
			mUnitID = Value
		End Set
	End Property
	
	''' <summary>
	''' Reads and writes one bit of the same byte that UnitSystemOption exposes whole, so setting
	''' either one changes what the other returns.
	''' </summary>
	Public Property AutoPlayAlarmNo() As Boolean
		Get
			AutoPlayAlarmNo = GetBitField(mUnitSystemOption, ConstDefine_Config2.enuUnitSystemOption_AutoPlayAlarmNo)
		End Get
		Set(ByVal Value As Boolean)
			mUnitSystemOption = SetBitField(mUnitSystemOption, Value, ConstDefine_Config2.enuUnitSystemOption_AutoPlayAlarmNo)
		End Set
	End Property
	'Version 02 (end)
	'=================================================
	Public Property UnitSystemOption() As Byte
		Get
			UnitSystemOption = mUnitSystemOption
		End Get
		Set(ByVal Value As Byte)
			mUnitSystemOption = Value
		End Set
	End Property
	
	
	Private Function GetMyByteArray() As Byte()
		Dim msg(32) As Byte
		Dim ByteCount As Integer
		Dim UnitIDByteArray() As Byte
		Dim crc16 As stCRC16
		ByteCount = 0
		ByteCount = FillByteData(msg, ConstDefine_Config2.enuMyTableFullSize, ByteCount) 'Byte 0
		ByteCount = FillByteData(msg, ConstDefine_Config2.enuMyTableSize, ByteCount) 'Byte 1
		ByteCount = FillByteData(msg, ConstDefine_Config2.enuMyTableVersion, ByteCount) 'Byte 2
		
		' The ID is fixed to enuUnitIDSize before conversion and gets its own checksum in bytes 13
		' and 14, so the reader can validate it apart from the outer table.
		UnitIDByteArray = StringToBytes(StringFixSize(mUnitID, ConstDefine_Config2.enuUnitIDSize, True, False))
		ByteCount = FillNBytesData(msg, UnitIDByteArray, ByteCount) 'Byte 3 to 12
		crc16 = GetCRCSum(UnitIDByteArray, 0, -1)
		ByteCount = FillByteData(msg, crc16.mCRCSum16Hi, ByteCount) 'Byte 13
		ByteCount = FillByteData(msg, crc16.mCRCSum16Low, ByteCount) 'Byte 14
		ByteCount = FillByteData(msg, mUnitSystemOption, ByteCount) 'Byte 15
		
		' The outer checksum covers bytes 1 to 15 and is written to bytes 16 and 17; byte 0 lies
		' outside it.
		crc16 = GetCRCSum(msg, 1, 15)
		ByteCount = FillByteData(msg, crc16.mCRCSum16Hi, ByteCount)
		ByteCount = FillByteData(msg, crc16.mCRCSum16Low, ByteCount)
		GetMyByteArray = msg
	End Function
	Private Sub SetMyByteArray(ByRef vData() As Byte)
		Dim UnitIDByteArray() As Byte
		Dim i As Integer
		Dim ByteCount As Integer
		Dim ByteSize As Byte
		Dim DataVersion As Integer
		ByteCount = 0
		If ByteArrayLength(vData) + 1 >= ConstDefine_Config2.enuMyTableFullSize Then
			ByteSize = LoadByteData(vData, ByteCount) 'Byte 0
			ByteSize = LoadByteData(vData, ByteCount) 'Byte 1
			' The size read from byte 1 ends the checked range, in the place where the writer
			' passes 15.
			If CheckCRCSum(vData, 1, ByteSize) Then
				DataVersion = LoadByteData(vData, ByteCount) 'Byte 2
				If DataVersion = ConstDefine_Config2.enuMyTableVersion Then
					' Twelve bytes: the ten ID characters followed by their two checksum bytes.
					UnitIDByteArray = LoadNBytesData(vData, 12, ByteCount) 'Byte 3 to 14
					If CheckCRCSum(UnitIDByteArray, 0, -1) Then
						' Keeping indices 0 to 9 drops the checksum pair before the characters are
						' rebuilt.
						ReDim Preserve UnitIDByteArray(9) 'swap crc16 data out
						For i = 0 To UnitIDByteArray.GetUpperBound(0)
							' The first character overwrites any earlier ID rather than appending
							' to it.
							If i = 0 Then
								mUnitID = Chr(UnitIDByteArray(i))
							Else
								mUnitID = mUnitID & Chr(UnitIDByteArray(i))
							End If
						Next i
						mUnitSystemOption = LoadByteData(vData, ByteCount) 'Byte 15
					Else
						ShowAbnormalMessage(ConstDefine_Config2.enuTableAbnormalMessageNo_UnitIDSum1)
					End If
					
				Else
					ShowAbnormalMessage(ConstDefine_Config2.enuTableAbnormalMessageNo_TableVersion)
				End If
			Else
				ShowAbnormalMessage(ConstDefine_Config2.enuTableAbnormalMessageNo_TableSum)
			End If
		Else
			ShowAbnormalMessage(ConstDefine_Config2.enuTableAbnormalMessageNo_Size)
		End If
	End Sub
	Private Sub ShowAbnormalMessage(ByVal vAbnormalNo As Integer)
		MsgBox("Unit CFG2 Table abnormal : " & vAbnormalNo, MsgBoxStyle.Critical)
	End Sub
	
	Private Sub Class_Initialize_Renamed()
		UnitSystemOption = 0
		UnitID = Nothing
	End Sub
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
End Class
