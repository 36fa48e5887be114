' Looks up geolocation data for an IP address from three web services, each wrapped in its own
' nested class with a GetGeoIpInfo function and its own GeoIpInfo result type. The first two build
' a request URL from the address, fetch it through HTTP.ReadFromURL with a timeout, and map the
' XML reply onto GeoIpInfo through XmlElement names under a "Response" root. The third loads the
' reply with XDocument and copies the elements by hand. After a failure they handle, the lookups
' return an object whose properties are left at their defaults rather than Nothing.
Imports System.Xml.Serialization
Public Class wsGeoIP


#Region "*** http://ip-json.rhcloud.com/ *** DO NOT USE IT BY PROGRAMMATIC INTERROGATIONS (bans ip address) ***"

    'Same than FreeGeoIP
    Public Class RHCloud___DO_NOT_USE_IT
        ''' <summary>
        ''' ipAddress is appended to the URL as given. The status variable is passed to ReadFromURL
        ''' and tested afterwards, and only OK leads to parsing, with the parsed object recording
        ''' that status. Otherwise the fresh object comes back with every property at its default,
        ''' HttpRequestStatusCode included.
        ''' </summary>
        Public Shared Function GetGeoIpInfo(ByVal ipAddress As String, timeout As Integer) As GeoIpInfo
            Dim geoIp As New GeoIpInfo

            Dim address As String = "http://ip-json.rhcloud.com/xml/" & ipAddress
            Dim statusCode As Net.HttpStatusCode = Net.HttpStatusCode.OK
            Try
                Dim response As String = HTTP.ReadFromURL(statusCode, address, timeout)
                If statusCode = Net.HttpStatusCode.OK Then
                    geoIp = Data.XMLtoGeneric(Of GeoIpInfo)(response, "Response", Nothing)
                    geoIp.HttpRequestStatusCode = statusCode
                End If
            Catch ex As Exception
                ' Any exception from the request or the parsing, including a Nothing parse result
                ' reaching the property assignment, yields an empty object carrying the status as
                ' it stood when the failure happened.
                geoIp = New GeoIpInfo With {.HttpRequestStatusCode = statusCode}
            End Try

            Return geoIp
        End Function


        ''' <summary>
        ''' Property bindings follow this service's lower-case element names. HttpRequestStatusCode
        ''' is assigned by GetGeoIpInfo after parsing, which overwrites whatever parsing left there.
        ''' </summary>
        Public Class GeoIpInfo

            Public Property HttpRequestStatusCode As Net.HttpStatusCode

            ''' <summary>
            ''' The address comes from the "q" element.
            ''' </summary>
            <XmlElement("q")>
            Public Property IP() As String

            <XmlElement("country_code")>
            Public Property CountryCode() As String

            <XmlElement("country_name")>
            Public Property CountryName() As String

            <XmlElement("region")>
            Public Property RegionCode() As String

            <XmlElement("region_name")>
            Public Property RegionName() As String

            <XmlElement("city")>
            Public Property City() As String

            <XmlElement("postal_code")>
            Public Property ZipCode() As String

            <XmlElement("latitude")>
            Public Property Latitude() As Double

            <XmlElement("longitude")>
            Public Property Longitude() As Double
        End Class

    End Class

#End Region

#Region "*** http://www.freegeoip.app/ (previously freegeoip.net) ***"

    Public Class FreeGeoIP

        ''' <summary>
        ''' Same flow as the class above, sent over HTTPS to a different service and read with the
        ''' element names declared in this class's GeoIpInfo.
        ''' </summary>
        Public Shared Function GetGeoIpInfo(ByVal ipAddress As String, timeout As Integer) As GeoIpInfo
            Dim geoIp As New GeoIpInfo

            Dim address As String = "https://www.freegeoip.app/xml/" & ipAddress
            Dim statusCode As Net.HttpStatusCode = Net.HttpStatusCode.OK
            Try
                Dim response As String = HTTP.ReadFromURL(statusCode, address, timeout)
                If statusCode = Net.HttpStatusCode.OK Then
                    geoIp = Data.XMLtoGeneric(Of GeoIpInfo)(response, "Response", Nothing)
                    geoIp.HttpRequestStatusCode = statusCode
                End If
            Catch ex As Exception
                geoIp = New GeoIpInfo With {.HttpRequestStatusCode = statusCode}
            End Try

            Return geoIp
        End Function


        ''' <summary>
        ''' Element names match the property names one to one, in PascalCase.
        ''' </summary>
        Public Class GeoIpInfo

            Public Property HttpRequestStatusCode As Net.HttpStatusCode

            <XmlElement("IP")>
            Public Property IP() As String

            <XmlElement("CountryCode")>
            Public Property CountryCode() As String

            <XmlElement("CountryName")>
            Public Property CountryName() As String

            <XmlElement("RegionCode")>
            Public Property RegionCode() As String

            <XmlElement("RegionName")>
            Public Property RegionName() As String

            <XmlElement("City")>
            Public Property City() As String

            <XmlElement("ZipCode")>
            Public Property ZipCode() As String

            <XmlElement("Latitude")>
            Public Property Latitude() As Double

            <XmlElement("Longitude")>
            Public Property Longitude() As Double
        End Class

    End Class

