Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' Draws a captcha code over background noise: each character in textColor at a small random
''' offset and angle, crossed by lines in textNoiseColor.
''' </summary>
Public Class Captcha2
    Implements IDisposable

    Private ReadOnly _image As Bitmap

    ''' <summary>
    ''' The short overload fixes the palette: a white background with light gray confetti, dark
    ''' slate gray characters and gray noise lines.
    ''' </summary>
    Public Sub New(code As String, width As Integer, height As Integer, fontFamily As String, fontSize As Single)
        Me.New(code, width, height, fontFamily, fontSize, Color.White, Color.LightGray, Color.DarkSlateGray, Color.Gray)
    End Sub

    Public Sub New(code As String, width As Integer, height As Integer, fontFamily As String, fontSize As Single, bgColor As Color, bgNoiseColor As Color, textColor As Color, textNoiseColor As Color)
        Dim rnd As New Random()
        _image = New Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        Using g As Graphics = Graphics.FromImage(_image), font As New Font(fontFamily, fontSize, FontStyle.Bold, GraphicsUnit.Pixel)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using bg As New HatchBrush(HatchStyle.SmallConfetti, bgNoiseColor, bgColor)
                g.FillRectangle(bg, 0, 0, width, height)
            End Using

            ' The width is cut into code.Length + 1 equal slots, and character i starts at (i +
            ' 0.5) slots. For a 180-pixel image and 5 characters, spacing is 30 and the first
            ' character starts at x = 15.
            Dim spacing As Single = CSng(width) / Math.Max(code.Length + 1, 1)
            Using brush As New SolidBrush(textColor)
                For i As Integer = 0 To code.Length - 1
                    ' Saving and restoring the state makes each translate and rotate apply to one
                    ' character only, rather than adding up over the loop.
                    Dim state As Drawing2D.GraphicsState = g.Save()
                    ' The character sits centred on fontSize with a vertical jitter of -3 to +3
                    ' pixels, since Random.Next excludes its upper bound; the rotation below is
                    ' -15 to +15 degrees.
                    g.TranslateTransform(spacing * (i + 0.5F), (height - fontSize) / 2 + rnd.Next(-3, 4))
                    g.RotateTransform(rnd.Next(-15, 16))
                    g.DrawString(code(i), font, brush, 0, 0)
                    g.Restore(state)
                Next
            End Using

            Using pen As New Pen(textNoiseColor, 1)
                For i As Integer = 1 To 4
                    g.DrawLine(pen, rnd.Next(width), rnd.Next(height), rnd.Next(width), rnd.Next(height))
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the same bitmap on every call, so disposing it or this object ends it for all
    ''' holders.
    ''' </summary>
    Public ReadOnly Property Image As Bitmap
        Get
            Return _image
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        _image.Dispose()
    End Sub
End Class
