Public Class LinkTests

    <Fact>
    Public Sub LinkTestShowsTheUnitAndItsReport()
        Using New UnitProcess("--status 00")
            ChoosePort(UnitPort)
            ClickAndWait(Function(f) f.cmdHelloDevice)
            Assert.EndsWith(UnitProcess.ID, InfoRow(2))
            Assert.EndsWith(": 正常", InfoRow(4))
            Assert.StartsWith("GPS連線成功", Message())
            Assert.Equal({"GPS連線成功"}, Shown)
        End Using
    End Sub

    <Fact>
    Public Sub LinkTestReportsErrorBitsAndASilentPort()
        Using New UnitProcess("--status 94")
            ChoosePort(UnitPort)
            ClickAndWait(Function(f) f.cmdHelloDevice)
            Assert.EndsWith(": 序號異常,資料異常(照相資料記憶區),資料下載授權期限到期", InfoRow(4))
        End Using
        ChoosePort(SilentPort)
        ClickAndWait(Function(f) f.cmdHelloDevice)
        Assert.Contains("GPS沒有回應", Message())
        Assert.Equal({"異常執行狀況 : GPS沒有回應!!"}, Shown)
    End Sub

    <Fact>
    Public Sub AutoScanFindsTheUnitAndLocksItsPort()
        OnUi(Sub()
                 Form.chkAutoLockEnable.CheckState = CheckState.Checked
                 Form.chkComLock.CheckState = CheckState.Unchecked
             End Sub)
        Try
            Using New UnitProcess("--status 00")
                ChoosePort(SilentPort)
                ClickAndWait(Function(f) f.cmdAutoCommPortScan)
                Assert.Equal(UnitPort, OnUi(Function() Form.ComboComPort.Text))
                Assert.StartsWith("與GPS連線成功", Message())
                Assert.Equal(CheckState.Checked, OnUi(Function() Form.chkComLock.CheckState))
                ' A later scan falls back to the locked port.
                ClickAndWait(Function(f) f.cmdAutoCommPortScan)
                Assert.Equal(UnitPort, OnUi(Function() Form.ComboComPort.Text))
                Assert.Equal("與GPS連線成功", Shown.Last())
            End Using
            ClickAndWait(Function(f) f.cmdAutoCommPortScan)
            Assert.Contains("GPS沒有回應", Message())
        Finally
            OnUi(Sub()
                     Form.chkComLock.CheckState = CheckState.Unchecked
                     Form.chkAutoLockEnable.CheckState = CheckState.Unchecked
                 End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub BrowseEntersTheChosenFileAndCancelKeepsTheName()
        OnUi(Sub() Form.txtFileName.Text = "/tmp/kept.apd")
        Answers.Enqueue(DialogResult.Cancel)
        ClickAndWait(Function(f) f.cmdBrowser)
        Assert.Equal("GPS 資料檔 (*.apd)|*.apd|All Files (*.*)|*.*", OnUi(Function() Form.OpenFileDialog1.Filter))
        Assert.Equal("/tmp/kept.apd", OnUi(Function() Form.txtFileName.Text))
        Dim vChosen = Path.Combine(WorkDir, "chosen.apd")
        File.WriteAllText(vChosen, "")
        FileToChoose = vChosen
        ClickAndWait(Function(f) f.cmdBrowser)
        Assert.Equal(vChosen, OnUi(Function() Form.txtFileName.Text))
    End Sub

    <Fact>
    Public Sub EachLinkSessionDrawsItsOwnSecurityTable()
        Assert.NotEqual(New clsRandom().SecurityTable, New clsRandom().SecurityTable)
    End Sub

    <Fact>
    Public Sub NmeaReplyDecodesOnlyWithItsOwnChecksum()
        Assert.Equal({"ASACK", "GPS0001234", "00"}, UnPackageGPSNMEAString(Text.Encoding.ASCII.GetBytes("$ASACK,GPS0001234,00*2B")))
        Assert.Null(UnPackageGPSNMEAString(Text.Encoding.ASCII.GetBytes("$ASACK,GPS0001234,00*2C")))
        Assert.Null(UnPackageGPSNMEAString(Text.Encoding.ASCII.GetBytes("$ASACK,GPS0001234,00*2A")))
    End Sub
End Class
