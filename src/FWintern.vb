Option Explicit On

Namespace FWintern

    ''' <summary>
    ''' Flag set of a constant or variable of the settings form. Only the two bits that the
    ''' program reads are named; the other bits of the numbers set in Events.OnLoad pass unchanged.
    ''' </summary>
    <Flags()> Public Enum VariableFlags
        vfNumeric = 1
        vfDisabled = &H8000
    End Enum

    ''' <summary>
    ''' Commands that frmExp.GetResponse hands over besides the response indices 0 to AFC-1. -1
    ''' means 'no response yet'.
    ''' </summary>
    Public Enum Response
        rResumeCommand = -2
        rRepeatCommand = -3
        rAbortCommand = -4
    End Enum

    ''' <summary>
    ''' Parameters of one electrode of an implant. sTHR and sMCL are the amplitude limits, lPhDur
    ''' the phase duration in µs.
    ''' </summary>
    Public Structure FreqParameter
        Dim sTHR As Double
        Dim sMCL As Double
        Dim lRange As Integer
        Dim lPhDur As Integer
    End Structure

    ''' <summary>
    ''' Globals shared by the experiment handlers, the forms and the output.
    ''' </summary>
    Public Module Globals

        '----- per experiment type, filled in Events.OnLoad
        Public gszExpTypeNames(ExpTypeNumber - 1) As String
        Public gszExpRequestText(ExpTypeNumber - 1) As String
        Public glExpMode(ExpTypeNumber - 1) As Integer
        Public gszExpResponseNames(ExpTypeNumber - 1) As String
        Public glExpAFC(ExpTypeNumber - 1) As Integer
        Public glExpIFC(ExpTypeNumber - 1) As Integer
        ''' <summary>Joins the response names of one type; no response name holds it.</summary>
        Public Const cResponseNameSeparator As Char = "|"c

        '----- state
        Public ItemList As clsItemList
        Public gblnCancel As Boolean
        Public gblnOutputStable As Boolean
        Public gblnExpOnTop As Boolean
        Public gblnSettingsForm As Boolean
        Public gblnConnectLeft As Boolean
        Public gblnConnectRight As Boolean
        Public gblnShowStimulus As Boolean

        '----- signal settings: breaks and visual cues in ms, offsets in µs, fades in ms
        Public glPreStimBreak As Integer
        Public glPreStimVisu As Integer
        Public glInterStimBreak As Integer
        Public glPostStimVisu As Integer
        Public glOffsetL As Integer
        Public glOffsetR As Integer
        Public gsFadeIn As Single
        Public gsFadeOut As Single

        '----- electrodes (1-based) and the parameters of the 12 electrodes of each implant
        Public glElectrodeL As Integer = 1
        Public glElectrodeR As Integer = 1
        Public gfreqParL(11) As FreqParameter
        Public gfreqParR(11) As FreqParameter

        ''' <summary>
        ''' The number as text with a dot and no leading blank, so that Val reads it back.
        ''' </summary>
        Public Function TStr(ByVal dValue As Double) As String
            TStr = dValue.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' UBound of the array, or -1 for Nothing.
        ''' </summary>
        Public Function GetUbound(ByVal varArr As Array) As Integer
            If IsNothing(varArr) Then Return -1
            GetUbound = UBound(varArr)
        End Function

        Public Function Mean(ByVal sArr() As Double) As Double
            Dim dSum As Double
            For Each dValue As Double In sArr
                dSum += dValue
            Next
            Mean = dSum / sArr.Length
        End Function

        ''' <summary>
        ''' Population standard deviation: divides by the count.
        ''' </summary>
        Public Function Std(ByVal sArr() As Double, ByVal sMean As Double) As Double
            Dim dSum As Double
            For Each dValue As Double In sArr
                dSum += (dValue - sMean) ^ 2
            Next
            Std = Math.Sqrt(dSum / sArr.Length)
        End Function
    End Module

    ''' <summary>
    ''' The experiment settings: type, constants, variables and signal defaults.
    ''' </summary>
    Public Module INISettings

        Public Structure ExpConstant
            Dim szName As String
            Dim szDescription As String
            Dim szUnit As String
            Dim Flags As VariableFlags
            Dim varDefault As Object
            Dim varValue As Object
            Dim dMin As Double
            Dim dMax As Double
        End Structure

        Public Structure ExpVariable
            Dim szName As String
            Dim szDescription As String
            Dim szUnit As String
            Dim Flags As VariableFlags
            Dim szDefault As String
            ''' <summary>The current values as a ";"-separated list.</summary>
            Dim szValue As String
            Dim dMin As Double
            Dim dMax As Double
        End Structure

        Public glExpType As Integer
        Public gconstExp() As ExpConstant
        Public gvarExp() As ExpVariable

        ''' <summary>
        ''' Sets the signal settings: breaks and visual cues in ms, offsets in µs, fades in ms.
        ''' </summary>
        Public Sub SignalDefault(ByVal lPreStimBreak As Integer, ByVal lPreStimVisu As Integer, _
                ByVal lInterStimBreak As Integer, ByVal lPostStimVisu As Integer, _
                ByVal lOffsetL As Integer, ByVal lOffsetR As Integer, _
                ByVal sFadeIn As Single, ByVal sFadeOut As Single)
            glPreStimBreak = lPreStimBreak
            glPreStimVisu = lPreStimVisu
            glInterStimBreak = lInterStimBreak
            glPostStimVisu = lPostStimVisu
            glOffsetL = lOffsetL
            glOffsetR = lOffsetR
            gsFadeIn = sFadeIn
            gsFadeOut = sFadeOut
        End Sub
    End Module

End Namespace

''' <summary>
''' Screen rectangles handed to the forms.
''' </summary>
Module Proc
    Public Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Width As Integer
        Dim Height As Integer
    End Structure
End Module

Module Implant
    Public Enum EARTYPE
        LEFT = 0
        RIGHT = 1
    End Enum
End Module
