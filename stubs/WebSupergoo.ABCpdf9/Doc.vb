' Stand-in for WebSupergoo ABCpdf 9 (a commercial HTML-to-PDF renderer), which cannot be had here.
' Only the members that HelpersBrileVia's PDF class calls. Its work is plain: HTML becomes its text
' (tags, styles and scripts dropped), wrapped in lines of Helvetica inside the current Rect; what does
' not fit stays in the chain for AddImageToChain on the next pages. AddText writes text at the Rect in
' the current colour, size and rotation. GetData writes a valid PDF 1.4; Read reads back such a PDF
' and Append adds its pages. Left out: HTML rendering, CSS, images, transparency and embedded fonts.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports WebSupergoo.ABCpdf9.Objects

Namespace WebSupergoo.ABCpdf9

    Public Enum EngineType
        MSHtml
    End Enum

    Public Class XHtmlOptions
        Public Property Engine As EngineType
    End Class

    Public Class XTextStyle
        Public Property Justification As Double
        Public Property Bold As Boolean
        Public Property Size As Double = 10
    End Class

    Public Class XColor
        Public Property [String] As String = "0 0 0"
        Public Property Alpha As Integer = 255
    End Class

    Public Class XTransform
        Friend Angle As Double

        ''' <summary>
        ''' The anchor is ignored and DrawText rotates about the page origin, whereas ABCpdf rotates
        ''' about the given anchor point.
        ''' </summary>
        Public Sub Rotate(angle As Double, anchorX As Double, anchorY As Double)
            Me.Angle += angle
        End Sub
    End Class

    Public Class Doc
        Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

        Private Class PdfPage
            Public MediaBox As XRect
            Public ReadOnly Content As New StringBuilder
        End Class

        Private ReadOnly _pages As New List(Of PdfPage)
        Private ReadOnly _chains As New Dictionary(Of Integer, Queue(Of String))
        Private _lastId As Integer

        Public ReadOnly Property HtmlOptions As New XHtmlOptions
        Public ReadOnly Property MediaBox As New XRect With {.String = "0 0 612 792"}
        Public ReadOnly Property Rect As New XRect With {.String = "0 0 612 792"}
        Public ReadOnly Property TextStyle As New XTextStyle
        Public ReadOnly Property Color As New XColor
        Public ReadOnly Property Transform As New XTransform
        Public Property Font As Integer
        Public Property PageNumber As Integer

        ''' <summary>
        ''' Page can only be set here and takes the 1-based page number, whereas in ABCpdf it is
        ''' readable too and holds a page object ID.
        ''' </summary>
        Public WriteOnly Property Page As Integer
            Set(value As Integer)
                PageNumber = value
            End Set
        End Property

        Public ReadOnly Property PageCount As Integer
            Get
                Return _pages.Count
            End Get
        End Property

        ''' <summary>
        ''' The page goes at the end and the current page is left unchanged; the return value is the
        ''' new page number rather than an ABCpdf object ID.
        ''' </summary>
        Public Function AddPage() As Integer
            _pages.Add(New PdfPage With {.MediaBox = New XRect With {.String = MediaBox.String}})
            Return _pages.Count
        End Function

        ''' <summary>
        ''' The name only chooses between Helvetica (1) and Helvetica-Bold (2); the Font property is
        ''' never read when drawing, and AddText takes boldness from TextStyle.Bold instead.
        ''' </summary>
        Public Function AddFont(name As String) As Integer
            Return If(name.ToLowerInvariant().Contains("bold"), 2, 1)
        End Function

        ''' <summary>Lays the text of the HTML out in Rect on the current page; paged keeps what is left for the chain.</summary>
        Public Function AddImageHtml(html As String, paged As Boolean, width As Integer, disableCache As Boolean) As Integer
            ' The width and disableCache arguments and HtmlOptions.Engine have no effect here.
            If _pages.Count = 0 Then AddPage() : PageNumber = 1
            _lastId += 1
            Dim lines As New Queue(Of String)(WrapLines(HtmlToText(html)))
            LayOut(lines)
            If paged Then _chains(_lastId) = lines
            Return _lastId
        End Function

        Public Function Chainable(id As Integer) As Boolean
            Return _chains.ContainsKey(id) AndAlso _chains(id).Count > 0
        End Function

        Public Function AddImageToChain(id As Integer) As Integer
            Dim lines As Queue(Of String) = _chains(id)
            _chains.Remove(id)
            LayOut(lines)
            _lastId += 1
            _chains(_lastId) = lines
            Return _lastId
        End Function

        ''' <summary>
        ''' Flatten does nothing here, whereas in ABCpdf it merges the current page's layers into
        ''' its content.
        ''' </summary>
        Public Sub Flatten()
        End Sub

        Public Function AddText(text As String) As Integer
            If _pages.Count = 0 Then AddPage() : PageNumber = 1
            Dim size As Double = TextStyle.Size
            Dim free As Double = Rect.Width - TextWidth(text, size)
            DrawText(text, Rect.Left + free * TextStyle.Justification, Rect.Top - size, size, TextStyle.Bold, Transform.Angle)
            _lastId += 1
            Return _lastId
        End Function

        Public Function GetData() As Byte()
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            Dim addObject = Sub(body As String)
                                offsets.Add(pdf.Length)
                                pdf.AppendFormat("{0} 0 obj{1}{2}{1}endobj{1}", offsets.Count, vbLf, body)
                            End Sub
            Dim kids As New StringBuilder
            For i As Integer = 0 To _pages.Count - 1
                kids.AppendFormat("{0} 0 R ", 5 + 2 * i)
            Next
            addObject("<< /Type /Catalog /Pages 2 0 R >>")
            addObject(String.Format("<< /Type /Pages /Kids [{0}] /Count {1} >>", kids, _pages.Count))
            addObject("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            addObject("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica-Bold /Encoding /WinAnsiEncoding >>")
            For i As Integer = 0 To _pages.Count - 1
                Dim p As PdfPage = _pages(i)
                addObject(String.Format("<< /Type /Page /Parent 2 0 R /MediaBox [{0}] /Resources << /Font << /F1 3 0 R /F2 4 0 R >> >> /Contents {1} 0 R >>", p.MediaBox.String, 6 + 2 * i))
                addObject(String.Format("<< /Length {0} >>{1}stream{1}{2}endstream", p.Content.Length, vbLf, p.Content))
            Next
            Dim xref As Integer = pdf.Length
            pdf.AppendFormat("xref{0}0 {1}{0}0000000000 65535 f{2}", vbLf, offsets.Count + 1, vbCrLf)
            For Each o As Integer In offsets
                pdf.AppendFormat("{0:0000000000} 00000 n{1}", o, vbCrLf)
            Next
            pdf.AppendFormat("trailer{0}<< /Size {1} /Root 1 0 R >>{0}startxref{0}{2}{0}%%EOF{0}", vbLf, offsets.Count + 1, xref)
            Return Latin1.GetBytes(pdf.ToString())
        End Function

        ''' <summary>Reads the pages of a PDF that GetData wrote.</summary>
        Public Sub Read(data As Byte())
            Dim pdf As String = Latin1.GetString(data)
            Dim objects As New Dictionary(Of String, String)
            For Each m As Match In Regex.Matches(pdf, "(\d+) 0 obj\n(.*?)\nendobj\n", RegexOptions.Singleline)
                objects(m.Groups(1).Value) = m.Groups(2).Value
            Next
            Dim kids As Match = Regex.Match(objects("2"), "/Kids \[([^\]]*)\]")
            For Each kid As Match In Regex.Matches(kids.Groups(1).Value, "(\d+) 0 R")
                Dim page As Match = Regex.Match(objects(kid.Groups(1).Value), "/MediaBox \[([^\]]*)\].*/Contents (\d+) 0 R")
                Dim stream As Match = Regex.Match(objects(page.Groups(2).Value), "stream\n(.*)endstream", RegexOptions.Singleline)
                Dim p As New PdfPage With {.MediaBox = New XRect With {.String = page.Groups(1).Value}}
                p.Content.Append(stream.Groups(1).Value)
                _pages.Add(p)
            Next
        End Sub

        Public Sub Append(doc As Doc)
            _pages.AddRange(doc._pages)
        End Sub

        Private Sub LayOut(lines As Queue(Of String))
            Dim size As Double = TextStyle.Size
            Dim y As Double = Rect.Top - size
            While lines.Count > 0 AndAlso y >= Rect.Bottom
                DrawText(lines.Dequeue(), Rect.Left, y, size, False, 0)
                y -= size * 1.2
            End While
        End Sub

        Private Sub DrawText(text As String, x As Double, y As Double, size As Double, bold As Boolean, angle As Double)
            Dim rad As Double = angle * Math.PI / 180
            Dim cos As Double = Math.Cos(rad), sin As Double = Math.Sin(rad)
            Dim px As Double = x * cos - y * sin, py As Double = x * sin + y * cos
            Dim escaped As String = text.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")
            Dim rgb As String() = Array.ConvertAll(Color.String.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries), Function(c) (Double.Parse(c, CultureInfo.InvariantCulture) / 255).ToString("0.###", CultureInfo.InvariantCulture))
            _pages(PageNumber - 1).Content.AppendFormat(CultureInfo.InvariantCulture,
                "BT /F{0} {1:0.##} Tf {2} rg {3:0.####} {4:0.####} {5:0.####} {3:0.####} {6:0.##} {7:0.##} Tm ({8}) Tj ET" & vbLf,
                If(bold, 2, 1), size, String.Join(" ", rgb), cos, sin, -sin, px, py, Latin1.GetString(Latin1.GetBytes(escaped)))
        End Sub

        Private Function WrapLines(text As String) As List(Of String)
            Dim result As New List(Of String)
            For Each paragraph As String In text.Split(ChrW(10))
                Dim line As String = ""
                For Each word As String In paragraph.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim candidate As String = If(line = "", word, line & " " & word)
                    If line <> "" AndAlso TextWidth(candidate, TextStyle.Size) > Rect.Width Then
                        result.Add(line)
                        candidate = word
                    End If
                    line = candidate
                Next
                If line <> "" Then result.Add(line)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Width is estimated as half the font size per character, not measured from Helvetica's
        ''' metrics as ABCpdf does, so wrapping and justification are approximate.
        ''' </summary>
        Private Shared Function TextWidth(text As String, size As Double) As Double
            Return text.Length * size * 0.5
        End Function

        Private Shared Function HtmlToText(html As String) As String
            Dim text As String = Regex.Replace(html, "<(style|script)[^>]*>.*?</\1>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "<(br|/p|/div|/tr|/h\d|/li)\b[^>]*>", vbLf, RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "<[^>]+>", " ")
            text = Regex.Replace(Net.WebUtility.HtmlDecode(text), "[ \t\r\u00A0]+", " ")
            Return text.Trim()
        End Function
    End Class
End Namespace

Namespace WebSupergoo.ABCpdf9.Objects

    ''' <summary>A rectangle given as "left bottom right top" (spaces or commas).</summary>
    Public Class XRect
        Public Property Left As Double
        Public Property Bottom As Double
        Public Property Right As Double
        Public Property Top As Double

        Public ReadOnly Property Width As Double
            Get
                Return Right - Left
            End Get
        End Property

        Public Property [String] As String
            Get
                Return String.Format(CultureInfo.InvariantCulture, "{0} {1} {2} {3}", Left, Bottom, Right, Top)
            End Get
            Set(value As String)
                Dim v As Double() = Array.ConvertAll(value.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries), Function(s) Double.Parse(s, CultureInfo.InvariantCulture))
                Left = v(0) : Bottom = v(1) : Right = v(2) : Top = v(3)
            End Set
        End Property

        Public Sub Move(dx As Double, dy As Double)
            Left += dx : Right += dx : Bottom += dy : Top += dy
        End Sub
    End Class
End Namespace
