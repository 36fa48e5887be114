Imports System.Drawing

''' <summary>
''' A captcha that a site keeps in HttpRuntime.Cache or Session under a guid, for
''' CaptchaImageHandler to serve. RenderImage draws it through Captcha2.
''' </summary>
Public Class CaptchaImage
    Public Property Text As String
    Public Property Width As Integer
    Public Property Height As Integer

    Public Sub New(text As String, width As Integer, height As Integer)
        Me.Text = text
        Me.Width = width
        Me.Height = height
    End Sub

    ''' <summary>A new Bitmap each call; the caller disposes it.</summary>
    Public Function RenderImage() As Bitmap
        Return New Captcha2(Text, Width, Height, "Arial", 24).Image
    End Function
End Class
