Imports System.IO

Public Class PdfTests
    ''' <summary>
    ''' Writes the PDF to a temp file, runs the named Poppler tool on it and returns the tool's
    ''' stdout. pdftotext also gets "-" so that its text goes to stdout instead of to a file. Stdout
    ''' is read to the end before WaitForExit, so a full pipe cannot stall the tool. A non-zero exit
    ''' code fails the test.
    ''' </summary>
    Private Shared Function Poppler(tool As String, pdf As Byte(), Optional args As String = "") As String
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllBytes(file, pdf)
        Dim info As New ProcessStartInfo(tool, args & " " & file & If(tool = "pdftotext", " -", "")) With {.RedirectStandardOutput = True, .UseShellExecute = False}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
            Return output
        End Using
    End Function

    Private Shared Function PageCount(pdf As Byte()) As Integer
        ' Takes the number from the "Pages:" line of pdfinfo's output.
        Return CInt(Text.RegularExpressions.Regex.Match(Poppler("pdfinfo", pdf), "Pages:\s+(\d+)").Groups(1).Value)
    End Function

    Private Shared Function PageText(pdf As Byte(), page As Integer) As String
        ' -f and -l both get the same page number, so only that one page is extracted; -raw keeps
        ' the content stream order.
        Return Poppler("pdftotext", pdf, String.Format("-raw -f {0} -l {0}", page))
    End Function

    ''' <summary>The top (from the page's top edge) of each word of the page that reads word.</summary>
    Private Shared Function WordTops(pdf As Byte(), page As Integer, word As String) As Double()
        ' The -bbox output has one element per word, carrying its yMin. Only elements whose text
        ' equals word exactly are kept. word is placed in the pattern unescaped, so it must be
        ' plain letters.
        Return Text.RegularExpressions.Regex.Matches(Poppler("pdftotext", pdf, String.Format("-bbox -f {0} -l {0}", page)), "yMin=""([\d.]+)""[^>]*>" & word & "<").Cast(Of Text.RegularExpressions.Match).Select(Function(m) Double.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)).ToArray()
    End Function

    <Fact>
    Public Sub J55_PrintPDF_Layout_And_CollectivePDFs()
        ' 120 short lines with zero paragraph margins are meant to overflow onto a second page, so
        ' that header and footer can be checked as appearing on the first page only.
        Dim lines As New Text.StringBuilder()
        For i As Integer = 1 To 120
            lines.AppendFormat("<p>Line number {0}</p>", i)
        Next
        PDF.Layout.CSS.Content = "p { margin: 0 }"
        PDF.Layout.Content.Content = lines.ToString()
        PDF.Layout.Header.Content = "<b>HEADER TEXT</b>"
        PDF.Layout.Header.ShowOnEveryPage = False
        PDF.Layout.Footer.Content = "FOOTER TEXT"
        PDF.Layout.Footer.ShowOnEveryPage = False
        PDF.Layout.Watermark.Show = True
        PDF.Layout.Watermark.Content = "DRAFT"
        PDF.Layout.Content.AddBlankPageForDuplex = False

        Dim first As Byte() = PDF.PrintPDF()
        Dim pages As Integer = PageCount(first)
        Assert.True(pages >= 2)
        ' The vbLf after "Line number 1" stops "Line number 12" and similar lines from satisfying
        ' the check.
        Assert.Contains("Line number 1" & vbLf, PageText(first, 1))
        Assert.Contains("Line number 120", PageText(first, pages))
        Assert.Contains("HEADER TEXT", PageText(first, 1))
        Assert.DoesNotContain("HEADER TEXT", PageText(first, 2))
        ' A larger yMin means lower on the page, so the footer must sit below every content line
        ' of page 1.
        Assert.True(WordTops(first, 1, "FOOTER").Single() > WordTops(first, 1, "Line").Max())
        Assert.DoesNotContain("FOOTER TEXT", PageText(first, 2))
        ' Unlike the header and the footer, the watermark is expected on later pages as well.
        Assert.Contains("DRAFT", PageText(first, 2))

        PDF.Layout.Header.ShowOnEveryPage = True
        PDF.Layout.Footer.ShowOnEveryPage = True
        PDF.Layout.Content.Content = lines.ToString() & lines.ToString()
        PDF.Layout.Content.AddBlankPageForDuplex = True
        Dim second As Byte() = PDF.PrintPDF()
        ' Doubled content with AddBlankPageForDuplex on must come out with an even page count.
        Assert.Equal(0, PageCount(second) Mod 2)
        Assert.Contains("HEADER TEXT", PageText(second, 2))
        Assert.Contains("FOOTER TEXT", PageText(second, 2))
        ' With the header repeated on every page, page 2's first content line must start below it.
        Assert.True(WordTops(second, 2, "Line").Min() > WordTops(second, 2, "HEADER").Single())

        Dim joined As Byte() = PDF.CollectivePDFs(New ArrayList From {first, second})
        ' Joining keeps all pages in order, with first's pages at the front. Page pages+2 is
        ' therefore page 2 of second, which carries the header.
        Assert.Equal(pages + PageCount(second), PageCount(joined))
        Assert.Contains("Line number 1" & vbLf, PageText(joined, 1))
        Assert.Contains("HEADER TEXT", PageText(joined, pages + 2))
    End Sub
End Class
