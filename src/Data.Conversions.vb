Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Web.UI.WebControls
Imports System.Runtime.Serialization.Formatters.Binary
Partial Public Class Data
    ''' <summary>
    ''' The DataSet is written by BinaryFormatter in binary remoting format with its schema, then
    ''' cleared and disposed, so the caller cannot use DS afterwards. With crypted set, the bytes go
    ''' through Crypt.NinjaToolsXWCG.EncryptBuffer keyed by saltKey. BACKUP_DeserializeDataset
    ''' reverses this only with the same flag and key.
    ''' </summary>
    Public Shared Function BACKUP_SerializeDataset(DS As System.Data.DataSet, crypted As Boolean, saltKey As String) As Byte()
        DS.RemotingFormat = SerializationFormat.Binary
        DS.SchemaSerializationMode = SchemaSerializationMode.IncludeSchema
        Dim b As New BinaryFormatter
        Dim m As New MemoryStream
        b.Serialize(m, DS)
        Dim ret As Byte() = m.ToArray()
        DS.Clear()
        DS.Dispose()
        m.Close()
        m.Dispose()
        If crypted Then
            Return Crypt.NinjaToolsXWCG.EncryptBuffer(ret, saltKey)
        Else
            Return ret
        End If
    End Function
    ''' <summary>
    ''' Any failure in decrypting, deserializing or casting to DataSet returns Nothing instead of
    ''' throwing.
    ''' </summary>
    Public Shared Function BACKUP_DeserializeDataset(ByVal data() As Byte, ByVal crypted As Boolean, saltKey As String) As System.Data.DataSet
        'deserializes the data, and returns the System.Data.Dataset 
        Try

            If crypted Then data = Crypt.NinjaToolsXWCG.DecryptBuffer(data, saltKey)

            Dim bF As New BinaryFormatter
            Dim m As New MemoryStream(data)
            Dim ret As DataSet = DirectCast(bF.Deserialize(m), DataSet)
            m.Close()
            m.Dispose()

            Return ret
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Encryption is not optional here. Errors do not throw: err gets a message, and the result is
    ''' Nothing if serialization failed, or the plain serialized bytes if only encryption failed.
    ''' err is written only on failure, so a caller has to pass it empty to tell success apart.
    ''' </summary>
    Public Shared Function SerializeObject(ByRef err As String, ByVal inObj As Object, encryptKey As String) As Byte()
        Dim outByte As Byte() = Nothing
        Dim memStream As New MemoryStream
        Dim bformatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Try
            'Serialize object 
            bformatter.Serialize(memStream, inObj)
            outByte = memStream.ToArray()

            memStream.Dispose()
            memStream.Close()

            'encrypt the serialized object
            Try
                outByte = Crypt.NinjaToolsXWCG.EncryptBuffer(outByte, encryptKey)
            Catch ex As Exception
                err = "ERROR; could not encrypt output buffer (encryption method: Crypt.NinjaToolsXWCG.EncryptBuffer()) " & ex.Message
            End Try

        Catch ex As Exception
            err = "ERROR; could not serialize object " & ex.Message
        End Try
        Return outByte
    End Function
    ''' <summary>
    ''' Decrypts first and then deserializes; each stage leaves its own message in err, and either
    ''' failure returns Nothing. As in SerializeObject, err is untouched on success.
    ''' </summary>
    Public Shared Function DeserializeObject(ByRef err As String, ByVal inBuff As Byte(), decryptKey As String) As Object
        Dim outobj As Object = Nothing
        Try
            inBuff = Crypt.NinjaToolsXWCG.DecryptBuffer(inBuff, decryptKey)

            Dim memStream As New MemoryStream(inBuff)
            Dim bformatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            memStream.Position = 0
            Try
                outobj = bformatter.Deserialize(memStream)
            Catch ex As Exception
                err = "ERROR; could not deserialize object " & ex.Message
            End Try
            memStream.Dispose()
            memStream.Close()

        Catch ex As Exception
            err = "ERROR; could not decrypt input buffer (decryption method: Crypt.NinjaToolsXWCG.DecryptBuffer()) " & ex.Message
        End Try

        Return outobj
    End Function

    ''' <summary>
    ''' Works the same as BACKUP_SerializeDataset, except that it encrypts with Crypt.TripleDES. Its
    ''' output therefore round-trips only through DeserializeDataset and not through the BACKUP_
    ''' pair.
    ''' </summary>
    Public Shared Function SerializeDataset(DS As System.Data.DataSet, crypted As Boolean, saltKey As String) As Byte()
        DS.RemotingFormat = SerializationFormat.Binary
        DS.SchemaSerializationMode = SchemaSerializationMode.IncludeSchema
        Dim b As New BinaryFormatter
        Dim m As New MemoryStream
        b.Serialize(m, DS)
        Dim ret As Byte() = m.ToArray()
        DS.Clear()
        DS.Dispose()
        m.Close()
        m.Dispose()
        If crypted Then
            ret = Crypt.TripleDES.EncryptBuffer(ret, saltKey)
            Return ret
        Else
            Return ret
        End If

    End Function
    ''' <summary>
    ''' Any failure, including a wrong key or a crypted flag that does not match how the bytes were
    ''' made, returns Nothing.
    ''' </summary>
    Public Shared Function DeserializeDataset(ByVal data() As Byte, ByVal crypted As Boolean, saltKey As String) As System.Data.DataSet
        'deserializes the data, and returns the System.Data.Dataset 
        Try

            If crypted Then data = Crypt.TripleDES.DecryptBuffer(data, saltKey)

            Dim bF As New BinaryFormatter
            Dim m As New MemoryStream(data)
            Dim ret As DataSet = DirectCast(bF.Deserialize(m), DataSet)
            m.Close()
            m.Dispose()

            Return ret
        Catch ex As Exception
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' For each table, adds a bold label with the table name, then a DataGrid bound to that table.
    ''' A Nothing DataSet, or one with no tables, gives the single label instead.
    ''' </summary>
    Public Shared Function ReadDataSet(ByVal DS As System.Data.DataSet) As PlaceHolder
        Dim ph As New PlaceHolder()
        If (DS Is Nothing OrElse DS.Tables.Count = 0) Then
            Dim l As New Label()
            l.Text = "No data found!"
            ph.Controls.Add(l)
        Else
            For Each dt As DataTable In DS.Tables
                Dim l As New Label()
                l.Text = dt.TableName
                l.Style.Add("font", "bold 14px verdana")
                l.Style.Add("padding-top", "10px")
                l.Style.Add("padding-bottom", "30px")
                ph.Controls.Add(l)
                Dim dg As New DataGrid
                dg.DataSource = dt
                dg.DataBind()
                ph.Controls.Add(dg)
            Next
        End If
        Return ph
    End Function

    ''' <summary>
    ''' Columns come from T's public properties in TypeDescriptor order. A Nullable(Of X) property
    ''' becomes a column of X, since a DataColumn cannot take a Nullable type. Each item then
    ''' becomes one row, with values read in the same order.
    ''' </summary>
    Public Shared Function ListToDataTable(Of T)(ByVal list As IList(Of T), ByVal tableName As String) As DataTable
        Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(T))
        Dim table As New DataTable(GetType(T).Name)
        For Each [property] As PropertyDescriptor In properties
            table.Columns.Add([property].Name, If(Nullable.GetUnderlyingType([property].PropertyType), [property].PropertyType))
        Next
        ' This buffer is reused for every item. Rows.Add copies its values into the new row, so
        ' the next item can overwrite it.
        Dim values As Object() = New Object(properties.Count - 1) {}
        For Each item As T In list
            For i As Integer = 0 To values.Length - 1
                values(i) = properties(i).GetValue(item)
            Next
            table.Rows.Add(values)
        Next
        table.TableName = tableName
        Return table
    End Function
    ''' <summary>
    ''' Every row becomes a new T through CreateItemFromRow, matched to T's public properties by
    ''' column name. An empty table gives an empty list.
    ''' </summary>
    Public Shared Function DataTableToList(Of T As New)(ByVal dt As DataTable) As IList(Of T)
        Dim columnsNames As IList(Of Reflection.PropertyInfo) = GetType(T).GetProperties().ToList()


        Dim result As IList(Of T) = New List(Of T)()
        For Each dr As DataRow In dt.Rows
            result.Add(CreateItemFromRow(Of T)(dr, columnsNames))
        Next
        Return result
    End Function
    Public Shared Function DataRowToGeneric(Of T As New)(ByVal dr As DataRow) As T
        Dim columnsNames As IList(Of Reflection.PropertyInfo) = GetType(T).GetProperties().ToList()

        Return CreateItemFromRow(Of T)(dr, columnsNames)
    End Function
    ''' <summary>
    ''' A property with no same-named column keeps the value New T() gave it. Any property whose
    ''' value cannot be converted or set is skipped by the empty Catch, for example DBNull into a
    ''' value type.
    ''' </summary>
    Private Shared Function CreateItemFromRow(Of T As New)(ByVal dr As DataRow, ByVal properties As IList(Of Reflection.PropertyInfo)) As T
        Dim item As T = New T()
        For Each prop As Reflection.PropertyInfo In properties
            Try
                If dr.Table.Columns.Contains(prop.Name) Then
                    Dim getValue As Object = dr.Item(prop.Name)
                    Dim value As Object = Nothing
                    ' This test runs before the property type is looked at, so a Byte value
                    ' becomes Boolean whatever the property's type: 1 gives True and 0 gives
                    ' False.
                    If (TypeOf getValue Is Byte) Then
                        value = CType(getValue, Boolean)
                    ElseIf (TypeOf getValue Is Int64) AndAlso prop.PropertyType IsNot GetType(Int64) Then
                        value = CType(getValue, Integer)
                    ElseIf prop.PropertyType Is GetType(Int32) Then
                        value = CType(getValue, Integer)
                    Else
                        value = getValue
                    End If
                    prop.SetValue(item, value, Nothing)
                End If
            Catch ex As Exception
            End Try
        Next
        Return item
    End Function

    ''' <summary>
    ''' Unlike SerializeObject above, encryption is optional here, and failures throw to the caller
    ''' instead of filling an error string.
    ''' </summary>
    Public Shared Function SerializeObject(Of T)(ByVal obj As T, ByVal crypted As Boolean, ByVal encryptionKey As String) As Byte()
        Dim b As New BinaryFormatter
        Dim m As New MemoryStream
        b.Serialize(m, obj)
        Dim ret As Byte() = m.ToArray()
        m.Flush()
        m.Close()
        m.Dispose()

        If crypted Then
            Return Crypt.NinjaToolsXWCG.EncryptBuffer(ret, encryptionKey)
        Else
            Return ret
        End If

    End Function
    ''' <summary>
    ''' On any failure, such as a wrong key or a stream holding another type, this returns Nothing,
    ''' which is the default of T (0 for Integer).
    ''' </summary>
    Public Shared Function DeserializeObject(Of T)(ByVal data() As Byte, ByVal crypted As Boolean, ByVal encryptionKey As String) As T
        'deserializes the data, and returns the type specified

        Try
            If crypted Then
                data = Crypt.NinjaToolsXWCG.DecryptBuffer(data, encryptionKey)
            End If

            Dim bF As New BinaryFormatter
            Dim m As New MemoryStream(data)
            Dim ret As T = CType(bF.Deserialize(m), T)
            m.Flush()
            m.Close()
            m.Dispose()

            Return ret
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The list is serialized as the object it is, so its concrete type decides what
    ''' DeserializeList gets back.
    ''' </summary>
    Public Shared Function SerializeList(Of T)(ByVal list As IList(Of T), ByVal crypted As Boolean, ByVal encryptionKey As String) As Byte()
        Dim b As New BinaryFormatter
        Dim m As New MemoryStream
        b.Serialize(m, list)
        Dim ret As Byte() = m.ToArray()
        m.Flush()
        m.Close()
        m.Dispose()

        If crypted Then
            Return Crypt.NinjaToolsXWCG.EncryptBuffer(ret, encryptionKey)
        Else
            Return ret
        End If

    End Function
    ''' <summary>
    ''' The stored object must implement IList(Of T) for the DirectCast to succeed. Any failure
    ''' returns a new empty List(Of T), so a caller cannot tell a failure from an empty stored list.
    ''' </summary>
    Public Shared Function DeserializeList(Of T As New)(ByVal data() As Byte, ByVal crypted As Boolean, ByVal encryptionKey As String) As IList(Of T)
        'deserializes the data, and returns the type specified

        Try
            If crypted Then
                data = Crypt.NinjaToolsXWCG.DecryptBuffer(data, encryptionKey)
            End If

            Dim bF As New BinaryFormatter
            Dim m As New MemoryStream(data)
            Dim ret As IList(Of T) = DirectCast(bF.Deserialize(m), IList(Of T))
            m.Flush()
            m.Close()
            m.Dispose()

            Return ret
        Catch ex As Exception
            Return New System.Collections.Generic.List(Of T)
        End Try

    End Function


    ''' <summary>
    ''' Serializes with obj's runtime type rather than T, under a root element named rootNode. The
    ''' result is loaded with whitespace ignored, so indentation does not show up as text nodes in
    ''' the XmlDocument.
    ''' </summary>
    Public Shared Function GenericToXML(Of T As {New})(obj As T, rootNode As String) As XmlDocument
        Dim xmDoc As XmlDocument = Nothing
        Dim serializer As New System.Xml.Serialization.XmlSerializer(obj.GetType(), New XmlRootAttribute(rootNode))

        Using memStream As New MemoryStream()

            serializer.Serialize(memStream, obj)
            memStream.Position = 0

            Dim settings As New XmlReaderSettings() With {.IgnoreWhitespace = True}

            Using reader As XmlReader = XmlReader.Create(memStream, settings)
                xmDoc = New XmlDocument()
                xmDoc.Load(reader)
            End Using
        End Using

        Return xmDoc
    End Function
    ''' <summary>
    ''' In VB, Nothing = "" is True, so a Nothing rootNode also falls back to T's own root name.
    ''' Otherwise the document's root element must be named rootNode. Failures return Nothing and
    ''' hand back the exception through ex.
    ''' </summary>
    Public Shared Function XMLtoGeneric(Of T)(xml As String, rootNode As String, Optional ByRef ex As Exception = Nothing) As T
        Dim s As System.IO.StringReader = Nothing
        Dim x As XmlTextReader = Nothing

        Try
            Dim deserializer As System.Xml.Serialization.XmlSerializer

            If rootNode = "" Then
                deserializer = New System.Xml.Serialization.XmlSerializer(GetType(T))
            Else
                deserializer = New System.Xml.Serialization.XmlSerializer(GetType(T), New XmlRootAttribute(rootNode))
            End If
            s = New System.IO.StringReader(xml)
            x = New System.Xml.XmlTextReader(s)
            ' With no resolver, the reader fetches no external DTDs or entities while parsing.
            x.XmlResolver = Nothing
            Dim obj As T = CType(deserializer.Deserialize(x), T)

            Return obj
        Catch ex1 As Exception
            ex = ex1
            Return Nothing
        Finally
            If s IsNot Nothing Then s.Close()
            If x IsNot Nothing Then x.Close()
        End Try

    End Function
    ''' <summary>
    ''' Uses T's own root name by passing an empty rootNode.
    ''' </summary>
    Public Shared Function XMLtoGeneric(Of T)(xml As String, Optional ByRef ex As Exception = Nothing) As T
        Return XMLtoGeneric(Of T)(xml, "", ex)
    End Function


    ''' <summary>
    ''' Writes VB source for a class named after the table, with one property per column from the
    ''' table SQL2.SELECT_FROM_TABLE_LIMIT_0 returns. For a table t with columns id (Int32) and name
    ''' (String), it gives Public Class t, Public Property id As Int32, Public Property name As
    ''' String and End Class, on separate lines.
    ''' </summary>
    Public Shared Function CreateGenericClassFromDbTable(ByVal tableName As String, htmlOutput As Boolean) As String
        Dim dt As DataTable = SQL2.SELECT_FROM_TABLE_LIMIT_0(tableName)

        Dim sb As New StringBuilder()

        sb.AppendFormat("Public Class {0}", tableName)
        For Each dc As DataColumn In dt.Columns
            sb.AppendLine()
            sb.AppendFormat("Public Property {0} As {1}", dc.ColumnName, GetSimpleDataType(dc.DataType))
        Next
        sb.AppendLine()
        sb.Append("End Class")

        Dim ret As String = sb.ToString
        If htmlOutput Then
            ' With htmlOutput, each line break becomes <br> so the source shows line by line in a
            ' page.
            ret = Replace(ret, Environment.NewLine, "<br>")
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Byte maps to Boolean, matching CreateItemFromRow, which turns Byte values into Boolean.
    ''' Every other type keeps its CLR short name, such as Int32 or DateTime.
    ''' </summary>
    Private Shared Function GetSimpleDataType(ByVal dataType As Type) As String
        '  (byte with 1/0 values) will be translated to (boolean)
        Select Case dataType
            Case GetType(Byte)
                Return GetType(Boolean).Name
            Case Else
                Return dataType.Name
        End Select
    End Function

    ''' <summary>
    ''' Convert a querysrting to an object that must have properties same as querysting parameters names
    ''' </summary>
    ''' <typeparam name="T">Generic type of output object</typeparam>
    ''' <param name="queryString">Query string parameters to transform</param>
    ''' <returns>An object that must have properties same as parameters names</returns>
    Public Shared Function QueryStringToObject(Of T As {New})(queryString As String, Optional ByVal separator As String = "&") As T
        ' Every public property of T is looked up by name in the parsed query. A missing or
        ' unconvertible value leaves that property as New T() set it, because the Catch below
        ' skips it.
        Dim objT As T = New T()


        If String.IsNullOrEmpty(queryString) Then
            Return objT
        Else
            ' Another separator is rewritten to & before parsing. For example, with ";" the string
            ' a=1;b=2 becomes a=1&b=2, so an & inside a value would split it as well.
            If Not String.Equals(separator, "&") Then
                queryString = Replace(queryString, separator, "&")
            End If
        End If

        ' ParseQueryString URL-decodes names and values, and its lookups ignore the case of names.
        Dim queryStringAsCollection As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(queryString)

        For Each propertyInfo As Reflection.PropertyInfo In GetType(T).GetProperties.ToList

            ' A Nullable(Of X) property is converted as X, since Convert.ChangeType cannot target
            ' Nullable. IIf evaluates both branches, which works here because GetUnderlyingType
            ' returns Nothing for a type that is not nullable.
            Dim propertyInfoType As Type = CType(IIf(IsNullableType(propertyInfo.PropertyType), Nullable.GetUnderlyingType(propertyInfo.PropertyType), propertyInfo.PropertyType), Type)

            ' The values 1 and 0 are rewritten to true and false, because Convert.ChangeType reads
            ' Booleans only from those words (in any case).
            If (propertyInfoType Is GetType(Boolean)) Then
                If (queryStringAsCollection.Item(propertyInfo.Name) = "1") Then
                    queryStringAsCollection.Item(propertyInfo.Name) = "true"
                End If
                If (queryStringAsCollection.Item(propertyInfo.Name) = "0") Then
                    queryStringAsCollection.Item(propertyInfo.Name) = "false"
                End If
            End If

            ' An enum takes the numeric value: ?color=2 sets the member whose value is 2, while a
            ' name such as Red fails CInt and is skipped.
            Try
                'check if property is enum type
                If propertyInfoType.IsEnum Then
                    'convert to enum type
                    propertyInfo.SetValue(objT, [Enum].ToObject(propertyInfoType, CInt(queryStringAsCollection.Item(propertyInfo.Name))), Nothing)
                Else
                    ' Convert.ChangeType parses with the current culture, so decimals and dates
                    ' are read in the server's format.
                    propertyInfo.SetValue(objT, Convert.ChangeType(queryStringAsCollection.Item(propertyInfo.Name), propertyInfoType), Nothing)
                End If
            Catch ex As Exception
                'do nothing for this property
            End Try
        Next

        Return objT
    End Function
    Private Shared Function IsNullableType(ByVal t As Type) As Boolean
        ' True only for a constructed Nullable(Of X), so the open generic definition is compared.
        Return t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(Nullable(Of ))
    End Function


End Class
