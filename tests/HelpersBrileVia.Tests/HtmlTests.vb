Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Public Class HtmlTests
    <Fact>
    Public Sub J36_Html_Helpers()
        Dim div As New HtmlGenericControl("div")
        div.Attributes("class") = "a b"
        HTML.AddCssClass(div, "c")
        HTML.RemoveCssClass(div, "a")
        ' Starting from "a b", adding "c" and removing "a" leaves "b c", so the remaining classes
        ' keep their order.
        Assert.Equal("b c", div.Attributes("class"))
        ' Typed as WebControl, so the overload that works on CssClass is used rather than the
        ' class attribute.
        Dim label As WebControl = New Label() With {.CssClass = "x"}
        HTML.AddCssClass(label, "y")
        HTML.RemoveCssClass(label, "x")
        Assert.Equal("y", label.CssClass)

        Dim table As New Table()
        ' AddTD's Boolean starts a new row: "a" and "b" share row 0, "c" (with a column span of 3)
        ' opens row 1 and "d" joins it, giving 2 rows.
        HTML.AddTD(table, False, "a")
        HTML.AddTD(table, False, "b", "td", "tr")
        HTML.AddTD(table, True, "c", 3)
        HTML.AddTD(table, False, "d", New List(Of Control) From {New Literal() With {.Text = "<i>x</i>"}})
        Assert.Equal(2, table.Rows.Count)
        Assert.Equal(2, table.Rows(0).Cells.Count)
        Assert.Equal(3, table.Rows(1).Cells(0).ColumnSpan)
        Dim rendered As String = HTML.RenderControl(table)
        Assert.Contains("<td class=""td"">b</td>", rendered)
        Assert.Contains("<i>x</i>", rendered)

        ' alt and title are both expected to come from "A", and an onclick brings a pointer cursor
        ' style; the extra attribute text is appended as given.
        Assert.Equal("<img src=""a.png"" alt=""A"" title=""A"" border=""0"" onclick=""go()"" style=""cursor:pointer"" id=""i"" />", HTML.ImageTag("a.png", "A", "go()", "id=""i"""))
        Assert.Equal("<a href=""/x"" target=""_blank"">X</a>", HTML.LinkTag("/x", "X", "", HTML.LinkTarget.blank))

        Dim dt As New DataTable()
        dt.Columns.Add("name")
        dt.Rows.Add("Ann")
        dt.Rows.Add(DBNull.Value)
        Dim tbl As New Table()
        HTML.Table.DataTable_To_TableControl(tbl, dt)
        ' Row 0 is a header row built from the column names, so the data starts at row 1; the
        ' DBNull value renders as empty text.
        Assert.IsType(Of TableHeaderRow)(tbl.Rows(0))
        Assert.Equal("Ann", tbl.Rows(1).Cells(0).Text)
        Assert.Equal("", tbl.Rows(2).Cells(0).Text)
    End Sub

    <Fact>
    Public Sub StripHtmlTags_Br_And_Length_Rules()
        ' Every br form is normalised to "<br>", leading and trailing breaks are dropped, and
        ' script and style blocks vanish together with their content.
        Assert.Equal("a<br>b", HTML.StripHtmlTags("<br/><p>a</p><BR />b<script>x()</script><style>p{}</style><br>", False, 0))
        Assert.Equal("ab", HTML.StripHtmlTags("a<br>b", True, 0))
        Assert.Equal("a b", HTML.StripHtmlTags("a&nbsp;&nbsp; <b>b</b>", True, 0))
        ' A length limit cuts the text and appends "...", for example "abcdef" with 4 gives
        ' "abcd...".
        Assert.Equal("ab...", HTML.StripHtmlTags("ab<br>cd", False, 4))
        Assert.Equal("abcd...", HTML.StripHtmlTags("abcdef", True, 4))
        Assert.Equal("", HTML.StripHtmlTags(Nothing, True, 0))
    End Sub
End Class
