''' <summary>
''' Holds one download block: a target address, 0 by default, and its bytes. The DownLoadData setter
''' copies the given array into a new one, so the caller may reuse or drop its own array. The getter
''' returns the stored array itself, so edits made through it change the block.
''' </summary>
Friend Class clsDownloadUnit

    Private mData() As Byte
    Private mAddress As Integer

    Private Sub Class_Initialize_Renamed()

        mAddress = 0

    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()

        mData = Nothing

    End Sub

    Protected Overrides Sub Finalize()

        Class_Terminate_Renamed()

        MyBase.Finalize()
    End Sub

    Property Address() As Integer
        Get
            Address = mAddress
        End Get
        Set(ByVal Value As Integer)
            mAddress = Value
        End Set
    End Property

    Property DownLoadData() As Byte()
        Get
            DownLoadData = mData
        End Get
        Set(ByVal Value As Byte())
            ReDim mData(ByteArrayLength(Value) - 1)
            Array.Copy(Value, LBound(Value), mData, LBound(mData), ByteArrayLength(mData))
        End Set
    End Property

End Class
