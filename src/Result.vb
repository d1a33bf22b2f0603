''' <summary>
''' Turns the shared item list of experiment rows into result views: summary tables in frmResult
''' windows, THR and STD recalculation written back into the list, staircase plots sent through
''' Matlab, a response count in a message box, and the loudness-model form. Execute is the single
''' entry point; it routes a menu index to one routine according to INISettings.glExpType. Every
''' routine reads FWintern.ItemList directly, and the grouping tables use the private Item structure
''' as an accumulator. The recalculation and plotting routines both depend on the global gNtaCalc.
''' ReCalcThrStdForItem refreshes it from the settings before computing, while PlotStaircase uses
''' whatever value it last held.
''' </summary>
Module Result

#Region "interface to user"
    ''' <summary>
    ''' Routes a result-menu index to a routine, first by experiment type and then by index; types 2
    ''' and 3 share one menu. Any type or index without a matching Case does nothing, and lIndex is
    ''' only read.
    ''' </summary>
    Public Sub Execute(ByRef lIndex As Integer)

        Select Case INISettings.glExpType

            Case 0

                Select Case lIndex

                    ' 1st Result Entry
                    Case 0
                        ExpSuite.Result.ShowResultsTable()

                    ' 2nd Result Entry
                    Case 1
                        ExpSuite.Result.PlotStaircase()

                    Case 2
                        ExpSuite.Result.ReCalcThrStdForItem()

                    Case 3
                        ExpSuite.Result.CalcMeanThrPerCondition()

                    Case 4
                        ExpSuite.Result.CalcMeanThrAll()

                End Select

            Case 1

                Select Case lIndex

                    Case 0
                        ExpSuite.Result.ShowResultsTableDA()

                    Case 1
                        ExpSuite.Result.PlotStaircase()

                    Case 2
                        ExpSuite.Result.ReCalcThrStdForItem()

                    Case 3
                        ExpSuite.Result.LoadLoudnessModel()

                End Select

            Case 2, 3
                Select Case lIndex

                    Case 0
                        ExpSuite.Result.ShowCorrectPercentage()

                    Case 1
                        ExpSuite.Result.ResponseDistribution()

                    Case 2
                        ExpSuite.Result.LoadLoudnessModel()

                End Select

        End Select

    End Sub
#End Region

#Region "Discrimination, Adaptive Exp"

    ''' <summary>
    ''' Accumulator row for the grouping routines. Each routine fills only the fields that form its
    ''' grouping key plus its own counters and value lists, leaving the rest at their defaults.
    ''' </summary>
    Private Structure Item

        ' Data from input list
        ' ITD add 3-may-2006
        ' Response instead of Correct (add 15-jun-2006)
        ' DecRule added 8-jul-2006
        ' THRl, THRr added 22-jan-2008
        Dim sPulseRem As Double
        ''' <summary>
        ''' ITD value; part of the grouping key in ShowCorrectPercentage and the last sort key in
        ''' SortArray.
        ''' </summary>
        Dim sITD As Double
        ''' <summary>
        ''' Amplitude pair as text "[L R]", compared as a string both for grouping and for sorting.
        ''' </summary>
        Dim szAmps As String
        Dim sLoudness As Double
        ''' <summary>
        ''' Sum of CORRECT values for a group in ShowCorrectPercentage; divided by lNr for the
        ''' percentage.
        ''' </summary>
        Dim lCorrect As Integer
        ''' <summary>
        ''' Decision rule; the second grouping key in CalcMeanThrPerCondition.
        ''' </summary>
        Dim lDecRule As Integer
        ''' <summary>
        ''' Left threshold parsed from the "[L R]" THR text of the current row.
        ''' </summary>
        Dim lTHRL As Double
        Dim lTHRR As Double
        Dim sResponse As Double

        ' Data from Output file
        Dim sListL() As Double
        ''' <summary>
        ''' Right thresholds of every valid row in a group, kept parallel to sListL.
        ''' </summary>
        Dim sListR() As Double
        ''' <summary>
        ''' In the grouping routines this counts the rows added to a group: a new group starts at 1
        ''' and each match adds 1. It also sets the upper bound for the next ReDim Preserve of the
        ''' value lists.
        ''' </summary>
        Dim lNr As Long 'number of single files - 1

        ' 2007/05/04 
        Dim lList() As Integer
        Dim lChannel As Integer
        'add 02-aug-2007
        Dim lNrTotal As Integer

        ' 2008-04-24
        Dim AmpL As Double
        Dim AmpR As Double
        ''' <summary>
        ''' Thresholds collected for one group in ShowResultsTableDA. The first comes from the
        ''' scratch item, and later ones are appended at index lNr.
        ''' </summary>
        Dim lThr() As Double
    End Structure

    ''' <summary>
    ''' Groups finished rows that have a THR entry by their combination of pulse removal, left and
    ''' right amplitude, and loudness. For each group it shows the mean and population standard
    ''' deviation of THR and the row count. Matching is a linear search over the lNI groups built so
    ''' far.
    ''' </summary>
    Private Sub ShowResultsTableDA()
        Dim lResTab As New frmResult()
        Dim lTmpItem As Item
        Dim sIdxList() As Result.Item
        Dim lFound As Integer
        Dim lNI As Integer
        Dim lIdx As Integer
        Dim i As Integer
        Dim sStd As Double
        Dim sMean As Double

        Dim ItList As clsItemList = FWintern.ItemList

        ' init the frmResult table
        lResTab.Init()

        ' An empty item list returns before any window is shown.
        If ItList.ItemCount = 0 Then
            Exit Sub
        Else


            ' create first result list:
            ReDim sIdxList(ItList.ItemCount - 1)
            ' sIdxList was sized for the worst case of one group per row; it is trimmed to lNI
            ' after this loop.
            For i = 0 To ItList.ItemCount - 1


                ' first get the current values
                lTmpItem.sPulseRem = Val(ItList.Item(i, "PULSE REMOVAL"))
                lTmpItem.AmpL = Val(ItList.Item(i, "AMP L"))
                lTmpItem.AmpR = Val(ItList.Item(i, "AMP R"))
                lTmpItem.sLoudness = Val(ItList.Item(i, "LOUDNESS"))

                ' only add if item was finished successfully and if Thr field is filled in with a valid value!
                If ItList.ItemStatus(i) = clsItemList.Status.FinishedOK And ItList.Item(i, "THR") <> "" Then


                    ' check if this combination does already exist
                    ReDim Preserve lTmpItem.lThr(0)
                    ' Rows that are not FinishedOK, or that have an empty THR, are skipped and
                    ' appear in no count. The scratch item carries the current THR as a
                    ' one-element list: a new group takes this array, and a match appends its
                    ' single value.
                    lTmpItem.lThr(0) = Val(ItList.Item(i, "THR"))

                    lFound = 0
                    If lNI > 0 Then
                        ' only the lNI groups filled so far; each holds finished items with a THR
                        For lIdx = 0 To lNI - 1
                                With sIdxList(lIdx)

                                    If _
                                    .sPulseRem = lTmpItem.sPulseRem And _
                                    .AmpL = lTmpItem.AmpL And .AmpR = lTmpItem.AmpR And _
                                    .sLoudness = lTmpItem.sLoudness Then
                                        lFound = 1
                                    End If
                                End With
                            ' Stops at the first matching group so that lIdx still points at it
                            ' for the append below.
                            If lFound Then Exit For
                        Next
                    End If

                    If lFound = 0 Then
                        ' if not, add it and increment lCount
                        With sIdxList(lNI)
                            ' A new group goes into the next free slot, lNI, which then advances.
                            .sPulseRem = lTmpItem.sPulseRem
                            .AmpL = lTmpItem.AmpL
                            .AmpR = lTmpItem.AmpR
                            .sLoudness = lTmpItem.sLoudness
                            .lThr = lTmpItem.lThr
                            .lNr = 1
                        End With
                        lNI = lNI + 1
                    Else
                        ' if yes, increse lNr or add column sCorrect and lNr
                        With sIdxList(lIdx)
                            ' lNr is the current count, so growing the array to upper bound lNr
                            ' makes room for exactly one more value, at index lNr.
                            ReDim Preserve .lThr(.lNr)
                            .lThr(.lNr) = lTmpItem.lThr(0)
                            .lNr = .lNr + 1
                        End With
                    End If
                End If
            Next


            ItList = Nothing
            ' now display them
            If lNI = 0 Then
                ' Reached when every row was skipped by the status or THR check.
                MsgBox("There is no valid item in the current item list.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                lResTab = Nothing
                Exit Sub
            Else
                ' Drops the unused tail so that SortArray and the display see only real groups.
                ' Because szAmps and sITD are never set here, the sort orders groups by pulse
                ' removal alone.
                ReDim Preserve sIdxList(lNI - 1)
                ' call sort here
                SortArray(sIdxList)

                With lResTab.ResultList
                    .AddCol("Index", clsItemList.ItemListFlags.ifString)
                    .AddCol("Pulse Removal", clsItemList.ItemListFlags.ifString)
                    .AddCol("Amp L", clsItemList.ItemListFlags.ifString)
                    .AddCol("Amp R", clsItemList.ItemListFlags.ifString)
                    .AddCol("Loudness", clsItemList.ItemListFlags.ifString)
                    .AddCol("Thr", clsItemList.ItemListFlags.ifString)
                    .AddCol("Std", clsItemList.ItemListFlags.ifString)
                    .AddCol("# of Items", clsItemList.ItemListFlags.ifString)

                    .ItemCount = lNI

                    For lIdx = 0 To lNI - 1

                        .Item(lIdx, "Index") = TStr(lIdx + 1)
                        .Item(lIdx, "Pulse Removal") = TStr(sIdxList(lIdx).sPulseRem)
                        .Item(lIdx, "AMP L") = TStr(sIdxList(lIdx).AmpL)
                        .Item(lIdx, "AMP R") = TStr(sIdxList(lIdx).AmpR)
                        .Item(lIdx, "Loudness") = sIdxList(lIdx).sLoudness
                        .Item(lIdx, "# of Items") = TStr(sIdxList(lIdx).lNr)

                        sMean = 0
                        ' After the sum loop, i equals the number of thresholds, so dividing by i
                        ' gives the mean. Example: thresholds 4, 6 and 8 sum to 18, i ends at 3,
                        ' and the mean is 6.
                        For i = 0 To GetUbound(sIdxList(lIdx).lThr)
                            sMean += sIdxList(lIdx).lThr(i)
                        Next
                        sMean /= i
                        .Item(lIdx, "Thr") = TStr(Math.Round(sMean, 2))

                        sStd = 0
                        ' The deviations are taken from the mean just computed, before it is
                        ' rounded for display.
                        For i = 0 To GetUbound(sIdxList(lIdx).lThr)
                            sStd += Math.Pow(sIdxList(lIdx).lThr(i) - sMean, 2)
                        Next
                        ' Divides by the count, not the count minus one, giving a population
                        ' standard deviation. For 4, 6 and 8 the squared deviations 4, 0 and 4
                        ' give sqrt(8/3), about 1.63.
                        sStd = Math.Sqrt(sStd / i)
                        .Item(lIdx, "Std") = TStr(Math.Round(sStd, 2))

                    Next lIdx

                End With

                lResTab.Text = "Discrimination, Adaptive: Percentage Correct"
                lResTab.PostFix = "correct"
                lResTab.Show()
                lResTab.SetOptimalColWidth()

            End If
        End If

    End Sub

    ''' <summary>
    ''' Groups rows with a non-empty CORRECT entry by pulse removal, ITD, amplitude text and
    ''' loudness, sums CORRECT per group, and shows the percentage. Unlike ShowResultsTableDA, it
    ''' does not check the item status.
    ''' </summary>
    Private Sub ShowCorrectPercentage()

        Dim lResFrm As New frmResult()
        Dim lTmpItem As Item
        Dim sIdxList() As Result.Item
        Dim lFound As Integer
        Dim lNI As Integer
        Dim lIdx As Integer
        Dim i As Integer

        Dim ItemList As clsItemList = FWintern.ItemList

        ' init the frmResult table
        lResFrm.Init()

        If ItemList.ItemCount = 0 Then
            Exit Sub
        Else


            ' create first result list:
            ReDim sIdxList(ItemList.ItemCount - 1)
            For i = 0 To ItemList.ItemCount - 1


                ' first get the current values
                lTmpItem.sPulseRem = Val(ItemList.Item(i, "PULSE REMOVAL"))
                lTmpItem.sITD = Val(ItemList.Item(i, "ITD"))

                lTmpItem.AmpL = Val(ItemList.Item(i, "AMP L"))
                lTmpItem.AmpR = Val(ItemList.Item(i, "AMP R"))
                ' Builds the "[L R]" text from the parsed numbers, so amplitude fields that differ
                ' only in number formatting, such as "5.0" and "5", give the same text.
                lTmpItem.szAmps = "[" & lTmpItem.AmpL.ToString & " " & lTmpItem.AmpR.ToString & "]"

                lTmpItem.sLoudness = Val(ItemList.Item(i, "LOUDNESS"))

                If ItemList.Item(i, "CORRECT") <> "" Then


                    ' check if this combination does already exist
                    lTmpItem.lCorrect = CInt(Val(ItemList.Item(i, "CORRECT")))

                    ' CORRECT is added as a number, so a group's lCorrect is a count of correct
                    ' trials when the entries are 0 or 1.
                    lFound = 0
                    If lNI > 0 Then
                        For lIdx = 0 To UBound(sIdxList)
                            With sIdxList(lIdx)
                                ' added 3-aug-2007
                                If _
                                .sPulseRem = lTmpItem.sPulseRem And _
                                .sITD = lTmpItem.sITD And _
                                .szAmps = lTmpItem.szAmps And _
                                .sLoudness = lTmpItem.sLoudness Then
                                    lFound = 1
                                End If
                            End With
                            If lFound Then Exit For
                        Next
                    End If

                    If lFound = 0 Then
                        ' if not, add it and increment lCount
                        With sIdxList(lNI)
                            .sPulseRem = lTmpItem.sPulseRem
                            .sITD = lTmpItem.sITD
                            .szAmps = lTmpItem.szAmps
                            .sLoudness = lTmpItem.sLoudness
                            .lCorrect = lTmpItem.lCorrect
                            .lNr = 1
                        End With
                        lNI = lNI + 1
                    Else
                        ' if yes, increse lNr or add column sCorrect and lNr
                        With sIdxList(lIdx)
                            ' A matching row adds its CORRECT value and one to the row count of
                            ' the group it matched.
                            .lCorrect = .lCorrect + lTmpItem.lCorrect
                            .lNr = .lNr + 1
                        End With
                    End If
                End If
            Next

            ItemList = Nothing
            ' now display them
            If lNI = 0 Then
                MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                lResFrm = Nothing
                Exit Sub
            Else
                ReDim Preserve sIdxList(lNI - 1)
                ' call sort here
                SortArray(sIdxList)

                With lResFrm.ResultList
                    .AddCol("Index", clsItemList.ItemListFlags.ifString)
                    .AddCol("Pulse Removal", clsItemList.ItemListFlags.ifString)
                    .AddCol("ITD", clsItemList.ItemListFlags.ifString)
                    .AddCol("AMPS", clsItemList.ItemListFlags.ifString)
                    .AddCol("Loudness", clsItemList.ItemListFlags.ifString)
                    .AddCol("# of Items", clsItemList.ItemListFlags.ifString)
                    .AddCol("# of Correct", clsItemList.ItemListFlags.ifString)
                    .AddCol("% Correct", clsItemList.ItemListFlags.ifString)

                    .ItemCount = lNI


                    For lIdx = 0 To lNI - 1

                        .Item(lIdx, "Index") = TStr(lIdx + 1)
                        .Item(lIdx, "Pulse Removal") = TStr(sIdxList(lIdx).sPulseRem)
                        .Item(lIdx, "ITD") = TStr(sIdxList(lIdx).sITD)
                        .Item(lIdx, "AMPS") = sIdxList(lIdx).szAmps
                        .Item(lIdx, "Loudness") = sIdxList(lIdx).sLoudness
                        .Item(lIdx, "# of Items") = TStr(sIdxList(lIdx).lNr)
                        .Item(lIdx, "# of Correct") = TStr(sIdxList(lIdx).lCorrect)

                        ' Example: lCorrect 7 over lNr 10 gives 70. The division is done in Single
                        ' precision and rounded to two decimals.
                        .Item(lIdx, "% Correct") = TStr(Math.Round(CSng(sIdxList(lIdx).lCorrect) / CSng(sIdxList(lIdx).lNr) * 100, 2))

                    Next lIdx

                End With

                lResFrm.Text = "Discrimination, Classic: Percentage Correct"
                lResFrm.PostFix = "correct"
                lResFrm.Show()
                lResFrm.SetOptimalColWidth()

            End If
        End If

    End Sub

    ''' <summary>
    ''' In-place exchange sort. Each position i is compared with every later position j and swapped
    ''' whenever the later entry should come first: by sPulseRem ascending, then szAmps as text,
    ''' then sITD ascending. An array with one element skips both loops.
    ''' </summary>
    Private Sub SortArray(ByRef ItemArr() As Result.Item)
        ' simple bubblesort algo

        Dim tItem As Result.Item
        Dim i As Integer
        Dim j As Integer


        For i = 0 To UBound(ItemArr) - 1
            For j = i + 1 To UBound(ItemArr)
                If ItemArr(i).sPulseRem = ItemArr(j).sPulseRem Then
                    ' The amplitude and ITD keys are compared only when pulse removal ties.
                    If ItemArr(i).szAmps = ItemArr(j).szAmps Then
                        If ItemArr(i).sITD > ItemArr(j).sITD Then
                            tItem = ItemArr(i)
                            ItemArr(i) = ItemArr(j)
                            ItemArr(j) = tItem
                        End If
                    ElseIf ItemArr(i).szAmps > ItemArr(j).szAmps Then
                        ' This is a string comparison of the amplitude text, so "[10 5]" orders
                        ' before "[9 5]".
                        tItem = ItemArr(i)
                        ItemArr(i) = ItemArr(j)
                        ItemArr(j) = tItem
                    End If
                ElseIf ItemArr(i).sPulseRem > ItemArr(j).sPulseRem Then
                    tItem = ItemArr(i)
                    ItemArr(i) = ItemArr(j)
                    ItemArr(j) = tItem
                End If
            Next
        Next

    End Sub


    ''' <summary>
    ''' Counts RESPONSE values 0 and 1 over all rows and reports each as a count and as a share of
    ''' the valid responses. Empty entries and any other value are ignored. Example: three 0s and
    ''' one 1 give "Left 3 items 75%" and "Right 1 items 25%".
    ''' </summary>
    Private Sub ResponseDistribution()

        Dim lNT As Integer 'number of trials
        Dim lTmp(1) As Integer
        Dim lIdx As Integer
        Dim lLNr As Integer
        Dim ItemList = FWintern.ItemList


        ' first count number of correct - responses and total number of responses
        For lIdx = 0 To FWintern.ItemList.ItemCount - 1

            If ItemList.Item(lIdx, "RESPONSE") <> "" Then
                lLNr = CInt(Val(ItemList.Item(lIdx, "RESPONSE")))
                ' The range check keeps lLNr a valid index into the two-slot lTmp array.
                If lLNr > -1 And lLNr < 2 Then
                    lTmp(lLNr) = lTmp(lLNr) + 1
                    lNT = lNT + 1
                End If
            End If

        Next

        ' Without at least one valid response the shares would divide by zero, so the routine
        ' stops with a message.
        If lNT < 1 Then
            MsgBox("Couldn't find any valid response.")
            ItemList = Nothing
            Exit Sub
        End If

        ' and display
        MsgBox("Left:" + vbTab + TStr(lTmp(0)) & " items" + vbTab + TStr(Math.Round(lTmp(0) / lNT * 100, 2)) & "%" + vbCrLf & _
            "Right:" + vbTab + TStr(lTmp(1)) & " items" + vbTab + TStr(Math.Round(lTmp(1) / lNT * 100, 2)) & "%", , _
            "Distribution of Responses")

        ItemList = Nothing

    End Sub

    ''' <summary>
    ''' Computes THR and STD for one row by averaging the last gNtaCalc values of its
    ''' space-separated TURNAROUNDS, then appends the count used to DESCRIPTION. It returns an empty
    ''' string on success, or a message for the caller to show, in which case the row is left
    ''' unchanged. Example: "10 20 30 40 50" with gNtaCalc 2 uses 40 and 50, giving THR 45 and STD
    ''' 5.
    ''' </summary>
    Public Function CalcThrStdForItemDA(ByRef lRow As Integer) As String

        Dim sMean As Double 'resulting mean
        Dim sStd As Double 'resulting standard deviation
        Dim i As Integer
        Dim sTAs() As String


        Dim ItList As clsItemList = FWintern.ItemList


        'first get the turnarounds

        sTAs = Split(ItList.Item(lRow, "TURNAROUNDS"), " ")

        'assume, amp and loudness for the most current variable _
        'number of Ta/2 given as Ibar below are assumed for calculation (better GUI)
        '--> [1 3 5 7 ...]
        sMean = 0
        ' The range covers the last gNtaCalc token indices. With fewer tokens than that, the first
        ' index is negative and the function returns at once.
        For i = UBound(sTAs) + 1 - gNtaCalc To UBound(sTAs) + 1 - 1
            If i < 0 Then
                CalcThrStdForItemDA = "Not enough Turnarounds available for calculation!"
                Exit Function
            Else
                sMean += Val(sTAs(i))
            End If
        Next

        ' Every index in the window was valid by this point, so gNtaCalc equals the number of
        ' values summed.
        sMean /= CDbl(gNtaCalc)

        sStd = 0
        For i = UBound(sTAs) + 1 - gNtaCalc To UBound(sTAs) + 1 - 1
            sStd += (Val(sTAs(i)) - sMean) ^ 2
        Next

        ' Divides by the count, giving a population standard deviation.
        sStd = Math.Sqrt(sStd / CDbl(gNtaCalc))


        'and finally, write to itemlist
        ItList.Item(lRow, "THR") = TStr(Math.Round(sMean, 2))
        ItList.Item(lRow, "STD") = TStr(Math.Round(sStd, 2))
        ' The note is appended on every call, so each recalculation adds it again.
        ItList.Item(lRow, "DESCRIPTION") = ItList.Item(lRow, "DESCRIPTION") & " #TAs for calc: " & TStr(gNtaCalc)

        ItList = Nothing

        CalcThrStdForItemDA = vbNullString


    End Function

    ''' <summary>
    ''' Performs the same calculation as CalcThrStdForItemDA for turnarounds written as left/right
    ''' pairs "[l r] [l r] ...". Splitting on spaces gives two tokens per pair, so pair k sits at
    ''' tokens 2k and 2k+1, with the brackets stripped. Example: "[1 2] [3 4] [5 6]" with gNtaCalc 2
    ''' uses pairs 1 and 2, giving THR "[4 5]" and STD "[1 1]".
    ''' </summary>
    Public Function CalcThrStdForItem(ByRef lRow As Integer) As String

        Dim sMeanL As Double 'resulting mean
        Dim sMeanR As Double 'resulting mean
        Dim sStdL As Double 'resulting standard deviation
        Dim sStdR As Double 'resulting standard deviation
        Dim i As Integer
        Dim sTAs() As String
        Dim ItList As clsItemList = FWintern.ItemList

        'first get the turnarounds
        sTAs = Split(ItList.Item(lRow, "TURNAROUNDS"), " ")

        'assume, amp and loudness for the most current variable _
        'number of Ta/2 given as Ibar below are assumed for calculation (better GUI)
        '--> [1 3 5 7 ...]
        For i = CInt((UBound(sTAs) + 1) / 2 - gNtaCalc) To CInt((UBound(sTAs) + 1) / 2 - 1)

            ' The pair count is the token count halved, and the loop walks the last gNtaCalc pair
            ' indices. A negative index means there are too few pairs, and the function returns
            ' before anything is written.
            If i < 0 Then
                CalcThrStdForItem = "Not enough Turnarounds available for calculation!"
                Exit Function
            Else
                sMeanL += Val(sTAs(0 + i * 2).Replace("[", ""))
                sMeanR += Val(sTAs(1 + i * 2).Replace("]", ""))
            End If
        Next

        sMeanL /= CDbl(gNtaCalc)
        sMeanR /= CDbl(gNtaCalc)

        For i = CInt((UBound(sTAs) + 1) / 2 - gNtaCalc) To CInt((UBound(sTAs) + 1) / 2 - 1)

            sStdL += (Val(sTAs(0 + i * 2).Replace("[", "")) - sMeanL) ^ 2
            sStdR += (Val(sTAs(1 + i * 2).Replace("]", "")) - sMeanR) ^ 2

        Next

        ' Both results are written below in the same "[L R]" form that CalcMeanThrAll and
        ' CalcMeanThrPerCondition split back into two values.
        sStdL = Math.Sqrt(sStdL / CDbl(gNtaCalc))
        sStdR = Math.Sqrt(sStdR / CDbl(gNtaCalc))

        'and finally, write to itemlist
        ItList.Item(lRow, "THR") = "[" & TStr(Math.Round(sMeanL, 2)) & " " & TStr(Math.Round(sMeanR, 2)) & "]"
        ItList.Item(lRow, "STD") = "[" & TStr(Math.Round(sStdL, 2)) & " " & TStr(Math.Round(sStdR, 2)) & "]"
        ItList.Item(lRow, "DESCRIPTION") = ItList.Item(lRow, "DESCRIPTION") & " #TAs for calc: " & TStr(gNtaCalc)

        ItList = Nothing

        CalcThrStdForItem = vbNullString


    End Function

    ''' <summary>
    ''' Builds a table with one row per item-list row, copying the index, pulse removal, decision
    ''' rule, THR and STD text unchanged. No filtering or calculation is done, so rows without
    ''' results show empty cells.
    ''' </summary>
    Public Sub ShowResultsTable()

        Dim frmResTab As New frmResult()
        Dim i As Integer

        ' init the frmResult table
        frmResTab.Init()

        ' set column values
        With frmResTab.ResultList
            ' columns: index, Pulse Removal, Decision rule, Thr, Std
            .AddCol("Index", clsItemList.ItemListFlags.ifString)
            .AddCol("Pulse Removal", clsItemList.ItemListFlags.ifString)
            .AddCol("Decision Rule", clsItemList.ItemListFlags.ifString)
            .AddCol("Thr", clsItemList.ItemListFlags.ifString)
            .AddCol("Std", clsItemList.ItemListFlags.ifString)
            ' rows:
            .ItemCount = FWintern.ItemList.ItemCount

            For i = 0 To FWintern.ItemList.ItemCount - 1
                ' initially, just set forth values
                .Item(i, "Index") = FWintern.ItemList.Item(i, "INDEX")
                .Item(i, "Pulse Removal") = FWintern.ItemList.Item(i, "PULSE REMOVAL")
                .Item(i, "Decision Rule") = FWintern.ItemList.Item(i, "DEC. RULE")
                .Item(i, "Thr") = FWintern.ItemList.Item(i, "THR")
                .Item(i, "Std") = FWintern.ItemList.Item(i, "STD")
            Next

            ' set
            frmResTab.Text = "Adaptive Loudness Balancing: Results Table"
        End With

        ' and show
        frmResTab.Show()
        frmResTab.SetOptimalColWidth()

    End Sub

    ''' <summary>
    ''' Plots the staircase of each selected row by passing Matlab matrices assembled from the row's
    ''' text fields. Rows missing the needed fields are listed and reported after the loop. The
    ''' first Matlab error ends the loop and is shown. Only experiment types 0 and 1 produce plots.
    ''' </summary>
    Public Sub PlotStaircase()


        Dim lItem As Integer
        Dim sStr As String
        Dim szErr As String = ""
        Dim sTitle As String 'string for title

        ' init result
        Dim sIntList As String
        Dim sReplyList As String
        Dim sTurns As String
        Dim sPostFix As String = ""


        ' Plotting is refused until the output connection is reported stable.
        If FWintern.gblnOutputStable = False Then
            'corresponds to old lRes = 1
            szErr = "Not connected to Output!"
            GoTo ErrExit
        End If

        sStr = ""

        Dim ItList As clsItemList = FWintern.ItemList

        ' When the last selected index exceeds the first by more than nine, the user must confirm;
        ' answering No returns without plotting.
        If ItList.SelectedItemLast - ItList.SelectedItemFirst > 9 Then
            If MsgBox(TStr(ItList.SelectedItemLast - ItList.SelectedItemFirst) & " Figures will be plotted! Do you really want to continue?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Plot Staircase: many, many figures...") = MsgBoxResult.No Then Exit Sub
        End If

        For lItem = ItList.SelectedItemFirst To ItList.SelectedItemLast

            ' A negative index means nothing is selected. It is checked inside the loop, so it
            ' stops on the first iteration.
            If lItem < 0 Then
                szErr = "No item(s) selected!"
                GoTo ErrExit
            End If

            Select Case INISettings.glExpType

                Case 0
                    sPostFix = "AMPS"

                    If Len(ItList.Item(lItem, sPostFix)) = 0 Or Len(ItList.Item(lItem, "RESPONSES")) = 0 Then
                        sStr = sStr & vbCrLf & "Index # " & TStr(lItem + 1)
                    Else
                        ' Turns the pair list into a Matlab matrix: "[1 2] [3 4]" becomes "[[1 2]
                        ' [3 4]]" and then "[[1 2;3 4]]", with one row per pair.
                        sIntList = "[" & ItList.Item(lItem, sPostFix) & "]"
                        sIntList = Replace(sIntList, "] [", ";")

                        sTurns = "[" & ItList.Item(lItem, "TURNAROUNDS") & "]"
                        sTurns = Replace(sTurns, "] [", ";")

                        ' Here every space becomes a semicolon, so responses "1 0 1" become the
                        ' column vector "[1;0;1]".
                        sReplyList = "[" & ItList.Item(lItem, "RESPONSES") & "]"
                        ' 080207: changed to right hand, see cExp_Discr_Adapt_Loudn.vb
                        sReplyList = Replace(sReplyList, " ", ";")

                        sTitle = "Staircase Item #" & TStr(lItem + 1) & ", Pulse Removal: " & ItList.Item(lItem, "PULSE REMOVAL") & ", Dec. Rule: " & ItList.Item(lItem, "DEC. RULE")

                        ' Matlab returns error text that is empty on success. Any non-empty text
                        ' jumps to ErrExit, so the remaining rows are not plotted.
                        szErr = Matlab("PlotStaircase(" & sIntList & "," & sReplyList & "," & sTurns & "," & TStr(gNtaCalc) & ",'" & sTitle & "','Amplitude [CU]')")
                        If Len(szErr) Then GoTo ErrExit
                    End If

                Case 1
                    sPostFix = "ALL ITDS"

                    If Len(ItList.Item(lItem, sPostFix)) = 0 Or Len(ItList.Item(lItem, "CORRECT")) = 0 Then
                        sStr = sStr & vbCrLf & "Index # " & TStr(lItem + 1)
                    Else
                        sIntList = "[" & ItList.Item(lItem, sPostFix) & "]"
                        ' In this branch every space becomes a semicolon, so the ITD list and the
                        ' turnarounds become column vectors rather than pair matrices.
                        sIntList = Replace(sIntList, " ", ";")

                        sTurns = "[" & ItList.Item(lItem, "TURNAROUNDS") & "]"
                        sTurns = Replace(sTurns, " ", ";")

                        sReplyList = "[" & ItList.Item(lItem, "CORRECT") & "]"
                        ' 080207: changed to right hand, see cExp_Discr_Adapt_Loudn.vb
                        sReplyList = Replace(sReplyList, " ", ";")

                        sTitle = "Staircase Item #" & TStr(lItem + 1) & ", Pulse Removal: " & ItList.Item(lItem, "PULSE REMOVAL")

                        szErr = Matlab("PlotStaircaseDA(" & sIntList & "," & sReplyList & "," & sTurns & "," & TStr(gNtaCalc) & ",'" & sTitle & "','ITD')")
                        If Len(szErr) Then GoTo ErrExit
                    End If

            End Select

        Next lItem

        ItList = Nothing

        'warnings
        If Len(sStr) > 0 Then
            MsgBox("The following Indices did not contain valid data and could not be plotted: " & vbCrLf & sStr, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Plot Staircase")
        End If

        ' The normal exit skips the error box below.
        Exit Sub


ErrExit:
        MsgBox(szErr, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Plot Staircase")

    End Sub

    ''' <summary>
    ''' Recalculates THR and STD for each selected row with the helper matching the experiment type,
    ''' after validating gNtaCalc from the settings constants. Rows without TURNAROUNDS are listed
    ''' and reported at the end. The first calculation error stops the loop, and rows processed
    ''' before it keep their new results.
    ''' </summary>
    Public Sub ReCalcThrStdForItem()


        Dim i As Integer
        Dim szProcIdxErr As String
        Dim szNotCalculated As String
        Dim blnAskAgain As Boolean

        Dim lRes As Integer


        szProcIdxErr = Nothing
        szNotCalculated = Nothing
        ' Refreshes the global gNtaCalc from settings constant 4; both helpers and PlotStaircase
        ' read this global.
        gNtaCalc = CInt(INISettings.gconstExp(4).varValue)

        If gNtaCalc < 1 Then
            szProcIdxErr = "Number of Turnarounds for Calculation must be at least 1!" & vbCrLf & "(Settings -> Constants)"
            GoTo CalcErrExit
        End If
        'if number is odd give waring
        If gNtaCalc Mod 2 = 1 Then
            ' An odd count needs explicit confirmation. Cancel returns before any row is changed.
            If MsgBox("Number of Turnarounds for Calculation (" & TStr(gNtaCalc) & ") is odd! It is recommended to use even values!" & vbCrLf & "(Settings -> Constants -> Turnarounds for Calculation)" & vbCrLf & vbCrLf & _
                "Click OK to calculate the results anyhow!", MsgBoxStyle.Information + MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                Exit Sub
            End If
        End If


        blnAskAgain = True
        Dim ItList As clsItemList
        '-------------
        ItList = FWintern.ItemList
        '-------------
        For i = ItList.SelectedItemFirst To ItList.SelectedItemLast

            If i < 0 Then
                szProcIdxErr = "No items selected!"
                GoTo CalcErrExit
            End If

            ' The overwrite warning repeats for each row with results until the user answers Yes.
            If blnAskAgain = True AndAlso (Not IsNothing(ItList.Item(i, "THR")) Or Not IsNothing(ItList.Item(i, "STD"))) Then
                lRes = MsgBox( _
                    "Warning: If you continue now, existing results for (at least) item index " & TStr(i + 1) & " will be overwritten!" & vbCrLf & _
                    "Do you want to skip further warnings?" & vbCrLf & vbCrLf & _
                    "Press YES to continue, overwrite all results and ignore further warnings!" & vbCrLf & _
                    "Press NO to continue and overwrite only the results of item index " & TStr(i + 1) & "! (Warnings will be displayed!)" & vbCrLf & _
                    "Press CANCEL to cancel now!", _
                    MsgBoxStyle.Exclamation + MsgBoxStyle.YesNoCancel, "Recalculate THR and STD")
                ' Cancel stops here, and rows already processed keep their recalculated values.
                If lRes = MsgBoxResult.Cancel Then GoTo CalcErrExit
                If lRes = MsgBoxResult.Yes Then blnAskAgain = False
            End If

            If Len(ItList.Item(i, "TURNAROUNDS")) = 0 Then
                szNotCalculated = szNotCalculated & vbCrLf & "Index # " & TStr(i + 1)
            Else
                ' Experiment types other than 0 and 1 call no helper for the row.
                Select Case INISettings.glExpType

                    Case 0
                        szProcIdxErr = CalcThrStdForItem(i)

                    Case 1
                        szProcIdxErr = CalcThrStdForItemDA(i)

                End Select

                ' The helpers return an empty string on success, so any text is treated as an
                ' error.
                If Len(szProcIdxErr) Then
                    GoTo CalcErrExit
                Else
                    ItList.SetOptimalColWidth()
                End If

            End If

        Next i


        ItList = Nothing

        'warnings
        If Len(szNotCalculated) > 0 Then
            MsgBox("The following Indices did not contain valid data and could not be calculated: " & vbCrLf & szNotCalculated, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Calculate THR and STD for current item(s)")
        End If

        Exit Sub

CalcErrExit:
        MsgBox(szProcIdxErr, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Plot Turnarounds")
        Exit Sub


    End Sub

    ''' <summary>
    ''' Groups all rows by pulse removal and reports, per group, the mean and standard deviation of
    ''' the left and right thresholds. A row is valid when THR splits into exactly two tokens and
    ''' DESCRIPTION is not exactly "Std very high". Other rows only raise lNrTotal, so # Total is
    ''' valid plus invalid rows. Example: three rows at pulse removal 1 with THR "[10 20]", "[12
    ''' 22]" and empty give Mean L 11, Mean R 21, # Valid 2, # Total 3.
    ''' </summary>
    Private Sub CalcMeanThrAll()

        Dim Item As Item
        Dim Result() As Item
        Dim lFound As Integer
        Dim lNR As Integer
        Dim lIdx As Integer
        Dim i As Integer
        Dim Thr As String()

        ' init the frmResult table
        Dim Frm As New frmResult()
        Frm.Init()

        Dim ItList As clsItemList = FWintern.ItemList

        If ItList.ItemCount = 0 Then Exit Sub

        lNR = 0
        ReDim Result(ItList.ItemCount - 1)

        For i = 0 To ItList.ItemCount - 1

            ' first get the current values
            Item.sPulseRem = Val(ItList.Item(i, "PULSE REMOVAL"))

            'search for valid sTHR
            ' Retrieve two values from Thr
            Thr = Split(ItList.Item(i, "THR"), " ")

            ' An empty THR splits into a single token (UBound 0), so such a row falls into the
            ' invalid branch.
            If UBound(Thr) = 1 And ItList.Item(i, "DESCRIPTION") <> "Std very high" Then


                Item.lTHRL = Val(Thr(0).Replace("[", ""))
                Item.lTHRR = Val(Thr(1).Replace("]", ""))

                lFound = 0
                If lNR > 0 Then
                    For lIdx = 0 To lNR - 1

                        If Result(lIdx).sPulseRem = Item.sPulseRem Then
                            lFound = 1
                        End If

                        If lFound Then Exit For
                    Next
                End If

                If lFound = 0 Then
                    ' if not, add it and increment lCount
                    With Result(lNR)
                        .sPulseRem = Item.sPulseRem
                        ReDim .sListL(0)
                        ReDim .sListR(0)
                        .lNr = 1
                        .sListL(0) = Item.lTHRL
                        .sListR(0) = Item.lTHRR
                    End With
                    lNR = lNR + 1
                Else
                    ' if yes, increment lNr of Item
                    With Result(lIdx)
                        ReDim Preserve .sListL(.lNr)
                        ReDim Preserve .sListR(.lNr)
                        .sListL(.lNr) = Item.lTHRL
                        .sListR(.lNr) = Item.lTHRR
                        .lNr = .lNr + 1
                    End With
                End If
            Else
                '_______________________________
                'overwrite counter for existing results
                lFound = 0
                If lNR > 0 Then
                    For lIdx = 0 To lNR - 1

                        If Result(lIdx).sPulseRem = Item.sPulseRem Then
                            lFound = 1
                        End If

                        If lFound Then Exit For
                    Next
                End If

                If lFound = 0 Then
                    ' if not, add it and increment lCount
                    With Result(lNR)
                        ' A group started by an invalid row has lNr 0 and no value lists; the
                        ' display below checks lNr before computing any means.
                        .sPulseRem = Item.sPulseRem
                        .lNrTotal = 1
                    End With
                    lNR = lNR + 1
                Else
                    ' if yes, increment lNr of Item
                    With Result(lIdx)
                        .lNrTotal += 1
                    End With
                End If
                '_______________________________
 
            End If
            ' Processes pending UI events so that a cancel request can set FWintern.gblnCancel
            ' during the loop. Cancelling skips the table entirely.
            Application.DoEvents()

            ' cancelled? exit function
            If FWintern.gblnCancel Then
                GoTo Cancel
            End If

        Next
        ItList = Nothing


        If lNR = 0 Then
            MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            Frm = Nothing
            Exit Sub
        End If


        ReDim Preserve Result(lNR - 1)

        ' define columns
        With Frm.ResultList
            ' columns: index, Pulse Removal, Mean, Std, # valid, # total
            .AddCol("Idx", clsItemList.ItemListFlags.ifString)
            .AddCol("Pulse Removal", clsItemList.ItemListFlags.ifString)

            .AddCol("Mean L", clsItemList.ItemListFlags.ifString)
            .AddCol("Mean R", clsItemList.ItemListFlags.ifString)
            .AddCol("Std L", clsItemList.ItemListFlags.ifString)
            .AddCol("Std R", clsItemList.ItemListFlags.ifString)
            .AddCol("# Valid", clsItemList.ItemListFlags.ifString)
            .AddCol("# Total", clsItemList.ItemListFlags.ifString)

            ' rows:
            .ItemCount = lNR

            For lIdx = 0 To lNR - 1
                'can be calculated regardless of THr values
                .Item(lIdx, "Idx") = TStr(lIdx + 1) 'IDX
                .Item(lIdx, "Pulse Removal") = TStr(Result(lIdx).sPulseRem) 'PULSE_REM

                ' set data columns
                If Result(lIdx).lNr = 0 Then
                    .Item(lIdx, "Mean L") = vbNullString 'instead of "0"
                    .Item(lIdx, "Std L") = vbNullString
                    .Item(lIdx, "Mean R") = vbNullString
                    .Item(lIdx, "Std R") = vbNullString
                Else
                    '_____________________

                    .Item(lIdx, "Mean L") = TStr(Math.Round(Mean(Result(lIdx).sListL)))
                    ' The mean is rounded to a whole number and the standard deviation to one
                    ' decimal. The mean is computed again to pass to Std.
                    .Item(lIdx, "Std L") = TStr(Math.Round(Std(Result(lIdx).sListL, Mean(Result(lIdx).sListL)), 1))


                    .Item(lIdx, "Mean R") = TStr(Math.Round(Mean(Result(lIdx).sListR)))
                    .Item(lIdx, "Std R") = TStr(Math.Round(Std(Result(lIdx).sListR, Mean(Result(lIdx).sListR)), 1))

                    '_____________________
                End If

                ' # of valid and total trials
                .Item(lIdx, "# Valid") = TStr(Result(lIdx).lNr)
                ' The total combines rows that counted as valid with rows that only raised
                ' lNrTotal.
                .Item(lIdx, "# Total") = TStr(Result(lIdx).lNrTotal + Result(lIdx).lNr)

            Next

        End With

        Frm.Text = "ITDGaps Loudness Balancing: Mean Results (All)"
        Frm.Show()
        Frm.SetOptimalColWidth()

        Exit Sub

Cancel:
        MsgBox("Calculate mean results cancelled.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Calculate Mean Threshold All")

    End Sub

    ''' <summary>
    ''' Works like CalcMeanThrAll but groups on pulse removal and decision rule together, so each
    ''' combination gets its own row. Example: rows with rules 1 and 2 at the same pulse removal
    ''' produce two result rows.
    ''' </summary>
    Private Sub CalcMeanThrPerCondition()

        Dim Item As Item
        Dim Result() As Item
        Dim lFound As Integer
        Dim lNR As Integer
        Dim lIdx As Integer
        Dim i As Integer
        Dim Thr As String()

        ' init the frmResult table
        Dim Frm As New frmResult()
        Frm.Init()

        Dim ItList As clsItemList = FWintern.ItemList

        If ItList.ItemCount = 0 Then Exit Sub

        lNR = 0
        ReDim Result(ItList.ItemCount - 1)

        For i = 0 To ItList.ItemCount - 1

            ' first get the current values
            Item.sPulseRem = Val(ItList.Item(i, "PULSE REMOVAL"))
            ' set current difference of stimuli, decision rule, pulse removal
            ' calculate everything in seperate sets, e.g. all decision rule 1, all pulse rem 1, all dec rules 2...
            Item.lDecRule = CInt(Val(ItList.Item(i, "DEC. RULE")))

            'search for valid sTHR
            Thr = Split(ItList.Item(i, "THR"), " ")

            If UBound(Thr) = 1 And ItList.Item(i, "DESCRIPTION") <> "Std very high" Then


                Item.lTHRL = Val(Thr(0).Replace("[", ""))
                Item.lTHRR = Val(Thr(1).Replace("]", ""))

                lFound = 0
                If lNR > 0 Then
                    For lIdx = 0 To lNR - 1

                        ' Both keys must match; a row that matches only one of them starts a new
                        ' group.
                        If Result(lIdx).sPulseRem = Item.sPulseRem And Result(lIdx).lDecRule = Item.lDecRule Then
                            lFound = 1
                        End If

                        If lFound Then Exit For
                    Next
                End If

                If lFound = 0 Then
                    ' if not, add it and increment lCount
                    With Result(lNR)
                        .sPulseRem = Item.sPulseRem
                        .lDecRule = Item.lDecRule
                        ReDim .sListL(0)
                        ReDim .sListR(0)
                        .lNr = 1
                        .sListL(0) = Item.lTHRL
                        .sListR(0) = Item.lTHRR
                    End With
                    lNR = lNR + 1
                Else
                    ' if yes, increment lNr of Item
                    With Result(lIdx)
                        ReDim Preserve .sListL(.lNr)
                        ReDim Preserve .sListR(.lNr)
                        .sListL(.lNr) = Item.lTHRL
                        .sListR(.lNr) = Item.lTHRR
                        .lNr = .lNr + 1
                    End With
                End If
            Else
                '_______________________________
                'overwrite counter for existing results
                lFound = 0
                If lNR > 0 Then
                    For lIdx = 0 To lNR - 1

                        If Result(lIdx).sPulseRem = Item.sPulseRem And Result(lIdx).lDecRule = Item.lDecRule Then
                            lFound = 1
                        End If

                        If lFound Then Exit For
                    Next
                End If

                If lFound = 0 Then
                    ' if not, add it and increment lCount
                    With Result(lNR)
                        .sPulseRem = Item.sPulseRem
                        .lDecRule = Item.lDecRule
                        .lNrTotal = 1
                    End With
                    lNR = lNR + 1
                Else
                    ' if yes, increment lNr of Item
                    With Result(lIdx)
                        .lNrTotal = .lNrTotal + 1
                    End With
                End If
                '_______________________________
 
            End If
            ' Lets a cancel request arrive while rows are being grouped; cancelling skips the
            ' table.
            Application.DoEvents()
            If FWintern.gblnCancel Then
                GoTo Cancel
            End If

        Next
        ItList = Nothing


        If lNR = 0 Then
            MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            Frm = Nothing
            Exit Sub
        End If


        ReDim Preserve Result(lNR - 1)

        ' define columns
        With Frm.ResultList
            ' columns: index, Pulse Removal, Decision rule, Mean, Std, # valid, # total
            .AddCol("Idx", clsItemList.ItemListFlags.ifString)
            .AddCol("Pulse Removal", clsItemList.ItemListFlags.ifString)
            .AddCol("Dec. Rule", clsItemList.ItemListFlags.ifString)
            .AddCol("Mean L", clsItemList.ItemListFlags.ifString)
            .AddCol("Mean R", clsItemList.ItemListFlags.ifString)
            .AddCol("Std L", clsItemList.ItemListFlags.ifString)
            .AddCol("Std R", clsItemList.ItemListFlags.ifString)
            .AddCol("# Valid", clsItemList.ItemListFlags.ifString)
            .AddCol("# Total", clsItemList.ItemListFlags.ifString)

            ' rows:
            .ItemCount = lNR

            For lIdx = 0 To lNR - 1
                'can be calculated regardless of THr values
                .Item(lIdx, "Idx") = TStr(lIdx + 1) 'IDX
                .Item(lIdx, "Pulse Removal") = TStr(Result(lIdx).sPulseRem) 'PULSE_REM
                .Item(lIdx, "Dec. Rule") = TStr(Result(lIdx).lDecRule) 'decrule
                
                ' set data columns
                If Result(lIdx).lNr = 0 Then
                    .Item(lIdx, "Mean L") = vbNullString 'instead of "0"
                    .Item(lIdx, "Std L") = vbNullString
                    .Item(lIdx, "Mean R") = vbNullString
                    .Item(lIdx, "Std R") = vbNullString
                Else
                    '_____________________

                    .Item(lIdx, "Mean L") = TStr(Math.Round(Mean(Result(lIdx).sListL)))
                    .Item(lIdx, "Std L") = TStr(Math.Round(Std(Result(lIdx).sListL, Mean(Result(lIdx).sListL)), 1))


                    .Item(lIdx, "Mean R") = TStr(Math.Round(Mean(Result(lIdx).sListR)))
                    .Item(lIdx, "Std R") = TStr(Math.Round(Std(Result(lIdx).sListR, Mean(Result(lIdx).sListR)), 1))

                    '_____________________
                End If
                ' # of valid and total trials
                .Item(lIdx, "# Valid") = TStr(Result(lIdx).lNr)
                .Item(lIdx, "# Total") = TStr(Result(lIdx).lNrTotal + Result(lIdx).lNr)

            Next
        End With

        Frm.Text = "ITDGaps Loudness Balancing: Mean Results"
        Frm.Show()
        Frm.SetOptimalColWidth()

        Exit Sub

Cancel:
        MsgBox("Calculate mean results cancelled.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Calculate Mean Threshold per Condition")

    End Sub

    ''' <summary>
    ''' Opens the loudness-model form with the distinct pulse removal values of the item list, in
    ''' first-seen order. If the form already has a window handle, it is only brought to the front
    ''' and its list is left as it is.
    ''' </summary>
    Private Sub LoadLoudnessModel()
        If frmLoadLoudnessModel.IsHandleCreated Then
            frmLoadLoudnessModel.Activate()
            Exit Sub
        End If

        Dim i As Integer
        Dim j As Integer
        Dim sPR As String

        Dim vPR() As String 'list of pulseremovals

        Dim ItList = FWintern.ItemList
        Dim szErr As String 'inline error check variable


        If ItList.ItemCount = 0 Then
            szErr = "Item list empty!"
            GoTo InlineCheckError
        End If

        ' initialize vPR() with the 1st value
        ReDim Preserve vPR(0)
        ' The first row seeds the list so the loop can start at row 1; j holds the number of
        ' stored values.
        vPR(0) = Val(ItList.Item(0, "PULSE REMOVAL"))
        j = 1

        ' first, store all different PulseRem in vPR()
        For i = 1 To ItList.ItemCount - 1

            sPR = ItList.Item(i, "PULSE REMOVAL")

            ' A value is stored only when the row's text is not already found in vPR.
            If Array.IndexOf(vPR, sPR) = -1 Then
                j = j + 1
                ReDim Preserve vPR(j - 1)
                vPR(j - 1) = Val(ItList.Item(i, "PULSE REMOVAL"))
        
            End If

        Next

        ItList = Nothing
        'show form
        With frmLoadLoudnessModel

            ' add the new pulse removals to the based list --> FRM !
            For i = 0 To UBound(vPR)
                ' Values are added after any entries the checklist already holds.
                .ChListBoxPulseRem.Items.Add(vPR(i))
            Next

            .Show()

        End With


        Exit Sub
InlineCheckError:
        MsgBox(szErr, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Load Loudness Model")


    End Sub

#End Region

End Module
