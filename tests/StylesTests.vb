''' <summary>
''' A page that registers a CSS block, a stylesheet link and a favicon in OnLoad is rendered once
''' through PageHost, and the tests compare that head with the tag strings Styles' own builders
''' return. PageHost.Head is lazy, so the temporary site is built and the page rendered at most once
''' for all tests that read it. The registrations run before MyBase.OnLoad in the order block, file,
''' favicon, and the favicon test relies on that order.
''' </summary>
Public Class StylePage
    Inherits UI.Page

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Styles.RegisterStyleBlock(New Text.StringBuilder("b{color:red}"))
        Styles.RegisterStyleFile(Me, "site.css")
        Styles.RegisterFavIcon(Me, "favicon.ico")
        MyBase.OnLoad(e)
    End Sub

End Class

''' <summary>
''' Renders the page once in-process through Mono's ASP.NET runtime, in the application domain that
''' ApplicationHost makes for the page's folder, and keeps its head.
''' </summary>
Public Class PageHost
    Inherits MarshalByRefObject

    Public Shared ReadOnly Head As New Lazy(Of String)(
        Function()
            Dim dir As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(Path.Combine(dir, "bin"))
            ' Copies the test assembly, the one holding Styles and xUnit's into bin, the folder
            ' the new application domain loads its assemblies from, so the page's base class and
            ' what it references can be resolved there.
            For Each t As Type In {GetType(PageHost), GetType(Styles), GetType(FactAttribute)}
                File.Copy(t.Assembly.Location, Path.Combine(dir, "bin", Path.GetFileName(t.Assembly.Location)))
            Next
            ' The Inherits name must match StylePage's full name in the test assembly, and the
            ' server-side head is what the registrations are expected to add their tags to.
            File.WriteAllText(Path.Combine(dir, "page.aspx"), "<%@ Page Inherits=""HelpersBrileVia.Tests.StylePage"" %><html><head runat=""server""><title>t</title></head><body></body></html>")
            ' The PageHost comes back as a proxy to an instance in the new domain, which is why
            ' the class derives from MarshalByRefObject; Render then runs there.
            Dim host As PageHost = Hosting.ApplicationHost.CreateApplicationHost(GetType(PageHost), "/", dir)
            Dim html As String = host.Render("page.aspx")
            ' Only the text before </head> is kept, so a tag expected at the head's end must be
            ' the last thing in this string.
            Return html.Substring(0, html.IndexOf("</head>"))
        End Function)

    Public Function Render(ByVal page As String) As String
        Dim writer As New StringWriter
        HttpRuntime.ProcessRequest(New Hosting.SimpleWorkerRequest(page, "", writer))
        Return writer.ToString
    End Function

End Class

Public Class StylesTests

    <Fact>
    Public Sub SetStyleTagWrapsTheCssInAStyleTag()
        ' The tag lines are separated by a lone carriage return, not CR LF, and the closing tag
        ' gets no tab.
        Dim expected As String = vbCr & vbTab & "<style type=""text/css"" rel=""stylesheet"">" & vbCr & vbTab & "b{color:red}" & vbCr & "</style>"
        Assert.Equal(expected, Styles.SetStyleTag("b{color:red}"))
        Assert.Equal(expected, Styles.SetStyleTag(New Text.StringBuilder("b{color:red}")))
    End Sub

    <Fact>
    Public Sub SetStyleFileTagLinksTheStylesheet()
        Assert.Equal(vbCr & vbTab & "<link href=""site.css"" rel=""stylesheet"" type=""text/css"" />", Styles.SetStyleFileTag("site.css"))
    End Sub

    <Fact>
    Public Sub RegisterStyleBlockAppendsToTheCurrentPageHead()
        Assert.Contains(Styles.SetStyleTag("b{color:red}"), PageHost.Head.Value)
    End Sub

    <Fact>
    Public Sub RegisterStyleFileAppendsToThePageHead()
        Assert.Contains(Styles.SetStyleFileTag("site.css"), PageHost.Head.Value)
    End Sub

    <Fact>
    Public Sub RegisterFavIconAppendsToThePageHead()
        ' The favicon link is registered last, so it is expected to sit right before </head>,
        ' where the cached text ends.
        Assert.EndsWith(vbCr & vbTab & "<link rel=""shortcut icon"" href=""favicon.ico"" />", PageHost.Head.Value)
    End Sub

End Class
