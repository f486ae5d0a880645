Public Class DownloadTests
    Private Const Unit As String = "--program PG01.0005 --map GPSMAP.0001 --license 2027/01/31,2025/01/01,2026/01/01"
    Private Shared ReadOnly Eeprom As Byte() = Enumerable.Range(0, 150).Select(Function(i) CByte((i * 7 + 3) Mod 256)).ToArray()
    Private Shared ReadOnly Flash As Byte() = Enumerable.Range(0, 600).Select(Function(i) CByte((i * 13 + 1) Mod 256)).ToArray()

    Private Shared Function DataFile(ByVal vFormat As String, ByVal vTools As String, ByVal vMapVersion As String, ByVal vPrograms As String, ByVal vUnits As String, Optional ByVal vEepromData As Byte() = Nothing) As String
        Directory.CreateDirectory(WorkDir)
        Dim vEeprom = Path.Combine(WorkDir, "eeprom.bin")
        Dim vFlash = Path.Combine(WorkDir, "flash.bin")
        File.WriteAllBytes(vEeprom, If(vEepromData, Eeprom))
        File.WriteAllBytes(vFlash, Flash)
        Return UnitProcess.MakeDataFile(String.Format("--format {0} --data-version {1} --tool-versions {2} --program-versions {3} {4} --eeprom ""{5}"" --flash ""{6}""",
                                                      vFormat, vMapVersion, vTools, vPrograms, vUnits, vEeprom, vFlash))
    End Function

    Private Shared Sub Download(ByVal vFile As String)
        OnUi(Sub() Form.txtFileName.Text = vFile)
        ChoosePort(UnitPort)
        ClickAndWait(Function(f) f.cmdDownLoadStart)
    End Sub

    <Fact>
    Public Sub NewFormatDownloadFillsTheUnitAndRenewsItsLicence()
        Dim vFile = DataFile("new", "TCJB01.0000", "GPSMAP.0002", "PG02.0100,PG01.0100",
                             "--unit OTHER00001,2029/01/01," & UnitProcess.Hsk & " --unit " & UnitProcess.ID & ",2030/06/30," & UnitProcess.Hsk)
        Using vUnit As New UnitProcess("--flavour new " & Unit)
            OnUi(Sub() Form.txtFileName.Text = vFile)
            ChoosePort(UnitPort)
            Shown.Clear()
            OnUi(Sub() Form.cmdDownLoadStart.PerformClick())
            ' 離開 while the transfer runs asks first; No keeps the window and the transfer.
            WaitUntil(Function() OnUi(Function() Not Form.cmdBrowser.Enabled OrElse Form.stm_MyStateMachine = mduGlobalModule.enuStateMachine.enuMachineState_Ready), "transfer running")
            Assert.False(OnUi(Function() Form.cmdBrowser.Enabled), Message())
            Answers.Enqueue(DialogResult.No)
            OnUi(Sub() Form.cmdExit.PerformClick())
            WaitForReady()
            Assert.Equal({"GPS的資料更新作業中,您確定要離開本程式嗎?", "資料更新完成"}, Shown)
            Assert.StartsWith("資料傳送完成", Message())
            Assert.Equal(Flash, vUnit.Held("flash.bin"))
            Assert.Equal(Eeprom.Take(64), vUnit.Held("fcb.bin"))
            Assert.Equal("2030/06/30", File.ReadAllLines(Path.Combine(vUnit.OutDir, "license.txt"))(0))
        End Using
    End Sub

    <Fact>
    Public Sub OldFormatDownloadAfterConfirmingTheSameMapVersion()
        Dim vFile = DataFile("old", "TYAT01.0000", "GPSMAP.0001", "PG01.0100", "--unit " & UnitProcess.ID & ",2026/12/31")
        Using vUnit As New UnitProcess("--flavour old " & Unit)
            Download(vFile)
            Assert.Contains("資料檔案的版本不是較新的版本", Shown(0))
            Assert.Equal("資料更新完成", Shown.Last())
            Assert.Equal(Flash, vUnit.Held("flash.bin"))
            Assert.Equal(Eeprom, vUnit.Held("eeprom.bin").Skip(112))
            Assert.Equal("2027/01/31", File.ReadAllLines(Path.Combine(vUnit.OutDir, "license.txt"))(0))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadRefusesBadFiles()
        Dim vGood = DataFile("new", "TCJB01.0000", "GPSMAP.0002", "PG01.0100", "--unit " & UnitProcess.ID & ",2030/06/30," & UnitProcess.Hsk)
        Dim vChanged = Path.Combine(WorkDir, "changed.apd")
        Dim vBytes = File.ReadAllBytes(vGood)
        vBytes(vBytes.Length - 100) = CByte(vBytes(vBytes.Length - 100) Xor 1)
        File.WriteAllBytes(vChanged, vBytes)
        Dim vShort = Path.Combine(WorkDir, "short.apd")
        File.WriteAllBytes(vShort, vBytes.Take(20).ToArray())
        Using New UnitProcess("--flavour new " & Unit)
            Download(Path.Combine(WorkDir, "missing.apd"))
            Assert.Contains("無法開啟檔案", Message())
            Download(DataFile("new", "TXXX01.0000", "GPSMAP.0002", "PG01.0100", "--unit " & UnitProcess.ID & ",2030/06/30," & UnitProcess.Hsk))
            Assert.Contains("本連線程式版本與資料檔不符", Message())
            Download(vChanged)
            Assert.Contains("資料檔內容異常", Message())
            Download(vShort)
            Assert.Contains("資料檔內容異常", Message())
        End Using
    End Sub

    <Fact>
    Public Sub DownloadRefusesUnitsTheFileDoesNotServe()
        ' Each refusal leaves the unit in link mode, so the unit is started again for the next.
        Using New UnitProcess("--flavour new " & Unit)
            Download(DataFile("new", "TCJB01.0000", "GPSMAP.0002", "PG01.0100", "--unit OTHER00001,2030/06/30," & UnitProcess.Hsk))
            Assert.Contains("無法完成GPS設定(01)", Message())
        End Using
        Using New UnitProcess("--flavour old " & Unit)
            Download(DataFile("old", "TYAT01.0000", "GPSMAP.0002", "PG01.0100", "--unit OTHER00001,2030/06/30"))
            Assert.Contains("本GPS已超過更新授權期限", Message())
        End Using
        Using New UnitProcess("--flavour new " & Unit)
            Download(DataFile("new", "TCJB01.0000", "GPSMAP.0002", "PG09.0100", "--unit " & UnitProcess.ID & ",2030/06/30," & UnitProcess.Hsk))
            Assert.Contains("GPS程式版本不適用於本資料檔", Message())
        End Using
        Using New UnitProcess("--flavour new " & Unit)
            Answers.Enqueue(DialogResult.Cancel)
            Download(DataFile("new", "TCJB01.0000", "GPSMAP.0001", "PG01.0100", "--unit " & UnitProcess.ID & ",2030/06/30," & UnitProcess.Hsk))
            Assert.Contains("經使用者取消資料更新", Message())
        End Using
        ' The unit refuses every block past the end of its EEPROM, so the resends run out.
        Using New UnitProcess("--flavour old " & Unit)
            Download(DataFile("old", "TYAT01.0000", "GPSMAP.0002", "PG01.0100", "--unit " & UnitProcess.ID & ",2030/06/30", New Byte(&HFFFE) {}))
            Assert.Contains("無法完成GPS資料設定(12)", Message())
        End Using
    End Sub
End Class
