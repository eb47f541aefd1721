' The library's example: prints the day's ECB reference rates, then the GeoIP information of
' each address given on the command line.
Module Example

    Sub Main(ByVal args() As String)

        For Each rate As wsECBExchange.ReferenceRate In wsECBExchange.GetExchanges
            Console.WriteLine("{0} {1}", rate.Currency, rate.Rate)
        Next
        For Each address As String In args
            Dim info As wsGeoIP.GeoIpInfo = wsGeoIP.GetGeoIpInfo(address)
            Console.WriteLine("{0}: {1}, {2}, {3} ({4}, {5})", info.IP, info.City, info.RegionName, info.CountryName, info.Latitude, info.Longitude)
        Next

    End Sub

End Module
