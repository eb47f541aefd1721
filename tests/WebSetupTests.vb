<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit makes a new instance for each test, so every test gets its own empty temp log. The
''' WebSetup.Init settings are reached by name, not through an instance, so all tests share them,
''' and the assembly attribute above keeps tests from running side by side.
''' </summary>
Public Class WebSetupTests
    Implements IDisposable

    ''' <summary>
    ''' GetTempFileName creates the file empty, so a test that logs nothing reads back "".
    ''' </summary>
    Private ReadOnly LogPath As String = Path.GetTempFileName

    Public Sub New()
        WebSetup.Init.LogFilePath = LogPath
        WebSetup.Init.WriteLogs = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Logging is turned off before the file goes, so later calls outside these tests write
        ' nowhere.
        WebSetup.Init.WriteLogs = False
        File.Delete(LogPath)
    End Sub

    <Fact>
    Public Sub WriteLineAppendsOneTimestampedLine()
        WebSetup.Log.WriteLine("Step", "done")
        WebSetup.Log.WriteLine("Step", "again")
        Dim lines() As String = File.ReadAllLines(LogPath)
        Assert.Equal(2, lines.Length)
        ' Expected layout: a yyyy-MM-dd HH:mm:ss timestamp, a tab, the step name, three tabs, then
        ' the message.
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\tStep\t\t\tdone$", lines(0))
    End Sub

    <Fact>
    Public Sub WriteLineWritesNothingUntilBothSettingsAreSet()
        ' Each of the two conditions, logging off or an empty path, is expected to suppress
        ' writing on its own.
        WebSetup.Init.WriteLogs = False
        WebSetup.Log.WriteLine("Step", "off")
        WebSetup.Init.WriteLogs = True
        WebSetup.Init.LogFilePath = ""
        WebSetup.Log.WriteLine("Step", "no file")
        Assert.Equal("", File.ReadAllText(LogPath))
    End Sub

    <Fact>
    Public Sub GetContextParamValueReadsTheInstallerParameterAndLogsAMissingOne()
        Dim context As New Configuration.Install.InstallContext
        context.Parameters("targetvdir") = "MyApp"
        Assert.Equal("MyApp", WebSetup.SetupInstaller.GetContextParamValue(context, "targetvdir"))
        ' A parameter that is present is expected to leave the log empty; only the missing one
        ' gets a line.
        Assert.Equal("", File.ReadAllText(LogPath))
        WebSetup.SetupInstaller.GetContextParamValue(context, "targetsite")
        Assert.Contains("GetContextParamValue" & vbTab & vbTab & vbTab & """targetsite"" not specified", File.ReadAllText(LogPath))
    End Sub

    <Fact>
    Public Sub GetMetabasePathVDirDropsTheLMPrefix()
        Assert.Equal("IIS://localhost/W3SVC/1/Root/MyApp", WebSetup.SetupInstaller.GetMetabasePathVDir("/LM/W3SVC/1", "MyApp"))
        ' With or without the /LM prefix the site path should give the same IIS: path.
        Assert.Equal("IIS://localhost/W3SVC/1/Root/MyApp", WebSetup.SetupInstaller.GetMetabasePathVDir("W3SVC/1", "MyApp"))
    End Sub

    <Fact>
    Public Sub SetIISApplicationPoolLeavesASiteWithoutLMAlone()
        WebSetup.SetupInstaller.SetIISApplicationPool("MyPool", "W3SVC/1", "MyApp")
        ' A site path without /LM is expected to write nothing at all to the log.
        Assert.Equal("", File.ReadAllText(LogPath))
    End Sub

    <Fact>
    Public Sub CreateApplicationPoolOutsideAppPoolsOnlyLogs()
        WebSetup.SetupInstaller.CreateApplicationPool("IIS://localhost/W3SVC/1", "MyPool")
        ' The refusal is expected as the log's last line, ended by the platform newline.
        Assert.EndsWith("Application pools can only be created in the */W3SVC/AppPools node." & Environment.NewLine, File.ReadAllText(LogPath))
    End Sub

    <Fact>
    Public Sub AssignVDirToAppPoolLogsAFailure()
        WebSetup.SetupInstaller.AssignVDirToAppPool("IIS://localhost/W3SVC/1/Root/MyApp", "MyPool")
        ' The failure is expected to be caught and logged, not thrown to the test.
        Assert.Contains("Failed in AssignVDirToAppPool with the following exception: ", File.ReadAllText(LogPath))
    End Sub

    <Fact>
    Public Sub SetAccessRightsLogsEachFolderThatFails()
        ' IIS 7 writes its version here; Mono keeps the key in its own registry files.
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\Microsoft\InetStp")
            ' The version is written as two string values.
            key.SetValue("MajorVersion", "7")
            key.SetValue("MinorVersion", "5")
        End Using
        Try
            ' The log file exists and is expected to pass; "/nowhere" is expected to fail and be
            ' logged.
            WebSetup.SetupInstaller.SetAccessRights(New ArrayList From {LogPath, "/nowhere"})
        Finally
            ' In Finally, so the key is removed even when the call throws and later tests don't
            ' find it.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("Software\Microsoft\InetStp")
        End Try
        Dim lines() As String = File.ReadAllLines(LogPath)
        ' Exactly two lines are expected, the second being the error for the missing folder.
        Assert.Equal(2, lines.Length)
        Assert.Contains(vbTab & "SetAccessRights Error" & vbTab & vbTab & vbTab & "Directory: ""/nowhere"", Exception: ", lines(1))
    End Sub

    <Fact>
    Public Sub WebAppShortcutIsCreatedOnTheDesktopAndRemoved()
        Dim desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        ' Created first so the shortcut has a folder to go in where no desktop exists.
        Directory.CreateDirectory(desktop)
        Dim shortcut As String = Path.Combine(desktop, "MyApp.url")
        WebSetup.SetupInstaller.CreateWebAppShortcut("MyApp.url", "MyApp")
        ' The shortcut is expected to hold just these two lines, with no trailing newline, and a
        ' URL ending in a slash.
        Assert.Equal("[InternetShortcut]" & vbCrLf & "URL=http://localhost/MyApp/", File.ReadAllText(shortcut))
        WebSetup.SetupInstaller.RemoveWebAppShortcut("MyApp.url")
        Assert.False(File.Exists(shortcut))
    End Sub

End Class
