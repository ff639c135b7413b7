' Stand-in for the licence server, the "relay" (ProductInfo.RelayHost) that the engine reaches through
' C_Courier. It refuses every licence, sign-in, sync, heartbeat and trial request, in the signed and
' device-sealed envelope the engine reads (C_RelayResponse, C_TrialReply), and never grants. It serves
' the module catalogue built from the package files (*.zip) of a folder, and those files, their
' manifests signed with a key pair made at start, and the icon file a manifest names (Icon) as the
' item's IconUrl. Start: Relay <port> <folder> [public-key file].
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes

Public Class C_RelayStandIn
    Implements IDisposable

    Private Class C_Package
        Public Manifest As JsonObject
        Public FileName As String
        Public Sha256 As String
        Public IconFile As String
        Public Function f_get(name As String) As String
            Return Manifest(name)?.ToString()
        End Function
    End Class

    Private ReadOnly m_rsa As New RSACryptoServiceProvider(2048)
    Private ReadOnly m_listener As New HttpListener()
    Private ReadOnly m_files As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_packages As New List(Of C_Package)
    Public ReadOnly Property BaseUrl As String

    Public Sub New(port As Integer, folder As String)
        For Each zipPath In Directory.GetFiles(folder, "*.zip")
            mAddPackage(zipPath)
        Next
        BaseUrl = $"http://127.0.0.1:{port}/"
        m_listener.Prefixes.Add(BaseUrl)
        m_listener.Start()
        m_listener.BeginGetContext(AddressOf mAccept, Nothing)
    End Sub

    ''' <summary>The modulus (base64url, exponent AQAB) of the key pair that signs every manifest and
    ''' envelope: the value of the engine's trusted-key setting SOLNOFEN_TRUST_KEY.</summary>
    Public ReadOnly Property PublicKey As String
        Get
            Return Convert.ToBase64String(m_rsa.ExportParameters(False).Modulus).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Get
    End Property

    ' Re-packs one package: the manifest gets its file list (when it has none) and a signature.
    Private Sub mAddPackage(zipPath As String)
        Using src = ZipFile.OpenRead(zipPath), ms As New MemoryStream()
            Dim man = JsonNode.Parse(mRead(src.GetEntry("_manifest.id"))).AsObject()
            Using dst As New ZipArchive(ms, ZipArchiveMode.Create, True)
                Dim files As New JsonArray()
                For Each e In src.Entries
                    If e.FullName.StartsWith("_manifest.") OrElse e.FullName.EndsWith("/") Then Continue For
                    Dim data = mRead(e)
                    files.Add(New JsonObject From {{"Path", e.FullName}, {"Sha256", mHex(data)}, {"Dest", ""}})
                    mPut(dst, e.FullName, data)
                Next
                If man("Files") Is Nothing Then man("Files") = files
                If man("BuiltAt") Is Nothing Then man("BuiltAt") = DateTime.UtcNow.ToString("o")
                Dim id = Encoding.UTF8.GetBytes(man.ToJsonString())
                mPut(dst, "_manifest.id", id)
                mPut(dst, "_manifest.sig", Encoding.UTF8.GetBytes(f_sign(id)))
            End Using
            Dim pkg As New C_Package With {.Manifest = man, .FileName = Path.GetFileName(zipPath), .Sha256 = mHex(ms.ToArray())}
            m_files(pkg.FileName) = ms.ToArray()
            ' The package's icon is served beside it, under the package's name and its own.
            Dim icon = pkg.f_get("Icon")
            If icon IsNot Nothing Then
                pkg.IconFile = Path.GetFileNameWithoutExtension(zipPath) & "-" & Path.GetFileName(icon)
                m_files(pkg.IconFile) = mRead(src.GetEntry(icon))
            End If
            m_packages.Add(pkg)
        End Using
    End Sub

    Private Sub mAccept(ar As IAsyncResult)
        Try
            Dim ctx = m_listener.EndGetContext(ar)
            m_listener.BeginGetContext(AddressOf mAccept, Nothing)
            mAnswer(ctx)
        Catch
        End Try
    End Sub

    Private Sub mAnswer(ctx As HttpListenerContext)
        Try
            Dim path = ctx.Request.Url.AbsolutePath
            Dim file = path.Substring(path.LastIndexOf("/"c) + 1)
            If ctx.Request.HttpMethod = "GET" AndAlso path.StartsWith("/files/") AndAlso m_files.ContainsKey(file) Then
                mReply(ctx, m_files(file))
                Return
            End If
            Dim body As Dictionary(Of String, String)
            Using r As New StreamReader(ctx.Request.InputStream)
                body = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(r.ReadToEnd())
            End Using
            Dim reply As Object
            If path.EndsWith("/catalog") Then
                reply = f_catalog()
            ElseIf path.EndsWith("/fetch") Then
                reply = f_fetch(body)
            Else
                reply = f_refusal(path, body)
            End If
            mReply(ctx, Encoding.UTF8.GetBytes(JsonSerializer.Serialize(reply)))
        Catch ex As Exception
            ctx.Response.StatusCode = 400
            ctx.Response.Close()
        End Try
    End Sub

    Private Function f_catalog() As List(Of JsonObject)
        Dim items As New List(Of JsonObject)
        For Each grp In m_packages.GroupBy(Function(p) p.f_get("ModuleId"), StringComparer.OrdinalIgnoreCase)
            Dim sorted = grp.OrderByDescending(Function(p) New Version(p.f_get("Version"))).ToList()
            Dim latest = sorted(0)
            Dim versions As New JsonArray()
            For Each p In sorted
                versions.Add(p.f_get("Version"))
            Next
            items.Add(New JsonObject From {
                {"ModuleId", grp.Key}, {"Title", If(latest.f_get("Title"), grp.Key)},
                {"Description", latest.f_get("Description")}, {"Runtime", latest.f_get("Runtime")},
                {"LatestRev", latest.f_get("Version")}, {"BuiltAt", latest.f_get("BuiltAt")},
                {"IconUrl", If(latest.IconFile Is Nothing, Nothing, BaseUrl & "files/" & Uri.EscapeDataString(latest.IconFile))},
                {"AvailableVersions", versions}})
        Next
        Return items
    End Function

    ' Where a package of the module (and version, when asked) is downloaded, with its SHA-256.
    Private Function f_fetch(body As Dictionary(Of String, String)) As Object
        Dim v As String = Nothing
        body.TryGetValue("version", v)
        Dim pkg = m_packages.Where(Function(p) String.Equals(p.f_get("ModuleId"), body("moduleId"), StringComparison.OrdinalIgnoreCase) AndAlso
                                      (String.IsNullOrEmpty(v) OrElse p.f_get("Version") = v)).
                             OrderByDescending(Function(p) New Version(p.f_get("Version"))).FirstOrDefault()
        If pkg Is Nothing Then Return New With {.Ok = False, .Reason = "not_found"}
        Return New With {.Ok = True, .Reason = "", .Url = BaseUrl & "files/" & Uri.EscapeDataString(pkg.FileName), .Sha256 = pkg.Sha256, .Version = pkg.f_get("Version")}
    End Function

    ' Every other request is a licence, sign-in, sync, heartbeat or trial request: refused.
    Private Function f_refusal(path As String, body As Dictionary(Of String, String)) As Object
        Dim doc As Object
        If path.EndsWith("/t/s") Then
            doc = New With {.Ok = False, .Days = 0, .Reason = "trial_refused"}
        Else
            Dim mods As New Dictionary(Of String, Object)
            ' Each module's latest package in the catalogue is the revision offered as its update.
            For Each p In m_packages.OrderBy(Function(x) New Version(x.f_get("Version")))
                mods(p.f_get("ModuleId")) = New With {.State = "locked", .Reason = "refused", .KeyReason = "key_refused", .HasUpdate = True, .LatestRev = p.f_get("Version")}
            Next
            doc = New With {.ServerMoment = DateTime.UtcNow, .Grace_Days = 6, .Modules = mods,
                            .Notices = New List(Of String), .RevokedCerts = New List(Of String)}
        End If
        Dim deviceId As String = Nothing
        body?.TryGetValue("deviceId", deviceId)
        Dim d = Convert.ToBase64String(f_seal(Encoding.UTF8.GetBytes(JsonSerializer.Serialize(doc)), If(deviceId, "")))
        Return New Dictionary(Of String, String) From {{"d", d}, {"s", f_sign(Encoding.UTF8.GetBytes(d))}}
    End Function

    Private Function f_sign(data As Byte()) As String
        Return Convert.ToBase64String(m_rsa.SignData(data, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
    End Function

    ' Seals a document to one device: [salt 32][IV 16][AES-CBC-PKCS7, key HMAC-SHA256(salt, device id)].
    Private Function f_seal(data As Byte(), deviceId As String) As Byte()
        Using rng = RandomNumberGenerator.Create(), h As New HMACSHA256(), a = Aes.Create()
            Dim salt(31) As Byte
            rng.GetBytes(salt)
            h.Key = salt
            a.Key = h.ComputeHash(Encoding.UTF8.GetBytes(deviceId))
            Using enc = a.CreateEncryptor()
                Return salt.Concat(a.IV).Concat(enc.TransformFinalBlock(data, 0, data.Length)).ToArray()
            End Using
        End Using
    End Function

    Private Shared Sub mReply(ctx As HttpListenerContext, data As Byte())
        ctx.Response.ContentLength64 = data.Length
        ctx.Response.OutputStream.Write(data, 0, data.Length)
        ctx.Response.Close()
    End Sub

    Private Shared Function mRead(e As ZipArchiveEntry) As Byte()
        Using s = e.Open(), ms As New MemoryStream()
            s.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    Private Shared Sub mPut(zip As ZipArchive, name As String, data As Byte())
        Using s = zip.CreateEntry(name).Open()
            s.Write(data, 0, data.Length)
        End Using
    End Sub

    Private Shared Function mHex(data As Byte()) As String
        Using sha = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(data)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_listener.Close()
    End Sub
End Class

Module M_Main
    Sub Main(args As String())
        Using relay As New C_RelayStandIn(CInt(args(0)), args(1))
            If args.Length > 2 Then File.WriteAllText(args(2), relay.PublicKey)
            Console.WriteLine($"relay stand-in at {relay.BaseUrl}")
            Console.WriteLine(relay.PublicKey)
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub
End Module
