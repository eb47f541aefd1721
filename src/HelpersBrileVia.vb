' Helpers for web pages and for a web installer. Styles builds style, stylesheet and icon markup
' as strings, and its Register methods wrap that markup in Literal controls added to a page
' header, so the page needs a server-side head. WebSetup keeps shared logging settings that Init
' writes and Log reads. The SetupInstaller steps report failures through Log instead of throwing,
' so a failed step is recorded and setup goes on. SetIISApplicationPool runs aspnet_regiis,
' creates the pool if it is missing and binds the virtual directory to it; SetAccessRights grants
' folder rights, and the shortcut methods manage a desktop link.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports Microsoft.Win32
Imports System.Threading
Imports System.Security.AccessControl
Imports System.DirectoryServices
Imports System.Configuration.Install

Public Class Styles

    ''' <summary>
    ''' Wraps the css in a style element, with a carriage return and tab before it and the closing
    ''' tag on its own line; the css text is inserted as given, without escaping.
    ''' </summary>
    Public Shared Function SetStyleTag(ByVal css As String) As String

        Return String.Format("{0}{1}<style type=""text/css"" rel=""stylesheet"">{0}{1}{2}{0}</style>", vbCr, vbTab, css)

    End Function

    Public Shared Function SetStyleTag(ByVal css As Text.StringBuilder) As String

        Return SetStyleTag(css.ToString)

    End Function

    ''' <summary>
    ''' Builds a stylesheet link tag, inserting the URL as given into the href attribute.
    ''' </summary>
    Public Shared Function SetStyleFileTag(ByVal fileURL As String) As String

        Return String.Format("{0}{1}<link href=""{2}"" rel=""stylesheet"" type=""text/css"" />", vbCr, vbTab, fileURL)

    End Function

    ''' <summary>
    ''' Takes the page from the handler of the current request, so it needs a live HttpContext whose
    ''' handler is a Page with a server-side head. Each call adds a new Literal, so the same css
    ''' passed twice is emitted twice.
    ''' </summary>
    Public Shared Sub RegisterStyleBlock(ByVal css As String, Optional ByVal key As String = "")

        Dim page As Page = HttpContext.Current.CurrentHandler
        If key = "" Then key = Common.NewGUID(8)
        Dim Lit As New Literal
        Lit.Text = SetStyleTag(css)
        page.Header.Controls.Add(Lit)

    End Sub

    Public Shared Sub RegisterStyleBlock(ByVal css As Text.StringBuilder, Optional ByVal key As String = "")

        RegisterStyleBlock(css.ToString, key)

    End Sub

    ''' <summary>
    ''' Unlike RegisterStyleBlock, the caller passes the target page instead of it being taken from
    ''' the current request.
    ''' </summary>
    Public Shared Sub RegisterStyleFile(ByVal page As Page, ByVal fileURL As String, Optional ByVal key As String = "")

        If key = "" Then key = Common.NewGUID(8)
        Dim Lit As New Literal
        Lit.Text = SetStyleFileTag(fileURL)
        page.Header.Controls.Add(Lit)

    End Sub

    ''' <summary>
    ''' Adds a shortcut icon link to the page header; each call adds another link.
    ''' </summary>
    Public Shared Sub RegisterFavIcon(ByVal page As Page, ByVal iconURL As String)

        Dim Lit As New Literal
        Lit.Text = String.Format("{0}{1}<link rel=""shortcut icon"" href=""{2}"" />", vbCr, vbTab, iconURL)
        page.Header.Controls.Add(Lit)

    End Sub

End Class

Public Class WebSetup

    ''' <summary>
    ''' Shared by Init and Log. Both start unset, and VB's = treats a Nothing path as equal to "",
    ''' so nothing is logged until Init sets both values.
    ''' </summary>
    Private Shared _writeLogs As Boolean
    Private Shared _logFilePath As String

    ''' <summary>
    ''' Write-only setters, so callers can configure logging here but can't read the settings back.
    ''' </summary>
    Public Class Init
        Public Shared WriteOnly Property WriteLogs() As Boolean
            Set(ByVal value As Boolean)
                _writeLogs = value
            End Set
        End Property
        Public Shared WriteOnly Property LogFilePath() As String
            Set(ByVal value As String)
                _logFilePath = value
            End Set
        End Property
    End Class

    Public Class Log

        ''' <summary>
        ''' Appends one line: timestamp, tab, name, three tabs, value. For name "Setup" and value
        ''' "ok" the line reads "yyyy-MM-dd
        ''' HH:mm:ss&lt;tab&gt;Setup&lt;tab&gt;&lt;tab&gt;&lt;tab&gt;ok". Errors while opening or
        ''' writing the file are swallowed, so logging never throws to the caller.
        ''' </summary>
        Public Shared Sub WriteLine(ByVal name As String, ByVal value As String)

            If Not _writeLogs Or _logFilePath = "" Then Exit Sub

            Try

                Dim SW As System.IO.StreamWriter
                Try
                    ' True opens the file in append mode and creates it if it doesn't exist.
                    SW = New System.IO.StreamWriter(_logFilePath, True)
                Catch ex As Exception
                    Exit Sub
                End Try

                Dim Txt As New System.Text.StringBuilder
                Txt.AppendFormat("{0}{1}", Format(Now, "yyyy-MM-dd HH:mm:ss"), vbTab)
                Txt.AppendFormat("{0}{1}{1}{1}", name, vbTab)
                Txt.AppendFormat("{0}{1}", value, System.Environment.NewLine)
                SW.Write(Txt.ToString)
                SW.Flush()
                SW.Close()

            Catch ex As Exception
                Exit Sub
            End Try

        End Sub

    End Class

    Public Class SetupInstaller

        ''' <summary>
        ''' Reads a parameter passed to an installer custom action. A missing or empty value is only
        ''' logged; the value is still returned, so the caller has to check it.
        ''' </summary>
        Public Shared Function GetContextParamValue(ByVal context As InstallContext, ByVal paramName As String) As String

            Dim sVal As String = context.Parameters.Item(paramName)
            If sVal Is DBNull.Value OrElse sVal = "" Then
                Dim sErr As String = String.Format("""{0}"" not specified, see properties of installer primary output in custom actions and params in ""CustomActionData"".", paramName)
                Log.WriteLine("GetContextParamValue", sErr)
            End If
            Return sVal

        End Function

        Public Shared Function GetMetabasePathVDir(ByVal targetSite As String, ByVal targetVDir As String) As String

            If targetSite.StartsWith("/LM/") Then
                targetSite = targetSite.Substring(4)
            End If

            Return String.Format("IIS://localhost/{0}/Root/{1}", targetSite, targetVDir)

        End Function

        ''' <summary>
        ''' Does nothing unless targetSite starts with "/LM/". Otherwise it strips that prefix,
        ''' starts aspnet_regiis with -s on the application's root path, and then creates the pool
        ''' and assigns the vdir. Each of those two steps has its own Try, so a failure in the first
        ''' does not stop the second.
        ''' </summary>
        Public Shared Sub SetIISApplicationPool(ByVal AppPoolName As String, ByVal targetSite As String, ByVal targetVDir As String)

            If targetSite.StartsWith("/LM/") Then
                targetSite = targetSite.Substring(4)

                Dim Info As New System.Diagnostics.ProcessStartInfo()
                Info.FileName = Path.Combine(System.Environment.GetEnvironmentVariable("SystemRoot"), "Microsoft.NET\Framework\v2.0.50727\aspnet_regiis.exe")
                Info.Arguments = String.Format("-s {0}/ROOT/{1}", targetSite, targetVDir)
                Info.CreateNoWindow = True
                Info.UseShellExecute = False
                Log.WriteLine("SetIISApplicationPool", "info.FileName = " & Info.FileName)
                Log.WriteLine("SetIISApplicationPool", "info.Arguments = " & Info.Arguments)
                ' Start does not wait for the process to exit, so the pool steps below can run
                ' while aspnet_regiis is still working.
                System.Diagnostics.Process.Start(Info)

                Try

                    CreateApplicationPool("IIS://localhost/W3SVC/AppPools", AppPoolName)

                Catch ex As Exception
                    Log.WriteLine("CreateApplicationPool", ex.Message)
                End Try

                Try

                    ' targetSite has already lost its "/LM/" prefix here, so GetMetabasePathVDir
                    ' finds nothing to strip.
                    AssignVDirToAppPool(GetMetabasePathVDir(targetSite, targetVDir), AppPoolName)

                Catch ex As Exception
                    Log.WriteLine("AssignVDirToAppPool", ex.Message)
                End Try

            End If

        End Sub

        ''' <summary>
        ''' Acts only on a path ending in /W3SVC/AppPools. An existing pool is left as it is and
        ''' only logged. A new pool is added as an IIsApplicationPool child with default settings,
        ''' and any error is logged, not thrown.
        ''' </summary>
        Public Shared Sub CreateApplicationPool(ByVal metabasePath As String, ByVal appPoolName As String)

            Try
                If (metabasePath.EndsWith("/W3SVC/AppPools")) Then

                    Dim poolExists As Boolean = AppPoolExists(metabasePath, appPoolName)

                    If (poolExists) Then

                        Log.WriteLine("CreateApplicationPool", "AppPoolExists. MetabasePath=""" & metabasePath & """, AppPoolName=""" & appPoolName)

                    Else

                        ' Create the Application Pool
                        Dim AppPools As DirectoryEntry = New DirectoryEntry(metabasePath)
                        Dim newpool As DirectoryEntry = AppPools.Children.Add(appPoolName, "IIsApplicationPool")
                        ' CommitChanges writes the new child to the metabase; until it runs, the
                        ' pool exists only in the local property cache.
                        newpool.CommitChanges()
                        newpool.Dispose()
                        AppPools.Dispose()
                        Log.WriteLine("CreateApplicationPool", "AppPoolCreated. MetabasePath=""" & metabasePath & """, AppPoolName=""" & appPoolName)

                    End If

                Else
                    Log.WriteLine("CreateApplicationPool", "Application pools can only be created in the */W3SVC/AppPools node.")
                End If

            Catch ex As Exception
                Dim msg As String = String.Format("Failed to create AppPool ""{0}"", MetabasePath: ""{1}"", Exception: {2}", appPoolName, metabasePath, ex.Message)
                Log.WriteLine("CreateApplicationPool", msg)
            End Try

        End Sub

        ''' <summary>
        ''' Requires the entry's schema class to end in VirtualDir. AppCreate3 gets the application
        ''' mode 0, the pool name, and True so that the pool is created if it is absent. AppIsolated
        ''' is then set to 2, the pooled mode, before committing.
        ''' </summary>
        Public Shared Sub AssignVDirToAppPool(ByVal metabasePath As String, ByVal appPoolName As String)

            Try

                Dim objVdir As DirectoryEntry = New DirectoryEntry(metabasePath)

                Dim schemaName As String = objVdir.SchemaClassName

                If (schemaName.EndsWith("VirtualDir")) Then

                    Dim args() As Object = {0, appPoolName, True}
                    objVdir.Invoke("AppCreate3", args)

                    objVdir.Properties("AppIsolated")(0) = "2"
                    objVdir.CommitChanges()
                    Log.WriteLine("AssignVDirToAppPool", "AppPoolAssigned. objVdir.Name=""" & objVdir.Name & """, objVdir.Path=""" & objVdir.Path)

                Else
                    Log.WriteLine("AssignVDirToAppPool", "Only virtual directories can be assigned to application pools")
                End If
                objVdir.Dispose()

            Catch ex As Exception
                Log.WriteLine("AssignVDirToAppPool", "Failed in AssignVDirToAppPool with the following exception: " & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Appends the pool name to the AppPools path and asks ADSI whether that node exists; for
        ''' example, pool "MyPool" checks ".../W3SVC/AppPools/MyPool".
        ''' </summary>
        Private Shared Function AppPoolExists(ByVal metabasePath As String, ByVal appPoolName As String) As Boolean

            metabasePath += "/" + appPoolName
            Return DirectoryEntry.Exists(metabasePath)

        End Function

        ''' <summary>
        ''' Picks the worker account from the IIS major version stored in the registry. The string
        ''' value is compared with 6 as a number: a version of 7 gives IIS_IUSRS, and 6 gives
        ''' ASPNET. Each folder is granted access in its own Try, so one failure is logged and the
        ''' remaining folders are still processed.
        ''' </summary>
        Public Shared Sub SetAccessRights(ByVal DIRs As ArrayList)

            Dim RegSubKey As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\InetStp")
            Dim sMajorVersion As String = RegSubKey.GetValue("MajorVersion")
            Dim sMinorVersion As String = RegSubKey.GetValue("MinorVersion")
            RegSubKey.Close()
            Dim sAccount As String = IIf(sMajorVersion > 6, "IIS_IUSRS", "ASPNET")
            For Each DIR As String In DIRs
                Try
                    GrantModifyAccessToFolder(sAccount, DIR)
                    Log.WriteLine("SetAccessRights", String.Format("Directory: ""{0}""", DIR))
                Catch ex As Exception
                    Log.WriteLine("SetAccessRights Error", String.Format("Directory: ""{0}"", Exception: {1}", DIR, ex.Message))
                End Try
            Next

        End Sub

        ''' <summary>
        ''' Builds an allow rule for Modify that subfolders and files inherit. SetAccessRule
        ''' replaces any existing allow rules for that account instead of adding another one, and
        ''' the change reaches the folder only when SetAccessControl writes the updated security
        ''' back.
        ''' </summary>
        Private Shared Sub GrantModifyAccessToFolder(ByVal windowsAccountUserName As String, ByVal folderName As String)

            Dim myDirectoryInfo As DirectoryInfo = Nothing
            Dim myDirectorySecurity As DirectorySecurity = Nothing
            Dim myFileSystemAccessRule As FileSystemAccessRule = Nothing

            myDirectoryInfo = New DirectoryInfo(folderName)
            myDirectorySecurity = myDirectoryInfo.GetAccessControl
            myFileSystemAccessRule = New FileSystemAccessRule(windowsAccountUserName, FileSystemRights.Modify, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow)
            myDirectorySecurity.SetAccessRule(myFileSystemAccessRule)
            myDirectoryInfo.SetAccessControl(myDirectorySecurity)

        End Sub

        ''' <summary>
        ''' Writes an internet shortcut file whose single URL line points to the vdir on the local
        ''' host. Any earlier file with the same name is removed first, and a failed write is only
        ''' logged.
        ''' </summary>
        Public Shared Sub CreateWebAppShortcut(ByVal shortcutFileName As String, ByVal targetVDir As String)

            Dim path As String = GetDesktopFilePath(shortcutFileName)
            Dim url As String = String.Format("http://localhost/{0}/", targetVDir)

            Dim content As String = "[InternetShortcut]" & vbCrLf & "URL=" & url

            ' try to remove any previous instance of the shortcut
            RemoveWebAppShortcut(shortcutFileName)

            ' write the shortcut
            Try
                Dim writer As New StreamWriter(path)
                writer.Write(content)
                writer.Close()
            Catch ex As Exception
                Log.WriteLine("CreateWebAppShortcut", "Exception: " & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Deletes the desktop file if it exists and ignores every error, so a missing or locked
        ''' file leaves the call without effect.
        ''' </summary>
        Public Shared Sub RemoveWebAppShortcut(ByVal shortcutFileName As String)

            Dim path As String = GetDesktopFilePath(shortcutFileName)

            Try
                If File.Exists(path) Then
                    File.Delete(path)
                End If
            Catch
            End Try

        End Sub

        ''' <summary>
        ''' Resolves the name against the desktop folder of the user account running the code.
        ''' </summary>
        Private Shared Function GetDesktopFilePath(ByVal shortcutFileName As String) As String

            Dim dir As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            Return Path.Combine(dir, shortcutFileName)

        End Function

    End Class

End Class

Public Class WebSetup_OLD


End Class
