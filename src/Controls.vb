' Static helpers for ASP.NET Web Forms controls: collecting controls of one type from a control
' tree, reading checkbox and list state, applying CSS and size settings, attaching an image to
' required-field validators, and building menus. Menu and MenuV take a flat list of MenuItem
' nodes, in which the Parent field forms the hierarchy, and add HyperLink controls for them to a
' container. Menu also registers a jQuery hover script through Scripts.RegisterBlockHeader.
' InitValidator reads its image path from shared fields that ImagesFolder and ImageName can
' overwrite, and that state is shared by every request in the application.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web

Public Class Controls

    ''' <summary>
    ''' Walks the tree depth-first and adds each control whose runtime type is exactly T. Subclasses
    ''' of T are skipped because the test compares Type objects with Is rather than using TypeOf.
    ''' Results are appended, so a list passed in with entries keeps them.
    ''' </summary>
    Public Shared Sub GetControlsRecursive(Of T)(ByRef listControls As List(Of T), ByVal container As Control)
        For Each ctrl As Object In container.Controls
            If ctrl.GetType Is GetType(T) Then
                listControls.Add(ctrl)
            End If
            ' Recursion also runs for controls that matched, so a T nested inside another T is
            ' collected as well. The Object is narrowed to Control implicitly when it is passed.
            GetControlsRecursive(listControls, ctrl)
        Next ctrl
    End Sub

    Public Shared Function GetCheckBoxValue(cBox As CheckBox) As Integer
        ' Reads the posted form field rather than the Checked property. Browsers send "on" for a
        ' checked box that has no value attribute and leave out unchecked boxes, so a missing key
        ' compares as an empty string and yields 0. This needs HttpContext.Current to be set.
        Return IIf(HttpContext.Current.Request(cBox.UniqueID) = "on", 1, 0)
    End Function

    ''' <summary>
    ''' Selects the first item whose Value matches exactly, with case counted. When nothing matches,
    ''' the current selection is left as it is rather than cleared.
    ''' </summary>
    Public Shared Sub SetSelectedItem(ByRef dropDownControl As DropDownList, value As String)
        Dim selectedIndex As Integer = -1
        For i As Integer = 0 To dropDownControl.Items.Count - 1
            If dropDownControl.Items(i).Value = value Then selectedIndex = i : Exit For
        Next
        If selectedIndex > -1 Then dropDownControl.SelectedIndex = selectedIndex
    End Sub

    Public Shared Sub SetSelectedItem(ByRef dropDownControl As RadioButtonList, value As String)
        Dim oListItem As ListItem = dropDownControl.Items.FindByValue(value)
        ' Both statements after Then belong to the single-line If, so the list is cleared only
        ' when FindByValue found a match. An unknown value keeps the existing choice.
        If Not oListItem Is Nothing Then dropDownControl.ClearSelection() : oListItem.Selected = True
    End Sub

    Public Class Button

        Public Shared Sub InitButton(ctrl As WebControls.Button, cssClass As String)
            ctrl.CssClass = cssClass
        End Sub

    End Class

    Public Class TextBox

        Public Shared Sub InitTextBox(ctrl As WebControls.TextBox, textMode As TextBoxMode, columns As Integer, maxLength As Integer, cssClass As String)
            ctrl.Columns = columns
            ctrl.TextMode = textMode
            ctrl.MaxLength = maxLength
            ctrl.CssClass = cssClass
        End Sub

    End Class

    Public Class RequiredFieldValidator

        ''' <summary>
        ''' InitValidator joins the folder and the file name by plain concatenation, so the folder
        ''' has to end with a slash.
        ''' </summary>
        Private Shared _imagesFolder As String = "../../images/"
        Private Shared _imageName As String = "ico16_false.png"

        ''' <summary>
        ''' The property is typed Object but stores into a String field, so assigned values are
        ''' converted to String implicitly. Because the field is Shared, a change affects every
        ''' later InitValidator call in the application.
        ''' </summary>
        Public Shared WriteOnly Property ImagesFolder As Object
            Set(value As Object)
                _imagesFolder = value
            End Set
        End Property

        Public Shared WriteOnly Property ImageName As Object
            Set(value As Object)
                _imageName = value
            End Set
        End Property

        Public Shared Sub InitValidator(validator As WebControls.RequiredFieldValidator, controlToValidate As Control)
            ' ControlToValidate takes the control's ID, not its UniqueID, so the target must sit
            ' in the same naming container as the validator.
            validator.ControlToValidate = controlToValidate.ID
            validator.Text = HTML.ImageTag(_imagesFolder & _imageName, "", "", "")
        End Sub

    End Class

    Public Class Menu

        Public Shared Sub DrawMenu(menuItems As List(Of MenuItem), menuContainer As Web.UI.HtmlControls.HtmlGenericControl, infoContainer As Web.UI.HtmlControls.HtmlGenericControl)
            ' This class name ties the rendered links to the hover script. Each link gets this
            ' name followed by the item's own CssClass.
            Dim cssItemClass As String = "obnorel_menu_li"
            Dim sb As New System.Text.StringBuilder
            Dim delimiter As String = Environment.NewLine
            ' The script shows a hovered link's title in infoContainer and puts &nbsp; back on
            ' leave. It is registered under the fixed key js_obnorel_menu.
            sb.Append($"{delimiter}$(function(){{")
            ' The doubled braces leave a literal {0} in the interpolated string, and AppendFormat
            ' then fills it. For example, ClientID "ctl00_info" gives var $infoContainer =
            ' $('#ctl00_info');
            sb.AppendFormat($"{delimiter}  var $infoContainer = $('#{{0}}');", infoContainer.ClientID)
            sb.AppendFormat($"{delimiter}  $('.{{0}}').hover(", cssItemClass)
            sb.Append($"{delimiter}            function(){{ $infoContainer.html($(this).attr('title')) }},")
            sb.Append($"{delimiter}            function(){{ $infoContainer.html('&nbsp;') }}")
            sb.Append($"{delimiter}        );")
            sb.Append($"{delimiter}}});")
            Scripts.RegisterBlockHeader(sb.ToString, "js_obnorel_menu")

            Dim rootULTag As New Web.UI.HtmlControls.HtmlGenericControl("ul")
            menuContainer.Controls.Add(rootULTag)
            ' Only two levels are drawn. Items without a Parent become top-level li elements, and
            ' items whose Parent is that same instance (compared with Is) go into a nested ul.
            ' Deeper descendants are never rendered, and the order follows menuItems.
            For Each rootMenuItem In menuItems.Where(Function(x) x.Parent Is Nothing)
                Dim rootLiTag As New Web.UI.HtmlControls.HtmlGenericControl("li")
                rootULTag.Controls.Add(rootLiTag)
                Dim rootMenuLink As New HyperLink
                rootLiTag.Controls.Add(rootMenuLink)
                ' The label appears only as the title attribute, which the hover script copies
                ' into infoContainer. The link itself shows the icon through ImageUrl.
                rootMenuLink.Attributes.Add("title", rootMenuItem.Label)
                rootMenuLink.ImageUrl = rootMenuItem.IconURL
                rootMenuLink.NavigateUrl = rootMenuItem.NavigationUrl
                rootMenuLink.CssClass = $"{cssItemClass} {rootMenuItem.CssClass}"

                ' FindAll scans the whole list once for each root, so the work grows with roots
                ' times items. A root without children gets no empty ul.
                Dim subItems As List(Of MenuItem) = menuItems.FindAll(Function(subItem As MenuItem) subItem.Parent Is rootMenuItem)
                If subItems.Count > 0 Then
                    Dim rootSubULTag As New Web.UI.HtmlControls.HtmlGenericControl("ul")
                    rootLiTag.Controls.Add(rootSubULTag)
                    For Each item As MenuItem In subItems
                        Dim subMenuLiTag As New Web.UI.HtmlControls.HtmlGenericControl("li")
                        rootSubULTag.Controls.Add(subMenuLiTag)
                        Dim subMenuLink As New HyperLink
                        subMenuLiTag.Controls.Add(subMenuLink)
                        subMenuLink.Attributes.Add("title", item.Label)
                        subMenuLink.ImageUrl = item.IconURL
                        subMenuLink.NavigateUrl = item.NavigationUrl
                        subMenuLink.CssClass = $"{cssItemClass} {item.CssClass}"
                    Next
                End If
            Next
        End Sub

        Public Class MenuItem
            ''' <summary>
            ''' The parent must be the same instance that appears in the list, because DrawMenu
            ''' matches parents by reference.
            ''' </summary>
            Public Parent As MenuItem
            Public Label As String
            Public IconURL As String
            Public NavigationUrl As String
            Public CssClass As String

            Public Sub New(_parent As MenuItem, _label As String, _iconURL As String, _navigationUrl As String, _cssClass As String)
                Parent = _parent
                Label = _label
                IconURL = _iconURL
                NavigationUrl = _navigationUrl
                CssClass = _cssClass
            End Sub

            ''' <summary>
            ''' CssClass stays Nothing, which the interpolation in DrawMenu renders as an empty
            ''' string. The link's class then becomes "obnorel_menu_li " with a trailing space.
            ''' </summary>
            Public Sub New(_parent As MenuItem, _label As String, _iconURL As String, _navigationUrl As String)
                Parent = _parent
                Label = _label
                IconURL = _iconURL
                NavigationUrl = _navigationUrl
            End Sub
        End Class

    End Class

    Public Class MenuV

        ''' <summary>
        ''' Draws only items without a Parent, as text links added directly to the container with no
        ''' list markup. Child items are never shown.
        ''' </summary>
        Public Shared Sub DrawMenu(menuItems As List(Of MenuItem), menuContainer As Web.UI.HtmlControls.HtmlGenericControl)
            For Each rootMenuItem In menuItems.Where(Function(x) x.Parent Is Nothing)
                Dim rootMenuLink As New HyperLink
                menuContainer.Controls.Add(rootMenuLink)
                rootMenuLink.CssClass = rootMenuItem.CssClass
                rootMenuLink.Text = rootMenuItem.Label
                rootMenuLink.NavigateUrl = rootMenuItem.NavigationUrl
            Next
        End Sub

        Public Class MenuItem
            Public Parent As MenuItem
            Public Label As String
            Public NavigationUrl As String
            Public CssClass As String

            Public Sub New(_parent As MenuItem, _label As String, _navigationUrl As String, _cssClass As String)
                Parent = _parent
                Label = _label
                NavigationUrl = _navigationUrl
                CssClass = _cssClass
            End Sub

            ''' <summary>
            ''' CssClass stays Nothing here, and DrawMenu assigns it to the HyperLink's CssClass as
            ''' it is.
            ''' </summary>
            Public Sub New(_parent As MenuItem, _label As String, _navigationUrl As String)
                Parent = _parent
                Label = _label
                NavigationUrl = _navigationUrl
            End Sub
        End Class

    End Class

End Class
