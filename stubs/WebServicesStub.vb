' Stands in for the ECB's daily reference rates server and the GeoIP XML service, which can't
' be reached here. It answers as an HTTP proxy would, at the port given on its command line:
' point http_proxy (or WebRequest.DefaultWebProxy) at 127.0.0.1 and that port.
Public Module WebServicesStub

    Private ReadOnly Fields() As String = {"CountryCode", "CountryName", "RegionCode", "RegionName", "City", "ZipCode", "TimeZone", "Latitude", "Longitude", "MetroCode"}

    Sub Main(ByVal args() As String)

        Dim listener As New HttpListener
        listener.Prefixes.Add(String.Format("http://*:{0}/", args(0)))
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext
            Dim path As String = context.Request.Url.AbsolutePath
            Dim doc As XDocument = Nothing
            If path = "/stats/eurofxref/eurofxref-daily.xml" Then
                doc = Rates()
            ElseIf path.StartsWith("/xml/") Then
                Dim address As String = Uri.UnescapeDataString(path.Substring(5))
                doc = Location(If(address = "", context.Request.RemoteEndPoint.Address.ToString, address))
            End If
            If doc Is Nothing Then
                context.Response.StatusCode = 404
            Else
                context.Response.ContentType = "text/xml"
                doc.Save(context.Response.OutputStream)
            End If
            context.Response.Close()
        Loop

    End Sub

    Private Function Rows(ByVal fileName As String) As IEnumerable(Of String())

        Return From line In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName))
               Where Not line.StartsWith("#") Select line.Split(","c)

    End Function

    Private Function Rates() As XDocument

        Dim eurofxref As XNamespace = "http://www.ecb.int/vocabulary/2002-08-01/eurofxref"
        ' In this stub the time attribute is today's date on every call and the rates come from
        ' rates.csv in the base directory, while the real daily file is dated with the last
        ' published fixing, which differs from today on weekends and holidays.
        Return New XDocument(
            <gesmes:Envelope xmlns:gesmes="http://www.gesmes.org/xml/2002-08-01">
                <gesmes:subject>Reference rates</gesmes:subject>
                <%= New XElement(eurofxref + "Cube", New XElement(eurofxref + "Cube", New XAttribute("time", Today.ToString("yyyy-MM-dd")),
                    From row In Rows("rates.csv") Select New XElement(eurofxref + "Cube", New XAttribute("currency", row(0)), New XAttribute("rate", row(1))))) %>
            </gesmes:Envelope>)

    End Function

    ''' <summary>
    ''' Nothing for text that is no IPv4 address; an address in no range gets empty children.
    ''' </summary>
    Private Function Location(ByVal address As String) As XDocument

        Dim ip As IPAddress = Nothing
        If Not IPAddress.TryParse(address, ip) OrElse ip.AddressFamily <> Sockets.AddressFamily.InterNetwork OrElse ip.ToString <> address Then Return Nothing
        Dim number As Long = ToNumber(address)
        Dim found As String() = (From row In Rows("ranges.csv")
                                 Where ToNumber(row(0)) <= number AndAlso number <= ToNumber(row(1))).FirstOrDefault
        Return New XDocument(<Response><IP><%= address %></IP>
                                 <%= From i In Enumerable.Range(0, Fields.Length) Select New XElement(Fields(i), If(found Is Nothing, "", found(i + 2))) %>
                             </Response>)

    End Function

    Private Function ToNumber(ByVal address As String) As Long

        Return IPAddress.Parse(address).GetAddressBytes.Aggregate(0L, Function(n, b) n * 256 + b)

    End Function

End Module
