''' <summary>
''' Holds one unit's configuration: a license date, a first and a last license date, a second last
''' date, an automatic speed limit and a byte of bit flags. The constructor sets defaults from the
''' current time. The _New and _Old members turn these values into byte tables and back; each date
''' becomes a 4-byte (_New) or 5-byte (_Old) group whose last byte is the GetIntelTableSum of the
''' converted date. Whole-table reads check their length and each date's checksum, and show a
''' numbered message box when a check fails.
''' </summary>
Friend Class clsUnitConfig1
    
    Private mLicenseDate As Date
    Private mFirstLicenseDate As Date
    Private mLastLicenseDate As Date
    ''' <summary>
    ''' Written and read only through the whole-table MyByteArray members; no property exposes it.
    ''' </summary>
    Private mLastLicenseDate_2 As Date
    Private mAutoSpeedLimit As Byte
    ''' <summary>
    ''' Bit flags; bit 1 backs AutoPlayAlarmNo. The whole byte is written and read in the full
    ''' table, so the other bits are kept across a round trip.
    ''' </summary>
    Private mUnitRealOperationBuffer As Byte
    
    Private Sub Class_Initialize_Renamed()
        
        Dim CurrentDate As Date = Now
        ' The default license date is 18 months from now. DateAdd moves the day back when the
        ' target month is shorter, so the last day of a 31-day month lands on the last day of a
        ' shorter target month.
        Me.LicenseDate = DateAdd(DateInterval.Month, 18, CurrentDate)
        Me.FirstLicenseDate = CurrentDate
        Me.LastLicenseDate = CurrentDate
        mLastLicenseDate_2 = CurrentDate
        Me.AutoSpeedLimit = 40
        
        ' Clears bit 1, which the new buffer already holds as 0.
        Me.AutoPlayAlarmNo = False
        
    End Sub
    
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    
    Public Property LicenseDate() As Date
        Get
            LicenseDate = mLicenseDate
        End Get
        Set(ByVal Value As Date)
            mLicenseDate = Value
        End Set
    End Property
    
    Public Property FirstLicenseDate() As Date
        Get
            FirstLicenseDate = mFirstLicenseDate
        End Get
        Set(ByVal Value As Date)
            mFirstLicenseDate = Value
        End Set
    End Property
    
    Public Property LastLicenseDate() As Date
        Get
            LastLicenseDate = mLastLicenseDate
        End Get
        Set(ByVal Value As Date)
            mLastLicenseDate = Value
        End Set
    End Property
    
    Public Property AutoSpeedLimit() As Byte
        Get
            AutoSpeedLimit = mAutoSpeedLimit
        End Get
        Set(ByVal Value As Byte)
            mAutoSpeedLimit = Value
        End Set
    End Property
    
    Public Property AutoPlayAlarmNo() As Boolean
        Get
            ' Bit 1 of the flag byte, read through GetBitField and written through SetBitField.
            AutoPlayAlarmNo = mduGlobalModule.GetBitField(mUnitRealOperationBuffer, 1)
        End Get
        Set(ByVal Value As Boolean)
            mUnitRealOperationBuffer = mduGlobalModule.SetBitField(mUnitRealOperationBuffer, Value, 1)
        End Set
    End Property
    
    ' ############ Individual Get/Set of resource byte array ##############
    
    Public Property LicenseDateByteArray_New() As Byte()
        Get
            Dim vByteArray As Byte()
            
            ' Returns only the 4-byte group for LicenseDate, with its sum byte.
            vByteArray = PrepareLicenseDateArray_New(Me.LicenseDate)
            LicenseDateByteArray_New = vByteArray
        End Get
        Set(ByVal Value As Byte())
            
            Dim vTemp As Integer
            
            vTemp = 0
            ' Reads from offset 0 and discards the advanced pointer. A bad checksum sets
            ' mLicenseDate to a fixed fallback date; a good checksum with a year of 2000 or
            ' earlier leaves it unchanged.
            Me.FillLicenseDateFromByteArray_New(Value, Me.mLicenseDate, vTemp)
            
        End Set
    End Property
    
    Public Property LicenseDateByteArray_Old() As Byte()
        Get
            Dim vByteArray As Byte()
            
            vByteArray = PrepareLicenseDateArray_Old(Me.LicenseDate)
            LicenseDateByteArray_Old = vByteArray
        End Get
        Set(ByVal Value As Byte())
            
            Dim vTemp As Integer
            
            vTemp = 0
            ' Same as the _New setter, but reads a 5-byte group.
            Me.FillLicenseDateFromByteArray_Old(Value, Me.mLicenseDate, vTemp)
            
        End Set
    End Property
    
    Public Property MyByteArray_New() As Byte()
        Get
            ' Round-trips the whole table: size byte, security table, four date groups, speed
            ' limit and flag byte.
            MyByteArray_New = GetMyByteArray_New()
        End Get
        Set(ByVal Value As Byte())
            SetMyByteArray_New(Value)
        End Set
    End Property
    
    Public Property MyByteArray_Old() As Byte()
        Get
            MyByteArray_Old = GetMyByteArray_Old()
        End Get
        Set(ByVal Value As Byte())
            SetMyByteArray_Old(Value)
        End Set
    End Property
    
    ' ################## Configurable Property ##################
    
    Public Property AllLicenseDateByteArray_New() As Byte()
        Get
            Dim vByteArray As Byte()
            Dim vByteBuffer As Byte()
            
            ' Twelve bytes: three 4-byte groups at offsets 0, 4 and 8. mLastLicenseDate_2 is not
            ' part of this array.
            ReDim vByteArray(11)
            
            vByteBuffer = PrepareLicenseDateArray_New(Me.LicenseDate)
            Array.Copy(vByteBuffer, 0, vByteArray, 0, mduGlobalModule.ByteArrayLength(vByteBuffer))
            
            vByteBuffer = PrepareLicenseDateArray_New(Me.FirstLicenseDate)
            Array.Copy(vByteBuffer, 0, vByteArray, 4, mduGlobalModule.ByteArrayLength(vByteBuffer))
            
            vByteBuffer = PrepareLicenseDateArray_New(Me.LastLicenseDate)
            Array.Copy(vByteBuffer, 0, vByteArray, 8, mduGlobalModule.ByteArrayLength(vByteBuffer))
            
            AllLicenseDateByteArray_New = vByteArray
        End Get
        Set(ByVal Value As Byte())
            
            Dim vDataPointer As Integer
            Dim vDataLen As Integer
            
            vDataPointer = 0
            vDataLen = mduGlobalModule.ByteArrayLength(Value)
            ' Shorter input is ignored without a message. LastLicenseDate is a property passed
            ' ByRef, so VB copies it in and writes the result back through its setter after the
            ' call.
            If vDataLen >= 12 Then
                Me.FillLicenseDateFromByteArray_New(Value, Me.mLicenseDate, vDataPointer)
                Me.FillLicenseDateFromByteArray_New(Value, Me.mFirstLicenseDate, vDataPointer)
                Me.FillLicenseDateFromByteArray_New(Value, Me.LastLicenseDate, vDataPointer)
                
            End If
        End Set
    End Property
    
    Public Property AllLicenseDateByteArray_Old() As Byte()
        Get
            Dim vByteArray As Byte()
            Dim vByteBuffer As Byte()
            
            ' Fifteen bytes: three 5-byte groups at offsets 0, 5 and 10.
            ReDim vByteArray(14)
            vByteBuffer = PrepareLicenseDateArray_Old(Me.LicenseDate)
            Array.Copy(vByteBuffer, 0, vByteArray, 0, mduGlobalModule.ByteArrayLength(vByteBuffer))
            
            vByteBuffer = PrepareLicenseDateArray_Old(Me.FirstLicenseDate)
            Array.Copy(vByteBuffer, 0, vByteArray, 5, mduGlobalModule.ByteArrayLength(vByteBuffer))
            
            vByteBuffer = PrepareLicenseDateArray_Old(Me.LastLicenseDate)
            Array.Copy(vByteBuffer, 0, vByteArray, 10, mduGlobalModule.ByteArrayLength(vByteBuffer))
            
            AllLicenseDateByteArray_Old = vByteArray
        End Get
        Set(ByVal Value As Byte())
            
            Dim vDataPointer As Integer
            Dim vDataLen As Integer
            
            vDataPointer = 0
            vDataLen = mduGlobalModule.ByteArrayLength(Value)
            ' Needs at least 15 bytes; shorter input leaves all three dates as they were.
            If vDataLen >= 15 Then
                Me.FillLicenseDateFromByteArray_Old(Value, Me.mLicenseDate, vDataPointer)
                Me.FillLicenseDateFromByteArray_Old(Value, Me.mFirstLicenseDate, vDataPointer)
                Me.FillLicenseDateFromByteArray_Old(Value, Me.LastLicenseDate, vDataPointer)
            End If
        End Set
        
    End Property
    
    Private Function PrepareLicenseDateArray_New(ByVal vDate As Date) As Byte()
        
        Dim vByteArray As Byte()
        Dim vSum As Byte
        
        vByteArray = mduConfigGlobal.LicenseDateToByteArray_New(vDate)
        ' The sum is computed before the resize, so it covers only the bytes returned by the
        ' converter.
        vSum = GetIntelTableSum(vByteArray, -1)
        ' ReDim Preserve (3) makes four elements; the last one is then set to the sum.
        ReDim Preserve vByteArray(3)
        vByteArray(vByteArray.GetUpperBound(0)) = vSum
        PrepareLicenseDateArray_New = vByteArray
        
    End Function
    
    Private Function PrepareLicenseDateArray_Old(ByVal vDate As Date) As Byte()
        
        Dim vByteArray As Byte()
        Dim vSum As Byte
        
        vByteArray = mduConfigGlobal.LicenseDateToByteArray_Old(vDate)
        vSum = GetIntelTableSum(vByteArray, -1)
        ' Five elements; the last one holds the sum.
        ReDim Preserve vByteArray(4)
        vByteArray(vByteArray.GetUpperBound(0)) = vSum
        PrepareLicenseDateArray_Old = vByteArray
        
    End Function
    
    ' ############ Get/Set of resource byte array ##############
    
    Private Function GetMyByteArray_New() As Byte()
        
        Dim vByteArray As Byte()
        Dim vByteBuffer As Byte()
        Dim vDataPointer As Integer
        
        ' A 65-byte buffer. Any bytes after the written fields stay zero.
        ReDim vByteArray(64)
        vDataPointer = 0
        ' The first byte is the table size constant, followed by the configured security table.
        vDataPointer = FillByteData(vByteArray, mduConfigGlobal.ConstDefine_Config1.enuMyTableFullSize, vDataPointer)
        vDataPointer = FillNBytesData(vByteArray, mduConfigGlobal.mUnitConfigBase.SecurityTable, vDataPointer)
        '' --- Structure 1 ---
        vByteBuffer = PrepareLicenseDateArray_New(Me.LicenseDate)
        vDataPointer = FillNBytesData(vByteArray, vByteBuffer, vDataPointer)
        vByteBuffer = PrepareLicenseDateArray_New(Me.FirstLicenseDate)
        vDataPointer = FillNBytesData(vByteArray, vByteBuffer, vDataPointer)
        vByteBuffer = PrepareLicenseDateArray_New(Me.LastLicenseDate)
        vDataPointer = FillNBytesData(vByteArray, vByteBuffer, vDataPointer)
        vByteBuffer = PrepareLicenseDateArray_New(Me.mLastLicenseDate_2)
        vDataPointer = FillNBytesData(vByteArray, vByteBuffer, vDataPointer)
        
        '' --- Structure 2 ---
        FillByteData(vByteArray, Me.AutoSpeedLimit, vDataPointer)
        FillByteData(vByteArray, Me.mUnitRealOperationBuffer, vDataPointer)
        
        GetMyByteArray_New = vByteArray
        
    End Function
    
    Private Function GetMyByteArray_Old() As Byte()
        
        Dim vByteArray As Byte()
        Dim vByteBuffer As Byte()
        Dim vDataPointer As Integer
        
        ' Same layout as GetMyByteArray_New, but with 5-byte date groups.
        ReDim vByteArray(64)
        vDataPointer = 0
        vDataPointer = FillByteData(vByteArray, mduConfigGlobal.ConstDefine_Config1.enuMyTableFullSize, vDataPointer)
        vDataPointer = FillNBytesData(vByteArray, mduConfigGlobal.mUnitConfigBase.SecurityTable, vDataPointer)
        '' --- Structure 1 ---
        vByteBuffer = PrepareLicenseDateArray_Old(Me.LicenseDate)
        vDataPointer = FillNBytesData(vByteArray, vByteBuffer, vDataPointer)
        vByteBuffer = PrepareLicenseDateArray_Old(Me.FirstLicenseDate)
        vDataPointer = FillNBytesData(vByteArray, vByteBuffer, vDataPointer)
        vByteBuffer = PrepareLicenseDateArray_Old(Me.LastLicenseDate)
        vDataPointer = FillNBytesData(vByteArray, vByteBuffer, vDataPointer)
        vByteBuffer = PrepareLicenseDateArray_Old(Me.mLastLicenseDate_2)
        vDataPointer = FillNBytesData(vByteArray, vByteBuffer, vDataPointer)
        '' --- Structure 2 ---
        FillByteData(vByteArray, Me.AutoSpeedLimit, vDataPointer)
        FillByteData(vByteArray, Me.mUnitRealOperationBuffer, vDataPointer)
        
        GetMyByteArray_Old = vByteArray
        
    End Function
    
    Private Sub SetMyByteArray_New(ByRef vData As Byte())
        
        Dim vByteArray As Byte()
        Dim vDataPointer As Integer
        Dim vReturnValue As Boolean
        
        vDataPointer = 0
        ' The length from ByteArrayLength must be at least 33; shorter input changes nothing and
        ' shows message 1.
        If (mduGlobalModule.ByteArrayLength(vData) + 1) >= 34 Then
            ' Skips the size byte and then the security table bytes, measured by the configured
            ' table's length, so the pointer lands on the first date group.
            Call mduGlobalModule.LoadByteData(vData, vDataPointer)
            vByteArray = mduGlobalModule.LoadNBytesData(vData, mduGlobalModule.ByteArrayLength(mduConfigGlobal.mUnitConfigBase.SecurityTable), vDataPointer)
            '' --- Structure 1 ---
            vReturnValue = FillLicenseDateFromByteArray_New(vData, Me.mLicenseDate, vDataPointer)
            ' The And operator evaluates both sides, so all four groups are always read and the
            ' pointer moves past them even after an earlier failure.
            vReturnValue = vReturnValue And FillLicenseDateFromByteArray_New(vData, Me.mFirstLicenseDate, vDataPointer)
            vReturnValue = vReturnValue And FillLicenseDateFromByteArray_New(vData, Me.LastLicenseDate, vDataPointer)
            vReturnValue = vReturnValue And FillLicenseDateFromByteArray_New(vData, Me.mLastLicenseDate_2, vDataPointer)
            ' Message 2 is shown if any date group fails, but loading goes on and the speed limit
            ' and flag byte are still taken.
            If vReturnValue = False Then
                Call ShowAbnormalMessage(2)
            End If
            '' --- Structure 2 ---
            Me.AutoSpeedLimit = mduGlobalModule.LoadByteData(vData, vDataPointer)
            Me.mUnitRealOperationBuffer = mduGlobalModule.LoadByteData(vData, vDataPointer)
        Else
            Call ShowAbnormalMessage(1)
        End If
        
    End Sub
    
    Private Sub SetMyByteArray_Old(ByRef vData As Byte())
        
        Dim vByteArray As Byte()
        Dim vDataPointer As Integer
        Dim vReturnValue As Boolean
        
        vDataPointer = 0
        ' Needs at least 37 bytes, because each date group is one byte longer than in the _New
        ' layout.
        If (mduGlobalModule.ByteArrayLength(vData) + 1) >= 38 Then
            Call mduGlobalModule.LoadByteData(vData, vDataPointer)
            vByteArray = mduGlobalModule.LoadNBytesData(vData, mduGlobalModule.ByteArrayLength(mduConfigGlobal.mUnitConfigBase.SecurityTable), vDataPointer)
            '' --- Structure 1 ---
            vReturnValue = FillLicenseDateFromByteArray_Old(vData, Me.mLicenseDate, vDataPointer)
            vReturnValue = vReturnValue And FillLicenseDateFromByteArray_Old(vData, Me.mFirstLicenseDate, vDataPointer)
            vReturnValue = vReturnValue And FillLicenseDateFromByteArray_Old(vData, Me.LastLicenseDate, vDataPointer)
            vReturnValue = vReturnValue And FillLicenseDateFromByteArray_Old(vData, Me.mLastLicenseDate_2, vDataPointer)
            If vReturnValue = False Then
                Call ShowAbnormalMessage(2)
            End If
            '' --- Structure 2 ---
            Me.AutoSpeedLimit = mduGlobalModule.LoadByteData(vData, vDataPointer)
            Me.mUnitRealOperationBuffer = mduGlobalModule.LoadByteData(vData, vDataPointer)
        Else
            Call ShowAbnormalMessage(1)
        End If
        
    End Sub
    
    ' ############# struct 1 ###############
    
    Private Function FillLicenseDateFromByteArray_New(ByRef vByteData As Byte(), ByRef vDate As Date, ByRef vDataPointer As Integer) As Boolean
        Dim vByteArray As Byte()
        Dim vUserDate As Date
        Dim vReturnValue As Boolean = False
        
        ' Reads four bytes and moves the pointer past them. A good checksum with a year after 2000
        ' stores the date and returns True. A good checksum with an earlier year leaves vDate as
        ' it was. A bad checksum sets vDate to a fixed fallback date. Both failure cases return
        ' False.
        vByteArray = mduGlobalModule.LoadNBytesData(vByteData, 4, vDataPointer)
        If mduGlobalModule.CheckIntelTableSum(vByteArray, -1) = True Then
            vUserDate = mduConfigGlobal.ByteArrayToLicenseDate_New(vByteArray)
            ' The year 2000 itself is rejected, because the test is strictly greater.
            If Year(vUserDate) > 2000 Then
                vDate = vUserDate
                vReturnValue = True
            End If
        Else
            vDate = "2005/01/01"
        End If
        FillLicenseDateFromByteArray_New = vReturnValue
    End Function
    
    Private Function FillLicenseDateFromByteArray_Old(ByRef vByteData As Byte(), ByRef vDate As Date, ByRef vDataPointer As Integer) As Boolean
        Dim vByteArray As Byte()
        Dim vUserDate As Date
        Dim vReturnValue As Boolean = False
        
        ' Same rules as the _New version, but over a 5-byte group.
        vByteArray = mduGlobalModule.LoadNBytesData(vByteData, 5, vDataPointer)
        If mduGlobalModule.CheckIntelTableSum(vByteArray, -1) = True Then
            vUserDate = mduConfigGlobal.ByteArrayToLicenseDate_Old(vByteArray)
            If Year(vUserDate) > 2000 Then
                vDate = vUserDate
                vReturnValue = True
            End If
        Else
            vDate = "2005/01/01"
            
        End If
        FillLicenseDateFromByteArray_Old = vReturnValue
    End Function
    
    Private Sub ShowAbnormalMessage(ByVal vAbnormalNo As Integer)
        ' A modal message box. Callers pass 1 for input that is too short and 2 when a date group
        ' fails.
        MsgBox("Unit CFG1 Table abnormal : " & vAbnormalNo)
    End Sub
    
End Class
