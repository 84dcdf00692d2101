Imports System.Threading

' Runs the program's forms on one UI thread, as the program does, and answers the modal dialogs they open.
Public Module Ui
    Private host As Control
    Private ReadOnly answers As New Dictionary(Of String, Action(Of Form))
    Private ReadOnly handled As New HashSet(Of Form)
    ' Type names (and message box texts) of the modal dialogs seen, in order.
    Public ReadOnly Shown As New List(Of String)

    Public Sub Run(work As Action)
        If host Is Nothing Then Start()
        Dim err As Exception = Nothing
        host.Invoke(New MethodInvoker(Sub()
                                          Try
                                              work()
                                          Catch ex As Exception
                                              err = ex
                                          End Try
                                      End Sub))
        If err IsNot Nothing Then Throw New Exception(err.ToString(), err)
    End Sub

    ' When a modal dialog of this type opens, reply does what a user would (sets DialogResult, types, clicks).
    Public Sub Answer(formType As String, reply As Action(Of Form))
        SyncLock answers
            answers(formType) = reply
        End SyncLock
    End Sub

    Public Sub Reset()
        SyncLock answers
            answers.Clear()
            Shown.Clear()
        End SyncLock
    End Sub

    Private Sub Start()
        Dim ready As New ManualResetEvent(False)
        Dim t As New Thread(Sub()
                                host = New Control()
                                host.CreateControl()
                                Dim timer As New Windows.Forms.Timer With {.Interval = 100}
                                AddHandler timer.Tick, AddressOf Tick
                                timer.Start()
                                ready.Set()
                                Do ' a new loop after the program's own Application.Exit (the licence gate's refusal)
                                    Application.Run()
                                Loop
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        ready.WaitOne()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse handled.Contains(f) Then Continue For
            Dim name = f.GetType().Name
            Dim reply As Action(Of Form) = Nothing
            SyncLock answers
                answers.TryGetValue(name, reply)
            End SyncLock
            If reply Is Nothing AndAlso name <> "MessageBoxForm" Then Continue For
            handled.Add(f)
            AddHandler f.FormClosed, Sub() handled.Remove(f) ' the same dialog shown again is answered again
            Shown.Add(name & ": " & MessageText(f))
            Dim act As MethodInvoker = Sub()
                                           Try
                                               If reply Is Nothing Then f.Close() Else reply(f)
                                           Catch ex As Exception
                                               Shown.Add("exception: " & If(ex.InnerException, ex).Message) ' a reply that fails (a click where a user can't click) is seen
                                           End Try
                                       End Sub
            ' A dialog shown by a worker thread of the program (the IMU import) is answered on its own thread.
            If f.InvokeRequired Then f.BeginInvoke(act) Else act()
        Next
    End Sub

    ' A message box's text (Mono keeps it in a private field) or a dialog's title.
    Private Function MessageText(f As Form) As String
        For Each fi In f.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            If fi.FieldType Is GetType(String) AndAlso fi.Name.Contains("text") Then Return CStr(fi.GetValue(f))
        Next
        Return f.Text
    End Function
End Module
