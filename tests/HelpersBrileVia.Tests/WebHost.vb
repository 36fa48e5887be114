Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Serves the test site (site/web.config, the test assembly in bin) through nginx and
''' fastcgi-mono-server4 on free loopback ports, for the tests whose calls need a live request.
''' </summary>
Public Class WebHost
    Implements IDisposable

    ''' <summary>
    ''' Root of the copied site, made fresh under a temporary folder with a GUID name so that runs
    ''' never share files; tests may write into it, as J50 does under static, which the web server
    ''' serves straight from disk.
    ''' </summary>
    Public ReadOnly SiteDir As String
    Public ReadOnly BaseUrl As String
    ''' <summary>The stand-in for the outside web services, the site's http_proxy; its rates and ranges are in ServicesDataDir.</summary>
    Public ReadOnly Services As WebServices.StandInServer
    ''' <summary>
    ''' Folder holding a copy of the output's data files, handed to Services as its data source.
    ''' </summary>
    Public ReadOnly ServicesDataDir As String
    ''' <summary>
    ''' Thumbprint of the self-signed certificate made in the constructor, the same certificate
    ''' Services is built with.
    ''' </summary>
    Public ReadOnly ServicesThumbprint As String
    ''' <summary>
    ''' Every process launched by Start, kept so that Dispose can kill them.
    ''' </summary>
    Private ReadOnly _processes As New List(Of Process)
    ''' <summary>
    ''' One container for every Fetch, so the session cookie carries across calls and across all
    ''' tests that share this fixture.
    ''' </summary>
    Private ReadOnly _cookies As New CookieContainer()

    ''' <summary>
    ''' Order matters: files are copied first, then the certificate is made, then Services starts so
    ''' its port can go into the proxy URL, then the FastCGI server and the web server start, and
    ''' last the site is polled until it answers.
    ''' </summary>
    Public Sub New()
        Dim outDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim root As String = Path.Combine(Path.GetTempPath(), "hbv_web_" & Guid.NewGuid().ToString("N"))
        SiteDir = Path.Combine(root, "site")
        Directory.CreateDirectory(Path.Combine(SiteDir, "bin"))
        Directory.CreateDirectory(Path.Combine(root, "tmp"))
        ' Files of the output's site folder go to the site root, and every file of the output
        ' folder itself, the test assembly and its references, goes to bin, where ASP.NET loads
        ' assemblies from.
        For Each f As String In Directory.GetFiles(Path.Combine(outDir, "site"))
            File.Copy(f, Path.Combine(SiteDir, Path.GetFileName(f)))
        Next
        For Each f As String In Directory.GetFiles(outDir)
            File.Copy(f, Path.Combine(SiteDir, "bin", Path.GetFileName(f)))
        Next
        ServicesDataDir = Path.Combine(root, "services")
        Directory.CreateDirectory(ServicesDataDir)
        For Each f As String In Directory.GetFiles(Path.Combine(outDir, "data"))
            File.Copy(f, Path.Combine(ServicesDataDir, Path.GetFileName(f)))
        Next
        Dim pfx As String = Path.Combine(root, "services.pfx")
        ' Makes a self-signed 2048-bit RSA certificate with an unencrypted key whose common name
        ' is the outside host name, so that Services can present it for calls the site sends
        ' through the proxy.
        RunTool("openssl", String.Format("req -x509 -newkey rsa:2048 -nodes -keyout {0}/services.key -out {0}/services.crt -days 2 -subj /CN=www.freegeoip.app", root))
        ' Packs key and certificate into a PKCS#12 file, choosing SHA1 and 3DES for key,
        ' certificate and MAC protection instead of openssl's defaults; a nonzero exit throws
        ' through RunTool.
        RunTool("openssl", String.Format("pkcs12 -export -out {1} -inkey {0}/services.key -in {0}/services.crt -passout pass:stand-in -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1", root, pfx))
        Dim certificate As New System.Security.Cryptography.X509Certificates.X509Certificate2(pfx, "stand-in")
        ServicesThumbprint = certificate.Thumbprint
        Services = New WebServices.StandInServer(ServicesDataDir, certificate)
        ' Services.Start yields its listening port, which is joined into the proxy URL given to
        ' the site process.
        Dim proxy As String = "http://127.0.0.1:" & Services.Start()
        Dim fcgiPort As Integer = FreePort(), httpPort As Integer = FreePort()
        ' The config keeps the web server in the foreground as a single process, with pid, log and
        ' temp paths under root so no system folder is needed; /static/ is served from SiteDir as
        ' files, and every other path goes to the FastCGI port with PATH_INFO emptied and
        ' SCRIPT_FILENAME built from the document root.
        File.WriteAllText(Path.Combine(root, "nginx.conf"), String.Format(
            "daemon off; master_process off; pid {0}/nginx.pid; error_log {0}/error.log; events {{}} http {{ access_log off; client_body_temp_path {0}/tmp; fastcgi_temp_path {0}/tmp; proxy_temp_path {0}/tmp; uwsgi_temp_path {0}/tmp; scgi_temp_path {0}/tmp; " &
            "types {{ image/png png; text/plain txt; }} server {{ listen 127.0.0.1:{1}; location /static/ {{ root {2}; }} location / {{ root {2}; fastcgi_pass 127.0.0.1:{3}; include /etc/nginx/fastcgi_params; fastcgi_param PATH_INFO """"; fastcgi_param SCRIPT_FILENAME $document_root$fastcgi_script_name; }} }} }}",
            root, httpPort, SiteDir, fcgiPort))
        ' Only the FastCGI server gets the proxy, as http_proxy and https_proxy, so the site's
        ' outgoing calls reach Services.
        Start("fastcgi-mono-server4", String.Format("/applications=/:{0} /socket=tcp:127.0.0.1:{1}", SiteDir, fcgiPort), proxy)
        Start("nginx", String.Format("-c {0}/nginx.conf -p {0}", root))
        BaseUrl = "http://127.0.0.1:" & httpPort & "/"
        ' Failed pings throw and are retried every half second; once 90 seconds have passed, the
        ' next failure becomes the inner exception of a TimeoutException.
        Dim deadline As Date = Now.AddSeconds(90)
        Do
            Try
                If Fetch("job.aspx?job=ping").Body.Contains("pong") Then Exit Do
            Catch ex As Exception
                If Now > deadline Then Throw New TimeoutException("the test site did not start", ex)
            End Try
            Threading.Thread.Sleep(500)
        Loop
    End Sub

    ''' <summary>
    ''' Raw result of one request: status, headers and body bytes.
    ''' </summary>
    Public Class Reply
        Public Status As Integer
        Public Headers As WebHeaderCollection
        Public Bytes As Byte()
        Public ReadOnly Property Body As String
            Get
                ' GetString keeps a leading byte-order mark as a character, so exact output is
                ' checked on Bytes.
                Return Text.Encoding.UTF8.GetString(Bytes)
            End Get
        End Property
    End Class

    ''' <summary>GET (or POST when a body is given) of a path under the site; the session cookie is kept.</summary>
    Public Function Fetch(pathAndQuery As String, Optional postBody As String = Nothing, Optional configure As Action(Of HttpWebRequest) = Nothing) As Reply
        ' pathAndQuery is relative to BaseUrl and takes no leading slash.
        Dim request As HttpWebRequest = CType(WebRequest.Create(BaseUrl & pathAndQuery), HttpWebRequest)
        ' configure runs before the settings below, so the proxy, cookie, redirect and timeout
        ' values set here always win over it.
        If configure IsNot Nothing Then configure(request)
        request.Proxy = Nothing
        request.CookieContainer = _cookies
        ' Redirects are not followed, so a 302 and its Location header reach the caller (J37).
        request.AllowAutoRedirect = False
        request.Timeout = 60000
        ' The body is sent as UTF-8 exactly as given, under a form content type; the caller must
        ' URL-encode it if needed.
        If postBody IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Dim data As Byte() = Text.Encoding.UTF8.GetBytes(postBody)
            Using s As Stream = request.GetRequestStream()
                s.Write(data, 0, data.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using ms As New MemoryStream()
            response.GetResponseStream().CopyTo(ms)
            ' The body is copied before Close; the headers are still read after it.
            response.Close()
            Return New Reply With {.Status = CInt(response.StatusCode), .Headers = response.Headers, .Bytes = ms.ToArray()}
        End Using
    End Function

    ''' <summary>
    ''' Output and error are redirected and read asynchronously so the pipes keep draining; proxy
    ''' defaults to an empty string, which the web server gets.
    ''' </summary>
    Private Sub Start(fileName As String, arguments As String, Optional proxy As String = "")
        Dim info As New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("http_proxy") = proxy
        info.EnvironmentVariables("https_proxy") = proxy
        Dim p As Process = Process.Start(info)
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        _processes.Add(p)
    End Sub

    ''' <summary>
    ''' Runs a tool to completion, reading all of stderr and then all of stdout before waiting, and
    ''' throws with that text on a nonzero exit.
    ''' </summary>
    Friend Shared Sub RunTool(fileName As String, arguments As String)
        Using p As Process = Process.Start(New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            Dim output As String = p.StandardError.ReadToEnd() & p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException(fileName & " failed: " & output)
        End Using
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the OS choose a free loopback port, which is read and then released
    ''' for a process to bind.
    ''' </summary>
    Friend Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Stops Services, then kills each started process, ignoring errors such as a process that has
    ''' already exited.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Services.Stop()
        For Each p As Process In _processes
            Try
                p.Kill()
            Catch
            End Try
        Next
    End Sub
End Class

''' <summary>
''' xUnit shares one WebHost and one MariaDb across every class marked Collection("web"), and tests
''' in that collection do not run in parallel with each other.
''' </summary>
<CollectionDefinition("web")>
Public Class WebCollection
    Implements ICollectionFixture(Of WebHost), ICollectionFixture(Of MariaDb)
End Class
