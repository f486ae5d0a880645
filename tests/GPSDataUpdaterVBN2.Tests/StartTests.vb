<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests

    <Fact>
    Public Sub StartShowsTheWindowWithItsPortsAndRows()
        Assert.Equal("GPS 資料更新(VBN2)", OnUi(Function() Form.Text))
        Assert.True(OnUi(Function() Form.Visible))
        Assert.Equal({"傳輸埠設定", "資料檔", "資料傳送"}, OnUi(Function() {Form.frmCommArea.Text, Form.frmFileArea.Text, Form.frmWorkingArea.Text}))
        Assert.StartsWith("GPS   紀 錄 報 告  :", InfoRow(4))
        Assert.Equal(6, OnUi(Function() Form.lsbxDownloadInformation.Items.Count))
        Assert.Equal(My.Computer.Ports.SerialPortNames.ToArray(), OnUi(Function() Form.ComboComPort.Items.Cast(Of String).ToArray()))
        Assert.Contains(UnitPort, OnUi(Function() Form.ComboComPort.Items.Cast(Of String).ToArray()))
    End Sub

    <Fact>
    Public Sub AutoLockEnablesThePortLock()
        OnUi(Sub() Form.chkAutoLockEnable.CheckState = CheckState.Checked)
        Assert.True(OnUi(Function() Form.chkComLock.Enabled))
        OnUi(Sub() Form.chkAutoLockEnable.CheckState = CheckState.Unchecked)
        Assert.False(OnUi(Function() Form.chkComLock.Enabled))
    End Sub

    <Fact>
    Public Sub ExitSavesTheFileAndPortForTheNextStart()
        Dim vDir = Path.Combine(WorkDir, "exit")
        Directory.CreateDirectory(vDir)
        Assert.NotNull(Form) ' the serial lines are up
        Assert.Equal(0, RunChild("exit", vDir, "/tmp/saved,v2.apd"))
        Assert.Contains("GPS Update file Name,/tmp/saved,v2.apd", File.ReadAllLines(Path.Combine(vDir, "GPS 資料更新(VBN2).ptv")))
        Assert.Equal(0, RunChild("show", vDir, Nothing))
        Assert.Equal("/tmp/saved,v2.apd|" & UnitPort, File.ReadAllText(Path.Combine(vDir, "shown.txt")))
    End Sub

    Private Function RunChild(ByVal vVerb As String, ByVal vDir As String, ByVal vFile As String) As Integer
        Dim vExe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GPSDataUpdaterVBN2.Tests.exe")
        Dim vChild = Process.Start(New ProcessStartInfo("mono", """" & vExe & """ " & vVerb & " " & vFile) With {.UseShellExecute = False, .WorkingDirectory = vDir})
        vChild.WaitForExit()
        Return vChild.ExitCode
    End Function
End Class
