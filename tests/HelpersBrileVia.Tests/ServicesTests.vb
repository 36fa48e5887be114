Imports System.IO

''' <summary>
''' Tests in the "web" collection share one WebHost fixture and do not run in parallel, so they can
''' change its files one at a time.
''' </summary>
<Collection("web")>
Public Class ServicesTests
    Private ReadOnly _web As WebHost

    Public Sub New(web As WebHost)
        _web = web
    End Sub

    <Fact>
    Public Sub J56_EcbRates_From_StandIn_Feed()
        ' Job J56 prints one CODE=rate line per currency, separated by LF. The expected values and
        ' their order are those of the rates file in the services data folder.
        Dim rates As String() = _web.Fetch("job.aspx?job=J56").Body.Split(ChrW(10))
        Assert.Equal({"USD=1.0832", "JPY=162.45", "GBP=0.8574", "CHF=0.9421", "CZK=25.117"}, rates)

        ' A failing feed gives an empty list.
        Dim feed As String = Path.Combine(_web.ServicesDataDir, "eurofxref.csv")
        ' Renaming the rates file makes the feed fail. The Finally block renames it back, so later
        ' tests still find it.
        File.Move(feed, feed & ".off")
        Try
            Assert.Equal("", _web.Fetch("job.aspx?job=J56").Body)
        Finally
            File.Move(feed & ".off", feed)
        End Try
    End Sub

    <Fact>
    Public Sub J57_GeoIp_Services()
        ' Job J57 writes one pipe-separated line per lookup service, tagged app, rh and net, in
        ' that order. The query carries the IP to look up and the host's ServicesThumbprint.
        Dim lines As String() = _web.Fetch("job.aspx?job=J57&ip=8.8.8.8&thumb=" & _web.ServicesThumbprint).Body.Split(ChrW(10))
        Assert.Equal("app|OK|8.8.8.8|US|United States|CA|California|Mountain View|94035|37.386|-122.0838", lines(0))
        Assert.Equal("rh|OK|8.8.8.8|US|United States|CA|California|Mountain View|94035|37.386|-122.0838", lines(1))
        ' The net line has its own layout: IP, country code, city, time zone, a numeric field and
        ' latitude, with no status field.
        Assert.Equal("net|8.8.8.8|US|Mountain View|America/Los_Angeles|807|37.386", lines(2))

        Dim unknown As String() = _web.Fetch("job.aspx?job=J57&ip=10.1.2.3&thumb=" & _web.ServicesThumbprint).Body.Split(ChrW(10))
        ' A private-range address still reports OK, but with every text field empty and both
        ' coordinates 0.
        Assert.Equal("app|OK|10.1.2.3|||||||0|0", unknown(0))

        ' A non-OK status gives an empty object.
        Dim bad As String() = _web.Fetch("job.aspx?job=J57&ip=not-an-ip&thumb=" & _web.ServicesThumbprint).Body.Split(ChrW(10))
        Assert.Equal("app|0||||||||0|0", bad(0))
        Assert.Equal("rh|0||||||||0|0", bad(1))
        ' The net service does not follow the empty-object form: its line carries the name of the
        ' exception type instead.
        Assert.Equal("net|WebException", bad(2))
    End Sub
End Class

