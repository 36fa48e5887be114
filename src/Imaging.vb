' Maps file extensions onto the UploadFile file-type enumeration and shrinks images to fit a
' bounding box. GetFileType matches an extension against enum member names, and FileIsImage builds
' on it. Both resize methods share one sizing rule: an image already inside the box keeps its
' size, and a larger one is scaled by a single factor so its proportions hold. The result is then
' redrawn with bicubic interpolation onto a new bitmap.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO


Public Class Imaging

    Public Shared Function GetFileType(extension As String) As Structures.UploadFile.FileTypes
        Dim out As Structures.UploadFile.FileTypes = Structures.UploadFile.FileTypes.NotSet
        Dim fileTypes As Structures.UploadFile.FileTypes
        ' Only the text after the last dot is compared, so "archive.tar.PNG" and ".png" both
        ' reduce to "png". The match ignores case, and no match leaves NotSet.
        If extension.Contains(".") Then
            extension = extension.Substring(extension.LastIndexOf(".") + 1)
        End If

        For Each key In System.Enum.GetValues(GetType(Structures.UploadFile.FileTypes))
            fileTypes = key
            Dim fileTypeString As String = System.Enum.GetName(GetType(Structures.UploadFile.FileTypes), fileTypes).ToLower()
            If fileTypeString = extension.ToLower() Then
                out = fileTypes
                Exit For
            End If
        Next

        Return out
    End Function

    Public Shared Function FileIsImage(extension As String) As Boolean
        Dim fileType As Structures.UploadFile.FileTypes = GetFileType(extension)
        ' Relies on the enum's numeric order: only members whose value lies strictly between
        ' NotSet and pdf count as images, so image types must be declared in that range.
        Return ((fileType > Structures.UploadFile.FileTypes.NotSet) And (fileType < Structures.UploadFile.FileTypes.pdf))
    End Function

    Public Shared Function ResizeImage(stream As IO.Stream, width As Integer, height As Integer) As Bitmap
        Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(stream)

        ' An image that fits on both sides is never enlarged; it is copied at its own size.
        If img.Width <= width And img.Height <= height Then
            width = img.Width
            height = img.Height
        Else
            ' The ratio is the smaller of the box's scales across each side, so the image keeps its
            ' shape. For example, a 1000x500 image in a 200x200 box gives a ratio of 0.2 and a
            ' 200x100 result; in a 400x100 box, 0.2 and a 200x100 result too.
            Dim ratio As Double = Math.Min(width / CDbl(img.Width), height / CDbl(img.Height))
            ' Convert.ToInt32 rounds to the nearest integer, and the floor of 1 keeps a very thin
            ' image drawable. A 3x1000 image in a 100x100 box gives a ratio of 0.1 and a width of
            ' 0.3, which rounds to 0, so the width becomes 1.
            width = Math.Max(1, Convert.ToInt32(img.Width * ratio))
            height = Math.Max(1, Convert.ToInt32(img.Height * ratio))
        End If

        Dim bitmapToReturn As New Bitmap(width, height)
        Using g = Graphics.FromImage(bitmapToReturn)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(img, 0, 0, width, height)
            g.Dispose()
            img.Dispose()

            Return bitmapToReturn
        End Using
    End Function

    Public Shared Function ResizeImageBytes(imageBytes() As Byte, width As Integer, height As Integer) As Byte()
        If imageBytes Is Nothing OrElse imageBytes.Length = 0 Then Return Nothing

        Dim ms As New MemoryStream(imageBytes)
        Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)

        If img.Width <= width And img.Height <= height Then
            width = img.Width
            height = img.Height
        Else
            Dim ratio As Double = Math.Min(width / CDbl(img.Width), height / CDbl(img.Height))
            width = Math.Max(1, Convert.ToInt32(img.Width * ratio))
            height = Math.Max(1, Convert.ToInt32(img.Height * ratio))
        End If

        Dim bitmapToReturn As New Bitmap(width, height)
        Using g = Graphics.FromImage(bitmapToReturn)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(img, 0, 0, width, height)
            img.Dispose()
            Using msNew As New MemoryStream()
                ' The output is always JPEG whatever the input format, so any alpha channel is not
                ' kept.
                bitmapToReturn.Save(msNew, ImageFormat.Jpeg)
                bitmapToReturn.Dispose()
                msNew.Position = 0
                Dim bytes(msNew.Length - 1) As Byte
                msNew.Read(bytes, 0, msNew.Length)
                msNew.Dispose()
                msNew.Close()
                Return bytes
            End Using
        End Using
    End Function

End Class
