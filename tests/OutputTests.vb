Option Explicit On

''' <summary>
''' Stimulus files, the output device and MATLAB through their stand-ins, and the
''' staircase plot of the results.
''' </summary>
Public Class OutputTests

    ''' <summary>Runs a in a fresh data directory, connected when blnConnect.</summary>
    Private Shared Sub InDataDir(ByVal a As Action, Optional ByVal blnConnect As Boolean = True)
        Ui.Run(Sub()
                   ' Asserting an empty error string makes a failed connect stop the test before a
                   ' runs. The disconnected test passes False to skip connecting.
                   If blnConnect Then Assert.Equal("", Output.Connect())
                   a()
               End Sub)
    End Sub

    ''' <summary>Type 2 items of 20 ms: one row a channel for each ITD.</summary>
    Private Shared Sub Type2(ByVal ParamArray varITD() As Object)
        ' Fixed left and right amplitudes of 100 and 110 reappear in the expected stimulus file
        ' names. OnCreateItemList must return 0 for the list to be usable.
        INISettings.glExpType = 2
        gStimLength = 20
        gPulseRem = New Object() {"0"}
        gAmpL = New Object() {"100"}
        gAmpR = New Object() {"110"}
        gITD = varITD
        Assert.Equal(0, Events.OnCreateItemList())
    End Sub

    ''' <summary>The log lines without the time.</summary>
    Private Shared Function LogLines() As String()
        ' Drops everything up to and including the first tab. A line with no tab has IndexOf -1,
        ' so Substring(0) keeps the whole line.
        LogLines = IO.File.ReadAllLines("OutputDevice.log").Select(Function(s) s.Substring(s.IndexOf(vbTab) + 1)).ToArray()
    End Function

    ''' <summary>The pulses of a stimulus file: time, electrode, amplitude, range, phase duration.</summary>
    Private Shared Function Pulses(ByVal szName As String) As Double()()
        ' The first line must be the timebase header. Every later line is split on single spaces
        ' and each field goes through Val, so a non-numeric field becomes 0.
        Dim szLines() As String = IO.File.ReadAllLines(szName & ".stm")
        Assert.Equal("TIMEBASE 2.5", szLines(0))
        Pulses = szLines.Skip(1).Select(Function(s) s.Split(" "c).Select(Function(v) Val(v)).ToArray()).ToArray()
    End Function

    <Fact> Public Sub StimulateSelectedPlaysReferenceThenTarget()
        InDataDir(Sub()
                      Type2("100")
                      Dim szL As String = "", szR As String = ""
                      ' Item 0 is the left channel. szL receives the target's name built with ITD
                      ' 100, and szR the right reference, both without ".stm".
                      Assert.Equal("", Events.OnStimulateSelected(0, 0, szL, szR))
                      ' As used here, CreateStimFileName takes channel, pulse removal, ITD and
                      ' amplitude; the references are the ITD 0 files of each channel.
                      Dim szRefL As String = CreateStimFileName(0, 0, 0, 100) & ".stm"
                      Dim szRefR As String = CreateStimFileName(1, 0, 0, 110) & ".stm"
                      Assert.Equal(CreateStimFileName(0, 0, 100, 100), szL)
                      Assert.Equal(szRefR, szR & ".stm")
                      ' Two log lines: the reference pair first, then the left target with the
                      ' unchanged right reference.
                      Assert.Equal(New String() {szRefL & vbTab & szRefR & vbTab & "2" & vbTab & "2", _
                                                 szL & ".stm" & vbTab & szRefR & vbTab & "2" & vbTab & "2"}, LogLines())
                  End Sub)
    End Sub

    <Fact> Public Sub CreateAllStimuliWritesFilePerItem()
        InDataDir(Sub()
                      Type2("100", "200")
                      Events.OnCreateAllStimuli()
                      Assert.Empty(Ui.Boxes)
                      ' the two references and each item's target
                      Assert.Equal(6, IO.Directory.GetFiles(".", "*.stm").Length)
                      For i As Integer = 0 To 3
                          ' Item i uses channel i Mod 2 and amplitude 100 or 110. For example,
                          ' item 3 is channel 1 with amplitude 110 and its own ITD.
                          Assert.True(CheckStimulationFile(CreateStimFileName(i Mod 2, 0, Val(ItemList.Item(i, "ITD")), 100 + 10 * (i Mod 2))))
                      Next
                      ' Creating files alone must not play anything, so no log exists.
                      Assert.False(IO.File.Exists("OutputDevice.log"))
                  End Sub)
    End Sub

    <Fact> Public Sub StimulateAllPlaysEveryItem()
        InDataDir(Sub()
                      Type2("100")
                      Events.OnStimulateAll()
                      Assert.Empty(Ui.Boxes)
                      Dim szLog() As String = LogLines()
                      ' Two items, each logged as a reference line followed by a target line.
                      Assert.Equal(4, szLog.Length)
                      ' item 2 is channel 1: its target moves the right ear
                      Assert.Equal(szLog(0), szLog(2))
                      Assert.StartsWith(CreateStimFileName(0, 0, 0, 100) & ".stm" & vbTab & CreateStimFileName(1, 0, 100, 110) & ".stm", szLog(3))
                  End Sub)
    End Sub

    <Fact> Public Sub PulseTrainCountTimesItdFadesAndRemoval()
        InDataDir(Sub()
                      ' 100 pulses at 1000 µs = 400 ticks, offset 4 µs = 2 ticks, ITD 100 µs = 40 ticks
                      gStimLength = 100
                      gIPI = 1000
                      Assert.Equal("", Create.CreateStimulus(0, 0, 100, 100, "a"))
                      Dim t()() As Double = Pulses("a")
                      Assert.Equal(100, t.Length)
                      ' Channel 0 with ITD 100 puts pulse i at 2 + 40 + 400·i ticks, e.g. pulse 99
                      ' at 39642. Amplitude is compared with itself here and checked by the fades
                      ' next: the 2400-tick fade-in spans six 400-tick intervals, so pulse 3 is
                      ' halfway at 50 and pulse 6 reaches 100.
                      For i As Integer = 0 To 99
                          Assert.Equal(New Double() {42 + 400 * i, 1, t(i)(2), 0, 0}, t(i))
                      Next
                      ' fade-in 6 ms = 2400 ticks, fade-out 20 ms = 8000 ticks
                      Assert.Equal(New Double() {0, 50, 100, 100, 50, 0}, {t(0)(2), t(3)(2), t(6)(2), t(79)(2), t(89)(2), t(99)(2)})
                      ' 50 % removed, first and last kept
                      Assert.Equal("", Create.CreateStimulus(1, 50, 0, 100, "b"))
                      ' Channel 1 with no ITD starts at the 2-tick offset. Half of the 100 pulses
                      ' remain, yet every remaining time is still 2 modulo 400, so removal drops
                      ' whole pulse slots rather than shifting pulses.
                      t = Pulses("b")
                      Assert.Equal(50, t.Length)
                      Assert.Equal(2, t(0)(0))
                      Assert.Equal(2 + 400 * 99, t(49)(0))
                      Assert.All(t, Sub(p) Assert.Equal(2.0, p(0) Mod 400))
                  End Sub)
    End Sub

    <Fact> Public Sub StimulationWhileDisconnectedReturnsError()
        InDataDir(Sub()
                      Type2("100")
                      ' Without a connection, the first failing step is the MATLAB stimulus for
                      ' channel 0, and the message carries each caller's prefix.
                      Assert.Equal("Stimulate Selected Item: CreateStimulus, Channel 0: MatlabStimulus: Output not connected.", _
                                   Events.OnStimulateSelected(0, 0, "", ""))
                      ' files made while connected
                      Assert.Equal("", Output.Connect())
                      ' A missing file is reported even while connected.
                      Assert.StartsWith("LoadStimulationFile: File not found: ", LoadStimulationFile("none", "none", 0, 0))
                      Events.OnCreateAllStimuli()
                      Output.Disconnect()
                      ' After disconnecting, files exist, so the failure moves to the load step;
                      ' start and wait each report the missing connection themselves.
                      Assert.Equal("Stimulate Selected Item: LoadStimulationFile: Output not connected.", Events.OnStimulateSelected(0, 0, "", ""))
                      Assert.Equal("StartStimulation: Output not connected.", StartStimulation())
                      Assert.Equal("WaitForReady: Output not connected.", WaitForReady(10, 0))
                  End Sub, False)
    End Sub

    <Fact> Public Sub WaitsEndOnCancelOrTimeout()
        InDataDir(Sub()
                      ' a train of 990 ms
                      gStimLength = 1000
                      Assert.Equal("", Create.CreateStimulus(0, 0, 0, 100, "a"))
                      Assert.Equal("", LoadStimulationFile("a", "a", 0, 0))
                      Assert.Equal("", StartStimulation())
                      ' The 10 ms limit expires long before the train ends.
                      Assert.Equal("WaitForReady: Timeout after 10 ms.", WaitForReady(10, 0))
                      Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
                      Dim dEnd As Decimal
                      ' The tick sets gblnCancel, so the waits below return early instead of
                      ' running to the end of the train.
                      Ui.Tick = Sub() gblnCancel = True
                      Assert.False(WaitHP(dEnd, 0))
                      Assert.True(WaitHP(dEnd, 10000))
                      Assert.Equal("", WaitForReady(10000, 0))
                      ' The cancelled waits together finish well under the train's length.
                      Assert.True(sw.ElapsedMilliseconds < 900)
                  End Sub)
    End Sub

    <Fact> Public Sub PlotStaircaseWritesPngPerType()
        InDataDir(Sub()
                      ' Item index 1 appears as "Item_2" in the plot file names.
                      ItemList.ItemCount = 2
                      ItemList.Item(1, "PULSE REMOVAL") = "5"
                      ItemList.Item(1, "DEC. RULE") = "1"
                      ItemList.Item(1, "AMPS") = "[100 120] [105 125] [100 120] [95 115]"
                      ItemList.Item(1, "RESPONSES") = "1 0 0 1"
                      ItemList.Item(1, "TURNAROUNDS") = "[105 125] [95 115]"
                      My.MyProject.Forms.frmMain.lvItems.Items(1).Selected = True
                      ' This first plot runs with whatever type is already in effect; its file
                      ' name includes the decision rule, unlike the type 1 plot.
                      Result.Execute(1)
                      INISettings.glExpType = 1
                      ItemList.Item(1, "ALL ITDS") = "500 400 450"
                      ItemList.Item(1, "CORRECT") = "1 0 1"
                      ItemList.Item(1, "TURNAROUNDS") = "400"
                      Result.Execute(1)
                      Assert.Empty(Ui.Boxes)
                      For Each szFile As String In {"Staircase_Item_2_Pulse_Removal_5_Dec_Rule_1.png", "Staircase_Item_2_Pulse_Removal_5.png"}
                          ' Using disposes the bitmap, so the PNG file is not left locked.
                          Using bmp As New Bitmap(szFile)
                              Assert.Equal(640, bmp.Width)
                          End Using
                      Next
                  End Sub)
    End Sub
End Class
