' Static helpers that work on the current ASP.NET request and on outgoing System.Net requests.
' They write text, file downloads and resized images to the response, fetch or post data to remote
' URLs, and rewrite query strings and host names. Download content types come from ResponseType
' member names, which GetResponseTypeString turns into MIME strings, and the byte, string and file
' entry points all funnel into the six-argument ResponseBYTE. The class keeps no state of its own,
' but every response helper reads HttpContext.Current, so those helpers must run inside a live
' request.
Option Strict On
Imports System
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.HttpContext

Public Class HTTP

    ''' <summary>
    ''' Member names encode MIME types: one underscore stands for "/", two for "-", and three for
    ''' "+". New members must follow this pattern, because GetResponseTypeString builds the
    ''' content-type string from the name alone.
    ''' </summary>
    Public Enum ResponseType
        Application_APR
        Application_PDF
        Application_Octet__Stream
        Application_XML
        Application_ZIP

        Image_BMP
        Image_GIF
        Image_JPEG
        Image_IEF
        Image_PNG
        Image_TIFF
        Image_SVG___XML
        Image_X_ICON

        Text_CSS
        Text_HTML
        Text_Plain
        Text_Richtext
        Text_RTF
    End Enum

    ''' <summary>
    ''' Returns the file-system root of the running application, taken from the current request, so
    ''' it needs an HttpContext.
    ''' </summary>
    Public Shared Function GetPhysicalApplicationPath() As String
        Dim req As Web.HttpRequest
        req = HttpContext.Current.Request
        Return req.PhysicalApplicationPath
    End Function

    ''' <summary>
    ''' Discards any output already buffered, writes only the builder's text, then ends the
    ''' response, so nothing queued by the page before this call reaches the client.
    ''' </summary>
    Public Shared Sub ResponseWrite(sb As StringBuilder)
        Dim resp As Web.HttpResponse
        resp = HttpContext.Current.Response

        resp.Clear()
        resp.Write(sb)
        resp.End()
    End Sub

    ''' <summary>
    ''' Same as the StringBuilder overload. Clear, write and End run in that order, so code after
    ''' the call does not run in the page.
    ''' </summary>
    Public Shared Sub ResponseWrite(inString As String)
        Dim resp As Web.HttpResponse
        resp = HttpContext.Current.Response

        resp.Clear()
        resp.Write(inString)
        resp.End()
    End Sub

    ''' <summary>
    ''' Turns a ResponseType into a MIME string. Only Application_Octet__Stream is refined from the
    ''' file extension, so an explicit type always wins over the file name.
    ''' </summary>
    Private Shared Function GetResponseTypeString(respType As ResponseType, fileName As String) As String

        ' The AndAlso keeps IndexOf from running on an empty or missing name. An unknown
        ' extension, or a name without a dot, leaves the type as octet-stream.
        If respType = ResponseType.Application_Octet__Stream And (fileName > "" AndAlso fileName.IndexOf(".") > -1) Then
            ' Lowercasing does not change the length, so the index found on the original name
            ' still lines up. For example, "Report.PDF" gives "pdf", which maps to
            ' Application_PDF.
            Dim fExt As String = fileName.ToLower.Substring(fileName.LastIndexOf(".") + 1)
            Select Case fExt
                Case "apr" : respType = ResponseType.Application_APR
                Case "pdf" : respType = ResponseType.Application_PDF
                Case "xml" : respType = ResponseType.Application_XML
                Case "zip" : respType = ResponseType.Application_ZIP

                Case "bmp" : respType = ResponseType.Image_BMP
                Case "gif" : respType = ResponseType.Image_GIF
                Case "ief" : respType = ResponseType.Image_IEF
                Case "jpg", "jpeg" : respType = ResponseType.Image_JPEG
                Case "png" : respType = ResponseType.Image_PNG
                Case "svg" : respType = ResponseType.Image_SVG___XML
                Case "tif", "tiff" : respType = ResponseType.Image_TIFF
                Case "ico" : respType = ResponseType.Image_X_ICON

                Case "css" : respType = ResponseType.Text_CSS
                Case "htm", "html" : respType = ResponseType.Text_HTML
                Case "txt" : respType = ResponseType.Text_Plain
                Case "rtf" : respType = ResponseType.Text_RTF
            End Select
        End If

        Dim str As String
        str = System.Enum.GetName(GetType(ResponseType), respType)

        ' The order matters. Replacing "_" first would turn "__" into "//". Traced through the
        ' three steps, "Image_SVG___XML" becomes "Image_SVG+XML" and then "Image/SVG+XML", and
        ' "Application_Octet__Stream" becomes "Application/Octet-Stream".
        str = Replace(str, "___", "+")
        str = Replace(str, "__", "-")
        str = Replace(str, "_", "/")

        Return str
    End Function

    ''' <summary>
    ''' Encodes the text with the given encoding, or with UTF-8 when it is Nothing, then passes the
    ''' bytes and the same encoding on, so the charset header matches the bytes.
    ''' </summary>
    Public Shared Sub ResponseBYTE(str As String, fileName As String, contentType As ResponseType, encoding As Encoding, appendBOM As Boolean)
        If encoding Is Nothing Then encoding = System.Text.Encoding.UTF8
        Dim buff() As Byte
        buff = encoding.GetBytes(str)
        ResponseBYTE(buff, fileName, contentType, encoding, appendBOM)
    End Sub

    ''' <summary>
    ''' StringBuilder twin of the string overload, with the same UTF-8 default.
    ''' </summary>
    Public Shared Sub ResponseBYTE(sb As StringBuilder, fileName As String, contentType As ResponseType, encoding As Encoding, appendBOM As Boolean)
        If encoding Is Nothing Then encoding = System.Text.Encoding.UTF8
        Dim buff() As Byte
        buff = encoding.GetBytes(sb.ToString)
        ResponseBYTE(buff, fileName, contentType, encoding, appendBOM)
    End Sub

    ''' <summary>
    ''' Sends the bytes as an attachment without adding a BOM.
    ''' </summary>
    Public Shared Sub ResponseBYTE(buff() As Byte, fileName As String, contentType As ResponseType, encoding As Encoding)
        ResponseBYTE(buff, fileName, contentType, encoding, False, False)
    End Sub

    ''' <summary>
    ''' Sends the bytes as an attachment, adding a BOM only when asked.
    ''' </summary>
    Public Shared Sub ResponseBYTE(buff() As Byte, fileName As String, contentType As ResponseType, encoding As Encoding, appendBOM As Boolean)
        ResponseBYTE(buff, fileName, contentType, encoding, appendBOM, False)
    End Sub

    ''' <summary>
    ''' Core writer that every ResponseBYTE overload and ResponseFile reach. It prepares the bytes,
    ''' sets the content type, caching and disposition headers, writes, and then ends the response.
    ''' </summary>
    Public Shared Sub ResponseBYTE(buff() As Byte, fileName As String, contentType As ResponseType, encoding As Encoding, appendBOM As Boolean, displayOnBrowser As Boolean)
        Dim outBuff() As Byte = Nothing

        If encoding Is Nothing Then encoding = System.Text.Encoding.UTF8

        ' The BOM is added only to a non-empty buffer. It is never added twice: when the buffer
        ' already starts with the three BOM bytes, it is sent as it is.
        If appendBOM And (buff IsNot Nothing AndAlso buff.Length > 0) Then
            Dim BOM() As Byte
            BOM = {239, 187, 191}
            If buff(0) = BOM(0) AndAlso buff(1) = BOM(1) AndAlso buff(2) = BOM(2) Then
                outBuff = buff
            Else
                ' outBuff starts as Nothing, and Array.Resize allocates it at BOM length plus data
                ' length, so a 10-byte buffer becomes 13 bytes with the data copied after the
                ' prefix.
                Array.Resize(outBuff, BOM.Length + buff.Length)
                Array.Copy(BOM, 0, outBuff, 0, BOM.Length)
                Array.Copy(buff, 0, outBuff, BOM.Length, buff.Length)
            End If
        Else
            outBuff = buff
        End If

        Dim cntType As String
        ' A ResponseType of Application_Octet__Stream with the file name "a.zip" yields
        ' "Application/ZIP".
        cntType = GetResponseTypeString(contentType, fileName)

        Dim resp As Web.HttpResponse
        resp = HttpContext.Current.Response

        With resp
            .Clear()
            ' ClearContent and ClearHeaders can throw once headers have already been sent. The
            ' empty Catch blocks let the download continue anyway.
            Try : .ClearContent() : Catch : End Try
            Try : .ClearHeaders() : Catch : End Try
            .Buffer = True
            .BufferOutput = True

            ' Expires = -1, NoCache and the explicit no-store header together stop browsers and
            ' proxies from reusing the file.
            .Expires = -1
            .Cache.SetCacheability(HttpCacheability.NoCache)

            .ContentType = cntType
            .Charset = encoding.WebName
            .ContentEncoding = encoding

            .AppendHeader("expires", "-1")
            .AppendHeader("content-type", cntType)
            .AppendHeader("cache-control", "no-store, no-cache")
            .AppendHeader("content-description", "File Transfer")

            ' "inline" asks the browser to show the content itself, while "attachment" asks it to
            ' save the content under fileName.
            If displayOnBrowser Then
                .AppendHeader("content-disposition", "inline; filename=" & fileName)
            Else
                .AppendHeader("content-disposition", "attachment; filename=" & fileName)
            End If
            ' When there are no bytes, the headers are still sent, but with no content-length and
            ' no body.
            If outBuff IsNot Nothing AndAlso outBuff.Length > 0 Then
                .AppendHeader("content-length", outBuff.Length.ToString)
                .BinaryWrite(outBuff)
            End If

            .Flush()
            ' End stops the request here, so callers never get control back after a successful
            ' call.
            .End()
        End With
    End Sub

    ''' <summary>
    ''' Writes the text as UTF-8 HTML with caching off. Headers are set before Clear, and Clear
    ''' removes only the body output.
    ''' </summary>
    Public Shared Sub ResponseString(content As String)
        Dim resp As Web.HttpResponse
        resp = HttpContext.Current.Response
        With resp
            .Buffer = True
            .BufferOutput = True
            .ClearHeaders()

            .Expires = -1
            .ContentType = "text/html"
            .Cache.SetCacheability(HttpCacheability.NoCache)
            .Charset = "utf-8"

            .AppendHeader("expires", "-1")
            .AppendHeader("content-type", "text/html")

            .Clear()
            .ClearContent()
            .Write(content)

            .Flush()
            ' CompleteRequest skips the rest of the pipeline without aborting the thread, so,
            ' unlike ResponseBYTE, the caller's code after this call still runs.
            HttpContext.Current.ApplicationInstance.CompleteRequest()
        End With
    End Sub

    ''' <summary>
    ''' Serves a file on disk as a download. With no responseFileName given, the text after the last
    ''' backslash is used, so "C:\docs\a.pdf" is sent as "a.pdf".
    ''' </summary>
    Public Shared Sub ResponseFile(ByRef err As String, filePath As String, Optional responseFileName As String = "")
        If responseFileName = "" And filePath > "" Then
            If filePath.IndexOf("\") > -1 Then
                responseFileName = filePath.Substring(filePath.LastIndexOf("\") + 1)
            Else
                responseFileName = filePath
            End If
        End If

        Dim buff() As Byte
        ' err is passed through to InOut.FileToByteArray. When no bytes come back, nothing is
        ' written and the response stays untouched.
        buff = InOut.FileToByteArray(err, filePath)

        If buff IsNot Nothing AndAlso buff.Length > 0 Then
            ' Passing octet-stream lets the file extension pick the real MIME type inside
            ' GetResponseTypeString.
            ResponseBYTE(buff, responseFileName, ResponseType.Application_Octet__Stream, Encoding.UTF8)
        End If
    End Sub

    ''' <summary>
    ''' Anonymous GET. Credentials are skipped because all three of them are empty.
    ''' </summary>
    Public Shared Function ReadFromURL(ByRef statusCode As System.Net.HttpStatusCode, requestUriString As String, timeout As Integer) As String
        Return ReadFromURL(statusCode, requestUriString, "", "", "", timeout)
    End Function

    ''' <summary>
    ''' Returns the body of a GET, or "" on failure, and reports the outcome through statusCode.
    ''' </summary>
    Public Shared Function ReadFromURL(ByRef statusCode As System.Net.HttpStatusCode, requestUriString As String, username As String, password As String, domain As String, timeout As Integer) As String
        Dim str As String = ""

        Dim req As System.Net.WebRequest
        req = System.Net.WebRequest.Create(requestUriString)
        req.Method = "GET"
        ' timeout is in seconds, so 30 becomes 30000 ms. Zero or a negative value keeps the
        ' WebRequest default.
        If timeout > 0 Then req.Timeout = timeout * 1000
        ' Credentials are attached when either the user name or the password is non-empty.
        If (username & password) > "" Then
            req.Credentials = New System.Net.NetworkCredential(username, password, domain)
        End If

        Try
            Dim resp As System.Net.WebResponse = req.GetResponse()
            Dim sr As System.IO.StreamReader = New System.IO.StreamReader(resp.GetResponseStream())
            str = sr.ReadToEnd()
            sr.Close()
            ' Any response that GetResponse returns without throwing is reported as OK.
            statusCode = System.Net.HttpStatusCode.OK
        Catch wex As System.Net.WebException
            Try
                Dim webResp As System.Net.HttpWebResponse
                ' A failure with no HTTP response, such as a DNS error or a timeout, leaves
                ' wex.Response as Nothing. Reading StatusCode then throws, and the inner Catch
                ' reports NotFound instead.
                webResp = CType(wex.Response, System.Net.HttpWebResponse)
                statusCode = webResp.StatusCode
                webResp.Close()
            Catch ex As Exception
                statusCode = Net.HttpStatusCode.NotFound
            End Try
        End Try

        Return str
    End Function

    ''' <summary>
    ''' Returns the live response stream, or Nothing when the request fails. The caller owns the
    ''' stream and must close it to release the connection.
    ''' </summary>
    Public Shared Function ReadStream(requestUriString As String, username As String, password As String, domain As String) As System.IO.Stream
        Dim ret As IO.Stream = Nothing
        Dim req As System.Net.WebRequest
        req = System.Net.WebRequest.Create(requestUriString)
        req.Method = "GET"
        If (username & password) > "" Then
            req.Credentials = New System.Net.NetworkCredential(username, password, domain)
        End If

        Try
            Dim resp As System.Net.WebResponse = req.GetResponse()
            ret = resp.GetResponseStream
        Catch ex As Exception
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Reads the whole stream as text and URL-decodes it. Closing the reader also closes the stream
    ''' that was passed in.
    ''' </summary>
    Public Shared Function ReadStream(requestInputStream As IO.Stream) As String
        Dim sr As IO.StreamReader = New IO.StreamReader(requestInputStream)
        Dim str As String = sr.ReadToEnd()
        sr.Close()

        Return HttpUtility.UrlDecode(str)
    End Function

    ''' <summary>
    ''' Posts raw bytes. The body is written to the request stream before GetResponse sends the
    ''' request.
    ''' </summary>
    Public Shared Sub PostBytes(remoteURL As String, bytes() As Byte, ByRef statusDesc As String)
        Dim req As Net.HttpWebRequest = CType(Net.WebRequest.Create(remoteURL), Net.HttpWebRequest)
        req.Method = "POST"
        ' An empty file name gives the plain "Application/Octet-Stream" type.
        req.ContentType = GetResponseTypeString(ResponseType.Application_Octet__Stream, "")
        req.ContentLength = bytes.Length

        Dim post As IO.Stream = req.GetRequestStream()
        post.Write(bytes, 0, bytes.Length)

        Try
            Dim resp As Net.HttpWebResponse = CType(req.GetResponse(), Net.HttpWebResponse)
            ' statusDesc gets the server's description on 200, and the numeric status otherwise.
            ' When GetResponse throws, statusDesc keeps its incoming value.
            statusDesc = CStr(IIf(resp.StatusCode = Net.HttpStatusCode.OK, resp.StatusDescription, resp.StatusCode))
            resp.Close()

        Catch ex As Exception
        Finally
            post.Flush()
            post.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Posts bytes and returns the reply through ByRef arguments. responseData is set only on a
    ''' 200, and responseException only on a WebException.
    ''' </summary>
    Public Shared Sub RequestPostFromURL(postURL As String, postData() As Byte, timeout As Integer, ByRef responseData() As Byte, ByRef responseStatus As System.Net.HttpStatusCode, ByRef responseException As System.Exception)
        Dim req As System.Net.HttpWebRequest
        req = CType(System.Net.WebRequest.Create(postURL), System.Net.HttpWebRequest)
        req.Method = "POST"
        req.ContentType = "Application/Octet-Stream"
        req.ContentLength = postData.Length
        ' The same seconds-to-milliseconds value limits both waiting for the response and each
        ' stream read or write.
        req.Timeout = timeout * 1000
        req.ReadWriteTimeout = timeout * 1000

        Dim post As IO.Stream = req.GetRequestStream()

        post.Write(postData, 0, postData.Length)
        post.Flush()
        ' The request stream is closed before GetResponse, which completes the upload of exactly
        ' ContentLength bytes.
        post.Close()

        Try
            Dim resp As System.Net.HttpWebResponse
            resp = CType(req.GetResponse(), System.Net.HttpWebResponse)

            If resp Is Nothing Then
                responseStatus = System.Net.HttpStatusCode.NoContent
            Else
                responseStatus = resp.StatusCode
                If responseStatus = System.Net.HttpStatusCode.OK Then
                    responseData = InOut.StreamToByteArray(resp.GetResponseStream, resp.ContentLength)
                End If
                resp.Dispose()
            End If
        Catch wex As System.Net.WebException
            ' Every WebException, including an HTTP error reply from the server, is reported as
            ' InternalServerError. The exception itself is returned so the real cause can be read.
            responseStatus = Net.HttpStatusCode.InternalServerError
            responseException = wex
        End Try
    End Sub

    ''' <summary>
    ''' GET that returns the body bytes, or Nothing on any failure. contentType is assigned only
    ''' when a response arrives.
    ''' </summary>
    Public Shared Function RequestBytes(uri As String, username As String, password As String, domain As String, timeout As Integer, ByRef contentType As String) As Byte()
        Dim req As System.Net.WebRequest
        req = System.Net.WebRequest.Create(uri)
        req.Method = "GET"
        If timeout > 0 Then req.Timeout = timeout * 1000
        If (username & password) > "" Then
            req.Credentials = New System.Net.NetworkCredential(username, password, domain)
        End If

        Dim buff() As Byte = Nothing
        Try
            Dim resp As System.Net.WebResponse = req.GetResponse()
            contentType = resp.ContentType
            buff = InOut.StreamToByteArray(resp.GetResponseStream, resp.ContentLength)
            resp.Close()
        Catch ex As Net.WebException
            ' Closing the error response frees its connection even though no data is returned.
            If ex.Response IsNot Nothing Then ex.Response.Close()
        Catch ex As Exception
        End Try

        Return buff
    End Function

    ''' <summary>
    ''' Streams the response to SavePath one byte at a time, overwriting any existing file. It
    ''' returns True when the end of the stream is reached. Failures while connecting or opening the
    ''' file escape to the caller.
    ''' </summary>
    Public Shared Function DownloadFromURL(RequestUriString As String, SavePath As String) As Boolean
        Dim result As Boolean

        Dim req = System.Net.WebRequest.Create(RequestUriString)
        Dim resp As System.Net.WebResponse = req.GetResponse()
        Dim br As System.IO.BinaryReader = New System.IO.BinaryReader(resp.GetResponseStream())
        Dim fs As System.IO.FileStream = New System.IO.FileStream(SavePath, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
        Dim bw As System.IO.BinaryWriter = New System.IO.BinaryWriter(fs)

        Try
            While True
                bw.Write(br.ReadByte())
            End While
        Catch iex As System.IO.EndOfStreamException
            result = True
        End Try

        bw.Close()
        bw = Nothing
        fs.Close()
        fs = Nothing
        br.Close()
        br = Nothing
        resp.Close()
        resp = Nothing
        req = Nothing
        Return result
    End Function

    ''' <summary>
    ''' Downloads a URL into memory with WebClient. It returns Nothing on any failure, and the
    ''' client is disposed either way.
    ''' </summary>
    Public Shared Function DownloadFromURL(RequestUriString As String) As Byte()
        Dim wclient As New Net.WebClient
        Dim Tmpbuff() As Byte = Nothing
        Dim val() As Byte = Nothing
        Try
            Dim ms As New System.IO.MemoryStream(wclient.DownloadData(RequestUriString))
            ' The ReDim bound is length minus one, because VB array bounds are inclusive.
            ReDim Tmpbuff(CInt(ms.Length) - 1)
            ms.Read(Tmpbuff, 0, CInt(ms.Length))
            ms.Dispose()
            val = Tmpbuff
        Catch
        Finally
            wclient.Dispose()
        End Try
        Return val
    End Function

    ''' <summary>
    ''' Same byte-by-byte copy as DownloadFromURL, but built on HttpWebRequest with an explicit GET.
    ''' True means the end of the stream was reached.
    ''' </summary>
    Public Shared Function SaveHTML(URL As String, SavePath As String) As Boolean
        Dim result As Boolean
        Dim req As Net.HttpWebRequest = CType(Net.WebRequest.Create(URL), Net.HttpWebRequest)
        req.Method = "GET"


        Dim resp As System.Net.HttpWebResponse = CType(req.GetResponse(), System.Net.HttpWebResponse)
        Dim br As System.IO.BinaryReader = New System.IO.BinaryReader(resp.GetResponseStream())
        Dim fs As System.IO.FileStream = New System.IO.FileStream(SavePath, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
        Dim bw As System.IO.BinaryWriter = New System.IO.BinaryWriter(fs)

        Try
            While True
                bw.Write(br.ReadByte())
            End While
        Catch iex As System.IO.EndOfStreamException
            result = True
        End Try

        bw.Close()
        bw = Nothing
        fs.Close()
        fs = Nothing
        br.Close()
        br = Nothing
        resp.Close()
        resp = Nothing
        req = Nothing
        Return result
    End Function

    ''' <summary>
    ''' Fetches an image, scales it to fit the given box, and writes it straight to the current
    ''' response. The response is not cleared or ended first.
    ''' </summary>
    Public Shared Sub RequestImage(imageURL As String, maxImageWidth As Integer, maxImageHeight As Integer, maintainRatio As Boolean)
        Dim req As Net.HttpWebRequest = CType(Net.WebRequest.Create(imageURL), Net.HttpWebRequest)
        If req Is Nothing Then Exit Sub
        req.Method = "GET"
        Dim resp As Net.HttpWebResponse = Nothing
        Try
            resp = CType(req.GetResponse, Net.HttpWebResponse)
        Catch
        End Try
        ' Leaves without writing anything when the fetch failed or the server sent no content
        ' length, as with chunked replies.
        If resp Is Nothing OrElse resp.ContentLength < 0 Then Exit Sub
        Dim s As System.IO.Stream = resp.GetResponseStream
        Dim immagineOriginale As Drawing.Bitmap = CType(Drawing.Image.FromStream(s), Drawing.Bitmap)

        Dim miniatura As Drawing.Bitmap = Nothing
        Dim thumbX As Integer = maxImageWidth
        Dim thumbY As Integer = maxImageHeight

        ' Fits the image inside the box. For 800x400 in a 200x150 box, the height becomes
        ' Int(400*200/800)=100, giving 200x100. For 800x600 in a 200x100 box, the first pass gives
        ' 200x150, then the width shrinks to Int(200*100/150)=133, giving 133x100. Without
        ' maintainRatio the image is stretched to exactly the box size.
        If maintainRatio Then
            If immagineOriginale.Width > immagineOriginale.Height Then
                thumbX = maxImageWidth
                thumbY = CInt(Int(immagineOriginale.Height * (maxImageWidth / immagineOriginale.Width)))
                If thumbY > maxImageHeight Then
                    thumbX = CInt(Int(thumbX * (maxImageHeight / thumbY)))
                    thumbY = maxImageHeight
                End If
            Else
                thumbY = maxImageHeight
                thumbX = CInt(Int(immagineOriginale.Width * (maxImageHeight / immagineOriginale.Height)))
                If thumbX > maxImageWidth Then
                    thumbY = CInt(Int(thumbY * (maxImageWidth / thumbX)))
                    thumbX = maxImageWidth
                End If
            End If
        End If

        miniatura = New Drawing.Bitmap(thumbX, thumbY)
        Dim g As Drawing.Graphics = Drawing.Graphics.FromImage(miniatura)
        g.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBilinear
        ' The white fill shows through wherever the source is transparent.
        g.FillRectangle(Drawing.Brushes.White, 0, 0, thumbX, thumbY)
        g.DrawImage(immagineOriginale, 0, 0, thumbX, thumbY)
        immagineOriginale.Dispose()

        ' The output format follows the URL's extension, and any extension not listed falls back
        ' to JPEG.
        Dim fmt As Drawing.Imaging.ImageFormat = Drawing.Imaging.ImageFormat.Jpeg
        Dim contentType As String = "image/jpeg"
        Dim ext As String = imageURL.ToLower.Substring(imageURL.LastIndexOf("."))
        Select Case ext
            Case ".bmp" : contentType = "image/bmp" : fmt = Drawing.Imaging.ImageFormat.Bmp
            Case ".gif" : contentType = "image/gif" : fmt = Drawing.Imaging.ImageFormat.Gif
            Case ".ico" : contentType = "image/x-icon" : fmt = Drawing.Imaging.ImageFormat.Icon
            Case ".jpg", ".jpe", ".jpeg" : contentType = "image/jpeg" : fmt = Drawing.Imaging.ImageFormat.Jpeg
            Case ".png" : contentType = "image/png" : fmt = Drawing.Imaging.ImageFormat.Png
            Case ".tif", ".tiff" : contentType = "image/tiff" : fmt = Drawing.Imaging.ImageFormat.Tiff
        End Select

        Dim objResp As System.Web.HttpResponse
        objResp = HttpContext.Current.Response
        objResp.ContentType = contentType

        ' PNG is encoded into a MemoryStream first, because the PNG encoder needs a seekable
        ' stream, which the response output stream is not.
        If ext = ".png" Then
            Dim ms As New IO.MemoryStream
            miniatura.Save(ms, Drawing.Imaging.ImageFormat.Png)
            ms.WriteTo(objResp.OutputStream)
        Else
            miniatura.Save(objResp.OutputStream, fmt)
        End If
        g.Dispose()
        miniatura.Dispose()
        resp.Close()
    End Sub

    Public Shared Function GetLocalHostAddress() As String
        Dim ret As String = "localhost"
        Dim hostName As String = HttpContext.Current.Request.ServerVariables("HTTP_HOST")
        ' The host name, without its port, is resolved, then its canonical name is resolved again. The last IPv4
        ' address in the list wins, and "localhost" is returned when none exists.
        Dim iphe As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(New Uri("http://" & hostName).DnsSafeHost)
        Dim hn As String = iphe.HostName
        iphe = System.Net.Dns.GetHostEntry(hn)
        For Each ipa As System.Net.IPAddress In iphe.AddressList
            If ipa.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                ret = ipa.ToString
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Rewrites query in place, dropping every pair named itemToRemove. Each kept pair is prefixed
    ''' with "&amp;", so "?a=1&amp;b=2" with "a" becomes "&amp;b=2", and an empty query becomes "".
    ''' </summary>
    Public Shared Sub GetQueryString(ByRef query As String, itemToRemove As String)
        If query > "" AndAlso query.StartsWith("?") Then query = query.Substring(1)
        Dim st As New StringBuilder
        Dim qss() As String = Split(query, "&")
        For Each qs As String In qss
            ' The lowercased name of the pair is matched whole, so "a" keeps "ab=3", and an
            ' itemToRemove containing capitals never matches.
            If qs > "" AndAlso qs.ToLower.Split("="c)(0) <> itemToRemove Then st.AppendFormat("&{0}", qs)
        Next
        query = st.ToString
    End Sub

    ''' <summary>
    ''' Returns the decoded value of paramName, or Nothing when it is absent. Repeated names come
    ''' back joined with commas.
    ''' </summary>
    Public Shared Function GetQueryParamValue(query As String, paramName As String, paramValue As String) As String
        Dim oCol As System.Collections.Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(query)
        Return oCol.Get(paramName)
    End Function

    ''' <summary>
    ''' ParseQueryString ignores a leading "?". Set replaces every existing value of the name, or
    ''' adds it. "?a=1&amp;b=2" with b set to 5 gives "?a=1&amp;b=5", and an empty query gives
    ''' "?b=5".
    ''' </summary>
    Public Shared Function ReplaceQueryParam(query As String, paramName As String, paramValue As String) As String
        Dim oCol As System.Collections.Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(query)
        oCol.Set(paramName, paramValue)
        Return ("?" & oCol.ToString)
    End Function

    ''' <summary>
    ''' Removing the only parameter leaves just "?". ToString URL-encodes the values again.
    ''' </summary>
    Public Shared Function RemoveQueryParam(query As String, paramName As String) As String
        Dim oCol As System.Collections.Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(query)
        oCol.Remove(paramName)
        Return ("?" & oCol.ToString)
    End Function

    ''' <summary>
    ''' Behind a proxy that sends X-Forwarded-Host, every occurrence of the local host text in url
    ''' is swapped for the forwarded host. Without that header, url is returned unchanged.
    ''' </summary>
    Public Shared Function Replace_HTTP_HOST(url As String) As String
        Dim req As System.Web.HttpRequest
        req = System.Web.HttpContext.Current.Request
        Dim forwardedHost As String = req.ServerVariables("HTTP_X_FORWARDED_HOST")
        If forwardedHost > "" Then
            Dim httpHost As String = req.ServerVariables("HTTP_HOST")
            url = Replace(url, httpHost, forwardedHost)
        End If
        Return url
    End Function

    Public Enum ServerVariablesOutputFormat
        Text
        HtmlTable
    End Enum

    ''' <summary>
    ''' Dumps every server variable of the current request, either one "name: value" line each or as
    ''' a styled HTML table. A format outside the enum returns "".
    ''' </summary>
    Public Shared Function GetServerVariables(outputFormat As ServerVariablesOutputFormat) As String
        Dim req As System.Web.HttpRequest
        req = System.Web.HttpContext.Current.Request
        Dim sb As New System.Text.StringBuilder

        If outputFormat = ServerVariablesOutputFormat.Text Then
            sb.Append("Server Variables Collection")
            For Each k As String In req.ServerVariables
                sb.AppendLine()
                sb.AppendFormat("{0}: {1}", k, req.ServerVariables(k).ToString)
            Next

        ElseIf outputFormat = ServerVariablesOutputFormat.HtmlTable Then
            sb.AppendLine("<style>")
            sb.AppendLine("table { border-spacing:0; border-collapse:collapse; font-family:'courier new'; font-size:11px; border-left:solid 1px silver; border-bottom:solid 1px silver; }")
            sb.AppendLine("td { border-top:solid 1px silver; border-right:solid 1px silver; vertical-align:top; }")
            sb.AppendLine("</style>")
            sb.Append("<table><caption><strong>Server Variables Collection</strong></caption>")
            For Each k As String In req.ServerVariables
                sb.AppendLine("<tr>")
                ' Names and values are HTML-encoded, so header contents cannot change the markup
                ' of the table.
                sb.AppendFormat("<td><b>{0}</b></td><td>{1}</td>", HttpUtility.HtmlEncode(k), HttpUtility.HtmlEncode(req.ServerVariables(k).ToString))
                sb.AppendLine("</tr>")
            Next
            sb.Append("</table>")
        End If

        Return sb.ToString
    End Function

End Class
