Option Explicit On

''' <summary>
''' This experiment's callbacks of the settings form, registered in Events.OnLoad.
''' </summary>
Module EventsSettings

    '=========================================================================================
    ' OnSet()
    '  Is triggered when the settings are stored (start-up and OK of the settings form).
    '  Copies the constants and variables into the globals of Config.
    Public Sub OnSet()

        gStimLength = ConstValue(0)
        gIPI = ConstValue(1)
        gNumberInterleaved = CInt(ConstValue(2))
        gNta = CInt(ConstValue(3))
        gNtaCalc = CInt(ConstValue(4))
        gStepSizeBegin = ConstValue(5)
        gStepSizeEnd = ConstValue(6)
        gStepSizeFactor = ConstValue(7)
        gUp = CInt(ConstValue(8))
        gStartITD = ConstValue(9)
        gTerminateITD = ConstValue(10)
        gILD = CInt(ConstValue(11))

        gPulseRem = VarValues(0)
        gAmpL = VarValues(1)
        gAmpR = VarValues(2)
        gITD = VarValues(3)
        gDecRule = VarValues(4)
        gLoud = VarValues(5)

    End Sub

    Private Function ConstValue(ByVal lIdx As Integer) As Double
        ConstValue = Val(CStr(INISettings.gconstExp(lIdx).varValue))
    End Function

    ''' <summary>
    ''' The ";"-separated values of variable lIdx, or Nothing when it is empty or disabled.
    ''' </summary>
    Private Function VarValues(ByVal lIdx As Integer) As Object()
        With INISettings.gvarExp(lIdx)
            If Len(.szValue) = 0 Or (.Flags And FWintern.VariableFlags.vfDisabled) <> 0 Then Return Nothing
            VarValues = Split(.szValue, ";")
        End With
    End Function

    '=========================================================================================
    ' OnExpTypeChange()
    '  Is triggered when another experiment type is chosen in the settings form.
    '  Disables the constants and variables that the type does not use and enables the others.
    '  Constants 0 and 1 are used by every type: their flags are left to OnConnect and OnDisconnect.
    ' Input:
    '   lType   The 0-based experiment type index.
    Public Sub OnExpTypeChange(ByVal lType As Integer)

        Dim lConsts() As Integer
        Dim lVars() As Integer
        Dim i As Integer

        Select Case lType
            Case 0
                lConsts = New Integer() {0, 1, 2, 3, 4, 5, 6, 7, 8}
                lVars = New Integer() {0, 1, 2, 4}
            Case 1
                lConsts = New Integer() {0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10}
                lVars = New Integer() {0, 1, 2, 5}
            Case 3
                lConsts = New Integer() {0, 1, 11}
                lVars = New Integer() {0, 1, 2, 3, 5}
            Case Else
                lConsts = New Integer() {0, 1}
                lVars = New Integer() {0, 1, 2, 3, 5}
        End Select

        For i = 2 To UBound(INISettings.gconstExp)
            If Array.IndexOf(lConsts, i) >= 0 Then
                INISettings.gconstExp(i).Flags = INISettings.gconstExp(i).Flags And Not FWintern.VariableFlags.vfDisabled
            Else
                INISettings.gconstExp(i).Flags = INISettings.gconstExp(i).Flags Or FWintern.VariableFlags.vfDisabled
            End If
        Next
        For i = 0 To UBound(INISettings.gvarExp)
            If Array.IndexOf(lVars, i) >= 0 Then
                INISettings.gvarExp(i).Flags = INISettings.gvarExp(i).Flags And Not FWintern.VariableFlags.vfDisabled
            Else
                INISettings.gvarExp(i).Flags = INISettings.gvarExp(i).Flags Or FWintern.VariableFlags.vfDisabled
            End If
        Next

    End Sub

    '=========================================================================================
    ' OnLoad()
    '  Is triggered when the settings form opens.
    '  Applies the flags of the current experiment type.
    Public Sub OnLoad()

        OnExpTypeChange(INISettings.glExpType)

    End Sub

    '=========================================================================================
    ' OnChange()
    '  Is triggered when a value was changed in the settings form.
    '  Not used in this experiment.
    Public Sub OnChange()

    End Sub

End Module
