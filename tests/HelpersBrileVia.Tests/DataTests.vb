Imports System.IO
Imports System.Text

Public Class DataTests
    ''' <summary>
    ''' Serializable lets the object and list serializers below handle Person. Measure lacks it and
    ''' is used only for mapping.
    ''' </summary>
    <Serializable>
    Public Class Person
        Public Property Name As String
        Public Property Age As Integer
        Public Property Active As Boolean
        Public Property Gender As Enums.GenderType
    End Class

    ''' <summary>
    ''' Its Long and nullable members test conversions that Person cannot: values beyond Int32, and
    ''' numbers and enums that can be Nothing.
    ''' </summary>
    Public Class Measure
        Public Property Size As Long
        Public Property Score As Integer?
        Public Property Mood As Enums.GenderType?
    End Class

    ''' <summary>
    ''' A new DataSet per call keeps the serializers from sharing an instance. It holds table
    ''' "people" with one String column "name" and one row "Ann".
    ''' </summary>
    Private Shared Function SampleDataSet() As DataSet
        Dim ds As New DataSet("root")
        Dim dt As DataTable = ds.Tables.Add("people")
        dt.Columns.Add("name", GetType(String))
        dt.Rows.Add("Ann")
        Return ds
    End Function

    <Fact>
    Public Sub J10_DataSet_BinaryBackup_RoundTrip()
        Dim tripleDes As Byte() = Data.SerializeDataset(SampleDataSet(), True, "key")
        Assert.Equal("Ann", Data.DeserializeDataset(tripleDes, True, "key").Tables("people").Rows(0)("name"))
        ' A wrong key gives Nothing rather than an exception.
        Assert.Null(Data.DeserializeDataset(tripleDes, True, "other"))
        ' With encryption off the round trip works without a key, and the table is read back by
        ' index instead of by name.
        Assert.Equal("Ann", Data.DeserializeDataset(Data.SerializeDataset(SampleDataSet(), False, ""), False, "").Tables(0).Rows(0)(0))

        ' The BACKUP_ pair keeps the same contract: a round trip, Nothing on a wrong key, and a
        ' plain mode.
        Dim ninja As Byte() = Data.BACKUP_SerializeDataset(SampleDataSet(), True, "key")
        Assert.Equal("Ann", Data.BACKUP_DeserializeDataset(ninja, True, "key").Tables("people").Rows(0)("name"))
        Assert.Null(Data.BACKUP_DeserializeDataset(ninja, True, "other"))
        Assert.Equal("Ann", Data.BACKUP_DeserializeDataset(Data.BACKUP_SerializeDataset(SampleDataSet(), False, ""), False, "").Tables(0).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub J11_Object_And_List_Serialization()
        Dim err As String = ""
        ' err is passed ByRef. It stays empty on success and receives a message when deserializing
        ' fails.
        Dim buffer As Byte() = Data.SerializeObject(err, New Person With {.Name = "Ann", .Age = 30}, "key")
        Assert.Equal("", err)
        Assert.Equal("Ann", CType(Data.DeserializeObject(err, buffer, "key"), Person).Name)
        Assert.Null(Data.DeserializeObject(err, buffer, "wrong"))
        Assert.StartsWith("ERROR; could not deserialize object ", err)

        Dim person As Person = Data.DeserializeObject(Of Person)(Data.SerializeObject(New Person With {.Age = 7}, True, "key"), True, "key")
        Assert.Equal(7, person.Age)
        Assert.Null(Data.DeserializeObject(Of Person)(Data.SerializeObject(New Person, True, "key"), True, "wrong"))
        ' Value types go through the generic pair as well, so 5 comes back as an Integer.
        Assert.Equal(5, Data.DeserializeObject(Of Integer)(Data.SerializeObject(5, False, ""), False, ""))

        Dim list As New List(Of Person) From {New Person With {.Name = "A"}, New Person With {.Name = "B"}}
        Dim listBuffer As Byte() = Data.SerializeList(list, True, "key")
        Assert.Equal({"A", "B"}, Data.DeserializeList(Of Person)(listBuffer, True, "key").Select(Function(p) p.Name).ToArray())
        ' A wrong key gives an empty list, not Nothing as the single-object methods do.
        Assert.Empty(Data.DeserializeList(Of Person)(listBuffer, True, "wrong"))
        Assert.Equal(2, Data.DeserializeList(Of Person)(Data.SerializeList(list, False, ""), False, "").Count)
    End Sub

    <Fact>
    Public Sub J12_XmlToDataSet_And_ArrayList()
        Dim xml As String = "<root><item><id>1</id><name>one</name></item><item><id>2</id><name>two</name></item></root>"
        ' Repeated <item> elements become a table named "item" with one row each, so there are two
        ' rows here.
        Dim ds As DataSet = Data.XmlToDataset(New MemoryStream(Encoding.UTF8.GetBytes(xml)))
        Assert.Equal(2, ds.Tables("item").Rows.Count)
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path, xml)
        Assert.Equal("two", Data.XmlToDataset(path).Tables("item").Rows(1)("name"))
        ' Malformed XML is not caught: the XmlException reaches the caller.
        Assert.ThrowsAny(Of System.Xml.XmlException)(Function() Data.XmlToDataset(New MemoryStream(Encoding.UTF8.GetBytes("not xml"))))

        Dim serialized As String = Data.SerializeArrayList(New ArrayList From {"a", "b"}, GetType(String))
        Assert.Equal(New ArrayList From {"a", "b"}, Data.DeSerializeArrayList(serialized, GetType(String)))
    End Sub

    <Fact>
    Public Sub J13_GenericToXml_And_Back()
        Dim doc As System.Xml.XmlDocument = Data.GenericToXML(New Person With {.Name = "Ann", .Age = 3}, "person")
        Assert.Equal("person", doc.DocumentElement.Name)
        Assert.Equal("Ann", Data.XMLtoGeneric(Of Person)(doc.OuterXml, "person").Name)
        ' Without a root name argument, an element named after the class is still read.
        Assert.Equal(3, Data.XMLtoGeneric(Of Person)("<Person><Age>3</Age></Person>").Age)

        Dim ex As Exception = Nothing
        ' The overload with an Exception argument returns Nothing on bad XML and hands the error
        ' back through ex.
        Assert.Null(Data.XMLtoGeneric(Of Person)("<broken", "person", ex))
        Assert.NotNull(ex)
    End Sub

    <Fact>
    Public Sub J14_Row_And_List_Mapping()
        Dim table As DataTable = Data.ListToDataTable(New List(Of Person) From {New Person With {.Name = "Ann", .Age = 30, .Active = True}}, "people")
        Assert.Equal("people", table.TableName)
        Dim back As Person = Data.DataTableToList(Of Person)(table)(0)
        Assert.Equal("Ann", back.Name)
        Assert.Equal(30, back.Age)
        Assert.True(back.Active)

        Dim raw As New DataTable()
        raw.Columns.Add("Age", GetType(Long))
        raw.Columns.Add("Active", GetType(Byte))
        raw.Rows.Add(41L, CByte(1))
        ' Columns are converted to the property types: Long 41 becomes Integer 41, and Byte 1
        ' becomes True.
        Dim mapped As Person = Data.DataRowToGeneric(Of Person)(raw.Rows(0))
        Assert.Equal(41, mapped.Age)
        Assert.True(mapped.Active)

        ' Pairs are "key=value" split by the given separator, and the enum is passed as its
        ' integer value.
        Dim fromQuery As Person = Data.QueryStringToObject(Of Person)("Name=Bob;Age=12;Active=1;Gender=" & CInt(Enums.GenderType.Female), ";")
        Assert.Equal("Bob", fromQuery.Name)
        Assert.Equal(12, fromQuery.Age)
        Assert.True(fromQuery.Active)
        Assert.Equal(Enums.GenderType.Female, fromQuery.Gender)
        ' With a single pair no separator is needed, and "0" maps to False.
        Assert.False(Data.QueryStringToObject(Of Person)("Active=0").Active)

        ' A nullable Integer holding 5 becomes a plain 5 in the column.
        Assert.Equal(5, Data.ListToDataTable(New List(Of Measure) From {New Measure With {.Score = 5}}, "m").Rows(0)("Score"))
        Dim big As New DataTable()
        big.Columns.Add("Size", GetType(Long))
        big.Rows.Add(5000000000L)
        ' 5,000,000,000 exceeds Int32.MaxValue (2,147,483,647), so the Long must be mapped without
        ' passing through Integer.
        Assert.Equal(5000000000L, Data.DataRowToGeneric(Of Measure)(big.Rows(0)).Size)
        ' A nullable enum property is filled from the integer text too.
        Assert.Equal(Enums.GenderType.Female, Data.QueryStringToObject(Of Measure)("Mood=" & CInt(Enums.GenderType.Female)).Mood)
    End Sub

    <Fact>
    Public Sub J15_ReadDataSet_RendersTables()
        Dim rendered As String = Global.HelpersBrileVia.HTML.RenderControl(Data.ReadDataSet(SampleDataSet()))
        Assert.Contains("people", rendered)
        Assert.Contains("<td>Ann</td>", rendered)
        ' An empty DataSet renders a "No data found!" message instead of tables.
        Assert.Contains("No data found!", Global.HelpersBrileVia.HTML.RenderControl(Data.ReadDataSet(New DataSet())))
    End Sub
End Class
