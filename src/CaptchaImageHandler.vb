' Serves a captcha picture as a JPEG. The guid query value keys a CaptchaImage stored earlier in
' the shared HttpRuntime cache, or in the caller's session when an "s" value is present, and the
' found object renders the bitmap written to the response. IRequiresSessionState makes that
' session readable.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Web.Caching

Public Class CaptchaImageHandler
    Implements IHttpHandler, SessionState.IRequiresSessionState

#Region " IHttpHandler Members "

    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' One instance may serve many requests because every value lives in locals of
            ' ProcessRequest.
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim app As HttpApplication = context.ApplicationInstance
        Dim guid As String = app.Request.QueryString("guid")

        Dim ci As CaptchaImage = Nothing

        If guid <> "" Then
            'Controllo se il captcha viene da sessione o da cache
            If String.IsNullOrEmpty(app.Request.QueryString("s")) Then

                ci = CType(System.Web.HttpRuntime.Cache.Get(guid), CaptchaImage)

            Else

                ci = CType(HttpContext.Current.Session(guid), CaptchaImage)

            End If
        End If

        ' An empty guid or a key with no stored entry both end here as a 404 with no image.
        If ci Is Nothing Then
            app.Response.StatusCode = 404
            context.ApplicationInstance.CompleteRequest()
            Exit Sub
        End If

        ' Render the image
        Dim bmp As Bitmap = ci.RenderImage()
        bmp.Save(app.Context.Response.OutputStream, ImageFormat.Jpeg)
        bmp.Dispose()

        app.Response.ContentType = "image/jpeg"
        app.Response.StatusCode = 200
        context.ApplicationInstance.CompleteRequest()

    End Sub
#End Region
End Class
