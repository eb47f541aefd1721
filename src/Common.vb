Public Class Common

    Public Shared Function NewGUID(ByVal length As Integer) As String

        ' The key is the first characters of a new GUID written without dashes.
        Return Guid.NewGuid.ToString("N").Substring(0, length)

    End Function

    Public Shared Function StringToDouble(ByVal text As String) As Double

        ' A missing or empty value gives 0. The services write numbers with a dot whatever the
        ' machine's culture, and text that is no number throws.
        If text = "" Then Return 0
        Return Double.Parse(text, Globalization.CultureInfo.InvariantCulture)

    End Function

End Class
