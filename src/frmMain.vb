Option Explicit On

''' <summary>
''' State of an output channel as the main window shows it: idle, a stimulus being created, or
''' (osDismantling) a stimulus loaded for output.
''' </summary>
Public Enum fOutputStatus
    osIdle = 0
    osCreating = 1
    osDismantling = 2
End Enum

''' <summary>
''' The main window: the item list, the menu commands that run the handlers of Events and Result,
''' status, progress and results.
''' </summary>
Public Class frmMain
    Inherits Form

    Friend lvItems As New ListView
    Private mMenu As New MenuStrip
    Friend mnuExperiment As New ToolStripMenuItem("&Experiment")
    Friend mnuCreateItemList As New ToolStripMenuItem("Create &Item List")
    Friend mnuStimulateSelected As New ToolStripMenuItem("&Stimulate Selected Item")
    Friend mnuCreateAllStimuli As New ToolStripMenuItem("Create &All Stimuli")
    Friend mnuStimulateAll As New ToolStripMenuItem("Stimulate A&ll")
    Friend mnuStartExperiment As New ToolStripMenuItem("Start &Experiment")
    Friend mnuSnapshot As New ToolStripMenuItem("Snaps&hot")
    Friend mnuCancel As New ToolStripMenuItem("&Cancel")
    Friend mnuSettings As New ToolStripMenuItem("&Settings")
    Friend mnuExpSettings As New ToolStripMenuItem("&Experiment Settings...")
    Friend mnuOutput As New ToolStripMenuItem("&Output")
    Friend mnuConnect As New ToolStripMenuItem("&Connect")
    Friend mnuDisconnect As New ToolStripMenuItem("&Disconnect")
    Friend mnuResults As New ToolStripMenuItem("&Results")
    Friend mnuDataDir As New ToolStripMenuItem("&Data Directory")
    Private mStatus As New StatusStrip
    Private mlblStatus As New ToolStripStatusLabel
    Private mlblOutput(1) As ToolStripStatusLabel
    Friend prgProgress As New ToolStripProgressBar
    ' the range of the running experiment; -1: the whole list
    Private mlFirst As Integer = -1
    Private mlLast As Integer = -1
    Private mblnBusy As Boolean

    Public Sub New()
        Text = My.Application.Info.AssemblyName
        StartPosition = FormStartPosition.Manual
        Bounds = New Rectangle(0, 0, 800, 500)
        KeyPreview = True
        lvItems.Dock = DockStyle.Fill
        lvItems.MultiSelect = True
        AddHandler lvItems.DoubleClick, AddressOf OnStimulateSelected

        mnuExperiment.DropDownItems.AddRange(New ToolStripItem() {mnuCreateItemList, mnuStimulateSelected, _
            mnuCreateAllStimuli, mnuStimulateAll, mnuStartExperiment, mnuSnapshot, mnuCancel})
        AddHandler mnuCreateItemList.Click, Sub() RunCommand(Sub() ExpSuite.Events.OnCreateItemList())
        AddHandler mnuStimulateSelected.Click, AddressOf OnStimulateSelected
        AddHandler mnuCreateAllStimuli.Click, Sub() RunCommand(AddressOf ExpSuite.Events.OnCreateAllStimuli)
        AddHandler mnuStimulateAll.Click, Sub() RunCommand(AddressOf ExpSuite.Events.OnStimulateAll)
        AddHandler mnuStartExperiment.Click, Sub() RunCommand(AddressOf StartExperiment)
        AddHandler mnuSnapshot.Click, Sub() RunCommand(AddressOf ExpSuite.Events.OnSnapshot)
        mnuCancel.ShortcutKeyDisplayString = "Esc"
        AddHandler mnuCancel.Click, Sub() gblnCancel = True

        mnuSettings.DropDownItems.Add(mnuExpSettings)
        AddHandler mnuExpSettings.Click, Sub() RunCommand(AddressOf ExpSettings)
        mnuOutput.DropDownItems.AddRange(New ToolStripItem() {mnuConnect, mnuDisconnect})
        AddHandler mnuConnect.Click, Sub() RunCommand(AddressOf Connect)
        AddHandler mnuDisconnect.Click, Sub() RunCommand(Sub() Output.Disconnect())
        mMenu.Items.AddRange(New ToolStripItem() {mnuExperiment, mnuSettings, mnuOutput, mnuResults, mnuDataDir})

        mlblStatus.Spring = True
        mlblStatus.TextAlign = ContentAlignment.MiddleLeft
        mStatus.Items.Add(mlblStatus)
        For lCh As Integer = 0 To 1
            mlblOutput(lCh) = New ToolStripStatusLabel
            mStatus.Items.Add(mlblOutput(lCh))
            SetOutputStatus(lCh, fOutputStatus.osIdle)
        Next
        mStatus.Items.Add(prgProgress)

        Controls.Add(lvItems)
        Controls.Add(mMenu)
        Controls.Add(mStatus)
        MainMenuStrip = mMenu
    End Sub

    ''' <summary>
    ''' Runs a command with gblnCancel cleared and every other menu command disabled, so that the
    ''' DoEvents calls in the handlers cannot start a second one; Cancel stays enabled.
    ''' </summary>
    Private Sub RunCommand(ByVal cmd As Action)
        If mblnBusy Then Exit Sub
        mblnBusy = True
        gblnCancel = False
        SetCommandsEnabled(False)
        Try
            cmd()
        Finally
            SetCommandsEnabled(True)
            mblnBusy = False
        End Try
    End Sub

    Private Sub SetCommandsEnabled(ByVal blnEnabled As Boolean)
        For Each mnuTop As ToolStripMenuItem In mMenu.Items
            If mnuTop IsNot mnuExperiment Then mnuTop.Enabled = blnEnabled
        Next
        For Each mnu As ToolStripItem In mnuExperiment.DropDownItems
            If mnu IsNot mnuCancel Then mnu.Enabled = blnEnabled
        Next
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then gblnCancel = True
        MyBase.OnKeyDown(e)
    End Sub

    Private Sub OnStimulateSelected(ByVal sender As Object, ByVal e As EventArgs)
        RunCommand(Sub()
                       Dim lRow As Integer = FWintern.ItemList.SelectedItemFirst
                       Dim lTO As Integer
                       Dim szLeft As String = "", szRight As String = ""
                       Dim szErr As String
                       If lRow < 0 Then
                           SetStatus("No item selected.")
                           Exit Sub
                       End If
                       szErr = ExpSuite.Events.OnStimulateSelected(lRow, lTO, szLeft, szRight)
                       If Len(szErr) Then MsgBox(szErr, MsgBoxStyle.Critical, "Stimulate Selected Item")
                   End Sub)
    End Sub

    ''' <summary>
    ''' Sets the range (the selected rows when more than one is selected, else the whole list),
    ''' makes its first unfinished item the current one and starts the experiment.
    ''' </summary>
    Private Sub StartExperiment()
        Dim szErr As String
        Dim lRow As Integer
        If lvItems.SelectedIndices.Count > 1 Then
            mlFirst = FWintern.ItemList.SelectedItemFirst
            mlLast = FWintern.ItemList.SelectedItemLast
        Else
            mlFirst = -1
            mlLast = -1
        End If
        For lRow = GetFirstItemOfExp() To GetLastItemOfExp()
            If FWintern.ItemList.ItemStatus(lRow) = clsItemList.Status.Fresh Or _
                FWintern.ItemList.ItemStatus(lRow) = clsItemList.Status.Processing Then Exit For
        Next
        If lRow > GetLastItemOfExp() Then
            SetStatus("No unfinished item to run.")
            Exit Sub
        End If
        FWintern.ItemList.ItemIndex = lRow
        szErr = ExpSuite.Events.OnStartExperiment(lRow)
        If Len(szErr) Then MsgBox(szErr, MsgBoxStyle.Exclamation, "Start Experiment")
    End Sub

    Private Sub Connect()
        Dim szErr As String = Output.Connect()
        If Len(szErr) Then MsgBox(szErr, MsgBoxStyle.Critical, "Connect")
    End Sub

    ''' <summary>
    ''' Opens the settings dialog; a new experiment type gets its response form.
    ''' </summary>
    Private Sub ExpSettings()
        Dim lType As Integer = INISettings.glExpType
        frmSettings.ShowDialog()
        If INISettings.glExpType <> lType Then ExpSuite.Events.OnExpShow(INISettings.glExpType, GetExpRect())
    End Sub

    ''' <summary>Shows the text in the status bar.</summary>
    Public Sub SetStatus(ByVal szText As String)
        mlblStatus.Text = szText
    End Sub

    ''' <summary>Shows the state of output channel lCh (0 left, 1 right).</summary>
    Public Sub SetOutputStatus(ByVal lCh As Integer, ByVal lStatus As fOutputStatus)
        Dim szState As String
        Select Case lStatus
            Case fOutputStatus.osCreating : szState = "creating"
            Case fOutputStatus.osDismantling : szState = "loaded"
            Case Else : szState = "idle"
        End Select
        mlblOutput(lCh).Text = IIf(lCh = 0, "Left: ", "Right: ") & szState
    End Sub

    ''' <summary>The progress bar, 0 to 100.</summary>
    Public Sub SetProgressbar(ByVal sPercent As Double)
        prgProgress.Value = CInt(sPercent)
    End Sub

    ''' <summary>The ";"-separated entries become the Results menu; entry i runs Result.Execute(i).</summary>
    Public Sub SetResultList(ByVal szList As String)
        Dim szEntries() As String = Split(szList, ";")
        mnuResults.DropDownItems.Clear()
        For i As Integer = 0 To UBound(szEntries)
            Dim lIndex As Integer = i
            mnuResults.DropDownItems.Add(szEntries(i), Nothing, Sub() RunCommand(Sub() Result.Execute(lIndex)))
        Next
    End Sub

    ''' <summary>First item of the range that the running experiment works on.</summary>
    Public Function GetFirstItemOfExp() As Integer
        If mlFirst < 0 Then Return 0
        GetFirstItemOfExp = mlFirst
    End Function

    ''' <summary>Last item of the range that the running experiment works on.</summary>
    Public Function GetLastItemOfExp() As Integer
        If mlLast < 0 Then Return FWintern.ItemList.ItemCount - 1
        GetLastItemOfExp = mlLast
    End Function

    ''' <summary>The place of the response form: beside the main window.</summary>
    Friend Function GetExpRect() As Proc.RECT
        GetExpRect.Left = Left + Width
        GetExpRect.Top = Top
        GetExpRect.Width = 400
        GetExpRect.Height = Height
    End Function
