Option Explicit On

''' <summary>
''' The main window's menu commands.
''' </summary>
Public Class MainFormTests

    ''' <summary>
    ''' Every access returns the project's default frmMain instance, so all tests drive the same
    ''' form and list view. Selection and item state left by one test stay visible to the next,
    ''' which is why the range test clears its selection at the end.
    ''' </summary>
    Private Shared ReadOnly Property Main As frmMain
        Get
            Return My.MyProject.Forms.frmMain
        End Get
    End Property

    ''' <summary>
    ''' With type 1, the Create Item List command must produce exactly five rows, and the fifth
    ''' row's second column must read "40".
    ''' </summary>
    <Fact> Public Sub CreateItemListFillsTheView()
        Ui.Run(Sub()
                   ' Set before the click, so the command runs with type 1 in effect.
                   INISettings.glExpType = 1
                   Main.mnuCreateItemList.PerformClick()
                   Assert.Equal(5, Main.lvItems.Items.Count)
                   Assert.Equal("40", Main.lvItems.Items(4).SubItems(1).Text)
               End Sub)
    End Sub

    <Fact> Public Sub StartExperimentRunsOnTheSelectedRange()
        Ui.Run(Sub()
                   ' Four items, with item 1 already finished. A run over the range therefore
                   ' skips item 1 and starts at the next unfinished item.
                   ItemList.ItemCount = 4
                   ItemList.ItemStatus(1) = clsItemList.Status.FinishedOK
                   ' Zero turnarounds makes the started item fail its settings check, which gives
                   ' the single error box asserted below.
                   gNta = 0
                   ' Selecting two rows makes rows 1 to 2 the experiment range.
                   Main.lvItems.Items(1).Selected = True
                   Main.lvItems.Items(2).Selected = True
                   Main.mnuStartExperiment.PerformClick()
                   Assert.Equal(1, Main.GetFirstItemOfExp())
                   Assert.Equal(2, Main.GetLastItemOfExp())
                   ' the first unfinished item of the range ran and failed the settings check
                   Assert.Equal(2, ItemList.ItemIndex)
                   Assert.Equal(clsItemList.Status.FinishedError, ItemList.ItemStatus(2))
                   ' Single() also fails if any other message box was raised.
                   Assert.StartsWith("Experiment Error: Number of Turnarounds (0) must be at least 1!", Ui.Boxes.Single())

                   ' With only row 2 still selected, the expected range becomes the whole list, 0
                   ' to 3. The run then starts at item 0, the first unfinished item.
                   Main.lvItems.Items(1).Selected = False
                   Main.mnuStartExperiment.PerformClick()
                   Assert.Equal(0, Main.GetFirstItemOfExp())
                   Assert.Equal(3, Main.GetLastItemOfExp())
                   Assert.Equal(0, ItemList.ItemIndex)
                   ' Leaves the shared form unselected for later tests.
                   Main.lvItems.SelectedItems.Clear()
               End Sub)
    End Sub

    <Fact> Public Sub StartExperimentOfTypeTwoFinishesBothItems()
        Ui.Run(Sub()
                   INISettings.glExpType = 2
                   ' One pulse-removal value and one ITD give the two items whose results are
                   ' checked below.
                   gPulseRem = New Object() {"0"}
                   gITD = New Object() {"100"}
                   Main.mnuCreateItemList.PerformClick()
                   Main.mnuConnect.PerformClick()
                   ' Shows the experiment window in the main form's experiment area. The matching
                   ' call with 0 after the run is made once the checks are done.
                   ExpSuite.Events.OnExpShow(2, Main.GetExpRect())
                   Dim f As frmExp = My.MyProject.Forms.frmExp
                   Dim btnStart As Button = ExpFormTests.Btn(f, "Start")
                   Dim btnLeft As Button = ExpFormTests.Btn(f, "Links")
                   Dim blnBusy As Boolean
                   ' Ui.Tick plays the participant while the run is in progress. On each tick it
                   ' records whether the menu is in its busy state (Start disabled, Cancel
                   ' enabled), then presses Start if it is enabled, otherwise "Links". blnBusy is
                   ' overwritten on every tick, so the assertion sees the last tick's state.
                   Ui.Tick = Sub()
                                 blnBusy = Not Main.mnuStartExperiment.Enabled And Main.mnuCancel.Enabled
                                 If btnStart.Enabled Then
                                     btnStart.PerformClick()
                                 ElseIf btnLeft.Enabled Then
                                     btnLeft.PerformClick()
                                 End If
                             End Sub
                   Main.mnuStartExperiment.PerformClick()
                   Assert.True(blnBusy)
                   ' After the run returns, Start is enabled again and no message box was raised.
                   Assert.True(Main.mnuStartExperiment.Enabled)
                   Assert.Empty(Ui.Boxes)
                   ' "Links" is wrong when the ITD was in the left channel, right otherwise
                   Assert.Equal("0", ItemList.Item(0, "CORRECT"))
                   Assert.Equal("1", ItemList.Item(1, "CORRECT"))
                   Assert.Equal(clsItemList.Status.FinishedOK, ItemList.ItemStatus(0))
                   Assert.Equal(clsItemList.Status.FinishedOK, ItemList.ItemStatus(1))
                   ExpSuite.Events.OnExpShow(0, Main.GetExpRect())
               End Sub)
    End Sub

    <Fact> Public Sub CancelStopsStimulateAll()
        Ui.Run(Sub()
                   INISettings.glExpType = 2
                   gITD = New Object() {"100"}
                   Main.mnuCreateItemList.PerformClick()
                   Main.mnuConnect.PerformClick()
                   ' Presses Cancel as soon as the run reaches item 1 or later.
                   Ui.Tick = Sub() If ItemList.ItemIndex >= 1 Then Main.mnuCancel.PerformClick()
                   Main.mnuStimulateAll.PerformClick()
                   ' Cancelling must stop the loop after item 0 but inside the list, set
                   ' gblnCancel, and show no message.
                   Assert.InRange(ItemList.ItemIndex, 1, 8)
                   Assert.True(gblnCancel)
                   Assert.Empty(Ui.Boxes)
               End Sub)
    End Sub

    <Fact> Public Sub ResultsEntryOpensItsTable()
        Ui.Run(Sub()
                   ItemList.ItemCount = 2
                   ItemList.Item(1, "THR") = "[1 2]"
                   ' The first Results entry opens a result table for the list. A value stored in
                   ' the item list under "THR" must be readable from the result list under "Thr".
                   Main.mnuResults.DropDownItems(0).PerformClick()
                   ' Last() takes the most recently opened result form.
                   Dim frm As frmResult = Application.OpenForms.OfType(Of frmResult).Last()
                   Assert.Equal("[1 2]", frm.ResultList.Item(1, "Thr"))
                   frm.Close()
               End Sub)
    End Sub

    <Fact> Public Sub DataDirectoryKeepsAnExistingFolder()
        Ui.Run(Sub()
                   Dim szDir As String = DataDirectory.GetDataDir()
                   ' The first Data Directory entry names a folder that does not exist. The
                   ' command must only report it and must leave GetDataDir unchanged.
                   Main.mnuDataDir.DropDownItems(0).PerformClick()
                   Assert.Equal("The folder D:\Share does not exist.", Ui.Boxes.Single())
                   Assert.Equal(szDir, DataDirectory.GetDataDir())
               End Sub)
    End Sub
End Class
