Option Explicit On

''' <summary>
''' The Results menu (Result.Execute), the result tables, the loudness-model form and clsLoudSca
''' </summary>
Public Class ResultTests
    ''' <summary>
    ''' Counter for the CSV helper, shared by every test in the class, so each written model file
    ''' gets a new name (m1.csv, m2.csv, …).
    ''' </summary>
    Private Shared lFile As Integer

    ''' <summary>Fills the item list: szCols and each row are ","-separated.</summary>
    Private Shared Sub Items(ByVal szCols As String, ByVal ParamArray szRows() As String)
        ' The row count is set from szRows first. Each row then writes its cells into the columns
        ' in szCols order. Fewer cells leave later columns untouched; more cells than columns
        ' index past c and throw.
        Dim c() As String = Split(szCols, ",")
        ItemList.ItemCount = szRows.Length
        For i As Integer = 0 To UBound(szRows)
            Dim v() As String = Split(szRows(i), ",")
            For j As Integer = 0 To UBound(v)
                ItemList.Item(i, c(j)) = v(j)
            Next
        Next
    End Sub

    ''' <summary>
    ''' What lIndex opens depends on the type. For type 0, for instance, 3 gives the mean per
    ''' condition and 4 the overall mean.
    ''' </summary>
    Private Shared Sub Run(ByVal lType As Integer, ByVal lIndex As Integer)
        INISettings.glExpType = lType
        Result.Execute(lIndex)
    End Sub

    ''' <summary>The rows of the newest result table; closes it.</summary>
    Private Shared Function Table() As String()
        ' Joins every cell of each row with "," and closes the form, so the next call reads the
        ' next table opened.
        Dim f As frmResult = Application.OpenForms.OfType(Of frmResult)().Last()
        Dim l As New List(Of String)
        For Each lvi As ListViewItem In f.ResultList.View.Items
            l.Add(String.Join(",", lvi.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text)))
        Next
        f.Close()
        Return l.ToArray()
    End Function

    ''' <summary>
    ''' Several Results entries work on the selected rows of the main list.
    ''' </summary>
    Private Shared Sub SelectAll()
        For Each lvi As ListViewItem In My.MyProject.Forms.frmMain.lvItems.Items
            lvi.Selected = True
        Next
    End Sub

    ''' <summary>A CSV line of lCols cells: sz from the left, szLast in the last one.</summary>
    Private Shared Function Line(ByVal lCols As Integer, ByVal szLast As String, ByVal ParamArray sz() As String) As String
        ' Cells not filled from sz stay Nothing and join as empty text. For example, Line(5, "x",
        ' "a", "b") gives "a,b,,,x". If sz is longer than lCols, CopyTo throws.
        Dim c(lCols - 1) As String
        sz.CopyTo(c, 0)
        c(lCols - 1) = szLast
        Return String.Join(",", c)
    End Function

    ''' <summary>Writes a CSV file; electrodes get THR 10 and MCL 90.</summary>
    Private Shared Function Csv(ByVal ParamArray szLines() As String) As String
        ' Every one of the 12 electrodes of both ears gets THR 10 and MCL 90. These limits produce
        ' the above-MCL and below-THR errors in the tests.
        For i As Integer = 0 To 11
            gfreqParL(i).sTHR = 10 : gfreqParL(i).sMCL = 90
            gfreqParR(i).sTHR = 10 : gfreqParR(i).sMCL = 90
        Next
        lFile += 1
        Csv = IO.Path.Combine(CurDir(), "m" & lFile & ".csv")
        IO.File.WriteAllLines(Csv, szLines)
    End Function

    ''' <summary>Header of the new layouts.</summary>
    Private Shared Function Head(ByVal lCols As Integer) As String
        ' The new layouts keep Spec in the last column, after Nr, El L, El R and Fit Type.
        Return Line(lCols, "Spec", "Nr", "El L", "El R", "Fit Type")
    End Function

    ''' <summary>A loaded model; m: 0 monL, 1 monR, 2 monLR, 3 binaural.</summary>
    Private Shared Function Model(ByVal m As Integer, ByVal szFile As String) As clsLoudSca
        Model = New clsLoudSca(m)
        ' An empty string means the file loaded without error.
        Assert.Equal("", Model.Load(szFile))
    End Function

    <Fact> Public Sub ResultsTable()
        Ui.Run(Sub()
                   ' The second row's empty THR and STD cells must come through as empty cells.
                   Items("INDEX,PULSE REMOVAL,DEC. RULE,THR,STD", "1,5,0,[1 2],[0 1]", "2,10,1,,")
                   Run(0, 0)
                   Assert.Equal(New String() {"1,5,0,[1 2],[0 1]", "2,10,1,,"}, Table())
               End Sub)
    End Sub

    <Fact> Public Sub ReCalcPairs()
        Ui.Run(Sub()
                   ' Only the last 2 turnarounds enter the calculation, as the description written
                   ' below confirms.
                   INISettings.gconstExp(4).varValue = 2
                   ' Row 0 has three turnaround pairs, so the last two, [3 20] and [5 30], give a
                   ' mean of [4 25]. The population deviation is [1 5], e.g. |3 − 4| = 1. Row 1
                   ' has none.
                   Items("TURNAROUNDS", "[1 10] [3 20] [5 30]", "")
                   SelectAll()
                   ' Answers the confirmation box with Yes.
                   Ui.szAnswer = "Yes"
                   Run(0, 2)
                   Assert.Equal("[4 25]", ItemList.Item(0, "THR"))
                   Assert.Equal("[1 5]", ItemList.Item(0, "STD"))
                   Assert.Equal(" #TAs for calc: 2", ItemList.Item(0, "DESCRIPTION"))
                   Assert.Equal(2, Ui.Boxes.Count)
                   ' The empty row 1 is reported in the first box; the summary box lists the
                   ' recalculated Index # 2.
                   Assert.Contains("item index 1 will", Ui.Boxes(0))
                   Assert.EndsWith("calculated: " & vbCrLf & vbCrLf & "Index # 2", Ui.Boxes(1))
               End Sub)
    End Sub

    Private Shared Sub Thresholds()
        ' Four thresholds, one condition per pulse removal and decision rule pair. The fourth row
        ' is marked "Std very high".
        Items("PULSE REMOVAL,DEC. RULE,THR,DESCRIPTION", "1,0,[10 20],", "1,0,[20 40],", "1,1,[30 30],", "1,0,[99 99],Std very high")
    End Sub

    <Fact> Public Sub MeanPerCondition()
        Ui.Run(Sub()
                   Thresholds()
                   Run(0, 3)
                   ' Rule 0 has three rows but only two enter the mean: [10 20] and [20 40] give
                   ' 15 and 30 with population deviations 5 and 10. The marked [99 99] row is left
                   ' out, giving "2,3". Rule 1 has the single row [30 30].
                   Assert.Equal(New String() {"1,1,0,15,30,5,10,2,3", "2,1,1,30,30,0,0,1,1"}, Table())
               End Sub)
    End Sub

    <Fact> Public Sub MeanAll()
        Ui.Run(Sub()
                   Thresholds()
                   Run(0, 4)
                   ' Across the three unmarked rows, left 10, 20, 30 and right 20, 40, 30 give
                   ' means 20 and 30. Both population deviations are √(200/3) ≈ 8.165, shown as
                   ' 8.2; 3 of 4 rows are used.
                   Assert.Equal(New String() {"1,1,20,30,8.2,8.2,3,4"}, Table())
               End Sub)
    End Sub

    <Fact> Public Sub ResultsTableDA()
        Ui.Run(Sub()
                   Items("PULSE REMOVAL,AMP L,AMP R,LOUDNESS,THR", "2,100,110,50,", "5,100,110,50,200", "5,100,110,50,400", "2,100,110,50,300")
                   ' an unfinished first row does not split the group of rows 2 and 3
                   For i As Integer = 1 To 3
                       ItemList.ItemStatus(i) = clsItemList.Status.FinishedOK
                   Next
                   Run(1, 0)
                   ' Removal 5 averages 200 and 400 to 300 with deviation 100 over 2 rows. Removal
                   ' 2 has only row 3: 300, 0, 1 row.
                   Assert.Equal(New String() {"1,2,100,110,50,300,0,1", "2,5,100,110,50,300,100,2"}, Table())
               End Sub)
    End Sub

    <Fact> Public Sub ReCalcSingle()
        Ui.Run(Sub()
                   INISettings.gconstExp(4).varValue = 2
                   ' Row 0's last two turnarounds, 5 and 7, give a threshold of 6 and a deviation
                   ' of 1. Row 1 has only one turnaround, so its THR stays empty and a box reports
                   ' it.
                   Items("TURNAROUNDS", "1 3 5 7", "4")
                   SelectAll()
                   Ui.szAnswer = "Yes"
                   Run(1, 2)
                   Assert.Equal("6", ItemList.Item(0, "THR"))
                   Assert.Equal("1", ItemList.Item(0, "STD"))
                   Assert.Equal("", ItemList.Item(1, "THR"))
                   Assert.Equal("Not enough Turnarounds available for calculation!", Ui.Boxes(1))
               End Sub)
    End Sub

    <Fact> Public Sub PercentCorrectSavedAsCsv()
        Ui.Run(Sub()
                   ' The fourth row has an empty CORRECT cell, so the ITD 200 group counts one
                   ' item. A missing LOUDNESS column shows as 0.
                   Items("PULSE REMOVAL,ITD,AMP L,AMP R,CORRECT", "5,100,10,20,1", "5,100,10,20,0", "5,200,10,20,1", "5,200,10,20,")
                   Run(2, 0)
                   Dim f As frmResult = Application.OpenForms.OfType(Of frmResult)().Last()
                   Dim szFile As String = f.GetFileName()
                   Assert.Equal(IO.Path.Combine(CurDir(), "result_correct.csv"), szFile)
                   Assert.Equal("", f.SaveCSV(szFile))
                   Assert.Equal(New String() {"Index,Pulse Removal,ITD,AMPS,Loudness,# of Items,# of Correct,% Correct", _
                       "1,5,100,[10 20],0,2,1,50", "2,5,200,[10 20],0,1,1,100"}, IO.File.ReadAllLines(szFile))
                   f.Close()
               End Sub)
    End Sub

    <Fact> Public Sub ResponseDistribution()
        Ui.Run(Sub()
                   ' Only 0 (Left) and 1 (Right) are counted, so "5" and "" are left out and
                   ' percentages are taken over 3 items, e.g. 2/3 = 66.67%.
                   Items("RESPONSE", "0", "1", "1", "5", "")
                   Run(3, 1)
                   Assert.Equal("Left:" & vbTab & "1 items" & vbTab & "33.33%" & vbCrLf & "Right:" & vbTab & "2 items" & vbTab & "66.67%", Ui.Boxes.Single())
               End Sub)
    End Sub

    <Fact> Public Sub LoudnessModelConvertsCheckedItems()
        Ui.Run(Sub()
                   ' A binaural model with 23 columns and a right-only model with 14, both for
                   ' pulse removal 5 and electrode 1.
                   Dim szBin As String = Csv(Head(23), Line(23, "5", "1", "1", "1", "0", "2", "-10", "0", "1", "0"))
                   Dim szMonR As String = Csv(Head(14), Line(14, "5", "1", "0", "1", "0", "1", "-20"))
                   ' A row with a LOUDNESS value gets amplitudes; a row with amplitudes but no
                   ' LOUDNESS gets a loudness. Row 2 uses pulse removal 10.
                   Items("PULSE REMOVAL,LOUDNESS,AMP L,AMP R", "5,80,,", "5,,30,40", "10,50,,", "5,,95,40")
                   Run(1, 3)
                   Dim f As frmLoadLoudnessModel = My.MyProject.Forms.frmLoadLoudnessModel
                   ' The form lists each pulse removal once, in order of appearance; only 5 is
                   ' checked.
                   Assert.Equal(New Object() {"5", "10"}, f.ChListBoxPulseRem.Items.Cast(Of Object)().ToArray())
                   f.ChListBoxPulseRem.SetItemChecked(0, True)
                   ' open: only activated
                   Run(2, 2)
                   Assert.Equal(2, f.ChListBoxPulseRem.Items.Count)
                   ' The missing file gives the first box and changes nothing.
                   f.LoadFile(IO.Path.Combine(CurDir(), "none.csv"))
                   f.LoadFile(szBin)
                   Assert.Equal("45", ItemList.Item(0, "AMP L"))
                   Assert.Equal("80", ItemList.Item(0, "AMP R"))
                   Assert.Equal("50", ItemList.Item(1, "LOUDNESS"))
                   ' Row 2's pulse removal 10 is not checked, so it stays untouched. Row 3's left
                   ' amplitude 95 is above the MCL of 90, so its LOUDNESS stays empty and the
                   ' error box names Index # 4.
                   Assert.Equal("", ItemList.Item(2, "AMP L"))
                   Assert.Equal("", ItemList.Item(3, "LOUDNESS"))
                   ' monR: only the right ear
                   f.cboMode.SelectedIndex = 2
                   ' Row 0 needs amplitude 80 + 20 = 100, above MCL, so AMP R keeps 80 and a box
                   ' names Index # 1. Row 1 now has loudness 50, so AMP R becomes 70 while AMP L
                   ' stays 30. Row 3's right amplitude 40 gives loudness 20.
                   f.LoadFile(szMonR)
                   Assert.Equal("80", ItemList.Item(0, "AMP R"))
                   Assert.Equal("30", ItemList.Item(1, "AMP L"))
                   Assert.Equal("70", ItemList.Item(1, "AMP R"))
                   Assert.Equal("20", ItemList.Item(3, "LOUDNESS"))
                   f.Close()
                   Assert.StartsWith("Load :File not found", Ui.Boxes(0))
                   Assert.EndsWith(vbCrLf & "Index # 4: GetLoudness: Amplitude is above MCL.", Ui.Boxes(1))
                   Assert.EndsWith(vbCrLf & "Index # 1: GetAmp: The Amplitude is above MCL.", Ui.Boxes(2))
               End Sub)
    End Sub

    <Fact> Public Sub LoadLayouts()
        Ui.Run(Sub()
                   ' old monaural layout: A, B, L0 in columns 3 to 5, no spec
                   Dim m As clsLoudSca = Model(0, Csv(Line(12, "", "Nr", "El L", "El R", "A"), Line(12, "", "1", "1", "0", "1", "0")))
                   Dim sAmp As Double
                   Assert.Equal("", m.GetAmp(40, sAmp, 1, ""))
                   Assert.Equal(40, sAmp)
                   ' new monaural layouts, both ears for monLR
                   Model(2, Csv(Head(14), Line(14, "", "1", "1", "1", "0")))
                   Model(2, Csv(Head(14), Line(14, "", "1", "1", "1", "1")))
                   m = Model(2, Csv(Head(10), Line(10, "", "1", "1", "1", "2")))
                   ' A monLR model needs a channel argument. The call without one fails.
                   Assert.Equal("GetAmp: FindFitPar: Please specify a valid channel (lCh). The mode requires lCh!", m.GetAmp(40, sAmp, 1, ""))
                   Model(3, Csv(Head(15), Line(15, "", "1", "1", "1", "2")))
                   ' wrong column count, missing ear
                   Dim szErr As String = "CSV file has not the right format for file format no. "
                   ' The format number in the message is the mode passed to clsLoudSca; 13 columns
                   ' do not fit mode 0.
                   Assert.Equal(szErr & "0", New clsLoudSca(0).Load(Csv(Head(13), Line(13, "", "1", "1", "1", "0"))))
                   Assert.Equal(szErr & "3", New clsLoudSca(3).Load(Csv(Head(14), Line(14, "", "1", "1", "1", "0"))))
                   ' A row with no right electrode cannot load in the right-only or both-ears
                   ' mode, and a binaural row without it fails as well.
                   Dim szLeft As String = Csv(Head(14), Line(14, "", "1", "1", "0", "0"))
                   Assert.Equal(szErr & "1", New clsLoudSca(1).Load(szLeft))
                   Assert.Equal(szErr & "2", New clsLoudSca(2).Load(szLeft))
                   Assert.Equal(szErr & "3", New clsLoudSca(3).Load(Csv(Head(15), Line(15, "", "1", "1", "0", "2"))))
               End Sub)
    End Sub

    ''' <summary>monL model: spec "lin" L = amp - 20, "exp" L = exp(0.05 amp), "pow" L = 0.01 (amp^2 - 10^2).</summary>
    Private Shared Function Fits() As clsLoudSca
        ' Electrode 1 has three fits, one per spec. The "pow" fit carries its spec in the last
        ' cell, because it fills more columns.
        Fits = Model(0, Csv(Head(14), Line(14, "lin", "1", "1", "0", "0", "1", "-20"), _
            Line(14, "exp", "2", "1", "0", "1", "1", "0.05"), Line(14, "", "3", "1", "0", "2", "0.01", "2", "0", "10", "0", "pow")))
    End Function

    <Fact> Public Sub ConversionsPerFitType()
        Ui.Run(Sub()
                   Dim m As clsLoudSca = Fits()
                   Dim sL As Double, sAmp As Double
                   For Each sz As String In New String() {"lin", "exp", "pow"}
                       ' Each spec must turn amplitude 60 into a loudness and back to 60 within 9
                       ' decimals. The last one, "pow", gives 0.01·(3600 − 100) = 35.
                       Assert.Equal("", m.GetLoudness(60, sL, 1, sz))
                       Assert.Equal("", m.GetAmp(sL, sAmp, 1, sz))
                       Assert.Equal(60, sAmp, 9)
                   Next
                   Assert.Equal(35, sL, 9)
                   ' Loudness 80 needs amplitude 80 + 20 = 100, above MCL 90. With "exp", loudness
                   ' 1 needs ln(1)/0.05 = 0, below THR 10.
                   Assert.Equal("GetAmp: The Amplitude is above MCL.", m.GetAmp(80, sAmp, 1, "lin"))
                   Assert.Equal("GetAmp: The Amplitude is below THR.", m.GetAmp(1, sAmp, 1, "exp"))
                   Assert.Equal("GetAmp: Loudness is above 100. L =< 100", m.GetAmp(101, sAmp, 1, "pow"))
                   ' A negative loudness is not an error. The result is THR 10 rather than −1 + 20
                   ' = 19.
                   Assert.Equal("", m.GetAmp(-1, sAmp, 1, "lin"))
                   Assert.Equal(10, sAmp)
                   Assert.Equal("GetLoudness: Amplitude is above MCL.", m.GetLoudness(91, sL, 1, "lin"))
                   Assert.Equal("GetLoudness: Amplitude is below THR.", m.GetLoudness(9, sL, 1, "lin"))
                   Assert.StartsWith("GetLoudness: Loudness is < 0.", m.GetLoudness(15, sL, 1, "lin"))
                   Assert.Equal("GetAmp: Electrode 1 not found", m.GetAmp(50, sAmp, 1, "none"))
                   ' With Extrapolate set, the MCL and THR limits are lifted: loudness 110 gives
                   ' 130 and amplitude 15 gives −5. Loudness above 100 is still refused.
                   m.Extrapolate = True
                   Assert.Equal("", m.GetAmp(110, sAmp, 1, "lin"))
                   Assert.Equal(130, sAmp)
                   Assert.Equal("", m.GetLoudness(15, sL, 1, "lin"))
                   Assert.Equal(-5, sL)
                   Assert.StartsWith("GetLoudness: Loudness is > 100.", m.GetLoudness(130, sL, 1, "lin"))
               End Sub)
    End Sub

    <Fact> Public Sub CheckLoudnessAndSetFitPar()
        Ui.Run(Sub()
                   Dim m As clsLoudSca = Fits()
                   ' Loudness 50 needs amplitude 70, inside 10..90. Loudness 80 needs 100 and
                   ' fails, 101 exceeds the range, and electrode 2 has no fit.
                   Assert.True(m.CheckLoudness(50, 1, "lin"))
                   Assert.False(m.CheckLoudness(80, 1, "lin"))
                   Assert.False(m.CheckLoudness(101, 1, "lin"))
                   Assert.False(m.CheckLoudness(50, 2, "lin"))
                   m.Extrapolate = True
                   ' With Extrapolate set, even electrode 2, which has no fit, passes.
                   Assert.True(m.CheckLoudness(200, 2, "lin"))
                   Assert.Equal("SetFitPar: Right electrode cannot be set when monaural left mode is used!", m.SetFitPar(1, 0, 1, "", 1, 0))
                   Assert.Equal("SetFitPar: Left electrode cannot be set when monaural right mode is used!", New clsLoudSca(1).SetFitPar(1, 0, 0, "", 1, 0))
                   Assert.StartsWith("SetFitParBin: Invalid mode", New clsLoudSca(2).SetFitParBin(1, 1, 0, "", 1, 0, 1, 0))
               End Sub)
    End Sub

    <Fact> Public Sub SetFitParStoresFitsThatAreFound()
        Ui.Run(Sub()
                   Dim m As clsLoudSca = Fits()
                   Dim sAmp As Double, sL As Double
                   ' after the three loaded fits, with the electrode's MCL
                   Assert.Equal("", m.SetFitPar(2, 0, 0, "lin", 1, -30))
                   Assert.Equal("", m.GetAmp(40, sAmp, 2, "lin"))
                   Assert.Equal(70, sAmp)
                   ' after UnLoad no fit is found, and a new one takes the first slot
                   m.UnLoad()
                   Assert.Equal("GetLoudness: Electrode 1 not found", m.GetLoudness(50, sL, 1, "lin"))
                   Assert.Equal("", m.SetFitPar(3, 0, 0, "lin", 1, -10))
                   Assert.Equal("", m.GetAmp(40, sAmp, 3, "lin"))
                   Assert.Equal(50, sAmp)
                   Assert.Equal("GetAmp: Electrode 1 not found", m.GetAmp(40, sAmp, 1, "lin"))
                   ' a fresh binaural model, both ears
                   m = New clsLoudSca(3)
                   ' Each call sets both ears at once. Ear 0 of the first call (−20) gives 40 + 20
                   ' = 60 for electrode 1, and ear 1 of the second call (−40) gives 40 + 40 = 80
                   ' for electrode 4.
                   Assert.Equal("", m.SetFitParBin(1, 2, 0, "", 1, -20, 1, -10))
                   Assert.Equal("", m.SetFitParBin(3, 4, 0, "", 1, -30, 1, -40))
                   Assert.Equal("", m.GetAmp(40, sAmp, 1, "", 0))
                   Assert.Equal(60, sAmp)
                   Assert.Equal("", m.GetAmp(40, sAmp, 4, "", 1))
                   Assert.Equal(80, sAmp)
               End Sub)
    End Sub
End Class
