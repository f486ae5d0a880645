' Stand-in for the GPS unit and for the maker's packing tool, written for this project's tests.
' Entry point: "make" writes an .apd data file, "unit" plays the GPS unit on a serial line.
Module Program

    Private Const Usage As String =
        "usage:" & vbLf &
        "  GpsUnitStandIn make --format new|old --data-version TEXT --tool-versions LIST" & vbLf &
        "                      --program-versions LIST --unit ID,YYYY/MM/DD[,HSK16HEX] ..." & vbLf &
        "                      [--eeprom FILE] [--flash FILE] [--seed 0-255] --out FILE.apd" & vbLf &
        "  GpsUnitStandIn unit --port PATH [--config FILE] [--out DIR] --id TEXT [--hsk 16HEX]" & vbLf &
        "                      [--program TEXT] [--map TEXT] [--license LIC,FIRST,LAST]" & vbLf &
        "                      [--status HEX] [--flavour new|old]"

    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine(Usage)
            Return 2
        End If
        Try
            Dim options As Dictionary(Of String, List(Of String)) = ReadOptions(args, 1)
            Select Case args(0)
                Case "make"
                    ApdMaker.Run(options)
                    Return 0
                Case "unit"
                    Return GpsUnit.Run(options)
                Case Else
                    Console.Error.WriteLine(Usage)
                    Return 2
            End Select
        Catch ex As ArgumentException
            Console.Error.WriteLine("error: " & ex.Message)
            Return 2
        Catch ex As FormatException
            Console.Error.WriteLine("error: " & ex.Message)
            Return 2
        Catch ex As IOException
            Console.Error.WriteLine("error: " & ex.Message)
            Return 2
        End Try
    End Function

    ''' <summary>
    ''' Every option is "--name value"; a name may repeat, and each value is kept in order.
    ''' </summary>
    Private Function ReadOptions(ByVal args As String(), ByVal first As Integer) As Dictionary(Of String, List(Of String))
        Dim options As New Dictionary(Of String, List(Of String))
        Dim i As Integer = first
        While i < args.Length
            If Not args(i).StartsWith("--") OrElse i + 1 >= args.Length Then
                Throw New ArgumentException("expected --name value at: " & args(i))
            End If
            AddOption(options, args(i).Substring(2), args(i + 1))
            i += 2
        End While
        Return options
    End Function

    Public Sub AddOption(ByVal options As Dictionary(Of String, List(Of String)), ByVal name As String, ByVal value As String)
        If Not options.ContainsKey(name) Then options(name) = New List(Of String)
        options(name).Add(value)
    End Sub

    ''' <summary>
    ''' The last value given for name, or fallback when it is absent.
    ''' </summary>
    Public Function GetOption(ByVal options As Dictionary(Of String, List(Of String)), ByVal name As String, Optional ByVal fallback As String = Nothing) As String
        If options.ContainsKey(name) Then Return options(name)(options(name).Count - 1)
        Return fallback
    End Function

    Public Function RequireOption(ByVal options As Dictionary(Of String, List(Of String)), ByVal name As String) As String
        Dim value As String = GetOption(options, name)
        If value Is Nothing Then Throw New ArgumentException("--" & name & " is required")
        Return value
    End Function

End Module
