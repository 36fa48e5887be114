Option Explicit On
Option Strict On
Option Infer Off

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports System.Web
Imports System.IO

Public Class json

  ''' <summary>
  ''' Reads the whole raw request body and deserializes it as T. A form-style body such as
  ''' data=%7B%22a%22%3A1%7D is URL-decoded to data={"a":1} and then stripped to {"a":1}.
  ''' </summary>
  Public Shared Function DeserializeIncomingPostData(Of T)() As T
    Dim str As String = ""
    Using reader As New StreamReader(HttpContext.Current.Request.InputStream)
      str = reader.ReadToEnd()
    End Using

    ' The prefix is matched case-insensitively, and decoding happens only when it is present, so a
    ' plain JSON body is parsed exactly as sent.
    If str.StartsWith("data=", True, System.Globalization.CultureInfo.InvariantCulture) Then str = HttpUtility.UrlDecode(str)

    If str > "" AndAlso str.StartsWith("data=", True, System.Globalization.CultureInfo.InvariantCulture) Then
      str = str.Substring("data=".Length)
    End If

    Return JsonConvert.DeserializeObject(Of T)(str)
  End Function

  ''' <summary>
  ''' Discards any buffered output, writes obj as JSON and ends the response, so code after this
  ''' call does not run for the request.
  ''' </summary>
  Public Shared Sub ResponseJSonObject(ByVal obj As Object)
    With HttpContext.Current.Response
      .Clear()
      .Charset = "utf-8"
      .ContentType = "application/json; charset=utf-8"
      .Write(JsonConvert.SerializeObject(obj))
      .End()
    End With
  End Sub

  ''' <summary>
  ''' Same as the other overload, but DateTime values are written in datetimeFormat; for example,
  ''' "yyyy-MM-dd" writes only the date part.
  ''' </summary>
  Public Shared Sub ResponseJSonObject(ByVal obj As Object, ByVal datetimeFormat As String)
    With HttpContext.Current.Response
      .Clear()
      .Charset = "utf-8"
      .ContentType = "application/json; charset=utf-8"
      Dim converter As New IsoDateTimeConverter() With {
        .DateTimeFormat = datetimeFormat
      }
      .Write(JsonConvert.SerializeObject(obj, converter))
      .End()
    End With
  End Sub

End Class
