Imports System.Web
Imports System.Web.UI

''' <summary>
''' Provide methods and events to handle an Infobox (toast) on the page
''' Script and style methods comes from Scripts and Styles classes
''' </summary>
Public Class InfoBox

#Region "Enums"
    ''' <summary>
    ''' Type of Infobox
    ''' </summary>
    Public Enum InfoBoxType

        ''' <summary>
        ''' Info type
        ''' </summary>
        Info = 0

        ''' <summary>
        ''' Error type
        ''' </summary>
        [Error] = 1

    End Enum
#End Region

#Region "Public methods"

    ''' <summary>
    ''' Initialization of jquery infobox method (callable by toast scripts)
    ''' and style block definition
    ''' </summary>
    ''' <param name="speed">animation speed</param>
    Public Shared Sub Init(Optional speed As Double = 1, _
                           Optional className_infobox As String = "infobox", _
                           Optional className_info As String = "info", _
                           Optional className_error As String = "error", _
                           Optional bgImage_info As String = "", _
                           Optional bgImage_error As String = "")

        ' Defines the client function showInfobox2 and the styles it uses. The startup scripts
        ' from ShowInfobox2 call that function, so this must be registered on the same page.
        Dim sbJs As New Text.StringBuilder
        Dim sbCss As New Text.StringBuilder

        Dim crlf As String = System.Environment.NewLine

        ' Infobox block style (uses class names)
        sbCss.AppendFormat(".{0} {{", className_infobox)
        sbCss.Append("width: 100%;")
        sbCss.Append("border: 1px solid;")
        sbCss.Append("color: #fff;")
        sbCss.Append("padding: 32px 16px 16px 64px;")
        sbCss.Append("position: fixed;")
        sbCss.Append("background-position: 8px 8px;")
        sbCss.Append("background-repeat: no-repeat;")
        sbCss.Append("}")
        '
        ' infobox2 class definition
        Dim className_infobox2 = "infobox2"
        sbCss.AppendFormat(".{0} {{", className_infobox2)
        sbCss.Append("width: 100%;")
        sbCss.Append("border: solid 1px gray;")
        sbCss.Append("color: #fff;")
        sbCss.Append("padding: 32px 16px 16px 64px;")
        sbCss.Append("margin: 0;")
        sbCss.Append("position: absolute;")
        sbCss.Append("top: 0;")
        sbCss.Append("left: 0;")
        sbCss.Append("z-index: 1000;")
        sbCss.Append("background-position: 8px 8px;")
        sbCss.Append("background-repeat: no-repeat;")
        sbCss.Append("}")

        ' Info class definition
        sbCss.AppendFormat(".{0} {{", className_info)
        sbCss.Append("border-color: #55a12c;")
        sbCss.Append("background-color: #61b832;")
        ' The rule is added only when an image path was given. Nothing or an empty string adds
        ' no background-image.
        If bgImage_info > "" Then
            sbCss.AppendFormat("background-image: url({0});", bgImage_info)
        End If
        sbCss.Append("}")

        ' Error class definition
        sbCss.AppendFormat(".{0} {{", className_error)
        sbCss.Append("border-color: #c43d3d;")
        sbCss.Append("background-color: #de4343;")
        If bgImage_error > "" Then
            sbCss.AppendFormat("background-image: url({0});", bgImage_error)
        End If
        sbCss.Append("}")


        ' Define jquery injected function 'showInfobox2' (and its animation)
        sbJs.Append(crlf & "function showInfobox2(containerSelector, html, type, timeout) {")
        ' An info box whose timeout is zero or not a number falls back to 3000 ms. An error
        ' box with no positive timeout stays until it is clicked.
        sbJs.Append(crlf & "    if (type==0 && !parseInt(timeout)>0) timeout=3000;")
        sbJs.Append(crlf & "    var container = $(containerSelector);")
        sbJs.Append(crlf & "    if (!container.length) container = $('form');")
        sbJs.Append(crlf & "    if (!container.length) container = $('body');")

        sbJs.AppendFormat(crlf & "var $divInfoBox = $('<div/>').html(html).addClass('{0}').addClass(type==0?'{1}':'{2}')", _
                          className_infobox2, className_info, className_error)

        sbJs.Append(crlf & "    container.prepend($divInfoBox);")

        sbJs.Append(crlf & "    $divInfoBox.click(function(){ $(this).hide('slow'); $(this).remove(); });")
        ' Both removal paths are kept: a click always removes the box, and the timer only runs
        ' for a positive timeout.
        sbJs.Append(crlf & "    if (timeout>0)  window.setTimeout(function(){ $divInfoBox.hide('slow'); $divInfoBox.remove(); }, timeout);")

        sbJs.Append(crlf & "}")

        ' stili
        Styles.RegisterStyleBlock(sbCss, "css_obnorel_framework_infobox")
        ' javascript
        Scripts.RegisterBlockHeader(sbJs.ToString(), "js_obnorel_framework_infobox")

    End Sub


    ''' <summary>
    ''' Implements jQuery method to show infobox safely without page refresh
    ''' </summary>
    ''' <param name="html">html content to show (escape-required)</param>
    ''' <param name="type">Infobox style type</param>
    ''' <param name="timeout">Delay in seconds before animated collapse</param>
    Public Shared Sub ShowInfobox(html As String, _
                                  type As InfoBoxType, _
                                  timeout As Double)

        Dim sbJs As New Text.StringBuilder

        ' sanitize html content: quotes and apostrophes, then backslashes and line breaks for the script literal
        html = Replace(html, """", "&quot;")
        html = Replace(html, "'", "&#39;")
        html = HttpUtility.JavaScriptStringEncode(html)

        ' output
        sbJs.Append("$(function(){")
        ' The timeout is given in seconds and sent in milliseconds, so 2.5 becomes 2500.
        sbJs.AppendFormat("showInfobox2('form', '{0}', {1}, {2});", html, CInt(type), timeout * 1000)
        sbJs.Append("});")

        ' renew
        Dim sUniqueString As String = String.Format("js_showinfobox_{0}", Common.NewGUID(8))
        ' The current handler must be a Page. From any other handler the cast throws.
        Dim currentPage = CType(HttpContext.Current.Handler, Page)

        Scripts.RegStartupScript(sbJs.ToString(), sUniqueString)
        ' Registration through ScriptManager is what carries the script in asynchronous
        ' (UpdatePanel) postback responses.
        ScriptManager.RegisterStartupScript(currentPage, currentPage.GetType, sUniqueString, sbJs.ToString(), True)

    End Sub

    ''' <summary>
    ''' Implements jQuery method to show infobox safely without page refresh
    ''' </summary>
    ''' <param name="html">html content to show (escape-required)</param>
    ''' <param name="type">Infobox style type</param>
    ''' <param name="timeout">Delay in seconds before animated collapse</param>
    Public Shared Sub ShowInfobox2(containerClassName As String, _
                                   html As String, _
                                  type As InfoBoxType, _
                                  timeout As Double)

        ' containerClassName is passed to jQuery as a selector exactly as given, so a class
        ' name needs its leading dot.
        Dim sbJs As New Text.StringBuilder

        ' sanitize html content: quotes and apostrophes, then backslashes and line breaks for the script literal
        html = Replace(html, """", "&quot;")
        html = Replace(html, "'", "&#39;")
        html = HttpUtility.JavaScriptStringEncode(html)

        ' output
        sbJs.Append("$(function(){")
        sbJs.AppendFormat("showInfobox2('{0}', '{1}', {2}, {3});", containerClassName, html, CInt(type), timeout * 1000)
        sbJs.Append("});")

        ' renew
        Dim sUniqueString As String = String.Format("js_showinfobox2_{0}", Common.NewGUID(8))
        Dim currentPage = CType(HttpContext.Current.Handler, Page)

        Scripts.RegStartupScript(sbJs.ToString(), sUniqueString)
        ScriptManager.RegisterStartupScript(currentPage, currentPage.GetType, sUniqueString, sbJs.ToString(), True)

    End Sub

#End Region

End Class
