Option Explicit On

''' <summary>
''' The response form frmExp: its answers, its refusals, and an experiment answered
''' through it.
''' </summary>
Public Class ExpFormTests

    ''' <summary>The response form set up for type 0 as the start does, with its start screen.</summary>
    Private Shared Function Form0() As frmExp
        Events.OnExpShow(0, My.MyProject.Forms.frmMain.GetExpRect())
        Form0 = My.MyProject.Forms.frmExp
        Form0.ShowStartScreen()
    End Function

    ''' <summary>The button of the form with that caption.</summary>
    Friend Shared Function Btn(ByVal ctl As Control, ByVal szText As String) As Button
        If TypeOf ctl Is Button AndAlso ctl.Text = szText Then Return ctl
        For Each c As Control In ctl.Controls
            Btn = Btn(c, szText)
            If Not IsNothing(Btn) Then Exit Function
        Next
        Btn = Nothing
    End Function

    Private Shared Sub Key(ByVal frm As Form, ByVal k As Keys)
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, New Object() {New KeyEventArgs(k)})
    End Sub

    ''' <summary>What GetResponse hands over now, -1 for nothing.</summary>
    Private Shared Function Answer(ByVal frm As frmExp) As Integer
        Answer = -1
        frm.GetResponse(Answer)
    End Function

    <Fact> Public Sub KeysAndButtonsAnswerOnlyWhileEnabled()
        Ui.Run(Sub()
                   Dim f As frmExp = Form0()
                   Dim btn1 As Button = Btn(f, "Zweites lauter")
                   f.EnableResponse(True)
                   Key(f, Keys.NumPad1)
                   Assert.Equal(0, Answer(f))
                   btn1.PerformClick()
                   Assert.Equal(1, Answer(f))
                   ' handed over once
                   Assert.Equal(-1, Answer(f))
                   ' the last answer counts
                   Key(f, Keys.NumPad2)
                   Key(f, Keys.NumPad1)
                   Assert.Equal(0, Answer(f))
                   ' not a key of type 0
                   Key(f, Keys.NumPad4)
                   Assert.Equal(-1, Answer(f))
                   ' while only resume is enabled, and while all is disabled
                   For Each blnDisable As Boolean In {False, True}
                       If blnDisable Then f.DisableResponse() Else f.EnableResponse(False)
                       Key(f, Keys.NumPad2)
                       btn1.PerformClick()
                       Assert.Equal(-1, Answer(f))
                   Next
                   ' buttons sit at their places 6 and 7: the bottom row of the 3 x 3 grid
                   Dim tlp As TableLayoutPanel = btn1.Parent
                   Assert.Equal(New TableLayoutPanelCellPosition(1, 2), tlp.GetCellPosition(btn1))
               End Sub)
    End Sub

    <Fact> Public Sub ResumeRepeatAndAbortReachGetResponse()
        Ui.Run(Sub()
                   Dim f As frmExp = Form0()
                   Dim btnResume As Button = Btn(f, "Start")
                   f.SetResponseKeys(New Integer() {97, 98}, Keys.Add, Keys.Subtract)
                   f.EnableResponse(False)
                   btnResume.PerformClick()
                   Assert.Equal(Response.rResumeCommand, Answer(f))
                   Key(f, Keys.Add)
                   Assert.Equal(Response.rResumeCommand, Answer(f))
                   Key(f, Keys.Subtract)
                   Assert.Equal(Response.rRepeatCommand, Answer(f))
                   ' resume and repeat are off while responses are due, abort never is
                   f.EnableResponse(True)
                   btnResume.PerformClick()
                   Key(f, Keys.Subtract)
                   Assert.Equal(-1, Answer(f))
                   f.DisableResponse()
                   Btn(f, "Abbrechen").PerformClick()
                   Assert.Equal(Response.rAbortCommand, Answer(f))
                   Key(f, Keys.Escape)
                   Assert.Equal(Response.rAbortCommand, Answer(f))
                   Form0()
               End Sub)
    End Sub

    <Fact> Public Sub InitRefusesWhatItCannotShow()
        Ui.Run(Sub()
                   Dim f As frmExp = Form0()
                   Assert.Contains("mode 1", f.Init(1, 2, 2, 0))
                   Assert.Contains("10 response buttons", f.Init(0, 10, 2, 0))
                   Assert.Contains("0 response buttons", f.Init(0, 0, 2, 0))
                   Assert.Contains("10 intervals", f.Init(0, 2, 10, 0))
                   Assert.Contains("3 responses and 2 intervals", f.Init(3, 3, 2, 0))
                   ' a refusal leaves the form as it was
                   Assert.NotNull(Btn(f, "Erstes lauter"))
                   ' OnExpShow shows the text and stops
                   Dim lAFC As Integer = glExpAFC(0)
                   Try
                       glExpAFC(0) = 12
                       Events.OnExpShow(0, My.MyProject.Forms.frmMain.GetExpRect())
                   Finally
                       glExpAFC(0) = lAFC
                   End Try
                   Assert.Equal(New String() {"Response form: 12 response buttons cannot be shown (1 to 9)."}, Ui.Boxes.ToArray())
                   Assert.Equal("", f.Init(0, 9, 0, 0))
                   Form0()
               End Sub)
    End Sub

    <Fact> Public Sub AdaptiveLoudnessRunsOneItemToItsEnd()
        Ui.Run(Sub()
                   Dim f As frmExp = Form0()
                   Dim btnResume As Button = Btn(f, "Start")
                   Dim btnFirst As Button = Btn(f, "Erstes lauter")
                   gNta = 2
                   gNtaCalc = 2
                   gStimLength = 20
                   ' steps of 1 % of the range keep the random walk of the staircase inside it
                   gStepSizeBegin = 1
                   gStepSizeEnd = 1
                   For i As Integer = 0 To 11
                       gfreqParL(i).sTHR = 0 : gfreqParL(i).sMCL = 1000
                       gfreqParR(i).sTHR = 0 : gfreqParR(i).sMCL = 1000
                   Next
                   Output.Connect()
                   gPulseRem = New Object() {"0"}
                   gDecRule = New Object() {"0"}
                   gAmpL = New Object() {"500"}
                   gAmpR = New Object() {"500"}
                   Assert.Equal(0, Events.OnCreateItemList())
                   ' the play order is random, so the first button gives both normalized answers
                   Ui.Tick = Sub()
                                 If btnResume.Enabled Then
                                     btnResume.PerformClick()
                                 ElseIf btnFirst.Enabled Then
                                     btnFirst.PerformClick()
                                 End If
                             End Sub
                   Assert.Equal("", Events.OnStartExperiment(0))
                   Assert.Equal(clsItemList.Status.FinishedOK, ItemList.ItemStatus(0))
                   Assert.Matches("^\[\S+ \S+\]$", ItemList.Item(0, "THR"))
                   Assert.Matches("^\[\S+ \S+\]$", ItemList.Item(0, "STD"))
                   Assert.Contains("#TAs for calc: 2", ItemList.Item(0, "DESCRIPTION"))
                   ' presented again before its answer is recorded: the unanswered entry is replaced
                   Dim szAmps As String = ItemList.Item(0, "AMPS")
                   ItemList.Item(0, "AMPS") = szAmps & " [1 2]"
                   Dim szL As String = "", szR As String = "", szRefL As String = "", szRefR As String = ""
                   Create.CreateStimSequence(0, szL, szR, szRefL, szRefR)
                   Assert.Matches("^" & Text.RegularExpressions.Regex.Escape(szAmps) & " \[\S+ \S+\]$", ItemList.Item(0, "AMPS"))
               End Sub)
    End Sub
End Class
