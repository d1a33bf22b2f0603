Option Explicit On

''' <summary>
''' Stand-in for MATLAB's automation server ("Matlab.Application", reached by CreateObject). Only
''' Execute, which runs the functions this program calls: AppendPulseRemPulseTrain, PlotStaircase
''' and PlotStaircaseDA. Any other command gets MATLAB's kind of error text.
''' </summary>
<System.Runtime.InteropServices.ProgId("Matlab.Application")> _
Public Class MatlabApplication

    ''' <summary>
    ''' Runs "Name(arg,arg,...)": numbers, matrix literals like [1 2;3 4] and quoted texts.
    ''' Returns what MATLAB's command window would show: "", the answer or an error text.
    ''' </summary>
    Public Function Execute(ByVal szCommand As String) As String
        Dim lOpen As Integer = InStr(szCommand, "(")
        Dim szName As String = Trim(szCommand)
        Dim varArgs As List(Of Object) = Nothing

        Try
            If lOpen > 0 Then
                szName = Trim(Left(szCommand, lOpen - 1))
                varArgs = ParseArgs(Mid(szCommand, lOpen + 1, InStrRev(szCommand, ")") - lOpen - 1))
            End If
            Select Case szName
                Case "AppendPulseRemPulseTrain"
                    Execute = AppendPulseRemPulseTrain(varArgs.Select(Function(v) CDbl(v)).ToArray())
                Case "PlotStaircase", "PlotStaircaseDA"
                    Execute = PlotStaircase(varArgs(0), varArgs(1), varArgs(2), varArgs(3), varArgs(4), varArgs(5))
                Case Else
                    Execute = "??? Undefined function or variable '" & szName & "'."
            End Select
        Catch ex As Exception
            Execute = "??? Error using ==> " & szName & vbLf & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The arguments: a number as Double, a matrix as a list of rows, a quoted text as String.
    ''' </summary>
    Private Function ParseArgs(ByVal szArgs As String) As List(Of Object)
        Dim varArgs As New List(Of Object)
        Dim lDepth As Integer
        Dim blnQuote As Boolean
        Dim lStart As Integer = 1
        Dim i As Integer
        Dim szArg As String

        For i = 1 To Len(szArgs) + 1
            If i <= Len(szArgs) Then
                Select Case Mid(szArgs, i, 1)
                    Case "'" : blnQuote = Not blnQuote
                    Case "[" : If Not blnQuote Then lDepth += 1
                    Case "]" : If Not blnQuote Then lDepth -= 1
                End Select
            End If
            If i > Len(szArgs) OrElse (Mid(szArgs, i, 1) = "," And lDepth = 0 And Not blnQuote) Then
                szArg = Trim(Mid(szArgs, lStart, i - lStart))
                If Left(szArg, 1) = "'" Then
                    varArgs.Add(Replace(Mid(szArg, 2, Len(szArg) - 2), "''", "'"))
                ElseIf Left(szArg, 1) = "[" Then
                    Dim sRows As New List(Of Double())
                    For Each szRow As String In Split(Replace(Replace(szArg, "[", ""), "]", ""), ";")
                        If Len(Trim(szRow)) > 0 Then sRows.Add(Split(Trim(szRow), " ").Where(Function(s) Len(s) > 0).Select(Function(s) Val(s)).ToArray())
                    Next
                    varArgs.Add(sRows)
                Else
                    varArgs.Add(Val(szArg))
                End If
                lStart = i + 1
            End If
        Next
        ParseArgs = varArgs
    End Function

    ''' <summary>
    ''' AppendPulseRemPulseTrain(amplitude, electrode, range, phase duration, number of pulses,
    ''' pulse period, ITD, offset, percentage of removed pulses): pulse i at offset + ITD + i *
    ''' period (ticks); the percentage of the pulses removed at random, the first and the last
    ''' always kept. Answers one line a pulse: time electrode amplitude range phaseduration.
    ''' </summary>
    Private Function AppendPulseRemPulseTrain(ByVal sArg() As Double) As String
        Dim lN As Integer = sArg(4)
        Dim blnKeep(lN - 1) As Boolean
        Dim lRemove As Integer = Math.Min(Math.Round(lN * sArg(8) / 100), Math.Max(lN - 2, 0))
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer

        For i = 0 To lN - 1
            blnKeep(i) = True
        Next
        Do While lRemove > 0
            i = 1 + Int(Rnd() * (lN - 2))
            If blnKeep(i) Then
                blnKeep(i) = False
                lRemove -= 1
            End If
        Loop
        For i = 0 To lN - 1
            If blnKeep(i) Then sb.Append(TStr(sArg(7) + sArg(6) + i * sArg(5)) & " " & TStr(sArg(1)) & " " & _
                TStr(sArg(0)) & " " & TStr(sArg(2)) & " " & TStr(sArg(3)) & vbLf)
        Next
        AppendPulseRemPulseTrain = sb.ToString()
    End Function

    ''' <summary>
    ''' PlotStaircase(values, responses, turnarounds, N, title, y label): each trial's value (one
    ''' column a line), its response (filled marker 1, open marker 0), the turnarounds (rings) and
    ''' the mean of the last N turnarounds (dashed), drawn into "title.png" in the data directory.
    ''' </summary>
    Private Function PlotStaircase(ByVal sVal As List(Of Double()), ByVal sResp As List(Of Double()), _
            ByVal sTurn As List(Of Double()), ByVal sN As Double, ByVal szTitle As String, ByVal szYLabel As String) As String
        Dim clr() As Color = {Color.Blue, Color.Red}
        Dim sAll As List(Of Double) = sVal.Concat(sTurn).SelectMany(Function(r) r).ToList()
        Dim sPad As Double = (sAll.Max() - sAll.Min()) / 10 + 1
        Dim sMin As Double = sAll.Min() - sPad
        Dim sMax As Double = sAll.Max() + sPad
        Dim lTrials As Integer = sVal.Count
        Dim X = Function(lTrial As Integer) CSng(60 + (lTrial + 0.5) * 560 / lTrials)
        Dim Y = Function(v As Double) CSng(40 + (sMax - v) / (sMax - sMin) * 400)
        Dim lNext As Integer
        Dim lLast As Integer
        Dim lCol As Integer
        Dim i As Integer

        Using bmp As New Bitmap(640, 480), g As Graphics = Graphics.FromImage(bmp), fnt As New Font(FontFamily.GenericSansSerif, 9)
            g.Clear(Color.White)
            g.DrawRectangle(Pens.Black, 60, 40, 560, 400)
            g.DrawString(szTitle, fnt, Brushes.Black, 60, 10)
            g.DrawString(szYLabel & "  (" & TStr(Math.Round(sMin, 2)) & " .. " & TStr(Math.Round(sMax, 2)) & ")", fnt, Brushes.Black, 60, 25)
            g.DrawString("Trial 1 .. " & TStr(lTrials) & "   filled: response 1, open: response 0, ring: turnaround", fnt, Brushes.Black, 60, 448)
            For lCol = 0 To sVal(0).Length - 1
                Using pen As New Pen(clr(lCol Mod 2)), brush As New SolidBrush(clr(lCol Mod 2)), penMean As New Pen(clr(lCol Mod 2))
                    For i = 0 To lTrials - 1
                        If i > 0 Then g.DrawLine(pen, X(i - 1), Y(sVal(i - 1)(lCol)), X(i), Y(sVal(i)(lCol)))
                        If i < sResp.Count AndAlso sResp(i)(0) = 1 Then
                            g.FillEllipse(brush, X(i) - 4, Y(sVal(i)(lCol)) - 4, 8, 8)
                        Else
                            g.DrawEllipse(pen, X(i) - 4, Y(sVal(i)(lCol)) - 4, 8, 8)
                        End If
                    Next
                    ' each turnaround at the next trial that has its values
                    lNext = 0
                    For Each sT As Double() In sTurn
                        For i = lNext To lTrials - 1
                            If sVal(i).SequenceEqual(sT) Then
                                g.DrawEllipse(Pens.Black, X(i) - 8, Y(sT(lCol)) - 8, 16, 16)
                                lNext = i + 1
                                Exit For
                            End If
                        Next
                    Next
                    If sTurn.Count > 0 Then
                        lLast = Math.Min(CInt(sN), sTurn.Count)
                        Dim sMean As Double = sTurn.Skip(sTurn.Count - lLast).Average(Function(r) r(lCol))
                        penMean.DashStyle = Drawing2D.DashStyle.Dash
                        g.DrawLine(penMean, 60, Y(sMean), 620, Y(sMean))
                        g.DrawString("mean of last " & TStr(lLast) & ": " & TStr(Math.Round(sMean, 2)), fnt, brush, 480, Y(sMean) - 15)
                    End If
                End Using
            Next
            bmp.Save(System.IO.Path.Combine(DataDirectory.GetDataDir(), _
                System.Text.RegularExpressions.Regex.Replace(szTitle, "[^A-Za-z0-9]+", "_") & ".png"), _
                System.Drawing.Imaging.ImageFormat.Png)
        End Using
        PlotStaircase = ""
    End Function
End Class