''' <summary>
''' Runs the HTTP helpers against the shared loopback host, using a static file written into its
''' site folder and the echo job.
''' </summary>
<Collection("web")>
Public Class HttpClientTests
    Private ReadOnly _web As WebHost

    Public Sub New(web As WebHost)
        _web = web
    End Sub

    <Fact>
    Public Sub J53_HttpClient_Against_Loopback()
        ' The file is written under the site folder, so the host serves it as static content at
        ' BaseUrl plus "static/page.txt".
        Dim staticDir As String = Path.Combine(_web.SiteDir, "static")
        Directory.CreateDirectory(staticDir)
        File.WriteAllText(Path.Combine(staticDir, "page.txt"), "static page")
        Dim url As String = _web.BaseUrl & "static/page.txt"
        ' ReadFromURL hands back the HTTP status through this ByRef variable.
        Dim status As Net.HttpStatusCode
        Assert.Equal("static page", HTTP.ReadFromURL(status, url, 10))
        Assert.Equal(Net.HttpStatusCode.OK, status)
        ' The overload that takes a user, a password and a further string argument must return the
        ' same page.
        Assert.Equal("static page", HTTP.ReadFromURL(status, url, "user", "pw", "", 10))
        ' A 404 gives an empty string instead of an exception, and status is still set to
        ' NotFound.
        Assert.Equal("", HTTP.ReadFromURL(status, _web.BaseUrl & "static/missing.txt", 10))
        Assert.Equal(Net.HttpStatusCode.NotFound, status)

        Using stream As Stream = HTTP.ReadStream(url, "", "", "")
            Assert.Equal("static page", New StreamReader(stream).ReadToEnd())
        End Using
        ' Nothing listens on port 1 of the loopback address, so ReadStream returns Nothing instead
        ' of throwing.
        Assert.Null(HTTP.ReadStream("http://127.0.0.1:1/", "", "", ""))
        ' The Stream overload URL-decodes what it reads: "+" becomes a space and "%26" becomes
        ' "&".
        Assert.Equal("a b&c", HTTP.ReadStream(New MemoryStream(Text.Encoding.UTF8.GetBytes("a+b%26c"))))

        Dim statusDesc As String = ""
        ' PostBytes hands back the status description through its last argument, and the echo job
        ' answers with "OK".
        HTTP.PostBytes(_web.BaseUrl & "job.aspx?job=echo", New Byte() {1, 2, 3}, statusDesc)
        Assert.Equal("OK", statusDesc)
        Dim answer As Byte() = Nothing
        Dim postStatus As Net.HttpStatusCode
        ' The echo job sends the posted body back, so answer must equal the three bytes sent.
        HTTP.RequestPostFromURL(_web.BaseUrl & "job.aspx?job=echo", New Byte() {4, 5, 6}, 10, answer, postStatus, Nothing)
        Assert.Equal(Net.HttpStatusCode.OK, postStatus)
        Assert.Equal(New Byte() {4, 5, 6}, answer)
        Dim postError As Exception = Nothing
        ' Posting to a static file fails. The call reports InternalServerError and hands the
        ' WebException back in postError instead of throwing.
        HTTP.RequestPostFromURL(_web.BaseUrl & "static/page.txt", New Byte() {1}, 10, answer, postStatus, postError)
        Assert.Equal(Net.HttpStatusCode.InternalServerError, postStatus)
        Assert.IsType(Of Net.WebException)(postError)

        Dim contentType As String = ""
        ' Each call gives its connection back, so a third call to the host is not left waiting.
        For i As Integer = 1 To 3
            ' Each call is given a 5-second timeout, so a connection left held by an earlier call
            ' would show up as a failure within the loop.
            Assert.Equal("static page", Text.Encoding.UTF8.GetString(HTTP.RequestBytes(url, "", "", "", 5, contentType)))
        Next
        ' contentType is filled from the response, so after the loop it holds the static file's
        ' type.
        Assert.Equal("text/plain", contentType)
        ' A missing file gives Nothing here instead of an empty array.
        Assert.Null(HTTP.RequestBytes(_web.BaseUrl & "static/missing.txt", "", "", "", 10, contentType))

        Dim saved As String = Path.GetTempFileName()
        ' The target is first filled with 2000 zero bytes. The content check then proves that the
        ' download replaces the whole file instead of writing over its start.
        File.WriteAllBytes(saved, New Byte(1999) {})
        Assert.True(HTTP.DownloadFromURL(url, saved))
        Assert.Equal("static page", File.ReadAllText(saved))
        ' Without a target path, the downloaded bytes are returned, and a 404 gives Nothing.
        Assert.Equal("static page", Text.Encoding.UTF8.GetString(HTTP.DownloadFromURL(url)))
        Assert.Null(HTTP.DownloadFromURL(_web.BaseUrl & "static/missing.txt"))
        Dim html As String = Path.GetTempFileName()
        File.WriteAllBytes(html, New Byte(1999) {})
        ' SaveHTML is checked the same way, against a target that already holds zero bytes.
        Assert.True(HTTP.SaveHTML(url, html))
        Assert.Equal("static page", File.ReadAllText(html))
    End Sub

    <Fact>
    Public Sub QueryHelpers()
        Dim query As String = "?a=1&ab=3&b=2"
        ' GetQueryString changes query in place. It cuts "?a=1" but keeps the "&" that follows,
        ' and leaves "ab=3" alone because names are matched whole.
        HTTP.GetQueryString(query, "a")
        Assert.Equal("&ab=3&b=2", query)
        Assert.Equal("2", HTTP.GetQueryParamValue("a=1&b=2", "b", ""))
        ' An absent name gives Nothing, even though "" is passed as the third argument.
        Assert.Null(HTTP.GetQueryParamValue("a=1", "x", ""))
        ' Replaced values are URL-encoded, with a space becoming "+". The rebuilt string starts
        ' with "?" even though the input had none.
        Assert.Equal("?a=1&b=x+y", HTTP.ReplaceQueryParam("a=1&b=2", "b", "x y"))
        Assert.Equal("?b=2", HTTP.RemoveQueryParam("a=1&b=2", "a"))
        ' Removing the only parameter leaves just "?".
        Assert.Equal("?", HTTP.RemoveQueryParam("a=1", "a"))
    End Sub
