''' <summary>
''' Reads, edits, builds and serializes System.Xml documents for the rest of the program.
''' SetNodeValue edits a file on disk in place. MakeXPath and the XmlBuilder helpers grow an
''' in-memory document node by node, and each takes the owning XmlDocument because new elements must
''' be created by the document they join. Converts turns a finished document into bytes or text, and
''' the response methods of XMLResponse and XmlBuilder write it into the current HTTP response.
''' XMLResponse keeps its root names and node list in fields that must all be set before
''' ResponseToPage builds the document.
''' </summary>
Public Class XML

    ''' <summary>
    ''' Resolves selectNodeXPath relative to the document element, then sets the text of that node's
    ''' first "value" child; for example "settings/item" changes
    ''' &lt;root&gt;&lt;settings&gt;&lt;item&gt;&lt;value&gt;. When either lookup finds nothing, the
    ''' document is still saved back to the same path. Every call that gets past Load and Save
    ''' returns True, and exceptions from those two calls reach the caller.
    ''' </summary>
    Public Shared Function SetNodeValue(ByVal xmlPath As String, ByVal selectNodeXPath As String, ByVal value As String) As Boolean
        Dim xDoc As New System.Xml.XmlDocument()

        '' XMLDocument load XML file
        xDoc.Load(xmlPath)

        Dim rootOpens As System.Xml.XmlNode = xDoc.DocumentElement
        '' select Root node
        Dim rootNode As System.Xml.XmlNode = rootOpens.SelectSingleNode(selectNodeXPath)
        If Not rootNode Is Nothing Then
            ' Only the first element named "value" directly under the match is used; InnerText
            ' replaces all of its children with one text node, so markup in value is escaped
            ' rather than parsed.
            Dim selectNode As System.Xml.XmlNode = rootNode.SelectSingleNode("value")
            If Not selectNode Is Nothing Then
                '' Change InnerText
                selectNode.InnerText = value
            End If
        End If
        '' save XML file
        xDoc.Save(xmlPath)

        Return True
    End Function


    ''' <summary>
    ''' Walks a path of plain element names down from parent, reusing the first matching child at
    ''' each step and appending a new element where none exists, then returns the deepest node. Each
    ''' segment goes both to SelectSingleNode and to CreateElement, so it must be a bare element
    ''' name; a predicate or axis could match an existing node but fails when the element has to be
    ''' created.
    ''' </summary>
    Public Shared Function MakeXPath(ByVal doc As System.Xml.XmlDocument, ByVal parent As System.Xml.XmlNode, ByVal xpath As String, ByVal innerXml As String) As System.Xml.XmlNode
        ' Trimming the slashes first makes "/a/b/" and "a/b" equal. An empty path yields one empty
        ' segment, which the next check returns as parent, and this is also how the recursion
        ' ends.
        Dim xPaths As String() = xpath.Trim("/").Split("/")
        Dim current As String = xPaths(0)

        If (String.IsNullOrEmpty(current)) Then Return parent

        Dim node As System.Xml.XmlNode = parent.SelectSingleNode(current)
        ' innerXml is applied only to a node created at this level and only on the first call;
        ' existing nodes keep their content and deeper levels receive an empty string.
        If node Is Nothing Then
            node = parent.AppendChild(doc.CreateElement(current))
            node.InnerXml = innerXml
        End If

        ' Copies the segments after the first; with a single segment the upper bound is -1, giving
        ' an empty array that joins to "" and ends the recursion on the next call. Example: "a/b"
        ' with innerXml "x" finds or creates a (content x if new), recurses on "b" to reach or
        ' create b under a, then recurses on "" and returns b.
        Dim restPath(xPaths.Length - 2) As String
        For i As Integer = 0 To xPaths.Length - 2
            restPath.SetValue(xPaths(i + 1), i)
        Next

        Dim restXpath As String = String.Join("/", restPath)
        Return MakeXPath(doc, node, restXpath, "")
    End Function

    Public Class Converts
        ''' <summary>
        ''' Returns exactly the bytes XmlDocument.Save writes, so their encoding follows the
        ''' document's declaration, or UTF-8 when it has none.
        ''' </summary>
        Public Shared Function XmlDocToBytes(xmlDoc As System.Xml.XmlDocument) As Byte()
            Using stream As New IO.MemoryStream()
                xmlDoc.Save(stream)
                stream.Position = 0
                Dim bytes As Byte() = stream.ToArray
                stream.Close()
                stream.Dispose()
                Return bytes
            End Using
        End Function

        ''' <summary>
        ''' Saves to a stream, decodes it as UTF-8 through InOut.MemoryStreamToString, and cuts off
        ''' anything ahead of the "&lt;?xml" declaration so the text begins with it. An index of 0
        ''' (declaration already first) or -1 (no declaration) leaves the text as decoded.
        ''' </summary>
        Public Shared Function XmlDocToString(xmlDoc As System.Xml.XmlDocument) As String
            Dim stream As New IO.MemoryStream
            xmlDoc.Save(stream)

            Dim result As String = InOut.MemoryStreamToString(stream, Text.Encoding.UTF8)
            stream.Dispose()
            stream.Close()

            ' The string comparison is True only for a non-empty result, so an empty or Nothing
            ' result skips the search.
            If result > "" AndAlso result.IndexOf("<?xml") > 0 Then
                result = result.Substring(result.IndexOf("<?xml"))
            End If

            Return result
        End Function

        ''' <summary>
        ''' Writes the document through an XmlWriter into a StringBuilder, indented with one tab per
        ''' level and CRLF line breaks; NewLineHandling.None leaves line breaks inside text and
        ''' attribute values as they are.
        ''' </summary>
        Public Shared Function IndentXML(xmlDoc As System.Xml.XmlDocument) As String
            Dim sb As Text.StringBuilder = New Text.StringBuilder()
            Dim settings As System.Xml.XmlWriterSettings = New System.Xml.XmlWriterSettings()
            settings.Encoding = Text.Encoding.UTF8
            settings.Indent = True
            settings.IndentChars = vbTab
            settings.NewLineChars = vbCrLf
            settings.NewLineHandling = System.Xml.NewLineHandling.None

            ' The Using block must end before sb is read, since disposing the writer flushes
            ' output it still holds.
            Using writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(sb, settings)
                xmlDoc.Save(writer)
            End Using

            Return sb.ToString()
        End Function

    End Class

    ''' <summary>
    ''' Collects a root name, a second-level name and a list of nodes, then renders them as
    ''' &lt;root&gt;&lt;subRoot&gt;nodes&lt;/subRoot&gt;&lt;/root&gt; into the HTTP response.
    ''' </summary>
    Public Class XMLResponse
        ''' <summary>
        ''' Friend so code elsewhere in the assembly can read the built document; it stays Nothing
        ''' until ResponseToPage runs.
        ''' </summary>
        Friend xmlDoc As System.Xml.XmlDocument

        Dim _rootNodeName As String
        Dim _subRootNodeName As String
        Dim _nodes As List(Of Node)

        ''' <summary>
        ''' The three write-only properties only store values; nothing is checked until
        ''' BuildXmlDocument runs, where an unusable name or an unset node list throws.
        ''' </summary>
        Public WriteOnly Property RootNodeName As String
            Set(value As String)
                _rootNodeName = value
            End Set
        End Property

        Public WriteOnly Property SubRootNodeName As String
            Set(value As String)
                _subRootNodeName = value
            End Set
        End Property

        Public WriteOnly Property Nodes As List(Of Node)
            Set(value As List(Of Node))
                _nodes = value
            End Set
        End Property

        ''' <summary>
        ''' Replaces any earlier document, so each call starts fresh, and the result carries no XML
        ''' declaration, unlike XmlBuilder.XmlInitXmlDoc. Each node's InnerXml is parsed as markup,
        ''' so it must be a well-formed fragment with &lt; and &amp; escaped in plain text.
        ''' </summary>
        Private Sub BuildXmlDocument()
            xmlDoc = New System.Xml.XmlDocument

            Dim rootNode As System.Xml.XmlElement = xmlDoc.CreateElement(_rootNodeName)
            xmlDoc.AppendChild(rootNode)

            Dim subRootNode As System.Xml.XmlElement = xmlDoc.CreateElement(_subRootNodeName)
            rootNode.AppendChild(subRootNode)

            For Each node As Node In _nodes
                Dim newNode As System.Xml.XmlNode = xmlDoc.CreateElement(node.NodeName)
                newNode.InnerXml = node.InnerXml
                subRootNode.AppendChild(newNode)
            Next
        End Sub

        ''' <summary>
        ''' Builds the document, then replaces anything already buffered in the response with it as
        ''' UTF-8 text/xml. Flush sends it and Close ends the connection, so nothing written to the
        ''' response afterwards reaches the client.
        ''' </summary>
        Public Sub ResponseToPage()
            BuildXmlDocument()

            With Web.HttpContext.Current.Response
                .Clear()
                .ContentType = "text/xml"
                .ContentEncoding = Text.Encoding.UTF8
                xmlDoc.Save(.Output)
                .Flush()
                .Close()
            End With
        End Sub


        ''' <summary>
        ''' Holds an element name and the raw markup placed inside it; neither is checked until the
        ''' document is built.
        ''' </summary>
        Public Class Node
            Public NodeName As String
            Public InnerXml As String

            Public Sub New(_nodeName As String, _innerXml As String)
                NodeName = _nodeName
                InnerXml = _innerXml
            End Sub
        End Class
    End Class

    Public Class XmlBuilder
        ''' <summary>
        ''' Same as the two-argument overload with no root attribute.
        ''' </summary>
        Public Shared Function XmlInitXmlDoc(ByVal rootNodeName As String) As System.Xml.XmlDocument
            Return XmlBuilder.XmlInitXmlDoc(rootNodeName, Nothing)
        End Function
        ''' <summary>
        ''' Starts a document with a version 1.0, utf-8 declaration followed by the named root
        ''' element, optionally carrying one attribute; both branches return the same document.
        ''' </summary>
        Public Shared Function XmlInitXmlDoc(ByVal rootNodeName As String, ByVal attribute As XmlNodeAttribute) As System.Xml.XmlDocument
            Dim xmlDoc As New System.Xml.XmlDocument

            ' Create the XML declaration specifying encoding and append it to XML document.
            Dim xmlDeclaration As System.Xml.XmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
            xmlDoc.AppendChild(xmlDeclaration)

            Dim rootNode As System.Xml.XmlElement = xmlDoc.CreateElement(rootNodeName)
            xmlDoc.AppendChild(rootNode)

            If attribute IsNot Nothing Then
                Dim xmlAttribute As System.Xml.XmlAttribute = xmlDoc.CreateAttribute(attribute.Name)
                xmlAttribute.Value = attribute.Value
                rootNode.Attributes.Append(xmlAttribute)
                Return xmlDoc
            End If
            Return xmlDoc
        End Function

        ''' <summary>
        ''' Creates the element through xmlDoc, appends it to parentNode and only then parses
        ''' innerXml as its content, so parentNode must belong to xmlDoc. The element is already
        ''' attached when a malformed fragment throws.
        ''' </summary>
        Public Shared Function XmlAppendNode(ByVal xmlDoc As System.Xml.XmlDocument, ByVal parentNode As System.Xml.XmlNode, ByVal nodeName As String, ByVal innerXml As String) As System.Xml.XmlNode
            Dim subRootNode As System.Xml.XmlElement = xmlDoc.CreateElement(nodeName)
            parentNode.AppendChild(subRootNode)
            subRootNode.InnerXml = innerXml
            Return subRootNode
        End Function
        ''' <summary>
        ''' Same as the plain overload plus at most one attribute; a Nothing attribute adds none.
        ''' </summary>
        Public Shared Function XmlAppendNode(ByVal xmlDoc As System.Xml.XmlDocument, ByVal parentNode As System.Xml.XmlNode, ByVal nodeName As String, ByVal attribute As XmlNodeAttribute, ByVal innerXml As String) As System.Xml.XmlNode
            Dim subRootNode As System.Xml.XmlElement = xmlDoc.CreateElement(nodeName)
            parentNode.AppendChild(subRootNode)
            subRootNode.InnerXml = innerXml

            If attribute IsNot Nothing Then
                Dim xmlAttribute As System.Xml.XmlAttribute = xmlDoc.CreateAttribute(attribute.Name)
                xmlAttribute.Value = attribute.Value
                subRootNode.Attributes.Append(xmlAttribute)
            End If

            Return subRootNode
        End Function
        ''' <summary>
        ''' Adds the attributes in list order, and a Nothing list adds none. A repeated name keeps
        ''' only the later value, because XmlAttributeCollection.Append removes an existing
        ''' attribute with the same name.
        ''' </summary>
        Public Shared Function XmlAppendNode(ByVal xmlDoc As System.Xml.XmlDocument, ByVal parentNode As System.Xml.XmlNode, ByVal nodeName As String, ByVal attributes As List(Of XmlNodeAttribute), ByVal innerXml As String) As System.Xml.XmlNode
            Dim subRootNode As System.Xml.XmlElement = xmlDoc.CreateElement(nodeName)
            parentNode.AppendChild(subRootNode)
            subRootNode.InnerXml = innerXml

            If attributes IsNot Nothing Then
                For Each attribute As XmlNodeAttribute In attributes
                    Dim xmlAttribute As System.Xml.XmlAttribute = xmlDoc.CreateAttribute(attribute.Name)
                    xmlAttribute.Value = attribute.Value
                    subRootNode.Attributes.Append(xmlAttribute)
                Next
            End If

            Return subRootNode
        End Function

        ''' <summary>
        ''' Writes the document as UTF-8 text/xml over anything already buffered, then flushes and
        ''' closes the response. When asked, it lets any origin read the response, adding the header
        ''' only when no header of that name, compared case-insensitively, is present yet.
        ''' </summary>
        Public Shared Sub XmlResponseToPage(xmlDoc As System.Xml.XmlDocument, ByVal addAccessControlAllowOrigin As Boolean)
            With Web.HttpContext.Current.Response
                .Clear()
                .ContentType = "text/xml"
                .ContentEncoding = System.Text.Encoding.UTF8
                If addAccessControlAllowOrigin Then
                    If Not .Headers.AllKeys.Contains("Access-Control-Allow-Origin", StringComparer.InvariantCultureIgnoreCase) Then
                        .AddHeader("Access-Control-Allow-Origin", "*")
                    End If
                End If

                xmlDoc.Save(.Output)
                .Flush()
                .Close()
            End With
        End Sub

        ''' <summary>
        ''' Serializes the document indented as UTF-8 into memory, then hands the bytes to
        ''' HTTP.ResponseBYTE with ResponseType.Application_XML and the name fileName plus ".xml",
        ''' so callers pass the name without an extension.
        ''' </summary>
        Public Shared Sub XmlResponseToDownload(xmlDoc As System.Xml.XmlDocument, ByVal fileName As String)
            Dim memStream As New IO.MemoryStream

            'Apply UTF-8 and indentation
            Dim xmlTextWriter As New System.Xml.XmlTextWriter(memStream, System.Text.Encoding.UTF8)
            xmlTextWriter.Formatting = System.Xml.Formatting.Indented
            ' WriteContentTo writes the document's children, including any declaration. Flush
            ' pushes the writer's buffered output into the stream before the bytes are copied out.
            xmlDoc.WriteContentTo(xmlTextWriter)
            xmlTextWriter.Flush()
            memStream.Flush()

            memStream.Position = 0
            Dim bytes As Byte() = memStream.ToArray
            memStream.Close()

            HTTP.ResponseBYTE(bytes, fileName & ".xml", HTTP.ResponseType.Application_XML, System.Text.Encoding.UTF8, True)
        End Sub

        ''' <summary>
        ''' Name and value pair that XmlInitXmlDoc and the XmlAppendNode overloads apply as an
        ''' attribute.
        ''' </summary>
        Public Class XmlNodeAttribute
            Public Name As String
            Public Value As String

            Public Sub New(_name As String, _value As String)
                Name = _name
                Value = _value
            End Sub
        End Class
    End Class

End Class
