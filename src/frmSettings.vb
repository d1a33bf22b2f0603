Option Explicit On

''' <summary>
''' The settings dialog: experiment type, constants, variables, signal settings and electrodes.
''' </summary>
Public Class frmSettings
    Inherits Form

    Public Delegate Sub SettingsCallback()
    Public Delegate Sub ExpTypeCallback(ByVal lType As Integer)

    Private mOnSet As SettingsCallback
    Private mOnLoad As SettingsCallback
    Private mOnChange As SettingsCallback
    Private mOnExpType As ExpTypeCallback

    Public Sub SetOnSetCallback(ByVal cb As SettingsCallback)
        mOnSet = cb
    End Sub

    Public Sub SetOnLoadCallback(ByVal cb As SettingsCallback)
        mOnLoad = cb
    End Sub

    Public Sub SetOnChangeCallback(ByVal cb As SettingsCallback)
        mOnChange = cb
    End Sub

    Public Sub SetOnExpTypeCallback(ByVal cb As ExpTypeCallback)
        mOnExpType = cb
    End Sub

    ''' <summary>Shows gconstExp's current values and flags again.</summary>
    Public Sub UpdateConstants()
    End Sub
End Class
