Option Explicit On

''' <summary>
''' The settings dialog: experiment type, constants, variables, signal settings and electrodes.
''' The values are edited in the grids; only OK stores them in the globals.
''' </summary>
Public Class frmSettings
    Inherits Form

    Public Delegate Sub SettingsCallback()
    Public Delegate Sub ExpTypeCallback(ByVal lType As Integer)

    Private mOnSet As SettingsCallback
    Private mOnLoad As SettingsCallback
    Private mOnChange As SettingsCallback
    Private mOnExpType As ExpTypeCallback

    Friend cboType As New ComboBox
    Friend dgvConst As DataGridView = NewGrid(1, "Name", "Value", "Unit")
    Friend dgvVar As DataGridView = NewGrid(1, "Name", "Values", "Unit")
    Friend dgvSig As DataGridView = NewGrid(1, "Name", "Value")
    Friend dgvEl As DataGridView = NewGrid(2, "Electrode", "Left", "Right")
    Friend btnOK As New Button
    Friend btnCancel As New Button
    Private mlblConst As New Label
    Private mlblVar As New Label

    ' the type whose flags the lists show, the constants and variables as they were when the
    ' form opened, and whether OK stored the values
    Private mlType As Integer
    Private mconstOld() As INISettings.ExpConstant
    Private mvarOld() As INISettings.ExpVariable
    Private mblnOK As Boolean

    ' the signal settings in the order of INISettings.SignalDefault
    Private Shared ReadOnly mszSigNames() As String = {"Pre-Stimulus Break (ms)", _
            "Pre-Stimulus Visual Cue (ms)", "Inter-Stimulus Break (ms)", "Post-Stimulus Visual Cue (ms)", _
            "Offset Left (µs)", "Offset Right (µs)", "Fade In (ms)", "Fade Out (ms)"}

    Public Sub New()
        Text = "Experiment Settings"
        Size = New Size(640, 480)
        Dim tab As New TabControl With {.Dock = DockStyle.Fill}
        AddTab(tab, "Constants", dgvConst, mlblConst)
        AddTab(tab, "Variables", dgvVar, mlblVar)
        AddTab(tab, "Signal", dgvSig, Nothing)
        AddTab(tab, "Electrodes", dgvEl, Nothing)
        cboType.Dock = DockStyle.Top
        cboType.DropDownStyle = ComboBoxStyle.DropDownList
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
        btnCancel.Text = "Cancel"
        btnOK.Text = "OK"
        pnl.Controls.Add(btnCancel)
        pnl.Controls.Add(btnOK)
        Controls.Add(tab)
        Controls.Add(cboType)
        Controls.Add(pnl)
        AddHandler cboType.SelectedIndexChanged, AddressOf OnTypeChange
        AddHandler btnOK.Click, AddressOf OnOK
        AddHandler btnCancel.Click, AddressOf OnCancel
        AddHandler dgvConst.RowEnter, Sub(o, e) mlblConst.Text = INISettings.gconstExp(e.RowIndex).szDescription
        AddHandler dgvVar.RowEnter, Sub(o, e) mlblVar.Text = INISettings.gvarExp(e.RowIndex).szDescription
    End Sub

    ''' <summary>
    ''' A grid whose first column holds the names; columns 1 to lValueCols can be edited.
    ''' </summary>
    Private Shared Function NewGrid(ByVal lValueCols As Integer, ByVal ParamArray szCols() As String) As DataGridView
        NewGrid = New DataGridView With {.AllowUserToAddRows = False, .AllowUserToDeleteRows = False, _
                .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        For i As Integer = 0 To UBound(szCols)
            With NewGrid.Columns(NewGrid.Columns.Add(szCols(i), szCols(i)))
                .ReadOnly = (i = 0 Or i > lValueCols)
                .SortMode = DataGridViewColumnSortMode.NotSortable
            End With
        Next
    End Function

    Private Sub AddTab(ByVal tab As TabControl, ByVal szText As String, ByVal dgv As DataGridView, ByVal lbl As Label)
        Dim page As New TabPage(szText)
        dgv.Dock = DockStyle.Fill
        page.Controls.Add(dgv)
        If Not IsNothing(lbl) Then
            lbl.Dock = DockStyle.Bottom
            lbl.Height = 48
            page.Controls.Add(lbl)
        End If
        tab.TabPages.Add(page)
        AddHandler dgv.CellEndEdit, Sub(o, e) mOnChange()
    End Sub

    Public Sub SetOnSetCallback(ByVal cb As SettingsCallback)
        mOnSet = cb
    End Sub

    Public Sub SetOnLoadCallback(ByVal cb As SettingsCallback)
        mOnLoad = cb
    End Sub

    Public Sub SetOnChangeCallback(ByVal cb As SettingsCallback)
        mOnChange = cb
    End Sub

    Public Sub SetOnExpTypeCallback(ByVal cb As ExpTypeCallback)
        mOnExpType = cb
    End Sub

    ''' <summary>Shows gconstExp's current values and flags again.</summary>
    Public Sub UpdateConstants()
        dgvConst.Rows.Clear()
        For Each c As INISettings.ExpConstant In INISettings.gconstExp
            dgvConst.Rows.Add(c.szName, CStr(c.varValue), c.szUnit)
        Next
        ShowFlags()
    End Sub

    ''' <summary>
    ''' Greys the disabled rows of constants and variables and makes them read-only; marks the
    ''' numeric ones (Tag True) for the check of OK.
    ''' </summary>
    Private Sub ShowFlags()
        For i As Integer = 0 To dgvConst.Rows.Count - 1
            SetFlags(dgvConst.Rows(i), INISettings.gconstExp(i).Flags)
        Next
        For i As Integer = 0 To dgvVar.Rows.Count - 1
            SetFlags(dgvVar.Rows(i), INISettings.gvarExp(i).Flags)
        Next
    End Sub

    Private Shared Sub SetFlags(ByVal row As DataGridViewRow, ByVal lFlags As VariableFlags)
        row.Tag = (lFlags And VariableFlags.vfNumeric) <> 0
        row.ReadOnly = (lFlags And VariableFlags.vfDisabled) <> 0
        row.DefaultCellStyle.ForeColor = If(row.ReadOnly, Color.Gray, Color.Empty)
    End Sub

    ''' <summary>Adds a row of numbers, shown with a dot; OK checks them.</summary>
    Private Shared Sub AddNumRow(ByVal dgv As DataGridView, ByVal szName As String, ByVal ParamArray varValues() As Object)
        Dim varRow As New List(Of Object) From {szName}
        For Each varValue As Object In varValues
            varRow.Add(Convert.ToString(varValue, Globalization.CultureInfo.InvariantCulture))
        Next
        dgv.Rows(dgv.Rows.Add(varRow.ToArray())).Tag = True
    End Sub

    ''' <summary>
    ''' Opening: keeps the constants and variables, runs the OnLoad callback and shows the
    ''' globals. Closing without OK puts the kept constants and variables (with their flags) back.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        gblnSettingsForm = Visible
        If Not Visible Then
            If Not mblnOK Then
                INISettings.gconstExp = mconstOld
                INISettings.gvarExp = mvarOld
            End If
            Exit Sub
        End If
        mconstOld = CType(INISettings.gconstExp.Clone(), INISettings.ExpConstant())
        mvarOld = CType(INISettings.gvarExp.Clone(), INISettings.ExpVariable())
        mblnOK = False
        mOnLoad()

        dgvVar.Rows.Clear()
        For Each v As INISettings.ExpVariable In INISettings.gvarExp
            dgvVar.Rows.Add(v.szName, v.szValue, v.szUnit)
        Next
        UpdateConstants()

        Dim varSig() As Object = {glPreStimBreak, glPreStimVisu, glInterStimBreak, glPostStimVisu, glOffsetL, glOffsetR, gsFadeIn, gsFadeOut}
        dgvSig.Rows.Clear()
        For i As Integer = 0 To 7
            AddNumRow(dgvSig, mszSigNames(i), varSig(i))
        Next

        ' row 0 the electrode of each ear, then four rows for each of the 12 electrodes
        dgvEl.Rows.Clear()
        AddNumRow(dgvEl, "Electrode", glElectrodeL, glElectrodeR)
        For i As Integer = 0 To 11
            AddNumRow(dgvEl, (i + 1) & ": THR", gfreqParL(i).sTHR, gfreqParR(i).sTHR)
            AddNumRow(dgvEl, (i + 1) & ": MCL", gfreqParL(i).sMCL, gfreqParR(i).sMCL)
            AddNumRow(dgvEl, (i + 1) & ": Range", gfreqParL(i).lRange, gfreqParR(i).lRange)
            AddNumRow(dgvEl, (i + 1) & ": Phase Duration (µs)", gfreqParL(i).lPhDur, gfreqParR(i).lPhDur)
        Next

        If cboType.Items.Count = 0 Then cboType.Items.AddRange(gszExpTypeNames)
        mlType = INISettings.glExpType
        cboType.SelectedIndex = mlType
    End Sub

    ''' <summary>Another type: its callback sets the flags, the lists show them.</summary>
    Private Sub OnTypeChange(ByVal sender As Object, ByVal e As EventArgs)
        If cboType.SelectedIndex = mlType Then Exit Sub
        mlType = cboType.SelectedIndex
        mOnExpType(mlType)
        ShowFlags()
    End Sub

    ''' <summary>
    ''' "" when every editable cell of the grid's numeric rows holds a number (in dgvVar a
    ''' ";"-separated list of numbers, or nothing), else a message that names the first other one.
    ''' </summary>
    Private Function CheckNumbers(ByVal dgv As DataGridView) As String
        Dim dValue As Double
        For Each row As DataGridViewRow In dgv.Rows
            If row.Tag Then
                For lCol As Integer = 1 To dgv.Columns.Count - 1
                    If Not dgv.Columns(lCol).ReadOnly Then
                        Dim szValue As String = CStr(row.Cells(lCol).Value)
                        Dim szParts() As String = {szValue}
                        If dgv Is dgvVar Then szParts = If(Len(szValue) = 0, New String() {}, Split(szValue, ";"))
                        For Each sz As String In szParts
                            If Not Double.TryParse(sz, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dValue) Then
                                Return row.Cells(0).Value & ", " & dgv.Columns(lCol).HeaderText & ": '" & szValue & "' is not a number."
                            End If
                        Next
                    End If
                Next
            End If
        Next
        CheckNumbers = ""
    End Function

    Private Function Num(ByVal dgv As DataGridView, ByVal lRow As Integer, ByVal lCol As Integer) As Double
        Num = Val(CStr(dgv.Rows(lRow).Cells(lCol).Value))
    End Function

    ''' <summary>Stores column lCol of the electrode rows in the ear's parameters.</summary>
    Private Sub StoreEar(ByVal freqPar() As FreqParameter, ByVal lCol As Integer)
        For i As Integer = 0 To 11
            freqPar(i).sTHR = Num(dgvEl, 1 + 4 * i, lCol)
            freqPar(i).sMCL = Num(dgvEl, 2 + 4 * i, lCol)
            freqPar(i).lRange = CInt(Num(dgvEl, 3 + 4 * i, lCol))
            freqPar(i).lPhDur = CInt(Num(dgvEl, 4 + 4 * i, lCol))
        Next
    End Sub

    ''' <summary>
    ''' Refuses a non-numeric value with a message; else stores every value and the type, runs
    ''' the OnSet callback and closes.
    ''' </summary>
    Private Sub OnOK(ByVal sender As Object, ByVal e As EventArgs)
        Dim szErr As String
        For Each dgv As DataGridView In New DataGridView() {dgvConst, dgvVar, dgvSig, dgvEl}
            szErr = CheckNumbers(dgv)
            If Len(szErr) > 0 Then
                MsgBox(szErr, MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        Next
        INISettings.glExpType = cboType.SelectedIndex
        For i As Integer = 0 To UBound(INISettings.gconstExp)
            INISettings.gconstExp(i).varValue = CStr(dgvConst.Rows(i).Cells(1).Value)
        Next
        For i As Integer = 0 To UBound(INISettings.gvarExp)
            INISettings.gvarExp(i).szValue = CStr(dgvVar.Rows(i).Cells(1).Value)
        Next
        INISettings.SignalDefault(CInt(Num(dgvSig, 0, 1)), CInt(Num(dgvSig, 1, 1)), CInt(Num(dgvSig, 2, 1)), _
                CInt(Num(dgvSig, 3, 1)), CInt(Num(dgvSig, 4, 1)), CInt(Num(dgvSig, 5, 1)), _
                CSng(Num(dgvSig, 6, 1)), CSng(Num(dgvSig, 7, 1)))
        glElectrodeL = CInt(Num(dgvEl, 0, 1))
        glElectrodeR = CInt(Num(dgvEl, 0, 2))
        StoreEar(gfreqParL, 1)
        StoreEar(gfreqParR, 2)
        mblnOK = True
        mOnSet()
        DialogResult = DialogResult.OK
        Hide()
    End Sub

    Private Sub OnCancel(ByVal sender As Object, ByVal e As EventArgs)
        DialogResult = DialogResult.Cancel
        Hide()
    End Sub
End Class
