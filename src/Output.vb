Option Explicit On

''' <summary>
''' The stimulus of one output channel.
''' </summary>
Public Structure STIMULUS
    Dim szStimFile As String
    Dim freqPar() As FWintern.FreqParameter
    Dim lOffset As Integer
    Dim lFadeIn As Integer
    Dim lFadeOut As Integer
    ''' <summary>µs per tick</summary>
    Dim sTimeBase As Double
End Structure

''' <summary>
''' One electrode's part of a stimulus: amplitude, electrode (1-based), range and phase duration
''' in ticks.
''' </summary>
Public Class clsSTIMULUS
    Public sAmp As Double
    Public lElectrode As Integer
    Public lRange As Integer
    Public lPhDur As Integer
End Class

''' <summary>
''' Stimulus files and the output device. A stimulus file is plain text in the data directory,
''' named szStimFile & cStimFileExt: the first line "TIMEBASE x" (µs per tick), then one line a
''' pulse, "time electrode amplitude range phaseduration", times and phase durations in ticks.
''' </summary>
Module Output
    Public Const cStimFileExt As String = ".stm"
    Public gstLeft As STIMULUS = New STIMULUS With {.sTimeBase = OutputDevice.TimeBase}
    Public gstRight As STIMULUS = New STIMULUS With {.sTimeBase = OutputDevice.TimeBase}

    Private Const cNotConnected As String = "Output not connected."
    Private mDevice As OutputDevice
    ''' <summary>The MATLAB session, late bound.</summary>
    Private mMatlab As Object
    ''' <summary>The open stimulus and its pulses {time, electrode, amplitude, range, phase
    ''' duration}; mPulses is Nothing when no stimulus is open.</summary>
    Private mstCur As STIMULUS
    Private mPulses As List(Of Double())

    ''' <summary>
    ''' Opens the device and the MATLAB session. Returns "" or an error text.
    ''' </summary>
    Public Function Connect() As String
        Try
            mMatlab = CreateObject("Matlab.Application")
        Catch ex As Exception
            Return "Connect: MATLAB: " & ex.Message
        End Try
        mDevice = New OutputDevice
        gblnOutputStable = True
        Events.OnConnect()
        Connect = ""
    End Function

    Public Sub Disconnect()
        mDevice = Nothing
        mMatlab = Nothing
        gblnOutputStable = False
        Events.OnDisconnect()
    End Sub

    ''' <summary>
    ''' Opens a new, empty stimulus with the file name, fades and time base of stim.
    ''' </summary>
    Public Function NewStimulus(ByRef stim As STIMULUS) As String
        mstCur = stim
        mPulses = New List(Of Double())
        NewStimulus = ""
    End Function

    ''' <summary>
    ''' Calls the MATLAB function szFunction(amplitude, electrode, range, phase duration,
    ''' varArgs...) and appends the pulses it answers with, one a line, to the open stimulus.
    ''' </summary>
    Public Function MatlabStimulus(ByVal szFunction As String, ByVal stimEl As clsSTIMULUS, ByVal ParamArray varArgs() As Object) As String
        Dim szCmd As String
        Dim szAnswer As String
        Dim szVal() As String

        If IsNothing(mPulses) Then Return "MatlabStimulus: No stimulus open."
        If IsNothing(mMatlab) Then Return "MatlabStimulus: " & cNotConnected
        szCmd = szFunction & "(" & TStr(stimEl.sAmp) & "," & TStr(stimEl.lElectrode) & "," & _
            TStr(stimEl.lRange) & "," & TStr(stimEl.lPhDur)
        For Each varArg As Object In varArgs
            szCmd = szCmd & "," & TStr(CDbl(varArg))
        Next
        szAnswer = mMatlab.Execute(szCmd & ")")
        For Each szLine As String In Split(szAnswer, vbLf)
            If Len(szLine) = 0 Then Continue For
            szVal = Split(szLine, " ")
            ' anything but lines of five numbers is MATLAB's error text
            If UBound(szVal) <> 4 OrElse Not IsNumeric(szVal(0)) Then Return "MatlabStimulus: " & szAnswer
            mPulses.Add(New Double() {Val(szVal(0)), Val(szVal(1)), Val(szVal(2)), Val(szVal(3)), Val(szVal(4))})
        Next
        MatlabStimulus = ""
    End Function

    ''' <summary>
    ''' Ramps the amplitude of the pulses in the first lFadeIn and the last lFadeOut ticks of the
    ''' train linearly and writes the stimulus file; with blnShow it also shows the pulses.
    ''' </summary>
    Public Function AssembleStimulus(ByVal blnShow As Boolean) As String
        Dim sb As New System.Text.StringBuilder
        Dim dFirst As Double
        Dim dLast As Double
        Dim dFactor As Double

        If IsNothing(mPulses) Then Return "AssembleStimulus: No stimulus open."
        If mPulses.Count = 0 Then Return "AssembleStimulus: The stimulus has no pulses."
        mPulses.Sort(Function(a, b) a(0).CompareTo(b(0)))
        dFirst = mPulses(0)(0)
        dLast = mPulses(mPulses.Count - 1)(0)
        sb.AppendLine("TIMEBASE " & TStr(mstCur.sTimeBase))
        For Each dPulse As Double() In mPulses
            dFactor = 1
            If dPulse(0) - dFirst < mstCur.lFadeIn Then dFactor = (dPulse(0) - dFirst) / mstCur.lFadeIn
            If dLast - dPulse(0) < mstCur.lFadeOut Then dFactor = Math.Min(dFactor, (dLast - dPulse(0)) / mstCur.lFadeOut)
            sb.AppendLine(TStr(dPulse(0)) & " " & TStr(dPulse(1)) & " " & TStr(dPulse(2) * dFactor) & " " & _
                TStr(dPulse(3)) & " " & TStr(dPulse(4)))
        Next
        Try
            System.IO.File.WriteAllText(StimFilePath(mstCur.szStimFile), sb.ToString())
        Catch ex As Exception
            Return "AssembleStimulus: " & ex.Message
        End Try
        If blnShow Then
            Dim frm As New Form
            Dim txt As New TextBox
            txt.Multiline = True
            txt.ScrollBars = ScrollBars.Vertical
            txt.Dock = DockStyle.Fill
            txt.Text = sb.ToString()
            frm.Text = mstCur.szStimFile
            frm.Controls.Add(txt)
            frm.Show()
        End If
        AssembleStimulus = ""
    End Function

    Public Function CloseStimulus() As String
        mPulses = Nothing
        CloseStimulus = ""
    End Function

    Private Function StimFilePath(ByVal szName As String) As String
        StimFilePath = System.IO.Path.Combine(DataDirectory.GetDataDir(), szName & cStimFileExt)
    End Function

    ''' <summary>
    ''' Whether the stimulus file szName exists in the data directory.
    ''' </summary>
    Public Function CheckStimulationFile(ByVal szName As String) As Boolean
        CheckStimulationFile = System.IO.File.Exists(StimFilePath(szName))
    End Function

    ''' <summary>
    ''' Hands the stimulus files szLeft and szRight to the left and the right channel of the
    ''' device; lDelayL and lDelayR delay the start of each channel (ticks).
    ''' </summary>
    Public Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String, ByVal lDelayL As Integer, ByVal lDelayR As Integer) As String
        If IsNothing(mDevice) Then Return "LoadStimulationFile: " & cNotConnected
        For Each szName As String In New String() {szLeft, szRight}
            If Not CheckStimulationFile(szName) Then Return "LoadStimulationFile: File not found: " & StimFilePath(szName)
        Next
        LoadStimulationFile = mDevice.Load(StimFilePath(szLeft), StimFilePath(szRight), lDelayL, lDelayR)
    End Function

    ''' <summary>
    ''' Starts both channels with the loaded stimuli.
    ''' </summary>
    Public Function StartStimulation() As String
        If IsNothing(mDevice) Then Return "StartStimulation: " & cNotConnected
        StartStimulation = mDevice.Start()
    End Function

    ''' <summary>
    ''' Waits (DoEvents meanwhile) until the device has played: "" then, or an error text after
    ''' lTimeout ms; "" at once when gblnCancel is set. lFlags is not used.
    ''' </summary>
    Public Function WaitForReady(ByVal lTimeout As Integer, ByVal lFlags As Integer) As String
        Dim dtTimeout As DateTime = DateTime.Now.AddMilliseconds(lTimeout)

        If IsNothing(mDevice) Then Return "WaitForReady: " & cNotConnected
        Do While mDevice.IsBusy And Not gblnCancel
            If DateTime.Now > dtTimeout Then Return "WaitForReady: Timeout after " & TStr(lTimeout) & " ms."
            Application.DoEvents()
            System.Threading.Thread.Sleep(1)
        Loop
        WaitForReady = ""
    End Function

    ''' <summary>
    ''' With lTime 0 sets dEndTime to now (ms); otherwise waits (DoEvents meanwhile) until dEndTime
    ''' + lTime and moves dEndTime there. True when gblnCancel is set.
    ''' </summary>
    Public Function WaitHP(ByRef dEndTime As Decimal, ByVal lTime As Integer) As Boolean
        If lTime = 0 Then
            dEndTime = DateTime.Now.Ticks \ 10000
        Else
            dEndTime = dEndTime + lTime
            Do While DateTime.Now.Ticks \ 10000 < dEndTime And Not gblnCancel
                Application.DoEvents()
                System.Threading.Thread.Sleep(1)
            Loop
        End If
        WaitHP = gblnCancel
    End Function

    ''' <summary>
    ''' Runs szCommand in the MATLAB session. Returns "" or the error text MATLAB answered.
    ''' </summary>
    Public Function Matlab(ByVal szCommand As String) As String
        If IsNothing(mMatlab) Then Return "Matlab: " & cNotConnected
        Matlab = mMatlab.Execute(szCommand)
    End Function
End Module
