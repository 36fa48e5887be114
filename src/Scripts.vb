' Builds JavaScript script tags and registers them on the current ASP.NET page, either as Literal
' controls added to the page header or through the page's ClientScriptManager. The header methods
' turn "~/" paths into absolute URLs and can add a query value to the URL. The block methods skip
' keys already recorded in the page's Items for this request. SetInnerHTML builds a script with
' GetInnerHtmlScript and registers it as a startup script, or hands it to a supplied AJAX manager.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Configuration

Public Class Scripts
    ''' <summary>
    ''' Puts a carriage return and tab before the script and a carriage return before the closing
    ''' tag.
    ''' </summary>
    Public Shared Function SetScriptTag(ByVal script As String) As String
        Return String.Format("<script type=""text/javascript"" language=""javascript"">{0}{1}{2}{0}</script>", vbCr, vbTab, script)
    End Function

    Public Shared Function SetFileTag(ByVal fileURL As String) As String
        ' In VB, Nothing compares equal to "", so a Nothing URL skips StartsWith and passes
        ' through unchanged.
        If fileURL > "" AndAlso fileURL.StartsWith("~/") Then fileURL = VirtualPathUtility.ToAbsolute(fileURL)
        Return String.Format("{1}{2}<script type=""text/javascript"" language=""javascript"" src=""{0}""></script>", fileURL, vbCr, vbTab)
    End Function

    ''' <summary>
    ''' With appendTimestamp true, "~/js/a.js" becomes for example "/app/js/a.js?" plus Now.Ticks,
    ''' and "a.js?v=1" gets "&amp;" instead, so each request produces a new URL. page.Header is
    ''' Nothing unless the head runs at the server.
    ''' </summary>
    Public Shared Sub RegisterFileHeader(ByVal page As Page, ByVal fileUrl As String, ByVal appendTimestamp As Boolean)
        If fileUrl.StartsWith("~/") Then fileUrl = VirtualPathUtility.ToAbsolute(fileUrl)
        fileUrl = String.Format("{0}{1}", fileUrl, IIf(appendTimestamp, String.Concat(IIf(fileUrl.IndexOf("?") < 0, "?", "&"), Now.Ticks), ""))
        Dim ltr As New Literal()
        ltr.Text = SetFileTag(fileUrl)
        page.Header.Controls.Add(ltr)
    End Sub
    ''' <summary>
    ''' The given value is always appended, so "v2" turns "/app/a.js" into "/app/a.js?v2", and the
    ''' URL changes only when that value changes.
    ''' </summary>
    Public Shared Sub RegisterFileHeader(ByVal page As Page, ByVal fileUrl As String, ByVal timestamp As String)
        If fileUrl.StartsWith("~/") Then fileUrl = VirtualPathUtility.ToAbsolute(fileUrl)
        fileUrl = String.Format("{0}{1}", fileUrl, String.Concat(IIf(fileUrl.IndexOf("?") < 0, "?", "&"), timestamp))
        Dim ltr As New Literal()
        ltr.Text = SetFileTag(fileUrl)
        page.Header.Controls.Add(ltr)
    End Sub
    ''' <summary>
    ''' The key is stored in page.Items as "Scripts.Header." plus the key, so a repeated key in the
    ''' same request adds nothing. An empty key is replaced by Common.NewGUID(8).
    ''' </summary>
    Public Shared Sub RegisterBlockHeader(ByVal script As String, Optional ByVal key As String = "")
        Dim page As Page = HttpContext.Current.CurrentHandler
        If key = "" Then key = Common.NewGUID(8)
        If page.Items.Contains("Scripts.Header." & key) Then Exit Sub
        page.Items("Scripts.Header." & key) = script
        Dim ltr As New Literal()
        ltr.Text = SetScriptTag(script)
        page.Header.Controls.Add(ltr)
    End Sub
    ''' <summary>
    ''' Same duplicate check, but the text is added as is, so the caller supplies any tags.
    ''' </summary>
    Public Shared Sub RegisterBlockHeader_WithoutScriptTAG(ByVal script As String, Optional ByVal key As String = "")
        Dim page As Page = HttpContext.Current.CurrentHandler
        If key = "" Then key = Common.NewGUID(8)
        If page.Items.Contains("Scripts.Header." & key) Then Exit Sub
        page.Items("Scripts.Header." & key) = script
        Dim ltr As New Literal()
        ltr.Text = script
        page.Header.Controls.Add(ltr)
    End Sub
    Public Shared Sub RegisterClientScriptBlock(ByVal script As String, Optional ByVal key As String = "")
        Dim page As Page = HttpContext.Current.CurrentHandler
        If key = "" Then key = Common.NewGUID(8)
        ' True makes ClientScriptManager add the script tags. A second registration with the same
        ' type and key is ignored.
        page.ClientScript.RegisterClientScriptBlock(page.GetType(), key, script, True)
    End Sub
    Public Shared Sub RegStartupScript(ByVal script As String, Optional ByVal key As String = "")
        Dim page As Page = HttpContext.Current.CurrentHandler
        If key = "" Then key = Common.NewGUID(8)
        page.ClientScript.RegisterStartupScript(page.GetType(), key, script, True)
    End Sub

    Public Shared Sub SetInnerHTML(ByVal containerClientID As String, ByVal html As String, ByVal className As String, ByVal jQuery As Boolean, Optional ByVal timeOut As Int32 = 0)
        RegStartupScript(GetInnerHtmlScript(containerClientID:=containerClientID, html:=html, className:=className, jQuery:=jQuery, timeOut:=timeOut))
    End Sub
    ''' <summary>
    ''' ResponseScripts is resolved by late binding at run time. Nothing falls back to a startup
    ''' script.
    ''' </summary>
    Public Shared Sub SetInnerHTML(ByVal RadAjaxManager As Object, ByVal containerClientID As String, ByVal html As String, ByVal className As String, ByVal jQuery As Boolean, Optional ByVal timeOut As Int32 = 0)
        If RadAjaxManager Is Nothing Then
            SetInnerHTML(containerClientID:=containerClientID, html:=html, className:=className, jQuery:=jQuery, timeOut:=timeOut)
        Else
            RadAjaxManager.ResponseScripts.Add(GetInnerHtmlScript(containerClientID:=containerClientID, html:=html, className:=className, jQuery:=jQuery, timeOut:=timeOut))
        End If
    End Sub
    Public Shared Sub SetInnerHTML(ByVal containerClientID As String, ByVal html As String, ByVal className As String, ByVal usingScriptManager As Boolean, ByVal jQuery As Boolean, Optional ByVal timeOut As Int32 = 0)
        RegStartupScript(GetInnerHtmlScript(containerClientID:=containerClientID, html:=html, className:=className, jQuery:=jQuery, timeOut:=timeOut))
    End Sub
    ''' <summary>
    ''' timeOut is in seconds, so 5 gives a 5000 ms delay before the content and class are cleared.
    ''' A value of 0 or less leaves the content in place.
    ''' </summary>
    Public Shared Function GetInnerHtmlScript(ByVal containerClientID As String, ByVal html As String, ByVal className As String, ByVal jQuery As Boolean, Optional ByVal timeOut As Int32 = 0) As String
        Dim s As New System.Text.StringBuilder()
        ' The markup is placed inside single-quoted JavaScript string literals, so single quotes
        ' become double quotes, and backslashes and line breaks are escaped, to keep the literal closed.
        html = Replace(html, "'", """")
        html = HttpUtility.JavaScriptStringEncode(html)
        If jQuery Then
            s.Append(" $(document).ready(function() {")
            s.AppendFormat(" $('#{0}').addClass('{1}');", containerClientID, className)
            s.AppendFormat(" $('#{0}').html('{1}');", containerClientID, html)
            ' The cleanup code is passed to setTimeout as a string.
            If timeOut > 0 Then s.AppendFormat(" window.setTimeout(""$('#{0}').html(''); $('#{0}').removeClass('{1}');"", {2})", containerClientID, className, timeOut * 1000)
            s.Append(" });")
        Else
            s.AppendFormat("document.getElementById('{0}').className = '{1}';", containerClientID, className)
            s.AppendFormat("document.getElementById('{0}').innerHTML = '{1}';", containerClientID, html)
            If timeOut > 0 Then
                s.Append("window.setTimeout(function() {")
                s.AppendFormat("   document.getElementById('{0}').className = '';", containerClientID)
                ' The content is reset to a non-breaking space rather than left empty.
                s.AppendFormat("   document.getElementById('{0}').innerHTML = '&nbsp;';", containerClientID)
                s.AppendFormat(" }}, {0} );", timeOut * 1000)
            End If
        End If
        Return s.ToString()
    End Function
End Class