#End Region

#Region "*** http://www.freegeoip.net/ *** DO NOT USE IT BY PROGRAMMATIC INTERROGATIONS (bans ip address) ***"

    Public Class FreeGeoIP___DO_NOT_USE_IT

        ''' <summary>
        ''' Unlike the other lookups, this one takes no timeout and loads the URL outside the Try,
        ''' so network or parse failures from XDocument.Load reach the caller.
        ''' </summary>
        Public Shared Function GetGeoIpInfo(ByVal ipAddress As String) As GeoIpInfo
            Dim freeGeoIpUrl As String = "http://www.freegeoip.net/xml/" & ipAddress
            Dim xDoc As XDocument = XDocument.Load(freeGeoIpUrl)

            Try
                ' A missing Response root leaves root as Nothing, and the first member access
                ' throws and is caught below as an empty result. A missing child element instead
                ' gives Nothing from the Value extension, which reads the first matching element.
                Dim root As XElement = xDoc.Elements("Response").FirstOrDefault
                Return New GeoIpInfo With {
                    .IP = root.Elements("IP").Value,
                    .CountryCode = root.Elements("CountryCode").Value,
                    .CountryName = root.Elements("CountryName").Value,
                    .RegionCode = root.Elements("RegionCode").Value,
                    .RegionName = root.Elements("RegionName").Value,
                    .City = root.Elements("City").Value,
                    .ZipCode = root.Elements("ZipCode").Value,
                    .TimeZone = root.Elements("TimeZone").Value,
                    .Latitude = Common.StringToDouble(root.Elements("Latitude").Value),
                    .Longitude = Common.StringToDouble(root.Elements("Longitude").Value),
                    .MetroCode = root.Elements("MetroCode").Value
                }
            Catch ex As Exception
                ' HttpRequestStatusCode is left at its default both here and on the success path.
                Return New GeoIpInfo
            End Try
        End Function

        ''' <summary>
        ''' Adds TimeZone and MetroCode, which the other two result types lack.
        ''' </summary>
        Public Class GeoIpInfo
            Public Property HttpRequestStatusCode As Net.HttpStatusCode
            Public Property IP() As String
            Public Property CountryCode() As String
            Public Property CountryName() As String
            Public Property RegionCode() As String
            Public Property RegionName() As String
            Public Property City() As String
            Public Property ZipCode() As String
            Public Property TimeZone() As String
            Public Property Latitude() As Double
            Public Property Longitude() As Double
            Public Property MetroCode() As String
        End Class

    End Class

#End Region

End Class
