Option Explicit On

''' <summary>
''' The start: creates the item list, loads the experiment, sets the defaults and shows the forms.
''' </summary>
Module Start

    Public Sub Main()
        Application.EnableVisualStyles()
        Init()
        Application.Run(frmMain)
    End Sub

    ''' <summary>
    ''' Everything the start does before the main window runs.
    ''' </summary>
    Public Sub Init()
        FWintern.ItemList = New clsItemList
        FWintern.ItemList.View = frmMain.lvItems
        Events.OnLoad()
        SetDefaults()
        Events.OnExpShow(INISettings.glExpType, frmMain.GetExpRect())
    End Sub

    ''' <summary>
    ''' The constants and variables get their defaults, and OnSet copies them into the globals.
    ''' </summary>
    Public Sub SetDefaults()
        Dim i As Integer

        For i = 0 To UBound(INISettings.gconstExp)
            INISettings.gconstExp(i).varValue = INISettings.gconstExp(i).varDefault
        Next
        For i = 0 To UBound(INISettings.gvarExp)
            INISettings.gvarExp(i).szValue = INISettings.gvarExp(i).szDefault
        Next
        EventsSettings.OnSet()
    End Sub

End Module
