' Fetches the European Central Bank daily euro reference rates as XML and deserializes them into
' EcbEnvelope. It then flattens the first date's entries into a list of ReferenceRate. Download,
' HTTP and parse failures yield an empty list, not an exception.
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.Hosting.HostingEnvironment
Imports System.Net
Imports System.Xml
Imports System.Xml.Serialization

Public Class wsECBExchange

    Public Const GesmesNameSpace As String = "http://www.gesmes.org/xml/2002-08-01"
    Public Const EcbNameSpace As String = "http://www.ecb.int/vocabulary/2002-08-01/eurofxref"
    Private Const serviceURI As String = "http://www.ecb.europa.eu/stats/eurofxref/eurofxref-daily.xml"

    ''' <summary>
    ''' Only an OK status leads to parsing. Otherwise, or if XMLtoGeneric throws or returns Nothing,
    ''' the guard below skips the loop and an empty list is returned.
    ''' </summary>
    Public Shared Function GetExchanges() As List(Of ReferenceRate)

        Dim result As New List(Of ReferenceRate)
        Dim ecbEnvelope As New EcbEnvelope

        Try

            Dim status As HttpStatusCode = HttpStatusCode.OK
            Dim contents As String
            contents = HTTP.ReadFromURL(status, serviceURI, 3)
            If status = HttpStatusCode.OK Then
                Dim valError As Exception = Nothing
                ecbEnvelope = Data.XMLtoGeneric(Of EcbEnvelope)(contents, valError)
            End If

        Catch ex As Exception

        End Try


        If ecbEnvelope IsNot Nothing AndAlso ecbEnvelope.CubeRootEl IsNot Nothing AndAlso ecbEnvelope.CubeRootEl.Count > 0 Then
            ' Only one Time stamp. 
            For Each cubeItem In ecbEnvelope.CubeRootEl.Item(0).CubeItems
                result.Add(New ReferenceRate With {.Currency = cubeItem.Currency, .Rate = CDbl(cubeItem.Rate)})
            Next
        End If

        Return result


    End Function


    ''' <summary>
    ''' Maps the envelope: an outer Cube in the ECB namespace holds one Cube per date. Each of those
    ''' holds Cube elements with currency and rate attributes.
    ''' </summary>
    <XmlRoot("Envelope", Namespace:=GesmesNameSpace)>
    Public Class EcbEnvelope

        <XmlElement("Sender", Namespace:=GesmesNameSpace)>
        Public Property Sender As EcbSender

        <XmlElement("subject", Namespace:=GesmesNameSpace)>
        Public Property EcbSubject As String

        <XmlArray("Cube", Namespace:=EcbNameSpace), XmlArrayItem("Cube")>
        Public Property CubeRootEl As List(Of CubeRoot)

        Public Class EcbSender
            <XmlElement("name")>
            Public Property Name As String
        End Class

        Public Class CubeRoot
            <XmlAttribute("time")>
            Public Property Time As String
            <XmlElement("Cube")>
            Public Property CubeItems As List(Of CubeItem)

            Public Class CubeItem
                <XmlAttribute("currency")>
                Public Property Currency As String
                <XmlAttribute("rate")>
                Public Property RateStr As String
                ''' <summary>
                ''' Not serialized; derived from RateStr via Common.StringToDouble, and then
                ''' converted to Double by CDbl in GetExchanges.
                ''' </summary>
                <XmlIgnore>
                Public ReadOnly Property Rate As Decimal
                    Get
                        Return Common.StringToDouble(RateStr)
                    End Get
                End Property
            End Class

        End Class

    End Class

    ''' <summary>
    ''' Flat result type: one currency code and its rate against the euro.
    ''' </summary>
    Public Class ReferenceRate
        Public Property Currency As String
        Public Property Rate As Double
    End Class

End Class
