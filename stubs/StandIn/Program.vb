' Stand-in for the outside services PhotoPPK calls (not the real services), for tests and offline runs.
' StandIn.exe <dataDir> [port ...] listens on http://127.0.0.1:<port>/ (default 8765; SmartNet hosts come from cnts.lst
' without a port, so add 443 for SmartNet: it is served over https, with a certificate that this machine's Mono trusts).
' Everything it serves or keeps is in <dataDir>:
'   any other GET /x: the file <dataDir>/x (CORS archive, ephemeris, geoids); x.gz is made from x, x.zip from folder x
'   smartnet/users.txt (user,password[,unpaid]), smartnet/sites.txt (id,name,lat,lon,height), smartnet/<id>/ its RINEX files
'   allday/tokens.txt, allday/sites.txt (id,lat,lng,height), allday/<id>/<Hourly|Daily>/ RINEX 3 obs files, zipped per request as Compact RINEX (Hatanaka) .yyD
'   portal/clients.txt (clientId,secret,accountId,credit), portal/base/ base obs + nav for jobs, portal/datasets/ uploads, results
'   ftp/VRS/USER_<id>/ the Japan VRS FTP folder (served by: python3 -m pyftpdlib -w -d <dataDir>/ftp -u <user> -P <password>):
'   for each uploaded request <t>.state, <t>/status.csv "rupload" gets qc.zip, "rrun" gets result.zip of vrs/ (vrs.obs, vrs.nav)
'   updates/<productId>.json the update feed (list of versions); the licence server refuses every key
'   4dmapper/users.txt (email,password,userId,balance), 4dmapper/uploads/<userId>/<uploadId>/<name> finished uploads (the CDN),
'   4dmapper/projects/<userId>/<project>/ imported results; autodesk/clients.txt (clientId,secret), autodesk/<sceneId>/ a
'   photoscene: scene.json, image/ and survey/ uploads, report.json (or error.txt) once processed
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program
    Private data As String
    Private ReadOnly tokens As New Dictionary(Of String, String)
    Private ReadOnly jobs As New Dictionary(Of String, Dictionary(Of String, String))
    Private ReadOnly projects As New List(Of Object)

    Sub Main(args As String())
        data = Path.GetFullPath(args(0))
        Dim listener As New HttpListener()
        For Each port In If(args.Length > 1, args.Skip(1), {"8765"})
            If port = "443" Then Certificate()
            listener.Prefixes.Add($"{If(port = "443", "https", "http")}://127.0.0.1:{port}/")
        Next
        listener.Start()
        Console.WriteLine("StandIn ready")
        Call New Threading.Thread(AddressOf Vrs) With {.IsBackground = True}.Start()
        Do
            Dim c = listener.GetContext()
            Try
                Handle(c.Request, c.Response)
            Catch ex As Exception
                Console.WriteLine(ex)
                Try
                    Reply(c.Response, 500, ex.Message)
                Catch
                End Try
            End Try
        Loop
    End Sub

    ' Mono's HttpListener reads the https certificate and key of port 443 from ~/.config/.mono/httplistener/443.cer and .pvk.
    ' They are made once with openssl, and the certificate is put in the trust store of this user's Mono clients.
    Sub Certificate()
        Dim dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "httplistener")
        If File.Exists(Path.Combine(dir, "443.pvk")) Then Return
        Directory.CreateDirectory(dir)
        Directory.CreateDirectory(Path.Combine(dir, "..", "new-certs", "Trust"))
        Using pr = Process.Start(New ProcessStartInfo("sh", "-c ""openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=127.0.0.1 -addext subjectAltName=IP:127.0.0.1 -keyout k.pem -out c.pem 2>/dev/null" &
                                                           " && openssl x509 -in c.pem -outform DER -out 443.cer && openssl rsa -in k.pem -outform PVK -pvk-none -out 443.pvk 2>/dev/null" &
                                                           " && mv c.pem ../new-certs/Trust/$(openssl x509 -hash -noout -in c.pem).0 && rm k.pem""") With {.UseShellExecute = False, .WorkingDirectory = dir})
            pr.WaitForExit()
        End Using
    End Sub

    Sub Handle(q As HttpListenerRequest, r As HttpListenerResponse)
        Dim p = q.Url.AbsolutePath, qs = q.QueryString, seg = p.Trim("/"c).Split("/"c)
        Dim ms As New MemoryStream()
        q.InputStream.CopyTo(ms)
        Dim body = ms.ToArray(), text = Encoding.UTF8.GetString(body)
        Dim json = If(text.TrimStart().StartsWith("{"), JObject.Parse(text), New JObject())
        Dim bearer = If(q.Headers("Authorization"), "Bearer " & qs("access_token")).Replace("Bearer", "").Trim()
        Console.WriteLine($"{q.HttpMethod} {q.Url.PathAndQuery}")

        If p.StartsWith("/xpos/api/") Then ' Leica SmartNet X-POS
            Dim route = p.Substring(10)
            If route = "diagnostics/status" Then
                Reply(r, 200, "OK")
            ElseIf route = "authentication/token" AndAlso q.HttpMethod = "GET" Then
                Reply(r, 200, New Dictionary(Of String, String) From {{"Payload", NewToken("payload", "", Convert.ToBase64String(Guid.NewGuid().ToByteArray()))}})
            ElseIf route = "authentication/token" Then
                Dim payload = CStr(json("Payload")), cert As New X509Certificate2(Convert.FromBase64String(CStr(json("Certificate"))))
                Dim hash = SHA1.Create().ComputeHash(Convert.FromBase64String(payload))
                If Owner(payload, "payload") Is Nothing OrElse Not cert.GetRSAPublicKey().VerifyHash(hash, Convert.FromBase64String(CStr(json("Signature"))), HashAlgorithmName.SHA1, RSASignaturePadding.Pkcs1) Then
                    Reply(r, 400, "Invalid signature")
                Else
                    tokens.Remove(payload)
                    r.AddHeader("X-SDC-Client", NewToken("client", cert.Subject))
                    Reply(r, 200, "{}")
                End If
            ElseIf Owner(q.Headers("X-SDC-Client"), "client") Is Nothing Then
                Reply(r, 403, "Invalid API token")
            ElseIf route = "authentication/login" Then
                If Lines("smartnet/users.txt").Any(Function(f) f(0) = CStr(json("UserName")) AndAlso f(1) = CStr(json("Password"))) Then
                    r.AddHeader("X-SDC-Auth", NewToken("auth", CStr(json("UserName"))))
                    Reply(r, 200, "{}")
                Else
                    Reply(r, 401, "Unauthorized")
                End If
            ElseIf Owner(q.Headers("X-SDC-Auth"), "auth") Is Nothing Then
                Reply(r, 403, "Invalid session")
            ElseIf route = "Sites/nearest/withData" Then
                Dim lat = Num(qs("latitude")), lon = Num(qs("longitude"))
                Reply(r, 200, Lines("smartnet/sites.txt").Where(Function(f) SiteFiles(f(0)).Any()).
                      Select(Function(f) New With {.siteId = CInt(f(0)), .siteName = f(1), .latitude = Num(f(2)), .longitude = Num(f(3)), .height = Num(f(4)), .distance = Km(lat, lon, Num(f(2)), Num(f(3))) * 1000}).
                      Where(Function(s) s.distance <= Num(qs("radiusOfInterest"))).OrderBy(Function(s) s.distance))
            ElseIf route.StartsWith("rinex/zulu/") AndAlso Lines("smartnet/users.txt").Any(Function(f) f(0) = Owner(q.Headers("X-SDC-Auth"), "auth") AndAlso f.Length > 2 AndAlso f(2) = "unpaid") Then
                Reply(r, 402, "Payment Required")
            ElseIf route.StartsWith("rinex/zulu/") Then
                Reply(r, 200, New With {.files = SiteFiles(seg.Last()).Select(Function(f, i) New With {.fileId = $"{seg.Last()}-{i}"})})
            ElseIf route.StartsWith("downloads/rinex/zulu/") Then
                Dim id = seg.Last().Split("-"c)
                Reply(r, 200, ZipOf({SiteFiles(id(0))(CInt(id(1)))}))
            Else
                Reply(r, 404, "Not found")
            End If
            Return
        End If

        If p = "/List.Sites" OrElse p = "/Get.Files" Then ' AllDayRTK
            Dim dir = Path.Combine(data, "allday", If(json("sites")?.FirstOrDefault()?.ToString(), ""), If(CStr(json("type")), ""))
            If Not Lines("allday/tokens.txt").Any(Function(f) f(0) = bearer) Then
                Reply(r, 401, "Invalid token")
            ElseIf p = "/List.Sites" Then
                Reply(r, 200, Lines("allday/sites.txt").Select(Function(f) New With {.id = f(0), .lat = Num(f(1)), .lng = Num(f(2)), .height = Num(f(3))}))
            ElseIf Directory.Exists(dir) AndAlso Directory.GetFiles(dir).Any() Then
                Reply(r, 200, ZipOf(Directory.GetFiles(dir).Select(AddressOf Crx)))
            Else
                Reply(r, 404, "No data")
            End If
            Return
        End If

        If p.StartsWith("/api/Licence/") Then ' licence server: refuses every key
            Reply(r, 403, "The licence key was not recognised by the licence server.")
            Return
        ElseIf p.StartsWith("/api/Product/") AndAlso p.EndsWith("/versions") Then ' update feed: updates/<productId>.json
            Dim f = Path.Combine(data, "updates", seg(2) & ".json")
            Reply(r, 200, If(File.Exists(f), File.ReadAllText(f), "[]"))
            Return
        End If

        If Photogrammetry(q, r, p, seg, body, json, bearer) Then Return ' 4DMapper and Autodesk photo-to-3D (Photogrammetry.vb)
        If p = "/access/token" Then ' MakeItAccurate portal
            Dim c = Lines("portal/clients.txt").FirstOrDefault(Function(f) f(0) = CStr(json("client_id")) AndAlso f(1) = CStr(json("client_secret")))
            If c Is Nothing Then Reply(r, 401, New With {.error = "invalid_client"}) Else Reply(r, 200, New With {.payload = New With {.access_token = NewToken("portal", c(2))}})
            Return
        End If
        Dim account = Owner(bearer, "portal"), ds = Path.Combine(data, "portal", "datasets")
        If (p.StartsWith("/api/") OrElse p.StartsWith("/app/")) AndAlso account Is Nothing Then
            Reply(r, 401, "Unauthorized")
            Return
        End If
        Directory.CreateDirectory(ds)
        Select Case True
            Case p = "/api/Account"
                Reply(r, 200, New With {.payload = {New With {.id = account, .adhocCredit = Num(Lines("portal/clients.txt").First(Function(f) f(2) = account)(3))}}})
            Case p = "/api/Project" AndAlso q.HttpMethod = "GET"
                Reply(r, 200, New With {.payload = projects})
            Case p = "/api/Project"
                projects.Add(New With {.id = NewId(), .name = CStr(json("name"))})
                Reply(r, 200, New With {.payload = projects.Last()})
            Case p = "/api/Job"
                Dim id = NewId()
                jobs(id) = New Dictionary(Of String, String)
                Reply(r, 200, New With {.payload = New With {id}})
            Case p = "/api/Dataset"
                Dim id = NewId()
                File.WriteAllBytes(Path.Combine(ds, id), {})
                Reply(r, 200, New With {.payload = New With {id}})
            Case p.EndsWith(".chunked/data")
                Using f As New FileStream(Path.Combine(ds, seg(2).Replace(".chunked", "")), FileMode.Open)
                    f.Position = CLng(qs("offset"))
                    f.Write(body, 0, body.Length)
                End Using
                Reply(r, 200, "{}")
            Case p.Contains(".inputDatasets/")
                jobs(seg(2).Split("."c)(0))("input") = seg(3)
                Reply(r, 200, "{}")
            Case p.Contains("/api/Job/process/")
                Dim job = jobs(seg(6)), batch = NewId()
                job("status") = If(RunPpk(Path.Combine(ds, job("input")), Path.Combine(ds, batch & ".pos")), "finished", "failed")
                job("batch") = batch
                Reply(r, 200, "{}")
            Case p = "/api/JobBatch"
                Dim job = jobs(qs("parent"))
                Reply(r, 200, New With {.payload = If(job.ContainsKey("batch"), New Object() {New With {.status = job("status"), .id = job("batch")}}, New Object() {})})
            Case p.EndsWith(".outputs")
                Reply(r, 200, New With {.payload = {New With {.id = seg(2).Replace(".outputs", ".pos")}}})
            Case p.StartsWith("/api/Dataset/") AndAlso p.EndsWith("/data")
                Reply(r, 200, File.ReadAllBytes(Path.Combine(ds, seg(2))))
            Case Else ' files: CORS archive, ephemeris, geoids
                Dim f = Path.GetFullPath(Path.Combine(data, p.TrimStart("/"c)))
                If Not f.StartsWith(data) OrElse q.HttpMethod <> "GET" Then
                    Reply(r, 404, "Not found")
                ElseIf File.Exists(f) Then
                    Reply(r, 200, File.ReadAllBytes(f))
                ElseIf f.EndsWith(".gz") AndAlso File.Exists(f.Substring(0, f.Length - 3)) Then
                    Dim gz As New MemoryStream()
                    Using z As New GZipStream(gz, CompressionMode.Compress), src = File.OpenRead(f.Substring(0, f.Length - 3))
                        src.CopyTo(z)
                    End Using
                    Reply(r, 200, gz.ToArray())
                ElseIf f.EndsWith(".zip") AndAlso Directory.Exists(f.Substring(0, f.Length - 4)) Then
                    Reply(r, 200, ZipOf(Directory.GetFiles(f.Substring(0, f.Length - 4))))
                Else
                    Reply(r, 404, "Not found")
                End If
        End Select
    End Sub

    ' A RINEX 3 obs file as Compact RINEX 3 (each epoch and value written in full, arcs restarted) in <dataDir>/crx/<name>.yyD.
    Function Crx(obs As String) As String
        Dim lines = File.ReadAllLines(obs), h = Array.FindIndex(lines, Function(l) l.Contains("END OF HEADER")), i = h + 1
        Dim nt = CInt(lines.First(Function(l) l.Contains("SYS / # / OBS TYPES")).Substring(3, 3))
        Dim o As New List(Of String) From {"3.0".PadRight(60) & "CRINEX VERS   / TYPE", "StandIn".PadRight(60) & "CRINEX PROG / DATE"}
        o.AddRange(lines.Take(h + 1))
        While i < lines.Length
            Dim sats = lines.Skip(i + 1).Take(CInt(lines(i).Substring(32, 3))).ToList()
            o.Add(lines(i).Substring(0, 35).PadRight(41) & String.Concat(sats.Select(Function(x) x.Substring(0, 3))))
            o.Add("")
            For Each x In sats
                o.Add(String.Join(" ", Enumerable.Range(0, nt).Select(Function(k) Mid(x, 4 + 16 * k, 14).Trim()).Select(Function(v) If(v = "", "", "3&" & Math.Round(Num(v) * 1000)))) &
                      " " & String.Concat(Enumerable.Range(0, nt).Select(Function(k) Mid(x, 18 + 16 * k, 2).PadRight(2))).Replace(" ", "&"))
            Next
            i += sats.Count + 1
        End While
        Crx = Path.Combine(data, "crx", Path.ChangeExtension(Path.GetFileName(obs), obs.Substring(obs.Length - 3, 2) & "D"))
        Directory.CreateDirectory(Path.GetDirectoryName(Crx))
        File.WriteAllLines(Crx, o)
    End Function

    ' Japan VRS processing side: answers the requests uploaded to the FTP folder (see top).
    Sub Vrs()
        Do
            Threading.Thread.Sleep(1000)
            Dim root = Path.Combine(data, "ftp")
            For Each state In If(Directory.Exists(root), Directory.GetFiles(root, "*.state", SearchOption.AllDirectories), {})
                Dim job = Path.Combine(Path.GetDirectoryName(state), Path.GetFileNameWithoutExtension(state)), status = Path.Combine(job, "status.csv")
                Try
                    Dim s = If(File.Exists(status), File.ReadAllText(status), "")
                    If s.Contains("rupload") AndAlso Not File.Exists(Path.Combine(job, "qc.zip")) Then File.Copy(Path.Combine(job, "data.zip"), Path.Combine(job, "qc.zip"))
                    If s.Contains("rrun") AndAlso Not File.Exists(Path.Combine(job, "result.zip")) Then File.WriteAllBytes(Path.Combine(job, "result.zip"), ZipOf(Directory.GetFiles(Path.Combine(data, "vrs"))))
                Catch ex As IOException
                End Try
            Next
        Loop
    End Sub

    ' PPK of the uploaded rover log against the base in portal/base (position from its RINEX header), with rnx2rtkp.
    Function RunPpk(rover As String, out As String) As Boolean
        Dim files = Directory.GetFiles(Path.Combine(data, "portal", "base"))
        Dim obs = files.First(Function(f) Regex.IsMatch(f, "\.(obs|\d\do|rnx)$", RegexOptions.IgnoreCase))
        Dim navs = files.Where(Function(f) Regex.IsMatch(f, "\.(nav|\d\d[ngp])$", RegexOptions.IgnoreCase)).Select(Function(f) $"""{f}""")
        Dim xyz = File.ReadLines(obs).First(Function(l) l.Contains("APPROX POSITION XYZ")).Substring(0, 60).Trim()
        Using pr = Process.Start(New ProcessStartInfo("rnx2rtkp", $"-p 2 -f 2 -r {xyz} -o ""{out}"" ""{rover}"" ""{obs}"" {String.Join(" ", navs)}") With {.UseShellExecute = False})
            pr.WaitForExit()
        End Using
        Return File.Exists(out) AndAlso File.ReadLines(out).Any(Function(l) Not l.StartsWith("%"))
    End Function

    Sub Reply(r As HttpListenerResponse, code As Integer, body As Object)
        Dim bytes = If(TypeOf body Is Byte(), DirectCast(body, Byte()), Encoding.UTF8.GetBytes(If(TypeOf body Is String, CStr(body), JsonConvert.SerializeObject(body))))
        r.StatusCode = code
        r.ContentType = If(TypeOf body Is Byte(), "application/octet-stream", "application/json")
        r.ContentLength64 = bytes.Length
        r.OutputStream.Write(bytes, 0, bytes.Length)
        r.Close()
    End Sub

    Function NewToken(kind As String, owner As String, Optional token As String = Nothing) As String
        token = If(token, Guid.NewGuid().ToString("N"))
        tokens(token) = kind & ":" & owner
        Return token
    End Function

    Function Owner(token As String, kind As String) As String
        Dim v As String = Nothing
        Return If(token IsNot Nothing AndAlso tokens.TryGetValue(token, v) AndAlso v.StartsWith(kind & ":"), v.Substring(kind.Length + 1), Nothing)
    End Function

    Function NewId() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    Function Lines(rel As String) As String()()
        Dim f = Path.Combine(data, rel)
        Return If(File.Exists(f), File.ReadAllLines(f).Where(Function(l) l.Trim() <> "").Select(Function(l) l.Split(","c).Select(Function(s) s.Trim()).ToArray()).ToArray(), New String()() {})
    End Function

    Function SiteFiles(id As String) As String()
        Dim dir = Path.Combine(data, "smartnet", id)
        Return If(Directory.Exists(dir), Directory.GetFiles(dir).OrderBy(Function(f) f).ToArray(), New String() {})
    End Function

    Function ZipOf(files As IEnumerable(Of String)) As Byte()
        Dim ms As New MemoryStream()
        Using z As New ZipArchive(ms, ZipArchiveMode.Create, True)
            For Each f In files
                z.CreateEntryFromFile(f, Path.GetFileName(f))
            Next
        End Using
        Return ms.ToArray()
    End Function

    Function Num(s As String) As Double
        Return Double.Parse(s, CultureInfo.InvariantCulture)
    End Function

    Function Km(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        Dim d = Math.PI / 180, a = Math.Sin((lat2 - lat1) * d / 2) ^ 2 + Math.Cos(lat1 * d) * Math.Cos(lat2 * d) * Math.Sin((lon2 - lon1) * d / 2) ^ 2
        Return 12742 * Math.Asin(Math.Sqrt(a))
    End Function
End Module
