' Stand-in for the outside web services that HelpersBrileVia reads at fixed addresses: the ECB
' daily reference rates (www.ecb.europa.eu) and the geo-IP services (ip-json.rhcloud.com,
' www.freegeoip.net, and www.freegeoip.app over https). It is an HTTP proxy on 127.0.0.1: a caller
' whose http_proxy/https_proxy point here gets its absolute-form requests answered here, and a
' CONNECT to port 443 is answered with TLS under the certificate the server is given. Rates and
' address ranges come from the files in data/. Run alone: WebServices.exe <port> <certificate.pfx> <password>
' SmtpSink.vb beside this file stands in for an SMTP server.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Public Class StandInServer
    Private ReadOnly _dataDir As String
    Private ReadOnly _certificate As X509Certificate2
    Private ReadOnly _listener As TcpListener

    Public Sub New(dataDir As String, certificate As X509Certificate2, Optional port As Integer = 0)
        _dataDir = dataDir
        _certificate = certificate
        _listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public Shared Sub Main(args As String())
        Dim server As New StandInServer(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"), New X509Certificate2(args(1), args(2)), CInt(args(0)))
        Console.WriteLine("proxy on 127.0.0.1:" & server.Start())
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Starts listening and returns the port.</summary>
    Public Function Start() As Integer
        Return Listen(_listener, AddressOf Serve)
    End Function

    ''' <summary>Starts the listener and serves each connection on a thread of its own; returns the port.</summary>
    Friend Shared Function Listen(listener As TcpListener, serve As Action(Of TcpClient)) As Integer
        listener.Start()
        Dim accepter As New Thread(Sub()
                                       Do
                                           Dim client As TcpClient
                                           Try
                                               client = listener.AcceptTcpClient()
                                           Catch ex As SocketException
                                               Exit Do
                                           End Try
                                           Dim worker As New Thread(Sub() serve(client)) With {.IsBackground = True}
                                           worker.Start()
                                       Loop
                                   End Sub) With {.IsBackground = True}
        accepter.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Try
                Dim stream As Stream = client.GetStream()
                Dim request As String() = ReadHead(stream)
                Dim parts As String() = request(0).Split(" "c)
                Dim target As Uri
                ' A CONNECT is accepted for any host and port, and only one request is read inside
                ' the tunnel before the connection closes.
                If parts(0) = "CONNECT" Then
                    Dim hello As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    stream.Write(hello, 0, hello.Length)
                    Dim tls As New SslStream(stream)
                    tls.AuthenticateAsServer(_certificate)
                    stream = tls
                    request = ReadHead(stream)
                    target = New Uri("https://" & parts(1).Split(":"c)(0) & request(0).Split(" "c)(1))
                Else
                    target = New Uri(parts(1))
                End If
                ' Nothing is forwarded: a host or path that Answer does not know gets a 404 from
                ' this server, whereas a real proxy would fetch it from the named host.
                Dim status As Integer = 200
                Dim body As String = Answer(target, status)
                ' Every response, the plain-text 404 body included, is labelled text/xml, and only
                ' the reason phrases OK and Not Found are ever sent.
                Dim head As String = String.Format("HTTP/1.1 {0} {1}{2}Content-Type: text/xml; charset=utf-8{2}Content-Length: {3}{2}Connection: close{2}{2}",
                                                   status, If(status = 200, "OK", "Not Found"), vbCrLf, Encoding.UTF8.GetByteCount(body))
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(head & body)
                stream.Write(bytes, 0, bytes.Length)
                stream.Flush()
            Catch ex As Exception
            End Try
        End Using
    End Sub

    ''' <summary>Reads the request line and headers up to the blank line.</summary>
    Private Shared Function ReadHead(stream As Stream) As String()
        Dim head As New StringBuilder()
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Exit Do
            head.Append(ChrW(b))
            If head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf Then Exit Do
        Loop
        Return head.ToString().Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Function Answer(target As Uri, ByRef status As Integer) As String
        Dim host As String = target.Host.ToLowerInvariant()
        If host = "www.ecb.europa.eu" AndAlso target.AbsolutePath = "/stats/eurofxref/eurofxref-daily.xml" Then Return EcbFeed(status)
        If target.AbsolutePath.StartsWith("/xml/") AndAlso (host = "ip-json.rhcloud.com" OrElse host = "www.freegeoip.net" OrElse host = "www.freegeoip.app") Then
            Return GeoIp(target.AbsolutePath.Substring(5), host = "ip-json.rhcloud.com", status)
        End If
        status = 404
        Return "404 page not found"
    End Function

    Private Function DataLines(fileName As String) As List(Of String)
        Return File.ReadAllLines(Path.Combine(_dataDir, fileName)).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#")).ToList()
    End Function

    Private Function EcbFeed(ByRef status As Integer) As String
        If Not File.Exists(Path.Combine(_dataDir, "eurofxref.csv")) Then
            status = 404
            Return "404 page not found"
        End If
        Dim lines As List(Of String) = DataLines("eurofxref.csv")
        Dim xml As New StringBuilder()
        xml.Append("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf)
        xml.Append("<gesmes:Envelope xmlns:gesmes=""http://www.gesmes.org/xml/2002-08-01"" xmlns=""http://www.ecb.int/vocabulary/2002-08-01/eurofxref"">" & vbLf)
        xml.Append(vbTab & "<gesmes:subject>Reference rates</gesmes:subject>" & vbLf)
        xml.Append(vbTab & "<gesmes:Sender>" & vbLf & vbTab & vbTab & "<gesmes:name>European Central Bank</gesmes:name>" & vbLf & vbTab & "</gesmes:Sender>" & vbLf)
        xml.AppendFormat(vbTab & "<Cube>" & vbLf & vbTab & vbTab & "<Cube time='{0}'>" & vbLf, lines(0).Trim())
        For Each line As String In lines.Skip(1)
            Dim rate As String() = line.Split(","c)
            xml.AppendFormat(vbTab & vbTab & vbTab & "<Cube currency='{0}' rate='{1}'/>" & vbLf, rate(0).Trim(), rate(1).Trim())
        Next
        xml.Append(vbTab & vbTab & "</Cube>" & vbLf & vbTab & "</Cube>" & vbLf & "</gesmes:Envelope>")
        Return xml.ToString()
    End Function

    Private Function GeoIp(address As String, rhCloudLayout As Boolean, ByRef status As Integer) As String
        Dim ip As IPAddress = Nothing
        If Not IPAddress.TryParse(address, ip) OrElse ip.AddressFamily <> AddressFamily.InterNetwork Then
            status = 404
            Return "404 page not found"
        End If
        ' An address outside every range is answered with empty fields, as the services do.
        Dim fields As String() = {"", "", "", "", "", "", "", "0", "0", "0"}
        For Each line As String In DataLines("geoip.csv")
            Dim row As String() = line.Split(","c)
            If ToNumber(IPAddress.Parse(row(0))) <= ToNumber(ip) AndAlso ToNumber(ip) <= ToNumber(IPAddress.Parse(row(1))) Then
                fields = row.Skip(2).ToArray()
                Exit For
            End If
        Next
        Dim names As String() = If(rhCloudLayout,
            {"q", "country_code", "country_name", "region", "region_name", "city", "postal_code", "time_zone", "latitude", "longitude", "metro_code"},
            {"IP", "CountryCode", "CountryName", "RegionCode", "RegionName", "City", "ZipCode", "TimeZone", "Latitude", "Longitude", "MetroCode"})
        Dim values As String() = {address}.Concat(fields).ToArray()
        Dim xml As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<Response>" & vbLf)
        For i As Integer = 0 To names.Length - 1
            xml.AppendFormat(vbTab & "<{0}>{1}</{0}>" & vbLf, names(i), System.Security.SecurityElement.Escape(values(i)))
        Next
        Return xml.Append("</Response>").ToString()
    End Function

    Private Shared Function ToNumber(ip As IPAddress) As Long
        Dim b As Byte() = ip.GetAddressBytes()
        Return (CLng(b(0)) << 24) Or (CLng(b(1)) << 16) Or (CLng(b(2)) << 8) Or b(3)
    End Function
End Class
