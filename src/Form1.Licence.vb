' Opens the help dialog with the latest update result, the installed version and the licence (none
' during the trial); OnUpdateAvailable stores that result and reveals the update button.
Partial Public Class Form1
    Public Sub ShowHelpForm()
        Dim licence As Licence = If(trial, Nothing, New LicenceService().GetLicenceInfo())
        Dim current As Version = Nothing
        ' When the installedVersion text cannot be parsed, the running assembly's version is shown
        ' instead.
        If Not Version.TryParse(installedVersion, current) Then current = Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Using help As New HelpForm(updateResult, current, licence, trialDaysRemaining)
            help.ShowDialog(Me)
        End Using
    End Sub

    Private Sub OnUpdateAvailable(sender As Object, e As EventArgs)
        updateResult = UpdateChecker.CompletedResult()
        UpdateAvailableRoundedButton.Visible = True
    End Sub
End Class
