' Shared helpers for an ASP.NET web application: string comparison and splitting, date and number
' conversion to database literal text, character-whitelist input checks, random strings and
' numbers, Base64 with a selectable text encoding, salutation and date formatting by language,
' captcha images, WMI processor queries, URL building and file-size text. Members keep no shared
' state and mostly stand alone; the chains are ArrayToString calling its simpler overload,
' GetRandomString drawing from NewGUID, Captcha using RandomiseInteger and RandomiseColor, and
' IsSupportedBrowser parsing with StringToDouble. Members that read HttpContext.Current work only
' while a request is being served. The 12/31/1899 date acts as the "no date" value: MySqlDate,
' OleDbDate, SQLiteDate, NotNullValue and StringToDate produce it, and FormatDate prints "---" for
' any date in 1899.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Globalization
Imports System.Xml
Imports System.Drawing.ColorTranslator
Imports System.Drawing
Imports System.Management

''' <summary>
''' Contains only Shared members plus the nested AssemblyVersion class, so callers use it without
''' creating an instance.
''' </summary>
Public Class Common

#Region "Declarations"
    ''' <summary>
    ''' Chooses which System.Text.Encoding turns text into bytes in Base64Encode and back in
    ''' Base64Decode; both sides must use the same value. ANSI maps to Encoding.Default.
    ''' </summary>
    Enum Base64Coding
        ASCII = 0
        ANSI = 1
        Unicode = 2
        UTF7 = 3
        UTF8 = 4
        UTF32 = 5
        BigEndianUnicode = 6
    End Enum
#End Region

