''' <summary>
''' Turns dates, numbers, currency amounts and 32-digit GUID strings into display text. Several
''' methods target HTML, where noWrap swaps spaces for &amp;nbsp; so the value stays on one line.
''' The methods are independent shared helpers with no shared state.
''' </summary>
Public Class Formatting
    ''' <summary>
    ''' Format a date using the culture of the given language
    ''' </summary>
    ''' <param name="inDate"></param>
    ''' <param name="langCode"></param>
    ''' <returns></returns>
    Public Shared Function FormatDate(ByVal inDate As DateTime, ByVal langCode As LanguageCodes, ByVal appendHours As Boolean, ByVal appendMinutes As Boolean, ByVal appendSeconds As Boolean, noWrap As Boolean) As String
        Dim outFormatedDate As String
        ' MinValue yields an empty string, and a year of 1899 yields a dash placeholder; both skip
        ' culture formatting.
        If (inDate = DateTime.MinValue OrElse IsDBNull(inDate)) Then
            outFormatedDate = ""
        Else
            If inDate.Year = 1899 Then
                outFormatedDate = "---"
            Else
                ' langCode is converted to an integer and used as the culture identifier.
                Dim culture As New System.Globalization.CultureInfo(CInt(langCode))

                ' The culture's short date and long time, the two halves of its general pattern.
                Dim datePart As String = inDate.ToString("d", culture)
                Dim timePart As String = inDate.ToString("T", culture)

                ' The long time is split on colons so hours, minutes and seconds can be appended
                ' separately, e.g. "14:05:09" gives 14, 05 and 09. Each piece is added only when
                ' every coarser one was, so seconds need all three flags.
                Dim arrHourParts As String() = Split(timePart, ":")

                outFormatedDate = datePart

                If (appendHours) Then
                    outFormatedDate = String.Format("{0} {1}", outFormatedDate, arrHourParts(0))
                    If (appendMinutes) Then
                        outFormatedDate = String.Format("{0}:{1}", outFormatedDate, arrHourParts(1))
                        If (appendSeconds) Then
                            outFormatedDate = String.Format("{0}:{1}", outFormatedDate, arrHourParts(2))
                        End If
                    End If
                End If
            End If

        End If
        If (noWrap) Then
            outFormatedDate = Replace(outFormatedDate, " ", "&nbsp;")
        End If
        Return outFormatedDate
    End Function

    Public Shared Function FormatDouble(ByVal inDouble As Double, Optional ByVal precision As Integer = 2) As String

        ' FormatNumber keeps a leading zero, uses no parentheses and no digit grouping. Dots then
        ' become commas so the split below sees one separator, e.g. 3.5 becomes "3,50".
        Dim strVal As String = FormatNumber(inDouble, precision, TriState.True, TriState.False, TriState.False)
        strVal = Replace(strVal, ".", ",")

        'elemina zerurile de la sfarsit
        Dim arrVal As String() = Split(strVal, ",")
        ' A fraction that parses to zero is dropped: "3,00" becomes "3", while "3,50" stays as it
        ' is.
        If (arrVal.Length > 1) Then
            If (CDbl(arrVal(1)) = 0) Then
                strVal = arrVal(0)
            End If
        End If

        Return strVal
    End Function

    Public Shared Function RoundDouble(ByVal inDouble As Double) As Double
        Return (Math.Round(inDouble, 2))
    End Function

    Public Shared Function DoubleToCurrency(ByVal inDouble As Double, Optional ByVal noWrap As Boolean = False) As String
        ' "c" uses the current culture's currency pattern.
        Dim outStr As String = inDouble.ToString("c")
        If (noWrap) Then
            outStr = Replace(outStr, " ", "&nbsp;")
        End If
        Return outStr
    End Function
    Public Shared Function DoubleToCurrency(ByVal inDouble As Double, ByVal appendSymbol As String, Optional ByVal noWrap As Boolean = False) As String
        Dim outStr As String = inDouble.ToString("c")
        ' When the formatted amount contains a space, everything from the first space on is
        ' replaced by appendSymbol, e.g. "12,50 XYZ" becomes "12,50 " followed by the symbol.
        ' Amounts without a space are returned unchanged.
        If (outStr > "") Then
            If outStr.IndexOf(" ") > -1 Then
                outStr = outStr.Substring(0, outStr.IndexOf(" "))
                outStr = outStr & " " & appendSymbol
            End If
        End If

        If (noWrap) Then
            outStr = Replace(outStr, " ", "&nbsp;")
        End If
        Return outStr
    End Function

    ''' <summary>
    ''' Transform a GUID (32 digits) value to a GUID with the RIGHT format to be used as a REGISTRY KEY
    ''' </summary>
    ''' <param name="inGUID">GUID string (without dashes "-" char) to be Transform</param>
    ''' <returns></returns>
    Public Shared Function GuidToRegitryGuid(ByVal inGUID As String, ByVal appendLeftBraket As Boolean) As String
        ' Input that is empty or not exactly 32 characters is returned unchanged.
        If (inGUID = "") Then
            Return inGUID
        ElseIf Not inGUID.Length = 32 Then
            Return inGUID
        Else
            'subgroups must have a length of: 8,4,4,4,12

            Dim g_0 As String = CStr(IIf(appendLeftBraket, "{", ""))
            ' Slices at offsets 0, 8, 12, 16 and 20.
            Dim g1 As String = inGUID.Substring(0, 8)
            Dim g2 As String = inGUID.Substring(8, 4)
            Dim g3 As String = inGUID.Substring(12, 4)
            Dim g4 As String = inGUID.Substring(16, 4)
            Dim g5 As String = inGUID.Substring(20, 12)

            ' The closing "}}" emits a literal brace, so the result always ends with "}", even
            ' when appendLeftBraket leaves out the opening one.
            Dim outGuid As String = String.Format("{0}{1}-{2}-{3}-{4}-{5}}}", g_0, g1, g2, g3, g4, g5)

            Return outGuid
        End If
    End Function

End Class
