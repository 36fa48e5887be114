Option Explicit On
Option Strict On
Option Infer Off

Imports System.Text

Public Class Modal
  ''' <summary>
  ''' to register jQueryUI.dialog as modal page (not dialog), register this also
  ''' https://github.com/kylefox/jquery-modal
  ''' </summary>
  Public Shared Sub ModalCSS(ByVal urlImgClose As String)
    ' The overlay (z-index 101) covers the whole viewport in 75% black, and the window (z-index
    ' 102) stacks above it.
    Dim style As New StringBuilder
    style.Append("html, body{")
    style.Append(" margin:0; padding:0;")
    style.Append("}")
    style.Append(".modal-overlay{")
    style.Append(" position:fixed; z-index:101; top:0; right:0; bottom:0; left:0; width:100%; height:100%; margin:0;padding:0;")
    style.Append(" background:#000000; opacity:.75; filter: alpha(opacity=75); -moz-opacity: 0.75;")
    style.Append("}")
    ' The "* html" rules match only old Internet Explorer, which lacks position:fixed. They fall
    ' back to absolute positioning and an expression() height that spans the whole document.
    style.Append("* html .modal-overlay{")
    style.Append(" position: absolute;")
    style.Append(" height: expression(document.body.scrollHeight > document.body.offsetHeight ? document.body.scrollHeight : document.body.offsetHeight + 'px');")
    style.Append("}")
    style.Append(".modal-window{")
    ' With zero margin here, it is the window's top-left corner, not its centre, that lands at the
    ' viewport's centre.
    style.Append(" position:fixed; z-index:102; left:50%; top:50%; margin:0; padding:0;")
    style.Append("}")
    style.Append("* html .modal-window{")
    style.Append(" position:absolute;")
    style.Append("}")
    style.Append(".close-window{")
    ' A 30px close button hangs half outside the window's top-right corner. The huge text-indent
    ' hides its text, so only the image from urlImgClose shows.
    style.Append(" position:absolute; overflow:hidden; cursor:pointer; width:30px; height:30px; right:-15px; top:-15px; text-indent:-99999px;")
    style.AppendFormat(" background:transparent url('{0}') no-repeat scroll right top;", urlImgClose)
    style.Append("}")
    Styles.RegisterStyleBlock(style, "")
  End Sub

End Class
