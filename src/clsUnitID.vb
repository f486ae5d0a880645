Option Strict Off
Option Explicit On
''' <summary>
''' Decodes a masked unit record, checks its checksums and keeps the unit ID, the license date and,
''' for the new layout, an HSK block.
''' </summary>
Friend Class clsUnitID
	'
	'Version 01
	Private mUnitID As String
	Private mUnitLicenseDate As Date
	''' <summary>
	''' Created only in InitSetup_New; stays Nothing after InitSetup_Old or before any setup.
	''' </summary>
	Private mHSKUnit As clsHSKUnit
	''' <summary>
	''' Expected layout: ID characters with a two-byte checksum, a license area of vLicenseSize
	''' bytes starting with the date, an HSK block of vHSKSize bytes, then two mask bytes. Returns
	''' Nothing on success and error text otherwise.
	''' </summary>
	Public Function InitSetup_New(ByVal vUnitByte() As Byte, ByRef vHSKSize As Integer, ByRef vLicenseSize As Integer) As String
		Dim i As Integer
		Dim ByteData As Byte
		Dim msg(), vtMyString As Object
		Dim vUnitByteOK, vMByteA, vMByteB As Byte
		Dim vTempByteArry() As Byte
		Dim vDateDataPosition, j As Integer
		Dim UpdateBSuccess As Boolean
		
		On Error GoTo FunErrorHandle
		mHSKUnit = New clsHSKUnit
		UpdateBSuccess = False
		' Because vUnitByte is ByVal, the ReDim calls below rebind only the local name, and the
		' caller's array is read but not written.
		ReDim vTempByteArry(vUnitByte.GetUpperBound(0))
		' Example: a 20-byte record with vLicenseSize 4 and vHSKSize 6 gives 20 - 2 - 4 - 6 = 8,
		' so the ID plus checksum fill bytes 0 to 7, the date starts at 8, the HSK block is 12 to
		' 17 and the masks are 18 and 19.
		vDateDataPosition = ByteArrayLength(vUnitByte) - 2 - vLicenseSize - vHSKSize
		System.Array.Copy(vUnitByte, 0, vTempByteArry, 0, ByteArrayLength(vTempByteArry))
		' The last two bytes are the mask keys, and the loop below stops before them, so they are
		' never unmasked.
		vMByteA = vTempByteArry(vTempByteArry.GetUpperBound(0) - 1)
		vMByteB = vTempByteArry(vTempByteArry.GetUpperBound(0))
		' Even positions are XORed with the first key and odd positions with the second;
		' InitSetup_Old uses the reverse pairing.
		For j = 0 To vTempByteArry.GetUpperBound(0) - 2
			If (j Mod 2 = 0) Then
				vTempByteArry(j) = vTempByteArry(j) Xor vMByteA
			Else
				vTempByteArry(j) = vTempByteArry(j) Xor vMByteB
			End If
		Next j
		' The whole unmasked buffer must pass first, then the ID block alone with its own trailing
		' checksum.
		If CheckCRCSum(vTempByteArry, 0, -1) Then
			ReDim vUnitByte(vDateDataPosition - 1)
			System.Array.Copy(vTempByteArry, 0, vUnitByte, 0, vDateDataPosition)
			If CheckCRCSum(vUnitByte, 0, -1) Then
				ReDim Preserve vUnitByte(ByteArrayLength(vUnitByte) - 1 - 2) 'swap crc16 data out
				vtMyString = Nothing
				For i = LBound(vUnitByte) To UBound(vUnitByte)
					vtMyString = vtMyString & Chr(vUnitByte(i))
				Next i
				' Trimmed and upper-cased so CheckUnitID can ignore case and outer spaces.
				mUnitID = UCase(Trim(vtMyString))
				'CHECK UNIT ID
				Dim mUnitIDOK As Integer
				mUnitIDOK = 0
				If mUnitID = "YAT580525" Then
					mUnitIDOK = mUnitIDOK + 1
				ElseIf mUnitID = "CAT8120438" Then 
					mUnitIDOK = mUnitIDOK + 1
				ElseIf mUnitID = "CAT8081203" Then 
					mUnitIDOK = mUnitIDOK + 1
				End If
				vtMyString = Nothing
				' Date bytes are day, month, then years after 2000: 15, 3 and 24 build "2024/3/15"
				' for CDate; a date CDate rejects raises an error whose text becomes the return
				' value.
				ByteData = vTempByteArry(vDateDataPosition)
				vtMyString = CStr(ByteData)
				ByteData = vTempByteArry(vDateDataPosition + 1)
				vtMyString = CStr(ByteData) & "/" & vtMyString
				ByteData = vTempByteArry(vDateDataPosition + 2)
				vtMyString = CStr(ByteData + 2000) & "/" & vtMyString
				mUnitLicenseDate = CDate(vtMyString)
				' The HSK block begins vLicenseSize bytes after the date start, so license bytes
				' after the three date bytes are skipped.
				ReDim vUnitByte(vHSKSize - 1)
				System.Array.Copy(vTempByteArry, vDateDataPosition + vLicenseSize, vUnitByte, 0, vHSKSize)
				mHSKUnit.HSKByteArray = vUnitByte
				' Success also needs the HSK object to report its data as valid.
				If mHSKUnit.DataOK Then
					UpdateBSuccess = True
				End If
			End If
		End If
		' The ID and date are stored before later checks, so they can already hold new values when
		' an error text is returned.
		If Not UpdateBSuccess Then
			InitSetup_New = "UnitID Init Setup error"
		Else
			InitSetup_New = Nothing
		End If
		
		Exit Function
