' Keeps the local licence in step with the licence server. Activate posts the key, stores the
' reply as licence.dat and keeps it only if it reads back. Deactivate posts the serial, archives
' and removes the licence, and writes the marker. IsLicenceValid checks the stored licence
' locally, then asks the server. Every server call goes through Post with this machine's id, the
' same id ReadLicence decrypts with.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports RestSharp

' Licence state beside the executable (like tr.dat): licence.dat is the licence the server issued, encrypted
' for this machine ("<IV>:<cipher>", see CryptoHelper); licence.old keeps it after a transfer; deactivated.dat
' marks a transferred install. No licence.dat (or an unreadable one) means trial.
Public Class LicenceService
    ''' <summary>
    ''' Shared and writable, so every instance uses the same folder; changing it moves where all
    ''' licence files are looked for.
    ''' </summary>
    Public Shared Folder As String = Application.StartupPath

    Private Shared Function FilePath(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    Public Shared Function MachineId() As String
        ' Depends only on the machine name, so renaming the computer changes the id sent to the
        ' server and the key used to decrypt.
        Return ToOneWayHex(ComputeHash(HashAlgorithmName.SHA256, Encoding.UTF8.GetBytes(Environment.MachineName)))
    End Function

    Public Function IsDeactivated() As Boolean
        Return File.Exists(FilePath("deactivated.dat"))
    End Function

    Public Function IsTrial() As Boolean
        Dim l = GetLicenceInfo()
        ' A missing or unreadable licence also counts as trial.
        Return l Is Nothing OrElse l.data.licenceType = LicenceType.Trial
    End Function

    Public Function GetLicenceInfo() As Licence
        Return ReadLicence("licence.dat")
    End Function

    Public Function GetArchivedLicenceInfo() As Licence
        Return ReadLicence("licence.old")
    End Function

    Private Function ReadLicence(name As String) As Licence
        If Not File.Exists(FilePath(name)) Then Return Nothing
        Try
            Dim l = JsonConvert.DeserializeObject(Of Licence)(CryptoHelper.DecryptString(File.ReadAllText(FilePath(name)).Trim(), MachineId()))
            ' Valid JSON without data still yields Nothing, so any licence returned has data set.
            If l?.data IsNot Nothing Then Return l
        Catch ex As Exception
            Logging.Logger.Warn(ex, $"The licence file {name} could not be read")
        End Try
        Return Nothing
    End Function

    Public Function IsLicenceValid(l As Licence) As OperationResult(Of LicenceRestrictions())
        If l?.data Is Nothing OrElse String.IsNullOrWhiteSpace(l.data.serialNumber) Then
            Return OperationResult(Of LicenceRestrictions()).Failure("The licence on this computer is not valid. Please activate the software.")
        End If
        ' Both perpetual types skip the date check; for other types a missing date never expires,
        ' while an unreadable one fails.
        If l.data.licenceType <> LicenceType.Perpetual AndAlso l.data.licenceType <> LicenceType.PerpetualLimited AndAlso l.data.ExpiryUtc() <= DateTime.UtcNow Then
            Return OperationResult(Of LicenceRestrictions()).Failure("Your licence has expired.")
        End If
        ' The local checks run first, so an expired licence fails without a server call.
        Dim check = Post("validate", l.data.serialNumber)
        If Not check.IsSuccess Then Return OperationResult(Of LicenceRestrictions()).Failure(check.ErrorMessage)
        ' Missing restrictions become an empty array, so callers need no null check.
        Return OperationResult(Of LicenceRestrictions()).Success(If(l.data.restrictions, New LicenceRestrictions() {}))
    End Function

    Public Function Activate(key As String) As OperationResult
        If String.IsNullOrWhiteSpace(key) Then Return OperationResult.Failure("Please enter your licence key.")
        Dim issued = Post("activate", key.Trim())
        If Not issued.IsSuccess Then Return OperationResult.Failure(issued.ErrorMessage)
        ' The reply is written as received; the read-back below confirms that it decrypts for this
        ' machine.
        File.WriteAllText(FilePath("licence.dat"), issued.Data)
        If GetLicenceInfo() Is Nothing Then
            File.Delete(FilePath("licence.dat"))
            Return OperationResult.Failure("The licence sent by the licence server could not be read.")
        End If
        ' The deactivated marker is removed only once a readable licence is in place.
        File.Delete(FilePath("deactivated.dat"))
        Logging.Logger.Info("Software activated")
        Return OperationResult.Success()
    End Function

    ' Online deactivation (licence transfer): the server frees the serial, this install is marked deactivated.
    Public Function Deactivate() As OperationResult
        Dim l = GetLicenceInfo()
        If l Is Nothing Then Return OperationResult.Failure("There is no licence on this computer to transfer.")
        Dim freed = Post("deactivate", l.data.serialNumber)
        If Not freed.IsSuccess Then Return OperationResult.Failure(freed.ErrorMessage)
        ' The licence is archived before it is deleted and the marker is written last, so a
        ' failure midway still leaves a copy of the licence.
        File.Copy(FilePath("licence.dat"), FilePath("licence.old"), True)
        File.Delete(FilePath("licence.dat"))
        File.WriteAllText(FilePath("deactivated.dat"), DateTime.UtcNow.ToString("o"))
        Logging.Logger.Info($"Licence {l.data.serialNumber} deactivated")
        Return OperationResult.Success()
    End Function

    ' POST <LicenceServer>/api/Licence/<action> {key, machineId}; a reply other than 2xx is a refusal.
    Private Function Post(action As String, key As String) As OperationResult(Of String)
        ' TrimEnd avoids a double slash when the setting ends with one; requests time out after 15
        ' seconds.
        Dim client As New RestClient($"{My.Settings.LicenceServer.TrimEnd("/"c)}/api/Licence/{action}") With {.Timeout = 15000}
        Dim request As New RestRequest(Method.POST)
        request.AddJsonBody(New Dictionary(Of String, String) From {{"key", key}, {"machineId", MachineId()}})
        Dim response = client.Execute(request)
        ' A request that never completed gives the connection message, while a completed non-2xx
        ' reply below passes on the server's body text when there is any.
        If response.ResponseStatus <> ResponseStatus.Completed Then
            Logging.Logger.Warn($"Licence server {action}: {response.ErrorMessage}")
            Return OperationResult(Of String).Failure("Error Code: ER-L1001 The licence server could not be reached. Please check your internet connection.")
        End If
        If Not response.IsSuccessful Then
            Logging.Logger.Warn($"Licence server {action} refused: {CInt(response.StatusCode)} {response.Content}")
            Return OperationResult(Of String).Failure(If(String.IsNullOrWhiteSpace(response.Content), $"The licence server refused the request ({CInt(response.StatusCode)}).", response.Content))
        End If
        ' The body is returned unchanged; Activate stores it as licence.dat.
        Return OperationResult(Of String).Success(response.Content)
    End Function
End Class
