''' <summary>
''' Runs the program's form in a process of its own for the exit test, because the form ends its
''' process when it closes. "exit FILE": enter FILE and the unit's port, then click 離開.
''' "show": start and write what the form restored to shown.txt.
''' </summary>
Friend Module ChildProgram
    Sub Main(ByVal vArgs As String())
        Dim vForm = GPS_Data_Updater_VBN2.My.MyProject.Forms.frmGPS_Data_Updater_VBN2
        vForm.Show()
        If vArgs(0) = "exit" Then
            vForm.txtFileName.Text = vArgs(1)
            vForm.ComboComPort.SelectedItem = UiHost.UnitPort
            vForm.cmdExit.PerformClick()
        Else
            File.WriteAllText("shown.txt", vForm.txtFileName.Text & "|" & vForm.ComboComPort.Text)
        End If
    End Sub
End Module
