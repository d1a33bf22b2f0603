Option Explicit On

''' <summary>
''' The response form: what the subject sees and answers with. From top to bottom: the request,
''' one marker per stimulus interval, the response buttons on a 3 x 3 grid of places (0 to 8, row
''' by row, as the keys 7 8 9 / 4 5 6 / 1 2 3 of the numeric pad), the feedback text, and the
''' start (resume) and abort buttons with the progress bar.
''' </summary>
Public Class frmExp
    Inherits Form

    Public Enum EXPFLAGS
        efNone = 0
    End Enum

    Private mtlpAll As New TableLayoutPanel
    Private mlblRequest As New Label
    Private mtlpMarkers As New TableLayoutPanel
    Private mtlpButtons As New TableLayoutPanel
    Private mlblNext As New Label
    Private mbtnResume As New Button
    Private mbtnAbort As New Button
    Private mprgProgress As New ProgressBar
    Private mlblProgress As New Label

    Private mbtnResp() As Button = New Button() {}
    Private mlblMarker() As Label = New Label() {}
    Private mlKeys() As Integer = New Integer() {}
    Private mlResumeKey As Integer
    Private mlRepeatKey As Integer
    ''' <summary>The answer not yet handed over by GetResponse, -1 for none.</summary>
    Private mlResponse As Integer = -1

    Public Sub New()
        Dim flpBottom As New FlowLayoutPanel

        StartPosition = FormStartPosition.Manual
        KeyPreview = True
        mlblRequest.AutoSize = True
        mlblRequest.Font = New Font(Font.FontFamily, 14)
        mlblNext.AutoSize = True
        mlblNext.Font = mlblRequest.Font
        mtlpMarkers.Dock = DockStyle.Fill
        mtlpButtons.Dock = DockStyle.Fill
        mtlpButtons.ColumnCount = 3
        mtlpButtons.RowCount = 3
        For i As Integer = 0 To 2
            mtlpButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33))
            mtlpButtons.RowStyles.Add(New RowStyle(SizeType.Percent, 33))
        Next
        mbtnResume.Text = "Start"
        mbtnAbort.Text = "Abbrechen"
        mbtnResume.Enabled = False
        AddHandler mbtnResume.Click, Sub() mlResponse = FWintern.Response.rResumeCommand
        AddHandler mbtnAbort.Click, Sub() mlResponse = FWintern.Response.rAbortCommand
        flpBottom.AutoSize = True
        flpBottom.Controls.AddRange(New Control() {mbtnResume, mbtnAbort, mprgProgress, mlblProgress})
        mlblProgress.AutoSize = True
        mprgProgress.Margin = New Padding(10, 6, 3, 3)

        mtlpAll.Dock = DockStyle.Fill
        mtlpAll.ColumnCount = 1
        mtlpAll.Visible = False
        mtlpAll.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mtlpAll.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        mtlpAll.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        mtlpAll.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mtlpAll.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mtlpAll.Controls.AddRange(New Control() {mlblRequest, mtlpMarkers, mtlpButtons, mlblNext, flpBottom})
        Controls.Add(mtlpAll)
    End Sub

    ''' <summary>
    ''' Sets the form up for lAFC response buttons (1 to 9, one a place) and lIFC stimulus
    ''' intervals (0 to 9). lMode 0: the responses are answers of their own; lMode 3: response i
    ''' names interval i, so lAFC must equal lIFC. The responses are disabled afterwards. Returns
    ''' "" or an error text; on an error the form stays as it was.
    ''' </summary>
    Public Function Init(ByVal lMode As Integer, ByVal lAFC As Integer, ByVal lIFC As Integer, ByVal lFlags As EXPFLAGS) As String
        Dim i As Integer

        If lMode <> 0 And lMode <> 3 Then Return "Response form: mode " & TStr(lMode) & " is not supported (0 or 3)."
        If lAFC < 1 Or lAFC > 9 Then Return "Response form: " & TStr(lAFC) & " response buttons cannot be shown (1 to 9)."
        If lIFC < 0 Or lIFC > 9 Then Return "Response form: " & TStr(lIFC) & " intervals cannot be shown (0 to 9)."
        If lMode = 3 And lAFC <> lIFC Then Return "Response form: in mode 3 each response names an interval, but there are " & _
                TStr(lAFC) & " responses and " & TStr(lIFC) & " intervals."

        mtlpButtons.Controls.Clear()
        ReDim mbtnResp(lAFC - 1)
        For i = 0 To lAFC - 1
            Dim lIndex As Integer = i
            mbtnResp(i) = New Button
            mbtnResp(i).Dock = DockStyle.Fill
            AddHandler mbtnResp(i).Click, Sub() mlResponse = lIndex
            mtlpButtons.Controls.Add(mbtnResp(i), i Mod 3, i \ 3)
        Next
        mtlpMarkers.Controls.Clear()
        mtlpMarkers.ColumnStyles.Clear()
        mtlpMarkers.ColumnCount = lIFC
        ReDim mlblMarker(lIFC - 1)
        For i = 0 To lIFC - 1
            mlblMarker(i) = New Label
            mlblMarker(i).Text = TStr(i + 1)
            mlblMarker(i).TextAlign = ContentAlignment.MiddleCenter
            mlblMarker(i).Dock = DockStyle.Fill
            mtlpMarkers.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100 / lIFC))
            mtlpMarkers.Controls.Add(mlblMarker(i), i, 0)
        Next
        mlKeys = New Integer() {}
        mlResumeKey = 0
        mlRepeatKey = 0
        mlResponse = -1
        DisableResponse()
        ShowStimScreen(256, 0)
        Init = ""
    End Function

    ''' <summary>The captions of the response buttons, in order.</summary>
    Public Sub SetResponseNames(ByVal szNames() As String, ByVal a As Object, ByVal b As Object, ByVal c As Object)
        For i As Integer = 0 To Math.Min(UBound(szNames), UBound(mbtnResp))
            mbtnResp(i).Text = szNames(i)
        Next
    End Sub

    ''' <summary>lBtns(i) is the place (0 to 8) of response button i. a and b are not used.</summary>
    Public Sub SetResponseButtons(ByVal lBtns() As Integer, ByVal a As Integer, ByVal b As Integer)
        For i As Integer = 0 To Math.Min(UBound(lBtns), UBound(mbtnResp))
            mtlpButtons.SetCellPosition(mbtnResp(i), New TableLayoutPanelCellPosition(lBtns(i) Mod 3, lBtns(i) \ 3))
        Next
    End Sub

    ''' <summary>
    ''' lKeys(i) is the key code (System.Windows.Forms.Keys) that answers response i; the resume
    ''' key is checked before the repeat key.
    ''' </summary>
    Public Sub SetResponseKeys(ByVal lKeys() As Integer, ByVal lResumeKey As Integer, ByVal lRepeatKey As Integer)
        mlKeys = lKeys
        mlResumeKey = lResumeKey
        mlRepeatKey = lRepeatKey
    End Sub

    ''' <summary>The question shown to the subject; Color.Empty keeps the current colour.</summary>
    Public Sub SetRequestText(ByVal szText As String, ByVal clr As Color)
        mlblRequest.Text = szText
        If Not clr.IsEmpty Then mlblRequest.ForeColor = clr
    End Sub

    Public Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
        SetBounds(lLeft, lTop, lWidth, lHeight)
    End Sub

    ''' <summary>The progress bar, 0 to 100, and a text beside it.</summary>
    Public Sub SetProgress(ByVal lValue As Integer, ByVal szText As String)
        mprgProgress.Value = lValue
        mlblProgress.Text = szText
    End Sub

    ''' <summary>A clear form, topmost when blnOnTop is set.</summary>
    Public Sub ShowBlankScreen(ByVal blnOnTop As Boolean)
        TopMost = blnOnTop
        mtlpAll.Visible = False
        mlblNext.Text = ""
    End Sub

    ''' <summary>The request, the intervals, the response buttons and the start button.</summary>
    Public Sub ShowStartScreen()
        mtlpAll.Visible = True
    End Sub

    ''' <summary>No response button, key or resume command answers.</summary>
    Public Sub DisableResponse()
        For Each btn As Button In mbtnResp
            btn.Enabled = False
        Next
        mbtnResume.Enabled = False
    End Sub

    ''' <summary>
    ''' True enables the response buttons and keys, False only the resume (and repeat) command.
    ''' </summary>
    Public Sub EnableResponse(ByVal blnResponses As Boolean)
        For Each btn As Button In mbtnResp
            btn.Enabled = blnResponses
        Next
        mbtnResume.Enabled = Not blnResponses
    End Sub

    ''' <summary>
    ''' Hands over the last answer given since the previous call and forgets it; lResponse stays as
    ''' it is when none was given. Answers are the response index (0 to AFC-1) or a command of
    ''' FWintern.Response.
    ''' </summary>
    Public Sub GetResponse(ByRef lResponse As Integer)
        If mlResponse = -1 Then Exit Sub
        lResponse = mlResponse
        mlResponse = -1
    End Sub

    ''' <summary>Marks interval lInterval as playing (256: none) and clears the feedback.</summary>
    Public Sub ShowStimScreen(ByVal lInterval As Integer, ByVal lFlags As Integer)
        For i As Integer = 0 To UBound(mlblMarker)
            If i = lInterval Then mlblMarker(i).BackColor = Color.Yellow Else mlblMarker(i).BackColor = Color.LightGray
        Next
        mlblNext.Text = ""
    End Sub

    ''' <summary>Shows the feedback text in that colour.</summary>
    Public Sub ShowNextScreen(ByVal szText As String, ByVal clr As Color)
        mlblNext.ForeColor = clr
        mlblNext.Text = szText
    End Sub

    ''' <summary>
    ''' Esc aborts. The response keys answer while the response buttons are enabled, the resume and
    ''' repeat keys while the resume button is.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        Dim lIndex As Integer = Array.IndexOf(mlKeys, CInt(e.KeyCode))

        If e.KeyCode = Keys.Escape Then
            mlResponse = FWintern.Response.rAbortCommand
        ElseIf lIndex >= 0 AndAlso mbtnResp(lIndex).Enabled Then
            mlResponse = lIndex
        ElseIf mbtnResume.Enabled And e.KeyCode = mlResumeKey Then
            mlResponse = FWintern.Response.rResumeCommand
        ElseIf mbtnResume.Enabled And e.KeyCode = mlRepeatKey Then
            mlResponse = FWintern.Response.rRepeatCommand
        End If
        MyBase.OnKeyDown(e)
    End Sub
End Class
