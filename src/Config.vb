' Holds the experiment's shared constants and global settings, along with a class that converts
' between loudness and stimulation amplitude for each ear and electrode. clsLoudSca is built with
' a mode that fixes which ears it serves. It is then filled either by Load from a CSV file or one
' entry at a time through SetFitPar or SetFitParBin. GetAmp, GetLoudness and CheckLoudness each
' look up the fit for an electrode and pulse train spec through FindFitPar and apply one of three
' fit types, bounded by the THR and MCL copied from gfreqParL or gfreqParR when the fit was
' stored. Public methods return an empty string on success and a message on failure.
Option Explicit On
Module Config

#Region "Common"
    Public Const ExpTypeNumber As Integer = 4
    Public Const PLAYER_MAXCHANNELS As Integer = 2
    Public Const FLGSORTCOLS As Integer = 4
    Public Const SILENCELEFT As String = "silence_00"
    Public Const SILENCERIGHT As String = "silence_01"
#End Region

#Region "specific for this experiment"
    '----- variable time stuff
    Public gStimLength As Double
    Public gIPI As Double
    Public gNta As Integer  'must be an even number?
    Public gNtaCalc As Integer
    Public gNumberInterleaved As Integer

    '----- variable stimparameters
    'ITD
    Public gStepSizeBegin As Double
    Public gStepSizeEnd As Double
    Public gStepSizeFactor As Double
    Public gUp As Integer  '1: 2 up 1 down. 2: 1 up 2 down
    Public gStartITD As Double
    Public gTerminateITD As Double

    'ILD
    Public gILD As Integer

    'pointer for referencing the files (this probably won't need to be changed)
    Public glrefAmpL As Long
    Public glrefAmpR As Long

    ''' <summary>
    ''' These arrays are declared without bounds, so each holds Nothing until it is sized with
    ''' ReDim. Their elements are typed Object, so any value type stored in them is boxed.
    ''' </summary>
    Public gPulseRem() As Object
    Public gAmpL() As Object
    Public gAmpR() As Object
    Public gITD() As Object
    Public gDecRule() As Object
    Public gLoud() As Object
#End Region

End Module

