Option Explicit On

''' <summary>
''' Runs the tests' form work on one thread, as the program's own start does, and closes the
''' message boxes that a test reaches.
''' </summary>
Public Class Ui
    Private Shared ReadOnly mQueue As New BlockingCollection(Of Action)
    Private Shared mTimer As System.Windows.Forms.Timer
    Private Shared mblnStarted As Boolean

    ''' <summary>The texts of the message boxes closed since the last Reset.</summary>
    Public Shared Boxes As New List(Of String)
    ''' <summary>The button that closes the next message boxes (its caption).</summary>
    Public Shared szAnswer As String = "OK"
    ''' <summary>Runs on the form thread every few milliseconds while a test waits there.</summary>
    Public Shared Tick As Action

    Shared Sub New()
        Dim t As New Thread(AddressOf RunQueue)
        t.IsBackground = True
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
    End Sub

    Private Shared Sub RunQueue()
        ' an exception in an event handler fails the test instead of opening a dialog
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException)
        For Each a As Action In mQueue.GetConsumingEnumerable()
            a()
        Next
    End Sub

    ''' <summary>
    ''' Runs a on the form thread after the program's start, with fresh defaults, an empty item
    ''' list and a fresh temp folder as the data directory; disconnects after and throws what a
    ''' threw.
    ''' </summary>
    Public Shared Sub Run(ByVal a As Action)
        Dim ex As Exception = Nothing
        Dim szDir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Using done As New ManualResetEventSlim
            mQueue.Add(Sub()
                           Try
                               If Not mblnStarted Then
                                   mTimer = New System.Windows.Forms.Timer With {.Interval = 20}
                                   AddHandler mTimer.Tick, AddressOf OnTick
                                   mTimer.Start()
                                   Start.Init()
                                   My.MyProject.Forms.frmMain.Show()
                                   mblnStarted = True
                               End If
                               Reset()
                               IO.Directory.CreateDirectory(szDir)
                               ChDir(szDir)
                               a()
                           Catch e As Exception
                               ex = e
                           Finally
                               Tick = Nothing
                               If gblnOutputStable Then Output.Disconnect()
                               ChDir(IO.Path.GetTempPath())
                               If IO.Directory.Exists(szDir) Then IO.Directory.Delete(szDir, True)
                               done.Set()
                           End Try
                       End Sub)
            If Not done.Wait(120000) Then Throw New TimeoutException("The form thread did not finish the test.")
        End Using
        If Not IsNothing(ex) Then Throw New Exception(ex.ToString())
    End Sub

    ''' <summary>The defaults and flags of the start, an empty item list and no cancel.</summary>
    Private Shared Sub Reset()
        Boxes.Clear()
        szAnswer = "OK"
        gblnCancel = False
        INISettings.glExpType = 0
        EventsSettings.OnExpTypeChange(0)
        ReDim gfreqParL(11)
        ReDim gfreqParR(11)
        Start.SetDefaults()
        ItemList.Clear()
    End Sub

    Private Shared Sub OnTick(ByVal sender As Object, ByVal e As EventArgs)
        For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
            If frm.GetType().Name = "MessageBoxForm" And frm.Visible Then
                Dim fi = frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Dim btns = CType(frm.GetType().GetField("buttons", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm), Button())
                Dim btn As Button = btns.FirstOrDefault(Function(b) Not IsNothing(b) AndAlso b.Text.Replace("&", "") = szAnswer)
                If IsNothing(btn) Then btn = btns.First(Function(b) Not IsNothing(b))
                Boxes.Add(CStr(fi.GetValue(frm)))
                btn.PerformClick()
                Exit Sub
            End If
        Next
        If Not IsNothing(Tick) Then Tick()
    End Sub
End Class
