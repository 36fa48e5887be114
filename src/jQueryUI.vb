Option Explicit On
Option Strict On
Option Infer Off

Imports System.Text
Imports System.Environment

Public Class jQueryUI
  ''' <summary>
  ''' Binds a confirm dialog to the control's click and cancels the control's own action. Confirm
  ''' either posts back as the control, after running FunctionWhilePostbacking, or, without
  ''' postback, navigates to HyperLink. Cancel only closes. The script is registered under the
  ''' control's ClientID.
  ''' </summary>
  Public Shared Sub RegisterDialogConfirm(ByVal CTRL As Web.UI.Control, ByVal DialogHTML As String, ByVal ConfirmText As String, ByVal CancelText As String, ByVal DoPostbak As Boolean, ByVal FunctionWhilePostbacking As String, ByVal HyperLink As String, ByVal minimizeCode As Boolean)
    Dim script As New StringBuilder
    Dim nl As String = NewLine

    script.Append(nl & "$(function(){")
    script.AppendFormat(nl & "$('#{0}').click(function(e) {{", CTRL.ClientID)
    script.Append(nl & "        e.preventDefault();")
    ' A fresh div is built and appended to body on every click, then filled with the encoded
    ' DialogHTML inside a single-quoted literal.
    script.Append(nl & "        $('<div></div>')")
    script.Append(nl & "        .appendTo('body')")
    script.Append(nl & "        .empty()")
    script.Append(nl & "        .css({'text-align':'center'})")
    script.AppendFormat(nl & "  .html('{0}')", Web.HttpUtility.JavaScriptStringEncode(DialogHTML))
    script.Append(nl & "        .dialog({")
    script.Append(nl & "            autoOpen: true,")
    script.Append(nl & "            modal: true,")
    script.Append(nl & "            bgiframe: true,")
    script.Append(nl & "            draggable: false,")
    script.Append(nl & "            zIndex: 10000,")
    script.Append(nl & "            buttons: {")
    ' Button labels become unquoted object keys, so ConfirmText and CancelText must be valid
    ' JavaScript identifiers: Yes works, but "Yes please" breaks the script.
    script.AppendFormat(nl & "          {0}: function() {{", ConfirmText)
    If DoPostbak Then
      ' VB compares Nothing as "", so both Nothing and "" skip this step.
      If FunctionWhilePostbacking > "" Then
        script.Append(nl & FunctionWhilePostbacking)
        ' A statement without a trailing semicolon gets one, so doSpin() and doSpin(); both yield
        ' doSpin(); before __doPostBack.
        If Not FunctionWhilePostbacking.EndsWith(";") Then
          script.Append(";")
        End If
      End If
      ' UniqueID, not ClientID, lets the server raise the control's own event for this postback.
      script.AppendFormat(nl & "          __doPostBack('{0}', '');", CTRL.UniqueID)
    Else
      If HyperLink > "" Then
        ' replace() swaps out the current history entry, so Back does not return to this page.
        script.AppendFormat(nl & "          window.location.replace('{0}');", HyperLink)
      End If
    End If
    script.Append(nl & "                    $(this).dialog('close');")
    script.Append(nl & "                },")
    script.AppendFormat(nl & "          {0}: function() {{", CancelText)
    script.Append(nl & "                    $(this).dialog('close');")
    script.Append(nl & "                }")
    script.Append(nl & "            }")
    script.Append(nl & "        });")
    script.Append(nl & "    });")
    script.Append(nl & "});")
    Dim js As String = script.ToString
    If minimizeCode Then
      js = CodeMinifier.MinifyJavaScript(script.ToString)
    End If
    Scripts.RegisterBlockHeader(js, CTRL.ClientID)
  End Sub

  ''' <summary>
  ''' Works like RegisterDialogConfirm, except that the clicked element and the control that posts
  ''' back are given separately. Confirm always posts back, the dialog cannot be resized, and the
  ''' script is never minified.
  ''' </summary>
  Public Shared Sub RegisterDialogConfirmPostBack2(ByVal CtrlClientID As String, ByVal PostBackCtrlUniqueID As String, ByVal DialogHTML As String, ByVal ConfirmText As String, ByVal CancelText As String)
    Dim jScript As New StringBuilder
    Dim nl As String = NewLine
    jScript.Append(nl & "$(function(){")
    jScript.AppendFormat(nl & "$('#{0}').click(function(e) {{", CtrlClientID)
    jScript.Append(nl & "        e.preventDefault();")
    jScript.Append(nl & "        $('<div />')")
    jScript.Append(nl & "        .appendTo('body')")
    jScript.Append(nl & "        .empty()")
    jScript.Append(nl & "        .css({'text-align':'center'})")
    jScript.AppendFormat(nl & "  .html('{0}')", Web.HttpUtility.JavaScriptStringEncode(DialogHTML))
    jScript.Append(nl & "        .dialog({")
    jScript.Append(nl & "            autoOpen: true,")
    jScript.Append(nl & "            modal: true,")
    jScript.Append(nl & "            bgiframe: true,")
    jScript.Append(nl & "            resizable: false,")
    jScript.Append(nl & "            draggable: false,")
    jScript.Append(nl & "            zIndex: 10000,")
    jScript.Append(nl & "            buttons: {")
    jScript.AppendFormat(nl & "          {0}: function() {{", ConfirmText)
    jScript.AppendFormat(nl & "              __doPostBack('{0}', '');", PostBackCtrlUniqueID)
    jScript.Append(nl & "                    $(this).dialog('close');")
    jScript.Append(nl & "                },")
    jScript.AppendFormat(nl & "          {0}: function() {{", CancelText)
    jScript.Append(nl & "                    $(this).dialog('close');")
    jScript.Append(nl & "                }")
    jScript.Append(nl & "            }")
    jScript.Append(nl & "        });")
    jScript.Append(nl & "    });")
    jScript.Append(nl & "});")
    Scripts.RegisterBlockHeader(jScript.ToString, CtrlClientID)
  End Sub

  ''' <summary>
  ''' Opens an alert dialog as soon as the page is ready, not on a click, and registers it with an
  ''' empty key.
  ''' </summary>
  Public Shared Sub RegisterDialogAlert(ByVal BodyText As String, ByVal ButtonText As String, ByVal NavigateURL As String, ByVal Width As Integer, ByVal CloseOnConfirm As Boolean, ByVal MinimizeCode As Boolean)
    Dim script As New StringBuilder
    Dim nl As String = NewLine
    ' The body goes in as a placeholder so the space stripping below leaves its spaces intact.
    ' ButtonText and NavigateURL are inserted before stripping and lose theirs.
    Dim SearchString As String = "##DialogHTML##"

    script.Append(nl & "$(document).ready(function(){")
    script.Append(nl & "    $('<div></div>')")
    script.Append(nl & "        .appendTo('body')")
    script.Append(nl & "        .empty()")
    script.Append(nl & "        .css({'text-align':'center'})")
    script.AppendFormat(nl & "  .html('{0}')", SearchString)
    script.Append(nl & "        .dialog({")
    If Width > 0 Then
      script.AppendFormat(nl & "  width: {0},", Width)
    End If
    script.Append(nl & "            autoOpen: true,")
    script.Append(nl & "            modal: true,")
    script.Append(nl & "            bgiframe: true,")
    script.Append(nl & "            draggable: false,")
    script.Append(nl & "            zIndex: 10000,")

    If NavigateURL > "" Then
      ' Any close, whether by the button, the X or Escape, then navigates to NavigateURL.
      script.AppendFormat(nl & "  close: function(e, ui) {{ window.location.replace('{0}') }},", NavigateURL)
    End If
    script.Append(nl & "            buttons: {")
    script.AppendFormat(nl & "          {0}: function() {{", ButtonText)
    If NavigateURL > "" Then
      script.AppendFormat(nl & "          window.location.replace('{0}');", NavigateURL)
    End If
    ' With neither CloseOnConfirm nor NavigateURL set, the button does nothing.
    If CloseOnConfirm Then
      script.Append(nl & "                    $(this).dialog('close');")
    End If
    script.Append(nl & "                }")
    script.Append(nl & "            }")
    script.Append(nl & "        });")
    script.Append(nl & "});")
    Dim js As String = script.ToString
    If MinimizeCode Then
      ' Minifying just deletes every space and newline; for example, "close: function(e, ui)"
      ' becomes "close:function(e,ui)".
      js = Replace(js, " ", "")
      js = Replace(js, NewLine, "")
    End If
    js = Replace(js, SearchString, Web.HttpUtility.JavaScriptStringEncode(BodyText))
    Scripts.RegisterBlockHeader(js, "")
  End Sub

  ''' <summary>
  ''' Any element with the given CSS class opens a dialog that has no buttons and that Escape cannot
  ''' close. The CSS below hides its title bar and close icon, leaving the dialog itself no way to
  ''' be dismissed.
  ''' </summary>
  Public Shared Sub RegisterDialogLockPage(ByVal openerCtrlCssClass As String, ByVal html As String)
    Dim jqueryDialog_ContainerCssClass As String = "css_dialog_lock_page"
    Dim script As New StringBuilder
    Dim nl As String = NewLine
    script.Append(nl & "$(function(){")
    script.AppendFormat(nl & "$('.{0}').click(function() {{", openerCtrlCssClass)
    script.Append(nl & "    $('<div/>')")
    script.Append(nl & "        .appendTo('body')")
    script.Append(nl & "        .empty()")
    script.Append(nl & "        .css({'text-align':'center'})")
    script.AppendFormat(nl & "  .html('{0}')", Web.HttpUtility.JavaScriptStringEncode(html))
    script.Append(nl & "        .dialog({")
    script.Append(nl & "            closeOnEscape: false,")
    script.Append(nl & "            autoOpen: true,")
    script.Append(nl & "            modal: true,")
    script.Append(nl & "            bgiframe: true,")
    script.Append(nl & "            draggable: false,")
    script.Append(nl & "            zIndex: 10000,")
    ' dialogClass tags this dialog's wrapper, so the CSS below hides only its own title bar, not
    ' those of other dialogs.
    script.AppendFormat(nl & "      dialogClass: '{0}'", jqueryDialog_ContainerCssClass)
    script.Append(nl & "        });")
    script.Append(nl & "});")
    script.Append(nl & "});")

    Scripts.RegisterBlockHeader(script.ToString, "script_dialog_lock_page")


    Dim css As New StringBuilder
    css.AppendFormat(".{0} .ui-dialog-titlebar, .{0} .ui-dialog-titlebar-close {{ display:none; }}", jqueryDialog_ContainerCssClass)
    Styles.RegisterStyleBlock(css, "css_dialog_lock_page")


  End Sub

  ''' <summary>
  ''' Turns an existing element into a dialog that starts closed and must be opened by other script,
  ''' then moves the dialog wrapper into the form. jQuery UI places the wrapper at the end of body,
  ''' outside the server form, so moving it back keeps its inputs inside the form on postback.
  ''' </summary>
  Public Shared Sub RegisterDialogControl__(ByVal ctrlClientID As String, ByVal formClientID As String, ByVal title As String, Optional ByVal width As Integer = 0, Optional ByVal onCloseScript__TODO As String = "")
    Dim script As New StringBuilder
    Dim nl As String = NewLine
    Dim searchString As String = "##DialogTitle##"
    script.Append(nl & "$(document).ready(function(){")
    script.AppendFormat(nl & "$('#{0}')", ctrlClientID)
    script.Append(nl & "        .dialog({")
    If width > 0 Then
      ' The width goes out as a string, so 400 becomes '400px'. Zero or less keeps jQuery UI's
      ' default width.
      script.AppendFormat(nl & "  width: '{0}px',", width)
    End If
    script.Append(nl & "            autoOpen: false,")
    script.Append(nl & "            modal: true,")
    script.Append(nl & "            bgiframe: true,")
    script.Append(nl & "            draggable: true,")
    script.Append(nl & "            zIndex: 10000,")
    script.AppendFormat(nl & "      title: '{0}'", searchString)
    script.Append(nl & "        })")
    script.AppendFormat(nl & "  .parent().appendTo($('#{0}'));", formClientID)
    script.Append(nl & "});")
    Dim js As String = script.ToString
    js = Replace(js, " ", "")
    js = Replace(js, NewLine, "")
    ' The title is substituted after spaces are stripped, so it keeps its spaces. It is not
    ' encoded, so it must not contain an apostrophe.
    js = Replace(js, searchString, title)
    Scripts.RegisterBlockHeader(js, ctrlClientID)
  End Sub

  ''' <summary>
  ''' Same as RegisterDialogControl__, but the wrapper is moved into the form in the open handler,
  ''' on every opening instead of once at creation.
  ''' </summary>
  Public Shared Sub RegisterDialogControl(ByVal ctrlClientID As String, ByVal formClientID As String, ByVal title As String, Optional ByVal width As Integer = 0, Optional ByVal onCloseScript__TODO As String = "")
    Dim script As New StringBuilder
    Dim nl As String = NewLine
    Dim searchString As String = "##DialogTitle##"
    script.Append(nl & "$(document).ready(function(){")
    script.AppendFormat(nl & "$('#{0}')", ctrlClientID)
    script.Append(nl & "        .dialog({")
    If width > 0 Then
      script.AppendFormat(nl & "  width: '{0}px',", width)
    End If
    script.Append(nl & "            autoOpen: false,")
    script.Append(nl & "            modal: true,")
    script.Append(nl & "            bgiframe: true,")
    script.Append(nl & "            draggable: true,")
    script.Append(nl & "            zIndex: 10000,")
    script.AppendFormat(nl & "      title: '{0}',", searchString)
    script.Append(nl & "            open : function(type, data){")
    script.AppendFormat(nl & "          $(this).parent().appendTo($('#{0}'));", formClientID)
    script.Append(nl & "            }")
    script.Append(nl & "        })")
    script.Append(nl & "});")
    Dim js As String = script.ToString
    js = Replace(js, " ", "")
    js = Replace(js, NewLine, "")
    js = Replace(js, searchString, title)
    Scripts.RegisterBlockHeader(js, ctrlClientID)
  End Sub

  ''' <summary>
  ''' The script registered by Init must be on the page before any ShowInfoBox call runs, because
  ''' ShowInfoBox only emits a call to the showInfobox function that Init defines.
  ''' </summary>
  Public Class InfoBox
    Public Enum InfoBoxType
      [Error] = 0
      OK = 1
      Info = 2
    End Enum

    Public Shared Sub Init(ByVal buttonText As String, ByVal bgInfo As String, ByVal bgOK As String, ByVal bgError As String)
      Dim script As New StringBuilder
      Dim nl As String = NewLine
      ' This variable is global, so the timeout callback closes whichever info box was shown most
      ' recently.
      script.Append(nl & "var $showInfoBoxDialog;")
      script.Append(nl & "function showInfobox(html, type, url, timeout) {")
      script.Append(nl & "  $showInfoBoxDialog = $('<div />')")
      script.Append(nl & "    .appendTo('body')")
      script.Append(nl & "    .empty()")
      script.Append(nl & "    .html(html)")
      script.Append(nl & "    .dialog({")
      script.Append(nl & "        autoOpen: true,")
      script.Append(nl & "        modal: true,")
      script.Append(nl & "        bgiframe: true,")
      script.Append(nl & "        resizable: false,")
      script.Append(nl & "        draggable: false,")
      script.Append(nl & "        zIndex: 10000,")
      script.Append(nl & "        buttons: {")
      script.AppendFormat(nl & "      {0}: function() {{", buttonText)
      script.Append(nl & "                if (url && url>'') window.location.replace(url);")
      script.Append(nl & "                $(this).dialog('close');")
      script.Append(nl & "            }")
      script.Append(nl & "        }")
      script.Append(nl & "    });")
      script.Append(nl & "    var bgColor = '';")
      script.Append(nl & "    var borderColor = '';")
      script.Append(nl & "    var bgImage = '';")
      ' Colours and icon are chosen by the enum's number: 1 (OK) gets green with bgOK, 0 (Error)
      ' gets red with bgError, and 2 (Info) or any other number gets blue with bgInfo.
      script.AppendFormat(nl & "  if (type=={0}) {{", CInt(InfoBoxType.OK))
      script.Append(nl & "            bgColor='#ccebd6';")
      script.Append(nl & "            borderColor='#005c1f';")
      script.AppendFormat(nl & "      bgImage='{0}';", bgOK)

      script.AppendFormat(nl & "  }} else if (type=={0}) {{", CInt(InfoBoxType.[Error]))
      script.Append(nl & "            bgColor='#e9cccc';")
      script.Append(nl & "            borderColor='#930000';")

      script.AppendFormat(nl & "      bgImage='{0}';", bgError)
      script.Append(nl & "        } else {")
      script.Append(nl & "            bgColor='#e6e6fa';")
      script.Append(nl & "            borderColor='#00008f';")
      script.AppendFormat(nl & "      bgImage='{0}';", bgInfo)
      script.Append(nl & "        }")
      ' These selectors match every jQuery UI dialog on the page, not only the info box.
      script.Append(nl & "    $('.ui-dialog-titlebar').hide();")
      script.Append(nl & "    $('.ui-dialog').css({'padding':'0', 'font-size':'100%'});")
      ' The icon sits at 5px 5px, and the 58px left padding keeps the text clear of it.
      script.Append(nl & "    $('.ui-dialog-content').css({'background':'url('+ bgImage +') no-repeat 5px 5px', 'padding':'20px 4px 20px 58px'});")
      script.Append(nl & "    $('.ui-widget-content').css({'background-color':bgColor, 'border-color':borderColor});")
      script.Append(nl & "    $('.ui-dialog-buttonpane').css({'border-top':'none 0px transparent', 'margin':'0', 'padding':'10px 0 0 0'});")
      ' For 3000, 3000>0 is true, and true>'' compares 1>0, so the timer starts. For 0, the check
      ' compares 0>0, and no timer is set.
      script.Append(nl & "    if (timeout>0>'') ")
      script.Append(nl & "        setTimeout( function(){")
      script.Append(nl & "            if (url && url>'') window.location.replace(url);")
      script.Append(nl & "            $showInfoBoxDialog.dialog('close');")
      script.Append(nl & "        }, timeout);")
      script.Append(nl & "}")

      Scripts.RegisterBlockHeader(script.ToString, "js_obnorel_framework_jqueryui_infobox")
    End Sub

    ''' <summary>
    ''' timeout is given in seconds and goes out in milliseconds, so 2.5 becomes 2500. html is
    ''' encoded for the single-quoted literal, while url is inserted as given.
    ''' </summary>
    Public Shared Sub ShowInfoBox(ByVal html As String, ByVal type As InfoBoxType, ByVal url As String, ByVal timeout As Double, ByVal registerWithScriptManager As Boolean)
      Dim script As New StringBuilder
      Dim args As String() = New String() {Web.HttpUtility.JavaScriptStringEncode(html), CStr(CInt(type)), url, CStr(timeout * 1000)}
      script.AppendLine()
      script.AppendFormat("$(function(){{showInfobox('{0}', {1}, '{2}', {3})}});", args)
      script.AppendLine()

      ' ScriptManager.RegisterStartupScript also delivers the script on partial (UpdatePanel)
      ' postbacks, and True wraps it in script tags. The current handler must be a Page, or CType
      ' throws InvalidCastException.
      If registerWithScriptManager Then
        Dim hnd As Web.UI.Page = CType(Web.HttpContext.Current.CurrentHandler, Web.UI.Page)
        Web.UI.ScriptManager.RegisterStartupScript(hnd, hnd.GetType, Common.NewGUID(8), script.ToString, True)
      Else
        Scripts.RegisterClientScriptBlock(script.ToString, "")
      End If

    End Sub

  End Class

End Class
