' Downloads the product's version feed as JSON and keeps the entries whose Version parses and is
' above the running assembly's version, newest first. The result goes into a shared field that
' CompletedResult returns. StartBackgroundCheck runs the check without blocking the caller and
' raises UpdateAvailable on the owner control's thread when something newer exists; any failure is
' only logged. UpdateEligibility then decides, from a licence and the current UTC time, which of
' those versions may be downloaded, by comparing each release date with one cutoff date.
Imports System.IO
Imports Newtonsoft.Json

Public Class UpdateCheckResult
    Public Property UpdateAvailable As Boolean
    Public Property LatestVersion As VersionInfo
    Public Property NewerVersions As List(Of VersionInfo)
End Class

' One entry of the update feed (a JSON list of these).
Public Class VersionInfo
    Public Property Version As String
    Public Property VersionLabel As String
    Public Property ReleaseDate As Date
    Public Property ReleaseNotes As String
    Public Property DownloadUrl As String
End Class

' Which versions a licence may download: none for a trial (no licence) or NoUpgradeAllowed; a limited
' perpetual licence whose support has ended gets the versions released before its support expiry; others all.
Public Class UpdateEligibility
    ''' <summary>
    ''' A version is eligible when its ReleaseDate is at or before this date; at MinValue only an
    ''' entry whose ReleaseDate is itself MinValue passes, and at MaxValue every entry does.
    ''' </summary>
    Private _cutoff As Date = Date.MinValue

    Public Shared Function ForLicence(licence As Licence, nowUtc As DateTime) As UpdateEligibility
        Dim e As New UpdateEligibility()
        Dim d = licence?.data
        If d Is Nothing OrElse d.licenceType = LicenceType.Trial Then Return e
        If d.restrictions IsNot Nothing AndAlso d.restrictions.Any(Function(r) r.HasFlag(LicenceRestrictions.NoUpgradeAllowed)) Then Return e
        ' For example, a PerpetualLimited licence that expired at time X and is checked after X
        ' admits versions released up to and including X; one still in support, or any other
        ' non-trial type, gets MaxValue.
        e._cutoff = If(d.licenceType = LicenceType.PerpetualLimited AndAlso d.ExpiryUtc() <= nowUtc, d.ExpiryUtc(), Date.MaxValue)
        Return e
    End Function

    Public Function IsEligible(v As VersionInfo) As Boolean
        Return v IsNot Nothing AndAlso v.ReleaseDate <= _cutoff
    End Function

    Public Function NewestEligible(versions As List(Of VersionInfo)) As VersionInfo
        ' The first eligible entry is the newest only because GetResultAsync sorts the list newest
        ' first.
        Return versions?.FirstOrDefault(AddressOf IsEligible)
    End Function

    Public Function HasIneligible(versions As List(Of VersionInfo)) As Boolean
        Return versions IsNot Nothing AndAlso versions.Any(Function(v) Not IsEligible(v))
    End Function
End Class

' Reads the update feed <UpdateServer>/api/Product/<productId>/versions and keeps the versions newer than this one.
Public Class UpdateChecker
    Private Shared _completed As UpdateCheckResult
    Private ReadOnly _owner As Control
    Private ReadOnly _productId As Long

    Public Event UpdateAvailable(sender As Object, e As EventArgs)

    Public Sub New(owner As Control, productId As Long)
        _owner = owner
        _productId = productId
    End Sub

    Public Shared Function CompletedResult() As UpdateCheckResult
        Return _completed
    End Function

    Public Async Sub StartBackgroundCheck()
        Try
            Dim result = Await GetResultAsync()
            ' BeginInvoke moves the event onto the owner's UI thread, and it is skipped if the
            ' owner was disposed while the request ran.
            If result.UpdateAvailable AndAlso Not _owner.IsDisposed Then _owner.BeginInvoke(New MethodInvoker(Sub() RaiseEvent UpdateAvailable(Me, EventArgs.Empty)))
        Catch ex As Exception
            Logging.Logger.Warn(ex, "The update check failed")
        End Try
    End Sub

    Public Async Function GetResultAsync() As Task(Of UpdateCheckResult)
        Dim json As String
        Using s = Await HttpClientHelper.GetStreamWithRetryAsync($"{My.Settings.UpdateServer.TrimEnd("/"c)}/api/Product/{_productId}/versions"), reader As New StreamReader(s)
            json = Await reader.ReadToEndAsync()
        End Using
        Dim current = Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Dim v As Version = Nothing
        Dim newer = JsonConvert.DeserializeObject(Of List(Of VersionInfo))(json).
            Where(Function(x) Version.TryParse(x.Version, v) AndAlso v > current).
            OrderByDescending(Function(x) Version.Parse(x.Version)).ToList()
        ' The shared field is overwritten by every instance's check, so CompletedResult returns
        ' whichever check finished last.
        _completed = New UpdateCheckResult With {.UpdateAvailable = newer.Count > 0, .LatestVersion = newer.FirstOrDefault(), .NewerVersions = newer}
        Return _completed
    End Function
End Class
