Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.Page
Imports System.Web.Hosting.HostingEnvironment

Public Class Styles
    ''' <summary>
    ''' Default code for style TAG (here from CSS string). Concrete page: page.Header.Controls.Add(New Literal() With {.Text = SetStyleTag("")})
    ''' </summary>
    ''' <param name="css">CSS string.</param>
    ''' <returns>Style TAG (similar to defined TEXT)</returns>
    Public Shared Function SetStyleTag(ByVal css As String) As String
        ' Output starts with a carriage return and tab so each tag lands on its own line in the
        ' head. Example: css "a{}" gives CR, tab, the opening tag, CR, tab, "a{}", CR, closing
        ' tag.
        Return String.Format("{0}{1}<style type=""text/css"" rel=""stylesheet"">{0}{1}{2}{0}</style>", vbCr, vbTab, css)
    End Function


    ''' <summary>
    ''' Default code for style TAG (here from Stringbuilder). Concrete page: page.Header.Controls.Add(New Literal() With {.Text = SetStyleTag(css)})
    ''' </summary>
    ''' <param name="css">Stringbuilder (CSS - as string after ToString() property).</param>
    ''' <returns>Style TAG (similar to defined TEXT)</returns>
    Public Shared Function SetStyleTag(ByVal css As System.Text.StringBuilder) As String
        Return SetStyleTag(css.ToString)
    End Function

    ''' <summary>
    ''' Default code for CSS file link - link TAG. Concrete page: page.Header.Controls.Add(New Literal() With {.Text = SetFileTag(fileURL)})
    ''' </summary>
    ''' <param name="fileURL">CSS file hyperlink.</param>
    ''' <returns>Style file link TAG.</returns>
    Public Shared Function SetFileTag(ByVal fileURL As String) As String
        ' A Nothing URL compares equal to "" in Visual Basic, so it also yields no tag.
        If fileURL = "" Then Return ""
        If fileURL.StartsWith("~/") Then fileURL = VirtualPathUtility.ToAbsolute(fileURL) ' musi se osetrit, protoze do styly dovolujem i http:// a ty ~ nepotrebuji

        Return String.Format("{0}{1}<link type=""text/css"" rel=""stylesheet"" href=""{2}"" />", vbCr, vbTab, fileURL)
    End Function

    ''' <summary>
    ''' Default code for FavIcon file link (blue one after page load). T.j. Concrete page: page.Header.Controls.Add(New Literal() With {.Text = SetFavIconTag(fileURL)}).
    ''' </summary>
    ''' <param name="fileURL">CSS file hyperlink.</param>
    ''' <returns>Style file link TAG.</returns>
    Public Shared Function SetFavIconTag(ByVal fileURL As String) As String
        If fileURL = "" Then Return ""
        If fileURL.StartsWith("~/") Then fileURL = VirtualPathUtility.ToAbsolute(fileURL) ' musi se osetrit, protoze do styly dovolujem i http:// a ty ~ nepotrebuji

        Return String.Format("{0}{1}<link rel=""shortcut icon"" href=""{2}"" />", vbCr, vbTab, fileURL)
    End Function

    ''' <summary>
    ''' Registers a CSS definition on a .NET page (using Header control for output usually). It also enables uniqueness of the output based on the unique generated key.
    ''' </summary>
    ''' <param name="css">CSS string.</param>
    ''' <param name="key">Optional unique key, registry indictator.</param>
    Public Shared Sub RegisterStyleBlock(ByVal css As String, Optional ByVal key As String = "")
        ' Throws if the current handler is not a Page; the page also needs a head with
        ' runat="server", or Header is Nothing.
        Dim pg As Page = DirectCast(Current.CurrentHandler, Page)
        If key = "" Then key = Common.NewGUID(8)
        If pg.Items.Contains("Styles.Header." & key) Then Exit Sub
        pg.Items("Styles.Header." & key) = css
        Dim literalCSS As New Literal()
        literalCSS.Text = SetStyleTag(css)
        pg.Header.Controls.Add(literalCSS)
    End Sub

    ''' <summary>
    ''' Registers a CSS definition on a .NET page (using its Header control for output usually). It also enables uniqueness of the output based on the unique generated key.
    ''' </summary>
    ''' <param name="css">Stringbuilder (CSS - as string after ToString() property).</param>
    ''' <param name="key">Optional unique key, registry indictator.</param>
    Public Shared Sub RegisterStyleBlock(ByVal css As System.Text.StringBuilder, Optional ByVal key As String = "")
        RegisterStyleBlock(css.ToString, key)
    End Sub


    Public Shared Sub RegisterStyleFile(ByVal page As Page, ByVal fileURL As String, ByVal appendTimestamp As Boolean)
        If fileURL = "" Then Exit Sub
        If fileURL.StartsWith("~/") Then fileURL = VirtualPathUtility.ToAbsolute(fileURL) ' musi se osetrit, protoze do styly dovolujem i http:// a ty ~ nepotrebuji
        ' Appends Date.Now.Ticks so every request gets a new URL and the file is never served from
        ' cache. Example: "/a.css" becomes "/a.css?<ticks>", "/a.css?v=2" becomes
        ' "/a.css?v=2&<ticks>".
        fileURL = String.Format("{0}{1}", fileURL, IIf(appendTimestamp, IIf(fileURL.IndexOf("?") < 0, "?", "&") & Date.Now.Ticks, ""))
        ' The URL is already resolved, so SetFileTag does not resolve "~/" again.
        page.Header.Controls.Add(New Literal() With {.Text = SetFileTag(fileURL)})
    End Sub

    Public Shared Sub RegisterStyleFile(ByVal page As Page, ByVal fileURL As String, ByVal timestamp As String)
        If fileURL = "" Then Exit Sub
        If fileURL.StartsWith("~/") Then fileURL = VirtualPathUtility.ToAbsolute(fileURL) ' musi se osetrit, protoze do styly dovolujem i http:// a ty ~ nepotrebuji
        ' An empty or Nothing timestamp leaves the URL unchanged; a fixed value lets browsers
        ' cache until it changes. Example: "/a.css" with "5" becomes "/a.css?5".
        If timestamp > "" Then fileURL = String.Format("{0}{1}", fileURL, IIf(fileURL.IndexOf("?") < 0, "?", "&") & timestamp)
        page.Header.Controls.Add(New Literal() With {.Text = SetFileTag(fileURL)})
    End Sub

    Public Shared Sub RegisterFavIcon(ByVal page As Page, ByVal fileURL As String, ByVal timestamp As String)
        If fileURL = "" Then Exit Sub
        If fileURL.StartsWith("~/") Then fileURL = VirtualPathUtility.ToAbsolute(fileURL) ' musi se osetrit, protoze do styly dovolujem i http:// a ty ~ nepotrebuji
        If timestamp > "" Then fileURL = String.Format("{0}{1}", fileURL, IIf(fileURL.IndexOf("?") < 0, "?", "&") & timestamp)
        page.Header.Controls.Add(New Literal() With {.Text = SetFavIconTag(fileURL)})
    End Sub

End Class
