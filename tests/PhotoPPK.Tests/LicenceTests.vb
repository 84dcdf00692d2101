Imports System.IO
Imports System.IO.Compression
Imports System.Reflection

' Issue 6: the licence gate at start, activation, the update check and the Help Centre, from the program's start against
' the stand-in (its licence server refuses every key). The machine's trial state (TimeChecker's first-run file, tr.dat) is
' put back after each test.
Public Class LicenceTests
    Implements IClassFixture(Of StandInService), IDisposable
    Private Const Refused = "The licence key was not recognised by the licence server."
    Private ReadOnly svc As StandInService
    Private ReadOnly timeFile As String = CStr(Priv("GetTimeFilePath").Invoke(Nothing, Nothing))
    Private ReadOnly trDat As String = Path.Combine(Application.StartupPath, "tr.dat")
    Private ReadOnly kept As New Dictionary(Of String, Tuple(Of Byte(), Date))
    Private f As Form1

    Public Sub New(svc As StandInService)
        Me.svc = svc
        For Each p In {timeFile, trDat}
            kept(p) = If(File.Exists(p), Tuple.Create(File.ReadAllBytes(p), File.GetLastWriteTimeUtc(p)), Nothing)
        Next
        Ui.Reset()
        GetType(UpdateChecker).GetField("_completed", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ui.Run(Sub() f?.Dispose())
        File.Delete(Path.Combine(LicenceService.Folder, "deactivated.dat"))
        File.Delete(Path.Combine(svc.Data, "updates", "0.json"))
        My.Settings.UpdateServer = svc.Url
        For Each k In kept
            File.Delete(k.Key)
            If k.Value Is Nothing Then Continue For
            File.WriteAllBytes(k.Key, k.Value.Item1)
            File.SetLastWriteTimeUtc(k.Key, k.Value.Item2)
            File.SetLastAccessTimeUtc(k.Key, k.Value.Item2)
        Next
    End Sub

    Private Shared Function Priv(name As String) As MethodInfo
        Return GetType(TimeChecker).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static)
    End Function

    ' The program started afresh (a new Form1 runs Form1_Load and its licence gate).
    Private Sub Start()
        Ui.Run(Sub()
                   f = New Form1()
                   f.Show()
               End Sub)
    End Sub

    Private Shared Function Find(Of T As Control)(root As Control, Optional text As String = Nothing) As T
        For Each c As Control In root.Controls
            If TypeOf c Is T AndAlso (text Is Nothing OrElse c.Text = text) Then Return CType(c, T)
            Dim hit = Find(Of T)(c, text)
            If hit IsNot Nothing Then Return hit
        Next
        Return Nothing
    End Function

    ' Raises c's Click after the current UI work returns (the click may open a modal dialog).
    Private Shared Sub Click(c As Control)
        c.BeginInvoke(Sub() GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {EventArgs.Empty}))
    End Sub

    Private Shared Sub WaitFor(cond As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim ok = False, limit = Date.Now.AddSeconds(seconds)
        Do
            Ui.Run(Sub() ok = cond())
            If ok Then Return
            Threading.Thread.Sleep(200)
        Loop While Date.Now < limit
        Throw New TimeoutException(String.Join(" | ", Ui.Shown))
    End Sub

    ' The user types a key in the activation dialog and presses Activate; the refusal shown is kept; then Cancel.
    Private Function AnswerActivation() As List(Of String)
        Dim errors As New List(Of String)
        Ui.Answer("Activation", Sub(a)
                                    Find(Of TextBox)(a).Text = "ABCD-EFGH-IJKL-MNOP"
                                    Find(Of Button)(a, "Activate").PerformClick()
                                    errors.Add(a.Controls(0).Controls.OfType(Of Label)().Last().Text)
                                    Find(Of Button)(a, "Cancel").PerformClick()
                                End Sub)
        Return errors
    End Function

    <Theory>
    <InlineData("TrialExpired", 15, 0)>
    <InlineData("LicenceExpired", 0, 351)>
    <InlineData("DeactivationForm", 0, 0)>
    Public Sub GateStopsTheProgramWhenTheTrialIsOverOrTheLicenceTransferred(dialog As String, daysAgo As Integer, launches As Integer)
        Priv("WriteTimeFile").Invoke(Nothing, {timeFile, DateTime.UtcNow.AddDays(-daysAgo)})
        File.WriteAllLines(trDat, Enumerable.Repeat("1", launches))
        If dialog = "DeactivationForm" Then File.WriteAllText(Path.Combine(LicenceService.Folder, "deactivated.dat"), "")
        Dim errors = AnswerActivation()
        ' The user tries to activate (refused by the licence server), then exits.
        Ui.Answer(dialog, Sub(d) d.BeginInvoke(Sub()
                                                  Find(Of Button)(d, "Activate...").PerformClick()
                                                  Find(Of Button)(d, "Exit").PerformClick()
                                              End Sub))
        Start()
        Assert.Equal({dialog, "Activation"}, Ui.Shown.Select(Function(s) s.Split(":"c)(0)))
        Assert.Equal({Refused}, errors)
        Ui.Run(Sub() Assert.True(f.IsDisposed OrElse Not f.Visible))
        Assert.False(File.Exists(Path.Combine(LicenceService.Folder, "licence.dat")))
    End Sub
End Class