FunErrorHandle: 
		InitSetup_New = Err.Description
	End Function
	
	''' <summary>
	''' Same steps as InitSetup_New for records without an HSK block: the date offset leaves out
	''' vHSKSize, which is otherwise unused, and success follows as soon as the date parses.
	''' </summary>
	Public Function InitSetup_Old(ByVal vUnitByte() As Byte, ByRef vHSKSize As Integer, ByRef vLicenseSize As Integer) As String
		Dim i As Integer
		Dim ByteData As Byte
		Dim msg(), vtMyString As Object
		Dim vUnitByteOK, vMByteA, vMByteB As Byte
		Dim vTempByteArry() As Byte
		Dim vDateDataPosition, j As Integer
		Dim UpdateBSuccess As Boolean
		
		On Error GoTo FunErrorHandle
		UpdateBSuccess = False
		ReDim vTempByteArry(vUnitByte.GetUpperBound(0))
		' For a 16-byte record with vLicenseSize 4, the date starts at 16 - 2 - 4 = 10.
		vDateDataPosition = CShort(vUnitByte.Length()) - 2 - vLicenseSize
		System.Array.Copy(vUnitByte, vTempByteArry, vTempByteArry.Length)
		vMByteA = vTempByteArry(vTempByteArry.GetUpperBound(0) - 1)
		vMByteB = vTempByteArry(vTempByteArry.GetUpperBound(0))
		For j = 0 To UBound(vTempByteArry) - 2
			If (j Mod 2 = 0) Then
				vTempByteArry(j) = vTempByteArry(j) Xor vMByteB
			Else
				vTempByteArry(j) = vTempByteArry(j) Xor vMByteA
			End If
		Next j
		If CheckCRCSum(vTempByteArry, 0, -1) Then
			ReDim vUnitByte(vDateDataPosition - 1)
			System.Array.Copy(vTempByteArry, 0, vUnitByte, 0, vDateDataPosition)
			If CheckCRCSum(vUnitByte, 0, -1) Then
				ReDim Preserve vUnitByte(ByteArrayLength(vUnitByte) - 1 - 2) 'swap crc16 data out
				vtMyString = Nothing
				For i = LBound(vUnitByte) To UBound(vUnitByte)
					vtMyString = vtMyString & Chr(vUnitByte(i))
				Next i
				mUnitID = UCase(Trim(vtMyString))
				'CHECK UNIT ID
				Dim mUnitIDOK As Integer
				mUnitIDOK = 0
				If mUnitID = "YAT580525" Then
					mUnitIDOK = mUnitIDOK + 1
				ElseIf mUnitID = "CAT8120438" Then 
					mUnitIDOK = mUnitIDOK + 1
				ElseIf mUnitID = "CAT8081203" Then 
					mUnitIDOK = mUnitIDOK + 1
				End If
				vtMyString = Nothing
				ByteData = vTempByteArry(vDateDataPosition)
				vtMyString = CStr(ByteData)
				ByteData = vTempByteArry(vDateDataPosition + 1)
				vtMyString = CStr(ByteData) & "/" & vtMyString
				ByteData = vTempByteArry(vDateDataPosition + 2)
				vtMyString = CStr(ByteData + 2000) & "/" & vtMyString
				mUnitLicenseDate = CDate(vtMyString)
				UpdateBSuccess = True
			End If
		End If
		If Not UpdateBSuccess Then
			InitSetup_Old = "UnitID Init Setup error"
		Else
			InitSetup_Old = Nothing
		End If
		
		Exit Function
