Option Explicit On

''' <summary>
''' The start, the item list, the settings callbacks and the CSV parser.
''' </summary>
Public Class CoreTests

    ''' <summary>
    ''' Ui.Run is the only setup before these checks, so they pin the settings globals as the start
    ''' leaves them, including an empty gITD and two decision rules, "0" and "1".
    ''' </summary>
    <Fact> Public Sub StartLeavesDefaultsInConfig()
        Ui.Run(Sub()
                   Assert.Equal(300.0, gStimLength)
                   Assert.Equal(10000.0, gIPI)
                   Assert.Equal(12, gNta)
                   Assert.Equal(6, gNtaCalc)
                   Assert.Equal(5, gPulseRem.Length)
                   Assert.Equal(New Object() {"0", "1"}, gDecRule)
                   Assert.Null(gITD)
               End Sub)
    End Sub

    ''' <summary>
    ''' The item list crosses the settings: 5 pulse removal values times 2 decision rules give 10
    ''' rows, and each decision rule takes the start amplitude at its own position, so row 3 (rule
    ''' "1") gets the second right amplitude, 130.
    ''' </summary>
    <Fact> Public Sub CreateItemListBuildsRowsPerType()
        Ui.Run(Sub()
                   ' one start amplitude per decision rule
                   gAmpL = New Object() {"100", "110"}
                   gAmpR = New Object() {"120", "130"}
                   Assert.Equal(0, Events.OnCreateItemList())
                   Assert.Equal(10, ItemList.ItemCount)
                   Assert.Equal("5", ItemList.Item(2, "PULSE REMOVAL"))
                   Assert.Equal("1", ItemList.Item(3, "DEC. RULE"))
                   Assert.Equal("130", ItemList.Item(3, "START AMP R"))

                   ' Type 2 also uses the ITD list, and the rows come out as 20. The CHANNEL
                   ' column alternates from row 0 to row 1, and the "index" column counts from 1,
                   ' so row 3 holds "4".
                   INISettings.glExpType = 2
                   gITD = New Object() {"100", "200"}
                   gAmpL = New Object() {"100"}
                   Assert.Equal(0, Events.OnCreateItemList())
                   Assert.Equal(20, ItemList.ItemCount)
                   Assert.Equal("0", ItemList.Item(0, "CHANNEL"))
                   Assert.Equal("1", ItemList.Item(1, "CHANNEL"))
                   Assert.Equal("200", ItemList.Item(3, "ITD"))
                   Assert.Equal("4", ItemList.Item(3, "index"))
               End Sub)
    End Sub

    ''' <summary>
    ''' When gDecRule is Nothing, the build reports 1, shows one message box and leaves the item
    ''' list empty.
    ''' </summary>
    <Fact> Public Sub CreateItemListRefusesMissingDecisionRule()
        Ui.Run(Sub()
                   gDecRule = Nothing
                   Assert.Equal(1, Events.OnCreateItemList())
                   Assert.Equal(New String() {"No decision rule defined!"}, Ui.Boxes.ToArray())
                   Assert.Equal(0, ItemList.ItemCount)
               End Sub)
    End Sub

    ''' <summary>
    ''' Column names match whatever their case, so "Amp L" and "AMP L" are the same column. Reading
    ''' a column that is not there gives "". Writing to it adds a list view column, here the second,
    ''' and the value lands in SubItems(1).
    ''' </summary>
    <Fact> Public Sub ItemListColumnsMatchWithoutCase()
        Ui.Run(Sub()
                   ItemList.ItemCount = 1
                   ItemList.Item(0, "Amp L") = "7"
                   Assert.Equal("7", ItemList.Item(0, "AMP L"))
                   Assert.Equal("", ItemList.Item(0, "MISSING"))
                   ItemList.Item(0, "NEW") = "x"
                   Assert.Equal(2, My.MyProject.Forms.frmMain.lvItems.Columns.Count)
                   Assert.Equal("x", My.MyProject.Forms.frmMain.lvItems.Items(0).SubItems(1).Text)
               End Sub)
    End Sub

    ''' <summary>
    ''' Four items, with item 0 finished and item 2 current.
    ''' </summary>
    <Fact> Public Sub NextItemBranches()
        Ui.Run(Sub()
                   ItemList.ItemCount = 4
                   ItemList.ItemStatus(0) = clsItemList.Status.FinishedOK
                   ItemList.ItemIndex = 2
                   ' not interleaved: the current item while it is unfinished
                   Assert.False(ItemList.NextItem(1))
                   Assert.Equal(2, ItemList.ItemIndex)
                   ' else the first unfinished item
                   ItemList.ItemStatus(2) = clsItemList.Status.FinishedError
                   Assert.False(ItemList.NextItem(-1))
                   Assert.Equal(1, ItemList.ItemIndex)
                   ' interleaved: one of the first two unfinished items (1 and 3)
                   ItemList.ItemStatus(2) = clsItemList.Status.Fresh
                   ' Once item 2 is Fresh again, items 1, 2 and 3 are unfinished. Over 60
                   ' interleaved draws, only the first two of them, 1 and 2, may be picked.
                   Dim seen As New HashSet(Of Integer)
                   For i As Integer = 1 To 60
                       Assert.False(ItemList.NextItem(2, -1))
                       seen.Add(ItemList.ItemIndex)
                   Next
                   Assert.Equal(New Integer() {1, 2}, seen.OrderBy(Function(x) x).ToArray())
                   ' all finished
                   For i As Integer = 0 To 3
                       ItemList.ItemStatus(i) = clsItemList.Status.FinishedOK
                   Next
                   ' True means nothing is left to run.
                   Assert.True(ItemList.NextItem(1))
               End Sub)
    End Sub

    ''' <summary>
    ''' Each experiment type switches vfDisabled on or off for given constants and variables, tested
    ''' here by masking the flags.
    ''' </summary>
    <Fact> Public Sub ExpTypeChangeSetsFlags()
        Ui.Run(Sub()
                   Dim IsOff = Function(f As VariableFlags) (f And VariableFlags.vfDisabled) <> 0
                   EventsSettings.OnExpTypeChange(0)
                   Assert.False(IsOff(INISettings.gconstExp(8).Flags))
                   Assert.True(IsOff(INISettings.gconstExp(9).Flags))
                   Assert.False(IsOff(INISettings.gvarExp(4).Flags))
                   Assert.True(IsOff(INISettings.gvarExp(3).Flags))
                   EventsSettings.OnExpTypeChange(3)
                   Assert.True(IsOff(INISettings.gconstExp(2).Flags))
                   Assert.False(IsOff(INISettings.gconstExp(11).Flags))
                   Assert.False(IsOff(INISettings.gvarExp(3).Flags))
                   Assert.True(IsOff(INISettings.gvarExp(4).Flags))
                   ' other bits stay
                   Assert.Equal(VariableFlags.vfNumeric, INISettings.gconstExp(5).Flags And VariableFlags.vfNumeric)
                   ' a disabled variable gives Nothing to the handlers
                   INISettings.gvarExp(3).szValue = "10"
                   EventsSettings.OnSet()
                   Assert.Equal(New Object() {"10"}, gITD)
                   Assert.Null(gDecRule)
               End Sub)
    End Sub

    ''' <summary>
    ''' The file has three rows of 3, 2 and 4 fields and then empty lines. That gives rows 0..2, and
    ''' columns 0..3 from the widest row.
    ''' </summary>
    <Fact> Public Sub CsvParserReadsRowsAndColumns()
        Dim szFile As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(szFile, "a,b,c" & vbLf & "1,2" & vbLf & "3,4,5,6" & vbLf & vbLf)
        Dim sArr(,) As String = Nothing
        Dim csv As New CSVParser
        ' A Nothing separator still splits at the commas, and an empty answer means success.
        Assert.Equal("", csv.ReadArr(szFile, sArr, Nothing))
        Assert.Equal(2, UBound(sArr, 1))
        Assert.Equal(3, UBound(sArr, 2))
        Assert.Equal("c", sArr(0, 2))
        ' A short row leaves its missing cells as Nothing, not as "".
        Assert.Null(sArr(1, 2))
        Assert.Equal("6", sArr(2, 3))
        ' A missing file comes back as a "File not found" text, not as an exception.
        Assert.StartsWith("File not found", csv.ReadArr(szFile & ".none", sArr, ","))
        IO.File.Delete(szFile)
    End Sub
End Class
