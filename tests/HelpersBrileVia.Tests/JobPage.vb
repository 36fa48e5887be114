Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

''' <summary>
''' The test site's page: it builds a head and a form as an .aspx page would, then calls the
''' library the way a site does for the job named in ?job=.
''' </summary>
Public Class JobPage
    Inherits Page
    Implements SessionState.IRequiresSessionState

    ''' <summary>
    ''' Set in OnInit; jobs that need a ScriptManager add it here, and the form's ID "form1" is the
    ''' one J27 passes to RegisterDialogControl.
    ''' </summary>
    Protected SiteForm As HtmlForm
    ''' <summary>
    ''' The container that jobs add their controls to; its ID depends on ?cph.
    ''' </summary>
    Protected Container As ContentPlaceHolder

    Protected Overrides Sub OnInit(e As EventArgs)
        ' The tree is built by hand as literal, head, form, literal. The HtmlHead control gives
        ' the page a Header that the script and style helpers can register into.
        Controls.Add(New LiteralControl("<!DOCTYPE html><html>"))
        Controls.Add(New HtmlHead())
        SiteForm = New HtmlForm() With {.ID = "form1"}
        ' ?cph=0 names the container "main", anything else "cph", so a job can be run under either
        ' container ID.
        Container = New ContentPlaceHolder() With {.ID = If(Request.QueryString("cph") = "0", "main", "cph")}
        SiteForm.Controls.Add(Container)
        Controls.Add(SiteForm)
        Controls.Add(New LiteralControl("</html>"))
        ' The base call comes after the tree is built, so the controls already exist when
        ' initialisation goes on.
        MyBase.OnInit(e)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Dim q As Specialized.NameValueCollection = Request.QueryString
        ' Every request with a port parameter goes to DbJobs.Handle; the database tests always
        ' send one, and their job names (J16 to J23) match none of the cases below.
        If q("port") IsNot Nothing Then DbJobs.Handle(Context, q)
        Select Case q("job")
            Case "ping"
                Response.Write("pong")
                ' Response.End stops the request here, so the body is only "pong" and no page
                ' markup is rendered.
                Response.End()
            Case "J24"
                Scripts.RegisterFileHeader(Me, "~/a.js", False)
                Scripts.RegisterFileHeader(Me, "/b.js?v=1", "T1")
                ' Each block is registered twice under the same key, so the output shows how a
                ' repeated key is handled.
                For i As Integer = 1 To 2
                    Scripts.RegisterBlockHeader("var headBlock = 1;", "head")
                    Scripts.RegisterBlockHeader_WithoutScriptTAG("<meta name=""raw"" content=""1"">", "raw")
                Next
                Scripts.RegisterClientScriptBlock("var clientBlock = 1;", "k1")
                Scripts.RegStartupScript("var startup = 1;")
                ' The calls below vary the manager (none, Nothing, a FakeAjaxManager) and put an
                ' apostrophe, a line feed and a backslash into the content to show how each is
                ' escaped.
                Scripts.SetInnerHTML("box1", "<b>it's</b>", "cls", True)
                Scripts.SetInnerHTML(Nothing, "box2", "two", "cls", False)
                ' FakeAjaxManager publishes its script list in Context.Items, so Render appends
                ' whatever this call adds to it.
                Scripts.SetInnerHTML(New FakeAjaxManager(), "box3", "three", "cls", False)
                Scripts.SetInnerHTML("box4", "four", "cls", False, False)
                Scripts.SetInnerHTML("box5", "five", "cls", False, False)
                Scripts.SetInnerHTML("box6", "six" & vbLf & "\", "cls", False)
            Case "J25"
                Styles.RegisterStyleBlock(".a{color:red}")
                ' The same block is registered twice under key "k".
                Styles.RegisterStyleBlock(New Text.StringBuilder(".b{color:blue}"), "k")
                Styles.RegisterStyleBlock(New Text.StringBuilder(".b{color:blue}"), "k")
                Styles.RegisterStyleFile(Me, "~/s.css", True)
                Styles.RegisterStyleFile(Me, "/t.css", "T2")
                Styles.RegisterFavIcon(Me, "~/favicon.ico", "T3")
            Case "J26"
                InfoBox.Init(1, "toastbox", "toastok", "toastbad")
                ' Init runs twice with the same arguments, so the output shows the effect of a
                ' repeated Init.
                InfoBox.Init(1, "toastbox", "toastok", "toastbad")
                InfoBox.ShowInfobox("Saved!", InfoBox.InfoBoxType.Info, 3)
                InfoBox.ShowInfobox2("#box", "Second toast", InfoBox.InfoBoxType.Info, 3)
                ' A CRLF and a backslash in the message test escaping into script.
                InfoBox.ShowInfobox("Line one" & vbCrLf & "C:\dir", InfoBox.InfoBoxType.Info, 3)
            Case "J28"
                ' A ScriptManager has to sit inside the server form, so it goes into SiteForm
                ' rather than onto the page.
                SiteForm.Controls.Add(New ScriptManager())
                Notification.DialogBox.InitDialogBox()
                Notification.DialogBox.ShowDialogBox("Dialog message", True)
                ' The message holds "<" and a closing script tag, so it must be encoded before it
                ' is written into a script block.
                Notification.DialogBox.ShowDialogBox("<b>1 < 2</b></script>", False)
                Notification.LoadingBox.InitLoadingBox()
                Notification.LoadingBox.ShowLoadingBox("Loading message")
            Case "J31"
                ' VB date literals read month first, so #3/4/2001# is 4 March 2001.
                json.ResponseJSonObject(New With {.Name = "Ann", .Born = #3/4/2001#})
            Case "J31dt"
                json.ResponseJSonObject(New With {.Born = #3/4/2001#}, "yyyy/MM/dd")
            Case "J31post"
                ' The POST body is read as a dictionary; a body without a "name" key makes the
                ' indexer throw KeyNotFoundException.
                Dim posted As Dictionary(Of String, String) = json.DeserializeIncomingPostData(Of Dictionary(Of String, String))()
                Response.Write("name=" & posted("name"))
                Response.End()
            Case "J31p"
                ' The callback name is taken as given from ?cb.
                jsonp.ResponseJSonpObject(New With {.A = 1}, q("cb"))
            Case "J33"
                HTTP.ResponseBYTE("äbc", "file.txt", HTTP.ResponseType.Application_Octet__Stream, Text.Encoding.UTF8, True)
            Case "J33short"
                HTTP.ResponseBYTE("ok", "short.txt", HTTP.ResponseType.Application_Octet__Stream, Text.Encoding.UTF8, True)
            Case "J33path"
                HTTP.ResponseString(HTTP.GetPhysicalApplicationPath())
            Case "J27"
                SiteForm.Controls.Add(New ScriptManager())
                Dim button As New Button() With {.ID = "delete"}, leave As New Button() With {.ID = "leave"}
                Container.Controls.Add(button)
                Container.Controls.Add(leave)
                Dim late As New Button() With {.ID = "late"}
                Container.Controls.Add(late)
                ' "late" is registered first and its message holds an apostrophe and a line feed;
                ' the other two buttons differ in the flags and the redirect URL passed.
                jQueryUI.RegisterDialogConfirm(late, "It's" & vbLf & "late", "Go", "Stay", False, "", "", False)
                jQueryUI.RegisterDialogConfirm(button, "Really delete?", "Yes", "No", True, "", "", True)
                jQueryUI.RegisterDialogConfirm(leave, "Leave now?", "Go", "Stay", False, "", "/next.aspx", False)
                jQueryUI.RegisterDialogConfirmPostBack2("b2", "b2$unique", "Post back?", "Ok", "Cancel")
                jQueryUI.RegisterDialogAlert("Alert body", "Close", "/home.aspx", 300, True, True)
                jQueryUI.RegisterDialogLockPage("locker", "Locked page")
                jQueryUI.RegisterDialogControl("panel1", "form1", "Panel title", 400)
                jQueryUI.RegisterDialogControl__("panel2", "form1", "Old panel title")
                jQueryUI.InfoBox.Init("OK", "#eef", "#efe", "#fee")
                jQueryUI.InfoBox.ShowInfoBox("Toast in head", jQueryUI.InfoBox.InfoBoxType.OK, "", 2, False)
                jQueryUI.InfoBox.ShowInfoBox("Toast by manager", jQueryUI.InfoBox.InfoBoxType.Error, "", 2, True)
                jQueryUI.InfoBox.ShowInfoBox("It's done", jQueryUI.InfoBox.InfoBoxType.OK, "", 2, True)
            Case "J29"
                Modal.ModalCSS("/img/close.png")
                Dim input As New TextBox() With {.ID = "amount"}
                Container.Controls.Add(input)
                ' ClientID is read after the box is in the page tree, so it reflects the
                ' container's ID.
                JQueryAK.InputFilter(input.ClientID, JQueryAK.CharType.Double)
            Case "J30"
                Dim lines As New List(Of String) From {
                    jQuery.jQueryAjax("~/api.aspx", 5, "a:1", jQuery.GetPost.POST, "ok()", "ko()", "done()").ToString(),
                    jQuery.jQueryAjax("/plain.aspx", 0, "", "s()", "e()", "c()").ToString(),
                    jQuery.jQueryAjax("", 0, "", "", "", "").ToString()}
                ' Only a POST carries a body to deserialize; a GET leaves out the "posted=" line.
                If Request.HttpMethod = "POST" Then lines.Add("posted=" & jQuery.DeserializePOSTData(Of DbJobs.Person)().name)
                HTTP.ResponseWrite(String.Join(vbLf, lines))
            Case "J32"
                ' Node "b" holds markup as its value, so the response shows how such a value is
                ' written.
                Dim response As New XML.XMLResponse() With {.RootNodeName = "root", .SubRootNodeName = "items", .Nodes = New List(Of XML.XMLResponse.Node) From {New XML.XMLResponse.Node("a", "1"), New XML.XMLResponse.Node("b", "<c>2</c>")}}
                response.ResponseToPage()
            Case "J32cors"
                Dim doc As System.Xml.XmlDocument = XML.XmlBuilder.XmlInitXmlDoc("cors")
                ' The header is set before the helper writes the document.
                Response.AddHeader("Access-Control-Allow-Origin", "*")
                XML.XmlBuilder.XmlResponseToPage(doc, True)
            Case "J32download"
                XML.XmlBuilder.XmlResponseToDownload(XML.XmlBuilder.XmlInitXmlDoc("download"), "export")
            Case "J34"
                HTTP.ResponseWrite(String.Join(vbLf,
                    HTTP.GetServerVariables(HTTP.ServerVariablesOutputFormat.Text),
                    HTTP.GetServerVariables(HTTP.ServerVariablesOutputFormat.HtmlTable),
                    "replaced=" & HTTP.Replace_HTTP_HOST("http://" & Request.ServerVariables("HTTP_HOST") & "/x"),
                    "local=" & HTTP.GetLocalHostAddress(),
                    "base=" & Common.GetBaseURL("page.aspx"),
                    "basePort=" & Common.GetBaseURL(True, 8443, "p")))
            Case "J34browser"
                Container.Controls.Add(New LiteralControl("supported=" & Common.IsSupportedBrowser()))
            Case "J35"
                Dim list As New DropDownList() With {.ID = "list"}
                list.Items.Add(New ListItem("One", "1"))
                list.Items.Add(New ListItem("Two", "2"))
                Dim radios As New RadioButtonList() With {.ID = "radios"}
                radios.Items.Add(New ListItem("A", "a") With {.Selected = True})
                radios.Items.Add(New ListItem("B", "b"))
                Dim other As New DropDownList() With {.ID = "other"}
                other.Items.Add(New ListItem("X", "x"))
                other.Items.Add(New ListItem("Y", "y"))
                Dim check As New CheckBox() With {.ID = "check"}
                Dim button As New Button() With {.ID = "save"}
                Dim box As New TextBox() With {.ID = "name"}
                Dim validator As New RequiredFieldValidator() With {.ID = "nameRequired"}
                Dim menu As New HtmlGenericControl("div") With {.ID = "menu"}
                Dim info As New HtmlGenericControl("div") With {.ID = "info"}
                Dim menuV As New HtmlGenericControl("div") With {.ID = "menuV"}
                ' All controls enter the container before the helpers run, so the ones that need a
                ' place in the tree find one.
                For Each c As Control In New Control() {list, radios, other, check, button, box, validator, menu, info, menuV}
                    Container.Controls.Add(c)
                Next
                Global.HelpersBrileVia.Controls.SetSelectedItem(list, "2")
                Global.HelpersBrileVia.Controls.SetSelectedItem(radios, "b")
                Common.SetSelectedItemList(CType(other, WebControl), "y")
                Global.HelpersBrileVia.Controls.Button.InitButton(button, "btn")
                Global.HelpersBrileVia.Controls.TextBox.InitTextBox(box, TextBoxMode.Password, 20, 10, "txt")
                Global.HelpersBrileVia.Controls.RequiredFieldValidator.InitValidator(validator, box)
                Dim root As New Global.HelpersBrileVia.Controls.Menu.MenuItem(Nothing, "Home", "/home.png", "/home.aspx", "home")
                Global.HelpersBrileVia.Controls.Menu.DrawMenu(New List(Of Global.HelpersBrileVia.Controls.Menu.MenuItem) From {root, New Global.HelpersBrileVia.Controls.Menu.MenuItem(root, "Child", "/c.png", "/child.aspx")}, menu, info)
                Global.HelpersBrileVia.Controls.MenuV.DrawMenu(New List(Of Global.HelpersBrileVia.Controls.MenuV.MenuItem) From {New Global.HelpersBrileVia.Controls.MenuV.MenuItem(Nothing, "Vertical", "/v.aspx", "v")}, menuV)
                Dim found As New List(Of DropDownList)
                ' Walks the whole page; two DropDownLists were added above ("list" and "other"),
                ' and the count is written into the "found" paragraph.
                Global.HelpersBrileVia.Controls.GetControlsRecursive(found, Me)
                Container.Controls.Add(New LiteralControl(String.Format("<p id=""found"">{0}</p><p id=""checked"">{1}</p><p id=""validator"">{2}|{3}</p>", found.Count, Global.HelpersBrileVia.Controls.GetCheckBoxValue(check), validator.ControlToValidate, validator.Text)))
            Case "J37"
                Container.Controls.Add(New LiteralControl("<p>secret content</p>"))
                ' The rights come from ?rights, or an empty string when the parameter is absent.
                Dim agent As New Structures.Agent("g", Enums.AgentType.SupportTicketCustomer, If(q("rights"), ""), "", "A", "B", "", Now, "", 0, "", Enums.Language.eng)
                ' The table offers one right, 7, mapped to "/allowed.aspx".
                Dim panelbar As New DataTable()
                panelbar.Columns.Add("right", GetType(Integer))
                panelbar.Columns.Add("navigationUrl", GetType(String))
                panelbar.Rows.Add(7, "/allowed.aspx")
                ' Each mode runs a different rights check; a missing or unknown mode runs none,
                ' leaving the "secret content" paragraph alone.
                Select Case q("mode")
                    Case "agent" : PageRights.HasPageRights(agent, 0, 0, "No rights here", panelbar)
                    Case "list" : PageRights.HasPageRights(False, New ArrayList From {1}, 2, 3, "No rights either")
                    Case "common" : Common.AgentHasRight(False, New ArrayList From {1}, "alert('Denied!');", 2)
                End Select
            Case "J50"
                ' Response.End after the helper ends the request, so no page markup is added to
                ' the response.
                HTTP.RequestImage(q("url"), 40, 40, True)
                Response.End()
            Case "J56"
                ' Rates are formatted with the invariant culture, so the decimal point is "."
                ' whatever the server culture.
                HTTP.ResponseWrite(String.Join(vbLf, wsECBExchange.GetExchanges().Select(Function(r) r.Currency & "=" & r.Rate.ToString(System.Globalization.CultureInfo.InvariantCulture))))
            Case "J57"
                ' The test run trusts the stand-in's certificate for the https service.
                Net.ServicePointManager.ServerCertificateValidationCallback = Function(sender, cert, chain, errors) cert.GetCertHashString() = q("thumb")
                Dim ip As String = q("ip")
                Dim app As wsGeoIP.FreeGeoIP.GeoIpInfo = wsGeoIP.FreeGeoIP.GetGeoIpInfo(ip, 10)
                Dim rh As wsGeoIP.RHCloud___DO_NOT_USE_IT.GeoIpInfo = wsGeoIP.RHCloud___DO_NOT_USE_IT.GetGeoIpInfo(ip, 10)
                Dim lines As New List(Of String) From {
                    String.Join("|", "app", app.HttpRequestStatusCode, app.IP, app.CountryCode, app.CountryName, app.RegionCode, app.RegionName, app.City, app.ZipCode, app.Latitude.ToString(System.Globalization.CultureInfo.InvariantCulture), app.Longitude.ToString(System.Globalization.CultureInfo.InvariantCulture)),
                    String.Join("|", "rh", rh.HttpRequestStatusCode, rh.IP, rh.CountryCode, rh.CountryName, rh.RegionCode, rh.RegionName, rh.City, rh.ZipCode, rh.Latitude.ToString(System.Globalization.CultureInfo.InvariantCulture), rh.Longitude.ToString(System.Globalization.CultureInfo.InvariantCulture))}
                ' Only this third lookup is wrapped: its failure becomes a "net|" line naming the
                ' exception type, while a failure in the first two ends the response with an
                ' error.
                Try
                    Dim net As wsGeoIP.FreeGeoIP___DO_NOT_USE_IT.GeoIpInfo = wsGeoIP.FreeGeoIP___DO_NOT_USE_IT.GetGeoIpInfo(ip)
                    lines.Add(String.Join("|", "net", net.IP, net.CountryCode, net.City, net.TimeZone, net.MetroCode, net.Latitude.ToString(System.Globalization.CultureInfo.InvariantCulture)))
                Catch ex As Exception
                    lines.Add("net|" & ex.GetType().Name)
                End Try
                HTTP.ResponseWrite(String.Join(vbLf, lines))
            Case "echo"
                ' The buffer is sized from the body length; an empty body gives a zero-length
                ' array.
                Dim posted As Byte() = New Byte(CInt(Request.InputStream.Length) - 1) {}
                Request.InputStream.Read(posted, 0, posted.Length)
                ' Anything already buffered is dropped, so the response holds the posted bytes
                ' only.
                Response.Clear()
                Response.ContentType = "application/octet-stream"
                Response.BinaryWrite(posted)
                Response.End()
            Case "J38"
                Dim rm As System.Resources.ResourceManager = Global.HelpersBrileVia.Resources.GetResourceManager(0)
                Dim label As New Label() With {.ID = "Greeting"}
                ' The same rm is used for a label, a label whose ID is "Nothing" and a radio list
                ' whose text goes to ToolTip; the results are joined with "|".
                Global.HelpersBrileVia.Resources.GetControlString(rm, "lbl", "Long", False, CType(label, Control))
                Dim missing As New Label() With {.ID = "Nothing"}
                Global.HelpersBrileVia.Resources.GetControlString(rm, "lbl", "", False, CType(missing, Control))
                Dim radios As New RadioButtonList() With {.ID = "Greeting"}
                radios.Items.Add("a")
                Global.HelpersBrileVia.Resources.GetControlString(rm, "lbl", "Long", False, CType(radios, Control))
                HTTP.ResponseString(String.Join("|", label.Text, missing.Text, radios.ToolTip,
                    Global.HelpersBrileVia.Resources.GetGeneralString(rm, Global.HelpersBrileVia.Resources.GeneralStrings.AddNew, "user", False),
                    Global.HelpersBrileVia.Resources.GetString(rm, "_general", "", 999, False)))
            Case "J40"
                ' The log path is relative, while the file is read back from the physical
                ' application path, so the helpers are expected to write relative to that folder.
                Log.WriteLine("logs\job.log", "name", "value")
                Log.WriteLogFile("logs\job.log", "plain content")
                Log.WriteLogFile("logs\job.log", New Exception("outer", New Exception("inner")))
                HTTP.ResponseString(IO.File.ReadAllText(IO.Path.Combine(HTTP.GetPhysicalApplicationPath(), "logs", "job.log")))
            Case "J60"
                HTTP.ResponseString(New Common.AssemblyVersion().String)
            Case "J39"
                Common.Captcha("ABCD", 120, 40, 20.0F)
            Case "J39cache"
                Dim guid As String = q("guid")
                ' s=1 keeps the captcha in Session, which this page can use because it implements
                ' IRequiresSessionState; anything else puts it into HttpRuntime.Cache. Both use
                ' the same guid key.
                If q("s") = "1" Then
                    Session(guid) = New CaptchaImage("XYZ1", 150, 50)
                Else
                    HttpRuntime.Cache.Insert(guid, New CaptchaImage("XYZ2", 150, 50))
                End If
                Response.Write("stored")
                Response.End()
        End Select
    End Sub

    ''' <summary>Stands for an AJAX manager object that SetInnerHTML calls late-bound.</summary>
    Public Class FakeAjaxManager
        ''' <summary>
        ''' Collects the scripts that SetInnerHTML hands to this manager.
        ''' </summary>
        Public ReadOnly Property ResponseScripts As New List(Of String)

        Public Sub New()
            ' The list is published in the request's Items, so it lasts only for this request and
            ' Render can find it.
            HttpContext.Current.Items("ajax") = ResponseScripts
        End Sub
    End Class

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        MyBase.Render(writer)
        ' Context.Items("ajax") is only set when a FakeAjaxManager was created in this request.
        ' Otherwise nothing is appended, and scripts "x()" and "y()" would append
        ' "<!--ajax:x()|y()-->" after the closing html tag.
        Dim scripts As List(Of String) = TryCast(Context.Items("ajax"), List(Of String))
        If scripts IsNot Nothing Then writer.Write("<!--ajax:" & String.Join("|", scripts) & "-->")
    End Sub
End Class
