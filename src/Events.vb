' Implements the event hooks for four two-interval listening experiments that share one item list.
' OnLoad fills parallel per-type arrays (name, request text, mode, response names, AFC, IFC), the
' settings constants and variables, and the settings-form callbacks. OnExpShow reads those arrays
' to set up the response form, and OnCreateItemList expands the pulse-removal, amplitude,
' loudness, decision-rule and ITD lists into item rows. OnStartExperiment then runs trials on the
' current item: it creates reference and target files with Create.CreateStimSequence, plays them
' in two timed intervals, waits for a response and writes the outcome into the item's columns.
' Types 0 and 1 run staircases whose history, turnarounds and threshold calculation live in those
' columns, while types 2 and 3 give each item one scored trial.
Option Strict Off
Option Explicit On

Imports System.Math

''' <summary>
''' The module keeps no fields of its own. Every method reads and writes globals of FWintern,
''' INISettings and Config and drives frmMain, frmExp and frmSettings. OnExpShow and
''' OnStartExperiment index the per-type arrays that OnLoad fills, so those assignments must exist
''' before either runs. The stimulation methods work on the rows that OnCreateItemList builds,
''' addressed through ItemList.ItemIndex.
''' </summary>
Module Events
    '=========================================================================================
    ' OnLoad
    '=========================================================================================
    ' Is triggered during start-up.
    '
    ' Input:
    ' Return:
    Public Sub OnLoad()

        '--- Define data directories
        Call DataDirectory.AddDir("Default data directory", "D:\Share")
        ' Each AddDir call pairs a display label with a fixed path, so the set of data folders can
        ' only be changed by editing these calls.
        Call DataDirectory.AddDir("my directory number 2", "C:\Windows")


        '--- Set default values for the 'Settings\Signal Settings' dialog (optional)
        Call INISettings.SignalDefault(0, 1, 2, 3, 4, 5, 6, 20)


        '--- Experiment selected in the 'Settings\Experiment Settings' dialog
        ' Define experiment settings defaults
        '
        ' Experiment 1 
        gszExpTypeNames(0) = "Adaptive Loudness Balancing"
        ' Each experiment type uses the same index in all six parallel arrays: name, request text,
        ' mode, response names, AFC and IFC. A new type must fill all six at one new index,
        ' because OnExpShow reads them with lType and OnStartExperiment reads them with glExpType.
        gszExpRequestText(0) = "Welcher Ton war lauter?"        '"Which tone was louder?"
        ' Type 0 is the only type given mode 3; types 1 to 3 use mode 0. The value is passed
        ' unchanged to frmExp.Init in OnExpShow and is not read anywhere else in this module.
        FWintern.glExpMode(0) = 3
        ' The names are joined with cResponseNameSeparator so that OnExpShow can Split them back
        ' into an array. Their order fixes the response indices: 0 for the first interval and 1
        ' for the second. The type 0 scoring in OnStartExperiment depends on exactly this order
        ' when it normalises responses.
        FWintern.gszExpResponseNames(0) = "Erstes lauter" & FWintern.cResponseNameSeparator & "Zweites lauter"           '"First louder" "Second louder"
        ' An AFC of 2 sizes the button and key arrays in OnExpShow to indices 0 and 1. In
        ' OnStartExperiment it also limits the accepted responses to 0 and 1, because the response
        ' wait only ends on an index below glExpAFC.
        FWintern.glExpAFC(0) = 2
        ' In this module glExpIFC is only handed to frmExp.Init.
        FWintern.glExpIFC(0) = 2

        ' Experiment 2
        FWintern.gszExpTypeNames(1) = "Discrimination, Adaptive"
        ' Types 1 to 3 share this request text and the 'Links'/'Rechts' response names. They
        ' differ in how OnCreateItemList builds their rows and how OnStartExperiment presents and
        ' scores them.
        gszExpRequestText(1) = "War der zweite Ton links oder rechts vom ersten Ton?"       '"Was the second tone right or left of the first tone?"
        FWintern.glExpMode(1) = 0
        ' "Links" is response 0 and "Rechts" is response 1. Types 1 to 3 compare these indices
        ' with iTarget or CHANNEL.
        FWintern.gszExpResponseNames(1) = "Links" & FWintern.cResponseNameSeparator & "Rechts"                              '"Left" "Right"
        FWintern.glExpAFC(1) = 2
        FWintern.glExpIFC(1) = 2

        'Experiment 3
        FWintern.gszExpTypeNames(2) = "Discrimination, Classic"
        gszExpRequestText(2) = "War der zweite Ton links oder rechts vom ersten Ton?"  '"Was the second tone right or left of the first tone?"
        FWintern.glExpMode(2) = 0
        FWintern.gszExpResponseNames(2) = "Links" & FWintern.cResponseNameSeparator & "Rechts"                              '"Left" "Right"
        FWintern.glExpAFC(2) = 2
        FWintern.glExpIFC(2) = 2

        'Experiment 4
        FWintern.gszExpTypeNames(3) = "Discrimination (ITD+ILD), Classic"
        gszExpRequestText(3) = "War der zweite Ton links oder rechts vom ersten Ton?"  '"Was the second tone right or left of the first tone?"
        FWintern.glExpMode(3) = 0
        ' Type 3 gets the same array settings as type 2. OnCreateItemList and OnStartExperiment
        ' handle 2 and 3 in one branch, while OnCreateAllStimuli and OnStimulateAll act on type 2
        ' only.
        FWintern.gszExpResponseNames(3) = "Links" & FWintern.cResponseNameSeparator & "Rechts"
        FWintern.glExpAFC(3) = 2
        FWintern.glExpIFC(3) = 2

        '--- Add 'Settings\Constants' variables for each experiment
        ReDim INISettings.gconstExp(11)
        ' The ReDim above gives twelve constant slots, 0 to 11. Each slot index is held in a named
        ' local so that the With blocks read by name. OnConnect and OnDisconnect address this
        ' first slot by the literal index 0, so it has to stay at index 0.
        Dim lStimDur As Integer = 0
        With INISettings.gconstExp(lStimDur)
            .szName = "Stimulus Duration"
            .szDescription = "Sets the duration of the stimulus. Offset is not included."
            .szUnit = "ms"
            ' The flag value is a raw number cast to VariableFlags. OnConnect later overwrites
            ' this slot's flags with 33075 and OnDisconnect with 307. After a disconnect the slot
            ' therefore no longer carries the 1587 set here.
            .Flags = CType(1587, FWintern.VariableFlags)
            ' Defaults are stored as strings even for numeric entries. dMin and dMax give the
            ' allowed range, here 1 to 5000 ms. The start checks in OnStartExperiment name this
            ' setting in their message for a stimulus duration below 1.
            .varDefault = "300"
            .dMin = 1
            .dMax = 5000
        End With

        Dim lPulsePeriod As Integer = 1
        With INISettings.gconstExp(lPulsePeriod)
            .szName = "Stimulus Pulse Period"
            .szUnit = "us"
            ' This block sets no dMin or dMax, so no range is given for the pulse period. Its flag
            ' value 307 is the same number that OnDisconnect writes into slot 0.
            .Flags = CType(307, FWintern.VariableFlags)
            .varDefault = "10000"
            .szDescription = "Sets the pulse period."
        End With

        Dim lInterleaved As Integer = 2        'number of interleaved items
        With INISettings.gconstExp(lInterleaved)
            .szName = "Number of Interleaved Items"
            .szDescription = "1: No interleaving; enter a high value like '1e9' to interleave all items"
            ' Only a lower bound of 1 is set. The description invites a very large value such as
            ' '1e9' to interleave every item, which is why no dMax is given.
            .Flags = CType(528, FWintern.VariableFlags)
            .dMin = 1
            .varDefault = "2"
        End With

        Dim lTurnarounds As Integer = 3      'turnarounds
        With INISettings.gconstExp(lTurnarounds)
            .szName = "Turnarounds"
            .szDescription = "Sets the number of Turnarounds for every item."
            ' Turnarounds and Turnarounds for Calculation share the flag value 531. The defaults
            ' 12 and 6 pass the start checks whose messages name these two settings: both are at
            ' least 1, the second is not above the first, and 6 is even, so no warning is shown.
            .Flags = CType(531, FWintern.VariableFlags)
            .dMin = 1
            .varDefault = "12"
        End With

        Dim lTurnaroundsCalc As Integer = 4      '# of turnarounds for calculation
        With INISettings.gconstExp(lTurnaroundsCalc)
            .szName = "Turnarounds for Calculation"
            .szDescription = "Sets the number of Turnarounds used for threshold calculation. It is recommended to use an even number!"
            ' An odd value here does not block the experiment. OnStartExperiment only shows an
            ' OK/Cancel notice for it, and Cancel ends the run through the Canceled path.
            .Flags = CType(531, FWintern.VariableFlags)
            .dMin = 1
            .varDefault = "6"
        End With

        Dim lStepInit As Integer = 5      'initial step size
        With INISettings.gconstExp(lStepInit)
            .szName = "Initial Step Size"
            .szDescription = "Step size for adaptive procedure. (Initial value, will be decreased with Factor at every Turnaround.)"
            .szUnit = "% DR"
            ' This is the only constant whose flags use a named VariableFlags member instead of a
            ' cast number. Like the other step entries it is in % DR and has a lower bound of 1.
            .Flags = FWintern.VariableFlags.vfNumeric
            .varDefault = "10"
            .dMin = 1
        End With

        Dim lStepMin As Integer = 6      'minimal step size
        With INISettings.gconstExp(lStepMin)
            .szName = "Minimal Step Size"
            .szDescription = "Minimal Step size for adaptive procedure. (Initial value will be decreased with Factor until it reaches Min. Step Size Value.)"
            .szUnit = "% DR"
            .Flags = CType(515, FWintern.VariableFlags)
            .varDefault = "2"
            .dMin = 1
        End With

        Dim lStepFactor As Integer = 7        'factor to decrease the step size
        With INISettings.gconstExp(lStepFactor)
            .szName = "Factor to decrease Step Size"
            .szDescription = "Initial value will be decreased with that Factor at every Turnaround. If value is '0' Step Size will jump to Min. Value after first Turnaround. If value is '1' Step Size will not deviate from Initial Step Size."
            ' The factor keeps the range 0 to 1 here. At experiment start, types 0 and 1 reject a
            ' factor above 1 again, with a message that points back to this setting.
            .Flags = CType(1539, FWintern.VariableFlags)
            .varDefault = "0.7"
            .dMin = 0
            .dMax = 1
        End With

        Dim lDown As Integer = 8        'nr responses to proceed - x-down
        With INISettings.gconstExp(lDown)
            .szName = "1-up,"
            .szDescription = "How many correct responses in a row are needed for a Turnaround"
            .szUnit = "-down method"
            ' Name and unit are separate strings around the value, and the default of 2 is kept as
            ' text like the other defaults.
            .Flags = CType(531, FWintern.VariableFlags)
            .dMin = 1
            .varDefault = "2"
        End With

        Dim lItdStart As Integer = 9
        With INISettings.gconstExp(lItdStart)
            .szName = "ITD Start Value"
            ' The last three slots, 9 to 11, get only a name and the same flag value 49152. They
            ' have no default, description, unit or range.
            .Flags = CType(49152, FWintern.VariableFlags)
        End With

        Dim lTermAbove As Integer = 10
        With INISettings.gconstExp(lTermAbove)
            .szName = "Terminate above"
            .Flags = CType(49152, FWintern.VariableFlags)
        End With

        Dim lIld As Integer = 11
        With INISettings.gconstExp(lIld)
            .szName = "ILD"
            .Flags = CType(49152, FWintern.VariableFlags)
        End With

        '--- Add 'Settings\Variables' variables for each experiment
        ReDim INISettings.gvarExp(5)
        ' The ReDim above gives six variable slots, 0 to 5. Unlike the constants, variables take
        ' their default from szDefault, and the defaults here are ';'-separated lists of values,
        ' such as five pulse-removal percentages.
        With INISettings.gvarExp(0)
            .szName = "Percentage of Removed Pulses"
            .szUnit = "%"
            .Flags = CType(1795, FWintern.VariableFlags)
            .szDefault = "0;5;10;20;40"
            .dMin = 0
            .dMax = 100
            .szDescription = "Sets the percentage of pulses removed from the pulse train (first and last pulse always remain)."
        End With

        With INISettings.gvarExp(1)
            .szName = "Amplitude Left"
            .szDescription = "Sets the left amplitude of electrode pair. When empty, loudness units must be specified."
            .szUnit = "CU or dB FS"
            ' Amplitude Left and Amplitude Right both allow 0 to 127 but get different flag values
            ' (1539 and 132611). The description ties an empty left amplitude to loudness units,
            ' which matches the OnCreateItemList branches that accept a loudness list when no left
            ' amplitudes exist.
            .Flags = CType(1539, FWintern.VariableFlags)
            .szDefault = "0"
            .dMin = 0
            .dMax = 127
        End With

        With INISettings.gvarExp(2)
            .szName = "Amplitude Right"
            .szDescription = "Sets the right amplitude of electrode pair."
            .szUnit = "CU or dB FS"
            .Flags = CType(132611, FWintern.VariableFlags)
            .szDefault = "0"
            .dMin = 0
            .dMax = 127
        End With

        With INISettings.gvarExp(3)
            .szName = "ITD"
            .szDescription = "Not used."
            ' ITD and Loudness (slot 5) are both marked with the named vfDisabled flag and
            ' described as not used, and neither gets a default.
            .Flags = FWintern.VariableFlags.vfDisabled
        End With

        With INISettings.gvarExp(4)
            .szName = "Decision Rule"
            .szDescription = "Sets the decision rule for the corresponding adaptive sequence: " & _
                    "'0': two consecutive responses of louder (lauter) cause the intensity of the stimulus to be decreased; " & _
                    "'1': two consecutive responses of softer (leiser) cause the intensity of the stimulus to be increased."
            ' szUnit lists the two allowed values, and dMin/dMax repeat the range 0 to 1. At type
            ' 0 start, OnStartExperiment checks every unfinished item's DEC. RULE cell against 0
            ' and 1 once more.
            .szUnit = "0;1"
            .Flags = CType(198147, FWintern.VariableFlags)
            ' The default is a two-entry list. OnCreateItemList pairs each type 0 decision-rule
            ' entry with the amplitude entry at the same index and rejects lists of unequal
            ' length, so two rules need two amplitude entries.
            .szDefault = "0;1"
            .dMin = 0
            .dMax = 1
        End With

        With INISettings.gvarExp(5)
            .szName = "Loudness"
            .szDescription = "Not used."
            .Flags = FWintern.VariableFlags.vfDisabled
        End With

        ' One string holds all five result actions, separated by ';'.
        frmMain.SetResultList( _
                      "Show Results Table;" & _
                      "Plot Staircase (current item);" & _
                      "Re-Calc. THR, STD (current item);" & _
                      "Calculate Mean Threshold per Condition;" & _
                      "Calculate Mean Threshold All")


        '--- Set callback functions for special form needs
        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)                'set callback function

        ' All four settings-form hooks are handed over as delegates to EventsSettings methods.
        ' They are registered once, here at start-up, together with the rest of the settings
        ' definitions.
        frmSettings.SetOnLoadCallback(AddressOf EventsSettings.OnLoad)

        frmSettings.SetOnChangeCallback(AddressOf EventsSettings.OnChange)
        frmSettings.SetOnExpTypeCallback(AddressOf EventsSettings.OnExpTypeChange)


    End Sub

    '=========================================================================================
    ' OnExpShow
    '  Is called after a new experiment was selected by the user from the menu.
    '  Use this function to initialize and display the response form. 
    ' Input:
    '   lType   The 0-based experiment type index.
    '   rectPos Rect size where to display this form. Use this
    '           information when calling the Load method on other forms/dialogs.
    '   lFlags  Flag field passed to the response form.
    ' Return:
    Public Sub OnExpShow(ByRef lType As Int32, ByRef rectPos As Proc.RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = 0)

        ' Sets up frmExp for lType from the arrays filled in OnLoad. The order is Init first, then
        ' names, buttons, keys and request text, then Show and SetSize. An error from Init stops
        ' the setup before anything else is configured.
        Dim szError As String
        Dim szResponseNames() As String
        Dim lBtns() As Integer
        Dim lKeys() As Integer
        'Initialize response form
        szError = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        ' Len returns a non-zero count for any error text. With Option Strict Off VB treats that
        ' count as True. An empty string gives 0, so setup continues.
        If Len(szError) Then
            MsgBox(szError, MsgBoxStyle.Critical)
            Exit Sub
        End If

        '--- Define class members
        'Enter response names on form that will be displayed in the order as entered here.
        szResponseNames = Split(gszExpResponseNames(lType), cResponseNameSeparator)
        ' Split on cResponseNameSeparator turns the joined names back into an array, so each name
        ' keeps the index it was given in OnLoad: 'Links' 0 and 'Rechts' 1, or first 0 and second
        ' 1.
        frmExp.SetResponseNames(szResponseNames, Nothing, Nothing, Nothing)

        'Enter response buttons on form that will be displayed in the order as entered here.
        ReDim lBtns(glExpAFC(lType) - 1)

        ' lBtns is sized to glExpAFC entries, and both branches write indices 0 and 1, so an AFC
        ' of at least 2 is needed. Types 1-3 and type 0 receive the same two button values. For
        ' any other lType the array keeps its default zeros.
        Select Case lType
            Case 1, 2, 3
                lBtns(0) = 6
                lBtns(1) = 7
            Case 0
                lBtns(0) = 6
                lBtns(1) = 7
        End Select
        frmExp.SetResponseButtons(lBtns, 0, 0)

        'Enter response keys on form that will be triggered when a
        'KeyDown or KeyPress event occurs on the form.
        ReDim lKeys(glExpAFC(lType) - 1)
        ' Types 1 to 3 map NumPad4 and NumPad6 to responses 0 and 1 ('Links', 'Rechts'). Type 0
        ' maps NumPad1 and NumPad2 to first and second. SetResponseKeys is called only inside
        ' these branches, so another type gets no response keys at all.
        Select Case lType

            Case 1, 2, 3
                lKeys(0) = Keys.NumPad4
                lKeys(1) = Keys.NumPad6
                frmExp.SetResponseKeys(lKeys, Keys.Add, Keys.Add)

            Case 0
                lKeys(0) = Keys.NumPad1
                lKeys(1) = Keys.NumPad2
                frmExp.SetResponseKeys(lKeys, Keys.Add, Keys.Add)

        End Select


        'Enter text that will be displayed as request
        frmExp.SetRequestText(gszExpRequestText(lType), System.Drawing.Color.Empty)

        'Display the form
        frmExp.Show()
        ' The form is shown before it is sized. SetSize takes rectPos as left, width, top, height,
        ' in that argument order.
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)
    End Sub

    '=========================================================================================
    ' OnCreateItemList()
    '  Is called when the user selected menu option 'Experiment\Create Item List).
    '  Use this function to set up the item list.
    ' Input:
    '   - none -
    ' Return:
    '   0       If the item list was created;
    '   1       If the item list could not be created (an error message is shown).
    Public Function OnCreateItemList() As Int32

        ' lRes is never assigned before ErrExit, so every failure returns 1 and the success path
        ' returns 0.
        Dim lRes As Int32
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim lCount As Integer
        Dim szError As String

        ' This check runs before ItemList.Clear, so a missing pulse-removal list leaves the
        ' previous list untouched. Every later check runs after Clear, and any failure there
        ' leaves an empty list behind.
        If IsNothing(gPulseRem) Then
            szError = "No conditions for pulse removal defined!"
            GoTo ErrExit
        End If

        With FWintern.ItemList

            .Clear()
            ' glExpType selects the row layout. A type outside 0 to 3 matches no case, leaves the
            ' list cleared and still returns 0.
            Select Case glExpType
                Case 0
                    If IsNothing(gDecRule) Then
                        szError = "No decision rule defined!"
                        GoTo ErrExit
                    End If
                    If IsNothing(gAmpL) Then
                        szError = "No amplitudes defined!"
                        GoTo ErrExit
                    End If
                    ' Type 0 takes the left amplitude, right amplitude and decision rule from the
                    ' same index i2, so the amplitude and rule lists must have the same length.
                    ' The rows are the product of pulse-removal entries and rule entries, with
                    ' pulse removal outermost. Example: 2 pulse values, rules '0;1' and two
                    ' amplitudes give 4 rows with INDEX 1 to 4.
                    If UBound(gAmpL) <> UBound(gDecRule) Then
                        szError = "Number of starting amplitudes and decision rules not equal!"
                        GoTo ErrExit
                    End If
                    lCount = 0      'counts all items
                    For i1 = 0 To UBound(gPulseRem)
                        For i2 = 0 To UBound(gDecRule)
                            ' ItemCount grows by one before each row is written, so row lCount
                            ' exists when its cells are set. INDEX is 1-based while lCount is
                            ' 0-based.
                            .ItemCount = lCount + 1
                            .Item(lCount, "INDEX") = TStr(lCount + 1)
                            ' Val reads the leading number of each entry, so text that does not
                            ' start with a number becomes 0 before TStr formats it. Each cell
                            ' therefore holds a normalised numeric string.
                            .Item(lCount, "PULSE REMOVAL") = TStr(Val(gPulseRem(i1)))
                            .Item(lCount, "START AMP L") = TStr(Val(gAmpL(i2)))
                            .Item(lCount, "START AMP R") = TStr(Val(gAmpR(i2)))
                            .Item(lCount, "DEC. RULE") = TStr(Val(gDecRule(i2)))
                            lCount = lCount + 1
                        Next i2
                    Next i1

                Case 1
                    ' The four branches cover every combination of gAmpL and gLoud being set or
                    ' not. And evaluates both sides here, which has no effect because IsNothing
                    ' has no side effects. Amplitudes alone give AMP L/AMP R, loudness alone gives
                    ' LOUDNESS, and both together give all three and need equal lengths.
                    If Not IsNothing(gAmpL) And IsNothing(gLoud) Then
                        lCount = 0      ' counts all items
                        For i1 = 0 To UBound(gPulseRem)
                            For i2 = 0 To UBound(gAmpL)
                                .ItemCount = lCount + 1
                                .Item(lCount, "INDEX") = TStr(lCount + 1)
                                .Item(lCount, "PULSE REMOVAL") = TStr(Val(gPulseRem(i1)))
                                .Item(lCount, "AMP L") = TStr(Val(gAmpL(i2)))
                                .Item(lCount, "AMP R") = TStr(Val(gAmpR(i2)))
                                lCount = lCount + 1
                            Next
                        Next
                    ElseIf Not IsNothing(gAmpL) And Not IsNothing(gLoud) Then
                        If UBound(gAmpL) <> UBound(gLoud) Then
                            szError = "Number of amplitudes and loudness units not equal!"
                            GoTo ErrExit
                        End If
                        lCount = 0      ' counts all items
                        For i1 = 0 To UBound(gPulseRem)
                            For i2 = 0 To UBound(gAmpL)
                                .ItemCount = lCount + 1
                                .Item(lCount, "INDEX") = TStr(lCount + 1)
                                .Item(lCount, "PULSE REMOVAL") = TStr(Val(gPulseRem(i1)))
                                .Item(lCount, "AMP L") = TStr(Val(gAmpL(i2)))
                                .Item(lCount, "AMP R") = TStr(Val(gAmpR(i2)))
                                .Item(lCount, "LOUDNESS") = TStr(Val(gLoud(i2)))
                                lCount = lCount + 1
                            Next
                        Next
                    ElseIf IsNothing(gAmpL) And Not IsNothing(gLoud) Then
                        lCount = 0      ' counts all items
                        For i1 = 0 To UBound(gPulseRem)
                            For i2 = 0 To UBound(gLoud)
                                .ItemCount = lCount + 1
                                .Item(lCount, "INDEX") = TStr(lCount + 1)
                                .Item(lCount, "PULSE REMOVAL") = TStr(Val(gPulseRem(i1)))
                                .Item(lCount, "LOUDNESS") = TStr(Val(gLoud(i2)))
                                lCount = lCount + 1
                            Next
                        Next
                    ElseIf IsNothing(gAmpL) And IsNothing(gLoud) Then
                        szError = "Neither amplitudes nor loudness units defined!"
                        GoTo ErrExit
                    End If


                ' Types 2 and 3 write two rows for each combination, CHANNEL 0 followed by CHANNEL
                ' 1. ItemCount therefore grows by two before the pair is written. Amplitude (or
                ' loudness) is the outermost loop, then pulse removal, then ITD: 2 amplitudes, 3
                ' pulse values and 1 ITD give 12 rows.
                Case 2, 3
                    If IsNothing(gITD) Then
                        szError = "No ITDs defined"
                        GoTo ErrExit
                    End If
                    If Not IsNothing(gAmpL) And IsNothing(gLoud) Then
                        lCount = 0
                        For i3 = 0 To UBound(gAmpL)
                            For i2 = 0 To UBound(gPulseRem)
                                For i1 = 0 To UBound(gITD)
                                    ' channel 0                     
                                    .ItemCount = lCount + 2
                                    ' Both rows of a pair hold the same values except INDEX and
                                    ' CHANNEL. OnStartExperiment reads CHANNEL back and scores a
                                    ' response equal to it as wrong.
                                    .Item(lCount, "INDEX") = TStr(lCount + 1)
                                    .Item(lCount, "PULSE REMOVAL") = TStr(Val(gPulseRem(i2)))
                                    .Item(lCount, "ITD") = TStr(Val(gITD(i1)))
                                    .Item(lCount, "AMP L") = TStr(Val(gAmpL(i3)))
                                    .Item(lCount, "AMP R") = TStr(Val(gAmpR(i3)))
                                    .Item(lCount, "CHANNEL") = "0"
                                    lCount = lCount + 1
                                    ' channel 1
                                    .Item(lCount, "INDEX") = TStr(lCount + 1)
                                    .Item(lCount, "PULSE REMOVAL") = TStr(Val(gPulseRem(i2)))
                                    .Item(lCount, "ITD") = TStr(Val(gITD(i1)))
                                    .Item(lCount, "AMP L") = TStr(Val(gAmpL(i3)))
                                    .Item(lCount, "AMP R") = TStr(Val(gAmpR(i3)))
                                    .Item(lCount, "CHANNEL") = "1"
                                    lCount = lCount + 1
                                Next
                            Next
                        Next
                    ElseIf Not IsNothing(gAmpL) And Not IsNothing(gLoud) Then
                        If UBound(gAmpL) <> UBound(gLoud) Then
                            szError = "Number of amplitudes and loudness units not equal!"
                            GoTo ErrExit
                        End If
                        lCount = 0
                        For i3 = 0 To UBound(gAmpL)
                            For i2 = 0 To UBound(gPulseRem)
                                For i1 = 0 To UBound(gITD)
                                    ' channel 0
                                    .ItemCount = lCount + 2
                                    .Item(lCount, "INDEX") = TStr(lCount + 1)
                                    .Item(lCount, "PULSE REMOVAL") = TStr(Val(gPulseRem(i2)))
                                    .Item(lCount, "ITD") = TStr(Val(gITD(i1)))
                                    .Item(lCount, "AMP L") = TStr(Val(gAmpL(i3)))
                                    .Item(lCount, "AMP R") = TStr(Val(gAmpR(i3)))
                                    ' With both lists present, LOUDNESS is taken at the amplitude
                                    ' index i3. This is why the two lists had to have equal
                                    ' length.
                                    .Item(lCount, "LOUDNESS") = TStr(Val(gLoud(i3)))
                                    .Item(lCount, "CHANNEL") = "0"
                                    lCount = lCount + 1
                                    ' channel 1
                                    .Item(lCount, "INDEX") = TStr(lCount + 1)
                                    .Item(lCount, "PULSE REMOVAL") = TStr(Val(gPulseRem(i2)))
                                    .Item(lCount, "ITD") = TStr(Val(gITD(i1)))
                                    .Item(lCount, "AMP L") = TStr(Val(gAmpL(i3)))
                                    .Item(lCount, "AMP R") = TStr(Val(gAmpR(i3)))
                                    .Item(lCount, "LOUDNESS") = TStr(Val(gLoud(i3)))
                                    .Item(lCount, "CHANNEL") = "1"
                                    lCount = lCount + 1
                                Next
                            Next
                        Next
                    ElseIf IsNothing(gAmpL) And Not IsNothing(gLoud) Then
                        lCount = 0
                        For i3 = 0 To UBound(gLoud)
                            For i2 = 0 To UBound(gPulseRem)
                                For i1 = 0 To UBound(gITD)
                                    ' channel 0
                                    .ItemCount = lCount + 2
                                    .Item(lCount, "INDEX") = TStr(lCount + 1)
                                    .Item(lCount, "PULSE REMOVAL") = TStr(Val(gPulseRem(i2)))
                                    .Item(lCount, "ITD") = TStr(Val(gITD(i1)))
                                    .Item(lCount, "LOUDNESS") = TStr(Val(gLoud(i3)))
                                    .Item(lCount, "CHANNEL") = "0"
                                    lCount = lCount + 1
                                    ' channel 1
                                    .Item(lCount, "INDEX") = TStr(lCount + 1)
                                    .Item(lCount, "PULSE REMOVAL") = TStr(Val(gPulseRem(i2)))
                                    .Item(lCount, "ITD") = TStr(Val(gITD(i1)))
                                    .Item(lCount, "LOUDNESS") = TStr(Val(gLoud(i3)))
                                    .Item(lCount, "CHANNEL") = "1"
                                    lCount = lCount + 1
                                Next
                            Next
                        Next
                    ElseIf IsNothing(gAmpL) And IsNothing(gLoud) Then
                        szError = "Neither amplitudes nor loudness units defined!"
                        GoTo ErrExit
                    End If

            End Select
            ' Reached only when no check failed. SetOptimalColWidth then fits the columns to the
            ' new contents.
            OnCreateItemList = 0
            .SetOptimalColWidth()
        End With
        Exit Function

ErrExit:
        If Len(szError) = 0 Then szError = TStr(lRes)

        ' The message box blocks until dismissed. The title names the menu action so the failure
        ' can be traced to item-list creation.
        MsgBox(szError, MsgBoxStyle.Critical, "Create Item List")

        ' lRes is still 0 at this point, so this line makes the return value 1.
        If lRes = 0 Then lRes = 1

        OnCreateItemList = lRes

    End Function

    '=========================================================================================
    ' OnStimulateSelected()
    '  Is called when the user selected menu option 'Experiment\Create Selected Stimulus',
    '   'Experiment\Stimulate Selected Item' or double clicks an item.
    '  Use this function to create the stimulus for the selected item and to stimulate it.
    ' Input:
    '   lRow    The selected (0-based) item index.
    '   lTO     Returns the timeout.
    '   szLeft  On return holds the stimulus file for the left reference electrode.
    '   szRight On return holds the stimulus file for the right target electrode.
    ' Return:
    '   String containing the error message or
    '   "", if no error occured.
    Public Function OnStimulateSelected(ByRef lRow As Int32, ByRef lTO As Int32, _
                                            ByRef szLeft As String, ByRef szRight As String) As String

        ' Plays one item as two separate presentations, reference first and target second, without
        ' the response form. It returns '' on success or after a cancel, and a message prefixed
        ' with the action name on error. szLeft and szRight are ByRef, so the caller sees the
        ' target names used here, while the reference names stay in locals.
        Dim szError As String
        Dim dEndTime As Decimal
        Dim szRefL As String
        Dim szRefR As String

        szRefL = ""
        szRefR = ""

        ' dEndTime is shared by every WaitHP call in this method. The calls with 0 come right
        ' before each new timed step, and any call that returns True is handled as a cancel.
        WaitHP(dEndTime, 0)

        ' set current item
        ItemList.ItemIndex = lRow

        ' ItemIndex is set before file creation, so the list's current row stays on lRow for the
        ' whole presentation.
        szError = Create.CreateStimSequence(lRow, szLeft, szRight, szRefL, szRefR)

        If Len(szError) Then
            GoTo ErrExit
        End If

        ' lTO adds glOffsetL divided by 1000 to the stimulus length. The Double result is rounded
        ' when assigned to Int32. Example: gStimLength 300 and glOffsetL 1500 give 301.5, stored
        ' as 302. WaitForReady later gets twice this value.
        lTO = Config.gStimLength + (glOffsetL / 1000)

        ' The reference files (szRefL/szRefR) are loaded and played first, and the target
        ' files (szLeft/szRight) second.
        szError = LoadStimulationFile(szRefL, szRefR, 0, 0)

        If Len(szError) Then
            GoTo ErrExit
        End If

        '--- Print status and wait for the specified time 
        frmMain.SetOutputStatus(0, fOutputStatus.osDismantling)
        frmMain.SetOutputStatus(1, fOutputStatus.osDismantling)

        ' Only glPreStimBreak comes before the reference. This method shows no response-form
        ' screens between the steps.
        If WaitHP(dEndTime, glPreStimBreak) Then
            GoTo Canceled
        End If

        ' A set gblnCancel here is reported only in the status bar. The method still returns ''
        ' and skips the message box that the Canceled label shows.
        If FWintern.gblnCancel = True Then
            frmMain.SetStatus("Stimulation canceled")
        Else
            szError = StartStimulation()
            If Len(szError) Then GoTo ErrExit

            frmMain.SetStatus("Stimulation in process - Please wait...")
            ' The timeout is twice lTO, for example 604 when lTO is 302. Any error text from the
            ' wait ends the method through ErrExit.
            szError = WaitForReady(lTO * 2, 0)
            If Len(szError) Then GoTo ErrExit

            If FWintern.gblnCancel = True Then
                frmMain.SetStatus("Stimulation canceled")
            Else
                WaitHP(dEndTime, 0)

                '-- Load left/right stimulus
                szError = LoadStimulationFile(szLeft, szRight, 0, 0)
                ' The cancel check comes before the load error check. A load error that occurs
                ' while cancelling is therefore dropped, and '' is returned.
                If FWintern.gblnCancel = True Then
                    frmMain.SetStatus("Stimulation canceled")
                Else
                    If Len(szError) Then GoTo ErrExit

                    frmMain.SetOutputStatus(0, fOutputStatus.osDismantling)
                    frmMain.SetOutputStatus(1, fOutputStatus.osDismantling)

                    ' The three display delays that OnStartExperiment spreads over screen changes
                    ' are added up here into one wait between reference and target.
                    If WaitHP(dEndTime, glPreStimVisu + glInterStimBreak + glPostStimVisu) Then
                        GoTo Canceled
                    End If

                    szError = StartStimulation()
                    If Len(szError) Then GoTo ErrExit

                    frmMain.SetStatus("Stimulation in process - Please wait...")
                    szError = WaitForReady(lTO * 2, 0)
                    If Len(szError) Then GoTo ErrExit

                End If ' message canceled
            End If ' message canceled
        End If ' message canceled

        szError = ""
        GoTo Finish

ErrExit:
        ' ErrExit only prefixes the message. Files and output states are left as they are.
        szError = "Stimulate Selected Item: " & szError
        GoTo Finish

Canceled:
        ' Canceled shows a message box but returns ''. OnStimulateAll therefore goes on to its own
        ' gblnCancel check rather than treating this as an error.
        MsgBox("Stimulation canceled", _
                MsgBoxStyle.Critical, _
                "Stimulate Selected Item")
        szError = ""

Finish:
        OnStimulateSelected = szError


    End Function

    '=========================================================================================
    ' OnCreateAllStimuli()
    '  Is called when the user selected menu option 'List\Create All Stimuli' or
    '  'Experiment\Create All Stimuli'.
    '  Use this function to create all stimuli.
    ' Input:
    '   - none -
    Public Sub OnCreateAllStimuli()

        ' Only type 2 creates files here. Types 0 and 1 have empty branches and type 3 matches no
        ' case, so for them the method does nothing and shows no message.
        Dim i As Int32
        Dim szError As String
        Dim szTmpL As String
        Dim szTmpR As String
        Dim szRefL As String
        Dim szRefR As String

        szTmpL = ""
        szTmpR = ""
        szRefL = ""
        szRefR = ""

        With FWintern.ItemList
            Select Case glExpType
                Case 2
                    For i = 0 To .ItemCount - 1
                        .ItemIndex = i
                        ' ItemIndex is moved to each row before its files are created. The output
                        ' file names go into locals that are not used afterwards.
                        szError = Create.CreateStimSequence(i, szTmpL, szTmpR, szRefL, szRefR)
                        If Len(szError) > 0 Then GoTo Scram
                        ' Do not remove! Waiting for Cancel input.
                        '   If you move or remove this function call, be sure to prevent nested call of this
                        '   function due to user key/mouse inputs (Ex. Double click leads to a non-responsive window.)
                        System.Windows.Forms.Application.DoEvents()
                        ' A cancel seen after DoEvents is turned into error text. It is then
                        ' reported through the same message box as a creation failure and skips
                        ' the final status.
                        If gblnCancel = True Then
                            szError = "Creating canceled"
                            GoTo Scram
                        End If
                        ' Progress is the share of rows done. After row index 2 of 12 it is
                        ' (2+1)/12*100 = 25.
                        frmMain.SetProgressbar((i + 1) / .ItemCount * 100)
                    Next i
                    frmMain.SetStatus("All stimuli created.")

                Case 0

                Case 1

            End Select

        End With

        GoTo Finish

Scram:
        MsgBox(szError, _
                MsgBoxStyle.Critical, _
                "Create All Stimuli")


Finish:
    End Sub

    '=========================================================================================
    ' OnStimulateAll()
    '  Is called when the user selected menu option 'List\Stimulate All' or
    '  'Experiment\Stimulate All'.
    '  Use this function to create and stimulate all Items.
    ' Input:
    '   - none -
    Public Sub OnStimulateAll()

        ' Like OnCreateAllStimuli, this method handles only type 2. Each row goes through
        ' OnStimulateSelected, which sets ItemIndex and creates and plays the files. szLeft,
        ' szRight and lTO are reused from row to row.
        Dim szError As String
        Dim i As Int32
        Dim lTO As Int32
        Dim szLeft As String
        Dim szRight As String

        szLeft = vbNullString
        szRight = vbNullString


        Select Case FWintern.glExpType
            Case 2

                'stimulate all items
                With FWintern.ItemList
                    'initialize progress bar
                    frmMain.SetProgressbar(0)

                    For i = 0 To .ItemCount - 1
                        .ItemIndex = i
                        ' OnStimulateSelected returns '' after its own cancel message box, so a
                        ' cancel there ends this loop only through the gblnCancel check below.
                        szError = OnStimulateSelected(i, lTO, szLeft, szRight)
                        If Len(szError) > 0 Then GoTo Scram
                        ' Do not remove! Waiting for Cancel input.
                        '   If you move or remove this function call, be sure to prevent nested call of this
                        '   function due to user key/mouse inputs (Ex. Double click leads to a non-responsive window.)
                        System.Windows.Forms.Application.DoEvents()
                        If gblnCancel = True Then
                            frmMain.SetStatus("Stimulation canceled")
                            ' A cancel jumps past the 'All items stimulated.' status and leaves
                            ' the progress bar at its last value.
                            GoTo Finish
                        End If
                        frmMain.SetProgressbar((i + 1) / .ItemCount * 100)
                    Next i

                End With
                frmMain.SetStatus("All items stimulated.")

            Case 0

            Case 1

        End Select

        GoTo Finish

Scram:
        MsgBox(szError, _
                MsgBoxStyle.Critical, _
                "Stimulate All")


Finish:
    End Sub

    '=========================================================================================
    ' OnStartExperiment()
    '  Is called when the user selected menu option 'Experiment\Start Experiment'.
    '  Use this function to start the experiment.
    ' Input:
    '   lRow    The 0-based index of the item to be started.
    ' Return:
    '   String containing the error message or
    '   "", if no error occured.
    Public Function OnStartExperiment(ByRef lRow As Int32) As String

        ' Steps performed here:
        '   - Get timeout for current condition.
        '   - Start current condition.
        '   - Wait until the condition is finished.
        '   - Until all items are finished, redo the above steps with the next item.
        Dim szError As String
        ' dEndTime is shared by every WaitHP call in the method. On each trial CreateStimSequence
        ' is handed szTmpL/szTmpR for the target files and szRefL/szRefR for the reference files.
        ' These are the pairs loaded into the two intervals.
        Dim dEndTime As Decimal
        Dim strSide As String
        Dim szTmpL As String
        Dim szTmpR As String
        Dim szRefL As String
        Dim szRefR As String

        szError = ""
        szTmpL = ""
        szTmpR = ""
        szRefL = ""
        szRefR = ""

        ' set prog bar to 0
        With frmExp
            .SetProgress(0, "")
        End With

        '--- Check for settings
        frmExp.SetRequestText(gszExpRequestText(glExpType), System.Drawing.Color.Empty)

        ' Display initial information (by default, the response buttons of
        '   the response form are disabled by the response form at any call of 
        '   the Init methods. You have to enable them with each call order)
        frmExp.ShowBlankScreen(gblnExpOnTop) ' Displays a clear screen without any information
        frmExp.DisableResponse()             ' Disable reponses
        frmExp.ShowStartScreen()             ' Shows the default start screen with the request

        ' ITEMLST is a local alias for FWintern.ItemList. Setting it to Nothing at the end only
        ' drops this alias; ErrExit uses FWintern.ItemList directly.
        Dim ITEMLST As clsItemList = FWintern.ItemList
        Dim ie As Int32
        ' iAFCcorrect holds the length of the trailing run of responses that match (type 0) or are
        ' correct (type 1). In the wrong-answer branches it instead holds the sum of the gUp
        ' entries before the latest one.
        Dim iAFCcorrect As Integer
        ' lRunPos is the run length modulo gUp. The status text shows it as 'Correct! #n/gUp'.
        Dim lRunPos As Int64
        Dim sCorrectSum As Single
        Dim strturnarnd() As String
        Dim strcorrect() As String
        Dim strAmps() As String
        Dim i, iTarget, iDecRule As Int32
        Dim strAmpl As String
        Dim strItds() As String
        Dim iResponse As Int32
        Dim lTO As Int32
        Dim Direct As Boolean

        ' Each case runs its own trial loop. Every loop leaves either through Canceled, through
        ' ErrExit, or through the common 'Experiment finished.' status.
        Select Case glExpType
            Case 0

                ' Check settings before starting
                If gNta < 1 Then
                    szError = "Number of Turnarounds (" & TStr(gNta) & ") must be at least 1!" & vbNewLine & _
                              "(Settings -> Constants -> Turnarounds)"
                    GoTo ErrExit
                End If

                If gNtaCalc < 1 Then
                    szError = "Number of Turnarounds for Calculation (" & TStr(gNtaCalc) & ") must be at least 1!" & vbNewLine & _
                              "(Settings -> Constants -> Turnarounds for Calculation)"
                    GoTo ErrExit
                End If

                If gNtaCalc > gNta Then
                    szError = "Number of Turnarounds (" & TStr(gNta) & _
                            ") may not be less than Number of Turnarounds for Calculation (" & TStr(gNtaCalc) & ")!" & vbNewLine & _
                              "(Settings -> Constants -> Turnarounds)" & vbNewLine & _
                              "(Settings -> Constants -> Turnarounds for Calculation)"
                    GoTo ErrExit
                End If

                If gStepSizeEnd < 0 Then
                    szError = "Minimum Step Size (" & TStr(gStepSizeEnd) & _
                              ") may not be negative!" & vbNewLine & _
                              "(Settings -> Constants -> Min. Step Size)"
                    GoTo ErrExit
                End If


                If gStepSizeFactor > 1 Then
                    szError = "Factor to decrease stepsize (" & TStr(gStepSizeFactor) & _
                              ") must be between 0 and 1!" & vbNewLine & _
                              "(Settings -> Constants -> Factor to decrease Step Size)"
                    GoTo ErrExit
                End If

                If gStimLength < 1 Then
                    szError = "Stimulus Duration (" & TStr(gStimLength) & " ms) too short!" & _
                              vbNewLine & "(Settings -> Constants -> Stimulus Duration)"
                    GoTo ErrExit
                End If


                If gNumberInterleaved < 1 Then
                    szError = "Number of Interleaved Items must be at least 1!" & vbNewLine & _
                              "(1: No items interleaved)" & vbNewLine & _
                              "(Settings -> Constants -> Number of Interleaved Items)"
                    GoTo ErrExit
                End If

                ' Ask user if number of turnarounds is odd - It is recommended to use even values
                If gNtaCalc Mod 2 = 1 Then
                    If (MsgBox("Number of Turnarounds for Calculation (" & TStr(gNtaCalc) & ") is odd! It is recommended to use even values!" & vbNewLine & _
                            "You can continue now, change the value later and re-calculate the results (Results Box)!" & vbNewLine & _
                            "(Settings -> Constants -> Turnarounds for Calculation)" & vbNewLine & vbNewLine & _
                            "Click OK to start the experiment!", MsgBoxStyle.Information Or MsgBoxStyle.OkCancel)) = MsgBoxResult.Cancel Then _
                        GoTo Canceled
                End If

                'make sure a valid decision rule is defined for all items
                For ie = frmMain.GetFirstItemOfExp To frmMain.GetLastItemOfExp
                    If ITEMLST.ItemStatus(ie) = clsItemList.Status.Fresh Or _
                        ITEMLST.ItemStatus(ie) = clsItemList.Status.Processing Then
                        If Val(ITEMLST.Item(ie, "DEC. RULE")) < 0 Or _
                             Val(ITEMLST.Item(ie, "DEC. RULE")) > 1 Then

                            szError = szError & vbNewLine & "Item #" & TStr(ie + 1) & _
                            ": No (valid) decision rule defined (0: two responses of louder " & _
                            "-> stimulus intensitiy decreases, 1: two responses of softer -> " & _
                            "stimulus intensitiy increases)!"

                        End If
                    End If
                Next ie

                If Len(szError) Then
                    szError = "The following errors occured:" & vbNewLine & szError
                    GoTo ErrExit
                End If

                frmExp.SetRequestText(gszExpRequestText(glExpType), _
                                            System.Drawing.Color.Black)
                frmExp.ShowBlankScreen(gblnExpOnTop) ' Displays a clear screen without any information
                frmExp.DisableResponse()             ' Disable reponses
                frmExp.ShowStartScreen()             ' Shows the default start screen with the request

                'set prog bar to 0
                With frmExp
                    .SetProgress(0, "")
                End With
                frmMain.SetProgressbar(0)

                szError = WaitForReady(2 * gStimLength, 0)


                ' One pass of this loop is one trial of the current item. The loop ends once
                ' NextItem, given gNumberInterleaved, returns True.
                Do
                    If gblnCancel = True Then GoTo Canceled
                    WaitHP(dEndTime, 0)

                    ' A Fresh item starts with empty result columns, so the strings built below
                    ' begin at its first trial. A Processing item keeps its history, and its
                    ' staircase continues from there.
                    If ITEMLST.ItemStatus(ITEMLST.ItemIndex) = clsItemList.Status.Fresh Then
                        ITEMLST.Item(ITEMLST.ItemIndex, "AMPS") = ""
                        ITEMLST.Item(ITEMLST.ItemIndex, "THR") = ""
                        ITEMLST.Item(ITEMLST.ItemIndex, "STD") = ""
                        ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS") = ""
                        ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSES") = ""
                        ITEMLST.SetOptimalColWidth()
                    End If

                    'Set wait for subject status
                    frmMain.SetStatus("Waiting for subject...")
                    frmExp.EnableResponse(False)
                    iResponse = -1

                    ' Waits with DoEvents until the subject resumes, repeats or aborts, or the
                    ' cancel flag is set. Resume and repeat both simply continue to the trial.
                    Do
                        System.Windows.Forms.Application.DoEvents()
                        frmExp.GetResponse(iResponse)
                    Loop Until iResponse = FWintern.Response.rResumeCommand _
                        Or iResponse = FWintern.Response.rAbortCommand _
                        Or iResponse = FWintern.Response.rRepeatCommand _
                        Or FWintern.gblnCancel = True

                    frmExp.DisableResponse()

                    If gblnCancel = True Then GoTo Canceled
                    If iResponse = FWintern.Response.rAbortCommand Then GoTo Canceled


                    frmExp.ShowStimScreen(256, 0)
                    System.Windows.Forms.Application.DoEvents()

                    WaitHP(dEndTime, 0)

                    ' File necessary for item
                    szError = Create.CreateStimSequence(ITEMLST.ItemIndex, szTmpL, szTmpR, szRefL, szRefR)
                    If Len(szError) Then
                        If szError = "SkipItem" Then GoTo PreventStim Else GoTo ErrExit
                    End If

                    lTO = gStimLength + (glOffsetL / 1000)


                    'The random bit
                    Randomize()

                    ' Rnd returns a value in [0,1), so 2*Rnd()+1 lies in [1,3), and Int gives 1 or
                    ' 2 with equal chance.
                    iTarget = Int(2 * Rnd() + 1)

                    ' iTarget 2 plays the reference first and the target second; iTarget 1 plays
                    ' them the other way round. Direct records which order was used for the
                    ' response normalization below.
                    If iTarget = 2 Then

                        ' Timing of each two-interval trial: glPreStimBreak, screen 0,
                        ' glPreStimVisu, first interval, glPostStimVisu, blank screen,
                        ' glInterStimBreak, screen 1, glPreStimVisu, then the second interval with
                        ' responses enabled, and finally glPostStimVisu.
                        Direct = False

                        '--- Load reference stimulus
                        szError = LoadStimulationFile(szRefL, szRefR, 0, 0)
                        If Len(szError) Then GoTo ErrExit

                        frmMain.SetOutputStatus(0, fOutputStatus.osDismantling)
                        frmMain.SetOutputStatus(1, fOutputStatus.osDismantling)

                        If WaitHP(dEndTime, glPreStimBreak) Then
                            GoTo Canceled
                        End If

                        ' ShowStimScreen(0) marks the first interval and ShowStimScreen(1) the
                        ' second. ShowStimScreen(256) clears the screen in between. Each call is
                        ' followed by DoEvents so the screen is drawn before the timed wait.
                        frmExp.ShowStimScreen(0, 0)
                        System.Windows.Forms.Application.DoEvents()

                        If WaitHP(dEndTime, glPreStimVisu) Then GoTo Canceled

                        frmMain.SetStatus("Starting stimulation: Reference [1]")
                        szError = StartStimulation()
                        If Len(szError) Then GoTo ErrExit

                        szError = WaitForReady(2 * lTO, 0)
                        If Len(szError) Then GoTo ErrExit

                        ' Wait specified Timeout
                        If WaitHP(dEndTime, 0) Then GoTo Canceled
                        If WaitHP(dEndTime, glPostStimVisu) Then GoTo Canceled

                        frmExp.ShowStimScreen(256, 0)
                        System.Windows.Forms.Application.DoEvents()

                        '--- Load target stimulus
                        szError = LoadStimulationFile(szTmpL, szTmpR, 0, 0)
                        If Len(szError) Then GoTo ErrExit

                        frmMain.SetOutputStatus(0, fOutputStatus.osDismantling)
                        frmMain.SetOutputStatus(1, fOutputStatus.osDismantling)

                        If WaitHP(dEndTime, glInterStimBreak) Then GoTo Canceled

                        'Wait: present target screen
                        frmExp.ShowStimScreen(1, 0)
                        System.Windows.Forms.Application.DoEvents()

                        If WaitHP(dEndTime, glPreStimVisu) Then GoTo Canceled
                        frmMain.SetStatus("Starting stimulation: Target [2]")
                        szError = StartStimulation()
                        If Len(szError) Then GoTo ErrExit

                        ' Enable response buttons - do not enable earlier
                        frmExp.EnableResponse(True)                  ' Enable response

                        ' EnableResponse comes only after the second StartStimulation. The
                        ' response wait further down starts only after this WaitForReady and
                        ' glPostStimVisu.
                        szError = WaitForReady(2 * lTO, 0)
                        If Len(szError) Then GoTo ErrExit

                    ElseIf iTarget = 1 Then

                        ' In this branch the target files play in the first interval and the
                        ' reference files in the second. The delays and screens are the same as in
                        ' the other branch; only the file pairs and status labels are swapped.
                        Direct = True

                        '--- Load target stimulus
                        szError = LoadStimulationFile(szTmpL, szTmpR, 0, 0)
                        If Len(szError) Then GoTo ErrExit

                        frmMain.SetOutputStatus(0, fOutputStatus.osDismantling)
                        frmMain.SetOutputStatus(1, fOutputStatus.osDismantling)

                        If WaitHP(dEndTime, glPreStimBreak) Then
                            GoTo Canceled
                        End If

                        'Wait: present initial screen
                        frmExp.ShowStimScreen(0, 0)
                        System.Windows.Forms.Application.DoEvents()

                        If WaitHP(dEndTime, glPreStimVisu) Then GoTo Canceled
                        frmMain.SetStatus("Starting stimulation: Target [1]")
                        szError = StartStimulation()
                        If Len(szError) Then GoTo ErrExit

                        szError = WaitForReady(2 * lTO, 0)
                        If Len(szError) Then GoTo ErrExit

                        ' Wait specified Timeout
                        If WaitHP(dEndTime, 0) Then GoTo Canceled
                        If WaitHP(dEndTime, glPostStimVisu) Then GoTo Canceled

                        frmExp.ShowStimScreen(256, 0)
                        System.Windows.Forms.Application.DoEvents()

                        '--- Load reference stimulus
                        szError = LoadStimulationFile(szRefL, szRefR, 0, 0)
                        If Len(szError) Then GoTo ErrExit

                        frmMain.SetOutputStatus(0, fOutputStatus.osDismantling)
                        frmMain.SetOutputStatus(1, fOutputStatus.osDismantling)

                        If WaitHP(dEndTime, glInterStimBreak) Then GoTo Canceled

                        frmExp.ShowStimScreen(1, 0)
                        System.Windows.Forms.Application.DoEvents()

                        If WaitHP(dEndTime, glPreStimVisu) Then GoTo Canceled
                        frmMain.SetStatus("Starting stimulation: Reference [2]")
                        szError = StartStimulation()
                        If Len(szError) Then GoTo ErrExit

                        ' Enable response buttons - do not enable earlier
                        frmExp.EnableResponse(True)                  ' Enable response

                        szError = WaitForReady(2 * lTO, 0)
                        If Len(szError) Then GoTo ErrExit


                    End If

                    ' Wait specified Timeout
                    If WaitHP(dEndTime, glPostStimVisu) Then GoTo Canceled

                    ' Outputs go back to osIdle only after the second interval has played and
                    ' glPostStimVisu has passed.
                    frmMain.SetOutputStatus(0, fOutputStatus.osIdle)
                    frmMain.SetOutputStatus(1, fOutputStatus.osIdle)

                    'Wait: no visuals
                    frmExp.ShowStimScreen(256, 0)
                    System.Windows.Forms.Application.DoEvents()

                    'Wait again: get response
                    frmMain.SetStatus("Waiting for subject response...")
                    iResponse = -1

                    ' Only a response index from 0 to glExpAFC-1, an abort or a cancel ends this
                    ' wait. For type 0 the valid indices are 0 and 1.
                    Do
                        System.Windows.Forms.Application.DoEvents()
                        frmExp.GetResponse(iResponse)
                    Loop Until (iResponse >= 0 And iResponse < glExpAFC(glExpType)) _
                        Or iResponse = FWintern.Response.rAbortCommand _
                        Or gblnCancel = True
                    frmExp.DisableResponse()

                    If gblnCancel = True Then GoTo Canceled
                    If iResponse = FWintern.Response.rAbortCommand Then GoTo Canceled

                    ' iAFCcorrect restarts at 0 on every trial. It is recounted from the whole
                    ' RESPONSES string rather than carried over.
                    iAFCcorrect = 0


                    '--- Item done - show status
                    ITEMLST.ItemStatus(ITEMLST.ItemIndex) = clsItemList.Status.Processing


                    ' After this normalisation, 0 means the target interval was judged louder and
                    ' 1 means the reference was, whatever order was played. Response 0 is 'Erstes
                    ' lauter' and 1 is 'Zweites lauter', and Direct means the target came first.
                    If Not Direct Then
                        ' VB converts True to -1, so -CInt(iResponse = 0) is 1 for response 0 and 0
                        ' for response 1, and Abs keeps it at 0 or 1. For example, response 1
                        ' ("Zweites lauter") becomes 0 and response 0 becomes 1.
                        iResponse = Abs(-CInt(iResponse = 0))
                    End If

                    ' DEC. RULE is read again on every trial, so a changed cell takes effect at
                    ' once. Val of an empty cell gives 0.
                    iDecRule = CInt(Val(ITEMLST.Item(ITEMLST.ItemIndex, "DEC. RULE")))

                    ' Two paths follow. If the normalised response equals the rule it extends a
                    ' run; otherwise it may end one. Both paths append the response to RESPONSES
                    ' as a space-separated string of 0s and 1s.
                    If iResponse = iDecRule Then

                        If Len(ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSES")) = 0 Then
                            'if there's no response yet, set the first response
                            ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSES") = iResponse.ToString
                        Else
                            'otherwise, add it into the list.
                            ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSES") = ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSES") & " " & iResponse.ToString
                        End If


                        strturnarnd = Split(ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSES"), " ")

                        'count the equal responses in a row, starting with the last one
                        For iResponse = -UBound(strturnarnd) To LBound(strturnarnd)
                            ' The loop counter runs from -UBound up to 0, so -iResponse visits the
                            ' entries from last to first. With Option Strict Off, the string entry
                            ' is compared with the integer rule as a number. The loop overwrites
                            ' iResponse, which is not read again in this trial. Example: '1 0 0'
                            ' with rule 0 counts 2.
                            If strturnarnd(-iResponse) = iDecRule Then

                                iAFCcorrect = iAFCcorrect + 1

                            Else

                                Exit For

                            End If

                        Next iResponse

                        ' A turnaround is tested only when the run length is a whole multiple of
                        ' gUp. In that case lRunPos is shown as gUp instead of 0.
                        lRunPos = iAFCcorrect Mod gUp

                        If lRunPos = 0 Then

                            lRunPos = gUp

                            ' At least gUp+1 responses are needed. The entry just before the last
                            ' gUp must differ from the rule, so only the first complete block
                            ' after a change counts. With gUp 2 and rule 0, '1 0 0' is a
                            ' turnaround, while '0 0 0 0' and '1 0 0 0 0' are not.
                            If UBound(strturnarnd) >= gUp Then

                                If strturnarnd(UBound(strturnarnd) - gUp) <> iDecRule Then

                                    Console.WriteLine("TURNAROUND")

                                    ' AMPS is read as entries ending in ']' and joined by single
                                    ' spaces, the same format the join below writes back.
                                    ' Splitting on '] ' leaves the ']' only on the last piece.
                                    strAmps = Split(ITEMLST.Item(ITEMLST.ItemIndex, "AMPS"), "] ")
                                    strturnarnd = Split(ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSES"), " ")

                                    ' If AMPS has more entries than RESPONSES, it is cut down to
                                    ' the response count, so its last entry sits at the position
                                    ' of the response just given. Example: 5 amplitude entries and
                                    ' 4 responses keep the first 4.
                                    If UBound(strAmps) > UBound(strturnarnd) Then

                                        ReDim Preserve strAmps(UBound(strturnarnd))
                                        ' the last kept entry lost its "]" to the split
                                        strAmps(UBound(strAmps)) = strAmps(UBound(strAmps)) & "]"

                                        szError = strAmps(0)

                                        If UBound(strAmps) > 0 Then
                                            For i = 1 To UBound(strAmps)
                                                ' The kept entries are joined again with the "] "
                                                ' of the split before being written back to AMPS.
                                                szError = szError & "] " & strAmps(i)
                                            Next i
                                        End If
                                        ITEMLST.Item(ITEMLST.ItemIndex, "AMPS") = szError
                                    End If


                                    ' strAmpl is the last kept amplitude entry, including its ']'.
                                    ' It becomes the turnaround value that is recorded.
                                    strAmpl = strAmps(UBound(strAmps))

                                    ' the turnaround amplitude is added to the list of turnarounds
                                    'if there's no turnaround yet, set the first one to the turnaround.
                                    If Len(ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS")) = 0 Then
                                        ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS") = strAmpl
                                        'otherwise, add it into the list.
                                    Else
                                        ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS") = ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS") & " " & strAmpl
                                    End If

                                    ' TURNAROUNDS entries all end in ']' and are joined by spaces,
                                    ' so splitting on '] ' yields one piece per turnaround.
                                    ' UBound+1 is therefore the turnaround count compared with
                                    ' gNta.
                                    strturnarnd = Split(ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS"), "] ")

                                    frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & _
                                                      " Correct! #" & _
                                                      TStr(lRunPos) & _
                                                      "/" & TStr(gUp) & _
                                                      "; Number of Turnarounds: " & _
                                                      TStr(UBound(strturnarnd) + 1) & "/" & TStr(gNta))

                                    'calculate the threshold when the planned number of turnarounds is reached
                                    If UBound(strturnarnd) + 1 >= gNta Then

                                        ' The threshold is calculated once the count reaches gNta.
                                        ' The item becomes FinishedOK only if the calculation
                                        ' returns no error. Otherwise ErrExit marks the item
                                        ' FinishedError.
                                        szError = Result.CalcThrStdForItem(ITEMLST.ItemIndex)

                                        If Len(szError) Then GoTo ErrExit

                                        ITEMLST.ItemStatus(ITEMLST.ItemIndex) = clsItemList.Status.FinishedOK

                                    End If

                                Else

                                    frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & _
                                                      " Correct! #" & _
                                                      TStr(lRunPos) & _
                                                      "/" & TStr(gUp))
                                End If

                            Else
                                frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & _
                                                  " Correct! #" & _
                                                  TStr(lRunPos) & _
                                                  "/" & TStr(gUp))
                            End If

                        Else

                            frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & _
                                              " Correct! #" & _
                                              TStr(lRunPos) & _
                                              "/" & TStr(gUp))

                        End If
                    Else

                        ' The new response differs from the rule. It is appended, and the gUp
                        ' responses before it are then summed to detect the end of a run.
                        If Len(ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSES")) = 0 Then
                            'if there's no response yet, set the first response
                            ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSES") = iResponse.ToString
                        Else
                            'otherwise, add it into the list.
                            ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSES") = ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSES") & " " & iResponse.ToString
                        End If

                        strturnarnd = Split(ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSES"), " ")

                        If UBound(strturnarnd) >= gUp Then

                            iAFCcorrect = 0

                            ' The sum covers entries UBound-1 down to UBound-gUp. It is a
                            ' turnaround when they were all 0 under rule 0 (sum 0) or all 1 under
                            ' rule 1 (sum gUp). With gUp 2 and rule 0, '0 0 1' is a turnaround and
                            ' '1 0 1' is not.
                            For i = 1 To gUp
                                iAFCcorrect = iAFCcorrect + Val(strturnarnd(UBound(strturnarnd) - i))
                            Next i

                            If (iAFCcorrect = 0 AndAlso iDecRule = 0) OrElse (iAFCcorrect = gUp AndAlso iDecRule = 1) Then

                                Console.WriteLine("TURNAROUND")

                                strAmps = Split(ITEMLST.Item(ITEMLST.ItemIndex, "AMPS"), "] ")
                                strturnarnd = Split(ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSES"), " ")

                                ' The same trimming of AMPS and recording of the last amplitude as
                                ' in the matching branch above.
                                If UBound(strAmps) > UBound(strturnarnd) Then

                                    ReDim Preserve strAmps(UBound(strturnarnd))
                                    strAmps(UBound(strAmps)) = strAmps(UBound(strAmps)) & "]"

                                    szError = strAmps(0)

                                    If UBound(strAmps) > 0 Then
                                        For i = 1 To UBound(strAmps)
                                            szError = szError & "] " & strAmps(i)
                                        Next i
                                    End If

                                    ITEMLST.Item(ITEMLST.ItemIndex, "AMPS") = szError

                                End If

                                strAmpl = strAmps(UBound(strAmps))

                                ' the turnaround amplitude is added to the list of turnarounds
                                'if there's no turnaround yet, set the first one to the turnaround.
                                If Len(ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS")) = 0 Then
                                    ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS") = strAmpl
                                    'otherwise, add it into the list.
                                Else
                                    ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS") = ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS") & " " & strAmpl
                                End If


                                strturnarnd = Split(ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS"), "] ")

                                'end turnaround control
                                If UBound(strturnarnd) + 1 >= gNta Then

                                    ' In this branch the status is set before the calculation. If
                                    ' the calculation fails, ErrExit overwrites it with
                                    ' FinishedError.
                                    ITEMLST.ItemStatus(ITEMLST.ItemIndex, "") = clsItemList.Status.FinishedOK

                                    szError = Result.CalcThrStdForItem(ITEMLST.ItemIndex)

                                    If Len(szError) Then GoTo ErrExit

                                End If


                                frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & " Wrong! Number of Turnarounds: " & TStr(UBound(strturnarnd) + 1) & "/" & TStr(gNta))

                            Else

                                frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & " Wrong!")

                            End If

                        Else

                            frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & " Wrong!")

                        End If

                    End If

                    ' Shown after every scored trial, right or wrong. A skipped trial jumps past
                    ' it to PreventStim.
                    frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black)

PreventStim:        ' Items which can not be stimulated (due to wrong length) are skipped here.
                    ITEMLST.SetOptimalColWidth()

                Loop Until ITEMLST.NextItem(gNumberInterleaved, -1)

            ' Type 1 runs a staircase like type 0 but scores each answer as correct or not. It
            ' keeps CORRECT as a space-separated list of '1'/'0', records turnarounds from ALL
            ' ITDS instead of AMPS, and computes results with CalcThrStdForItemDA.
            Case 1

                strSide = ""
                ' dbITDref is used only for the status text before the target interval.
                Dim dbITDref As Double
                dbITDref = 0


                With FWintern.ItemList
                    ' Check settings before starting
                    If gNta < 1 Then
                        szError = "Number of Turnarounds (" & TStr(gNta) & ") must be at least 1!" & vbNewLine & _
                                  "(Settings -> Constants -> Turnarounds)"
                        GoTo ErrExit
                    End If

                    If gNtaCalc < 1 Then
                        szError = "Number of Turnarounds for Calculation (" & TStr(gNtaCalc) & ") must be at least 1!" & vbNewLine & _
                                  "(Settings -> Constants -> Turnarounds for Calculation)"
                        GoTo ErrExit
                    End If

                    If gNtaCalc > gNta Then
                        szError = "Number of Turnarounds (" & TStr(gNta) & _
                                ") may not be less than Number of Turnarounds for Calculation (" & TStr(gNtaCalc) & ")!" & vbNewLine & _
                                  "(Settings -> Constants -> Turnarounds)" & vbNewLine & _
                                  "(Settings -> Constants -> Turnarounds for Calculation)"
                        GoTo ErrExit
                    End If

                    If gStepSizeEnd < 0 Then
                        szError = "Minimum Step Size (" & TStr(gStepSizeEnd) & _
                                  ") may not be negative!" & vbNewLine & _
                                  "(Settings -> Constants -> Min. Step Size)"
                        GoTo ErrExit
                    End If

                    If gStepSizeFactor > 1 Then
                        szError = "Stepsize (" & TStr(gStepSizeFactor) & _
                                  ") must be between 0 and 1!" & vbNewLine & _
                                  "(Settings -> Constants -> Factor to decrease Step Size)"
                        GoTo ErrExit
                    End If

                    If gStimLength < 1 Then
                        szError = "Stimulus Duration (" & TStr(gStimLength) & " ms) too short!" & _
                                  vbNewLine & "(Settings -> Constants -> Stimulus Duration)"
                        GoTo ErrExit
                    End If

                    If gNumberInterleaved < 1 Then
                        szError = "Number of Interleaved Items must be at least 1!" & vbNewLine & _
                                  "(1: No items interleaved)" & vbNewLine & _
                                  "(Settings -> Constants -> Number of Interleaved Items)"
                        GoTo ErrExit
                    End If
                    ' Ask user if number of turnarounds is odd - It is recommended to use even values
                    If gNtaCalc Mod 2 = 1 Then
                        If (MsgBox("Number of Turnarounds for Calculation (" & TStr(gNtaCalc) & ") is odd! It is recommended to use even values!" & vbNewLine & _
                                "You can continue now, change the value later and re-calculate the results (Results Box)!" & vbNewLine & _
                                "(Settings -> Constants -> Turnarounds for Calculation)" & vbNewLine & vbNewLine & _
                                "Click OK to start the experiment!", MsgBoxStyle.Information Or MsgBoxStyle.OkCancel)) = MsgBoxResult.Cancel Then _
                            GoTo Canceled
                    End If

                    If Len(szError) Then
                        szError = "The following errors occured:" & vbNewLine & szError
                        GoTo ErrExit
                    End If

                    frmExp.SetRequestText(gszExpRequestText(glExpType), _
                                                System.Drawing.Color.Black)
                    frmExp.ShowBlankScreen(gblnExpOnTop) ' Displays a clear screen without any information
                    frmExp.DisableResponse()             ' Disable reponses
                    frmExp.ShowStartScreen()             ' Shows the default start screen with the request

                    'set prog bar to 0
                    With frmExp
                        .SetProgress(0, "")
                    End With
                    frmMain.SetProgressbar(0)

                    szError = WaitForReady(2 * gStimLength, 0)

                    Do
                        If gblnCancel = True Then GoTo Canceled
                        WaitHP(dEndTime, 0)

                        ' Fresh items have ALL ITDS, THR, STD, TURNAROUNDS and CORRECT cleared, so
                        ' their staircase starts from an empty history.
                        If ITEMLST.ItemStatus(ITEMLST.ItemIndex) = clsItemList.Status.Fresh Then
                            ITEMLST.Item(ITEMLST.ItemIndex, "ALL ITDS") = ""
                            ITEMLST.Item(ITEMLST.ItemIndex, "THR") = ""
                            ITEMLST.Item(ITEMLST.ItemIndex, "STD") = ""
                            ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS") = ""
                            ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT") = ""
                            ITEMLST.SetOptimalColWidth()
                        End If

                        'Set wait for subject status
                        frmMain.SetStatus("Waiting for subject...")
                        frmExp.EnableResponse(False)
                        iResponse = -1

                        Do
                            System.Windows.Forms.Application.DoEvents()
                            frmExp.GetResponse(iResponse)
                        Loop Until iResponse = FWintern.Response.rResumeCommand _
                            Or iResponse = FWintern.Response.rAbortCommand _
                            Or iResponse = FWintern.Response.rRepeatCommand _
                            Or FWintern.gblnCancel = True

                        frmExp.DisableResponse()

                        If gblnCancel = True Then GoTo Canceled
                        If iResponse = FWintern.Response.rAbortCommand Then GoTo Canceled


                        frmExp.ShowStimScreen(256, 0)
                        System.Windows.Forms.Application.DoEvents()

                        WaitHP(dEndTime, 0)
                        ' File necessary for item

                        szError = Create.CreateStimSequence(ITEMLST.ItemIndex, szTmpL, szTmpR, szRefL, szRefR)
                        If Len(szError) Then
                            ' As in type 0, 'SkipItem' jumps to ByPass without playing or scoring.
                            ' Any other text ends the run through ErrExit.
                            If szError = "SkipItem" Then GoTo ByPass Else GoTo ErrExit
                        End If

                        lTO = gStimLength + (glOffsetL / 1000)

                        'The random bit
                        Randomize()

                        'chooses the target side: 0 left, 1 right
                        iTarget = Int(2 * Rnd())

                        '--- Load reference stimulus
                        szError = LoadStimulationFile(szRefL, szRefR, 0, 0)
                        ' The first interval always plays both reference files. Only the second
                        ' interval depends on iTarget.
                        If Len(szError) Then GoTo ErrExit

                        frmMain.SetOutputStatus(0, fOutputStatus.osDismantling)
                        frmMain.SetOutputStatus(1, fOutputStatus.osDismantling)

                        If WaitHP(dEndTime, glPreStimBreak) Then
                            GoTo Canceled
                        End If

                        frmExp.ShowStimScreen(0, 0)
                        System.Windows.Forms.Application.DoEvents()

                        If WaitHP(dEndTime, glPreStimVisu) Then GoTo Canceled

                        frmMain.SetStatus("Starting stimulation: Reference")
                        szError = StartStimulation()
                        If Len(szError) Then GoTo ErrExit

                        szError = WaitForReady(2 * lTO, 0)
                        If Len(szError) Then GoTo ErrExit

                        ' Wait specified Timeout
                        If WaitHP(dEndTime, 0) Then GoTo Canceled
                        If WaitHP(dEndTime, glPostStimVisu) Then GoTo Canceled

                        frmExp.ShowStimScreen(256, 0)
                        System.Windows.Forms.Application.DoEvents()

                        '--- Load target stimulus
                        If iTarget = 0 Then
                            ' Only one side of the target interval differs from the reference.
                            ' iTarget 0 keeps the left reference file and takes the right target
                            ' file; iTarget 1 takes the left target file with the right reference
                            ' file.
                            szError = LoadStimulationFile(szRefL, szTmpR, 0, 0)
                            ' strSide only labels the status text. The scoring below compares
                            ' iResponse with iTarget, not with strSide.
                            strSide = "left"
                        ElseIf iTarget = 1 Then
                            szError = LoadStimulationFile(szTmpL, szRefR, 0, 0)
                            strSide = "right"
                        End If
                        If Len(szError) Then GoTo ErrExit

                        frmMain.SetOutputStatus(0, fOutputStatus.osDismantling)
                        frmMain.SetOutputStatus(1, fOutputStatus.osDismantling)

                        If WaitHP(dEndTime, glInterStimBreak) Then GoTo Canceled

                        'Wait: present target screen
                        frmExp.ShowStimScreen(1, 0)
                        System.Windows.Forms.Application.DoEvents()

                        If WaitHP(dEndTime, glPreStimVisu) Then GoTo Canceled

                        ' The latest ALL ITDS entry, read with Val, is shown in the status as this
                        ' trial's ITD. An entry that does not start with a number shows 0.
                        strItds = Split(ITEMLST.Item(ITEMLST.ItemIndex, "ALL ITDS"), " ")

                        dbITDref = Val(strItds(UBound(strItds)))

                        frmMain.SetStatus("Starting stimulation: ITD " & dbITDref.ToString & " us; Target " & strSide)
                        szError = StartStimulation()
                        If Len(szError) Then GoTo ErrExit

                        ' Enable response buttons - do not enable earlier
                        frmExp.EnableResponse(True)                  ' Enable response

                        szError = WaitForReady(2 * lTO, 0)
                        If Len(szError) Then GoTo ErrExit

                        ' Wait specified Timeout
                        If WaitHP(dEndTime, glPostStimVisu) Then GoTo Canceled

                        ' As in type 0, the outputs go idle only after the second interval and
                        ' glPostStimVisu.
                        frmMain.SetOutputStatus(0, fOutputStatus.osIdle)
                        frmMain.SetOutputStatus(1, fOutputStatus.osIdle)

                        'Wait: no visuals
                        frmExp.ShowStimScreen(256, 0)
                        System.Windows.Forms.Application.DoEvents()

                        'Wait again: get response
                        frmMain.SetStatus("Waiting for subject response...")
                        iResponse = -1

                        Do
                            System.Windows.Forms.Application.DoEvents()
                            frmExp.GetResponse(iResponse)
                        Loop Until (iResponse >= 0 And iResponse < glExpAFC(glExpType)) _
                            Or iResponse = FWintern.Response.rAbortCommand _
                            Or gblnCancel = True

                        frmExp.DisableResponse()

                        If gblnCancel = True Then GoTo Canceled
                        If iResponse = FWintern.Response.rAbortCommand Then GoTo Canceled

                        iAFCcorrect = 0


                        '--- Item done - show status
                        ITEMLST.ItemStatus(ITEMLST.ItemIndex) = clsItemList.Status.Processing


                        ' An answer counts as correct when its index equals iTarget. Response index 0
                        ' is "Links" and 1 is "Rechts", as set in OnLoad.
                        If iResponse = iTarget Then
                            ' A correct answer appends '1' to CORRECT. Then the run-length test of
                            ' type 0 follows, with '1' in place of the decision rule.
                            frmExp.ShowNextScreen("Richtig", System.Drawing.Color.DarkGreen)

                            If Len(ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT")) = 0 Then
                                'if there's no response yet, set the first response
                                ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT") = "1"
                            Else
                                'otherwise, add it into the list.
                                ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT") = ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT") & " " & "1"
                            End If

                            strcorrect = Split(ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT"), " ")

                            'count the correct responses in a row, starting with the last one
                            For iResponse = -UBound(strcorrect) To LBound(strcorrect)
                                ' Same backward walk as in type 0: trailing "1" entries are
                                ' counted until the first "0". iResponse is overwritten here as well.
                                If Val(strcorrect(-iResponse)) = 1 Then

                                    iAFCcorrect = iAFCcorrect + 1

                                Else

                                    Exit For

                                End If
                            Next iResponse


                            ' Unlike type 0, lRunPos is not replaced by gUp here. The status texts
                            ' print gUp directly when the run is a multiple of gUp.
                            lRunPos = iAFCcorrect Mod gUp

                            If lRunPos = 0 Then

                                If UBound(strcorrect) >= gUp Then

                                    ' CDbl reads the entry just before the last gUp. A '0' there
                                    ' means this block of gUp correct answers follows a wrong one,
                                    ' which is a turnaround. With gUp 2, '0 1 1' is a turnaround
                                    ' and '1 1 1 1' is not.
                                    If CDbl(strcorrect(UBound(strcorrect) - gUp)) = 0 Then
                                        Console.WriteLine("TURNAROUND")

                                        strItds = Split(ITEMLST.Item(ITEMLST.ItemIndex, "ALL ITDS"), " ")
                                        strcorrect = Split(ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT"), " ")

                                        ' ALL ITDS is split on a single space and cut to the
                                        ' number of CORRECT entries, so the last kept ITD sits at
                                        ' the position of the answer just given.
                                        If UBound(strItds) > UBound(strcorrect) Then

                                            ReDim Preserve strItds(UBound(strcorrect))

                                            ' The kept entries are joined again with single spaces
                                            ' and written back, so ALL ITDS stays aligned
                                            ' one-to-one with CORRECT.
                                            szError = strItds(0)

                                            If UBound(strItds) > 0 Then
                                                For i = 1 To UBound(strItds)
                                                    szError = szError & " " & strItds(i)
                                                Next i
                                            End If
                                            ITEMLST.Item(ITEMLST.ItemIndex, "ALL ITDS") = szError
                                        End If


                                        strAmpl = strItds(UBound(strItds))

                                        ' the turnaround ITD is added to the list of turnarounds
                                        'if there's no turnaround yet, set the first one to the turnaround.

                                        If Len(ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS")) = 0 Then
                                            ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS") = strAmpl
                                            'otherwise, add it into the list.
                                        Else
                                            ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS") = ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS") & " " & strAmpl
                                        End If


                                        ' TURNAROUNDS holds plain space-separated ITD values here,
                                        ' so the count uses a single-space split, unlike the '] '
                                        ' split of type 0.
                                        strturnarnd = Split(ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS"), " ")

                                        frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & _
                                                          " Correct! #" & _
                                                          TStr(gUp) & _
                                                          "/" & TStr(gUp) & _
                                                          "; Number of Turnarounds: " & _
                                                          TStr(UBound(strturnarnd) + 1) & "/" & TStr(gNta))

                                        'calculate the threshold when the planned number of turnarounds is reached
                                        If UBound(strturnarnd) + 1 >= gNta Then

                                            ' FinishedOK is set only after CalcThrStdForItemDA
                                            ' succeeds. In the wrong-answer branch it is set
                                            ' first, and ErrExit overwrites it on failure.
                                            szError = Result.CalcThrStdForItemDA(ITEMLST.ItemIndex)

                                            If Len(szError) Then GoTo ErrExit

                                            ITEMLST.ItemStatus(ITEMLST.ItemIndex) = clsItemList.Status.FinishedOK

                                        End If
                                    Else

                                        frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & _
                                                          " Correct! #" & _
                                                          TStr(gUp) & _
                                                          "/" & TStr(gUp))
                                    End If

                                Else
                                    frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & _
                                                      " Correct! #" & _
                                                      TStr(gUp) & _
                                                      "/" & TStr(gUp))
                                End If

                            Else

                                frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & _
                                                  " Correct! #" & _
                                                  TStr(lRunPos) & _
                                                  "/" & TStr(gUp))

                            End If

                        Else
                            ' A wrong answer appends '0'. It is a turnaround when the gUp entries
                            ' before it were all '1'. With gUp 2, '1 1 0' is a turnaround and '0 1
                            ' 0' is not.
                            frmExp.ShowNextScreen("Nicht Richtig", System.Drawing.Color.Red)

                            If Len(ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT")) = 0 Then
                                'if there's no response yet, set the first response
                                ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT") = "0"
                            Else
                                'otherwise, add it into the list.
                                ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT") = ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT") & " " & "0"
                            End If

                            strcorrect = Split(ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT"), " ")

                            If UBound(strcorrect) >= gUp Then

                                sCorrectSum = 0

                                For i = 1 To gUp
                                    sCorrectSum = sCorrectSum + Val(strcorrect(UBound(strcorrect) - i))
                                Next i

                                If sCorrectSum = gUp Then

                                    Console.WriteLine("TURNAROUND")

                                    strItds = Split(ITEMLST.Item(ITEMLST.ItemIndex, "ALL ITDS"), " ")
                                    strcorrect = Split(ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT"), " ")

                                    If UBound(strItds) > UBound(strcorrect) Then

                                        ReDim Preserve strItds(UBound(strcorrect))

                                        szError = strItds(0)

                                        If UBound(strItds) > 0 Then
                                            For i = 1 To UBound(strItds)
                                                szError = szError & " " & strItds(i)
                                            Next i
                                        End If
                                        ITEMLST.Item(ITEMLST.ItemIndex, "ALL ITDS") = szError
                                    End If


                                    strAmpl = strItds(UBound(strItds))

                                    ' the turnaround ITD is added to the list of turnarounds
                                    'if there's no turnaround yet, set the first one to the turnaround.
                                    If Len(ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS")) = 0 Then
                                        ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS") = strAmpl
                                        'otherwise, add it into the list.
                                    Else
                                        ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS") = ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS") & " " & strAmpl
                                    End If


                                    strturnarnd = Split(ITEMLST.Item(ITEMLST.ItemIndex, "TURNAROUNDS"), " ")

                                    'end turnaround control
                                    If UBound(strturnarnd) + 1 >= gNta Then

                                        ITEMLST.ItemStatus(ITEMLST.ItemIndex, "") = clsItemList.Status.FinishedOK

                                        szError = Result.CalcThrStdForItemDA(ITEMLST.ItemIndex)

                                        If Len(szError) Then GoTo ErrExit

                                    End If

                                    frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & " Wrong! Number of Turnarounds: " & TStr(UBound(strturnarnd) + 1) & "/" & TStr(gNta))
                                Else

                                    frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & " Wrong!")

                                End If

                            Else

                                frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & " Wrong!")

                            End If

                        End If

ByPass:                 ' Items which can not be stimulated (due to wrong length) are skipped here.
                        ITEMLST.SetOptimalColWidth()

                    Loop Until .NextItem(gNumberInterleaved, -1)

                End With

            ' Types 2 and 3 run no settings checks and no staircase. Each item gets one trial, its
            ' RESPONSE and CORRECT cells are written, and it is set FinishedOK. NextItem(-1) moves
            ' on until it returns True.
            Case 2, 3

                strSide = ""

                Do
                    If gblnCancel = True Then GoTo Canceled

                    ' Any unfinished item has RESPONSE and CORRECT cleared before its trial. The
                    ' status becomes Processing before the subject is asked, so an abort or cancel
                    ' leaves the item Processing.
                    If ITEMLST.ItemStatus(ITEMLST.ItemIndex) = clsItemList.Status.Fresh Or _
                        ITEMLST.ItemStatus(ITEMLST.ItemIndex) = clsItemList.Status.Processing Then
                        ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSE") = ""
                        ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT") = ""
                    End If

                    ITEMLST.ItemStatus(ITEMLST.ItemIndex) = clsItemList.Status.Processing


                    'Set wait for subject status
                    frmMain.SetStatus("Waiting for subject...")
                    frmExp.EnableResponse(False)
                    iResponse = -1

                    Do
                        System.Windows.Forms.Application.DoEvents()
                        frmExp.GetResponse(iResponse)
                    Loop Until iResponse = FWintern.Response.rResumeCommand _
                        Or iResponse = FWintern.Response.rAbortCommand _
                        Or iResponse = FWintern.Response.rRepeatCommand _
                        Or FWintern.gblnCancel = True

                    frmExp.DisableResponse()

                    If gblnCancel = True Then GoTo Canceled
                    If iResponse = FWintern.Response.rAbortCommand Then GoTo Canceled


                    frmExp.ShowStimScreen(256, 0)
                    System.Windows.Forms.Application.DoEvents()

                    WaitHP(dEndTime, 0)

                    ' File necessary for item
                    szError = Create.CreateStimSequence(ITEMLST.ItemIndex, szTmpL, szTmpR, szRefL, szRefR)
                    ' Unlike types 0 and 1, there is no 'SkipItem' case here. Any text from
                    ' CreateStimSequence ends the experiment through ErrExit.
                    If Len(szError) Then GoTo ErrExit

                    lTO = gStimLength + (glOffsetL / 1000)

                    '--- Load reference stimulus
                    szError = LoadStimulationFile(szRefL, szRefR, 0, 0)
                    If Len(szError) Then GoTo ErrExit

                    frmMain.SetOutputStatus(0, fOutputStatus.osDismantling)
                    frmMain.SetOutputStatus(1, fOutputStatus.osDismantling)

                    If WaitHP(dEndTime, glPreStimBreak) Then GoTo Canceled

                    frmExp.ShowStimScreen(0, 0)
                    System.Windows.Forms.Application.DoEvents()

                    If WaitHP(dEndTime, glPreStimVisu) Then GoTo Canceled

                    frmMain.SetStatus("Starting stimulation: Reference")
                    szError = StartStimulation()
                    If Len(szError) Then GoTo ErrExit

                    szError = WaitForReady(2 * lTO, 0)
                    If Len(szError) Then GoTo ErrExit

                    ' Wait specified Timeout
                    If WaitHP(dEndTime, 0) Then GoTo Canceled
                    If WaitHP(dEndTime, glPostStimVisu) Then GoTo Canceled

                    frmExp.ShowStimScreen(256, 0)
                    System.Windows.Forms.Application.DoEvents()

                    '--- Load target stimulus
                    szError = LoadStimulationFile(szTmpL, szTmpR, 0, 0)
                    If Len(szError) Then GoTo ErrExit

                    frmMain.SetOutputStatus(0, fOutputStatus.osDismantling)
                    frmMain.SetOutputStatus(1, fOutputStatus.osDismantling)


                    If WaitHP(dEndTime, glInterStimBreak) Then GoTo Canceled

                    'Wait: present target screen
                    frmExp.ShowStimScreen(1, 0)
                    System.Windows.Forms.Application.DoEvents()

                    If WaitHP(dEndTime, glPreStimVisu) Then GoTo Canceled
                    frmMain.SetStatus("Starting stimulation: Target")
                    szError = StartStimulation()
                    If Len(szError) Then GoTo ErrExit

                    ' Enable response buttons - do not enable earlier
                    frmExp.EnableResponse(True)                  ' Enable response

                    szError = WaitForReady(2 * lTO, 0)
                    If Len(szError) Then GoTo ErrExit

                    ' Wait specified Timeout
                    If WaitHP(dEndTime, glPostStimVisu) Then GoTo Canceled

                    'Wait: no visuals
                    frmExp.ShowStimScreen(256, 0)
                    System.Windows.Forms.Application.DoEvents()

                    'Wait again: get response
                    frmMain.SetStatus("Waiting for subject response...")
                    iResponse = -1

                    Do
                        System.Windows.Forms.Application.DoEvents()
                        frmExp.GetResponse(iResponse)
                    Loop Until (iResponse >= 0 And iResponse < glExpAFC(glExpType)) _
                        Or iResponse = FWintern.Response.rAbortCommand _
                        Or gblnCancel = True

                    frmExp.DisableResponse()

                    If gblnCancel = True Then GoTo Canceled
                    If iResponse = FWintern.Response.rAbortCommand Then GoTo Canceled

                    ITEMLST.Item(ITEMLST.ItemIndex, "RESPONSE") = TStr(iResponse)

                    ' CHANNEL 0 is reported as target right and CHANNEL 1 as target left, and a
                    ' response equal to CHANNEL is scored wrong. On a CHANNEL 0 item, answering
                    ' 'Links' (0) writes CORRECT '0' and answering 'Rechts' (1) writes '1'.
                    iTarget = CInt(Val(ITEMLST.Item(ITEMLST.ItemIndex, "CHANNEL")))

                    If iTarget = 0 Then
                        strSide = "right"
                    ElseIf iTarget = 1 Then
                        strSide = "left"
                    End If

                    frmMain.SetStatus("** Target was " & strSide & ".")

                    If iResponse = iTarget Then
                        ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT") = "0"
                        frmExp.ShowNextScreen("Nicht Richtig", System.Drawing.Color.Red)
                        frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & " Wrong!")

                    ElseIf iResponse <> iTarget Then
                        ITEMLST.Item(ITEMLST.ItemIndex, "CORRECT") = "1"
                        frmExp.ShowNextScreen("Richtig", System.Drawing.Color.DarkGreen)
                        frmMain.SetStatus("** Item: " & TStr(ITEMLST.ItemIndex + 1) & " Correct!")

                    End If
                    ITEMLST.ItemStatus(ITEMLST.ItemIndex) = clsItemList.Status.FinishedOK

                Loop Until ITEMLST.NextItem(-1)

        End Select

        ' Reached when a case's loop ends normally, or directly when glExpType matches no case.
        frmMain.SetStatus("Experiment finished.")
        ITEMLST = Nothing
        szError = ""
        GoTo Finish

Canceled:
        ' Canceled returns non-empty text and leaves every item status as it was.
        szError = "Experiment canceled."
        GoTo Finish

ErrExit:
        ' ErrExit marks whichever item is current as FinishedError, also when the failure was a
        ' settings check before any trial.
        FWintern.ItemList.ItemStatus(FWintern.ItemList.ItemIndex) = clsItemList.Status.FinishedError
        szError = "Experiment Error: " & szError

Finish:
        OnStartExperiment = szError


    End Function



    '=========================================================================================
    ' OnSnapshot()
    '  Is triggered by menu option 'Experiment\Snapshot').
    '  Not used in this experiment.
    Public Sub OnSnapshot()

    End Sub

    '=========================================================================================
    ' OnConnect()
    '  Is triggered when the output is connected.
    '  gblnConnectLeft/Right reflect the current connection state.
    ' Input:
    ' Return:
    Public Sub OnConnect()

        ' Both sides are set to connected without any check. The first constant's flags then
        ' become 33075 for as long as the output is connected. frmSettings.UpdateConstants is
        ' called only while gblnSettingsForm is True.
        gblnConnectLeft = True ' Set to False if not connected successfully
        gblnConnectRight = True ' Set to False if not connected successfully

        '--- If required, update constants on the settings form (optional)
        INISettings.gconstExp(0).Flags = CType(33075, FWintern.VariableFlags)
        ' Update only if the settings form is visible.
        If gblnSettingsForm Then frmSettings.UpdateConstants()

    End Sub


    '=========================================================================================
    ' OnDisconnect()
    '  Is triggered when the output is disconnected.
    ' Input:
    ' Return:
    Public Sub OnDisconnect()

        '--- If required, update constants on the settings form (optional)
        INISettings.gconstExp(0).Flags = CType(307, FWintern.VariableFlags)
        ' Update only if the settings form is visible.
        If gblnSettingsForm Then frmSettings.UpdateConstants()

    End Sub

    '=========================================================================================
    ' OnOutputResponse()
    '  Is triggered when a response from the output was detected.
    '  Not used in this experiment.
    ' Input:
    '   szCmd           The received output command.
    '   varArgs         The additional arguments returned by this command.
    Public Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)

    End Sub

End Module
