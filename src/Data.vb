Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Partial Public Class Data
    ' One serializer for each list item type: a serializer built with extra types is not cached by the framework.
    Private Shared ReadOnly ArrayListSerializers As New System.Collections.Concurrent.ConcurrentDictionary(Of Type, XmlSerializer)

    ' <param name="xmlStream">Stream of type FileStream or MemoryStream</param>
    Public Shared Function XmlToDataset(ByVal xmlStream As Stream) As DataSet
        Dim ds As New DataSet()
        Dim strmR As New StreamReader(xmlStream)

        Try
            ds.ReadXml(strmR)
        Catch
            Throw
        Finally
            strmR.Close()
            strmR.Dispose()
        End Try
        Return ds
    End Function

    Public Shared Function XmlToDataset(ByVal xmlPath As String) As DataSet
        Dim XMLStream As New FileStream(xmlPath, FileMode.Open, FileAccess.Read)
        Dim ret As System.Data.DataSet = XmlToDataset(XMLStream)

        XMLStream.Close()
        XMLStream.Dispose()
        Return ret
    End Function

    ''' <summary>
    ''' Serializes a List or ArrayList object to an XML string.
    ''' </summary>
    ''' <param name="list">ArrayList or List object to serialize.</param>
    ''' <returns>XML string representing the object's state</returns>
    Public Shared Function SerializeArrayList(ByVal list As ArrayList, ByVal typeofListObjects As Type) As String
        Dim xmlDoc As New XmlDocument()

        'Types the XML serializer must know about
        Dim extraTypes(0) As Type

        extraTypes(0) = typeofListObjects

        Dim ser As XmlSerializer = ArrayListSerializers.GetOrAdd(typeofListObjects, Function(t) New XmlSerializer(GetType(ArrayList), extraTypes))

        Dim ms As New MemoryStream()

        Try
            'Serialize List to memory stream
            ser.Serialize(ms, list)
            'Read Memory Stream from beginning
            ms.Position = 0

            'Create an XML doc from the XML data in the memory stream.
            xmlDoc.Load(ms)
            'Return the XML data in string format.
            Return xmlDoc.InnerXml
        Catch
            Throw

        Finally
            'Clean up.
            ms.Close()
            ms.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deserializes an XML string and creates an ArrayList
    ''' </summary>
    ''' <param name="serializedData">The serialized collection of objects</param>
    ''' <returns>An ArrayList of the deserialized objects</returns>
    Public Shared Function DeSerializeArrayList(ByVal serializedData As String, ByVal typeofListObjects As Type) As ArrayList
        Dim result As New ArrayList()
        'Types the XML serializer must know about
        Dim extraTypes(0) As Type

        extraTypes(0) = typeofListObjects

        Dim ser As XmlSerializer = ArrayListSerializers.GetOrAdd(typeofListObjects, Function(t) New XmlSerializer(GetType(ArrayList), extraTypes))
        Dim reader As XmlReader = XmlReader.Create(New StringReader(serializedData))

        Try
            'Deserialize XML into object.
            Dim obj As Object = ser.Deserialize(reader)
            result = DirectCast(obj, ArrayList)
        Catch
            Throw
        Finally
            'Clean up.
            reader.Close()
        End Try

        Return result
    End Function


End Class
