' Authenticates against a server over HTTPS and leaves the resulting tokens in shared fields. Main
' loads a client certificate from a PFX file and builds an HttpClient that has answered a status
' probe. It then fetches a Base64 payload, signs its SHA-1 hash with the certificate's RSA key and
' trades payload, signature and certificate for an API token returned in a response header. That
' API token and the username and password are then exchanged for a session token, read from
' another header. Host and credentials must be set in the shared fields before Main runs, and
' every HTTP call blocks on .Result.
Imports System.Web.Script.Serialization
Namespace Leica
Public Class Program
    ''' <summary>
    ''' Holds the session token once Main completes; nothing here assigns it on any failure path.
    ''' </summary>
    Public Shared stok As String
    ''' <summary>
    ''' Holds the API token, assigned together with stok only after both requests succeed.
    ''' </summary>
    Public Shared apit As String

    ''' <summary>
    ''' Must be set before Main; used as the host of the client's base address.
    ''' </summary>
    Public Shared XposHostname As String
    ''' <summary>
    ''' Read by GetSessionToken as the login body's UserName, together with XposPassword.
    ''' </summary>
    Public Shared XposUsername As String
    Public Shared XposPassword As String

    ''' <summary>
    ''' Relative path, so File.Exists and Import resolve it against the process's current directory.
    ''' </summary>
    Private Const PathToClientCertificate As String = "Xpos.pfx"
    Private Const ClientCertificatePassword As String = "<client-certificate-password>"

    ''' <summary>
    ''' Used both to read the API token from the token response and to send it with the login
    ''' request.
    ''' </summary>
    Private Const XposApiTokenHeader As String = "X-SDC-Client"
    Private Const XposSessionTokenHeader As String = "X-SDC-Auth"

    ''' <summary>
    ''' Shared by every method here to write JSON request bodies and read JSON responses.
    ''' </summary>
    Private Shared ReadOnly Serializer As JavaScriptSerializer = New JavaScriptSerializer()

    Public Shared Sub Main(args As String())

        Try
            ' Read the client certificate used for authentication and signing
            Dim certificate = OpenCertificate()
            ' Setup the HTTP connection client
            Using xposClient = BuildXposClient()
                ' Generate an API token
                Dim apiToken = GetApiToken(xposClient, certificate)

                ' Must follow GetApiToken, because the login request carries the API token in its
                ' header.
                Dim sessionToken = GetSessionToken(xposClient, apiToken)
                ' Assigned only after both tokens are obtained, so an exception in either request
                ' leaves both fields as they were.
                apit = apiToken
                stok = sessionToken

            End Using
        Catch ex As AggregateException
            ' AggregateException comes mainly from the blocking .Result calls on failed or
            ' timed-out requests.
            Throw
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Loads the PFX and returns the first certificate that has a private key, turning known import
    ''' failures into messages naming the setting to adjust.
    ''' </summary>
    Private Shared Function OpenCertificate() As Security.Cryptography.X509Certificates.X509Certificate2
        ' Checked before importing so a missing file gets its own message instead of a
        ' cryptographic error.
        If (Not IO.File.Exists(PathToClientCertificate)) Then
            Throw New IO.FileNotFoundException("The specified certificate file does not exist, please adjust the PathToClientCertificate setting.")
        End If

        Try
            Console.WriteLine("Loading certificate")

            ' Load certificate
            Dim collection = New Security.Cryptography.X509Certificates.X509Certificate2Collection()
            collection.Import(PathToClientCertificate, ClientCertificatePassword, Security.Cryptography.X509Certificates.X509KeyStorageFlags.PersistKeySet)

            ' A readable PFX holding no certificates is rejected here rather than failing later at
            ' the private-key search.
            If (collection.Count = 0) Then
                Throw New Security.Cryptography.CryptographicException("The specified certificate file does not contain any certificate, please adjust the PathToClientCertificate setting.")
            End If

            ' Return the first certificate from the store for which a private key is available
            Dim certificate = collection.OfType(Of Security.Cryptography.X509Certificates.X509Certificate2)().FirstOrDefault(Function(c) c.HasPrivateKey)
            ' Nothing when no certificate in the file carries a private key, for example a file
            ' holding only public certificates.
            If (certificate Is Nothing) Then
                Throw New Security.Cryptography.CryptographicException("The specified certificate file does not contain any private key, please adjust the PathToClientCertificate setting.")
            End If

            Return certificate
        Catch cex As Security.Cryptography.CryptographicException
            ' The exceptions thrown just above are also caught here; unless one carries one of the
            ' two HResult values, it is rethrown unchanged by the Throw below.
            Select Case cex.HResult
                Case &H80070056
                    Throw New Security.Cryptography.CryptographicException("The password specified for the certificate file is not correct, please adjust the ClientCertificatePassword setting.")
                Case &H80092009
                    Throw New Security.Cryptography.CryptographicException("The specified certificate file is no valid certificate file, please adjust the PathToClientCertificate setting.")
            End Select

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Two round trips to the same path: a GET that returns the payload to sign, then a POST with
    ''' the signed payload whose response header carries the token.
    ''' </summary>
    Private Shared Function GetApiToken(client As Net.Http.HttpClient, certificate As Security.Cryptography.X509Certificates.X509Certificate2) As String
        ' Load the API token payload to sign
        Console.WriteLine("Loading Payload")
        Dim payload As String

        Using request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, "xpos/api/authentication/token")
            ' Blocks the calling thread; a network error or timeout surfaces wrapped in an
            ' AggregateException.
            Dim responseMessage = client.SendAsync(request).Result

            ' The body is read before the status check so it can be included in the error message.
            Dim responseText = responseMessage.Content.ReadAsStringAsync().Result
            If (Not responseMessage.StatusCode = Net.HttpStatusCode.OK) Then
                Throw New Exception("could not request payload from server, status:" & responseMessage.StatusCode & ", reason: " & responseMessage.ReasonPhrase & ", responseText:" & responseText)
            End If
            ' Expects a JSON object with a Payload property; a missing property leaves Payload
            ' Nothing, which the next check rejects.
            Dim apiToken = Serializer.Deserialize(Of GetApiTokenPayloadResponseViewModel)(responseText)
            payload = apiToken.Payload
            If (String.IsNullOrEmpty(payload)) Then
                Throw New Exception("no payload received from server")
            End If
        End Using

        ' Request the API token
        Console.WriteLine("Payload received, requesting API token")
        Dim token As String
        Using request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, "xpos/api/authentication/token")
            ' The payload from the GET is sent back unchanged alongside its signature and the
            ' public certificate.
            Dim requestModel = BuildApiTokenRequestViewModel(payload, certificate)

            request.Content = New Net.Http.StringContent(Serializer.Serialize(requestModel), Text.Encoding.UTF8, "application/json")

            Dim responseMessage = client.SendAsync(request).Result

            Dim responseText = responseMessage.Content.ReadAsStringAsync().Result
            If (Not responseMessage.StatusCode = Net.HttpStatusCode.OK) Then
                Throw New Exception("generating API token failed, status:" & responseMessage.StatusCode & ", reason: " & responseMessage.ReasonPhrase & ", responseText:" & responseText)
            End If

            ' The token is taken from this response header, not from the body.
            If (Not responseMessage.Headers.Contains(XposApiTokenHeader)) Then
                Throw New Exception("response did not contain the API token header")
            End If

            Console.WriteLine("API token received")


            ' If the header repeats, only its first value is kept.
            token = responseMessage.Headers.GetValues(XposApiTokenHeader).FirstOrDefault()

        End Using
        Return token
    End Function

    ''' <summary>
    ''' The signature covers the Base64-decoded payload bytes, not the Base64 text itself.
    ''' </summary>
    Private Shared Function BuildApiTokenRequestViewModel(payload As String, certificate As Security.Cryptography.X509Certificates.X509Certificate2) As GetApiTokenRequestViewModel
        Console.WriteLine("Building API token request")

        Dim viewModel As New GetApiTokenRequestViewModel With {
            .Payload = payload
        }

        'create the signature
        Dim payloadBytes = Convert.FromBase64String(payload)
        ' Invalid Base64 in the payload makes Convert.FromBase64String throw a FormatException
        ' before any hashing.
        Dim sha1 As New Security.Cryptography.SHA1Managed()
        Dim hash = sha1.ComputeHash(payloadBytes)

        ' Requires the private key to be an RSACryptoServiceProvider, otherwise DirectCast throws
        ' InvalidCastException; the OID tells SignHash the hash was produced with SHA-1, matching
        ' the hashing above.
        Dim signed = DirectCast(certificate.PrivateKey, Security.Cryptography.RSACryptoServiceProvider).SignHash(hash, Security.Cryptography.CryptoConfig.MapNameToOID("SHA1"))

        viewModel.Signature = Convert.ToBase64String(signed)
        ' Exports only the public certificate, so the server can check the signature without
        ' receiving the private key.
        viewModel.Certificate = Convert.ToBase64String(certificate.Export(Security.Cryptography.X509Certificates.X509ContentType.Cert))

        Return viewModel

    End Function

    ''' <summary>
    ''' Sends the API token in its header and the credentials as JSON, then returns the session
    ''' token from the response header.
    ''' </summary>
    Private Shared Function GetSessionToken(client As Net.Http.HttpClient, apiToken As String) As String
        Console.WriteLine("Requesting session token")
        Dim token As String
        ' Request a session token using the API token
        Using request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, "xpos/api/authentication/login")
            request.Headers.Add(XposApiTokenHeader, apiToken)

            Dim loginInput = New LoginInputViewModel With {
            .UserName = XposUsername,
            .Password = XposPassword
        }

            request.Content = New Net.Http.StringContent(Serializer.Serialize(loginInput), Text.Encoding.UTF8, "application/json")

            Dim responseMessage = client.SendAsync(request).Result

            Dim responseText = responseMessage.Content.ReadAsStringAsync().Result
            ' 401 and 403 raise WellarelException, so credential failures arrive as a different
            ' exception type from other non-OK responses.
            If (responseMessage.StatusCode = Net.HttpStatusCode.Unauthorized Or responseMessage.StatusCode = Net.HttpStatusCode.Forbidden) Then
                Throw New WellarelException("Authentication failed. Please check your credentials and try again.")
            End If
            If (Not responseMessage.StatusCode = Net.HttpStatusCode.OK) Then
                Throw New Exception("generating session token failed, status:" & responseMessage.StatusCode & ", reason: " & responseMessage.ReasonPhrase & ", responseText:" & responseText)
            End If

            If (Not responseMessage.Headers.Contains(XposSessionTokenHeader)) Then
                Throw New Exception("response did not contain session token header")
            End If
            ' Only the first value of the session token header is returned.
            token = responseMessage.Headers.GetValues(XposSessionTokenHeader).FirstOrDefault()
        End Using
        Return token
    End Function

    ''' <summary>
    ''' Returns a client only after the status endpoint answers 200 OK, probing up to three times,
    ''' and throws if none succeeds.
    ''' </summary>
    Private Shared Function BuildXposClient() As Net.Http.HttpClient
        Console.WriteLine("Connecting to X-pos service")

        ' With no path set, the base address is the host's root, so relative request paths such as
        ' "xpos/api/..." resolve under it.
        Dim uriBuilder = New UriBuilder() With {
           .Scheme = "https",
            .Host = XposHostname
       }

        Dim client As New Net.Http.HttpClient With {
            .BaseAddress = uriBuilder.Uri
          }
        ' Requests exceeding five seconds are cancelled, which .Result reports as an
        ' AggregateException around a TaskCanceledException.
        client.Timeout = TimeSpan.FromSeconds(5.0)

        ' Check if service is available using HTTPS
        'HTTPS
        Try
            Try

                ' The client just built is disposed and replaced by an identical one before the
                ' first probe.
                client.Dispose()
                client = New Net.Http.HttpClient With {
                    .BaseAddress = uriBuilder.Uri
                  }
                client.Timeout = TimeSpan.FromSeconds(5.0)
                Using request2 As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, "xpos/api/diagnostics/status")

                    Try

                        Dim httpsStatus = client.SendAsync(request2).Result

                        ' A non-OK status throws here and is caught by the bare Catch below, which
                        ' starts the second probe.
                        If (Not httpsStatus.StatusCode = Net.HttpStatusCode.OK) Then
                            Throw New Exception("X-pos server could not be reached on HTTPs")
                        End If
                        Base_station_frm.htp = "https"
                        Console.WriteLine("Connected on HTTPS")
                        Return client


                    Catch
                        ' Any failure of the first probe, whether timeout, connection error or
                        ' non-OK status, leads here to a fresh client and a second probe.
                        uriBuilder.Scheme = "https"
                        Base_station_frm.htp = "https"
                        client.Dispose()
                        client = New Net.Http.HttpClient With {
                       .BaseAddress = uriBuilder.Uri
                     }
                        client.Timeout = TimeSpan.FromSeconds(5.0)
                        Using request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, "xpos/api/diagnostics/status")

                            Dim httpStatus = client.SendAsync(request).Result

                            ' A non-OK status here, or any non-timeout error, leaves the method;
                            ' only a timeout is swallowed by the filtered Catch below.
                            If (Not httpStatus.StatusCode = Net.HttpStatusCode.OK) Then
                                Throw New Exception("X-pos server could not be reached on HTTPs")
                            End If
                            Return client


                        End Using
                    End Try
                End Using

            Catch timeoutException As AggregateException When TypeOf timeoutException.InnerException Is TaskCanceledException

            End Try
        Catch httpException As AggregateException When TypeOf httpException.InnerException Is TaskCanceledException
            Console.WriteLine("Connection on HTTP failed, trying HTTPS")


        End Try
        ' Reached after the second probe times out; repeats the status check with the client
        ' created for that probe.
        Try

            uriBuilder.Scheme = "https"
            Using request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, "xpos/api/diagnostics/status")

                Dim httpsStatus = client.SendAsync(request).Result

                If (Not httpsStatus.StatusCode = Net.HttpStatusCode.OK) Then
                    Throw New Exception("X-pos server could not be reached on HTTPs")
                End If
                Base_station_frm.htp = "https"
                Console.WriteLine("Connected on HTTPS")
                Return client


            End Using
        Catch httpsException As TaskCanceledException


        End Try
        ' Reached when the final probe's send throws TaskCanceledException directly, which the
        ' Catch above swallows.
        Throw New Exception("X-pos server could not be reached")


    End Function


End Class
End Namespace
