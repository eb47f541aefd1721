' Downloads the daily euro reference-rate feed and turns each currency entry into a ReferenceRate.
' The XML imports bind the ns1 and ns2 prefixes to the feed's namespaces so the axis properties
' below can match its elements.
Imports System.Xml.Linq
Imports <xmlns:ns1="http://www.gesmes.org/xml/2002-08-01">
Imports <xmlns:ns2="http://www.ecb.int/vocabulary/2002-08-01/eurofxref">

Public Class wsECBExchange

    Private Const ECBUri As String = "http://www.ecb.europa.eu/stats/eurofxref/eurofxref-daily.xml"

    Public Class ReferenceRate

        Public Property Currency() As String

        Public Property Rate() As Double

    End Class

    Public Shared Function GetExchanges() As List(Of ReferenceRate)

        Dim L As New List(Of ReferenceRate)

        Dim xDoc As XDocument = XDocument.Load(ECBUri)

        ' The first Cube nested two levels down is the dated block; its child Cubes carry currency
        ' and rate attributes.
        Dim xel = (From c1 In xDoc.<ns1:Envelope>.<ns2:Cube>.<ns2:Cube> Select c1).FirstOrDefault

        ' Load errors propagate to the caller, but an error while reading entries is swallowed, so
        ' the list returned holds only the rates read before it.
        Try

            For Each xel2 As XElement In xel.<ns2:Cube>
                Dim ReferenceRate As New ReferenceRate
                ReferenceRate.Currency = xel2.@<currency>
                ReferenceRate.Rate = Common.StringToDouble(xel2.@<rate>)
                L.Add(ReferenceRate)
            Next

        Catch ex As Exception

        End Try

        Return L

    End Function

End Class
