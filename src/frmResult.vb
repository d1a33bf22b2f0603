Option Explicit On

''' <summary>
''' One result table. Result.vb creates one with New per table, calls Init, fills ResultList and
''' shows it. Save... writes the table as a CSV file.
''' </summary>
Public Class frmResult
    Inherits Form

    Public ResultList As clsItemList
    ''' <summary>
    ''' End of the file name that Save... proposes: "result_" &amp; PostFix &amp; ".csv".
    ''' </summary>
    Public PostFix As String

    Private lvResult As New ListView
    Private mnuMain As New MenuStrip

    Public Sub New()
        Size = New Size(600, 400)
        lvResult.Dock = DockStyle.Fill
        mnuMain.Items.Add("&Save...", Nothing, AddressOf mnuSave_Click)
        Controls.Add(lvResult)
        Controls.Add(mnuMain)
        MainMenuStrip = mnuMain
    End Sub

    ''' <summary>
    ''' A fresh, empty result list, shown in this form.
    ''' </summary>
    Public Sub Init()
        ResultList = New clsItemList
        ResultList.View = lvResult
    End Sub

    Public Sub SetOptimalColWidth()
        ResultList.SetOptimalColWidth()
    End Sub

    ''' <summary>
    ''' The file that Save... proposes: in the data directory, "result_" &amp; PostFix &amp; ".csv",
    ''' or "result.csv" when PostFix is not set.
    ''' </summary>
    Friend Function GetFileName() As String
        Dim szName As String = "result.csv"
        If Len(PostFix) Then szName = "result_" & PostFix & ".csv"
        GetFileName = IO.Path.Combine(DataDirectory.GetDataDir(), szName)
    End Function

    ''' <summary>
    ''' Writes the table to szFile: the header row, then one row per line of the table, the cells
    ''' separated by ",". Returns "" or an error text.
    ''' </summary>
    Friend Function SaveCSV(ByVal szFile As String) As String
        Dim szLines As New List(Of String)

        szLines.Add(String.Join(",", lvResult.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text)))
        For Each lvi As ListViewItem In lvResult.Items
            szLines.Add(String.Join(",", lvi.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text)))
        Next
        Try
            IO.File.WriteAllLines(szFile, szLines)
        Catch ex As Exception
            Return "Cannot write " & szFile & ": " & ex.Message
        End Try
        SaveCSV = ""
    End Function

    Private Sub mnuSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim szFile As String = GetFileName()
        Dim szErr As String

        Using dlg As New SaveFileDialog
            dlg.Filter = "CSV files (*.csv)|*.csv|All files (*.*)|*.*"
            dlg.InitialDirectory = IO.Path.GetDirectoryName(szFile)
            dlg.FileName = IO.Path.GetFileName(szFile)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            szFile = dlg.FileName
        End Using
        szErr = SaveCSV(szFile)
        If Len(szErr) Then MsgBox(szErr, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Save Results")
    End Sub
End Class

''' <summary>
''' Loads a loudness model (clsLoudSca) and converts the items' amplitudes and loudness values.
''' Result.LoadLoudnessModel fills ChListBoxPulseRem and shows the form; it stays until closed.
''' </summary>
Public Class frmLoadLoudnessModel
    Inherits Form

    ''' <summary>The pulse removals of the item list; the checked ones are converted.</summary>
    Public ChListBoxPulseRem As New CheckedListBox
    Friend cboMode As New ComboBox
    Friend chkExtrapolate As New CheckBox
    Private btnLoad As New Button

    Public Sub New()
        Dim lblPulseRem As New Label
        Dim lblMode As New Label

        Text = "Load Loudness Model"
        Size = New Size(360, 300)
        lblPulseRem.Text = "Pulse removal:"
        lblPulseRem.SetBounds(10, 10, 150, 18)
        ChListBoxPulseRem.CheckOnClick = True
        ChListBoxPulseRem.SetBounds(10, 30, 150, 220)
        lblMode.Text = "Mode:"
        lblMode.SetBounds(170, 10, 170, 18)
        ' binaural first and chosen
        cboMode.DropDownStyle = ComboBoxStyle.DropDownList
        cboMode.Items.AddRange(New Object() {clsLoudSca.PossibleMode.binaural, clsLoudSca.PossibleMode.monL, _
                clsLoudSca.PossibleMode.monR, clsLoudSca.PossibleMode.monLR})
        cboMode.SelectedIndex = 0
        cboMode.SetBounds(170, 30, 170, 21)
        chkExtrapolate.Text = "Extrapolate"
        chkExtrapolate.SetBounds(170, 60, 170, 24)
        btnLoad.Text = "Load..."
        btnLoad.SetBounds(170, 90, 100, 25)
        AddHandler btnLoad.Click, AddressOf btnLoad_Click
        Controls.AddRange(New Control() {lblPulseRem, ChListBoxPulseRem, lblMode, cboMode, chkExtrapolate, btnLoad})
    End Sub

    Private Sub btnLoad_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New OpenFileDialog
            dlg.Filter = "CSV files (*.csv)|*.csv|All files (*.*)|*.*"
            If dlg.ShowDialog(Me) = DialogResult.OK Then LoadFile(dlg.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Loads the loudness model szFile in the chosen mode and converts the items whose pulse
    ''' removal is checked: LOUDNESS gives AMP L and AMP R; without LOUDNESS the left amplitude
    ''' gives LOUDNESS. monL and monR convert only their own ear. An item whose conversion returns
    ''' a message stays as it was; the messages are shown together at the end.
    ''' </summary>
    Friend Sub LoadFile(ByVal szFile As String)
        Dim LoudSca As New clsLoudSca(CType(cboMode.SelectedItem, clsLoudSca.PossibleMode))
        Dim ItList As clsItemList = FWintern.ItemList
        Dim szErr As String
        Dim szErrList As String = ""
        Dim szSpec As String
        Dim szAmp As String
        Dim sL As Double, sAmpL As Double, sAmpR As Double
        Dim blnL As Boolean, blnR As Boolean
        Dim lEl As Integer, lCh As Integer
        Dim i As Integer

        LoudSca.Extrapolate = chkExtrapolate.Checked
        szErr = LoudSca.Load(szFile)
        If Len(szErr) Then
            MsgBox(szErr, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Load Loudness Model")
            Exit Sub
        End If

        ' the ears to convert; the amplitude that gives LOUDNESS is the left one, in monR the right
        blnL = LoudSca.Mode <> clsLoudSca.PossibleMode.monR
        blnR = LoudSca.Mode <> clsLoudSca.PossibleMode.monL
        If blnL Then
            szAmp = "AMP L" : lEl = glElectrodeL : lCh = 0
        Else
            szAmp = "AMP R" : lEl = glElectrodeR : lCh = 1
        End If

        For i = 0 To ItList.ItemCount - 1
            ' The pulse-train spec of the model is the item's PULSE REMOVAL text. The list box
            ' holds the values as Result.LoadLoudnessModel wrote them: Val as text.
            szSpec = ItList.Item(i, "PULSE REMOVAL")
            If ChListBoxPulseRem.CheckedItems.Contains(CStr(Val(szSpec))) Then
                szErr = ""
                If ItList.Item(i, "LOUDNESS") <> "" Then
                    sL = Val(ItList.Item(i, "LOUDNESS"))
                    If blnL Then szErr = LoudSca.GetAmp(sL, sAmpL, glElectrodeL, szSpec, 0)
                    If blnR And Len(szErr) = 0 Then szErr = LoudSca.GetAmp(sL, sAmpR, glElectrodeR, szSpec, 1)
                    If Len(szErr) = 0 Then
                        If blnL Then ItList.Item(i, "AMP L") = TStr(sAmpL)
                        If blnR Then ItList.Item(i, "AMP R") = TStr(sAmpR)
                    End If
                ElseIf ItList.Item(i, szAmp) <> "" Then
                    szErr = LoudSca.GetLoudness(Val(ItList.Item(i, szAmp)), sL, lEl, szSpec, lCh)
                    If Len(szErr) = 0 Then ItList.Item(i, "LOUDNESS") = TStr(sL)
                End If
                If Len(szErr) Then szErrList = szErrList & vbCrLf & "Index # " & TStr(i + 1) & ": " & szErr
            End If
        Next

        If Len(szErrList) Then
            MsgBox("The following items were not converted:" & szErrList, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Load Loudness Model")
        End If
    End Sub
End Class
