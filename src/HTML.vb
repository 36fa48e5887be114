' Static helpers for building HTML in ASP.NET Web Forms: they edit the CSS class lists of
' controls, strip markup from text, append cells to a WebControls.Table, render a control to a
' string, and format img and a tags as strings. The class lists are rebuilt by splitting the
' current value on single spaces, editing an ArrayList and joining it back. Every AddTD overload
' forwards to the seven-parameter version, which either reuses the table's last row or starts a
' new one. StripHtmlTags works in a fixed order: protect line breaks, remove tags, restore breaks,
' then normalise spaces and truncate.
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Public Class HTML

    ''' <summary>
    ''' No duplicate check is made, so adding "a" to class "a b" gives "a b a".
    ''' </summary>
    Public Shared Sub AddCssClass(ByRef ctrl As Web.UI.HtmlControls.HtmlGenericControl, ByVal cssClass As String)
        Dim classList As New ArrayList
        Dim curClass As String = ctrl.Attributes.Item("class")
        ' With no class attribute the list starts empty, so the result is just cssClass.
        If Not curClass Is Nothing Then classList.AddRange(Split(curClass, " "))
        classList.Add(cssClass)
        ctrl.Attributes.Remove("class")
        ctrl.Attributes.Add("class", String.Join(" ", classList.ToArray))
    End Sub
    Public Shared Sub RemoveCssClass(ByRef ctrl As Web.UI.HtmlControls.HtmlGenericControl, ByVal cssClass As String)
        Dim classList As New ArrayList
        Dim curClass As String = ctrl.Attributes.Item("class")
        If Not curClass Is Nothing Then classList.AddRange(Split(curClass, " "))
        ' ArrayList.Remove drops only the first exact, case-sensitive match, so removing "a" from
        ' "a b a" leaves "b a". A missing name leaves the list unchanged. A control without a
        ' class attribute ends up with class="".
        classList.Remove(cssClass)
        ctrl.Attributes.Remove("class")
        ctrl.Attributes.Add("class", String.Join(" ", classList.ToArray))
    End Sub
    ''' <summary>
    ''' LinkTag writes each member's name with a leading underscore, so blank becomes
    ''' target="_blank".
    ''' </summary>
    Public Enum LinkTarget
        self
        blank
        parent
        top
    End Enum

    Public Shared Sub AddCssClass(ByRef ctrl As Web.UI.WebControls.WebControl, ByVal cssClass As String)
        Dim classList As New ArrayList
        ' VB Split of an empty CssClass yields one empty entry, so adding "foo" to an empty class
        ' gives " foo", with a leading space.
        classList.AddRange(Split(ctrl.CssClass, " "))
        classList.Add(cssClass)
        ctrl.CssClass = String.Join(" ", classList.ToArray)
    End Sub
    Public Shared Sub RemoveCssClass(ByRef ctrl As Web.UI.WebControls.WebControl, ByVal cssClass As String)
        Dim classList As New ArrayList
        classList.AddRange(Split(ctrl.CssClass, " "))
        classList.Remove(cssClass)
        ctrl.CssClass = String.Join(" ", classList.ToArray)
    End Sub

    ''' <summary>
    ''' Html string in die enthaltenen Tags strippen (ohne BRs)
    ''' </summary>
    Public Shared Function StripHtmlTags(ByVal inString As String, ByVal removeBRs As Boolean, ByVal maxLength As Integer) As String

        ' Empty or Nothing input returns "" before any processing.
        If inString Is Nothing OrElse inString.Length = 0 Then Return ""

        ' The variants are matched case-insensitively. "<br>" is replaced first, so "<br></br>"
        ' becomes the placeholder followed by "</br>", which the generic tag pattern removes
        ' later, giving a single break.
        Dim BReplace() As String = New String() {"<br>", "<br/>", "<br />", "<br></br>"}

        If removeBRs = False Then
            For Each br As String In BReplace
                ' The placeholder contains no angle brackets, so the tag-stripping patterns below
                ' leave the breaks alone.
                inString = Replace(inString, br, "XXXBRXXX", , , CompareMethod.Text)
            Next
        End If

        ' Script and style blocks are removed together with their contents, because the generic
        ' pattern would strip only their tags and leave the code text behind.
        inString = Regex.Replace(inString, "<script[^>]*>[\s\S]*?</script>", "", RegexOptions.IgnoreCase)
        inString = Regex.Replace(inString, "<style[^>]*>[\s\S]*?</style>", "", RegexOptions.IgnoreCase)
        ' The lazy pattern removes each tag on its own, e.g. "<p>Hi</p>" becomes "Hi". When
        ' removeBRs is True, breaks are removed here too, so "a<br>b" becomes "ab".
        inString = Regex.Replace(inString, "<.*?>", "")

        If removeBRs = False Then
            ' Every accepted break form comes back as the uniform "<br>".
            inString = Replace(inString, "XXXBRXXX", "<br>")

            'strip leading <br>
            While inString > "" AndAlso inString.StartsWith("<br>")
                inString = inString.Substring(4)
                inString = inString.Trim
            End While

            'strip trailing <br>
            While inString > "" AndAlso inString.EndsWith("<br>")
                inString = inString.Substring(0, inString.Length - 4)
                inString = inString.Trim
            End While

        End If

        ' Only the entity spelling "&nbsp;" is converted, case-insensitively. It is done before
        ' space collapsing so the resulting runs are merged too.
        inString = Replace(inString, "&nbsp;", " ", , , CompareMethod.Text)

        'remove double spaces
        While inString > "" AndAlso inString.IndexOf("  ") > -1
            inString = Replace(inString, "  ", " ")
        End While

        If inString IsNot Nothing AndAlso inString.Length > 0 Then inString = inString.Trim
        If inString IsNot Nothing AndAlso inString.Length > 0 Then
            ' A maxLength of 0 or less disables truncation.
            If maxLength > 0 And inString > "" Then
                'maxLength
                If inString.Length > maxLength Then
                    ' The cut may split a restored "<br>", so partial tag endings are removed.
                    ' Example: "Hello<br>World" with maxLength 7 gives "Hello<b", then "Hello",
                    ' then "Hello...". The "..." makes the result up to 3 characters longer than
                    ' maxLength.
                    inString = inString.Substring(0, maxLength)
                    If inString.EndsWith("<br") Then inString = inString.Substring(0, inString.Length - 3)
                    If inString.EndsWith("<b") Then inString = inString.Substring(0, inString.Length - 2)
                    If inString.EndsWith("<") Then inString = inString.Substring(0, inString.Length - 1)
                    inString &= "..."
                End If
            End If
        End If

        Return inString

    End Function

    Public Shared Sub AddTD(ByVal tbl As WebControls.Table, ByVal newRow As Boolean, ByVal text As String)
        ' With Nothing in the fourth place and an Integer last, this call resolves to the overload
        ' taking two class names and a colspan. Nothing then becomes the cell class and is skipped
        ' like an empty one.
        AddTD(tbl, newRow, text, Nothing, "", 1)
    End Sub
    Public Shared Sub AddTD(ByVal tbl As WebControls.Table, ByVal newRow As Boolean, ByVal text As String, ByVal controls As System.Collections.Generic.List(Of System.Web.UI.Control))
        AddTD(tbl, newRow, text, controls, "", "", 1)
    End Sub
    Public Shared Sub AddTD(ByVal tbl As WebControls.Table, ByVal newRow As Boolean, ByVal text As String, ByVal tdCssClass As String, ByVal trCssClass As String)
        AddTD(tbl, newRow, text, Nothing, tdCssClass, trCssClass, 1)
    End Sub
    Public Shared Sub AddTD(ByVal tbl As WebControls.Table, ByVal newRow As Boolean, ByVal text As String, ByVal colspan As Integer)
        AddTD(tbl, newRow, text, Nothing, "", colspan)
    End Sub
    Public Shared Sub AddTD(ByVal tbl As WebControls.Table, ByVal newRow As Boolean, ByVal text As String, ByVal controls As System.Collections.Generic.List(Of System.Web.UI.Control), ByVal tdCssClass As String, ByVal trCssClass As String)
        AddTD(tbl, newRow, text, controls, tdCssClass, trCssClass, 1)
    End Sub
    Public Shared Sub AddTD(ByVal tbl As WebControls.Table, ByVal newRow As Boolean, ByVal text As String, ByVal controls As System.Collections.Generic.List(Of System.Web.UI.Control), ByVal colspan As Integer)
        AddTD(tbl, newRow, text, controls, "", "", colspan)
    End Sub
    Public Shared Sub AddTD(ByVal tbl As WebControls.Table, ByVal newRow As Boolean, ByVal text As String, ByVal tdCssClass As String, ByVal trCssClass As String, ByVal colspan As Integer)
        AddTD(tbl, newRow, text, Nothing, tdCssClass, trCssClass, colspan)
    End Sub
    Public Shared Sub AddTD(ByVal tbl As WebControls.Table, ByVal newRow As Boolean, ByVal text As String, ByVal controls As System.Collections.Generic.List(Of System.Web.UI.Control), ByVal tdCssClass As String, ByVal trCssClass As String, ByVal colspan As Integer)

        Dim tr As TableRow

        ' A new row is made when the table has none or when newRow is set; otherwise the cell
        ' joins the last row. trCssClass applies only to a newly created row.
        If tbl.Rows.Count = 0 Or newRow Then
            tr = New TableRow
            tbl.Rows.Add(tr)
            If trCssClass > "" Then tr.CssClass = trCssClass
        Else
            tr = tbl.Rows(tbl.Rows.Count - 1)
        End If

        Dim td As New TableCell
        tr.Cells.Add(td)
        ' TableCell.Text is written out without HTML encoding, so any markup in text renders as
        ' HTML.
        td.Text = text
        ' A colspan of 1 or less leaves ColumnSpan at its default.
        If colspan > 1 Then td.ColumnSpan = colspan

        ' The cell class goes in the raw class attribute rather than the CssClass property.
        If tdCssClass > "" Then td.Attributes.Add("class", tdCssClass)

        If controls IsNot Nothing Then
            ' Controls are added in list order after the text.
            For Each ctrl As Control In controls
                td.Controls.Add(ctrl)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Renders the control and its children into an in-memory StringWriter. The string is read
    ''' before both writers are disposed.
    ''' </summary>
    Public Shared Function RenderControl(ByVal ctrl As Control) As String
        Dim sw As New StringWriter
        Dim htmlTW As New HtmlTextWriter(sw)
        ctrl.RenderControl(htmlTW)
        Dim sHTML = sw.ToString
        htmlTW.Dispose()
        sw.Dispose()
        Return sHTML
    End Function

    ''' <summary>
    ''' alt fills both the alt and title attributes, and all values are inserted without encoding.
    ''' Example: ImageTag("a.png", "Logo") returns &lt;img src="a.png" alt="Logo" title="Logo"
    ''' border="0" /&gt;. A non-empty onClick also adds a pointer cursor style.
    ''' </summary>
    Public Shared Function ImageTag(ByVal src As String, ByVal alt As String, Optional ByVal onClick As String = "", Optional ByVal moreAttributes As String = "") As String
        If onClick > "" Then onClick = String.Format(" onclick=""{0}"" style=""cursor:pointer""", onClick)
        If moreAttributes > "" Then moreAttributes = " " & moreAttributes
        Return String.Format("<img src=""{0}"" alt=""{1}"" title=""{1}"" border=""0""{2}{3} />", src, alt, onClick, moreAttributes)
    End Function

    Public Shared Function LinkTag(ByVal href As String, ByVal innerHTML As String, ByVal onClick As String, ByVal target As LinkTarget) As String
        ' The enum member's name is prefixed with an underscore, e.g. LinkTarget.top becomes
        ' "_top".
        Dim _target = "_" & System.Enum.GetName(GetType(LinkTarget), target)
        If onClick > "" Then onClick = String.Format(" onclick=""{0}""", onClick)
        Return String.Format("<a href=""{0}"" target=""{1}""{2}>{3}</a>", href, _target, onClick, innerHTML)

    End Function

    Public Class Table

        ''' <summary>
        ''' Row 0 is treated as the header, so tbl must start empty; otherwise the header cells go
        ''' into the existing first row. Column names become header cells, then each DataRow adds
        ''' one row in column order.
        ''' </summary>
        Public Shared Sub DataTable_To_TableControl(ByRef tbl As System.Web.UI.WebControls.Table, ByVal dt As System.Data.DataTable)

            tbl.Rows.Add(New System.Web.UI.WebControls.TableHeaderRow())

            For Each c As System.Data.DataColumn In dt.Columns
                tbl.Rows(0).Cells.Add(New System.Web.UI.WebControls.TableHeaderCell With {.Text = c.ColumnName})
            Next

            For Each dr As System.Data.DataRow In dt.Rows

                tbl.Rows.Add(New System.Web.UI.WebControls.TableRow())

                For Each c As System.Data.DataColumn In dt.Columns
                    ' Values are converted with ToString, so DBNull shows as an empty cell.
                    tbl.Rows(tbl.Rows.Count - 1).Cells.Add(New System.Web.UI.WebControls.TableCell With {.Text = dr(c.ColumnName).ToString()})
                Next

            Next

        End Sub

    End Class

End Class
