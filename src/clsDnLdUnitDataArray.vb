''' <summary>
''' A 1-based wrapper over Collection. A duplicate key makes Collection.Add throw.
''' </summary>
Friend Class clsDnLdUnitDataArray
    Implements System.Collections.IEnumerable
    Private mCol As Collection

    Public Function Add(Optional ByRef sKey As String = "") As clsDownloadUnit
        ' create a new object
        Dim objNewMember As clsDownloadUnit
        objNewMember = New clsDownloadUnit

        If Len(sKey) = 0 Then
            mCol.Add(objNewMember)
        Else
            mCol.Add(objNewMember, sKey)
        End If

        ' return the object created
        Add = objNewMember

        objNewMember = Nothing
    End Function
    ''' <summary>
    ''' On Error Resume Next makes a bad index or key return Nothing instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vntIndexKey) As clsDownloadUnit
        Get
            On Error Resume Next
            Item = mCol(vntIndexKey)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            ' Guards against mCol having been cleared by Finalize.
            If mCol Is Nothing Then
                Count = 0
            Else
                Count = mCol.Count
            End If
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator _
        Implements System.Collections.IEnumerable.GetEnumerator
        'allows you to enumerate all the items
        'in the colletion
        Return mCol.GetEnumerator
    End Function

    Public Sub Remove(ByRef vntIndexKey As Object)
        'get rid of one item in the collection
        mCol.Remove(vntIndexKey)
    End Sub

    Private Sub Class_Initialize_Renamed()
        mCol = New Collection
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        mCol = Nothing
    End Sub

    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Always removes item 1, because the items shift down after each removal.
    ''' </summary>
    Public Sub Clear()
        While Me.Count > 0
            Me.Remove(1)
        End While
    End Sub
End Class
