Option Explicit On

''' <summary>
''' State of an output channel as the main window shows it: 0 idle, 1 a stimulus is being created,
''' osDismantling a stimulus is loaded for output.
''' </summary>
Public Enum fOutputStatus
    osIdle = 0
    osCreating = 1
    osDismantling = 2
End Enum

''' <summary>
''' The main window: item list, menu commands, status, progress and results.
''' </summary>
Public Class frmMain
    Inherits Form

    Friend lvItems As New ListView
    Private mStatus As New StatusStrip
    Private mlblStatus As New ToolStripStatusLabel

    Public Sub New()
        Text = My.Application.Info.AssemblyName
        Size = New Size(800, 500)
        lvItems.Dock = DockStyle.Fill
        mStatus.Items.Add(mlblStatus)
        Controls.Add(lvItems)
        Controls.Add(mStatus)
    End Sub

    ''' <summary>Shows the text in the status bar.</summary>
    Public Sub SetStatus(ByVal szText As String)
        mlblStatus.Text = szText
    End Sub

    ''' <summary>Shows the state of output channel lCh (0 left, 1 right).</summary>
    Public Sub SetOutputStatus(ByVal lCh As Integer, ByVal lStatus As fOutputStatus)
    End Sub

    ''' <summary>The progress bar, 0 to 100.</summary>
    Public Sub SetProgressbar(ByVal sPercent As Double)
    End Sub

    ''' <summary>The ";"-separated entries become the Results menu.</summary>
    Public Sub SetResultList(ByVal szList As String)
    End Sub

    ''' <summary>First item of the range that the running experiment works on.</summary>
    Public Function GetFirstItemOfExp() As Integer
        GetFirstItemOfExp = 0
    End Function

    ''' <summary>Last item of the range that the running experiment works on.</summary>
    Public Function GetLastItemOfExp() As Integer
        GetLastItemOfExp = FWintern.ItemList.ItemCount - 1
    End Function

    ''' <summary>The place of the response form: beside the main window.</summary>
    Friend Function GetExpRect() As Proc.RECT
        GetExpRect.Left = Left + Width
        GetExpRect.Top = Top
        GetExpRect.Width = 400
        GetExpRect.Height = Height
    End Function
End Class

''' <summary>
''' The data directories of the Data Directory menu.
''' </summary>
Module DataDirectory
    Public Sub AddDir(ByVal szName As String, ByVal szPath As String)
    End Sub

    ''' <summary>
    ''' The folder where the stimulus files are written and looked for: the checked entry of the
    ''' Data Directory menu, or the current directory before one is picked.
    ''' </summary>
    Public Function GetDataDir() As String
        GetDataDir = CurDir()
    End Function
End Module
