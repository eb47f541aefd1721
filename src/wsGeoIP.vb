' Queries a geolocation web service for an IP address and maps the fields of its XML response onto
' a GeoIpInfo.
Imports System.Xml.Linq

Public Class wsGeoIP

    Private Const requURI As String = "http://www.freegeoip.net/xml/"

    Public Class GeoIpInfo

        Public Property IP() As String
        Public Property CountryCode() As String
        Public Property CountryName As String
        Public Property RegionCode() As String
        Public Property RegionName() As String
        Public Property City() As String
        Public Property ZipCode() As String
        Public Property TimeZone() As String
        Public Property Latitude() As Double
        Public Property Longitude() As Double
        Public Property MetroCode() As String

    End Class

    Public Shared Function GetGeoIpInfo(ByVal ipAddress As String) As GeoIpInfo

        ' The load is outside the Try, so network and parse errors reach the caller; a missing
        ' Response element inside the Try instead yields an empty GeoIpInfo.
        Dim xDoc As XDocument = XDocument.Load(requURI & ipAddress)

        Try

            Dim xel = (From c1 In xDoc.<Response>
                       Select c1).FirstOrDefault

            Dim GeoIpInfo As New GeoIpInfo
            ' A child element that is absent from the response sets its field to Nothing rather
            ' than failing, because Value on an empty element sequence returns Nothing.
            GeoIpInfo.IP = xel.<IP>.Value
            GeoIpInfo.CountryCode = xel.<CountryCode>.Value
            GeoIpInfo.CountryName = xel.<CountryName>.Value
            GeoIpInfo.RegionCode = xel.<RegionCode>.Value
            GeoIpInfo.RegionName = xel.<RegionName>.Value
            GeoIpInfo.City = xel.<City>.Value
            GeoIpInfo.ZipCode = xel.<ZipCode>.Value
            GeoIpInfo.TimeZone = xel.<TimeZone>.Value
            GeoIpInfo.Latitude = Common.StringToDouble(xel.<Latitude>.Value)
            GeoIpInfo.Longitude = Common.StringToDouble(xel.<Longitude>.Value)
            GeoIpInfo.MetroCode = xel.<MetroCode>.Value
            Return GeoIpInfo

        Catch ex As Exception
            Return New GeoIpInfo
        End Try

    End Function

End Class
