Option Explicit On

''' <summary>
''' Stand-in for the stimulation output device (an implant research interface, not to be had
''' here). It plays nothing: it takes the two loaded stimulus files, is busy for as long as the
''' loaded pulse train lasts, and writes one line per start to OutputDevice.log in the data
''' directory: time, left file, right file, number of pulses of each.
''' </summary>
Public Class OutputDevice

    ''' <summary>The device's time base: µs per tick.</summary>
    Public Const TimeBase As Double = 2.5

    Private mszFile(1) As String
    Private mlPulses(1) As Integer
    Private msDuration As Double
    Private mdtEnd As DateTime
    Private mblnLoaded As Boolean

    ''' <summary>
    ''' Loads the stimulus files (full paths) of the left and the right channel; each channel starts
    ''' lDelayL or lDelayR ticks late. Returns "" or an error text.
    ''' </summary>
    Public Function Load(ByVal szLeft As String, ByVal szRight As String, ByVal lDelayL As Integer, ByVal lDelayR As Integer) As String
        Dim szFile() As String = {szLeft, szRight}
        Dim lDelay() As Integer = {lDelayL, lDelayR}
        Dim szLines() As String
        Dim sTimeBase As Double
        Dim lCh As Integer

        msDuration = 0
        For lCh = 0 To 1
            Try
                szLines = System.IO.File.ReadAllLines(szFile(lCh))
            Catch ex As Exception
                mblnLoaded = False
                Return "Output device: " & ex.Message
            End Try
            ' first line "TIMEBASE x", then one line a pulse that starts with its time in ticks
            sTimeBase = Val(Mid(szLines(0), Len("TIMEBASE ") + 1))
            mlPulses(lCh) = UBound(szLines)
            mszFile(lCh) = System.IO.Path.GetFileName(szFile(lCh))
            If mlPulses(lCh) > 0 Then
                ' the train lasts until its last pulse: ticks times µs per tick, in ms
                msDuration = Math.Max(msDuration, (Val(Split(szLines(UBound(szLines)), " ")(0)) + lDelay(lCh)) * sTimeBase / 1000)
            End If
        Next
        mblnLoaded = True
        Load = ""
    End Function

    ''' <summary>
    ''' Starts both channels and writes the line of the log. Returns "" or an error text.
    ''' </summary>
    Public Function Start() As String
        If Not mblnLoaded Then Return "Output device: No stimulus loaded."
        mdtEnd = DateTime.Now.AddMilliseconds(msDuration)
        System.IO.File.AppendAllText(System.IO.Path.Combine(DataDirectory.GetDataDir(), "OutputDevice.log"), _
            DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & mszFile(0) & vbTab & mszFile(1) & vbTab & _
            TStr(mlPulses(0)) & vbTab & TStr(mlPulses(1)) & vbCrLf)
        Start = ""
    End Function

    ''' <summary>True while the started pulse train lasts.</summary>
    Public ReadOnly Property IsBusy() As Boolean
        Get
            IsBusy = DateTime.Now < mdtEnd
        End Get
    End Property
End Class
