Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports HelpersBrileVia

''' <summary>
''' The example's one page: a head and a form as an .aspx page has them, a few helpers registered,
''' a string from App_GlobalResources and a captcha served by CaptchaImageHandler.
''' </summary>
Public Class DefaultPage
    Inherits Page

    Protected Overrides Sub OnInit(e As EventArgs)
        Controls.Add(New LiteralControl("<!DOCTYPE html><html>"))
        Controls.Add(New HtmlHead())
        Dim form As New HtmlForm() With {.ID = "form1"}
        Controls.Add(form)
        Controls.Add(New LiteralControl("</html>"))

        Dim rm As System.Resources.ResourceManager = Global.HelpersBrileVia.Resources.GetResourceManager(1033)
        Dim greeting As New Label() With {.ID = "Greeting"}
        Global.HelpersBrileVia.Resources.GetControlString(rm, "lbl", "", False, CType(greeting, Control))
        form.Controls.Add(New LiteralControl("<h1>" & Global.HelpersBrileVia.Resources.GetGeneralString(rm, Global.HelpersBrileVia.Resources.GeneralStrings.BrowserTitle, "", False) & "</h1>"))
        form.Controls.Add(greeting)

        Dim guid As String = Common.NewGUID(16)
        HttpRuntime.Cache.Insert(guid, New CaptchaImage(Common.GetRandomString(5, Enums.RamdomType.UpperAlphaNumeric), 180, 60), Nothing, Now.AddMinutes(5), Caching.Cache.NoSlidingExpiration)
        form.Controls.Add(New LiteralControl(String.Format("<p><img alt=""captcha"" src=""captcha.ashx?guid={0}"" /></p>", guid)))
        MyBase.OnInit(e)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Styles.RegisterStyleBlock("body { font-family: sans-serif; margin: 2em; } h1 { color: #2a6; }")
        Scripts.RegStartupScript("document.title = 'HelpersBrileVia example';")
        ' The toast runs on jQuery, which the example's nginx serves from this machine (Debian's libjs-jquery).
        Scripts.RegisterFileHeader(Me, "/javascript/jquery/jquery.min.js", False)
        InfoBox.Init()
        InfoBox.ShowInfobox("Page loaded", InfoBox.InfoBoxType.Info, 3)
    End Sub
End Class
