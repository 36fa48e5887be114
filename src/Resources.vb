' Looks up localized strings and either returns them or puts them on Web controls. Callers first
' get a ResourceManager from GetResourceManager and pass it to every other method. Each lookup
' builds a key and tries it with the suffix, then without the suffix. If both fail it returns a
' marked placeholder, so a missing entry shows on screen instead of failing. With noWrap set,
' spaces and a few symbols are then turned into HTML entities.
Imports System.Reflection
Imports System.Resources
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class Resources

    ''' <summary>
    ''' The numbers become keys through three-digit formatting, e.g. AddNew (31) gives _general_031
    ''' via GetGeneralString.
    ''' </summary>
    Enum GeneralStrings
        BrowserTitle = 1
        OK = 11
        Cancel = 12
        Yes = 21
        No = 22
        AddNew = 31
        Edit = 32
        Duplicate = 33
        ConfirmDuplicate = 34
        Delete = 35
        ConfirmDelete = 36
        Restore = 37
        Remove = 38
        ConfirmRemove = 39
        SetActivated = 41
        SetDesactivated = 42

        DataSaved = 50
        SaveData = 51
        SaveAndclose = 52

        NoRecords = 61

        RequiredField = 71

        SessionExipered = 101
        HandlerRequestError = 102

        Loading = 111
        Saving = 121
        SavedOK = 123
        SavedNOK = 125

        'KendoFilters
        KendoFilter_IsEqualTo = 821
        KendoFilter_IsNotEqualTo = 822
        KendoFilter_StartsWith = 823
        KendoFilter_EndsWith = 824
        KendoFilter_Contains = 825
        KendoFilter_DoesNotContains = 826

        KendoFilter_LessThan = 827
        KendoFilter_GreaterThan = 828

    End Enum

    ''' <summary>
    ''' Works in place through ByRef. Spaces become &amp;nbsp; so the text does not wrap. None of
    ''' the entities written contains a replaced character, so running it twice gives the same text.
    ''' </summary>
    Private Shared Sub SetNoWrap(ByRef inStr As String)

        inStr = Replace(inStr, " ", "&nbsp;")
        inStr = Replace(inStr, "-", "&minus;")
        inStr = Replace(inStr, "+", "&plus;")
        inStr = Replace(inStr, "*", "&ast;")
        inStr = Replace(inStr, "'", "&#39;")
        inStr = Replace(inStr, """", "&quot;")

    End Sub

    ''' <summary>
    ''' 0 falls back to English. A new ResourceManager is built on every call, with the language
    ''' number appended to the base name Resources.res_.
    ''' </summary>
    Public Shared Function GetResourceManager(language As Integer) As ResourceManager

        If language = 0 Then
            language = LanguageCodes.English
        End If

        Dim _resxName As String = String.Format("Resources.res_{0}", language)

        Dim _rm As ResourceManager

        _rm = New ResourceManager(_resxName, Assembly.Load("App_GlobalResources"))
        Return _rm
    End Function

    ''' <summary>
    ''' The key is prefix, control ID and suffix, with underscores added where missing. For example,
    ''' prefix lbl, ID Name and suffix Tip give lbl_Name_Tip, then lbl_Name, then (!*)lbl_Name.
    ''' GetString returns Nothing for a missing key, which VB treats as equal to "".
    ''' </summary>
    Public Shared Sub GetControlString(rm As ResourceManager, prefix As String, suffix As String, noWrap As Boolean, ByRef ctrl As Control)

        If Not prefix.EndsWith("_") Then
            prefix &= "_"
        End If
        If suffix > "" Then
            If Not suffix.StartsWith("_") Then
                suffix = "_" & suffix
            End If
        End If

        Dim _str As String = rm.GetString(prefix & ctrl.ID & suffix)
        If _str = "" And suffix > "" Then
            _str = rm.GetString(prefix & ctrl.ID)
        End If
        If _str = "" Then
            _str = String.Format("(!*){0}{1}", prefix, ctrl.ID)
        End If
        If noWrap Then
            SetNoWrap(_str)
        End If

        ' The control type decides which property gets the text. ImageButton is tested before
        ' Image because it derives from Image. Types not listed are left unchanged.
        If TypeOf ctrl Is Label Then
            CType(ctrl, Label).Text = _str
        ElseIf TypeOf ctrl Is Literal Then
            CType(ctrl, Literal).Text = _str
        ElseIf TypeOf ctrl Is CheckBox Then
            CType(ctrl, CheckBox).Text = _str
        ElseIf TypeOf ctrl Is RadioButton Then
            CType(ctrl, RadioButton).Text = _str
        ElseIf TypeOf ctrl Is RadioButtonList Then
            CType(ctrl, RadioButtonList).ToolTip = _str
        ElseIf TypeOf ctrl Is Button Then
            CType(ctrl, Button).Text = _str
            CType(ctrl, Button).ToolTip = _str
        ElseIf TypeOf ctrl Is ImageButton Then
            CType(ctrl, ImageButton).AlternateText = _str
            CType(ctrl, ImageButton).ToolTip = _str
        ElseIf TypeOf ctrl Is Image Then
            CType(ctrl, Image).AlternateText = _str
            CType(ctrl, Image).ToolTip = _str
        ElseIf TypeOf ctrl Is HyperLink Then
            CType(ctrl, HyperLink).Text = _str
        ElseIf TypeOf ctrl Is LinkButton Then
            CType(ctrl, LinkButton).Text = _str
        ElseIf TypeOf ctrl Is HtmlControls.HtmlButton Then
            CType(ctrl, HtmlControls.HtmlButton).InnerHtml = _str
        ElseIf TypeOf ctrl Is HtmlControls.HtmlGenericControl Then
            CType(ctrl, HtmlControls.HtmlGenericControl).InnerHtml = _str
        ElseIf TypeOf ctrl Is HtmlControls.HtmlTableCell Then
            CType(ctrl, HtmlControls.HtmlTableCell).InnerHtml = _str
        End If
    End Sub

    Public Shared Function GetGeneralString(rm As ResourceManager, index As GeneralStrings, replaceWith As String, noWrap As Boolean) As String
        Dim _prefix As String = "_general"
        ' The resource text is a format pattern whose {0} receives replaceWith; a stray brace in
        ' the resource text makes String.Format throw.
        Return String.Format(GetString(rm, _prefix, "", index, noWrap), replaceWith)
    End Function

    ''' <summary>
    ''' Only Label and ImageButton are filled; other controls are left as they are.
    ''' </summary>
    Public Shared Sub GetGeneralString(rm As ResourceManager, index As GeneralStrings, replaceWith As String, noWrap As Boolean, ByRef ctrl As WebControl)
        Dim _str As String = GetGeneralString(rm, index, replaceWith, noWrap)
        If TypeOf ctrl Is Label Then
            CType(ctrl, Label).Text = _str
        ElseIf TypeOf ctrl Is ImageButton Then
            CType(ctrl, ImageButton).AlternateText = _str
        End If
    End Sub

    Public Shared Function GetString(rm As ResourceManager, prefix As String, suffix As String, stringIndex As Integer, noWrap As Boolean) As String

        ' The suffix is appended with no separator: prefix _general, index 5 and suffix _tip give
        ' _general_005_tip, then _general_005. The recursive call has an empty suffix, so it goes
        ' only one level, and its placeholder means _str is never empty below it.
        Dim _str As String = rm.GetString(String.Format("{0}_{1:000}{2}", prefix, stringIndex, suffix))
        If _str = "" And suffix > "" Then
            _str = GetString(rm, prefix, "", stringIndex, noWrap)
        End If
        If _str = "" Then
            _str = String.Format("(!*){0}_{1:000}", prefix, stringIndex)
        End If
        If noWrap Then
            SetNoWrap(_str)
        End If

        Return _str

    End Function

    Public Shared Function GetRightString(rm As ResourceManager, prefix As String, subString As String, suffix As String, noWrap As Boolean) As String

        ' Same lookup with a text part instead of a number: prefix, underscore, subString, then
        ' the suffix.
        Dim _str As String = rm.GetString(String.Format("{0}_{1}{2}", prefix, subString, suffix))
        If _str = "" And suffix > "" Then
            _str = rm.GetString(String.Format("{0}_{1}", prefix, subString))
        End If
        If _str = "" Then
            _str = String.Format("(!*){0}_{1}", prefix, subString)
        End If
        If noWrap Then
            SetNoWrap(_str)
        End If

        Return _str

    End Function

    Public Shared Function GetAgentRightString(rm As ResourceManager, prefix As String, subPrefix As String, value As String, suffix As String, noWrap As Boolean) As String

        ' With subPrefix empty the key is prefix_value, otherwise prefix_subPrefix_value, followed
        ' by the suffix.
        Dim _subPrefix As String = IIf(subPrefix = "", value, String.Format("{0}_{1}", subPrefix, value))
        Dim _str As String = rm.GetString(String.Format("{0}_{1}{2}", prefix, _subPrefix, suffix))
        If _str = "" And suffix > "" Then
            _str = rm.GetString(String.Format("{0}_{1}", prefix, _subPrefix))
        End If
        If _str = "" Then
            _str = String.Format("(!*){0}_{1}", prefix, _subPrefix)
        End If
        If noWrap Then
            SetNoWrap(_str)
        End If

        Return _str

    End Function

    ''' <summary>
    ''' Fills every grid caption from the general strings, with label in place of {0} and noWrap
    ''' off.
    ''' </summary>
    Public Shared Sub SetGridStrings(rm As ResourceManager, label As String, ByRef addNew As String, ByRef edit As String, ByRef duplicate As String, ByRef confirmDuplicate As String, ByRef delete As String, ByRef confirmDelete As String, ByRef restore As String, ByRef remove As String, ByRef confirmRemove As String, ByRef setActivated As String, ByRef setDesactivated As String, ByRef dataSaved As String, ByRef noRecords As String)
        'Sets default values for grid related options controls (text, tooltips) 
        addNew = GetGeneralString(rm, GeneralStrings.AddNew, label, False)

        edit = GetGeneralString(rm, GeneralStrings.Edit, label, False)

        duplicate = GetGeneralString(rm, GeneralStrings.Duplicate, label, False)
        confirmDuplicate = GetGeneralString(rm, GeneralStrings.ConfirmDuplicate, label, False)

        delete = GetGeneralString(rm, GeneralStrings.Delete, label, False)
        confirmDelete = GetGeneralString(rm, GeneralStrings.ConfirmDelete, label, False)

        delete = GetGeneralString(rm, GeneralStrings.Delete, label, False)
        confirmDelete = GetGeneralString(rm, GeneralStrings.ConfirmDelete, label, False)

        restore = GetGeneralString(rm, GeneralStrings.Restore, label, False)
        remove = GetGeneralString(rm, GeneralStrings.Remove, label, False)
        confirmRemove = GetGeneralString(rm, GeneralStrings.ConfirmRemove, label, False)
        setActivated = GetGeneralString(rm, GeneralStrings.SetActivated, label, False)
        setDesactivated = GetGeneralString(rm, GeneralStrings.SetDesactivated, label, False)

        dataSaved = GetGeneralString(rm, GeneralStrings.DataSaved, label, False)
        noRecords = GetGeneralString(rm, GeneralStrings.NoRecords, label, False)

    End Sub

    Public Shared Function GetPhoneString(rm As ResourceManager, paramValue As String, isGroup As Boolean, suffix As String, noWrap As Boolean) As String

        Dim _resId As String = ""

        ' Group keys are _phone_Group_ plus the value. Other values become keys like this: each
        ' backslash turns into __, text from an = at index 1 or later is cut, and one leading __
        ' is dropped. For example, \Line\Fwd=1 gives __Line__Fwd=1, then __Line__Fwd, then
        ' _phone_Line__Fwd.
        If isGroup Then
            _resId = String.Format("{0}Group_{1}", "_phone_", paramValue)
        Else
            _resId = Replace(paramValue, "\", "__")
            If _resId.IndexOf("=") > 0 Then _resId = _resId.Substring(0, _resId.IndexOf("="))
            If _resId.StartsWith("__") Then _resId = _resId.Substring(2)
            _resId = "_phone_" & _resId
        End If

        Dim _str As String = rm.GetString(_resId & suffix)
        If _str = "" And suffix > "" Then
            _str = GetPhoneString(rm, paramValue, isGroup, "", noWrap)
        End If
        If _str = "" Then
            ' A missing key returns this message rather than the (!*) marker the other lookups
            ' use.
            _str = String.Format("Cannot find resource ""{0}""", _resId)
        End If
        If noWrap Then
            SetNoWrap(_str)
        End If

        Return _str

    End Function


End Class
