''' <summary>
''' Starts the stub that stands in for both servers and sends the process's web requests to it
''' as their proxy.
''' </summary>
Public Class WebServicesTests

    ''' <summary>
    ''' Runs once before the class's first test, so one stub and one proxy setting serve every test.
    ''' </summary>
    Shared Sub New()
        ' Port 0 lets the system pick a free port, which is read back and released so the stub's
        ' listener can bind it.
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        Dim stub As New Threading.Thread(Sub() WebServicesStub.Main({port.ToString}))
        ' Background, so the stub's endless request loop does not keep the test process alive.
        stub.IsBackground = True
        stub.Start()
        ' Gives the listener time to start before the first request arrives.
        Threading.Thread.Sleep(500)
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", port)
    End Sub

    <Fact>
    Public Sub GetExchangesReadsTheDaysRatesWhateverTheCulture()
        ' de-DE writes decimals with a comma, so the same rates are expected under both cultures;
        ' the thread's culture is put back afterwards.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        For Each name As String In {"en-US", "de-DE"}
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(name)
            Dim rates As List(Of wsECBExchange.ReferenceRate) = wsECBExchange.GetExchanges
            Assert.Equal({"USD", "JPY", "GBP", "CHF"}, rates.Select(Function(r) r.Currency))
            Assert.Equal({1.0876, 162.45, 0.8573, 0.9412}, rates.Select(Function(r) r.Rate))
        Next
        Threading.Thread.CurrentThread.CurrentCulture = culture
    End Sub

    <Fact>
    Public Sub GetGeoIpInfoLocatesAnAddress()
        Dim known As wsGeoIP.GeoIpInfo = wsGeoIP.GetGeoIpInfo("81.2.69.160")
        Assert.Equal({"81.2.69.160", "GB", "United Kingdom", "ENG", "England", "London", "EC1A", "Europe/London", ""},
                     {known.IP, known.CountryCode, known.CountryName, known.RegionCode, known.RegionName, known.City, known.ZipCode, known.TimeZone, known.MetroCode})
        Assert.Equal({51.5142, -0.0931}, {known.Latitude, known.Longitude})
        ' This address is expected to fall in no range, so the stub sends empty elements, which
        ' should read as empty strings and zero coordinates.
        Dim unknown As wsGeoIP.GeoIpInfo = wsGeoIP.GetGeoIpInfo("1.2.3.4")
        Assert.Equal({"1.2.3.4", "", ""}, {unknown.IP, unknown.City, unknown.CountryCode})
        Assert.Equal({0.0, 0.0}, {unknown.Latitude, unknown.Longitude})
        ' The stub answers 404 for text that is no IPv4 address, and the web request raises that
        ' as a WebException.
        Assert.Throws(Of Net.WebException)(Function() wsGeoIP.GetGeoIpInfo("no-address"))
    End Sub

End Class