End Class

''' <summary>
''' The data directories of the Data Directory menu.
''' </summary>
Module DataDirectory
    Private mszDir As String = ""

    ''' <summary>
    ''' Adds an entry to the Data Directory menu; checking it makes szPath the data directory.
    ''' </summary>
    Public Sub AddDir(ByVal szName As String, ByVal szPath As String)
        Dim mnu As New ToolStripMenuItem(szName)
        mnu.ToolTipText = szPath
        AddHandler mnu.Click, Sub() SetDir(mnu, szPath)
        frmMain.mnuDataDir.DropDownItems.Add(mnu)
    End Sub

    Private Sub SetDir(ByVal mnu As ToolStripMenuItem, ByVal szPath As String)
        If Not IO.Directory.Exists(szPath) Then
            MsgBox("The folder " & szPath & " does not exist.", MsgBoxStyle.Exclamation, "Data Directory")
            Exit Sub
        End If
        For Each mnuDir As ToolStripMenuItem In frmMain.mnuDataDir.DropDownItems
            mnuDir.Checked = mnuDir Is mnu
        Next
        mszDir = szPath
        frmMain.SetStatus("Data directory: " & szPath)
    End Sub

    ''' <summary>
    ''' The folder where the stimulus files are written and looked for: the checked entry of the
    ''' Data Directory menu, or the current directory before one is picked.
    ''' </summary>
    Public Function GetDataDir() As String
        If Len(mszDir) = 0 Then Return CurDir()
        GetDataDir = mszDir
    End Function
End Module
