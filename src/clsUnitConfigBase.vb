Option Strict Off
Option Explicit On

''' <summary>
''' Creates fresh random tables for each instance; the read-only properties hand them out.
''' </summary>
Friend Class clsUnitConfigBase
	Private mbytRandomInex As Byte
	Private mbytForceNullBytes(gcForceNullDataSize - 1) As Byte
	Private mbytRandomBytes(gcFrameHeadRandomTableSize - 1) As Byte
	Private mLinkSecurityCodeTable(gcSecurityTableSize - 1) As Byte
	Private mszUnitProgramVersion As String
	Private mCurrUnitMapVersion As String
	
	''' <summary>
	''' Returns the array field itself, not a copy, so writing into the result changes this object's
	''' table; the same holds for ForceNullBytes and RandomBytes.
	''' </summary>
	Public ReadOnly Property SecurityTable() As Byte()
		Get
			SecurityTable = mLinkSecurityCodeTable
		End Get
	End Property
	Public ReadOnly Property ForceNullBytes() As Byte()
		Get
			ForceNullBytes = mbytForceNullBytes
		End Get
	End Property
	Public ReadOnly Property RandomBytes() As Byte()
		Get
			RandomBytes = mbytRandomBytes
		End Get
	End Property
	
	Public Property RandomInex() As Byte
		Get
			RandomInex = mbytRandomInex
		End Get
		Set(ByVal Value As Byte)
			mbytRandomInex = Value
		End Set
	End Property
	
	Public Property UnitProgramVersion() As String
		Get
			UnitProgramVersion = mszUnitProgramVersion
		End Get
		Set(ByVal Value As String)
			mszUnitProgramVersion = Value
		End Set
	End Property
	
	Public Property UnitMapVersion() As String
		Get
			UnitMapVersion = mCurrUnitMapVersion
		End Get
		Set(ByVal Value As String)
			mCurrUnitMapVersion = Value
		End Set
	End Property
	
	Public Sub New()
		Dim MyRandom As New clsRandom
		Dim TempCRCData As stCRC16
		MyRandom.NextBytes(mbytRandomBytes)
		MyRandom.NextBytes(mLinkSecurityCodeTable)
		' After the random fill, the table's last two bytes are replaced with a checksum of its
		' leading bytes, high byte first.
		TempCRCData = mduGlobalModule.GetCRCSum(mLinkSecurityCodeTable, 0, ByteArrayLength(mLinkSecurityCodeTable) - 2)
		mLinkSecurityCodeTable(mLinkSecurityCodeTable.GetUpperBound(0) - 1) = TempCRCData.mCRCSum16Hi
		mLinkSecurityCodeTable(mLinkSecurityCodeTable.GetUpperBound(0)) = TempCRCData.mCRCSum16Low
		MyRandom.NextBytes(mbytForceNullBytes)
		' The start index is drawn from MyRandom with the head table size as the upper bound;
		' RandomInex can later overwrite it.
		mbytRandomInex = MyRandom.Next(0, gcFrameHeadRandomTableSize)
	End Sub
End Class
