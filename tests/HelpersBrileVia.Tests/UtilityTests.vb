Imports System.Drawing
Imports System.Globalization
Imports System.Threading

Public Class UtilityTests
    <Fact>
    Public Sub J41_String_Checks()
        ' StringsEqual ignores case and treats Nothing like an empty string.
        Assert.True(Common.StringsEqual("Abc", "aBC"))
        Assert.True(Common.StringsEqual(Nothing, ""))
        Assert.False(Common.StringsEqual("a", ""))
        Assert.True(Common.StringsContains("Hello World", "WORLD"))
        ' An empty string contains nothing, not even a one-letter search.
        Assert.False(Common.StringsContains("", "a"))
        ' Both single and double quotes get a backslash in front.
        Assert.Equal("it\'s \""x\""", Common.JavascriptSkipStringCommas("it's ""x"""))
        Assert.True(Common.CheckInput("Abc123", Enums.CheckInputType.alphaNumeric))
        Assert.False(Common.CheckInput("abc!", Enums.CheckInputType.alphaNumeric))
        Assert.True(Common.IsAlphaNumeric("abc1"))
        Assert.False(Common.IsAlphaNumeric("a-b"))
        Assert.True(Common.IsNumber("123"))
        Assert.False(Common.IsNumber("1.5"))
        Assert.True(Common.IsHtmlColor("ff00aa"))
        Assert.False(Common.IsHtmlColor("zzzzzz"))
        Dim text As String = "a bad word and Bad"
        ' The list is split on "; ", and each listed word is replaced by one "#" per character.
        ' Matching is case-sensitive here, so "Bad" stays.
        Common.ReplaceBlackListWords(text, "bad; word")
        Assert.Equal("a ### #### and Bad", text)
    End Sub

    <Fact>
    Public Sub CheckInput_EveryType_Rules()
        ' Empty input passes the numeric check.
        Assert.True(Common.CheckInput("", Enums.CheckInputType.numeric))
        Assert.False(Common.CheckInput("12a", Enums.CheckInputType.numeric))
        Assert.True(Common.CheckInput("XYZ", Enums.CheckInputType.upperAlphaNumeric))
        Assert.False(Common.CheckInput("Xyz", Enums.CheckInputType.upperAlphaNumeric))
        Assert.False(Common.CheckInput("ABC", Enums.CheckInputType.lowerAlphaNumeric))
        ' The password rule allows symbols but not spaces.
        Assert.True(Common.CheckInput("Pa$$w0rd!", Enums.CheckInputType.password))
        Assert.False(Common.CheckInput("pass word", Enums.CheckInputType.password))
        Assert.True(Common.CheckInput("ab-12", Enums.CheckInputType.gcmClientST))
        ' "OEM-(12)" passes for licid while lower-case "xyz" fails.
        Assert.True(Common.CheckInput("OEM-(12)", Enums.CheckInputType.licid))
        Assert.False(Common.CheckInput("xyz", Enums.CheckInputType.licid))
        Assert.True(Common.CheckInput("Ab.1-2", Enums.CheckInputType.e5PurchaseId))
    End Sub

    <Fact>
    Public Sub CheckInput_Email_And_Phone_Rules()
        ' An e-mail address needs "@" and a dot in the domain part, and non-ASCII letters are
        ' rejected.
        Assert.True(Common.CheckInput("john.doe@example.com", Enums.CheckInputType.email))
        Assert.False(Common.CheckInput("johndoe@example", Enums.CheckInputType.email))
        Assert.False(Common.CheckInput("john.doe.example.com", Enums.CheckInputType.email))
        Assert.False(Common.CheckInput("jöhn@example.com", Enums.CheckInputType.email))

        ' A phone number may start with "+" and may hold spaces, balanced parentheses, "-" and
        ' "/". A "+" anywhere but the start, a leading "-", an unbalanced parenthesis or any
        ' letter makes it fail.
        Assert.True(Common.CheckInput("+49 (0)30 123-45/6", Enums.CheckInputType.phone))
        Assert.False(Common.CheckInput("49+30", Enums.CheckInputType.phone))
        Assert.False(Common.CheckInput("-4930", Enums.CheckInputType.phone))
        Assert.False(Common.CheckInput("(030 123", Enums.CheckInputType.phone))
        Assert.False(Common.CheckInput("030) 123", Enums.CheckInputType.phone))
        Assert.False(Common.CheckInput("030 abc", Enums.CheckInputType.phone))
    End Sub

    <Fact>
    Public Sub J42_Random_Values()
        ' Every RamdomType value must honour the requested length.
        For Each t As Enums.RamdomType In [Enum].GetValues(GetType(Enums.RamdomType))
            Assert.Equal(40, Common.GetRandomString(40, t).Length)
        Next
        Assert.Matches("^[0-9]+$", Common.GetRandomString(50, Enums.RamdomType.Numeric))
        ' UpperAlpha is expected to produce only the letters A to F.
        Assert.Matches("^[A-F]+$", Common.GetRandomString(50, Enums.RamdomType.UpperAlpha))
        Assert.Matches("^[0-9a-f]+$", Common.GetRandomString(50, Enums.RamdomType.LowerHexadecimal))
        For i As Integer = 1 To 50
            ' Both bounds are inclusive: the draws may be 1 through 6.
            Dim n As Integer = Common.GetRandomNumber(1, 6)
            Assert.InRange(n, 1, 6)
        Next
        Dim d As Date = Common.GetRandomDate(#1/1/2020#, #1/1/2021#)
        Assert.InRange(d, #1/1/2020#, #1/1/2021#)
        ' NewGUID(12) gives 12 lower-case hex characters with no dashes. The registry form is a
        ' 36-character dashed GUID in braces.
        Assert.Matches("^[0-9a-f]{12}$", Common.NewGUID(12))
        Assert.Matches("^\{[0-9a-f-]{36}\}$", Common.NewGUID_Registry())
    End Sub

    <Fact>
    Public Sub J43_Parsing()
        ' StringToDouble depends on the thread culture, so the culture is saved here and restored
        ' in Finally.
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            ' Under en-US a comma is still read as the decimal separator and the trailing currency
            ' text is dropped. Unparseable input gives 0.
            Assert.Equal(3.5, Common.StringToDouble("3,5 EUR"))
            Assert.Equal(0.0, Common.StringToDouble("abc"))
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            Assert.Equal(3.5, Common.StringToDouble("3.5 €"))
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
        ' StringToDate reads dotted and slashed dates day-first and ignores the time. Failure
        ' gives the sentinel date that all of these helpers use for "no date".
        Assert.Equal(#3/4/2021#, Common.StringToDate("04.03.21 10:00"))
        Assert.Equal(#3/4/2021#, Common.StringToDate("4/3/2021"))
        Assert.Equal(#12/31/1899#, Common.StringToDate("not a date"))
        ' With an explicit format, only that pattern is accepted, and a mismatch gives the
        ' sentinel.
        Assert.Equal(#3/4/2021#, Common.StringToDate("2021-03-04", "yyyy-MM-dd"))
        Assert.Equal(#12/31/1899#, Common.StringToDate("x", "yyyy-MM-dd"))
        ' Converts.Date.StringToDate drops the milliseconds, reads slashes day-first, and turns
        ' Nothing into the sentinel.
        Assert.Equal(New Date(2021, 3, 4, 8, 30, 15), Converts.Date.StringToDate("2021-03-04T08:30:15.250"))
        Assert.Equal(New Date(2021, 3, 4), Converts.Date.StringToDate("04/03/2021"))
        Assert.Equal(#12/31/1899#, Converts.Date.StringToDate(Nothing))
    End Sub

    <Fact>
    Public Sub J44_Base64_EveryCoding_And_Outcomes()
        ' Each Base64Coding value must round-trip a plain ASCII word.
        For Each coding As Common.Base64Coding In [Enum].GetValues(GetType(Common.Base64Coding))
            Assert.Equal("Hello", Common.Base64Decode(Common.Base64Encode("Hello", coding), coding))
        Next
        Assert.Equal("", Common.Base64Encode(""))
        ' Unicode retries once with a "=" appended.
        Dim encoded As String = Common.Base64Encode("ab", Common.Base64Coding.Unicode)
        Assert.Equal("YQBiAA==", encoded)
        ' Unicode tolerates the missing padding, and undecodable input gives "". UTF8 returns the
        ' BASE64_DECODE_ERROR text instead.
        Assert.Equal("ab", Common.Base64Decode("YQBiAA=", Common.Base64Coding.Unicode))
        Assert.Equal("", Common.Base64Decode("!!!", Common.Base64Coding.Unicode))
        Assert.Equal("BASE64_DECODE_ERROR", Common.Base64Decode("!!!", Common.Base64Coding.UTF8))
    End Sub

    <Fact>
    Public Sub J45_Formatting()
        Dim d As New Date(2021, 3, 4, 5, 6, 7)
        ' German output is dd.MM.yyyy. The sentinel date prints as "---" and Nothing as "".
        Assert.Equal("04.03.2021", Common.FormatDate(d, False))
        Assert.Equal("04.03.2021 05:06:07", Common.FormatDate(d, "deu", True))
        Assert.Equal("---", Common.FormatDate(#12/31/1899#, "deu", True))
        Assert.Equal("", Common.FormatDate(Nothing, "deu", True))
        Assert.Equal("04.03.2021", Common.FormatDate(d, Enums.Language.deu, False))
        ' With these flags, an &nbsp; joins the date to hh:mm and the seconds are left out.
        Assert.Equal("04.03.2021&nbsp;05:06", Formatting.FormatDate(d, LanguageCodes.German, True, True, False, True))
        Assert.Equal("---", Formatting.FormatDate(#12/31/1899#, LanguageCodes.German, True, True, True, False))
        ' LanguageCodes value 1042 is cast from a number and still formats with that culture's
        ' date order and AM/PM marker.
        Assert.Equal("2021-03-04 오전 5:06:07", Formatting.FormatDate(d, CType(1042, LanguageCodes), True, True, True, False))
        Assert.Equal("2021. 03. 04.", Common.FormatDate(d, Enums.Language.hun, False))
        ' RoundDouble keeps two decimals: 1.2345 gives 1.23.
        Assert.Equal(1.23, Formatting.RoundDouble(1.2345))
        ' Thirty-two hex digits are split 8-4-4-4-12, and True adds braces. Input of any other
        ' length comes back unchanged.
        Assert.Equal("{12345678-1234-1234-1234-123456789012}", Formatting.GuidToRegitryGuid("12345678123412341234123456789012", True))
        Assert.StartsWith("12345678-1234-", Formatting.GuidToRegitryGuid("12345678123412341234123456789012", False))
        Assert.Equal("short", Formatting.GuidToRegitryGuid("short", True))

        Assert.Equal("2021-03-04 05:06:07", Common.MySqlDate(d))
        Assert.Equal("2021-03-04", Common.MySqlDate(d, False))
        ' MySqlNullDate is the sentinel date written in MySQL format.
        Assert.Equal(Common.MySqlDate(#12/31/1899#), Common.MySqlNullDate())
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$", Common.MySqlNow())
        Assert.Equal("03-04-2021 05:06:07", Common.OleDbDate(d))
        ' SQLiteDate writes a Julian day number, and a date at midnight falls on a ".5" value.
        Assert.Equal("2451544.5", Common.SQLiteDate(#1/1/2000#))
        ' NotNullValue maps DBNull and Nothing to the empty value of the given type: "", 0, False
        ' or the sentinel date. Other values pass through.
        Assert.Equal("", Common.NotNullValue(DBNull.Value, GetType(String)))
        Assert.Equal(0, Common.NotNullValue(Nothing, GetType(Double)))
        Assert.Equal(False, Common.NotNullValue(DBNull.Value, GetType(Boolean)))
        Assert.Equal(#12/31/1899#, Common.NotNullValue(DBNull.Value, GetType(Date)))
        Assert.Equal("x", Common.NotNullValue("x", GetType(String)))
        ' The comma is replaced because the decimal separator follows the culture. 1536 / 1024
        ' gives 1.5 KB. The True flag joins number and unit with &nbsp;.
        Assert.Equal("1.5 KB", Common.GetFileSize(1536, False).Replace(",", "."))
        Assert.Equal("1&nbsp;MB", Common.GetFileSize(1048576, True))
        Dim size As Double, unit As String = "", divider As Long
        ' The ByRef overload hands back size, unit and divider. 600 bytes is already reported in
        ' KB, with divider 1024.
        Common.GetFileSize(600, size, unit, divider)
        Assert.Equal("KB", unit)
        Assert.Equal(1024, divider)
    End Sub

    <Fact>
    Public Sub J46_Lists()
        Assert.Equal("a,b", Common.JoinListOfString(New List(Of String) From {"a", "b"}, ","))
        Assert.Equal("1;2", Common.JoinListOfInteger(New List(Of Integer) From {1, 2}, ";"))
        ' Items that are not numbers, and empty items, are skipped, so "1;x;;3" gives 1 and 3.
        Assert.Equal({1, 3}, Common.ParseStringToListOfInt("1;x;;3", ";").ToArray())
        Assert.Equal("1, 2", Common.ArrayToString(New ArrayList From {1, 2}, ", "))
        ' Each item is wrapped in the given prefix and suffix before joining.
        Assert.Equal("`a`, `b`", Common.ArrayToString(New ArrayList From {"a", "b"}, ", ", "`", "`"))
        ' Empty items, items that do not convert to the type, and repeats are dropped, keeping
        ' first-seen order: "1;;2;x;1" gives 1, 2. A multi-character separator like "||" also
        ' works.
        Assert.Equal(New ArrayList From {1, 2}, Common.StringToArrayList("1;;2;x;1", ";", GetType(Integer)))
        Assert.Equal(New ArrayList From {"a", "b"}, Common.StringToArrayList("a||b||a", "||", GetType(String)))
        Dim list As New ArrayList From {"a", "b", "a"}
        ' Only the first matching item is removed.
        Common.RemoveItemFromArrayList(list, "a")
        Assert.Equal(New ArrayList From {"b", "a"}, list)
        ' Enum values become their integers: FL is 0 and GFL is 1.
        Assert.Equal(New ArrayList From {0, 1}, Common.ArrayOfEnumToArrayListOfInt(New Enums.NameFormatType() {Enums.NameFormatType.FL, Enums.NameFormatType.GFL}))
        ' The SQL text must not contain a comma, whatever the culture's decimal separator.
        Assert.DoesNotContain(",", Common.DoubleToSQLDouble(3.5))
        Assert.Equal("GFL", Common.EnumGetName(GetType(Enums.NameFormatType), 1))
    End Sub

    <Fact>
    Public Sub J47_Names()
        ' Language strings match case-insensitively, and an unknown one gives "Mr./Mrs.". The enum
        ' overload for eng gives "Mr/Mrs", without dots.
        Assert.Equal("Herr", Common.GetSalutation("DEU", Enums.GenderType.Male))
        Assert.Equal("Mme.", Common.GetSalutation("fra", Enums.GenderType.Female))
        Assert.Equal("Mr./Mrs.", Common.GetSalutation("xyz", Enums.GenderType.NotSet))
        Assert.Equal("Frau", Common.GetSalutation(Enums.Language.deu, Enums.GenderType.Female))
        Assert.Equal("Mr/Mrs", Common.GetSalutation(Enums.Language.eng, Enums.GenderType.NotSet))
        ' FL puts the last name first, and GFL adds the salutation in front. _fL uses the first
        ' initial with a dot, which leaves a lone "." when the first name is empty.
        Assert.Equal("Lee Ann", Common.GetNameString("eng", Enums.GenderType.Female, "Ann", "Lee", Enums.NameFormatType.FL))
        Assert.Equal("Herr Lee Ann", Common.GetNameString("deu", Enums.GenderType.Male, "Ann", "Lee", Enums.NameFormatType.GFL))
        Assert.Equal("A. Lee", Common.GetNameString("eng", Enums.GenderType.Male, "Ann", "Lee", Enums.NameFormatType._fL))
        Assert.Equal(". Lee", Common.GetNameString("eng", Enums.GenderType.Male, "", "Lee", Enums.NameFormatType._fL))
    End Sub

    ''' <summary>
    ''' Declared out of value order, so the checks below show that the helpers list members by value
    ''' (txt = 1 before pdf = 2).
    ''' </summary>
    Private Enum FileKinds
        NotSet = 0
        pdf = 2
        txt = 1
    End Enum

    <Fact>
    Public Sub J48_Conversions()
        ' Results are whole units: 10 mm gives 27 Didot and 28 pica points, and 100 mm gives 4
        ' inches.
        Assert.Equal(27, Converts.MilimeterToDidot(10))
        Assert.Equal(28, Converts.MilimeterToPikaDot(10))
        Assert.Equal(4, Converts.MilimeterToInch(100))
        Assert.Equal(0, Converts.DateToUnixTimestamp(New Date(1970, 1, 1, 2, 0, 0)))
        ' UnixTimeStamp2Date takes milliseconds: 86400000 ms is one day after the epoch, returned
        ' as local time.
        Assert.Equal(New Date(1970, 1, 2, 0, 0, 0, DateTimeKind.Utc).ToLocalTime(), Converts.UnixTimeStamp2Date(86400000))
        Assert.Equal(2451545.0, Converts.DateToJulian(New Date(2000, 1, 1, 12, 0, 0)))
        ' JulianToDate reverses DateToJulian, with day 2451545.0 at noon. 0 gives the sentinel
        ' date.
        Assert.Equal(New Date(2000, 1, 1, 12, 0, 0), Converts.JulianToDate(2451545.0))
        Assert.Equal(#12/31/1899#, Converts.JulianToDate(0))
        Assert.Equal(255, Converts.Hex2Dec("ff"))
        ' Invalid digits give -1 instead of throwing.
        Assert.Equal(-1, Converts.Hex2Dec("fg"))
        Assert.Equal(5, Converts.Bin2Dec("101"))
        Assert.Equal(-1, Converts.Bin2Dec("102"))
        Assert.Equal("101", Converts.Dec2Bin(5))

        Dim table As DataTable = Converts.EnumToDataTable(GetType(FileKinds), False)
        ' False leaves out the member with value 0, and rows follow value order.
        Assert.Equal({"txt", "pdf"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("name"))).ToArray())
        ' True adds a first entry with an empty name.
        Assert.Equal("", Converts.EnumToGeneric(GetType(FileKinds), True)(0).Name)
        ' File extensions come from every member name, including NotSet, with a leading dot.
        Assert.Equal({".NotSet", ".txt", ".pdf"}, Converts.EnumToFileExtensions(GetType(FileKinds)))
        Assert.Equal(Enums.Language.deu, Converts.LanguageStringToCode("deu"))

        Dim nested As New Exception("outer", New Exception("inner"))
        ' The expected text starts with the platform newline (the Replace turns CRLF into LF off
        ' Windows). After that, each nesting level adds one more tab before its message.
        Assert.Equal(vbCrLf.Replace(vbCr, If(Environment.NewLine = vbCrLf, vbCr, "")) & vbTab & "outer" & Environment.NewLine & vbTab & vbTab & "inner", Converts.Exceptions.Exception2String(nested))
        Dim body As String = ExceptionHandler.WriteExceptionBody(nested, True)
        ' The HTML body labels the outer and inner exceptions with their messages in red spans. It
        ' must contain no raw newline.
        Assert.Contains("<b>Exception:</b><br><span style='color:red'>outer</span>", body)
        Assert.Contains("<b>Inner exception:</b><br><span style='color:red'>inner</span>", body)
        Assert.DoesNotContain(Environment.NewLine, body)
    End Sub

    <Fact>
    Public Sub J49_Structures()
        ' "x" in the rights and the two-field "bad,1" translation entry are dropped. RightsList is
        ' filled for SupportTicketCustomer, while the Agent below gets an empty list.
        Dim agent As New Structures.Agent("g", Enums.AgentType.SupportTicketCustomer, "1;2;x", "key,1,0,1;3,1,1,0;bad,1", "Ann", "Lee", "a@b.c", Now, "", 0, "", Enums.Language.eng)
        Assert.Equal("Ann Lee", agent.Name)
        Assert.Equal({1, 2}, agent.RightsList.ToArray())
        Assert.Equal(2, agent.TranslationsRights.Count)
        Assert.True(agent.TranslationsRights(0).IsKey)
        Assert.False(agent.TranslationsRights(0).Write)
        Assert.Equal(CType(3, Enums.Language), agent.TranslationsRights(1).LanguageCode)

        Dim plain As New Structures.Agent("g", Enums.AgentType.Agent, "1;2", "3,1,1,1", "A", "B", "", Now, "", 0, "", Enums.Language.eng)
        Assert.Empty(plain.RightsList)
        Assert.True(plain.TranslationsRights.Single().IsKey)

        ' The file name is taken from the path, and its extension is matched case-insensitively. A
        ' name with no extension gives NotSet. GUID is 32 characters long.
        Dim upload As New Structures.UploadFile("", "C:\dir\photo.JPG", "")
        Assert.Equal(32, upload.GUID.Length)
        Assert.Equal("photo.JPG", upload.FileName)
        Assert.Equal(Structures.UploadFile.FileTypes.jpg, upload.FileType)
        Assert.Equal(Structures.UploadFile.FileTypes.NotSet, New Structures.UploadFile("", "README", "").FileType)
        Assert.Equal(Structures.UploadFile.FileTypes.NotSet, New Structures.UploadFile("", "README", Nothing, New Byte() {1}, Nothing).FileType)

        Assert.Equal(Structures.UploadFile.FileTypes.pdf, Imaging.GetFileType("x.PDF"))
        ' FileIsImage accepts either a bare extension or a file name.
        Assert.True(Imaging.FileIsImage("png"))
        Assert.False(Imaging.FileIsImage("file.zip"))
        Assert.False(Imaging.FileIsImage("exe"))
    End Sub

    <Fact>
    Public Sub J50_ResizeImage()
        ' The source is a 200x100 PNG, a 2:1 aspect ratio.
        Dim ms As New IO.MemoryStream()
        Using bmp As New Bitmap(200, 100)
            bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
        End Using
        ' The stream is rewound before each read, since the previous resize left it at the end.
        ms.Position = 0
        Using resized As Bitmap = Imaging.ResizeImage(ms, 50, 50)
            Assert.True(resized.Width <= 50 AndAlso resized.Height <= 50)
        End Using
        ms.Position = 0
        ' The aspect ratio is kept inside the box. For a 160x40 box the height limits the size, so
        ' 40 high gives 80 wide.
        Using resized As Bitmap = Imaging.ResizeImage(ms, 160, 40)
            Assert.Equal(New Size(80, 40), resized.Size)
        End Using
        Using resized As Image = Image.FromStream(New IO.MemoryStream(Imaging.ResizeImageBytes(ms.ToArray(), 100, 100)))
            ' Inside a 100x100 box, the longer side reaches exactly 100.
            Assert.Equal(100, Math.Max(resized.Width, resized.Height))
        End Using
        Using resized As Image = Image.FromStream(New IO.MemoryStream(Imaging.ResizeImageBytes(ms.ToArray(), 160, 40)))
            Assert.Equal(New Size(80, 40), resized.Size)
        End Using
    End Sub
End Class
