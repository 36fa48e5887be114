Imports System.IO
Imports System.Text

''' <summary>
''' Without a Collection attribute this class forms its own xUnit collection, so it may run in
''' parallel with the "web" tests.
''' </summary>
Public Class FileAndXmlTests
    Private Shared Function NewFolder() As String
        ' Every call returns a fresh, empty folder under the temp path, so tests never see each
        ' other's files.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "hbv_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(path)
        Return path
    End Function

    <Fact>
    Public Sub J51_Files()
        Dim dir As String = NewFolder()
        Dim textFile As String = Path.Combine(dir, "a.txt")
        Dim ex As Exception = Nothing
        InOut.WriteTextData(textFile, "Grüße", ex)
        Assert.Null(ex)
        Assert.Equal("Grüße", InOut.ReadTextData(textFile, ex))
        ' A missing file is expected to read as an empty string rather than throw.
        Assert.Equal("", InOut.ReadTextData(Path.Combine(dir, "missing.txt"), ex))

        Assert.Equal("abc", InOut.StreamToString(InOut.StringToStream("abc", Encoding.UTF8)))
        ' "A" gives 2 bytes, one UTF-16 code unit.
        Assert.Equal(2, InOut.StringToByteArray_Unicode("A").Length)
        Assert.Equal("ü", InOut.ByteArrayToString(InOut.StringToByteArray("ü"), Encoding.UTF8))
        Assert.Equal("xyz", InOut.MemoryStreamToString(InOut.StringToMemoryStream("xyz"), Encoding.UTF8))
        ' The count argument limits the read: only the first 2 of the 3 bytes come back.
        Assert.Equal(New Byte() {1, 2}, InOut.StreamToByteArray(New MemoryStream(New Byte() {1, 2, 3}), 2))

        Dim bomFile As String = Path.Combine(dir, "bom.txt")
        ' Written with a UTF-8 byte order mark; both FileToString overloads below must drop it and
        ' return the bare text.
        File.WriteAllText(bomFile, "Grüße", New UTF8Encoding(True))
        Dim err As String = ""
        Assert.Equal("Grüße", InOut.FileToString(err, bomFile))
        Assert.Equal("Grüße", InOut.FileToString(bomFile, ex))

        Assert.True(InOut.BytesToFile(err, New Byte() {9, 8, 7}, Path.Combine(dir, "b.bin")))
        Assert.Equal(New Byte() {9, 8, 7}, InOut.FileToByteArray(err, Path.Combine(dir, "b.bin")))
        Assert.Equal(New Byte() {9, 8, 7}, InOut.FileToByteArray(ex, Path.Combine(dir, "b.bin")))
        File.WriteAllBytes(Path.Combine(dir, "empty.bin"), New Byte() {})
        ' An empty file is expected to give Nothing, not a zero-length array.
        Assert.Null(InOut.FileToByteArray(err, Path.Combine(dir, "empty.bin")))
        Assert.True(InOut.FileIsAccessible(textFile))

        Assert.True(InOut.CopyFile(err, textFile, Path.Combine(dir, "c.txt")))
        Assert.False(InOut.CopyFile(ex, Path.Combine(dir, "none.txt"), Path.Combine(dir, "d.txt")))
        Assert.NotNull(ex)

        Dim sub1 As String = Path.Combine(dir, "sub")
        Directory.CreateDirectory(sub1)
        File.WriteAllText(Path.Combine(sub1, "s.txt"), "s")
        Dim copyDir As String = Path.Combine(dir, "copy")
        ' Recursive copy with a "*.txt" filter: a.txt and sub/s.txt are copied, b.bin is not. The
        ' target folder lies inside the source folder.
        InOut.CopyAllFiles(err, dir, copyDir, True, {"*.txt"})
        Assert.True(File.Exists(Path.Combine(copyDir, "a.txt")))
        Assert.True(File.Exists(Path.Combine(copyDir, "sub", "s.txt")))
        Assert.False(File.Exists(Path.Combine(copyDir, "b.bin")))
        Dim moveDir As String = Path.Combine(dir, "moved")
        ' A Nothing pattern with False still moves a.txt, and the file is gone from copyDir
        ' afterwards.
        InOut.MoveAllFiles(err, copyDir, moveDir, False, Nothing)
        Assert.True(File.Exists(Path.Combine(moveDir, "a.txt")))
        Assert.False(File.Exists(Path.Combine(copyDir, "a.txt")))

        InOut.DeleteFile(Path.Combine(dir, "c.txt"))
        Assert.False(File.Exists(Path.Combine(dir, "c.txt")))
        InOut.DeleteDirectoryContent(moveDir)
        Assert.Empty(Directory.GetFileSystemEntries(moveDir))
        ' Deletes the whole test folder, including the moved and copied trees.
        InOut.DeleteDirectory(dir)
        Assert.False(Directory.Exists(dir))
    End Sub

    <Fact>
    Public Sub ByteArrayIndexSearch_OverlappingStarts()
        ' In {1,1,2} the match at 0 fails on its second byte; the search must restart at index 1,
        ' not skip past the bytes it already compared, to find the match there.
        Assert.Equal(1, InOut.ByteArrayIndexSearch(New Byte() {1, 1, 2}, New Byte() {1, 2}))
        Assert.Equal(2, InOut.ByteArrayIndexSearch(New Byte() {5, 6, 7, 8}, New Byte() {7, 8}))
        ' A needle that would run past the end of the haystack counts as not found (-1), as does
        ' an empty haystack.
        Assert.Equal(-1, InOut.ByteArrayIndexSearch(New Byte() {5, 6, 7}, New Byte() {7, 8}))
        Assert.Equal(-1, InOut.ByteArrayIndexSearch(New Byte() {}, New Byte() {1}))
    End Sub

    <Fact>
    Public Sub FileInfoComparers_Sort()
        Dim dir As String = NewFolder()
        ' The smaller file is made first, so the newest-first order is the reverse of the size order.
        File.WriteAllBytes(Path.Combine(dir, "small"), New Byte(9) {})
        ' The pause keeps the two creation times clearly apart, so the creation-time comparers
        ' have a definite order.
        Threading.Thread.Sleep(1100)
        File.WriteAllBytes(Path.Combine(dir, "big"), New Byte(99) {})
        Dim files As FileInfo() = New DirectoryInfo(dir).GetFiles()
        ' New Byte(9) is 10 bytes and New Byte(99) is 100, so the ascending size order puts
        ' "small" first.
        Array.Sort(files, New Comparers.FileInfo.Size())
        Assert.Equal("small", files(0).Name)
        Array.Sort(files, New Comparers.FileInfo.CreationTime_DESC())
        Assert.Equal("big", files(0).Name)
        Array.Sort(files, New Comparers.FileInfo.CreationTime_ASC())
        Assert.Equal("small", files(0).Name)
    End Sub

    <Fact>
    Public Sub J52_Xml()
        Dim doc As System.Xml.XmlDocument = XML.XmlBuilder.XmlInitXmlDoc("root", New XML.XmlBuilder.XmlNodeAttribute("v", "1"))
        ' The text "<b>x</b>" is expected to appear as child markup in OuterXml, not as escaped
        ' text.
        Dim item As System.Xml.XmlNode = XML.XmlBuilder.XmlAppendNode(doc, doc.DocumentElement, "item", "<b>x</b>")
        XML.XmlBuilder.XmlAppendNode(doc, item, "a", New XML.XmlBuilder.XmlNodeAttribute("k", "v"), "1")
        ' Two attributes share the name "n"; only n="2" remains, so the later value wins, and an
        ' empty value gives a self-closing element.
        XML.XmlBuilder.XmlAppendNode(doc, item, "c", New List(Of XML.XmlBuilder.XmlNodeAttribute) From {New XML.XmlBuilder.XmlNodeAttribute("n", "1"), New XML.XmlBuilder.XmlNodeAttribute("n", "2")}, "")
        Assert.Equal("<root v=""1""><item><b>x</b><a k=""v"">1</a><c n=""2"" /></item></root>", doc.DocumentElement.OuterXml)

        ' MakeXPath is expected to create the missing nodes x and y along the path and return the
        ' last one, "deep".
        Assert.Equal("deep", XML.MakeXPath(doc, doc, "/root/x/y/deep", "").Name)
        Assert.NotNull(doc.SelectSingleNode("/root/x/y/deep"))
        Assert.StartsWith("<?xml", XML.Converts.XmlDocToString(doc))
        ' The byte output may start with a byte order mark, which decodes to U+FEFF and is trimmed
        ' before the prefix check.
        Assert.StartsWith("<?xml", Encoding.UTF8.GetString(XML.Converts.XmlDocToBytes(doc)).TrimStart(ChrW(&HFEFF)))
        ' Indentation is expected to use CRLF line breaks and tab characters.
        Assert.Contains(vbCrLf & vbTab & "<item>", XML.Converts.IndentXML(doc))
        Assert.Equal("<root />", XML.XmlBuilder.XmlInitXmlDoc("root").DocumentElement.OuterXml)

        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, "<cfg><field><id>path</id><value>old</value></field><field><id>other</id><value>keep</value></field></cfg>")
        ' Only the value of the field whose id is "other" may change; the "path" field's value
        ' must stay "old".
        Assert.True(XML.SetNodeValue(file, "field[id=""other""]", "new"))
        Dim saved As New System.Xml.XmlDocument()
        saved.Load(file)
        Assert.Equal("new", saved.SelectSingleNode("/cfg/field[id='other']/value").InnerText)
        Assert.Equal("old", saved.SelectSingleNode("/cfg/field[id='path']/value").InnerText)
    End Sub
End Class
