Option Explicit On

''' <summary>
''' One result table.
''' </summary>
Public Class frmResult
    Inherits Form

    Public ResultList As clsItemList
    Public PostFix As String

    Public Sub Init()
        ResultList = New clsItemList
    End Sub

    Public Sub SetOptimalColWidth()
        ResultList.SetOptimalColWidth()
    End Sub
End Class

''' <summary>
''' Loads a loudness model (clsLoudSca) and converts the items' amplitudes and loudness values.
''' </summary>
Public Class frmLoadLoudnessModel
    Inherits Form

    Public ChListBoxPulseRem As New CheckedListBox
End Class
