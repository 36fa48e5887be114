''' <summary>
''' Integration tests that request job.aspx with a job key, sometimes with a query, a POST body or
''' request settings, and assert on the rendered HTML, headers, bytes or status of the live site.
''' xUnit injects the one WebHost of the "web" collection, so every test shares one site, one cookie
''' container and one services server. Many tests cut the page at the first "&lt;/head&gt;" to check
''' that scripts, styles and functions landed in the head, then search the whole page for text
''' emitted later.
''' </summary>
<Collection("web")>
Public Class WebTests
    ''' <summary>
    ''' Shared fixture, not one per test, so session state from earlier requests may be present.
    ''' </summary>
    Private ReadOnly _web As WebHost

    Public Sub New(web As WebHost)
        _web = web
    End Sub

    <Fact>
    Public Sub J24_Scripts()
        Dim html As String = _web.Fetch("job.aspx?job=J24").Body
        ' Text before the first "</head>"; if the page has none, IndexOf returns -1 and Substring
        ' throws, failing the test.
        Dim head As String = html.Substring(0, html.IndexOf("</head>"))
        Assert.Contains("src=""/a.js""", head)
        Assert.Contains("src=""/b.js?v=1&T1""", head)
        ' A block registered twice under one key is written once.
        Assert.Single(Text.RegularExpressions.Regex.Matches(head, "var headBlock = 1;"))
        Assert.Single(Text.RegularExpressions.Regex.Matches(head, "<meta name=""raw"" content=""1"">"))
        Assert.Contains("var clientBlock = 1;", html)
        Assert.Contains("var startup = 1;", html)
        Assert.Contains("box1", html)
        Assert.Contains("box2", html)
        Assert.Contains("box4", html)
        Assert.Contains("box5", html)
        ' VB literals have no escapes, so this expects the output to hold a backslash before the n
        ' and two backslashes, the JavaScript escaping of a newline and a backslash.
        Assert.Contains("getElementById('box6').innerHTML = 'six\n\\';", html)
        ' .* does not cross line breaks under default options, so box3 must sit in the same
        ' single-line comment that starts with ajax:.
        Assert.Matches("<!--ajax:.*box3.*-->", html)
    End Sub

    <Fact>
    Public Sub J25_Styles()
        Dim html As String = _web.Fetch("job.aspx?job=J25").Body
        Dim head As String = html.Substring(0, html.IndexOf("</head>"))
        Assert.Contains(".a{color:red}", head)
        ' Single tells a rule emitted once from one emitted twice, which Contains would not.
        Assert.Single(Text.RegularExpressions.Regex.Matches(head, "\.b\{color:blue\}"))
        ' Any numeric query suffix is accepted, as its value is not fixed.
        Assert.Matches("href=""/s.css\?\d+""", head)
        Assert.Contains("href=""/t.css?T2""", head)
        Assert.Contains("/favicon.ico?T3", head)
    End Sub

    <Fact>
    Public Sub J26_InfoBox_Toasts()
        Dim html As String = _web.Fetch("job.aspx?job=J26").Body
        Dim head As String = html.Substring(0, html.IndexOf("</head>"))
        ' The function must be defined exactly once in the head, while the page below calls it
        ' more than once.
        Assert.Single(Text.RegularExpressions.Regex.Matches(head, "function showInfobox2\("))
        Assert.Contains(".toastok {", head)
        Assert.Contains("addClass('infobox2').addClass(type==0?'toastok':'toastbad')", head)
        Assert.Contains("showInfobox2('form', 'Saved!', 0, 3000);", html)
        Assert.Contains("showInfobox2('#box', 'Second toast', 0, 3000);", html)
        ' Expects the JavaScript-escaped forms of CR, LF and a backslash, written literally since
        ' VB strings have no escapes.
        Assert.Contains("showInfobox2('form', 'Line one\r\nC:\\dir', 0, 3000);", html)
        Assert.Contains("if (!container.length) container = $('form');", head)
    End Sub

    <Fact>
    Public Sub J27_jQueryUI_Dialogs()
        Dim html As String = _web.Fetch("job.aspx?job=J27").Body
        Dim head As String = html.Substring(0, html.IndexOf("</head>"))
        Assert.Contains("Really delete?", head)
        ' Single quotes are turned into double ones so either quoting of the argument matches.
        Assert.Contains("__doPostBack(""cph$delete""", head.Replace("'", """"))
        Assert.Contains("window.location.replace('/next.aspx');", head)
        Assert.Contains(".html('It\u0027s\nlate')", head)
        Assert.Contains("showInfobox('It\u0027s done', 1, '', 2000)", html)
        For Each text As String In {"Post back?", "Alert body", "Locked page", "Panel title", "Old panel title", "Toast in head", "Toast by manager"}
            Assert.Contains(text, html)
        Next
    End Sub

    <Fact>
    Public Sub J28_Notification_Boxes_Minified()
        Dim html As String = _web.Fetch("job.aspx?job=J28").Body
        Dim head As String = html.Substring(0, html.IndexOf("</head>"))
        ' Minified: white space and the long parameter names are gone.
        Assert.Contains(".akoverlay,.akdialog{top:0;left:0;", head)
        Assert.Contains("function akDialogShow(", head)
        Assert.Contains("function akLoadingShow(", head)
        Assert.DoesNotContain("hide_after_seconds", head)
        Assert.Contains("Dialog message", html)
        ' The message is HTML-encoded inside the call, so even the closing script tag in it
        ' appears as entities.
        Assert.Contains("akDialogShow('&lt;b&gt;1 &lt; 2&lt;/b&gt;&lt;/script&gt;', false, 0);", html)
        Assert.Contains(".find("".dialog_box"").html(", head)
        Assert.Contains("Loading message", html)
    End Sub

    <Fact>
    Public Sub J31_Json_And_Jsonp()
        Dim reply As WebHost.Reply = _web.Fetch("job.aspx?job=J31")
        Assert.Contains("""Name"":""Ann""", reply.Body)
        Assert.Contains("2001/03/04", _web.Fetch("job.aspx?job=J31dt").Body)
        ' A form field named data carries the JSON; the echoed reply holds just the name.
        Assert.Equal("name=Bob", _web.Fetch("job.aspx?job=J31post", "data={""name"":""Bob""}").Body)
        ' The raw body is sent unencoded, and the expected text keeps the plus and percent signs
        ' exactly as sent.
        Assert.Equal("name=B+b 100%", _web.Fetch("job.aspx?job=J31post", "{""name"":""B+b 100%""}").Body)
        Assert.StartsWith("done(", _web.Fetch("job.aspx?job=J31p&cb=done").Body)
        ' An invalid callback name must yield status 500 with an ArgumentException in the error
        ' page, which Fetch returns instead of throwing.
        Dim badCallback As WebHost.Reply = _web.Fetch("job.aspx?job=J31p&cb=alert(1)")
        Assert.Equal(500, badCallback.Status)
        Assert.Contains("System.ArgumentException", badCallback.Body)
    End Sub

    <Fact>
    Public Sub J33_ResponseBytes()
        Dim reply As WebHost.Reply = _web.Fetch("job.aspx?job=J33")
        ' Bytes are compared exactly, so the UTF-8 byte-order mark EF BB BF must come first,
        ' before the content bytes.
        Assert.Equal(New Byte() {&HEF, &HBB, &HBF, &HC3, &HA4, &H62, &H63}, reply.Bytes)
        ' Compared without case, since the header's casing may vary.
        Assert.StartsWith("Text/Plain", reply.Headers("Content-Type"), StringComparison.OrdinalIgnoreCase)
        Assert.Contains("attachment; filename=file.txt", reply.Headers("Content-Disposition"))
        Assert.Equal(New Byte() {&HEF, &HBB, &HBF, &H6F, &H6B}, _web.Fetch("job.aspx?job=J33short").Bytes)
        ' The page must print the site's folder; a trailing slash on SiteDir would not matter.
        Assert.Contains(_web.SiteDir.TrimEnd("/"c), _web.Fetch("job.aspx?job=J33path").Body)
    End Sub

    <Fact>
    Public Sub J39_Captchas()
        Dim reply As WebHost.Reply = _web.Fetch("job.aspx?job=J39")
        ' Only the media type before any ;charset part is compared.
        Assert.Equal("image/jpeg", reply.Headers("Content-Type").Split(";"c)(0))
        Using img As Drawing.Image = Drawing.Image.FromStream(New IO.MemoryStream(reply.Bytes))
            Assert.Equal(120, img.Width)
            Assert.Equal(60, img.Height)
        End Using
        ' J39cache stores an image under the guid g1, which captcha.ashx then serves on a later
        ' request.
        Assert.Equal("stored", _web.Fetch("job.aspx?job=J39cache&guid=g1").Body)
        Dim cached As WebHost.Reply = _web.Fetch("captcha.ashx?guid=g1")
        Assert.Equal(200, cached.Status)
        Assert.Equal(&HFF, cached.Bytes(0))
        Assert.Equal("stored", _web.Fetch("job.aspx?job=J39cache&guid=g2&s=1").Body)
        Assert.Equal(200, _web.Fetch("captcha.ashx?guid=g2&s=1").Status)
        ' An unknown guid and a missing guid both give 404.
        Assert.Equal(404, _web.Fetch("captcha.ashx?guid=none").Status)
        Assert.Equal(404, _web.Fetch("captcha.ashx").Status)
    End Sub

    <Fact>
    Public Sub J38_Resources_And_Fallbacks()
        ' ResponseString writes ahead of the page, which still renders after it.
        Dim body As String = _web.Fetch("job.aspx?job=J38").Body
        ' Everything before the doctype is the text written ahead of the page, joined with "|",
        ' giving five pieces: found resources print their text, and missing keys print (!*)
        ' followed by the key.
        Dim parts As String() = body.Substring(0, body.IndexOf("<!DOCTYPE")).Split("|"c)
        Assert.Equal({"Hello from the resources", "(!*)lbl_Nothing", "Hello from the resources", "Add user", "(!*)_general_999"}, parts)
    End Sub

    <Fact>
    Public Sub J40_Logs_Under_Site_Folder()
        Dim log As String = _web.Fetch("job.aspx?job=J40").Body
        ' One log line is a date, a time, a tab, the name, a tab and the value.
        Assert.Matches("\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\tname\tvalue", log)
        Assert.Contains("plain content", log)
        ' The outer entry, a line break of either kind, then the inner one, each right after an
        ' hh:mm stamp.
        Assert.Matches("\d\d:\d\douter\r?\n.*\d\d:\d\dinner", log)
    End Sub

    <Fact>
    Public Sub J60_AssemblyVersion_Of_App_Code()
        ' The version is written ahead of the page, so it sits directly before the doctype.
        Assert.StartsWith("1.0.0.0<!DOCTYPE", _web.Fetch("job.aspx?job=J60").Body)
    End Sub

    <Fact>
    Public Sub J29_ModalCss_And_InputFilter()
        Dim html As String = _web.Fetch("job.aspx?job=J29").Body
        Assert.Contains("url('/img/close.png')", html)
        Assert.Contains("$('#cph_amount').ak_InputFilter(1);", html)
    End Sub

    <Fact>
    Public Sub J30_jQueryAjax_And_PostData()
        Dim lines As String() = _web.Fetch("job.aspx?job=J30", "data=" & Uri.EscapeDataString("{""name"":""Zoe""}")).Body.Split(ChrW(10))
        Assert.Contains("type: 'POST', dataType: 'json'", lines(0))
        Assert.Contains("url: '/api.aspx', timeout: 5*1000, success: function(data, status){ ok() }", lines(0))
        Assert.DoesNotContain("type:", lines(1))
        Assert.Contains("timeout: 10*1000", lines(1))
        Assert.Equal("console.log('Public Shared Function jQueryAjax() > empty request uri!');", lines(2))
        Assert.Equal("posted=Zoe", lines(3))
        ' Sent unescaped, the plus sign must still come back as a plus.
        Assert.EndsWith("posted=Z+e", _web.Fetch("job.aspx?job=J30", "{""name"":""Z+e""}").Body)
    End Sub

    <Fact>
    Public Sub J32_Xml_Responses()
        Dim page As WebHost.Reply = _web.Fetch("job.aspx?job=J32")
        Assert.StartsWith("text/xml", page.Headers("Content-Type"))
        ' All white space is removed first, so indentation and line breaks in the XML do not
        ' matter.
        Assert.Contains("<root><items><a>1</a><b><c>2</c></b></items></root>", Text.RegularExpressions.Regex.Replace(page.Body, "\s", ""))
        Dim cors As WebHost.Reply = _web.Fetch("job.aspx?job=J32cors")
        Assert.Equal("*", cors.Headers("Access-Control-Allow-Origin"))
        Assert.Contains("<cors />", cors.Body)
        Dim download As WebHost.Reply = _web.Fetch("job.aspx?job=J32download")
        Assert.Contains("filename=export.xml", download.Headers("Content-Disposition"))
        ' The download starts with EF, the first byte of the UTF-8 byte-order mark.
        Assert.Equal(&HEF, download.Bytes(0))
        Assert.Contains("<download />", download.Body)
    End Sub

    <Fact>
    Public Sub J34_Request_Facts()
        ' The request's Host is set to localhost and a forwarded host is added; Fetch applies this
        ' before its own settings.
        Dim body As String = _web.Fetch("job.aspx?job=J34", Nothing, Sub(r)
                                                                        r.Host = "localhost"
                                                                        r.Headers("X-Forwarded-Host") = "example.org"
                                                                    End Sub).Body
        Assert.StartsWith("Server Variables Collection", body)
        Assert.Contains("HTTP_X_FORWARDED_HOST: example.org", body)
        Assert.Contains("<td><b>HTTP_HOST</b></td><td>localhost</td>", body)
        ' URL building swaps in the forwarded host in place of the request host.
        Assert.Contains("replaced=http://example.org/x", body)
        Assert.Contains("local=127.0.0.1", body)
        ' Url.Authority carries the server's port, and the manual port goes after it.
        Assert.Matches("base=http://localhost(:\d+)?/page.aspx", body)
        Assert.Matches("basePort=http://localhost(:\d+)?:8443/p", body)
        ' An old Firefox user agent counts as supported; curl below does not and must get the
        ' warning alert.
        Dim firefox As String = _web.Fetch("job.aspx?job=J34browser", Nothing, Sub(r) r.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 5.1; en-US; rv:1.8.1) Gecko/20061010 Firefox/2.0").Body
        Assert.Contains("supported=True", firefox)
        Dim unknown As String = _web.Fetch("job.aspx?job=J34browser", Nothing, Sub(r) r.UserAgent = "curl/8.0").Body
        Assert.Contains("supported=False", unknown)
        Assert.Contains("alert('You are using a not supported browser!", unknown)
    End Sub

    <Fact>
    Public Sub J35_Controls()
        ' %24 decodes to $, so the posted field is cph$check; the page later reports one checked
        ' box.
        Dim html As String = _web.Fetch("job.aspx?job=J35", "cph%24check=on").Body
        Assert.Contains("<option selected=""selected"" value=""2"">Two</option>", html)
        Assert.Contains("<option selected=""selected"" value=""y"">Y</option>", html)
        ' Alternatives accept either attribute order, since markup order is not fixed.
        Assert.Matches("id=""radios_1""[^>]*value=""b""[^>]*checked=""checked""|value=""b""[^>]*checked=""checked""", html)
        Assert.DoesNotMatch("value=""a""[^>]*checked=""checked""", html)
        Assert.Matches("<input[^>]*class=""btn""", html)
        Assert.Matches("<input[^>]*type=""password""[^>]*maxlength=""10""|<input[^>]*maxlength=""10""[^>]*type=""password""", html)
        Assert.Contains("<p id=""validator"">name|<img src=""../../images/ico16_false.png""", html)
        Assert.Contains("$('#cph_info')", html)
        Assert.Matches("<a[^>]*class=""obnorel_menu_li home""[^>]*href=""/home.aspx""|<a[^>]*href=""/home.aspx""[^>]*class=""obnorel_menu_li home""", html)
        Assert.Contains("/child.aspx", html)
        Assert.Matches("<a[^>]*class=""v""[^>]*>Vertical</a>", html)
        Assert.Contains("<p id=""found"">2</p>", html)
        Assert.Contains("<p id=""checked"">1</p>", html)
    End Sub

    <Fact>
    Public Sub J37_Rights_And_Clearing()
        ' rights=7 redirects; rights=5 keeps the form but replaces the content with a message;
        ' list mode without a content holder puts the message first with no form; common mode
        ' alerts; none shows the content.
        Dim redirect As WebHost.Reply = _web.Fetch("job.aspx?job=J37&mode=agent&rights=7")
        Assert.Equal(302, redirect.Status)
        Assert.Equal("/allowed.aspx", redirect.Headers("Location"))
        Dim cleared As String = _web.Fetch("job.aspx?job=J37&mode=agent&rights=5").Body
        Assert.Contains("No rights here", cleared)
        Assert.DoesNotContain("secret content", cleared)
        Assert.Contains("<form", cleared)
        Dim noCph As String = _web.Fetch("job.aspx?job=J37&mode=list&cph=0").Body
        Assert.StartsWith("No rights either", noCph)
        Assert.DoesNotContain("secret content", noCph)
        Assert.DoesNotContain("<form", noCph)
        Dim denied As String = _web.Fetch("job.aspx?job=J37&mode=common").Body
        Assert.Contains("alert('Denied!');", denied)
        Assert.DoesNotContain("secret content", denied)
        Assert.Contains("secret content", _web.Fetch("job.aspx?job=J37&mode=none").Body)

        ' The third argument holds "3;4"; asking for 5 alone fails, while adding 4, which appears
        ' in that field, passes.
        Dim agent As New Structures.Agent("g", Enums.AgentType.SupportTicketCustomer, "3;4", "", "A", "B", "", Now, "", 0, "", Enums.Language.eng)
        Assert.False(PageRights.HasRight(agent, 5))
        Assert.True(PageRights.HasRight(agent, 5, 4))
        ' The same check on a list holding 2: asking for 1 fails, and adding 2 makes it pass.
        Assert.False(PageRights.HasRight(False, New ArrayList From {2}, 1))
        Assert.True(PageRights.HasRight(False, New ArrayList From {2}, 1, 2))
    End Sub

    <Fact>
    Public Sub J50_RequestImage_Thumbnail()
        ' A 200 by 100 PNG is written under SiteDir/static, which the web server serves as a file;
        ' the job loads it by URL and must return a 40 by 20 PNG, keeping the 2:1 ratio.
        IO.Directory.CreateDirectory(IO.Path.Combine(_web.SiteDir, "static"))
        Using bmp As New Drawing.Bitmap(200, 100)
            bmp.Save(IO.Path.Combine(_web.SiteDir, "static", "pic.png"), Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim reply As WebHost.Reply = _web.Fetch("job.aspx?job=J50&url=" & Uri.EscapeDataString(_web.BaseUrl & "static/pic.png"))
        Assert.Equal("image/png", reply.Headers("Content-Type").Split(";"c)(0))
        Using img As Drawing.Image = Drawing.Image.FromStream(New IO.MemoryStream(reply.Bytes))
            Assert.Equal(40, img.Width)
            Assert.Equal(20, img.Height)
        End Using
    End Sub
End Class
