' Static conversion helpers for millimetres to typographic units, dates to and from Unix
' timestamps and Julian day numbers, binary and hex strings to numbers, enums to tables, lists and
' extension arrays, language codes to Enums.Language, and exception chains to indented text.
' Bin2Dec and Hex2Dec first check their input with StringContainsValidChars and return -1 when a
' character is outside the allowed set. Both enum list builders drop a member named notset (in any
' case) unless addNotSet is true, and then show it with an empty name.
Imports System.Text

Public Class Converts

    Enum StringValidation
        Bin
        Dec
        Hex
    End Enum

    Public Shared Function MilimeterToDidot(ByVal size As Integer) As Integer
        ' Math.Round uses banker's rounding by default, so an exact .5 goes to the even neighbour.
        ' For example, 3 mm gives 8.0 and returns 8.
        Dim conversion As Double = size * 2.6666666666666665
        Return Math.Round(conversion, 0)
    End Function

    Public Shared Function MilimeterToPikaDot(ByVal size As Integer) As Integer
        Dim conversion As Double = size * 2.8490028490028494
        Return Math.Round(conversion, 0)
    End Function

    Public Shared Function MilimeterToInch(ByVal size As Integer) As Integer
        ' Integer input combined with rounding collapses small sizes. 12 mm gives 0.47 and returns
        ' 0, while 13 mm gives 0.51 and returns 1.
        Dim conversion As Double = size * 0.03937007874015748
        Return Math.Round(conversion, 0)
    End Function

    Public Shared Function DateToUnixTimestamp(ByVal inDate As Date) As Integer
        ' A fixed two-hour shift is subtracted before measuring from the epoch, and inDate's Kind
        ' is not looked at. TotalSeconds is rounded into an Integer, so results above 2147483647
        ' throw OverflowException.
        inDate = inDate.AddHours(-2)
        Dim origin As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, 0)
        Dim diff As TimeSpan = inDate - origin
        Dim unixTimestamp As Integer = diff.TotalSeconds
        Return unixTimestamp
    End Function

    Public Shared Function UnixTimeStamp2Date(ByVal timeStamp As Double) As DateTime
        Dim dtDateTime As DateTime = New DateTime(1970, 1, 1)
        ' The value is added as milliseconds since the epoch. The base has Kind Unspecified, which
        ' ToLocalTime treats as UTC, so the result is moved by the machine's offset.
        dtDateTime = dtDateTime.AddMilliseconds(timeStamp)
        Return dtDateTime.ToLocalTime()
    End Function

    Public Shared Function DateToJulian(ByVal inDate As Date) As Double
        ' Fraction of the day from hours, minutes and seconds, with milliseconds ignored. For
        ' example, 12:00:00 gives 43200 / 86400 = 0.5.
        Dim TimeDivision As Double = ((inDate.Hour * 60 * 60) + (inDate.Minute * 60) + inDate.Second) / 86400

        Dim A As Double
        Dim B As Double = inDate.Day + TimeDivision
        Dim M As Double = inDate.Month
        Dim Y As Double = inDate.Year

        ' January and February are counted as months 13 and 14 of the previous year, so any leap
        ' day falls at the end of the counted year.
        If (M < 3) Then
            M = M + 12
            Y = Y - 1
        End If

        ' For 1970-01-01 00:00: Y=1969, M=13, A=2-19+4=-13, floor(1461*6685/4)=2441696,
        ' floor(153*14/5)=428, B=1. The result is 2441696+428+1-13-1524.5=2440587.5. The century
        ' correction A is applied to every date.
        A = 2 - Math.Floor(Y / 100) + Math.Floor(Y / 400)
        Dim result As Double = Math.Floor(1461 * (Y + 4716) / 4) +
                    Math.Floor(153 * (M + 1) / 5) +
                    B + A - 1524.5
        Return result
    End Function

    Public Shared Function JulianToDate(ByVal inJulian As Double) As Date
        ' Zero is mapped to the same 1899-12-31 default that StringToDate uses, rather than
        ' converted.
        If inJulian = 0 Then
            Return #12/31/1899#
        End If
        Dim Z As Double = Math.Floor(inJulian + 0.5)
        Dim L As Double = Z + 68569
        Dim N As Double = Math.Floor(4 * L / 146097)
        Dim L2 As Double = L - Math.Floor((146097 * N + 3) / 4)
        Dim I As Double = Math.Floor(4000 * (L2 + 1) / 1461001)
        Dim L3 As Double = L2 - Math.Floor(1461 * I / 4) + 31
        Dim J As Double = Math.Floor(80 * L3 / 2447)
        Dim dayPart As Double = L3 - Math.Floor(2447 * J / 80)
        Dim K As Double = Math.Floor(J / 11)

        ' Tracing 2440587.5 gives Z=2440588, N=68, L2=25508, I=69, L3=337, J=11, dayPart=1, K=1.
        ' That yields month 1, year 1970 and intDay 1.0, so it reverses DateToJulian.
        Dim intMonth As Double = J + 2 - 12 * K
        Dim intYear As Double = 100 * (N - 49) + I + K
        Dim intDay As Double = dayPart + inJulian - Z + 0.5

        Dim remainder As Double = intDay - Math.Floor(intDay)
        intDay = intDay - remainder

        ' DateSerial builds the whole day, and adding the fraction back as days restores the time
        ' of day.
        Dim D1 As Date = DateSerial(intYear, intMonth, intDay)
        D1 = D1.AddDays(remainder)
        JulianToDate = D1
    End Function

    Public Shared Function StringContainsValidChars(ByVal inString As String, ByVal stringValidation As StringValidation) As Boolean
        Dim VChars As String = ""
        Select Case stringValidation
            Case StringValidation.Bin
                VChars = "01"
            Case StringValidation.Dec
                VChars = "0123456789"
            Case StringValidation.Hex
                VChars = "0123456789abcdefABCDEF"
        End Select

        Dim vArray As Char()
        Dim iArray As Char()

        vArray = VChars.ToCharArray()
        iArray = inString.ToCharArray()

        ' An empty string has no invalid character and returns True, so Bin2Dec("") returns 0. A
        ' null inString throws on ToCharArray.
        For i As Integer = 0 To iArray.Length - 1
            If Array.IndexOf(vArray, iArray(i)) < 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Shared Function Hex2Dec(ByVal hex As String) As Long
        If StringContainsValidChars(hex, StringValidation.Hex) Then
            ' Convert reads 16 digits as two's complement, so "FFFFFFFFFFFFFFFF" returns -1, the
            ' same value as the failure result. More than 16 digits throw OverflowException.
            Return Convert.ToInt64(hex, 16)
        Else
            Return -1
        End If
    End Function

    Public Shared Function Bin2Dec(ByVal bin As String) As Integer
        Dim binvalue As Integer

        If StringContainsValidChars(bin, StringValidation.Bin) Then
            For i As Integer = 0 To bin.Length - 1
                ' Shifts left and adds each digit. For example, "101" gives ((0*2+1)*2+0)*2+1 = 5.
                binvalue = (binvalue << 1) + Integer.Parse(bin.Substring(i, 1))
            Next
            Return binvalue
        Else
            Return -1
        End If
    End Function

    Public Shared Function Dec2Bin(ByVal dec As Integer) As String
        ' Negative input comes back as its 32-bit two's complement, so -1 gives thirty-two 1s.
        Return Convert.ToString(dec, 2)
    End Function

    Public Shared Function EnumToDataTable(inEnum As Object, addNotSet As Boolean) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add(New DataColumn("value", GetType(Integer)))
        dt.Columns.Add(New DataColumn("name", GetType(String)))
        ' inEnum must be an enum Type. GetValues orders values by unsigned magnitude, and
        ' Array.Sort re-sorts them by signed value so negatives come first.
        Dim values As Array = [Enum].GetValues(inEnum)
        Array.Sort(values)
        For Each i As Integer In values
            ' Aliases, meaning several names with one value, each appear in values. Every copy of
            ' such a value gets the one name GetName picks.
            Dim name As String = [Enum].GetName(inEnum, i)

            ' A notset member is kept only when addNotSet is true. Its name is then blanked, so a
            ' bound list shows it as an empty choice.
            If addNotSet Or name.ToLower <> "notset" Then
                Dim newRow As DataRow = dt.NewRow
                If name.ToLower = "notset" Then
                    name = ""
                End If
                newRow("value") = i
                newRow("name") = name
                dt.Rows.Add(newRow)
            End If
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Uses the same sorting, notset filtering and blanking as EnumToDataTable, but returns
    ''' Structures.Enumm entries instead of rows.
    ''' </summary>
    Public Shared Function EnumToGeneric(inEnum As Object, addNotSet As Boolean) As List(Of Structures.Enumm)
        Dim l As New List(Of Structures.Enumm)

        Dim values As Array = [Enum].GetValues(inEnum)
        Array.Sort(values)
        For Each i As Integer In values
            Dim name As String = [Enum].GetName(inEnum, i)
            If addNotSet Or name.ToLower <> "notset" Then
                If name.ToLower = "notset" Then
                    name = ""
                End If
                l.Add(New Structures.Enumm With {.Value = i, .Name = name})
            End If
        Next

        Return l
    End Function

    Public Shared Function EnumToFileExtensions(inEnum As Object) As String()
        Dim extensions As String() = [Enum].GetNames(inEnum)
        Dim exts(0 To extensions.Length - 1) As String
        For i As Integer = 0 To extensions.Length - 1
            ' Each member name gets a leading dot, in GetNames order, and keeps its declared case.
            exts(i) = $".{extensions(i)}"
        Next
        Return exts
    End Function

    Public Shared Function LanguageStringToCode(lang As String) As Enums.Language
        Dim code As Enums.Language = Enums.Language.eng
        ' Unknown codes, including an empty string, fall back to eng. A null lang throws on
        ' ToLower.
        Select Case lang.ToLower
            Case "de", "deu", "ger"
                code = Enums.Language.deu
            Case "fr", "fra"
                code = Enums.Language.fra
        End Select
        Return code
    End Function

    Public Class Exceptions

        Public Shared Function Exception2String(ex As Exception) As String
            Dim sb As New StringBuilder
            Dim tabCount As Integer = 0
            ' Walks the InnerException chain and indents each level one tab deeper. Every message
            ' line begins with a line break, so the output starts with one. For example, outer "A"
            ' with inner "B" gives newline, tab, A, then newline, two tabs, B.
            Do While Not ex Is Nothing
                Dim lines As String() = Split(ex.Message, Environment.NewLine)
                For Each l As String In lines
                    sb.AppendFormat("{0}{1}{2}{3}", Environment.NewLine, vbTab, New String(vbTab, tabCount), l)
                Next

                tabCount += 1
                ex = ex.InnerException
            Loop
            Return sb.ToString
        End Function

    End Class

End Class
