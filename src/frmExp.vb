Option Explicit On

''' <summary>
''' The response form: what the subject sees and answers with.
''' </summary>
Public Class frmExp
    Inherits Form

    Public Enum EXPFLAGS
        efNone = 0
    End Enum

    Public Function Init(ByVal lMode As Integer, ByVal lAFC As Integer, ByVal lIFC As Integer, ByVal lFlags As EXPFLAGS) As String
        Init = ""
    End Function

    Public Sub SetResponseNames(ByVal szNames() As String, ByVal a As Object, ByVal b As Object, ByVal c As Object)
    End Sub

    Public Sub SetResponseButtons(ByVal lBtns() As Integer, ByVal a As Integer, ByVal b As Integer)
    End Sub

    Public Sub SetResponseKeys(ByVal lKeys() As Integer, ByVal lResumeKey As Integer, ByVal lRepeatKey As Integer)
    End Sub

    Public Sub SetRequestText(ByVal szText As String, ByVal clr As Color)
    End Sub

    Public Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
    End Sub

    Public Sub SetProgress(ByVal lValue As Integer, ByVal szText As String)
    End Sub

    Public Sub ShowBlankScreen(ByVal blnOnTop As Boolean)
    End Sub

    Public Sub ShowStartScreen()
    End Sub

    Public Sub DisableResponse()
    End Sub

    Public Sub EnableResponse(ByVal blnResponses As Boolean)
    End Sub

    Public Sub GetResponse(ByRef lResponse As Integer)
    End Sub

    Public Sub ShowStimScreen(ByVal lInterval As Integer, ByVal lFlags As Integer)
    End Sub

    Public Sub ShowNextScreen(ByVal szText As String, ByVal clr As Color)
    End Sub
End Class
