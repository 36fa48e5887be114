' Renders HTML into an ABCpdf Doc and returns the PDF bytes, and can also join several PDF byte
' arrays into one. Page size, margins, header, footer, CSS, body and watermark settings all live
' in Shared fields of the nested classes. Callers set them through the write-only properties
' before calling PrintPDF, and the values stay in place for later calls and for every caller in
' the process. PrintPDF first calls DefineAreas to turn the current settings into rectangle
' strings. It then flows the body across chained pages and flattens them, and finally draws the
' header, footer and watermark onto the pages already made.
Imports WebSupergoo.ABCpdf9.Objects
Imports WebSupergoo.ABCpdf9

Public Class PDF

    ''' <summary>
    ''' These rectangle strings are built by DefineAreas from the current settings; they stay empty
    ''' until PrintPDF runs and are rebuilt on every call.
    ''' </summary>
    Private Shared _mediaBox As String = ""
    Private Shared _areaHeader As String = ""
    Private Shared _areaFooter As String = ""
    Private Shared _areaContent1 As String = ""
    Private Shared _areaContent2 As String = ""


    ''' <summary>
    ''' Each area is left, bottom, right, top, counted up from the page bottom. With the defaults
    ''' (page 210 x 297, margins top 10, bottom 0, left 15, right 10, header 75, footer 20), the
    ''' values before conversion are: header 15 212 200 287, content1 15 20 200 212, content2 15 20
    ''' 200 287, footer 15 0 200 20. A hidden header or footer has height 0, so the content areas
    ''' grow into its band.
    ''' </summary>
    Private Shared Sub DefineAreas()
        Dim mediaBoxVal As String() = {Converts.MilimeterToDidot(0), Converts.MilimeterToDidot(0), Converts.MilimeterToDidot(PDF.Dimensions.pPageWidth), Converts.MilimeterToDidot(PDF.Dimensions.pPageHeight)}
        Dim areaHeaderVal As String() = {Converts.MilimeterToDidot(PDF.Dimensions.Margin.pLeft), Converts.MilimeterToDidot(PDF.Dimensions.pPageHeight - PDF.Dimensions.Margin.pTop - PDF.Layout.Header.pHeight), Converts.MilimeterToDidot(PDF.Dimensions.pPageWidth - PDF.Dimensions.Margin.pRight), Converts.MilimeterToDidot(PDF.Dimensions.pPageHeight - PDF.Dimensions.Margin.pTop)}
        Dim areaContent1Val As String() = {Converts.MilimeterToDidot(PDF.Dimensions.Margin.pLeft), Converts.MilimeterToDidot(PDF.Dimensions.Margin.pBottom + PDF.Layout.Footer.pHeight), Converts.MilimeterToDidot(PDF.Dimensions.pPageWidth - PDF.Dimensions.Margin.pRight), Converts.MilimeterToDidot(PDF.Dimensions.pPageHeight - PDF.Dimensions.Margin.pTop - PDF.Layout.Header.pHeight)}
        Dim areaContent2Val As String() = {Converts.MilimeterToDidot(PDF.Dimensions.Margin.pLeft), Converts.MilimeterToDidot(PDF.Dimensions.Margin.pBottom + PDF.Layout.Footer.pHeight), Converts.MilimeterToDidot(PDF.Dimensions.pPageWidth - PDF.Dimensions.Margin.pRight), Converts.MilimeterToDidot(PDF.Dimensions.pPageHeight - PDF.Dimensions.Margin.pTop)}
        Dim areaFooterVal As String() = {Converts.MilimeterToDidot(PDF.Dimensions.Margin.pLeft), Converts.MilimeterToDidot(PDF.Dimensions.Margin.pBottom), Converts.MilimeterToDidot(PDF.Dimensions.pPageWidth - PDF.Dimensions.Margin.pRight), Converts.MilimeterToDidot(PDF.Dimensions.Margin.pBottom + PDF.Layout.Footer.pHeight)}

        _mediaBox = String.Format("{0},{1},{2},{3}", mediaBoxVal)
        _areaHeader = String.Format("{0} {1} {2} {3}", areaHeaderVal)
        _areaContent1 = String.Format("{0} {1} {2} {3}", areaContent1Val)
        _areaContent2 = String.Format("{0} {1} {2} {3}", areaContent2Val)
        _areaFooter = String.Format("{0} {1} {2} {3}", areaFooterVal)
    End Sub

    ''' <summary>
    ''' The body is placed and chained first, so the page count is known before the header, footer
    ''' and watermark are drawn on each page.
    ''' </summary>
    Public Shared Function PrintPDF() As Byte()

        DefineAreas()

        Dim theDoc As New Doc

        Dim thePage As Integer = 0
        Dim docNoOfPages As Integer = 0
        Dim currentPage As Integer = 0
        ' MSHtml is the rendering engine used by every AddImageHtml call on this Doc.
        theDoc.HtmlOptions.Engine = EngineType.MSHtml

        theDoc.MediaBox.String = _mediaBox
        ' Page 1 uses content1, which leaves room for the header. Chained pages use content2,
        ' which reaches the top margin, unless the header is shown on every page.
        theDoc.Rect.String = _areaContent1

        ' The CSS block goes in front of the body HTML. The first True asks for paged rendering so
        ' that overflow can continue; the returned ID is what Chainable and AddImageToChain
        ' follow.
        thePage = theDoc.AddImageHtml(PDF.Layout.CSS.pContent & PDF.Layout.Content.pContent, True, 0, True)

        ' Each pass adds a page and pours the next slice of the same HTML into it, until Chainable
        ' reports nothing left; a short body stays on one page.
        While theDoc.Chainable(thePage)

            theDoc.Page = theDoc.AddPage()
            theDoc.Rect.String = If(PDF.Layout.Header.pShow AndAlso PDF.Layout.Header.pShowOnEveryPage, _areaContent1, _areaContent2)
            thePage = theDoc.AddImageToChain(thePage)

        End While

        ' Flatten acts on the current page, so each page is selected in turn before it is
        ' flattened.
        For currentPage = 1 To theDoc.PageCount

            theDoc.PageNumber = currentPage
            theDoc.Flatten()
        Next

        ' docNoOfPages is read before any duplex page is added. The header, footer and watermark
        ' loops below therefore skip that blank page, while the flatten loops use the live
        ' PageCount and include it.
        docNoOfPages = theDoc.PageCount
        ' An odd count gets one blank page, e.g. 3 body pages become 4.
        If PDF.Layout.Content.pAddBlankPageForDuplex Then
            If docNoOfPages Mod 2 = 1 Then
                theDoc.Page = theDoc.AddPage()
            End If
        End If

        If PDF.Layout.Header.pShow Then
            theDoc.Rect.String = _areaHeader

            If PDF.Layout.Header.pShowOnEveryPage Then
                For currentPage = 1 To docNoOfPages
                    theDoc.PageNumber = currentPage
                    ' Header HTML also gets the CSS block in front and is rendered unpaged
                    ' (False), so it is not chained onto further pages.
                    thePage = theDoc.AddImageHtml(PDF.Layout.CSS.pContent & PDF.Layout.Header.pContent, False, 0, True)
                Next
                For currentPage = 1 To theDoc.PageCount
                    theDoc.PageNumber = currentPage
                    theDoc.Flatten()
                Next
            Else
                ' Only page 1 gets the header here, and only page 1 is flattened afterwards.
                theDoc.PageNumber = 1
                thePage = theDoc.AddImageHtml(PDF.Layout.CSS.pContent & PDF.Layout.Header.pContent, False, 0, True)
                theDoc.Flatten()
            End If
        End If

        ' Same pattern as the header, but in the footer rectangle; pShowOnEveryPage defaults to
        ' True for the footer and False for the header.
        If PDF.Layout.Footer.pShow Then
            theDoc.Rect.String = _areaFooter
            If PDF.Layout.Footer.pShowOnEveryPage Then
                For currentPage = 1 To docNoOfPages
                    theDoc.PageNumber = currentPage
                    thePage = theDoc.AddImageHtml(PDF.Layout.Footer.pContent, False, 0, True)
                Next
                For currentPage = 1 To theDoc.PageCount
                    theDoc.PageNumber = currentPage
                    theDoc.Flatten()
                Next
            Else
                theDoc.PageNumber = 1
                thePage = theDoc.AddImageHtml(PDF.Layout.Footer.pContent, False, 0, True)
                theDoc.Flatten()
            End If
        End If

        ' The style, rectangle and transform are set once before the loop and stay in effect, so
        ' every body page gets the text at the same spot. The rectangle is the whole media box,
        ' rotated by -30 degrees about the origin and then moved by -200, -280.
        If PDF.Layout.Watermark.pShow Then
            Const angle As Double = 30.0
            Const tx As Double = 200.0
            Const ty As Double = 280.0

            theDoc.Color.String = "210 0 0"
            theDoc.Color.Alpha = 128
            ' Justification 0.5 centres the text in the rectangle, and the reduced Alpha lets the
            ' body show through beneath it.
            theDoc.TextStyle.Justification = 0.5
            theDoc.TextStyle.Bold = True
            theDoc.TextStyle.Size = 52
            theDoc.Font = theDoc.AddFont("Verdana")
            theDoc.Rect.String = _mediaBox
            theDoc.Transform.Rotate(-angle, 0, 0)
            theDoc.Rect.Move(-tx, -ty)
            For currentPage = 1 To docNoOfPages
                theDoc.PageNumber = currentPage
                theDoc.AddText(PDF.Layout.Watermark.pContent)
            Next
        End If

        Return theDoc.GetData
    End Function

    ''' <summary>
    ''' Appends the documents in list order to a new Doc. Every item must be a Byte(), or the For
    ''' Each cast fails. An empty list returns the data of a Doc with nothing appended.
    ''' </summary>
    Public Shared Function CollectivePDFs(pdfs As ArrayList) As Byte()

        Dim theDoc As New Doc
        For Each pdfitem As Byte() In pdfs
            Dim _doc As New Doc
            _doc.Read(pdfitem)
            theDoc.Append(_doc)
        Next

        Return theDoc.GetData
    End Function

    ''' <summary>
    ''' Page size feeds Converts.MilimeterToDidot in DefineAreas; the defaults are 210 by 297. The
    ''' properties are write-only, so code outside the assembly can set the values but not read
    ''' them.
    ''' </summary>
    Public Class Dimensions
        Friend Shared pPageWidth As Integer = 210
        Friend Shared pPageHeight As Integer = 297

        Public Shared WriteOnly Property PageWidth As Integer
            Set(value As Integer)
                pPageWidth = value
            End Set
        End Property
        Public Shared WriteOnly Property PageHeight As Integer
            Set(value As Integer)
                pPageHeight = value
            End Set
        End Property

        Public Class Margin
            Friend Shared pTop As Integer = 10
            Friend Shared pBottom As Integer = 0
            Friend Shared pLeft As Integer = 15
            Friend Shared pRight As Integer = 10

            Public Shared WriteOnly Property Top As Integer
                Set(value As Integer)
                    pTop = value
                End Set
            End Property
            Public Shared WriteOnly Property Bottom As Integer
                Set(value As Integer)
                    pBottom = value
                End Set
            End Property
            Public Shared WriteOnly Property Left As Integer
                Set(value As Integer)
                    pLeft = value
                End Set
            End Property
            Public Shared WriteOnly Property Right As Integer
                Set(value As Integer)
                    pRight = value
                End Set
            End Property
        End Class
    End Class

    Public Class Layout
        Public Class CSS
            Friend Shared pContent As String = ""

            Public Shared WriteOnly Property Content As String
                Set(value As String)
                    ' Wraps the raw CSS in a style element, which PrintPDF puts in front of the
                    ' body and header HTML; until this is set, nothing is added.
                    pContent = String.Format("<style type=""text/css"">{0}</style>", value)
                End Set
            End Property
        End Class

        Public Class Content
            Friend Shared pContent As String = "&nbsp;"
            Friend Shared pAddBlankPageForDuplex As Boolean

            Public Shared WriteOnly Property Content As String
                Set(value As String)
                    pContent = value
                End Set
            End Property
            Public Shared WriteOnly Property AddBlankPageForDuplex As Boolean
                Set(value As Boolean)
                    pAddBlankPageForDuplex = value
                End Set
            End Property
        End Class

        Public Class Header
            Friend Shared pShow As Boolean = True
            Friend Shared pShowOnEveryPage As Boolean = False
            Friend Shared pContent As String = "&nbsp;"
            ''' <summary>
            ''' pHeight is used in both the header band and content1. The page height minus the top
            ''' margin, the header and the footer band must stay positive, or the content area ends
            ''' up inverted.
            ''' </summary>
            Friend Shared pHeight As Integer = 75

            ''' <summary>
            ''' Hiding also sets Height to 0, so content1 grows up to the top margin. A later Height
            ''' assignment brings the gap back even while hidden, so set Show after Height.
            ''' </summary>
            Public Shared WriteOnly Property Show As Boolean
                Set(value As Boolean)
                    pShow = value
                    If Not value Then
                        Height = 0
                    End If
                End Set
            End Property

            Public Shared WriteOnly Property ShowOnEveryPage As Boolean
                Set(value As Boolean)
                    pShowOnEveryPage = value
                End Set
            End Property

            Public Shared WriteOnly Property Height As Integer
                Set(value As Integer)
                    pHeight = value
                End Set
            End Property
            Public Shared WriteOnly Property Content As String
                Set(value As String)
                    pContent = value
                End Set
            End Property
        End Class

        Public Class Footer
            Friend Shared pShow As Boolean = True
            Friend Shared pShowOnEveryPage As Boolean = True
            Friend Shared pContent As String = "&nbsp;"
            Friend Shared pHeight As Integer = 20

            Public Shared WriteOnly Property Show As Boolean
                Set(value As Boolean)
                    ' As with the header, hiding zeroes the height so the content areas start at
                    ' the bottom margin; set Show after Height.
                    pShow = value
                    If Not value Then
                        Height = 0
                    End If
                End Set
            End Property

            Public Shared WriteOnly Property ShowOnEveryPage As Boolean
                Set(value As Boolean)
                    pShowOnEveryPage = value
                End Set
            End Property

            Public Shared WriteOnly Property Content As String
                Set(value As String)
                    pContent = value
                End Set
            End Property
            Public Shared WriteOnly Property Height As Integer
                Set(value As Integer)
                    pHeight = value
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Text drawn over each body page when pShow is True; it is off by default.
        ''' </summary>
        Public Class Watermark
            Friend Shared pShow As Boolean = False
            Friend Shared pContent As String = "&nbsp;"

            Public Shared WriteOnly Property Show As Boolean
                Set(value As Boolean)
                    pShow = value
                End Set
            End Property

            Public Shared WriteOnly Property Content As String
                Set(value As String)
                    pContent = value
                End Set
            End Property

        End Class
    End Class

End Class
