''' <summary>
''' Runs the program's main form, its default instance as My.Application creates it, on one UI
''' thread for the whole test run, with two pseudo serial lines, and answers the program's message
''' boxes the way a test asks.
''' </summary>
Friend Module UiHost
    Public Const UnitPort As String = "/dev/ttyUSB80"
    Public Const SilentPort As String = "/dev/ttyUSB81"

    Private mForm As frmGPS_Data_Updater_VBN2
    Public ReadOnly WorkDir As String = Path.Combine(Path.GetTempPath(), "gps-tests-" & Process.GetCurrentProcess().Id)
    ''' <summary>Texts of the message boxes shown, oldest first.</summary>
    Public ReadOnly Shown As New List(Of String)
    ''' <summary>Answers for the next message boxes; OK when empty.</summary>
    Public ReadOnly Answers As New Queue(Of DialogResult)

    Public ReadOnly Property Form As frmGPS_Data_Updater_VBN2
        Get
            If mForm Is Nothing Then Start()
            Return mForm
        End Get
    End Property

    Public Function StandInExe() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GpsUnitStandIn.exe")
    End Function

    Public Function UnitTty(ByVal vPort As String) As String
        Return Path.Combine(WorkDir, Path.GetFileName(vPort))
    End Function

    Private Sub Start()
        Directory.CreateDirectory(WorkDir)
        For Each vPort In {UnitPort, SilentPort}
            ' tests/run.sh ends these lines after the run.
            Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & vPort & " pty,raw,echo=0,link=" & UnitTty(vPort)) With {.UseShellExecute = False})
            WaitUntil(Function() File.Exists(vPort) AndAlso File.Exists(UnitTty(vPort)), "socat line " & vPort)
        Next
        Dim vStarted As New Threading.ManualResetEvent(False)
        Dim vThread As New Threading.Thread(
            Sub()
                mForm = GPS_Data_Updater_VBN2.My.MyProject.Forms.frmGPS_Data_Updater_VBN2
                mForm.Show()
                Dim vTimer As New Timer With {.Interval = 50}
                AddHandler vTimer.Tick, AddressOf AnswerDialogs
                vTimer.Start()
                vStarted.Set()
                Application.Run()
            End Sub) With {.IsBackground = True}
        vThread.SetApartmentState(Threading.ApartmentState.STA)
        vThread.Start()
        vStarted.WaitOne()
    End Sub

    ''' <summary>The path to enter in the next open-file dialog; it is cancelled when Nothing.</summary>
    Public FileToChoose As String

    Private Function AllControls(ByVal vParent As Control) As IEnumerable(Of Control)
        Return vParent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each vBox As Form In Application.OpenForms.Cast(Of Form).ToArray()
            Dim vOpen = AllControls(vBox).OfType(Of Button).FirstOrDefault(Function(b) b.Text = "Open")
            If vBox.Modal AndAlso vOpen IsNot Nothing AndAlso FileToChoose IsNot Nothing Then
                AllControls(vBox).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = FileToChoose
                FileToChoose = Nothing
                vOpen.PerformClick()
            ElseIf vBox.Modal AndAlso vBox IsNot mForm Then
                Dim vText = vBox.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Shown.Add(If(vText Is Nothing, vBox.Text, CStr(vText.GetValue(vBox))))
                vBox.DialogResult = If(Answers.Count > 0, Answers.Dequeue(), DialogResult.OK)
            End If
        Next
    End Sub

    Public Function OnUi(Of T)(ByVal vFunc As Func(Of T)) As T
        Return CType(Form.Invoke(vFunc), T)
    End Function

    Public Sub OnUi(ByVal vAction As Action)
        Form.Invoke(vAction)
    End Sub

    Public Sub WaitUntil(ByVal vCondition As Func(Of Boolean), ByVal vWhat As String)
        ' A bound that only ends a hung run; the program's own timers set the pace.
        For i = 1 To 2400
            If vCondition() Then Return
            Threading.Thread.Sleep(50)
        Next
        Throw New TimeoutException(vWhat)
    End Sub

    ''' <summary>Clicks a button as an operator does, then waits until the state machine is back in Ready with no box open.</summary>
    Public Sub ClickAndWait(ByVal vButton As Func(Of frmGPS_Data_Updater_VBN2, Button))
        Shown.Clear()
        OnUi(Sub() vButton(Form).PerformClick())
        WaitForReady()
    End Sub

    Public Sub WaitForReady()
        WaitUntil(Function() OnUi(Function() Form.stm_MyStateMachine = mduGlobalModule.enuStateMachine.enuMachineState_Ready AndAlso
                                             Not Application.OpenForms.Cast(Of Form).Any(Function(f) f.Modal)), "state Ready")
    End Sub

    Public Sub ChoosePort(ByVal vPort As String)
        OnUi(Sub() Form.ComboComPort.SelectedItem = vPort)
    End Sub

    Public Function InfoRow(ByVal vIndex As Integer) As String
        Return OnUi(Function() Form.lsbxDownloadInformation.Items(vIndex).ToString())
    End Function

    Public Function Message() As String
        Return OnUi(Function() Form.txtMessage.Text)
    End Function
End Module
