<Collection("web")>
Public Class WebTests
    Private ReadOnly _web As WebHost

    Public Sub New(web As WebHost)
        _web = web
    End Sub

    <Fact>
    Public Sub J24_Scripts()
        Dim html As String = _web.Fetch("job.aspx?job=J24").Body
        Dim head As String = html.Substring(0, html.IndexOf("</head>"))
        Assert.Contains("src=""/a.js""", head)
        Assert.Contains("src=""/b.js?v=1&T1""", head)
        Assert.Contains("var headBlock = 1;", head)
        Assert.Contains("<meta name=""raw"" content=""1"">", head)
        Assert.Contains("var clientBlock = 1;", html)
        Assert.Contains("var startup = 1;", html)
        Assert.Contains("box1", html)
        Assert.Contains("box2", html)
        Assert.Contains("box4", html)
        Assert.Matches("<!--ajax:.*box3.*-->", html)
    End Sub

    <Fact>
    Public Sub J25_Styles()
        Dim html As String = _web.Fetch("job.aspx?job=J25").Body
        Dim head As String = html.Substring(0, html.IndexOf("</head>"))
        Assert.Contains(".a{color:red}", head)
        Assert.Contains(".b{color:blue}", head)
        Assert.Matches("href=""/s.css\?\d+""", head)
        Assert.Contains("href=""/t.css?T2""", head)
        Assert.Contains("/favicon.ico?T3", head)
    End Sub

    <Fact>
    Public Sub J26_InfoBox_Toasts()
        Dim html As String = _web.Fetch("job.aspx?job=J26").Body
        Assert.Contains("Saved!", html)
        Assert.Contains("Second toast", html)
    End Sub

    <Fact>
    Public Sub J27_jQueryUI_Dialogs()
        Dim html As String = _web.Fetch("job.aspx?job=J27").Body
        Dim head As String = html.Substring(0, html.IndexOf("</head>"))
        Assert.Contains("Really delete?", head)
        Assert.Contains("__doPostBack(""delete""", head.Replace("'", """"))
        Assert.Contains("window.location.replace('/next.aspx');", head)
        For Each text As String In {"Post back?", "Alert body", "Locked page", "Panel title", "Old panel title", "Toast in head", "Toast by manager"}
            Assert.Contains(text, html)
        Next
    End Sub

    <Fact>
    Public Sub J28_Notification_Boxes_Minified()
        Dim html As String = _web.Fetch("job.aspx?job=J28").Body
        Assert.Contains("Dialog message", html)
        Assert.Contains("Loading message", html)
    End Sub

    <Fact>
    Public Sub J31_Json_And_Jsonp()
        Dim reply As WebHost.Reply = _web.Fetch("job.aspx?job=J31")
        Assert.Contains("""Name"":""Ann""", reply.Body)
        Assert.Contains("2001/03/04", _web.Fetch("job.aspx?job=J31dt").Body)
        Assert.Equal("name=Bob", _web.Fetch("job.aspx?job=J31post", "data={""name"":""Bob""}").Body)
        Assert.StartsWith("done(", _web.Fetch("job.aspx?job=J31p&cb=done").Body)
        Assert.Equal(500, _web.Fetch("job.aspx?job=J31p&cb=alert(1)").Status)
    End Sub

    <Fact>
    Public Sub J33_ResponseBytes()
        Dim reply As WebHost.Reply = _web.Fetch("job.aspx?job=J33")
        Assert.Equal(New Byte() {&HEF, &HBB, &HBF, &HC3, &HA4, &H62, &H63}, reply.Bytes)
        Assert.StartsWith("Text/Plain", reply.Headers("Content-Type"), StringComparison.OrdinalIgnoreCase)
        Assert.Contains("attachment; filename=file.txt", reply.Headers("Content-Disposition"))
        Assert.Contains(_web.SiteDir.TrimEnd("/"c), _web.Fetch("job.aspx?job=J33path").Body)
    End Sub

    <Fact>
    Public Sub J39_Captchas()
        Dim reply As WebHost.Reply = _web.Fetch("job.aspx?job=J39")
        Assert.Equal("image/jpeg", reply.Headers("Content-Type").Split(";"c)(0))
        Using img As Drawing.Image = Drawing.Image.FromStream(New IO.MemoryStream(reply.Bytes))
            Assert.Equal(120, img.Width)
            Assert.Equal(60, img.Height)
        End Using
        Assert.Equal("stored", _web.Fetch("job.aspx?job=J39cache&guid=g1").Body)
        Dim cached As WebHost.Reply = _web.Fetch("captcha.ashx?guid=g1")
        Assert.Equal(200, cached.Status)
        Assert.Equal(&HFF, cached.Bytes(0))
        Assert.Equal("stored", _web.Fetch("job.aspx?job=J39cache&guid=g2&s=1").Body)
        Assert.Equal(200, _web.Fetch("captcha.ashx?guid=g2&s=1").Status)
        Assert.Equal(404, _web.Fetch("captcha.ashx?guid=none").Status)
        Assert.Equal(404, _web.Fetch("captcha.ashx").Status)
    End Sub

    <Fact>
    Public Sub J38_Resources_And_Fallbacks()
        ' ResponseString writes ahead of the page, which still renders after it.
        Dim body As String = _web.Fetch("job.aspx?job=J38").Body
        Dim parts As String() = body.Substring(0, body.IndexOf("<!DOCTYPE")).Split("|"c)
        Assert.Equal({"Hello from the resources", "(!*)lbl_Nothing", "Add user", "(!*)_general_999"}, parts)
    End Sub

    <Fact>
    Public Sub J40_Logs_Under_Site_Folder()
        Dim log As String = _web.Fetch("job.aspx?job=J40").Body
        Assert.Matches("\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\tname\tvalue", log)
        Assert.Contains("plain content", log)
        Assert.Matches("\d\d:\d\douter\r?\n.*\d\d:\d\dinner", log)
    End Sub

    <Fact>
    Public Sub J60_AssemblyVersion_Of_App_Code()
        Assert.StartsWith("1.0.0.0<!DOCTYPE", _web.Fetch("job.aspx?job=J60").Body)
    End Sub
End Class