#Region "String functions"
    ''' <summary>
    ''' VB's "=" treats Nothing as equal to "", so Nothing and "" count as equal here. If exactly
    ''' one side is empty the result is False. Otherwise the comparison ignores case under the
    ''' invariant culture, so "ABC" and "abc" are equal.
    ''' </summary>
    Public Shared Function StringsEqual(ByVal string1 As String, ByVal string2 As String) As Boolean
        If string1 = "" And string2 = "" Then
            Return True
        ElseIf string1 = "" Or string2 = "" Then
            Return False
        Else
            Return String.Equals(string1, string2, StringComparison.InvariantCultureIgnoreCase)
        End If
    End Function
    ''' <summary>
    ''' An empty or Nothing haystack gives False before IndexOf runs. The search ignores case under
    ''' the invariant culture. An empty string2 matches at index 0, giving True; a Nothing string2
    ''' makes IndexOf throw.
    ''' </summary>
    Public Shared Function StringsContains(ByVal string1 As String, ByVal string2 As String) As Boolean
        If string1 = "" Then Return False
        Return string1.IndexOf(string2, 0, StringComparison.InvariantCultureIgnoreCase) > -1
    End Function
    ''' <summary>
    ''' Puts a backslash before every single and double quote so the text can sit inside a
    ''' JavaScript string literal; for example It's becomes It\'s. No other characters are changed.
    ''' </summary>
    Public Shared Function JavascriptSkipStringCommas(ByVal inStr As String) As String
        inStr = Replace(inStr, "'", "\'")
        inStr = Replace(inStr, """", "\""")
        Return inStr
    End Function

#End Region

#Region "Conversion functions"
    ''' <summary>
    ''' Guid.ToString gives lowercase hex in 8-4-4-4-12 groups, so removing the hyphens leaves 32
    ''' hex characters and Length takes a prefix of them. A Length above 32 or below 0 makes
    ''' Substring throw.
    ''' </summary>
    Public Shared Function NewGUID(Optional ByVal Length As Integer = 32) As String
        Return Guid.NewGuid.ToString.Replace("-", "").Substring(0, Length)
    End Function
    ''' <summary>
    ''' Wraps the 36-character hyphenated GUID in braces, giving 38 characters.
    ''' </summary>
    Public Shared Function NewGUID_Registry() As String
        Return "{" & System.Guid.NewGuid.ToString & "}"
    End Function
    ''' <summary>
    ''' CStr formats with the current culture, so under a German culture 1.5 becomes "1,5"; the
    ''' comma is then turned back into a dot so SQL always sees a dot as the decimal separator.
    ''' </summary>
    Public Shared Function DoubleToSQLDouble(ByVal input As Double) As String
        Return CStr(input).Replace(",", ".")
    End Function
    ''' <summary>
    ''' Cast(Of Integer) unboxes each element. Enum arrays with an Integer underlying type convert
    ''' to their numeric values; other element types throw InvalidCastException.
    ''' </summary>
    Public Shared Function ArrayOfEnumToArrayListOfInt(ByVal enumArray As Array) As ArrayList
        Return New ArrayList(enumArray.Cast(Of Integer).ToArray())
    End Function
#End Region

#Region "Array functions"
    ''' <summary>
    ''' An empty list gives "". A list with one item gives that item with no delimiter.
    ''' </summary>
    Public Shared Function JoinListOfString(ByVal inList As List(Of String), ByVal delimiter As String) As String
        Return String.Join(delimiter, inList)
    End Function
    ''' <summary>
    ''' Each integer is converted with ToString, so the current culture applies to negative signs.
    ''' </summary>
    Public Shared Function JoinListOfInteger(ByVal inList As List(Of Integer), ByVal delimiter As String) As String
        Return String.Join(Of Integer)(delimiter, inList)
    End Function
    ''' <summary>
    ''' Pieces that IsNumeric rejects, including empty ones between consecutive delimiters, are
    ''' skipped. For example "1;x;3" with ";" gives 1 and 3.
    ''' </summary>
    Public Shared Function ParseStringToListOfInt(ByVal inStr As String, ByVal delimiter As String) As List(Of Integer)
        Dim myList As New List(Of Integer)
        Dim resArr() As String = inStr.Split(delimiter)
        For Each res In resArr
            If IsNumeric(res) Then
                ' res is a String, so Add converts it to Integer implicitly; fractional text is
                ' rounded (for example "2.7" becomes 3).
                myList.Add(res)
            End If
        Next
        Return myList
    End Function
    ''' <summary>
    ''' String.Join on an Object array calls ToString on each element; Nothing elements come out as
    ''' empty text between separators.
    ''' </summary>
    Public Shared Function ArrayToString(ByVal inArr As ArrayList, ByVal separator As String) As String
        Dim str As String
        str = String.Join(separator, inArr.ToArray())
        Return str
    End Function
    ''' <summary>
    ''' When both prefix and suffix are empty this defers to the plain overload. Otherwise every
    ''' element is wrapped first; for example items 1 and 2 with separator "," and prefix and suffix
    ''' "'" give '1','2'.
    ''' </summary>
    Public Shared Function ArrayToString(ByVal inArr As ArrayList, ByVal separator As String, ByVal appendPrefix As String, ByVal appedSuffix As String) As String
        If appendPrefix = "" And appedSuffix = "" Then
            Return ArrayToString(inArr, separator)
        Else
            ' Clone makes a shallow copy, so the wrapped strings replace entries in the copy and
            ' the caller's list keeps its original items.
            Dim tmpArr As ArrayList = inArr.Clone()
            For index As Integer = 0 To inArr.Count - 1
                tmpArr(index) = String.Format("{0}{1}{2}", appendPrefix, tmpArr(index), appedSuffix)
            Next
            Return ArrayToString(tmpArr, separator)
        End If
    End Function
    ''' <summary>
    ''' Splits with VB's Split, drops empty pieces and duplicates, and keeps the first occurrence of
    ''' each value in input order. When itemsType is Integer, non-numeric pieces are skipped and
    ''' values are stored as Integer; for any other type the pieces stay strings. For example
    ''' "3,a,3,,5" as Integer gives 3 and 5. An empty input gives an empty list.
    ''' </summary>
    Public Shared Function StringToArrayList(ByVal inString As String, ByVal delimiter As String, ByVal itemsType As Type) As ArrayList
        Dim myArray() As String = Split(inString, delimiter)
        Dim myList As New ArrayList

        For Each item As Object In myArray
            If itemsType Is GetType(Integer) Then
                If CStr(item) > "" Then
                    If IsNumeric(item) Then
                        ' Contains compares boxed integers by value, so "3" and "03" both become 3
                        ' and only the first is kept.
                        If Not myList.Contains(CInt(item)) Then
                            myList.Add(CInt(item))
                        End If
                    End If
                End If

            Else
                If CStr(item) > "" Then
                    ' For strings the duplicate check is case-sensitive, so "A" and "a" are both
                    ' kept.
                    If Not myList.Contains(item) Then
                        myList.Add(item)
                    End If
                End If
            End If
        Next

        Return myList
    End Function
    ''' <summary>
    ''' Does nothing when the list is Nothing, empty or lacks the item. Remove takes out only the
    ''' first matching element, so later duplicates stay.
    ''' </summary>
    Public Shared Sub RemoveItemFromArrayList(ByRef theArrayList As ArrayList, ByVal theItem As Object)
        If Not theArrayList Is Nothing Then
            If theArrayList.Count > 0 Then
                If theArrayList.Contains(theItem) Then
                    theArrayList.Remove(theItem)
                End If
            End If
        End If
    End Sub
#End Region

#Region "Date & DBNULL functions"
    ''' <summary>
    ''' Uses local time from Now, not UTC.
    ''' </summary>
    Public Shared Function MySqlNow() As String
        Return MySqlDate(Now)
    End Function
    ''' <summary>
    ''' Same text that MySqlDate produces for the 1899 sentinel date, so "no date" rows written
    ''' either way match.
    ''' </summary>
    Public Shared Function MySqlNullDate() As String
        Return "1899-12-31 00:00:00"
    End Function
    ''' <summary>
    ''' A Date can't be Nothing; comparing with Nothing tests for Date.MinValue, so an unset date is
    ''' replaced by the sentinel before formatting. "HH" gives a 24-hour clock.
    ''' </summary>
    Public Shared Function MySqlDate(ByVal inDate As Date, Optional ByVal withTime As Boolean = True) As String
        If inDate = Nothing Then inDate = #12/31/1899#
        Dim dateFormat As String = "yyyy-MM-dd"
        If withTime Then dateFormat = dateFormat & " HH:mm:ss"

        Return Format(inDate, dateFormat)
    End Function
    ''' <summary>
    ''' Same sentinel rule as MySqlDate, but the date part is month-day-year.
    ''' </summary>
    Public Shared Function OleDbDate(ByVal inDate As Date, Optional ByVal withTime As Boolean = True) As String
        If inDate = Nothing Then inDate = #12/31/1899#
        Dim dateFormat As String = "MM-dd-yyyy"
        If withTime Then dateFormat = dateFormat & " HH:mm:ss"
        Return Format(inDate, dateFormat)
    End Function
    ''' <summary>
    ''' The sentinel rule applies first. The value from Converts.DateToJulian has any comma turned
    ''' into a dot, so the decimal separator is a dot whatever the current culture is.
    ''' </summary>
    Public Shared Function SQLiteDate(ByVal inDate As Date) As String
        If inDate = Nothing Then inDate = #12/31/1899#
        Return Replace(Converts.DateToJulian(inDate), ",", ".")
    End Function
    ''' <summary>
    ''' Only Nothing or DBNull values are replaced; any other value is returned unchanged and
    ''' unconverted. The replacement depends on valueType: "" for String, False for Boolean, the
    ''' 1899 sentinel for Date, and 0 for the listed integer and Double types. Any other type, such
    ''' as Decimal or Single, gets back the original Nothing or DBNull.
    ''' </summary>
    Public Shared Function NotNullValue(ByVal value As Object, ByVal valueType As Type) As Object
        If value Is Nothing Or value Is DBNull.Value Then
            If valueType Is GetType(String) Then
                value = ""
            ElseIf valueType Is GetType(Boolean) Then
                value = False
            ElseIf valueType Is GetType(DateTime) Or valueType Is GetType(Date) Then
                value = #12/31/1899#
            ElseIf valueType Is GetType(Short) Or _
            valueType Is GetType(Int32) Or _
            valueType Is GetType(Int64) Or _
            valueType Is GetType(Integer) Or _
            valueType Is GetType(Double) Or _
            valueType Is GetType(Long) Or _
            valueType Is GetType(Int16) Or _
            valueType Is GetType(Byte) Or _
            valueType Is GetType(Byte) Then
                ' This 0 is a boxed Integer even when valueType is Double or Long, so callers that
                ' cast the result must allow for Integer.
                value = 0
            End If
        End If
        Return value
    End Function
#End Region

#Region "Check functions"

    ''' <summary>
    ''' Masks every occurrence of each listed word in inStr, which is changed in place through
    ''' ByRef. Each word loses its leading spaces, but trailing spaces are kept. VB's Replace
    ''' matches case-sensitively by default. For example list "bad; worse" turns "so bad" into "so
    ''' ###".
    ''' </summary>
    Public Shared Sub ReplaceBlackListWords(ByRef inStr As String, _
                                      ByVal BlackListWords As String, _
                                      Optional ByVal delimiter As String = ";", _
                                      Optional ByVal replaceChar As Char = "#"c)

        ' An empty list leaves inStr unchanged.
        If BlackListWords = "" Then Exit Sub

        Dim blackListArray() As String
        blackListArray = Split(BlackListWords, delimiter)

        For Each word As String In blackListArray
            If word > "" Then
                Do While word.StartsWith(" ")
                    word = word.Substring(1)
                Loop
                If word > "" Then
                    ' StrDup repeats replaceChar once per character, so the masked text keeps its
                    ' original length.
                    inStr = Replace(inStr, word, StrDup(word.Length, replaceChar))
                End If
            End If
        Next


    End Sub
    ''' <summary>
    ''' Returns True when every character of inStr is in the whitelist chosen by inputType and every
    ''' required character appears. Empty input is valid for every type. A type without a Case here
    ''' leaves both lists empty, so the checks are skipped and any input passes.
    ''' </summary>
    Public Shared Function CheckInput(ByVal inStr As String, _
                                      ByVal inputType As Enums.CheckInputType) As Boolean
        If inStr = "" Then Return True
        Dim inStrChars_Special As String = ""
        Dim inStrChars As String = ""

        Select Case inputType
            Case Enums.CheckInputType.numeric
                inStrChars = "0123456789"
            Case Enums.CheckInputType.alphaNumeric
                inStrChars = "0123456789" _
                & "ABCDEFGHIJKLMNOPQRSTUVWXYZ" _
                & "abcdefghijklmnopqrstuvwxyz"
            Case Enums.CheckInputType.lowerAlphaNumeric
                inStrChars = "0123456789" _
                & "abcdefghijklmnopqrstuvwxyz"
            Case Enums.CheckInputType.upperAlphaNumeric
                inStrChars = "0123456789" _
                & "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            Case Enums.CheckInputType.password
                inStrChars = "0123456789" _
                & "ABCDEFGHIJKLMNOPQRSTUVWXYZ" _
                & "abcdefghijklmnopqrstuvwxyz" _
                & "=+-*/\_!?§$%(){}[].:,;"
            ' Letters, digits and the hyphen only.
            Case Enums.CheckInputType.gcmClientST
                inStrChars = "0123456789" _
                & "ABCDEFGHIJKLMNOPQRSTUVWXYZ" _
                & "abcdefghijklmnopqrstuvwxyz-"
            ' Digits, letters a–f in either case, o, e and m in either case, and the hyphen and
            ' the three bracket pairs.
            Case Enums.CheckInputType.licid
                inStrChars = "0123456789" _
                & "abcdefoemABCDEFOEM-()[]{}"
            Case Enums.CheckInputType.e5PurchaseId
                inStrChars = "0123456789" _
                         & "ABCDEFGHIJKLMNOPQRSTUVWXYZ" _
                         & "abcdefghijklmnopqrstuvwxyz.-"
            Case Enums.CheckInputType.email
                inStrChars_Special = ".@"
                inStrChars = "0123456789" _
                & "ABCDEFGHIJKLMNOPQRSTUVWXYZ" _
                & "abcdefghijklmnopqrstuvwxyz.-_@"
            ' Besides the character set, these checks run first: "+" may appear only as the first
            ' character, since any later "+" gives LastIndexOf > 0; the input may not start with
            ' ".", "-", "/", "(" or ")"; and "(" and ")" must appear together or not at all. For
            ' example "+41 (0)44" passes, "0041+" fails and "(044" fails.
            Case Enums.CheckInputType.phone
                inStrChars = "0123456789 .+-/()"
                If inStr > "" Then
                    If inStr.LastIndexOf("+") > 0 Then Return False
                    If inStr.IndexOf(".") = 0 Then Return False
                    If inStr.IndexOf("-") = 0 Then Return False
                    If inStr.IndexOf("/") = 0 Then Return False
                    If inStr.IndexOf("(") = 0 Then Return False
                    If inStr.IndexOf(")") = 0 Then Return False
                    If (inStr.IndexOf("(") > -1 And inStr.IndexOf(")") < 0) Then Return False
                    If (inStr.IndexOf(")") > -1 And inStr.IndexOf("(") < 0) Then Return False
                End If

        End Select

        Dim inStr_Char() As Char = inStr.ToCharArray
        Dim inStrChars_Special_Char() As Char = Nothing
        Dim inStrChars_Char() As Char = Nothing

        If inStrChars_Special > "" Then inStrChars_Special_Char = inStrChars_Special.ToCharArray
        If inStrChars > "" Then inStrChars_Char = inStrChars.ToCharArray

        ' Whitelist pass: the first character outside the allowed set rejects the input.
        If Not inStrChars_Char Is Nothing Then
            If inStrChars_Char.Length > 0 Then
                For Each ch As Char In inStr_Char
                    If Array.IndexOf(inStrChars_Char, ch) < 0 Then
                        Return False
                    End If
                Next
            End If
        End If

        ' Required-character pass: used only when a type sets inStrChars_Special, which only the
        ' email case does.
        If Not inStrChars_Special_Char Is Nothing Then
            If inStrChars_Special_Char.Length > 0 Then
                For Each ch As Char In inStrChars_Special_Char
                    If Array.IndexOf(inStr_Char, ch) < 0 Then
                        Return False
                    End If
                Next
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Char.IsLetterOrDigit accepts any Unicode letter or digit, so "ä" passes here though
    ''' CheckInput's alphaNumeric list would reject it. An empty string gives True.
    ''' </summary>
    Public Shared Function IsAlphaNumeric(ByVal inStr As String) As Boolean
        Dim res As Boolean = True
        Dim inStrChars() As Char = inStr.ToCharArray
        For i As Integer = 0 To inStrChars.Length - 1
            If Not Char.IsLetterOrDigit(inStrChars(i)) Then
                res = False
                Exit For
            End If
        Next
        Return res
    End Function
    ''' <summary>
    ''' Char.IsNumber also accepts Unicode number characters such as superscripts and fractions, but
    ''' not "-" or ".", so "1.5" gives False. An empty string gives True.
    ''' </summary>
    Public Shared Function IsNumber(ByVal inStr As String) As Boolean
        Dim res As Boolean = True
        Dim inStrChars() As Char = inStr.ToCharArray
        For i As Integer = 0 To inStrChars.Length - 1
            If Not Char.IsNumber(inStrChars(i)) Then
                res = False
                Exit For
            End If
        Next
        Return res
    End Function
    Public Shared Function IsHtmlColor(ByVal inStr As String) As Boolean
        Dim res As Boolean = False
        Try
            ' The "#" is added here, so callers pass hex without it: "ff0000" gives True. FromHtml
            ' throws on text it can't parse, and the empty Catch turns that into False.
            Dim col As Color = ColorTranslator.FromHtml("#" & inStr)
            res = True
        Catch
        End Try
        Return res
    End Function
#End Region

#Region "Random functions"
    ''' <summary>
    ''' Characters come from the 32 lowercase hex characters of a new GUID, and a fresh GUID is
    ''' drawn when they run out. Each mode keeps only the matching characters: Numeric keeps digits,
    ''' the Alpha modes keep non-digits, and the Hexadecimal modes keep hex characters. The source
    ''' alphabet is 0-9 and a-f in every mode. Case is applied only after the loop.
    ''' </summary>
    Public Shared Function GetRandomString(ByVal stringLength As Integer, ByVal randomType As Enums.RamdomType) As String
        Dim HexChars() As Char = CType("0123456789abcdefABCDEF", Char())
        Dim res As New System.Text.StringBuilder
        Dim guidChars() As Char = Common.NewGUID(32).ToArray
        Dim nr As Integer = -1

        Do While res.Length < stringLength
            nr += 1
            ' nr starts at -1 so the first pass reads index 0. After index 31 the buffer is
            ' refilled and reading restarts at 0.
            If nr >= guidChars.Length Then
                guidChars = Common.NewGUID(32).ToArray
                nr = 0
            End If
            Select Case randomType
                Case Is = Enums.RamdomType.AlphaNumeric, Enums.RamdomType.LowerAlphanumeric, Enums.RamdomType.UpperAlphaNumeric
                    res.Append(guidChars(nr))
                Case Is = Enums.RamdomType.Numeric
                    ' IsNumeric on a single character is True only for the digits 0 to 9, so
                    ' letters are skipped and the loop keeps drawing.
                    If IsNumeric(guidChars(nr)) Then
                        res.Append(guidChars(nr))
                    End If
                Case Is = Enums.RamdomType.Alpha, Enums.RamdomType.LowerAlpha, Enums.RamdomType.UpperAlpha
                    If Not IsNumeric(guidChars(nr)) Then
                        res.Append(guidChars(nr))
                    End If
                Case Is = Enums.RamdomType.Hexadecimal, Enums.RamdomType.LowerHexadecimal, Enums.RamdomType.UpperHexadecimal
                    If HexChars.Contains(guidChars(nr)) Then
                        res.Append(guidChars(nr))
                    End If
            End Select
        Loop

        ' The Lower and Upper variants convert the whole result here; all other modes return the
        ' characters as drawn.
        Select Case randomType
            Case Is = Enums.RamdomType.LowerAlphanumeric, Enums.RamdomType.LowerAlpha, Enums.RamdomType.LowerHexadecimal
                Return res.ToString.ToLower
            Case Is = Enums.RamdomType.UpperAlphaNumeric, Enums.RamdomType.UpperAlpha, Enums.RamdomType.UpperHexadecimal
                Return res.ToString.ToUpper
            Case Else
                Return res.ToString
        End Select
    End Function

    ''' <summary>
    ''' Fills four bytes from the cryptographic generator and reads them as one Int32, so any value
    ''' in the full signed range can come back, negatives included.
    ''' </summary>
    Private Shared Function GetRandomInt() As Integer
        Dim bytes As Byte() = New Byte(3) {}

        Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
        rng.GetBytes(bytes)

        Dim randomInt As Integer = BitConverter.ToInt32(bytes, 0)
        Return randomInt
    End Function
    ''' <summary>
    ''' Randomize reseeds VB's generator from the system timer. Rnd is in [0,1), so Int gives whole
    ''' numbers from lowerBound to upperBound inclusive; for example 1 and 6 give 1 to 6.
    ''' </summary>
    Public Shared Function GetRandomNumber(ByVal lowerBound As Integer, ByVal upperBound As Integer) As Integer
        Randomize()
        Return Int((upperBound - lowerBound + 1) * Rnd() + lowerBound)
    End Function
    ''' <summary>
    ''' Adds a random share of the tick span to startDate, so results fall in [startDate, endDate).
    ''' Rnd is used without Randomize here, so the sequence follows the generator's current seed.
    ''' </summary>
    Public Shared Function GetRandomDate(ByVal startDate As Date, ByVal endDate As Date) As Date
        Dim range As New TimeSpan(endDate.Ticks - startDate.Ticks)
        Dim res As Date = startDate + New TimeSpan(CLng(range.Ticks * Rnd()))
        Return res
    End Function
    ''' <summary>
    ''' Int(Range * Rnd() + 1) lies in 1..Range, so the result is LowerBound + 1 to LowerBound +
    ''' Range. For example (80, 20) gives 81 to 100.
    ''' </summary>
    Private Shared Function RandomiseInteger(ByVal LowerBound As Integer, ByVal Range As Integer) As Integer
        Randomize()
        Return LowerBound + Int((Range * Rnd()) + 1)
    End Function
    Private Shared Function RandomiseColor() As Color
        Dim Colors() As String = {
            "DarkOliveGreen", "DarkGreen", "DarkSlateGray", "SlateGray", "DarkBlue", "MidnigntBlue", _
            "Indigo", "DarkMagenta", "Brown", "DarkRed", "Sienna", "SaddleBrown", "Peru", "Chocolate", _
            "Firebrick", "IndianRed", "MediumVioletRed", "DarkViolet", "DarkSlateBlue", "MediumBlue", _
            "LightSlateGray", "DarkCyan", "ForestGreen", "OliveDrab", "YellowGreen", "SeaGreen", _
            "CadetBlue", "SteelBlue", "RoyalBlue", "BlueViolet", "DarkOrchid", "DeepPink", _
            "RosyBrown", "Crimson", "DarkOrange", "OrangeRed", "Salmon", "PaleVioletRed", _
            "MediumRochid", "SlateBlue", "DodgerBlue", "DeepSkyBlue", "LightSeeGreen", "MediumSeeGreen", "LawnGreen"}
        ' Color.FromName turns the chosen entry into a named Color; the index comes from
        ' RandomiseInteger.
        Return color.FromName(Colors(RandomiseInteger(0, Colors.Length - 1)))
    End Function

#End Region

#Region "Parse functions"
    ''' <summary>
    ''' Strips spaces, the euro and dollar signs, "EUR", "USD" and "%", so "50%" becomes 50, not
    ''' 0.5. It then rewrites the decimal separator for the current culture and parses with CDbl.
    ''' Text that can't be parsed gives 0 instead of an exception. For example "€ 1.5" under a
    ''' German culture becomes "1,5" and then 1.5.
    ''' </summary>
    Public Shared Function StringToDouble(ByVal inStr As String) As Double
        Dim doubleNum As Double = CDbl(0)

        inStr = Replace(inStr, " ", "")
        inStr = Replace(inStr, "€", "")
        inStr = Replace(inStr, "$", "")
        inStr = Replace(inStr, "EUR", "")
        inStr = Replace(inStr, "USD", "")
        inStr = Replace(inStr, "%", "")

        ' Only German and French (dot to comma) and English (comma to dot) are rewritten; other
        ' cultures parse the text as stripped.
        Select Case CultureInfo.CurrentCulture.ThreeLetterISOLanguageName
            Case "deu", "fra"
                inStr = Replace(inStr, ".", ",")
            Case "eng"
                inStr = Replace(inStr, ",", ".")
        End Select

        Try

            doubleNum = CDbl(inStr)

        Catch

        End Try

        Return doubleNum
    End Function
    ''' <summary>
    ''' Reads day, month and year in that order whatever the culture. Any time part after the first
    ''' space is dropped, and "/" and "-" are treated like ".". A year of up to two digits has 2000
    ''' added. Missing pieces, non-numbers or an impossible date are caught and give the 1899
    ''' sentinel.
    ''' </summary>
    Public Shared Function StringToDate(ByVal inString As String) As Date
        Dim outDate As Date = #12/31/1899#
        Try
            inString = inString.Trim
            ' Done after Trim, so a leading space can't cut the string to nothing; only the part
            ' before the first inner space remains.
            If inString.IndexOf(" ") > 0 Then
                inString = inString.Substring(0, inString.IndexOf(" "))
            End If

            inString = inString.Replace("/", ".")
            inString = inString.Replace("-", ".")

            Dim dateChunks() As String = inString.Split(".")

            Dim day As Integer = CInt(dateChunks(0))
            Dim month As Integer = CInt(dateChunks(1))
            Dim year As Integer = CInt(dateChunks(2))
            If year.ToString.Length <= 2 Then year = year + 2000

            outDate = New Date(year, month, day)
        Catch ex As Exception
        End Try
        Return outDate
    End Function
    Public Shared Function StringToDate(ByVal inString As String, ByVal parseFormat As String) As Date
        Dim outDate As Date = #12/31/1899#
        Try
            ' A Nothing provider makes ParseExact use the current culture. Input that doesn't
            ' match parseFormat gives the 1899 sentinel.
            outDate = DateTime.ParseExact(inString, parseFormat, Nothing)
        Catch ex As Exception
        End Try
        Return outDate
    End Function

#End Region

#Region "Base64 functions"
    ''' <summary>
    ''' Empty or Nothing input gives "". The default Unicode coding encodes UTF-16 little-endian, so
    ''' "A" becomes bytes 41 00 and then "QQA="; with UTF8 the same input gives "QQ==". Decoding
    ''' must use the same coding value.
    ''' </summary>
    Public Shared Function Base64Encode(ByVal inStr As String, _
                                        Optional ByVal coding As Base64Coding = Base64Coding.Unicode) As String
        Dim outStr As String = ""
        If inStr > "" Then
            Dim bytes As Byte() = Nothing
            Select Case coding
                Case Base64Coding.ANSI
                    bytes = System.Text.Encoding.Default.GetBytes(inStr)
                Case Base64Coding.ASCII
                    bytes = System.Text.Encoding.ASCII.GetBytes(inStr)
                Case Base64Coding.Unicode
                    bytes = System.Text.Encoding.Unicode.GetBytes(inStr)
                Case Base64Coding.UTF7
                    bytes = System.Text.Encoding.UTF7.GetBytes(inStr)
                Case Base64Coding.UTF8
                    bytes = System.Text.Encoding.UTF8.GetBytes(inStr)
                Case Base64Coding.UTF32
                    bytes = System.Text.Encoding.UTF32.GetBytes(inStr)
                Case Base64Coding.BigEndianUnicode
                    bytes = System.Text.Encoding.BigEndianUnicode.GetBytes(inStr)
            End Select
            If Not bytes Is Nothing Then
                outStr = Convert.ToBase64String(bytes)
            End If
        End If
        Return outStr
    End Function
    ''' <summary>
    ''' Empty input gives "". If the text isn't valid Base64 and coding is Unicode, one "=" is
    ''' appended and decoding is tried again; for example "QQA" fails, "QQA=" decodes to "A". If
    ''' that retry fails, "" is returned. With any other coding a decode failure leaves the bytes
    ''' Nothing, and the marker text "BASE64_DECODE_ERROR" is returned, as it is for zero decoded
    ''' bytes.
    ''' </summary>
    Public Shared Function Base64Decode(ByVal inStr As String, _
                                        Optional ByVal coding As Base64Coding = Base64Coding.Unicode) As String
        Dim outStr As String = ""
        If inStr > "" Then
            Dim base64DecodedBytes As Byte() = Nothing
            Try
                base64DecodedBytes = Convert.FromBase64String(inStr)
            Catch ex As Exception
                If coding = Base64Coding.Unicode Then
                    inStr = inStr & "="
                    Try
                        base64DecodedBytes = Convert.FromBase64String(inStr)
                    Catch exNew As Exception
                        Return ""
                    End Try
                End If


            End Try
            If base64DecodedBytes Is Nothing OrElse base64DecodedBytes.Length = 0 Then
                outStr = "BASE64_DECODE_ERROR"
            Else
                Select Case coding
                    Case Base64Coding.ANSI
                        outStr = System.Text.Encoding.Default.GetString(base64DecodedBytes)
                    Case Base64Coding.ASCII
                        outStr = System.Text.Encoding.ASCII.GetString(base64DecodedBytes)
                    Case Base64Coding.Unicode
                        outStr = System.Text.Encoding.Unicode.GetString(base64DecodedBytes)
                    Case Base64Coding.UTF7
                        outStr = System.Text.Encoding.UTF7.GetString(base64DecodedBytes)
                    Case Base64Coding.UTF8
                        outStr = System.Text.Encoding.UTF8.GetString(base64DecodedBytes)
                    Case Base64Coding.UTF32
                        outStr = System.Text.Encoding.UTF32.GetString(base64DecodedBytes)
                    Case Base64Coding.BigEndianUnicode
                        outStr = System.Text.Encoding.BigEndianUnicode.GetString(base64DecodedBytes)
                End Select
            End If

        End If
        Return outStr
    End Function

#End Region

#Region "SetSelectedItem function"
    ''' <summary>
    ''' Only DropDownList and RadioButtonList are handled; any other control, or a value that
    ''' matches no item, leaves the control unchanged. Only the matching item's Selected is set;
    ''' other items keep their current state.
    ''' </summary>
    Public Shared Sub SetSelectedItemList(ByRef listObject As WebControls.WebControl, _
                                           ByVal value As String)
        Dim item As WebControls.ListItem = Nothing
        If TypeOf listObject Is WebControls.DropDownList Then
            item = CType(listObject, WebControls.DropDownList).Items.FindByValue(value)
        ElseIf TypeOf listObject Is WebControls.RadioButtonList Then
            item = CType(listObject, WebControls.RadioButtonList).Items.FindByValue(value)
        End If
        If Not item Is Nothing Then
            item.Selected = True
        End If

    End Sub
#End Region

#Region "Format name functions"
    ''' <summary>
    ''' The language code is lowercased, so "DEU" and "deu" both give German; any code other than
    ''' deu or fra gives English. A gender not matched below gives "". The combined form includes
    ''' the periods, as in "Mr./Mrs.".
    ''' </summary>
    Public Shared Function GetSalutation(ByVal language As String, ByVal gender As Enums.GenderType) As String
        Dim maleSalute As String = "Mr."
        Dim femaleSalute As String = "Mrs."
        Dim maleFemaleSalute As String = "Mr./Mrs."

        Select Case language.ToLower
            Case "deu"
                maleSalute = "Herr"
                femaleSalute = "Frau"
                maleFemaleSalute = "Herr/Frau"
            Case "fra"
                maleSalute = "M."
                femaleSalute = "Mme."
                maleFemaleSalute = "M./Mme."
        End Select

        Dim salute As String = ""
        Select Case gender
            Case Is = Enums.GenderType.Male
                salute = maleSalute
            Case Is = Enums.GenderType.Female
                salute = femaleSalute
            Case Is = Enums.GenderType.NotSet
                salute = maleFemaleSalute
        End Select

        Return salute
    End Function
    ''' <summary>
    ''' Same choices as the string overload, but the combined forms have no periods ("Mr/Mrs",
    ''' "M/Mme"), so the two overloads return different text for NotSet.
    ''' </summary>
    Public Shared Function GetSalutation(ByVal lang As Enums.Language, ByVal gender As Enums.GenderType) As String
        Dim maleFemaleSalute As String = "Mr/Mrs"
        Dim maleSalute As String = "Mr."
        Dim femaleSalute As String = "Mrs."

        Select Case lang
            Case Is = Enums.Language.deu
                maleFemaleSalute = "Herr/Frau"
                maleSalute = "Herr"
                femaleSalute = "Frau"

            Case Is = Enums.Language.fra
                maleFemaleSalute = "M/Mme"
                maleSalute = "M."
                femaleSalute = "Mme."
        End Select
        Dim salute As String = ""
        Select Case gender
            Case Is = Enums.GenderType.NotSet
                salute = maleFemaleSalute
            Case Is = Enums.GenderType.Male
                salute = maleSalute
            Case Is = Enums.GenderType.Female
                salute = femaleSalute
        End Select
        Return salute
    End Function

    ''' <summary>
    ''' FL puts the last name first, as in "Doe Jo". GFL adds the salutation from the string-based
    ''' GetSalutation in front of that. _fL gives the first initial, a period, then the last name,
    ''' so a first name starting with J and last name Doe give "J. Doe". An empty first name still
    ''' leaves the ". " prefix. Any other format gives "".
    ''' </summary>
    Public Shared Function GetNameString(ByVal language As String, _
                                         ByVal gender As Enums.GenderType, _
                                         ByVal firstname As String, _
                                         ByVal lastname As String, _
                                         ByVal nameFormat As Enums.NameFormatType) As String
        Dim outStr As String = ""
        Dim salute As String = ""

        Select Case nameFormat
            Case Is = Enums.NameFormatType.FL
                outStr = String.Format("{0} {1}", lastname, firstname)
            Case Is = Enums.NameFormatType.GFL
                salute = GetSalutation(language, gender)
                outStr = String.Format("{0} {1} {2}", salute, lastname, firstname)
            Case Is = Enums.NameFormatType._fL
                If firstname > "" Then
                    firstname = firstname.Substring(0, 1)
                End If
                outStr = String.Format("{1}. {0}", lastname, firstname)
        End Select

        Return outStr
    End Function

#End Region

#Region "Agent rights functions"
    ''' <summary>
    ''' Access is granted when the agent is a super admin or agentRights contains rightIndex, and
    ''' moreCondition must also be True. For example, a non-admin with rights 3 and 5 asking for 5
    ''' with moreCondition False is denied. When denied, the current page's top-level controls are
    ''' hidden, and a script built from alertText is written to the response if alertText is not
    ''' empty.
    ''' </summary>
    Public Shared Function AgentHasRight(ByVal agentIsSuperAdmin As Boolean, _
                                         ByVal agentRights As ArrayList, _
                                         ByVal alertText As String, _
                                         ByVal rightIndex As Integer, _
                                         Optional ByVal moreCondition As Boolean = True) As Boolean
        Dim hasRight As Boolean = False
        hasRight = agentIsSuperAdmin
        ' Contains compares with Equals, so the list must hold boxed Integer values; a Long or
        ' Short with the same number does not match.
        hasRight = hasRight Or agentRights.Contains(rightIndex)
        hasRight = hasRight And moreCondition
        If Not hasRight Then
            ' HttpContext.Current.Handler must be a Page for this implicit conversion to succeed.
            Dim mypage As Page = HttpContext.Current.Handler
            For Each ctrl As UI.Control In mypage.Controls
                ' Hiding a top-level control also hides everything inside it, so the page renders
                ' none of its controls.
                ctrl.Visible = False
            Next
            If alertText > "" Then
                mypage.Response.Write(Scripts.SetScriptTag(alertText))
            End If
        End If
        Return hasRight
    End Function

#End Region

#Region "Captcha Functions"
    ''' <summary>
    ''' Fills the canvas with the background color, then draws each character of the lowercased code
    ''' with a random color whose alpha is 81 to 100. The image is written as JPEG into the current
    ''' response after clearing it. Each character moves 7 to 14 pixels right of the last one,
    ''' starting from -10, so the first lands between -3 and 4. Its y offset is -1 to 4.
    ''' </summary>
    Public Shared Sub Captcha(ByVal code As String, ByVal CanvasWidth As Integer, ByVal CanvasHeight As Integer, ByVal FontSize As Integer, ByVal CanvasBgColor As Color)

        Dim captchaImage As New Bitmap(CanvasWidth, CanvasHeight, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        Dim captchaGraphics As Graphics = Graphics.FromImage(captchaImage)
        Dim captchaFont As New Font("Arial", FontSize, FontStyle.Bold, GraphicsUnit.Pixel)

        captchaGraphics.FillRectangle(New SolidBrush(CanvasBgColor), 0, 0, CanvasWidth, CanvasHeight)
        captchaGraphics.DrawImage(captchaImage, 0, 0, CanvasWidth, CanvasHeight)

        If code > "" Then
            Dim xPos As Integer = -10
            Dim posY As Integer
            code = code.ToLower

            For Each ch As Char In code.ToCharArray
                Dim brush As New SolidBrush(color.FromArgb(Common.RandomiseInteger(80, 20), Common.RandomiseColor()))
                xPos = Common.RandomiseInteger(xPos + 6, 8)
                posY = Common.RandomiseInteger(-2, 6)
                captchaGraphics.DrawString(ch, captchaFont, brush, xPos, posY)
            Next

        End If

        Dim response As HttpResponse = HttpContext.Current.Response
        response.Clear()
        response.ContentType = "image/jpeg"

        captchaImage.Save(response.OutputStream, System.Drawing.Imaging.ImageFormat.Jpeg)
        captchaImage.Dispose()

    End Sub
    ''' <summary>
    ''' Passes height + 20 to Captcha2, so the image is 20 pixels taller than asked; the
    ''' color-taking overloads pass height unchanged.
    ''' </summary>
    Public Shared Sub Captcha(ByVal code As String, ByVal width As Integer, ByVal height As Integer, ByVal fontSize As Single)
        Dim fontFamily As String = "Arial"
        Dim captcha2 As New Captcha2(code, width, height + 20, fontFamily, fontSize)
        Dim response As HttpResponse = HttpContext.Current.Response
        response.Clear()
        response.ContentType = "image/jpeg"
        captcha2.Image.Save(response.OutputStream, System.Drawing.Imaging.ImageFormat.Jpeg)
        captcha2.Dispose()
    End Sub

    ''' <summary>
    ''' ColorTranslator.FromHtml converts each color text, and it throws on text it can't parse
    ''' before anything is written to the response.
    ''' </summary>
    Public Shared Sub Captcha(ByVal code As String, ByVal width As Integer, ByVal height As Integer, ByVal fontSize As Single, ByVal bgColor As String, ByVal bgNoiseColor As String, ByVal textColor As String, ByVal textNoiseColor As String)
        Captcha(code, width, height, fontSize, ColorTranslator.FromHtml(bgColor), ColorTranslator.FromHtml(bgNoiseColor), ColorTranslator.FromHtml(textColor), ColorTranslator.FromHtml(textNoiseColor))
    End Sub
    ''' <summary>
    ''' Builds the image with Captcha2 and the given colors, replaces the response content with it
    ''' as JPEG, then disposes the Captcha2.
    ''' </summary>
    Public Shared Sub Captcha(ByVal code As String, ByVal width As Integer, ByVal height As Integer, ByVal fontSize As Single, ByVal bgColor As Color, ByVal bgNoiseColor As Color, ByVal textColor As Color, ByVal textNoiseColor As Color)
        Dim fontFamily As String = "Arial"
        Dim captcha2 As New Captcha2(code, width, height, fontFamily, fontSize, bgColor, bgNoiseColor, textColor, textNoiseColor)
        Dim response As HttpResponse = HttpContext.Current.Response
        response.Clear()
        response.ContentType = "image/jpeg"
        captcha2.Image.Save(response.OutputStream, System.Drawing.Imaging.ImageFormat.Jpeg)
        captcha2.Dispose()
    End Sub

#End Region

#Region "Format Date"
    Public Shared Function FormatDate(ByVal inDate As Date, ByVal appendTime As Boolean) As String
        ' Fixes the language to "deu", which gives de-DE formatting.
        Return Common.FormatDate(inDate, "deu", appendTime)
    End Function

    ''' <summary>
    ''' An unset Date (Date.MinValue) gives "" and any date in 1899 gives "---", matching the
    ''' sentinel used elsewhere. The other language codes map to cultures; any unknown code gives
    ''' en-US.
    ''' </summary>
    Public Shared Function FormatDate(ByVal inDate As Date, ByVal language As String, ByVal appendTime As Boolean) As String
        Dim outStr As String = ""
        If inDate = Nothing OrElse IsDBNull(inDate) Then
            outStr = ""
        ElseIf inDate.Year = 1899 Then
            outStr = "---"
        Else
            Dim cultInfo As String = "en-US"
            Select Case language
                Case Is = "deu"
                    cultInfo = "de-DE"
                Case Is = "fra"
                    cultInfo = "fr-FR"
                Case Is = "ita"
                    cultInfo = "it-IT"
            End Select

            ' An empty format string means the general format, which is the short date, a space,
            ' then the long time.
            outStr = inDate.ToString("", New CultureInfo(cultInfo))
            ' Without time, only the text before the first space is kept, which is the short date
            ' in these cultures.
            If Not appendTime Then outStr = Split(outStr, " ")(0)
        End If
        Return outStr
    End Function

    Public Shared Function FormatDate(ByVal inDate As Date, ByVal languageCode As Enums.Language, ByVal appendTime As Boolean) As String
        Dim outStr As String = ""

        If inDate = Nothing OrElse IsDBNull(inDate) Then
            outStr = ""
        ElseIf inDate.Year = 1899 Then
            outStr = "---"
        Else
            ' The enum's numeric value goes to the CultureInfo(Integer) constructor, so each
            ' Enums.Language value must be a valid culture identifier, or the constructor throws.
            outStr = inDate.ToString("", New CultureInfo(languageCode))
            ' "d" is the culture's short date pattern, so no time is shown.
            If Not appendTime Then outStr = inDate.ToString("d", New CultureInfo(languageCode))
        End If
        Return outStr
    End Function
#End Region

#Region "Server info functions"
    ''' <summary>
    ''' Queries the WMI Win32_Processor class and collects each distinct ProcessorId string,
    ''' skipping values that read as numeric zero. A processor whose read throws is skipped by the
    ''' empty Catch. Each ManagementObject is disposed after it is read.
    ''' </summary>
    Public Shared Function GetCPUID() As ArrayList
        Dim cls As New ManagementClass("Win32_Processor")
        Dim res As New ArrayList
        For Each mo As ManagementObject In cls.GetInstances
            Try
                Dim proccesorId As String = CStr(mo("ProcessorId"))
                If Not IsNumeric(proccesorId) OrElse CDbl(proccesorId) <> 0 Then
                    If Not res.Contains(proccesorId) Then
                        res.Add(proccesorId)
                    End If
                End If
            Catch
            End Try
            mo.Dispose()
        Next
        cls.Dispose()
        cls = Nothing
        Return res
    End Function
    ''' <summary>
    ''' Builds one "Name: &lt;b&gt;value&lt;/b&gt;" HTML line per processor and listed property,
    ''' skipping values that read as numeric zero. A property missing from the instance, or one
    ''' whose value CStr can't convert (such as an array), throws and is skipped. Values from all
    ''' processors go into one list in order.
    ''' </summary>
    Public Shared Function GetCPUInfo() As ArrayList
        Dim props() As String = {
            "AddressWidth", "Architecture", "Availability", "Caption", "ConfigManagerErrorCode", _
            "ConfigManagerUserConfig", "CpuStatus", "CreationClassName", "CurrentClockSpeed", "CurrentVoltage", _
            "DataWidth", "Description", "DeviceID", "ErrorCleared", "ErrorDescription", _
            "ExtClock", "Family", "InstallDate", "L2CacheSize", "L2CacheSpeed", _
            "L3CacheSize", "L3CacheSpeed", "LastErrorCode", "Level", "LoadPercentage", _
            "Manufacturer", "MaxClockSpeed", "Name", "NumberOfCores", "NumberOfLogicalProcessors", _
            "OtherFamilyDescription", "PNPDeviceID", "PowerManagementCapabilities", "PowerManagementSupported", "ProcessorId", _
            "ProcessorType", "Revision", "Role", "SocketDesignation", "Status", _
            "StatusInfo", "Stepping", "SystemCreationClassName", "SystemName", "UniqueId", _
            "UpgradeMethod", "Version", "VoltageCaps"}
        Dim res As New ArrayList
        Dim cls As New ManagementClass("Win32_Processor")
        For Each mo As ManagementObject In cls.GetInstances
            For Each prop In props
                Try
                    Dim vleStr As String = CStr(mo(prop))
                    If Not IsNumeric(vleStr) OrElse CDbl(vleStr) <> 0 Then
                        res.Add(String.Format("{0}: <b>{1}</b>", prop, vleStr))
                    End If
                Catch
                End Try
            Next
            mo.Dispose()
        Next
        cls.Dispose()
        cls = Nothing
        Return res
    End Function
#End Region

#Region "Enum class"
    Public Shared Function EnumGetName(ByVal enumType As type, ByVal value As Object) As String
        ' Returns Nothing when value matches no named member of enumType.
        Return System.Enum.GetName(enumType, value)
    End Function
#End Region

#Region "Browser Check function"
    ''' <summary>
    ''' Reads the browser name and major version from the request's capabilities. Internet Explorer
    ''' below 7, Firefox below 2, Opera below 9 and the "applemac-safari" browser below 5 get an
    ''' upgrade warning, and any other browser gets a not-supported message. When a message exists
    ''' it is registered as a JavaScript alert and False is returned.
    ''' </summary>
    Public Shared Function IsSupportedBrowser() As Boolean
        Dim bc As HttpBrowserCapabilities = HttpContext.Current.Request.Browser
        Dim browser As String = bc.Browser.ToLower
        Dim majorVersion As String = bc.MajorVersion

        Dim version As Double = 0
        Try
            ' StringToDouble uses the current culture's decimal rules; text it can't parse gives
            ' version 0, which counts as too old.
            version = StringToDouble(majorVersion)
        Catch
        End Try

        Dim msg As String = ""
        If browser = "ie" Then
            If version < 7 Then
                msg = "You are using an older verison of Microsoft Internet Explorer,"
                ' "\n" is two literal characters in VB; inside the alert('...') literal JavaScript
                ' reads them as a line break, and "\t" as a tab.
                msg = msg & "\nsome contents could not be displayed correctly."
                msg = msg & "\nTo avoid compatibility problems please use IE7 or above."
            End If
        ElseIf browser = "firefox" Then
            If version < 2 Then
                msg = "You are using an older verison of Firefox,"
                msg = msg & "\nsome contents could not be displayed correctly."
                msg = msg & "\nTo avoid compatibility problems please use Firefox 2 or above."
            End If
        ElseIf browser = "opera" Then
            If version < 9 Then
                msg = "You are using an older verison of Opera,"
                msg = msg & "\nsome contents could not be displayed correctly."
                msg = msg & "\nTo avoid compatibility problems please use Opera 9 or above."
            End If
        ElseIf browser = "applemac-safari" Then
            If version < 5 Then
                msg = "You are using an older verison of Safari,"
                msg = msg & "\nsome contents could not be displayed correctly."
                msg = msg & "\nTo avoid compatibility problems please use Safari 5 or above."
            End If
        Else
            msg = "You are using a not supported browser!"
            msg = msg & "\nTo avoid compatibility problems please use one of following browsers:"
            msg = msg & "\n\t- Microsoft Internet Explorer 7 or later version"
            msg = msg & "\n\t- Firefox 2 or later version"
            msg = msg & "\n\t- Opera 9 or later version"
            msg = msg & "\n\t- Safari 5 or later version"
        End If

        If msg > "" Then
            Scripts.RegisterBlockHeader(String.Format("alert('{0}')", msg), "")
            Return False
        Else
            Return True
        End If

    End Function
#End Region

#Region "GetBaseURL function"
    ''' <summary>
    ''' Url.Authority already carries the host and any non-default port; portString is added after
    ''' it only when appendPortManually is True and port is above 0. Trimming "/" from
    ''' ApplicationPath makes a site-root application give an empty path, so only one slash comes
    ''' before appendString.
    ''' </summary>
    Public Shared Function GetBaseURL(ByVal appendPortManually As Boolean, ByVal port As Integer, ByVal appendString As String) As String
        Dim req As HttpRequest = HttpContext.Current.Request

        ' IIf evaluates both branches before choosing; here neither has side effects.
        Dim portString As String = IIf(appendPortManually And port > 0, ":" & port, "")

        Return String.Format("{0}://{1}{2}{3}/{4}", req.Url.Scheme, req.Url.Authority, portString, req.ApplicationPath.TrimEnd("/"c), appendString)
    End Function
    Public Shared Function GetBaseURL(ByVal appendString As String) As String
        Dim req As HttpRequest = HttpContext.Current.Request

        ' Same as the other overload without the manual port.
        Return String.Format("{0}://{1}{2}/{3}", req.Url.Scheme, req.Url.Authority, req.ApplicationPath.TrimEnd("/"c), appendString)
    End Function
#End Region

#Region "Get filesize functions"
    ''' <summary>
    ''' Divides by 1024 until the value is below 1024, rounding to two decimals at each step.
    ''' Rounding at every step can push a value up to the next unit: 1048575 bytes gives 1023.999…,
    ''' which rounds to 1024, so the loop runs again and the result is "1 MB". String.Format uses
    ''' the current culture's decimal separator.
    ''' </summary>
    Public Shared Function GetFileSize(ByVal fileSize As Double, ByVal noWrap As Boolean) As String
        Dim iteration As Double = fileSize
        Dim scaleList As String() = {"{0} bytes", "{0} KB", "{0} MB", "{0} GB", "{0} TB", "{0} PB", "{0} EB", "{0} ZB", "{0} YB"}
        Dim i As Int32 = 0
        Do Until scaleList.Length = i OrElse iteration < 1024
            iteration = Math.Round(100.0 * iteration / 1024.0) / 100
            i += 1
        Loop
        Dim res As String = String.Format(scaleList(i), iteration)
        ' With noWrap, the space becomes &nbsp; so HTML keeps the number and unit on one line.
        If noWrap Then res = Replace(res, " ", "&nbsp;")
        Return res
    End Function
    ''' <summary>
    ''' Returns the scaled size, its unit and the divider (1024 to the power of the steps taken)
    ''' through ByRef parameters. The loop goes on while the rounded quotient is at least 1, so
    ''' sizes above 512 bytes move up a unit. For example 600 bytes gives about 0.586, "KB" and
    ''' 1024, while 512 stays in bytes because Math.Round takes 0.5 to 0.
    ''' </summary>
    Public Shared Sub GetFileSize(ByVal inFileSize_Bytes As Double, ByRef outFileSize As Double, ByRef outUnit As String, ByRef outDevider As Long)
        Dim scaleList As String() = {"bytes", "KB", "MB", "GB", "TB", "PB", "EB", "ZB", "YB"}

        Dim i As Int32 = 0
        outDevider = 1

        Do While Math.Round(inFileSize_Bytes / 1024) >= 1
            inFileSize_Bytes = inFileSize_Bytes / 1024
            i += 1
        Loop

        outFileSize = inFileSize_Bytes
        outUnit = scaleList(i)
        ' The ^ operator gives a Double, which is converted implicitly to the Long outDevider.
        outDevider = 1024 ^ i
    End Sub
#End Region

#Region "Get Assembly version"
    ''' <summary>
    ''' Reads version and date details of the assembly named App_Code once, in the constructor. The
    ''' fields are plain public values and do not change after construction.
    ''' </summary>
    Public Class AssemblyVersion
        Public Major As Integer
        Public Minor As Integer
        Public Build As Integer
        Public Revision As Integer
        ''' <summary>
        ''' The brackets let a keyword serve as the field name; it holds Version.ToString in the
        ''' form Major.Minor.Build.Revision.
        ''' </summary>
        Public [String] As String
        Public AssemblyDate As Date

        Public Sub New()
            ' Assembly.Load by simple name throws when no assembly called App_Code can be found.
            Dim myAssembly As System.Reflection.Assembly = Reflection.Assembly.Load("App_Code")
            Dim assemblyVersion As Version = myAssembly.GetName.Version

            Me.Major = assemblyVersion.Major
            Me.Minor = assemblyVersion.Minor
            Me.Build = assemblyVersion.Build
            Me.Revision = assemblyVersion.Revision
            Me.String = assemblyVersion.ToString

            Dim fi As New System.IO.FileInfo(myAssembly.Location)
            ' The file's creation time on disk is used as the assembly date, so copying or
            ' redeploying the file changes it.
            Me.AssemblyDate = fi.CreationTime
        End Sub

    End Class

#End Region

End Class
