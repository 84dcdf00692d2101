' Runs a modal download of a geoid zip. Download stores the source and the destination, and
' OnShown starts the asynchronous WebClient transfer to destDir plus ".zip". Progress events move
' the bar. The completion handler extracts the archive into destDir and sets the dialog result,
' which closes the dialog. Cancel either stops a running transfer, whose completion then reports
' Cancel, or closes the dialog directly.
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Net

' Downloads a geoid model zip and extracts it into destDir while showing progress.
' DialogResult: OK done, Cancel when cancelled or failed (the caller then falls back to the ellipsoid).
Public Class GeoidDownloader : Inherits Form
    Private ReadOnly bar As New ProgressBar With {.Dock = DockStyle.Top}
    Private ReadOnly status As New Label With {.Dock = DockStyle.Top, .Text = "Downloading geoid model..."}
    Private WithEvents client As WebClient
    Private srcUri As String, destDir As String

    Public Sub New()
        Text = "Geoid Download"
        ClientSize = New Size(380, 90)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        Dim cancel As New Button With {.Text = "Cancel", .Dock = DockStyle.Bottom}
        ' While a transfer runs, this only requests cancellation, and the completion handler then
        ' sets the result.
        AddHandler cancel.Click, Sub() If client IsNot Nothing AndAlso client.IsBusy Then client.CancelAsync() Else DialogResult = DialogResult.Cancel
        Controls.AddRange({cancel, bar, status})
    End Sub

    ' Sets what to fetch; the download starts when the dialog is shown.
    Public Sub Download(srcUri As String, destDir As String)
        Me.srcUri = srcUri
        Me.destDir = destDir
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        bar.Value = 0
        client = New WebClient()
        ' Download must have been called first, because the parent folder is taken from destDir.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(destDir)))
        client.DownloadFileAsync(New Uri(srcUri), destDir & ".zip")
    End Sub

    Private Sub client_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles client.DownloadProgressChanged
        bar.Value = e.ProgressPercentage
    End Sub

    Private Sub client_DownloadFileCompleted(sender As Object, e As AsyncCompletedEventArgs) Handles client.DownloadFileCompleted
        client.Dispose()
        ' With client cleared, a later Cancel click closes the dialog directly.
        client = Nothing
        Try
            If e.Cancelled Then
                DialogResult = DialogResult.Cancel
            Else
                If e.Error IsNot Nothing Then Throw e.Error
                ZipFile.ExtractToDirectory(destDir & ".zip", destDir)
                DialogResult = DialogResult.OK
            End If
        Catch ex As Exception
            MessageBox.Show("The geoid model could not be downloaded: " & ex.Message, "Geoid Download")
            DialogResult = DialogResult.Cancel
        End Try
        ' Any result other than OK removes the downloaded zip, so a later attempt starts fresh.
        If DialogResult <> DialogResult.OK Then File.Delete(destDir & ".zip")
    End Sub
End Class