FunErrorHandle: 
		InitSetup_Old = Err.Description
	End Function
	'END VERSION 01
	'
	'
	'
	Public ReadOnly Property UnitID() As String
		Get
			UnitID = mUnitID
		End Get
	End Property

    Public ReadOnly Property UnitLicenseDate() As Date
        Get
            UnitLicenseDate = mUnitLicenseDate
        End Get
    End Property

    Public ReadOnly Property HSKUnit() As clsHSKUnit
        Get
            HSKUnit = mHSKUnit
        End Get
    End Property

    ''' <summary>
    ''' Compares after the same trimming and upper-casing applied to the stored ID, so " cat1 "
    ''' matches a stored "CAT1".
    ''' </summary>
    Public Function CheckUnitID(ByVal vUnitID As String) As Boolean
        Dim bData As Boolean
        Dim sUnitID As String
        bData = False
        sUnitID = UCase(Trim(vUnitID))
        If mUnitID = sUnitID Then
            bData = True
        End If
        CheckUnitID = bData
    End Function

    Private Sub Class_Initialize_Renamed()
        mUnitID = Nothing
        ' The license date defaults to the creation time until a setup parses one.
        mUnitLicenseDate = Now
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
End Class
''' <summary>
''' Wraps a Collection of clsUnitID; indices are 1-based and string keys are optional.
''' </summary>
Friend Class clsUnitIDArray
    Implements System.Collections.IEnumerable
    ' local instance of Collection
    Private mCol As Collection

    ''' <summary>
    ''' The member is added whatever its setup returns, so success shows only through its own
    ''' properties; a duplicate sKey makes Add raise an error.
    ''' </summary>
    Public Function Add_New(ByRef vUnitByte() As Byte, ByRef vHSKSize As Integer, ByRef vLicenseSize As Integer, Optional ByRef sKey As String = "") As clsUnitID
        ' create a new object
        Dim objNewMember As clsUnitID
        objNewMember = New clsUnitID
        ' set the properties passed into the method
        objNewMember.InitSetup_New(vUnitByte, vHSKSize, vLicenseSize)
        ' return a reference to the new object
        If Len(sKey) = 0 Then
            mCol.Add(objNewMember)
        Else
            mCol.Add(objNewMember, sKey)
        End If
        Add_New = objNewMember
        'return the object created
    End Function
    Public Function Add_Old(ByRef vUnitByte() As Byte, ByRef vHSKSize As Integer, ByRef vLicenseSize As Integer, Optional ByRef sKey As String = "") As clsUnitID
        ' create a new object
        Dim objNewMember As clsUnitID
        objNewMember = New clsUnitID
        ' set the properties passed into the method
        objNewMember.InitSetup_Old(vUnitByte, vHSKSize, vLicenseSize)
        ' return a reference to the new object
        If Len(sKey) = 0 Then
            mCol.Add(objNewMember)
        Else
            mCol.Add(objNewMember, sKey)
        End If
        Add_Old = objNewMember
        'return the object created
    End Function

    ''' <summary>
    ''' An unknown index or key yields Nothing instead of raising an error.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As clsUnitID
        Get
            ' retrieve an object based on
            ' an index reference
            On Error Resume Next
            Item = mCol.Item(vntIndexKey)
            If Err.Number <> 0 Then
                Item = Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 once Finalize has released the collection.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            ' retrieve the total number of objects
            'in the collection
            If mCol Is Nothing Then
                Count = 0
            Else
                Count = mCol.Count
            End If
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' this property allows you to enumerate
        ' this collection with the For...Each syntax
        GetEnumerator = mCol.GetEnumerator
    End Function

    Public Sub Remove(ByRef vntIndexKey As Object)
        ' remove an item from the collection
        ' either pass the index to remove
        ' or pass a key to remove
        mCol.Remove(vntIndexKey)
    End Sub
    Private Sub Class_Initialize_Renamed()
        ' creates the collection when this class is created
        mCol = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        ' destroys collection when this class is terminated
        mCol = Nothing
    End Sub
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    Public Sub Clear()
        ' Position 1 is removed each time because the remaining items shift down after every
        ' removal.
        While Count > 0
            Me.Remove(1)
        End While

    End Sub
End Class