'loudness harmonisation
Friend Class clsLoudSca
    ''' <summary>
    ''' Selects which ears the class serves. monL and monR use one ear only. monLR keeps separate
    ''' left and right lists and needs a channel on every lookup. binaural reads rows that pair a
    ''' left and a right electrode.
    ''' </summary>
    Enum PossibleMode
        monL = 0
        monR = 1
        monLR = 2
        binaural = 3
    End Enum
    ''' <summary>
    ''' Each count is compared with UBound of the parsed array's second dimension, so it is the
    ''' highest column index Load accepts. In every new-format layout it equals the last column
    ''' read, the one holding the pulse train spec.
    ''' </summary>
    Private Const monNr_Fittype0 As Short = 13 'number of columns expected for monaural fit type 0 CSV loudness data
    Private Const monNr_Fittype1 As Short = 13 'number of columns expected for monaural fit type 1 CSV loudness data
    Private Const monNr_Fittype2 As Short = 9 'number of columns expected for monaural fit type 2 CSV loudness data
    Private Const monNr_old As Short = 11 'number of columns expected for old monaural CSV loudness data
    Private Const binNr_Fittype0 As Short = 22 'number of columns expected for binaural fit type 0 CSV loudness data
    Private Const binNr_Fittype1 As Short = 22 'number of columns expected for binaural fit type 1 CSV loudness data
    Private Const binNr_Fittype2 As Short = 14 'number of columns expected for binaural fit type 2 CSV loudness data

    ''' <summary>
    ''' One fitted loudness function for one electrode. lEl is 1-based, because it indexes the
    ''' electrode tables at lEl - 1. sITHR and sLTHR are used only by fit type 2 and are NaN
    ''' otherwise. sTHR and sMCL bound the amplitudes the conversions accept.
    ''' </summary>
    Private Structure LoudPar
        Dim lEl As Integer
        Dim lFittype As Integer '0=linear, 1=exponential, 2=power law
        Dim sA As Double
        Dim sB As Double
        Dim sITHR As Double
        Dim sLTHR As Double
        Dim sTHR As Double
        Dim sMCL As Double
        Dim sL0 As Double
        Dim szPulseTrainSpec As String
    End Structure
    ''' <summary>
    ''' First index is the ear (0 left, 1 right), second is the entry. Both ears share one second
    ''' dimension, so its length follows the longer list. Only entries below lNrL or lNrR are
    ''' searched.
    ''' </summary>
    Private LoudData(,) As LoudPar
    Private PMMode As PossibleMode
    Private bExtrapolate As Boolean
    Private lNrL As Integer, lNrR As Integer
    Public Sub New(ByVal pmode As PossibleMode)
        PMMode = pmode
        ' Starts with one empty slot per ear, so GetUpperBound(1) in SetFitPar is valid before
        ' anything is loaded.
        ReDim LoudData(1, 0)
        lNrL = 0 : lNrR = 0
        ' Range checks are on by default: loudness above 100 and amplitudes outside THR..MCL are
        ' reported as errors.
        Extrapolate = False
    End Sub
    Public ReadOnly Property Mode() As PossibleMode
        Get
            Mode = PMMode
        End Get
    End Property
    Public WriteOnly Property Extrapolate() As Boolean
        Set(ByVal Value As Boolean)
            bExtrapolate = Value
        End Set
    End Property
    ''' <summary>
    ''' Parses the CSV into LoudData according to the mode and returns "" on success or a message.
    ''' Counts are not reset first, so calling Load again appends to the entries already held;
    ''' UnLoad clears them.
    ''' </summary>
    Public Function Load(ByRef szFile As String) As String
        Dim CSV As New CSVParser, szTMP As String
        Dim i As Integer
        Dim sResult(,) As String
        Dim bOlder As Boolean
        bOlder = False
        frmMain.SetStatus("Load and Check Monaural/Binaural CSV Data")
        ' ReadArr fills sResult and returns a non-empty message on failure. Row 0 is read as the
        ' header row, so data rows start at index 1.
        szTMP = CSV.ReadArr(szFile, sResult, Nothing)
        If Len(szTMP) Then
            frmMain.SetStatus("Invalid Data file")
            Load = "Load :" & szTMP
            Exit Function
        End If
        ' A file needs a data row and the column of the fit type, which the checks below read.
        If UBound(sResult, 1) < 1 Or UBound(sResult, 2) < 3 Then
            frmMain.SetStatus("Invalid Data file")
            Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
            Exit Function
        End If
        Select Case PMMode
            Case PossibleMode.monL, PossibleMode.monR, PossibleMode.monLR
                ' New-format files carry the header "Fit Type" in column 3. Any other header is
                ' taken as the old layout, which must end at column monNr_old and is always
                ' treated as a linear fit.
                If sResult(0, 3) <> "Fit Type" Then
                    'old csv file
                    If UBound(sResult, 2) <> monNr_old Then
                        frmMain.SetStatus("Invalid Data file")
                        Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
                        Exit Function
                    End If
                    bOlder = True
                Else
                    ' The column count is checked against the fit type of the first data row only;
                    ' later rows read their own fit type when they are stored.
                    Select Case CInt(sResult(1, 3))
                        Case 0
                            'linear
                            If UBound(sResult, 2) <> monNr_Fittype0 Then
                                frmMain.SetStatus("Invalid Data file")
                                Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
                                Exit Function
                            End If

                        Case 1
                            'exponential
                            If UBound(sResult, 2) <> monNr_Fittype1 Then
                                frmMain.SetStatus("Invalid Data file")
                                Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
                                Exit Function
                            End If

                        Case 2
                            'power law
                            If UBound(sResult, 2) <> monNr_Fittype2 Then
                                frmMain.SetStatus("Invalid Data file")
                                Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
                                Exit Function
                            End If

                    End Select
                End If
                ' Column 1 holds a left electrode and column 2 a right one. A value of zero in
                ' either column means that ear has no entry in this row, so the two lists fill
                ' independently. For example, rows (1,0) and (2,3) give left electrodes 1 and 2,
                ' and right electrode 3 at index 0. Both ears in a row share the fit columns.
                For i = 1 To UBound(sResult, 1)
                    If Val(sResult(i, 1)) <> 0.0# Then
                        lNrL = lNrL + 1
                        ' The array is widened only when this ear's count passes the other's,
                        ' since it is already sized for the longer list. ReDim Preserve may change
                        ' only the last dimension, which here is the entry index.
                        If lNrL > lNrR Then
                            ReDim Preserve LoudData(1, lNrL - 1)
                        End If
                        With LoudData(0, lNrL - 1)
                            .lEl = CInt(sResult(i, 1))
                            ' THR and MCL are taken from the left electrode table at lEl - 1. An
                            ' electrode number of 1 reads element 0, so numbers outside that
                            ' table's range cannot be looked up.
                            .sMCL = gfreqParL(.lEl - 1).sMCL
                            .sTHR = gfreqParL(.lEl - 1).sTHR
                            ' In the old layout, columns 3 to 5 hold a, b and L0. The new layout
                            ' shifts these to columns 4 to 6, because column 3 then holds the fit
                            ' type.
                            If bOlder Then
                                .lFittype = 0
                                .sA = Val(sResult(i, 3))
                                .sB = Val(sResult(i, 4))
                                .sL0 = Val(sResult(i, 5))
                                .sITHR = Double.NaN
                                .sLTHR = Double.NaN
                                .szPulseTrainSpec = ""
                            Else
                                .lFittype = CInt(sResult(i, 3))
                                .sA = Val(sResult(i, 4))
                                .sB = Val(sResult(i, 5))
                                .sL0 = Val(sResult(i, 6))
                                ' A power-law row ends at column 9 and keeps ITHR, LTHR and the
                                ' spec in columns 7 to 9. Linear and exponential rows keep the
                                ' spec in column 13.
                                If .lFittype = 2 Then
                                    .sITHR = Val(sResult(i, 7))
                                    .sLTHR = Val(sResult(i, 8))
                                    .szPulseTrainSpec = sResult(i, 9)
                                Else
                                    .sITHR = Double.NaN
                                    .sLTHR = Double.NaN
                                    .szPulseTrainSpec = sResult(i, 13)
                                End If
                                ' Keeps the stored spec a string even when the cell came back as
                                ' Nothing; FindFitPar compares it with the caller's spec.
                                If IsNothing(.szPulseTrainSpec) Then
                                    .szPulseTrainSpec = ""
                                End If
                            End If
                        End With
                    End If
                    If Val(sResult(i, 2)) <> 0.0# Then

                        lNrR = lNrR + 1
                        If lNrR > lNrL Then
                            ReDim Preserve LoudData(1, lNrR - 1)
                        End If
                        With LoudData(1, lNrR - 1)
                            .lEl = CInt(sResult(i, 2))
                            .sMCL = gfreqParR(.lEl - 1).sMCL
                            .sTHR = gfreqParR(.lEl - 1).sTHR
                            If bOlder Then
                                .lFittype = 0
                                .sA = Val(sResult(i, 3))
                                .sB = Val(sResult(i, 4))
                                .sL0 = Val(sResult(i, 5))
                                .sITHR = Double.NaN
                                .sLTHR = Double.NaN
                                .szPulseTrainSpec = ""
                            Else
                                .lFittype = CInt(sResult(i, 3))
                                .sA = Val(sResult(i, 4))
                                .sB = Val(sResult(i, 5))
                                .sL0 = Val(sResult(i, 6))
                                If .lFittype = 2 Then
                                    .sITHR = Val(sResult(i, 7))
                                    .sLTHR = Val(sResult(i, 8))
                                    .szPulseTrainSpec = sResult(i, 9)
                                Else
                                    .sITHR = Double.NaN
                                    .sLTHR = Double.NaN
                                    .szPulseTrainSpec = sResult(i, 13)
                                End If
                                If IsNothing(.szPulseTrainSpec) Then
                                    .szPulseTrainSpec = ""
                                End If
                            End If
                        End With
                    End If
                Next i
                ' The ear, or both ears, that the mode needs must have received at least one
                ' entry. Entries read for the other ear stay in LoudData but are never searched in
                ' this mode.
                If PMMode = PossibleMode.monL And _
                lNrL = 0 Then
                    frmMain.SetStatus("Invalid Data file")
                    Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
                    Exit Function
                End If
                If PMMode = PossibleMode.monR And _
                lNrR = 0 Then
                    frmMain.SetStatus("Invalid Data file")
                    Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
                    Exit Function
                End If
                If PMMode = PossibleMode.monLR And _
                (lNrL = 0 Or lNrR = 0) Then
                    frmMain.SetStatus("Invalid Data file")
                    Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
                    Exit Function
                End If
            Case PossibleMode.binaural
                ' Binaural data exists only in the new layout, so a file without the "Fit Type"
                ' header is rejected.
                If sResult(0, 3) <> "Fit Type" Then
                    'binaural file is expected to be in the new format
                    frmMain.SetStatus("Invalid Data file")
                    Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
                    Exit Function
                Else
                    Select Case CInt(sResult(1, 3))
                        Case 0
                            'linear
                            If UBound(sResult, 2) <> binNr_Fittype0 Then
                                frmMain.SetStatus("Invalid Data file")
                                Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
                                Exit Function
                            End If

                        Case 1
                            'exponential
                            If UBound(sResult, 2) <> binNr_Fittype1 Then
                                frmMain.SetStatus("Invalid Data file")
                                Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
                                Exit Function
                            End If

                        Case 2
                            'power law
                            If UBound(sResult, 2) <> binNr_Fittype2 Then
                                frmMain.SetStatus("Invalid Data file")
                                Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
                                Exit Function
                            End If

                    End Select
                End If
                ' Both counts become the number of data rows, so every row forms one left/right
                ' pair at the same index.
                lNrL = UBound(sResult, 1)
                lNrR = UBound(sResult, 1)
                If lNrL <> lNrR Then
                    frmMain.SetStatus("Invalid Data file")
                    Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
                    Exit Function
                End If
                ReDim Preserve LoudData(1, lNrL - 1)
                For i = 1 To UBound(sResult, 1)
                    ' Binaural columns: 1 and 2 are the left and right electrodes, 3 is the shared
                    ' fit type, 4 to 6 are the left a, b and L0, and 7 to 9 are the right ones.
                    ' For power law, 10 and 11 hold the left ITHR and LTHR and 12 and 13 the right
                    ' ones. The spec sits in column 14 for power law and in column 22 otherwise.
                    With LoudData(0, i - 1)
                        .lEl = CInt(sResult(i, 1))
                        ' A binaural row must name both electrodes, so a zero in either column
                        ' rejects the file.
                        If .lEl = 0 Then
                            frmMain.SetStatus("Invalid Data file")
                            Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
                            Exit Function
                        End If
                        .lFittype = CInt(sResult(i, 3))
                        .sA = Val(sResult(i, 4))
                        .sB = Val(sResult(i, 5))
                        .sMCL = gfreqParL(.lEl - 1).sMCL
                        .sTHR = gfreqParL(.lEl - 1).sTHR
                        .sL0 = Val(sResult(i, 6))
                        If .lFittype = 2 Then
                            .sITHR = Val(sResult(i, 10))
                            .sLTHR = Val(sResult(i, 11))
                            .szPulseTrainSpec = sResult(i, 14)
                        Else
                            .sITHR = Double.NaN
                            .sLTHR = Double.NaN
                            .szPulseTrainSpec = sResult(i, 22)
                        End If
                        If IsNothing(.szPulseTrainSpec) Then
                            .szPulseTrainSpec = ""
                        End If
                    End With
                    With LoudData(1, i - 1)
                        .lEl = CInt(sResult(i, 2))
                        If .lEl = 0 Then
                            frmMain.SetStatus("Invalid Data file")
                            Load = "CSV file has not the right format for file format no. " & CInt(PMMode)
                            Exit Function
                        End If
                        .lFittype = CInt(sResult(i, 3))
                        .sA = Val(sResult(i, 7))
                        .sB = Val(sResult(i, 8))
                        .sMCL = gfreqParR(.lEl - 1).sMCL
                        .sTHR = gfreqParR(.lEl - 1).sTHR
                        .sL0 = Val(sResult(i, 9))
                        If .lFittype = 2 Then
                            .sITHR = Val(sResult(i, 12))
                            .sLTHR = Val(sResult(i, 13))
                            .szPulseTrainSpec = sResult(i, 14)
                        Else
                            .sITHR = Double.NaN
                            .sLTHR = Double.NaN
                            .szPulseTrainSpec = sResult(i, 22)
                        End If
                        If IsNothing(.szPulseTrainSpec) Then _
                        .szPulseTrainSpec = ""
                    End With
                Next i
        End Select

        frmMain.SetStatus("Data is okay!")
        Load = ""
    End Function
    ''' <summary>
    ''' Only the counts are reset. LoudData keeps its size and contents, but FindFitPar searches
    ''' below the counts, so the old entries can no longer be found, and SetFitPar writes from index
    ''' 0 again.
    ''' </summary>
    Public Function UnLoad() As String
        lNrL = 0
        lNrR = 0
        UnLoad = ""
    End Function

    '************************************************************      GET AMP
    Public Function GetAmp(ByRef sL As Double, _
    ByRef sAmp As Double, ByRef lEl As Integer, _
    ByRef szPulseTrainSpec As String, _
    Optional ByRef lCh As Integer = -1) As String
        Dim szErr As String, iFittype As Integer, _
        sA As Double, sB As Double, sL0 As Double, sITHR As Double, sLTHR As Double, iParNr As Integer

        szErr = ""
        ' Loudness is limited to 100 unless Extrapolate is set. Negative loudness is handled per
        ' fit type below.
        If sL > 100.0# And Not bExtrapolate Then
            szErr = "Loudness is above 100. L =< 100"
            GoTo E_Handle
        End If

        ' Fills a, b, ITHR, LTHR and the entry index. In monL and monR mode it also overwrites lCh
        ' with that ear, so the caller's variable changes. In monLR and binaural mode lCh must be
        ' 0 or 1, or the lookup fails.
        szErr = FindFitPar(lEl, iFittype, lCh, szPulseTrainSpec, sA, sB, sL0, sITHR, sLTHR, iParNr)
        If Len(szErr) Then GoTo E_Handle

        With LoudData(lCh, iParNr)
            Select Case iFittype
                Case 0
                    ' With Extrapolate set, the inverse fit is returned unchecked, so the
                    ' amplitude may lie outside THR..MCL.
                    If bExtrapolate Then
                        sAmp = (sL - sB) / sA
                    Else
                        ' Linear inverse amp = (L - b) / a. For example, a = 2, b = -10 and L = 50
                        ' give amp 30, which is then rejected if MCL is 25. Negative loudness
                        ' returns THR directly. On a THR or MCL error, sAmp already holds the
                        ' computed value.
                        If sL >= 0.0# And Not bExtrapolate Then
                            sAmp = (sL - sB) / sA
                            If sAmp > .sMCL Then
                                szErr = "The Amplitude is above MCL."
                                GoTo E_Handle
                            End If
                            If sAmp < .sTHR Then
                                szErr = "The Amplitude is below THR."
                                GoTo E_Handle
                            End If
                        ElseIf sL < 0.0# And Not bExtrapolate Then
                            sAmp = .sTHR
                        End If
                    End If
                Case 1
                    If bExtrapolate Then
                        ' Exponential inverse amp = ln(L / a) / b. Math.Log returns negative
                        ' infinity for 0 and NaN for a negative argument, so L at or below zero
                        ' gives no finite amplitude here.
                        sAmp = (Math.Log(sL / sA) / sB)
                    Else
                        If sL >= 0.0# And Not bExtrapolate Then
                            sAmp = (Math.Log(sL / sA) / sB)
                            If sAmp > .sMCL Then
                                szErr = "The Amplitude is above MCL."
                                GoTo E_Handle
                            End If
                            If sAmp < .sTHR Then
                                szErr = "The Amplitude is below THR."
                                GoTo E_Handle
                            End If
                        ElseIf sL < 0.0# And Not bExtrapolate Then
                            sAmp = .sTHR
                        End If
                    End If
                Case 2
                    If bExtrapolate Then
                        ' Power-law inverse amp = ((L - LTHR) / a + ITHR^b)^(1/b). For example, a
                        ' = 1, b = 2, ITHR = 10, LTHR = 0 and L = 44 give sqrt(144) = 12.
                        sAmp = (((sL - sLTHR) / sA) + (sITHR ^ sB)) ^ (1.0# / sB)
                    Else
                        If sL >= 0.0# And Not bExtrapolate Then
                            sAmp = (((sL - sLTHR) / sA) + (sITHR ^ sB)) ^ (1.0# / sB)
                            If sAmp > .sMCL Then
                                szErr = "The Amplitude is above MCL."
                                GoTo E_Handle
                            End If
                            If sAmp < .sTHR Then
                                szErr = "The Amplitude is below THR."
                                GoTo E_Handle
                            End If
                        ElseIf sL < 0.0# And Not bExtrapolate Then
                            sAmp = .sTHR
                        End If
                    End If
                ' Any stored fit type other than 0, 1 or 2 is reported instead of returning an
                ' amplitude.
                Case Else
                    szErr = "Unknown fittype!"
                    GoTo E_Handle
            End Select
        End With
        GetAmp = ""
        Exit Function

E_Handle:
        GetAmp = "GetAmp: " & szErr
    End Function

    '****************************************************************      GET LOUDNESS
    Public Function GetLoudness(ByRef sAmp As Double, _
    ByRef sL As Double, ByRef lEl As Integer, _
    ByRef szPulseTrainSpec As String, _
    Optional ByRef lCh As Integer = -1) As String
        Dim szErr As String, iFittype As Integer, sA As Double, _
        sB As Double, sL0 As Double, sITHR As Double, sLTHR As Double, iParNr As Integer
        ' Uses the same lookup as GetAmp, including the overwrite of lCh in the single-ear modes.
        szErr = FindFitPar(lEl, iFittype, lCh, szPulseTrainSpec, sA, sB, sL0, sITHR, sLTHR, iParNr)
        If Len(szErr) Then GoTo E_Handle

        With LoudData(lCh, iParNr)
            ' The message is set before each test, so the jump carries the matching text. Without
            ' Extrapolate, the amplitude must lie within THR..MCL before any loudness is computed.
            szErr = "Amplitude is above MCL."
            If sAmp > .sMCL And Not bExtrapolate Then GoTo E_Handle
            szErr = "Amplitude is below THR."
            If sAmp < .sTHR And Not bExtrapolate Then GoTo E_Handle
            Select Case iFittype
                Case 0
                    ' Forward fits are linear L = a*amp + b, exponential L = a*e^(b*amp), and
                    ' power law L = a*(amp^b - ITHR^b) + LTHR. For example, exponential a = 2, b =
                    ' 0.1 and amp 10 give 2e, about 5.44.
                    sL = sA * sAmp + sB
                Case 1
                    sL = sA * Math.Exp(sB * sAmp)
                Case 2
                    sL = sA * (sAmp ^ sB - sITHR ^ sB) + sLTHR
                Case Else
                    szErr = "Unknown fittype!"
                    GoTo E_Handle
            End Select
        End With

        ' sL is already written when a range error is returned here. Loudness above 100 is an
        ' error even with Extrapolate; below 0 is an error only without it.
        szErr = ""
        If sL > 100.0# Then
            szErr = "Loudness is > 100. Default: 0 =< L =< 100; Extrapolate: L =< 100"
        ElseIf sL < 0.0# And Not bExtrapolate Then
            szErr = "Loudness is < 0. Default: 0 =< L =< 100; Extrapolate: L =< 100"
        Else
            ' The in-range path jumps with szErr empty, so the handler returns "".
            GoTo E_Handle
        End If
E_Handle:
        If Len(szErr) Then
            GetLoudness = "GetLoudness: " & szErr
        Else
            GetLoudness = ""
        End If
    End Function

    '****************************************************************      CHECK LOUDNESS
    Public Function CheckLoudness(ByRef sL As Double, _
    ByRef lEl As Integer, ByRef szPulseTrainSpec As String, _
    Optional ByRef lCh As Integer = 0) As Boolean
        Dim szErr As String, iFittype As Integer, Sa As Double, sB As Double, _
        sL0 As Double, sAmp As Double, sITHR As Double, sLTHR As Double, iParNr As Integer
        CheckLoudness = True
        ' Loudness above 100 fails, as in GetAmp.
        If sL > 100.0# And Not bExtrapolate Then GoTo E_Handle
        If Not bExtrapolate Then
            szErr = FindFitPar(lEl, iFittype, lCh, szPulseTrainSpec, Sa, sB, sL0, sITHR, sLTHR, iParNr)
            ' A fit that cannot be found counts as out of range.
            If Len(szErr) Then GoTo E_Handle
            With LoudData(lCh, iParNr)
                Select Case iFittype
                    Case 0
                        ' Negative loudness is mapped to THR, so it passes whenever THR does not
                        ' exceed MCL.
                        If sL >= 0.0# Then
                            sAmp = (sL - sB) / Sa
                        ElseIf sL < 0.0# Then
                            sAmp = .sTHR
                        End If
                        If sAmp > .sMCL Then GoTo E_Handle
                        If sAmp < .sTHR Then GoTo E_Handle
                    Case 1
                        If sL >= 0.0# Then
                            sAmp = Math.Log(sL / Sa) / sB
                        ElseIf sL < 0.0# Then
                            sAmp = .sTHR
                        End If
                        If sAmp > .sMCL Then GoTo E_Handle
                        If sAmp < .sTHR Then GoTo E_Handle
                    Case 2
                        If sL >= 0.0# Then
                            sAmp = ((sL - sLTHR) / Sa + (sITHR ^ sB)) ^ (1.0# / sB)
                        ElseIf sL < 0.0# Then
                            sAmp = .sTHR
                        End If
                        If sAmp > .sMCL Then GoTo E_Handle
                        If sAmp < .sTHR Then GoTo E_Handle
                    Case Else
                        szErr = "Unknown fittype!"
                        GoTo E_Handle
                End Select
            End With
        End If
        ' Leaves the True set at the start.
        Exit Function
E_Handle: CheckLoudness = False
    End Function

    '                                                   SET FIT PARAMETER
    Public Function SetFitPar(ByRef lEl As Integer, _
    ByRef lFittype As Integer, ByRef lCh As Integer, ByRef szPulseTrainSpec As String, _
    ByRef sA As Double, ByRef sB As Double, _
    Optional ByRef sL0 As Double = Double.NaN, _
    Optional ByRef sITHR As Double = Double.NaN, _
    Optional ByRef sLTHR As Double = Double.NaN) As String
        ' Stores one fit for ear lCh after the ear's valid entries and returns "" or a message.
        ' MCL and THR come from the electrode's parameters, as in Load, and the ear's count
        ' takes the new entry, so that FindFitPar finds it.
        Dim i As Integer, j As Integer, szErr As String
        Dim iParNr As Integer
        szErr = ""
        ' Refuses to store a fit for an ear the mode does not use. monLR and binaural accept
        ' either ear.
        If lCh = 0 And PMMode = PossibleMode.monR Then
            szErr = "Left electrode cannot be set when monaural right mode is used!"
            GoTo E_Handle
        ElseIf lCh = 1 And _
        PMMode = PossibleMode.monL Then
            szErr = "Right electrode cannot be set when monaural left mode is used!"
            GoTo E_Handle
        End If
        ' i is the highest entry index shared by both ears, used to decide whether the array must
        ' grow.
        i = LoudData.GetUpperBound(1)
        j = 0
        ' Scans down from the ear's count for the last entry with a non-zero electrode and writes
        ' after it. For example, lNrL = 3 with electrodes at indices 0 to 2 gives j = 3. With a
        ' count of 0 the loop does not run, and j = 0.
        For iParNr = IIf(lCh = 0, lNrL, lNrR) - 1 To 0 Step -1
            If LoudData(lCh, iParNr).lEl <> 0 Then
                j = iParNr + 1
                Exit For
            End If
        Next
        ' Grows both ears' rows by one slot when j lies past the current end.
        If j > i Then ReDim Preserve LoudData(1, j)
        ' An existing entry with the same electrode and spec is not replaced. FindFitPar stops at
        ' the first match, so the earlier entry stays in effect.
        LoudData(lCh, j).lEl = lEl
        LoudData(lCh, j).lFittype = lFittype
        LoudData(lCh, j).sA = sA
        LoudData(lCh, j).sB = sB
        LoudData(lCh, j).sL0 = sL0
        LoudData(lCh, j).sITHR = sITHR
        LoudData(lCh, j).sLTHR = sLTHR
        LoudData(lCh, j).szPulseTrainSpec = szPulseTrainSpec
        If lCh = 0 Then
            lNrL = j + 1
            ' lEl - 1 indexes the electrode table, so lEl must be at least 1.
            LoudData(0, j).sMCL = gfreqParL(lEl - 1).sMCL
            LoudData(0, j).sTHR = gfreqParL(lEl - 1).sTHR
        Else
            lNrR = j + 1
            LoudData(1, j).sMCL = gfreqParR(lEl - 1).sMCL
            LoudData(1, j).sTHR = gfreqParR(lEl - 1).sTHR
        End If
        SetFitPar = ""
        Exit Function
E_Handle: SetFitPar = "SetFitPar: " & szErr
    End Function

    '                                                   SET FIT PARAMETER BINAURAL
    Public Function SetFitParBin(ByRef lElL As Integer, _
    ByRef lElR As Integer, ByRef lFittype As Integer, _
    ByRef szPulseTrainSpec As String, ByRef sAL As Double, _
    ByRef sBL As Double, ByRef sAR As Double, _
    ByRef sBR As Double, Optional ByRef sL0L As Double = Double.NaN, _
    Optional ByRef sL0R As Double = Double.NaN, _
    Optional ByRef sITHRL As Double = Double.NaN, _
    Optional ByRef sLTHRL As Double = Double.NaN, _
    Optional ByRef sITHRR As Double = Double.NaN, _
    Optional ByRef sLTHRR As Double = Double.NaN) As String
        Dim szErr As String
        szErr = ""
        ' The pair is written only in binaural mode, with one fit type and spec shared by both
        ' ears.
        If PMMode <> PossibleMode.binaural Then
            szErr = "Invalid mode for setting a binaural loudness model (PMMode needs to be binaural)!"
            GoTo E_Handle
        End If
        szErr = SetFitPar(lElL, lFittype, 0, szPulseTrainSpec, sAL, sBL, sL0L, sITHRL, sLTHRL)
        If Len(szErr) Then GoTo E_Handle
        ' When this second call fails, the left entry written just before stays stored.
        szErr = SetFitPar(lElR, lFittype, 1, szPulseTrainSpec, sAR, sBR, sL0R, sITHRR, sLTHRR)
        If Len(szErr) Then GoTo E_Handle
        SetFitParBin = ""
        Exit Function
E_Handle: SetFitParBin = "SetFitParBin: " & szErr
    End Function

    '****************************************************     FIND FIT PARAMETER
    Private Function FindFitPar(ByRef lEl As Integer, _
    ByRef lFittype As Integer, ByRef lCh As Integer, ByRef szPulseTrainSpec As String, _
    ByRef sA As Double, ByRef sB As Double, _
    Optional ByRef sL0 As Double = Double.NaN, _
    Optional ByRef sITHR As Double = Double.NaN, _
    Optional ByRef sLTHR As Double = Double.NaN, _
    Optional ByRef lParNr As Integer = 0) As String
        ' Searches the chosen ear's first lNrL or lNrR entries for the first one whose electrode
        ' and pulse train spec both match. It returns its parameters and its index in lParNr. ITHR
        ' and LTHR are copied only for fit type 2, so for other types the caller's variables keep
        ' their earlier values.
        Select Case PMMode
            Case PossibleMode.monL
                ' An ear without entries has no fit to find.
                If lNrL = 0 Then GoTo E_Handle
                For lParNr = 0 To lNrL - 1
                    If LoudData(0, lParNr).lEl = lEl And _
                    LoudData(0, lParNr).szPulseTrainSpec = szPulseTrainSpec Then
                        lFittype = LoudData(0, lParNr).lFittype
                        sA = LoudData(0, lParNr).sA
                        sB = LoudData(0, lParNr).sB
                        sL0 = LoudData(0, lParNr).sL0
                        If lFittype = 2 Then
                            sITHR = LoudData(0, lParNr).sITHR
                            sLTHR = LoudData(0, lParNr).sLTHR
                        End If
                        Exit For
                    End If
                    ' The loop has no found flag, so reaching the last index without a match is
                    ' how a missing electrode is detected.
                    If lParNr = lNrL - 1 Then
                        GoTo E_Handle
                    End If
                Next
                ' Single-ear modes report their ear back through lCh. Callers then use it to index
                ' LoudData.
                lCh = 0
            Case PossibleMode.monR
                If lNrR = 0 Then GoTo E_Handle
                For lParNr = 0 To lNrR - 1
                    If LoudData(1, lParNr).lEl = lEl And _
                    LoudData(1, lParNr).szPulseTrainSpec = szPulseTrainSpec Then
                        lFittype = LoudData(1, lParNr).lFittype
                        sA = LoudData(1, lParNr).sA
                        sB = LoudData(1, lParNr).sB
                        sL0 = LoudData(1, lParNr).sL0
                        If lFittype = 2 Then
                            sITHR = LoudData(1, lParNr).sITHR
                            sLTHR = LoudData(1, lParNr).sLTHR
                        End If
                        Exit For
                    End If
                    If lParNr = lNrR - 1 Then
                        GoTo E_Handle
                    End If
                Next
                lCh = 1
            Case PossibleMode.monLR, PossibleMode.binaural
                ' Modes with two ears cannot pick an ear themselves. An invalid channel returns
                ' its own message rather than "not found".
                If lCh <= -1 Or lCh > 1 Then
                    FindFitPar = "FindFitPar: Please specify a valid channel (lCh). The mode requires lCh!"
                    Exit Function
                End If
                If lCh = 0 Then
                    If lNrL = 0 Then GoTo E_Handle
                    For lParNr = 0 To lNrL - 1
                        If LoudData(0, lParNr).lEl = lEl And _
                        LoudData(0, lParNr).szPulseTrainSpec = szPulseTrainSpec Then
                            lFittype = LoudData(0, lParNr).lFittype
                            sA = LoudData(0, lParNr).sA
                            sB = LoudData(0, lParNr).sB
                            sL0 = LoudData(0, lParNr).sL0
                            If lFittype = 2 Then
                                sITHR = LoudData(0, lParNr).sITHR
                                sLTHR = LoudData(0, lParNr).sLTHR
                            End If
                            Exit For
                        End If
                        If lParNr = lNrL - 1 Then
                            GoTo E_Handle
                        End If
                    Next
                End If
                If lCh = 1 Then
                    If lNrR = 0 Then GoTo E_Handle
                    For lParNr = 0 To lNrR - 1
                        If LoudData(1, lParNr).lEl = lEl And _
                        LoudData(1, lParNr).szPulseTrainSpec = szPulseTrainSpec Then
                            lFittype = LoudData(1, lParNr).lFittype
                            sA = LoudData(1, lParNr).sA
                            sB = LoudData(1, lParNr).sB
                            sL0 = LoudData(1, lParNr).sL0
                            If lFittype = 2 Then
                                sITHR = LoudData(1, lParNr).sITHR
                                sLTHR = LoudData(1, lParNr).sLTHR
                            End If
                            Exit For
                        End If
                        If lParNr = lNrR - 1 Then
                            GoTo E_Handle
                        End If
                    Next
                End If
        End Select
        FindFitPar = ""
        Exit Function
' Every failed search, whether on an empty list or with no match, returns this message with the
' electrode number.
E_Handle: FindFitPar = "Electrode " & TStr(lEl) & " not found"
    End Function
End Class
