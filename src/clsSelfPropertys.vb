''' <summary>
''' Keeps application settings as string pairs in a sorted list and stores them in a text file named
''' after the application, with a .ptv extension, in the current directory. Setting the name, which
''' the constructor does, loads any existing file into the list. GetValue and SetValue read and
''' change entries in memory, and SavePropertys rewrites the whole file with one key,value line per
''' entry in sorted key order.
''' </summary>
Public Class clsSelfPropertys
    Inherits System.Collections.SortedList

    Private m_ProperityArray As System.Collections.ArrayList

    Private m_AppNAme As String
    Private m_FullPathName As String

    Public Sub New(ByVal vAppNAme As String)
        AppName = vAppNAme

    End Sub

    Protected Property AppName() As String
        Get
            AppName = m_AppNAme
        End Get
        Set(ByVal Value As String)
            m_AppNAme = Value
            ' Loading merges into the entries already held, and values from the file replace those
            ' with the same key.
            InitAppProperty()
        End Set
    End Property

    Private Sub InitAppProperty()
        ' Resolved against the working directory at the moment the name is set, and kept for
        ' SavePropertys.
        m_FullPathName = System.IO.Directory.GetCurrentDirectory + "\" + m_AppNAme & ".ptv"
        If System.IO.File.Exists(m_FullPathName) Then
            Dim vstmFile As System.IO.Stream
            Dim vstm As System.IO.StreamReader
            ' Any failure to open or read ends the load quietly, and lines read before it stay in
            ' the list.
            Try
                vstmFile = System.IO.File.OpenRead(m_FullPathName)
                vstm = New System.IO.StreamReader(vstmFile)
                Try
                    Dim vstr As String
                    Dim vArr() As String
                    vstm.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
                    While vstm.Peek > -1
                        vstr = vstm.ReadLine
                        ' The key ends at the first comma and the value is the rest of the line,
                        ' so a value may hold commas. Lines without a comma are skipped. For a
                        ' repeated key the last line wins.
                        vArr = vstr.Split(New Char() {","c}, 2)
                        If vArr.GetUpperBound(0) >= 1 Then
                            SetValue(vArr(0), vArr(1))
                        End If
                    End While
                Catch ex As Exception
                Finally
                    vstm.Close()
                End Try
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Function GetValue(ByVal vKey As String, ByVal vDefultVal As String) As String
        If Me.ContainsKey(vKey) Then
            GetValue = Me.Item(vKey)
        Else
            GetValue = vDefultVal
        End If
    End Function

    Public Sub SetValue(ByVal vKey As String, ByVal vVal As String)
        Me.Item(vKey) = vVal
    End Sub

    Public Sub SavePropertys()
        Try
            Me.TrimToSize()
            Dim vStr As String
            Dim vVal As String

            Dim vstmFile As System.IO.Stream
            ' Create truncates an existing file. A key must not contain a comma, since loading
            ' splits each line at its first one.
            vstmFile = System.IO.File.Open(m_FullPathName, System.IO.FileMode.Create)
            Dim vstm As System.IO.StreamWriter
            vstm = New System.IO.StreamWriter(vstmFile)
            Try
                vstm.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)

                For Each vKey As String In Me.Keys
                    vVal = Me.Item(vKey)
                    vStr = vKey + "," + vVal
                    vstm.WriteLine(vStr)
                Next
            Catch ex As Exception
            Finally
                vstm.Close()
            End Try
        Catch ex As Exception
        End Try
    End Sub

End Class
