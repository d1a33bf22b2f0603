Option Explicit On

''' <summary>
''' The settings dialog, opened without a modal loop through its default instance.
''' </summary>
Public Class SettingsFormTests

    Private Shared Function Open(ByVal lType As Integer) As frmSettings
        ' The type is set before showing, so the form builds its rows for that type. Show rather
        ' than ShowDialog lets the test click the dialog's buttons while it is open.
        INISettings.glExpType = lType
        Open = My.MyProject.Forms.frmSettings
        Open.Show()
    End Function

    <Fact> Public Sub OpenShowsTheFlagsOfTheType()
        Ui.Run(Sub()
                   Dim frm As frmSettings = Open(1)
                   ' The flag is set while the dialog is open and cleared by Cancel.
                   Assert.True(gblnSettingsForm)
                   ' For type 1, rows 9 and 10 are editable, while row 11 is locked and drawn in
                   ' grey.
                   Assert.False(frm.dgvConst.Rows(9).ReadOnly)
                   Assert.False(frm.dgvConst.Rows(10).ReadOnly)
                   Assert.True(frm.dgvConst.Rows(11).ReadOnly)
                   Assert.Equal(Color.Gray, frm.dgvConst.Rows(11).DefaultCellStyle.ForeColor)
                   frm.btnCancel.PerformClick()
                   Assert.False(gblnSettingsForm)
               End Sub)
    End Sub

    <Fact> Public Sub ConnectLocksTheStimulusDurationInTheDialog()
        Ui.Run(Sub()
                   Dim Main As frmMain = My.MyProject.Forms.frmMain
                   ' While connected, row 0 stays locked even after switching the type. After
                   ' disconnecting, the newly opened dialog unlocks it.
                   Main.mnuConnect.PerformClick()
                   Dim frm As frmSettings = Open(0)
                   Assert.True(frm.dgvConst.Rows(0).ReadOnly)
                   frm.cboType.SelectedIndex = 2
                   Assert.True(frm.dgvConst.Rows(0).ReadOnly)
                   frm.btnCancel.PerformClick()
                   Main.mnuDisconnect.PerformClick()
                   frm = Open(0)
                   Assert.False(frm.dgvConst.Rows(0).ReadOnly)
                   frm.btnCancel.PerformClick()
               End Sub)
    End Sub

    <Fact> Public Sub OkStoresTheEditedValues()
        Ui.Run(Sub()
                   Dim frm As frmSettings = Open(0)
                   ' Constant row 3 feeds gNta. A variable value is split on ";" into strings,
                   ' e.g. "1;2" becomes {"1", "2"}.
                   frm.dgvConst.Rows(3).Cells(1).Value = "20"
                   frm.dgvVar.Rows(0).Cells(1).Value = "1;2"
                   ' THR of the right ear's electrode 2
                   frm.dgvEl.Rows(5).Cells(2).Value = "300"
                   frm.btnOK.PerformClick()
                   Assert.False(frm.Visible)
                   Assert.Equal(20, gNta)
                   Assert.Equal(New Object() {"1", "2"}, gPulseRem)
                   Assert.Equal(300.0, gfreqParR(1).sTHR)
                   ' Restores the electrode value for later tests.
                   gfreqParR(1).sTHR = 0
               End Sub)
    End Sub

    <Fact> Public Sub OkRefusesTextInNumericRowsAndCancelChangesNothing()
        Ui.Run(Sub()
                   Dim frm As frmSettings = Open(0)
                   frm.dgvConst.Rows(3).Cells(1).Value = "abc"
                   ' Each OK with a non-numeric value shows one box and keeps the dialog open.
                   ' gNta keeps 12 because neither value was stored.
                   frm.btnOK.PerformClick()
                   frm.dgvConst.Rows(3).Cells(1).Value = "20"
                   frm.dgvVar.Rows(0).Cells(1).Value = "5;x"
                   frm.btnOK.PerformClick()
                   Assert.Equal(New String() {"Turnarounds, Value: 'abc' is not a number.", _
                           "Percentage of Removed Pulses, Values: '5;x' is not a number."}, Ui.Boxes.ToArray())
                   Assert.True(frm.Visible)
                   Assert.Equal(12, gNta)
                   ' type 2 greys Turnarounds; Cancel leaves type, values and flags as they were
                   frm.cboType.SelectedIndex = 2
                   Assert.True(frm.dgvConst.Rows(3).ReadOnly)
                   frm.btnCancel.PerformClick()
                   Assert.Equal(0, INISettings.glExpType)
                   Assert.Equal("12", INISettings.gconstExp(3).varValue)
                   Assert.Equal(0, CInt(INISettings.gconstExp(3).Flags And VariableFlags.vfDisabled))
               End Sub)
    End Sub

    <Fact> Public Sub TypeTwoEnablesTheItdVariable()
        Ui.Run(Sub()
                   Dim frm As frmSettings = Open(0)
                   ' The ITD variable is locked for type 0 and unlocked by type 2. OK then stores
                   ' both the type and the split ITD list.
                   Assert.True(frm.dgvVar.Rows(3).ReadOnly)
                   frm.cboType.SelectedIndex = 2
                   Assert.False(frm.dgvVar.Rows(3).ReadOnly)
                   frm.dgvVar.Rows(3).Cells(1).Value = "100;200"
                   frm.btnOK.PerformClick()
                   Assert.Equal(2, INISettings.glExpType)
                   Assert.Equal(New Object() {"100", "200"}, gITD)
               End Sub)
    End Sub
End Class
