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
''' Stimulus files and the output device.
''' </summary>
Module Output
    Public gstLeft As STIMULUS
    Public gstRight As STIMULUS

    Public Function NewStimulus(ByRef stim As STIMULUS) As String
        NewStimulus = ""
    End Function

    Public Function MatlabStimulus(ByVal szFunction As String, ByVal stimEl As clsSTIMULUS, ByVal ParamArray varArgs() As Object) As String
        MatlabStimulus = ""
    End Function

    Public Function AssembleStimulus(ByVal blnShow As Boolean) As String
        AssembleStimulus = ""
    End Function

    Public Function CloseStimulus() As String
        CloseStimulus = ""
    End Function

    Public Function CheckStimulationFile(ByVal szName As String) As Boolean
        CheckStimulationFile = False
    End Function

    Public Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String, ByVal lA As Integer, ByVal lB As Integer) As String
        LoadStimulationFile = ""
    End Function

    Public Function StartStimulation() As String
        StartStimulation = ""
    End Function

    Public Function WaitForReady(ByVal lTimeout As Integer, ByVal lFlags As Integer) As String
        WaitForReady = ""
    End Function

    Public Function WaitHP(ByRef dEndTime As Decimal, ByVal lTime As Integer) As Boolean
        WaitHP = gblnCancel
    End Function

    Public Sub Connect()
    End Sub

    Public Sub Disconnect()
    End Sub

    Public Function Matlab(ByVal szCommand As String) As String
        Matlab = ""
    End Function
End Module
