Imports System.IO
Imports System.IO.Compression
Imports System.Reflection

' The licence gate at start, activation, the update check and the Help Centre, from the program's start against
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
        Restore()
        File.Delete(Path.Combine(LicenceService.Folder, "deactivated.dat"))
        File.Delete(Path.Combine(svc.Data, "updates", "0.json"))
        My.Settings.UpdateServer = svc.Url
        Ui.Run(Sub() f?.Dispose())
    End Sub

    ' Puts the trial state back as soon as the gate has read it (other test runs may share the first-run file).
    Private Sub Restore()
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

    ' The trial's first run daysAgo, and launches recorded in tr.dat.
    Private Sub Trial(daysAgo As Integer, launches As Integer)
        Priv("WriteTimeFile").Invoke(Nothing, {timeFile, DateTime.UtcNow.AddDays(-daysAgo)})
        File.WriteAllLines(trDat, Enumerable.Repeat("1", launches))
    End Sub

    ' The program started afresh (a new Form1 runs Form1_Load and its licence gate; a refusal closes it in Load).
    Private Sub Start()
        Ui.Run(Sub()
                   With My.MyProject.Forms ' the dialogs' default instances afresh too
                       .Activation = Nothing : .TrialExpired = Nothing : .LicenceExpired = Nothing
                   End With
                   f = New Form1()
                   Try
                       f.Show()
                   Catch ex As ObjectDisposedException When f.IsDisposed
                   End Try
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
        Clickable(c)
        c.BeginInvoke(Sub() Ppk.Click(c))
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
                                    Ppk.Click(Find(Of Button)(a, "Activate"))
                                    errors.Add(a.Controls(0).Controls.OfType(Of Label)().Last().Text)
                                    Ppk.Click(Find(Of Button)(a, "Cancel"))
                                End Sub)
        Return errors
    End Function

    <Theory>
    <InlineData("TrialExpired", 15, 0)>
    <InlineData("LicenceExpired", 0, 351)>
    <InlineData("DeactivationForm", 0, 0)>
    Public Sub GateStopsTheProgramWhenTheTrialIsOverOrTheLicenceTransferred(dialog As String, daysAgo As Integer, launches As Integer)
        Trial(daysAgo, launches)
        If dialog = "DeactivationForm" Then File.WriteAllText(Path.Combine(LicenceService.Folder, "deactivated.dat"), "")
        Dim errors = AnswerActivation()
        ' The user tries a made-up trial extension code, then to activate (refused by the licence server), then exits.
        Ui.Answer(dialog, Sub(d) d.BeginInvoke(Sub()
                                                  Restore()
                                                  Dim extend = Find(Of Button)(d, "Extend Trial")
                                                  If extend IsNot Nothing Then
                                                      Find(Of TextBox)(d).Text = "AB12-CD34"
                                                      Ppk.Click(extend)
                                                      errors.Add(d.Controls(0).Controls.OfType(Of Label)().Last().Text)
                                                  End If
                                                  Ppk.Click(Find(Of Button)(d, "Activate..."))
                                                  Ppk.Click(Find(Of Button)(d, "Exit"))
                                              End Sub))
        Start()
        Assert.Equal({dialog, "Activation"}, Ui.Shown.Select(Function(s) s.Split(":"c)(0)))
        Assert.Equal(If(dialog = "TrialExpired", {"The trial extension code is not valid.", Refused}, {Refused}), errors)
        Ui.Run(Sub() Assert.True(f.IsDisposed OrElse Not f.Visible))
        Assert.False(File.Exists(Path.Combine(LicenceService.Folder, "licence.dat")))
    End Sub

    <Fact>
    Public Sub ActivationRefusedByTheLicenceServerKeepsTheTrial()
        Trial(0, 0)
        Dim errors = AnswerActivation()
        Start()
        Ui.Run(Sub() Click(f.ActivationLabel))
        WaitFor(Function() errors.Count > 0)
        Assert.Equal({Refused}, errors)
        Ui.Run(Sub()
                   Assert.True(f.trial)
                   Assert.Matches("Version \d+\.\d+\.\d+ \(Trial 14 days remaining\)$", f.Text)
                   Assert.Equal("Activate Software", f.ActivationLabel.Text)
               End Sub)
        Assert.False(File.Exists(Path.Combine(LicenceService.Folder, "licence.dat")))
    End Sub

    <Fact>
    Public Sub UpdateEligibilityFollowsTheLicence()
        Dim now = DateTime.UtcNow
        Dim versions = {New VersionInfo With {.Version = "3.2.0", .ReleaseDate = now.AddDays(-5)}, New VersionInfo With {.Version = "3.1.0", .ReleaseDate = now.AddDays(-60)}}.ToList()
        Dim eligible = Function(type As LicenceType, expiryDays As Integer?, r As LicenceRestrictions)
                           Dim l As New Licence With {.data = New LicenceData With {.serialNumber = "S1", .licenceType = type, .restrictions = {r},
                               .expiryDate = If(expiryDays.HasValue, now.AddDays(expiryDays.Value).ToString("yyyy-MM-ddTHH:mm:ss.fffZ"), "")}}
                           Dim e = UpdateEligibility.ForLicence(If(type = 0, Nothing, l), now)
                           Return String.Join(",", versions.Where(AddressOf e.IsEligible).Select(Function(v) v.Version)) & "|" & e.NewestEligible(versions)?.Version & "|" & e.HasIneligible(versions)
                       End Function
        Assert.Equal("||True", eligible(0, Nothing, 0)) ' trial: no licence file
        Assert.Equal("||True", eligible(LicenceType.Trial, 10, 0))
        Assert.Equal("3.2.0,3.1.0|3.2.0|False", eligible(LicenceType.Perpetual, Nothing, 0))
        Assert.Equal("3.2.0,3.1.0|3.2.0|False", eligible(LicenceType.PerpetualLimited, 30, 0)) ' within its 12 months of support
        Assert.Equal("3.1.0|3.1.0|True", eligible(LicenceType.PerpetualLimited, -30, 0)) ' support ended 30 days ago
        Assert.Equal("||True", eligible(LicenceType.Perpetual, Nothing, LicenceRestrictions.NoUpgradeAllowed))
    End Sub

    Private Sub Feed()
        Directory.CreateDirectory(Path.Combine(svc.Data, "updates"))
        File.WriteAllText(Path.Combine(svc.Data, "updates", "0.json"), "[{""Version"":""1.0.0"",""VersionLabel"":""1.0"",""ReleaseDate"":""2024-01-01""}," &
            "{""Version"":""99.0.0"",""VersionLabel"":""99.0"",""ReleaseDate"":""2026-06-01"",""ReleaseNotes"":""Old notes""}," &
            "{""Version"":""99.1.0"",""VersionLabel"":""99.1 beta"",""ReleaseDate"":""2026-07-01"",""ReleaseNotes"":""Faster fixes\nNew geoids""}]")
    End Sub

    ' The Help Centre (modal) that clicking button opens.
    Private Function OpenHelp(button As Control) As Form
        Dim help As Form = Nothing
        Ui.Answer("HelpForm", Sub(h) help = h)
        Ui.Run(Sub() Click(button))
        WaitFor(Function() help IsNot Nothing)
        Return help
    End Function

    <Fact>
    Public Sub UpdateCheckAtStartShowsTheUpdateButtonAndTheReleaseNotes()
        Trial(0, 0)
        Feed()
        Start()
        WaitFor(Function() f.UpdateAvailableRoundedButton.Visible)
        Ui.Run(Sub() Assert.Equal({"99.1.0", "99.0.0"}, f.updateResult.NewerVersions.Select(Function(v) v.Version)))
        Dim help = OpenHelp(f.UpdateAvailableRoundedButton)
        Ui.Run(Sub()
                   Dim notes = Find(Of RichTextBox)(help).Text
                   Assert.Contains("Version 99.1 beta", notes)
                   Assert.Contains("Faster fixes", notes)
                   Assert.Contains("Old notes", notes)
                   Assert.DoesNotContain("Version 1.0", notes)
                   ' A trial may not download them: no download button, the upgrade offer instead.
                   Assert.Null(Find(Of Button)(help, "Download Update v99.1.0"))
                   Assert.NotNull(Find(Of Button)(help, "Upgrade Licence"))
                   help.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub HelpCentreChecksAgainAndExportsTheLogAsZip()
        Trial(0, 0)
        My.Settings.UpdateServer = svc.Url & "/none"
        Start()
        Dim help = OpenHelp(f.HelpCentreButton)
        WaitFor(Function() Find(Of Button)(help, "Check Again") IsNot Nothing)
        Feed()
        My.Settings.UpdateServer = svc.Url
        Ui.Run(Sub() Click(Find(Of Button)(help, "Check Again")))
        WaitFor(Function() If(Find(Of RichTextBox)(help)?.Text, "").Contains("Faster fixes"))

        Dim zip = Path.Combine(Path.GetTempPath(), $"log-{Guid.NewGuid():N}.zip")
        Ui.Answer("DialogForm", Sub(d)
                                    Dim fd = d.GetType().GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(d)
                                    Dim field = Function(n As String) GetType(FileDialog).GetField(n, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(fd)
                                    Dim view = field("mwfFileView") ' in the zip's folder (the dialog's remembered one may be gone)
                                    view.GetType().GetMethod("ChangeDirectory", {GetType(Object), GetType(String)}).Invoke(view, {Nothing, Path.GetDirectoryName(zip)})
                                    CType(field("fileNameComboBox"), ComboBox).Text = zip
                                    Click(CType(field("openSaveButton"), Button))
                                End Sub)
        Ui.Run(Sub() Click(Find(Of Button)(help, "Save Log…")))
        Try
            WaitFor(Function() Ui.Shown.Any(Function(s) s.Contains("Log file saved to")))
            Using z = ZipFile.OpenRead(zip), r As New StreamReader(z.Entries.Single(Function(e) e.FullName = "logfile.txt").Open())
                Dim text = r.ReadToEnd()
                Assert.Contains("|INFO|Software is installed in: " & Application.StartupPath, text)
                Assert.StartsWith(text, File.ReadAllText(Path.Combine(Application.StartupPath, "logfile.txt")))
            End Using
        Finally
            File.Delete(zip)
            Ui.Run(Sub() help.Close())
        End Try
    End Sub
End Class
