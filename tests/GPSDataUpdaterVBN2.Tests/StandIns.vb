''' <summary>
''' The unit stand-in on the unit's line, and the data-file maker, each run as the README runs
''' them.
''' </summary>
Friend Class UnitProcess
    Implements IDisposable

    Public Const ID As String = "GPS0001234"
    Public Const Hsk As String = "3141592653589778"
    Public ReadOnly OutDir As String = Path.Combine(WorkDir, "unit-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mProcess As Process

    Public Sub New(ByVal vOptions As String)
        Assert.NotNull(Form)
        Directory.CreateDirectory(OutDir)
        mProcess = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" unit --port ""{1}"" --out ""{2}"" --id {3} --hsk {4} {5}",
                                 StandInExe(), UnitTty(UnitPort), OutDir, ID, Hsk, vOptions)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Its first line says the port is open.
        mProcess.StandardOutput.ReadLine()
        Dim vDrain As New Threading.Thread(Sub() mProcess.StandardOutput.ReadToEnd()) With {.IsBackground = True}
        vDrain.Start()
    End Sub

    Public Function Held(ByVal vName As String) As Byte()
        Return File.ReadAllBytes(Path.Combine(OutDir, vName))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mProcess.HasExited Then mProcess.Kill()
        mProcess.WaitForExit()
    End Sub

    ''' <summary>Writes a data file with the maker and returns its path.</summary>
    Public Shared Function MakeDataFile(ByVal vOptions As String) As String
        Dim vFile = Path.Combine(WorkDir, Guid.NewGuid().ToString("N") & ".apd")
        Dim vMaker = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" make {1} --out ""{2}""", StandInExe(), vOptions, vFile)) With {.UseShellExecute = False})
        vMaker.WaitForExit()
        Assert.Equal(0, vMaker.ExitCode)
        Return vFile
    End Function
End Class
