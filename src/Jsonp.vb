Option Explicit On
Option Strict On
Option Infer Off

Imports Newtonsoft.Json
Imports System.Web
Imports System.Text.RegularExpressions

Public Class jsonp

  ''' <summary>
  ''' Accepts one identifier or a dotted path of them, such as cb or app.handlers.done. Spaces,
  ''' brackets, quotes and an empty string do not match.
  ''' </summary>
  Private Shared ReadOnly CallbackNamePattern As New Regex("^[A-Za-z_$][\w$]*(\.[A-Za-z_$][\w$]*)*$")

  ''' <summary>
  ''' Wraps the indented JSON in a call, cb({...}), served as JavaScript. A name that fails the
  ''' pattern raises ArgumentException before the response is touched.
  ''' </summary>
  Public Shared Sub ResponseJSonpObject(ByVal obj As Object, ByVal callbackFunctionName As String)
    If callbackFunctionName Is Nothing OrElse Not CallbackNamePattern.IsMatch(callbackFunctionName) Then
      Throw New ArgumentException("Invalid callback function name.", "callbackFunctionName")
    End If
    Dim CallbackJSON As String = String.Format("{0}({1})", callbackFunctionName, JsonConvert.SerializeObject(obj, Newtonsoft.Json.Formatting.Indented))
    With HttpContext.Current.Response
      .Clear()
      .Charset = "utf-8"
      .ContentType = "text/javascript"
      .Write(CallbackJSON)
      .End()
    End With
  End Sub
End Class