End Class

Public Class EMailTests
    <Fact>
    Public Sub J54_SendMail_To_Smtp_Sink()
        ' The sink listens on a port it chooses and records each message it receives. Stop in the
        ' Finally block releases it even when an assertion fails.
        Dim sink As New WebServices.SmtpSink()
        Dim port As Integer = sink.Start()
        Try
            ' A sender display name with a non-ASCII letter, along with the subject below, makes
            ' the mail carry encoded header words.
            Dim smtp As New Structures.SMTP("127.0.0.1", port, False, "user", "pw", "shop@example.com", "Shöp")
            ' The three EmailReceiver constructors are used: type, address and name; a type string
            ' "cc" with the name before the address; and type plus address with no name.
            Dim receivers As New List(Of EMail.EmailReceiver) From {
                New EMail.EmailReceiver(EMail.EmailReceiverType.To, "ann@example.com", "Ann"),
                New EMail.EmailReceiver("cc", "Bob", "bob@example.com"),
                New EMail.EmailReceiver(EMail.EmailReceiverType.BCC, "eve@example.com")}
            Dim attachment As New EMail.EmailAttachment("report.bin", 3, New Byte() {7, 8, 9})
            Dim err As String = ""
            ' err is passed as the assertion message, so a failed send shows the reason it gave.
            Assert.True(EMail.SendMail(smtp, receivers, "Grüße", "<p>Körper</p>", New List(Of EMail.EmailAttachment) From {attachment}, err), err)

            Dim message As WebServices.SmtpSink.Message = sink.Messages.Single()
            Assert.Equal("shop@example.com", message.Sender)
            ' The envelope must list all three recipients, including the BCC one. They are sorted
            ' before comparing because their order is not fixed. The BCC address must still be
            ' absent from the message text.
            Assert.Equal({"ann@example.com", "bob@example.com", "eve@example.com"}, message.Recipients.OrderBy(Function(r) r).ToArray())
            Dim mail As String = message.Data
            Assert.DoesNotContain("eve@example.com", mail)
            Assert.Matches("(?m)^To: ""?Ann""? <ann@example.com>", mail)
            Assert.Matches("(?m)^Cc: ""?Bob""? <bob@example.com>", mail)
            ' The Subject value is taken up to the CR that ends its line, then decoded before it
            ' is compared.
            Assert.Equal("Grüße", DecodeWords(Text.RegularExpressions.Regex.Match(mail, "(?m)^Subject: (.*)\r$").Groups(1).Value))
                ' The HTML part may arrive base64 or quoted-printable; DecodePart handles either.
                Assert.Contains("<p>Körper</p>", DecodePart(mail, "text/html"))
            Assert.Contains("report.bin", mail)
            ' The attachment's part body is base64, and Trim drops the line breaks around it.
            Assert.Equal(New Byte() {7, 8, 9}, Convert.FromBase64String(PartBody(mail, "report.bin").Trim()))
        Finally
            sink.Stop()
        End Try

        Dim refused As String = ""
        ' A free port has no listener, so the connection fails. SendMail then returns False and
        ' leaves a non-empty message in refused.
        Assert.False(EMail.SendMail(New Structures.SMTP("127.0.0.1", WebHost.FreePort(), False, "", "", "a@b.c", "A"), New List(Of EMail.EmailReceiver) From {New EMail.EmailReceiver(EMail.EmailReceiverType.To, "x@y.z")}, "s", "b", Nothing, refused))
        Assert.NotEqual("", refused)
    End Sub

    ''' <summary>Decodes RFC 2047 encoded words (B and Q) of a header value.</summary>
    Private Shared Function DecodeWords(value As String) As String
        ' Encoded words separated by a single space are first joined, since that space is not part
        ' of the text. Each word's charset selects the encoding: B means base64, and Q means
        ' quoted-printable with "_" standing for a space.
        Return Text.RegularExpressions.Regex.Replace(value.Replace("?= =?", "?==?"), "=\?([^?]+)\?([BbQq])\?([^?]*)\?=", Function(m)
                                                                                                                         Dim enc As Text.Encoding = Text.Encoding.GetEncoding(m.Groups(1).Value)
                                                                                                                         If m.Groups(2).Value.ToUpper() = "B" Then Return enc.GetString(Convert.FromBase64String(m.Groups(3).Value))
                                                                                                                         Return DecodeQuoted(m.Groups(3).Value.Replace("_", " "), enc)
                                                                                                                     End Function)
    End Function

    Private Shared Function DecodeQuoted(value As String, enc As Text.Encoding) As String
        Dim bytes As New List(Of Byte)
        ' Soft line breaks ("=" before CRLF) are removed before decoding.
        value = value.Replace("=" & vbCrLf, "")
        Dim i As Integer = 0
        While i < value.Length
            ' "=XX" becomes one byte, and any other character is encoded with enc. Bytes are
            ' gathered first so that multi-byte sequences decode together: "K=C3=B6rper" in UTF-8
            ' gives "Körper".
            If value(i) = "="c AndAlso i + 3 <= value.Length AndAlso Uri.IsHexDigit(value(i + 1)) Then
                bytes.Add(Convert.ToByte(value.Substring(i + 1, 2), 16))
                i += 3
            Else
                bytes.AddRange(enc.GetBytes(value(i).ToString()))
                i += 1
            End If
        End While
        Return enc.GetString(bytes.ToArray())
    End Function

    ''' <summary>The body of the MIME part whose headers mention marker.</summary>
    Private Shared Function PartBody(mail As String, marker As String) As String
        ' Finds the first occurrence of marker, skips to the blank line that ends that part's
        ' headers, and reads up to the next CRLF followed by "--", or to the end of mail when
        ' there is none.
        Dim headerAt As Integer = mail.IndexOf(marker, StringComparison.OrdinalIgnoreCase)
        Dim bodyAt As Integer = mail.IndexOf(vbCrLf & vbCrLf, headerAt) + 4
        Dim endAt As Integer = mail.IndexOf(vbCrLf & "--", bodyAt)
        Return mail.Substring(bodyAt, If(endAt < 0, mail.Length, endAt) - bodyAt)
    End Function

    Private Shared Function DecodePart(mail As String, contentType As String) As String
        Dim headerAt As Integer = mail.IndexOf("Content-Type: " & contentType, StringComparison.OrdinalIgnoreCase)
        ' Only the part's own header block is searched, so the transfer encoding of another part
        ' cannot be picked up.
        Dim headers As String = mail.Substring(headerAt, mail.IndexOf(vbCrLf & vbCrLf, headerAt) - headerAt)
        Dim body As String = PartBody(mail, "Content-Type: " & contentType)
        ' Base64 lines are joined before decoding. A body with neither encoding is returned as it
        ' is.
        If headers.Contains("base64") Then Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(body.Replace(vbCrLf, "")))
        If headers.Contains("quoted-printable") Then Return DecodeQuoted(body, Text.Encoding.UTF8)
        Return body
    End Function
End Class
