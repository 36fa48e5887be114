' Builds the text of a jQuery $.ajax call for pages to emit as script, and turns the JSON body
' such a call posts back into a typed object on the server. The builder splices its arguments
' verbatim into the script, so callers must pass valid JavaScript fragments. The deserializer
' reads the current request's input stream.
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.Script.Serialization

Public Class jQuery

    ''' <summary>
    ''' Indicate the method used to get the page
    ''' </summary>
    Public Enum GetPost
        NotSet = 0
        [POST] = 1
        [GET] = 2
    End Enum

    Public Shared Function jQueryAjax(RequestURL As String, _
                                       Timeout As Integer, _
                                        DataToSend As String, _
                                         RequestMethod As GetPost, _
                                          OnSuccess As String, _
                                           OnError As String, _
                                            OnComplete As String) As System.Text.StringBuilder

        Dim js As New Text.StringBuilder
        ' An empty URL produces a console message instead of a request, so the returned script
        ' still runs without error.
        If RequestURL = "" Then
            js.Append("console.log('Public Shared Function jQueryAjax() > empty request uri!');")

        Else
            ' App-relative paths are resolved against the application's virtual root; for example,
            ' "~/api/x" under root "/app" becomes "/app/api/x".
            If RequestURL.StartsWith("~/") Then
                RequestURL = System.Web.VirtualPathUtility.ToAbsolute(RequestURL)
            End If
            js.Append("$.ajax({")
            js.Append(" cache: false,")
            ' The type option is written only for POST or GET. With NotSet, which the shorter
            ' overload passes, jQuery falls back on its own default method.
            If RequestMethod > GetPost.NotSet Then js.AppendFormat(" type: '{0}',", System.Enum.GetName(GetType(GetPost), RequestMethod)).ToString().ToLower()
            js.Append(" dataType: 'json',")
            js.Append(" contentType: 'application/json; charset=utf-8',")
            ' DataToSend is wrapped in braces, so it must be object members such as "id: 5", not a
            ' whole object literal.
            js.AppendFormat(" data: {{{0}}},", DataToSend)
            js.AppendFormat(" url: '{0}',", RequestURL)
            ' Timeout is in seconds and is multiplied by 1000 in the script; zero or a negative
            ' value becomes 10 seconds, that is 10000 ms.
            js.AppendFormat(" timeout: {0}*1000,", IIf(Timeout > 0, Timeout, 10))
            js.AppendFormat(" success: function(data, status){{ {0} }},", OnSuccess)
            js.AppendFormat(" error: function(xhr, status, e){{ {0} }},", OnError)
            js.AppendFormat(" complete: function(status){{ {0} }}", OnComplete)
            js.Append("});")
        End If

        Return js
    End Function

    Public Shared Function jQueryAjax(RequestURL As String, _
                                       Timeout As Integer, _
                                        DataToSend As String, _
                                          OnSuccess As String, _
                                           OnError As String, _
                                            OnComplete As String) As System.Text.StringBuilder

        Return jQueryAjax(RequestURL, Timeout, DataToSend, GetPost.NotSet, OnSuccess, OnError, OnComplete)
    End Function

    ''' <summary>
    ''' Deserialize the "data" field from a jQuery AJAX (post) call.
    ''' </summary>
    ''' <typeparam name="T">A class to create with the sent data</typeparam>
    Public Shared Function DeserializePOSTData(Of T As New)() As T
        Dim reader = New StreamReader(HttpContext.Current.Request.InputStream)

        Dim rawJSON As String = reader.ReadToEnd()
        ' A form post (data=...) is URL-decoded; a raw JSON body is read as it is, so a "+"
        ' inside it stays.
        If rawJSON.StartsWith("data=", StringComparison.InvariantCultureIgnoreCase) Then rawJSON = System.Web.HttpUtility.UrlDecode(rawJSON, System.Text.Encoding.UTF8)

        'remove if starts with data=
        If Not String.IsNullOrEmpty(rawJSON) AndAlso rawJSON.StartsWith("data=", StringComparison.InvariantCultureIgnoreCase) Then
            rawJSON = rawJSON.Substring("data=".Length)
        End If

        Dim rclass As New JavaScriptSerializer

        ' The As New constraint lets the serializer create T; malformed JSON makes Deserialize
        ' throw to the caller.
        Dim data As T = rclass.Deserialize(Of T)(rawJSON)

        Return data
    End Function
End Class
