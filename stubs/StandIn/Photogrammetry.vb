' Stand-in routes for 4DMapper (auth, account, charge, createUpload/finishUpload) and Autodesk ReCap photo-to-3D
' (auth, scene, file upload, process, progress, report, properties) that VerityCloud calls. Data layout: see Program.vb.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Partial Module Program
    Private ReadOnly pending As New Dictionary(Of String, String())

    Function Photogrammetry(q As HttpListenerRequest, r As HttpListenerResponse, p As String, seg As String(), body As Byte(), json As JObject, bearer As String) As Boolean
        Dim host = q.Url.GetLeftPart(UriPartial.Authority), f = FormOf(q, body), user = Owner(q.Headers("X-Authentication"), "4dm")
        Dim users = Lines("4dmapper/users.txt"), me_ = users.FirstOrDefault(Function(u) u(2) = user)
        Dim dir = Path.Combine(data, "autodesk", If(seg.Length > 3, seg(3), "")), survey = Path.Combine(dir, "survey"), report = Path.Combine(dir, "report.json")
        Select Case True
            Case p = "/authentication/v1/authenticate"
                If Lines("autodesk/clients.txt").Any(Function(c) c(0) = f("client_id") AndAlso c(1) = f("client_secret")) Then
                    ' expires_in claims 3600 seconds, but the token stays valid in the tokens
                    ' table for as long as the process runs. Autodesk's real service makes the
                    ' token expire after that time.
                    Reply(r, 200, New With {.token_type = "Bearer", .expires_in = 3600, .access_token = NewToken("autodesk", f("client_id"))})
                Else
                    Reply(r, 401, New With {.developerMessage = "The client_id specified does not have access to the api product"})
                End If
            Case p.StartsWith("/photo-to-3d/") AndAlso Owner(bearer, "autodesk") Is Nothing
                Reply(r, 401, "Unauthorized")
            Case p = "/photo-to-3d/v1/photoscene"
                Dim id = NewId()
                Directory.CreateDirectory(Path.Combine(data, "autodesk", id))
                File.WriteAllText(Path.Combine(data, "autodesk", id, "scene.json"), JObject.FromObject(f).ToString())
                Reply(r, 200, New With {.Usage = "0.1", .Resource = "/photoscene", .Photoscene = New With {.photosceneid = id}})
            Case p = "/photo-to-3d/v1/file"
                Dim sdir = Path.Combine(data, "autodesk", CStr(f("photosceneid")), CStr(f("type")))
                If Not Directory.Exists(Path.GetDirectoryName(sdir)) Then Reply(r, 404, "No such photoscene") : Return True
                Directory.CreateDirectory(sdir)
                Dim saved As New List(Of Object)
                For Each kv In f.Where(Function(x) x.Key.StartsWith("file["))
                    Dim name = If(TypeOf kv.Value Is String, Path.GetFileName(New Uri(CStr(kv.Value)).LocalPath), CStr(kv.Value(0)))
                    Dim bytes = If(TypeOf kv.Value Is String, File.ReadAllBytes(Path.Combine(data, New Uri(CStr(kv.Value)).LocalPath.TrimStart("/"c))), DirectCast(kv.Value(1), Byte())) ' a URL of this CDN
                    File.WriteAllBytes(Path.Combine(sdir, Path.GetFileName(name)), bytes)
                    saved.Add(New With {.filename = name, .fileid = NewId(), .filesize = bytes.Length})
                Next
                Reply(r, 200, New With {.Usage = "0.1", .Resource = "/file", .Files = New With {.file = saved}})
            Case p.StartsWith("/photo-to-3d/v1/photoscene/") AndAlso Not Directory.Exists(dir)
                Reply(r, 404, "No such photoscene")
            ' The real photo-to-3D service builds a 3D model from the photos. Here no model is
            ' made: the request only counts the JPEG images, their bytes and the survey markers,
            ' and writes them with a copy of scene.json as report.json. The scenelink returned
            ' later points to that report.
            Case p.StartsWith("/photo-to-3d/v1/photoscene/") AndAlso q.HttpMethod = "POST" ' process: checks the photos and markers it holds
                Dim imgs = If(Directory.Exists(Path.Combine(dir, "image")), Directory.GetFiles(Path.Combine(dir, "image")), {})
                Dim jpgs = imgs.Where(Function(i) File.ReadAllBytes(i).Take(2).SequenceEqual(New Byte() {&HFF, &HD8})).ToArray()
                Dim marks = If(Directory.Exists(survey), Directory.GetFiles(survey).Sum(Function(s) Regex.Matches(File.ReadAllText(s), "<marker ").Count), 0)
                Dim msg = If(jpgs.Length = 0 OrElse jpgs.Length < imgs.Length, "ERROR: photos missing or not JPEG", "No error")
                File.WriteAllText(If(msg = "No error", report, Path.Combine(dir, "error.txt")), JObject.FromObject(New With {.images = jpgs.Length, .bytes = jpgs.Sum(Function(i) New FileInfo(i).Length), .markers = marks, .scene = JObject.Parse(File.ReadAllText(Path.Combine(dir, "scene.json")))}).ToString())
                Reply(r, 200, New With {.Usage = "0.1", .Resource = "/photoscene/" & seg(3), .msg = msg})
            Case p.EndsWith("/progress")
                Dim done = File.Exists(report), failed = File.Exists(Path.Combine(dir, "error.txt"))
                ' The whole job finishes inside the POST request. So progress here only ever reads
                ' 0 before processing and 100 after it, with no values in between, unlike a real
                ' job that is still running.
                Reply(r, 200, New With {.Usage = "0.1", .Resource = p.Substring(15), .Photoscene = New With {.photosceneid = seg(3), .progressmsg = If(done, "DONE", If(failed, "ERROR", "Created")), .progress = If(done, "100", "0")}})
            Case p.EndsWith("/properties")
                Reply(r, 200, New With {.Usage = "0.1", .Resource = p.Substring(15), .next_token = "", .Photoscenes = New With {.Photoscene = JObject.Parse(File.ReadAllText(Path.Combine(dir, "scene.json")))}})
            Case p.StartsWith("/photo-to-3d/v1/photoscene/")
                Reply(r, 200, New With {.Usage = "0.1", .Resource = p.Substring(15), .Photoscene = If(File.Exists(report), New With {.photosceneid = seg(3), .scenelink = $"{host}/autodesk/{seg(3)}/report.json"}, New With {.photosceneid = seg(3), .scenelink = CStr(Nothing)})})
            Case p.TrimEnd("/"c) = "/v1/auth"
                Dim u = users.FirstOrDefault(Function(x) x(0) = CStr(json("email")) AndAlso x(1) = CStr(json("password")))
                If u Is Nothing Then Reply(r, 401, New With {.error = "Invalid email or password"}) Else Reply(r, 200, New With {.authToken = NewToken("4dm", u(2)), .userId = u(2)})
            Case p.StartsWith("/v1/upload/") AndAlso pending.ContainsKey(seg(2))
                Directory.CreateDirectory(Path.Combine(data, "4dmapper", "pending"))
                File.WriteAllBytes(Path.Combine(data, "4dmapper", "pending", seg(2)), body)
                Reply(r, 200, "{}")
            Case Regex.IsMatch(p, "^/v1/(user/|extprocessing/|createUpload|finishUpload)") AndAlso me_ Is Nothing
                Reply(r, 401, New With {.error = "Not signed in"})
            Case p = "/v1/user/account"
                Reply(r, 200, New With {.userId = user, .email = me_(0), .balance = Num(me_(3))})
            Case p = "/v1/user/chargeAccount"
                me_(3) = (Num(me_(3)) - Num(CStr(json("amount")))).ToString(Globalization.CultureInfo.InvariantCulture)
                File.WriteAllLines(Path.Combine(data, "4dmapper", "users.txt"), users.Select(Function(u) String.Join(",", u)))
                Reply(r, 200, New With {.userId = user, .balance = Num(me_(3))})
            Case p.StartsWith("/v1/extprocessing/autodesk/photo-to-3d/")
                Dim sreport = Path.Combine(data, "autodesk", seg.Last(), "report.json"), prj = Path.Combine(data, "4dmapper", "projects", user, CStr(json("projectName")))
                If Not File.Exists(sreport) Then Reply(r, 409, New With {.error = "Photoscene not processed"}) : Return True
                Directory.CreateDirectory(prj)
                File.Copy(sreport, Path.Combine(prj, CStr(json("title")) & seg.Last() & ".json"), True)
                Reply(r, 200, New With {.projectName = CStr(json("projectName")), .sceneId = seg.Last(), .status = "imported"})
            Case p = "/v1/createUpload"
                Dim id = NewId()
                pending(id) = {user, CStr(json("name"))}
                Reply(r, 200, New With {.uploadId = id, .uploadUrl = $"{host}/v1/upload/{id}"})
            Case p = "/v1/finishUpload" AndAlso pending.ContainsKey(CStr(json("uploadId")))
                Dim id = CStr(json("uploadId")), dest = Path.Combine(data, "4dmapper", "uploads", pending(id)(0), id)
                Directory.CreateDirectory(dest)
                File.Move(Path.Combine(data, "4dmapper", "pending", id), Path.Combine(dest, Path.GetFileName(pending(id)(1))))
                pending.Remove(id)
                Reply(r, 200, New With {.uploadId = id, .status = "finished"})
            Case Else
                Return False
        End Select
        Return True
    End Function

    ' Form fields of a urlencoded or multipart body: a value or, for a file part, {file name, bytes}.
    Function FormOf(q As HttpListenerRequest, body As Byte()) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object), latin = Encoding.GetEncoding(28591), t = latin.GetString(body)
        Dim b = Regex.Match(If(q.ContentType, ""), "boundary=""?([^"";]+)")
        If b.Success Then
            For Each part In t.Split({"--" & b.Groups(1).Value}, StringSplitOptions.None)
                Dim i = part.IndexOf(vbCrLf & vbCrLf), fn = Regex.Match(part, "filename=""([^""]*)""")
                If i < 0 Then Continue For
                Dim content = latin.GetBytes(part.Substring(i + 4, part.Length - i - 6))
                d(Regex.Match(part, " name=""([^""]*)""").Groups(1).Value) = If(fn.Success, New Object() {fn.Groups(1).Value, content}, Encoding.UTF8.GetString(content))
            Next
        ElseIf If(q.ContentType, "").Contains("urlencoded") Then
            For Each kv In Encoding.UTF8.GetString(body).Split("&"c).Select(Function(x) x.Split({"="c}, 2)).Where(Function(x) x.Length = 2)
                d(Uri.UnescapeDataString(kv(0))) = Uri.UnescapeDataString(kv(1).Replace("+", " "))
            Next
        End If
        Return d
    End Function
End Module
