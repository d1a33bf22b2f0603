Option Explicit On

''' <summary>
''' The main window's menu commands (issue #3).
''' </summary>
Public Class MainFormTests

    Private Shared ReadOnly Property Main As frmMain
        Get
            Return My.MyProject.Forms.frmMain
        End Get
    End Property

    <Fact> Public Sub CreateItemListFillsTheView()
        Ui.Run(Sub()
                   INISettings.glExpType = 1
                   Main.mnuCreateItemList.PerformClick()
                   Assert.Equal(5, Main.lvItems.Items.Count)
                   Assert.Equal("40", Main.lvItems.Items(4).SubItems(1).Text)
               End Sub)
    End Sub

    <Fact> Public Sub StartExperimentRunsOnTheSelectedRange()
        Ui.Run(Sub()
                   ItemList.ItemCount = 4
                   ItemList.ItemStatus(1) = clsItemList.Status.FinishedOK
                   gNta = 0
                   Main.lvItems.Items(1).Selected = True
                   Main.lvItems.Items(2).Selected = True
                   Main.mnuStartExperiment.PerformClick()
                   Assert.Equal(1, Main.GetFirstItemOfExp())
                   Assert.Equal(2, Main.GetLastItemOfExp())
                   ' the first unfinished item of the range ran and failed the settings check
                   Assert.Equal(2, ItemList.ItemIndex)
                   Assert.Equal(clsItemList.Status.FinishedError, ItemList.ItemStatus(2))
                   Assert.StartsWith("Experiment Error: Number of Turnarounds (0) must be at least 1!", Ui.Boxes.Single())

                   Main.lvItems.Items(1).Selected = False
                   Main.mnuStartExperiment.PerformClick()
                   Assert.Equal(0, Main.GetFirstItemOfExp())
                   Assert.Equal(3, Main.GetLastItemOfExp())
                   Assert.Equal(0, ItemList.ItemIndex)
                   Main.lvItems.SelectedItems.Clear()
               End Sub)
    End Sub

    <Fact> Public Sub ResultsEntryOpensItsTable()
        Ui.Run(Sub()
                   ItemList.ItemCount = 2
                   ItemList.Item(1, "THR") = "[1 2]"
                   Main.mnuResults.DropDownItems(0).PerformClick()
                   Dim frm As frmResult = Application.OpenForms.OfType(Of frmResult).Last()
                   Assert.Equal("[1 2]", frm.ResultList.Item(1, "Thr"))
                   frm.Close()
               End Sub)
    End Sub

    <Fact> Public Sub DataDirectoryKeepsAnExistingFolder()
        Ui.Run(Sub()
                   Dim szDir As String = DataDirectory.GetDataDir()
                   Main.mnuDataDir.DropDownItems(0).PerformClick()
                   Assert.Equal("The folder D:\Share does not exist.", Ui.Boxes.Single())
                   Assert.Equal(szDir, DataDirectory.GetDataDir())
               End Sub)
    End Sub
End Class
