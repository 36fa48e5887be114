' Supports a web application installer. SetupInstaller reads installer context parameters,
' registers the site with ASP.NET, creates an IIS application pool and binds a virtual directory
' to it through the IIS metabase. It also grants folder rights and manages a desktop shortcut.
' Each step reports through Log.WriteLine, which writes only after Init has set both the shared
' flag and the path, so Init must be configured first. Most IIS and file failures are caught and
' logged instead of thrown, so the install keeps going and the log is where failures show up.
Imports System.Configuration.Install
Imports Microsoft.Win32
Imports System.Management
Imports System.Web.Security.Membership
Imports System.DirectoryServices
Imports System.IO
Imports System.Security.AccessControl
Imports System.Collections


Public Class WebSetup

    ''' <summary>
    ''' Shared logging switch and target, set only through Init and read by Log.WriteLine; their
    ''' defaults of False and Nothing leave logging off.
    ''' </summary>
    Private Shared _writeLogs As Boolean
    Private Shared _logFilePath As String

    Public Class Init

        Public Shared WriteOnly Property WriteLogs As Boolean
            Set(ByVal value As Boolean)
                WebSetup._writeLogs = value
            End Set
        End Property

        Public Shared WriteOnly Property LogFilePath As String
            Set(ByVal value As String)
                WebSetup._logFilePath = value
            End Set
        End Property

    End Class

    Public Class Log

        ''' <summary>
        ''' Appends one line: the time as yyyy-MM-dd HH:mm:ss, a tab, the name, three tabs, then the
        ''' value. Nothing is written when logging is off or the path is empty or Nothing, since
        ''' Nothing compares equal to "" in Visual Basic.
        ''' </summary>
        Public Shared Sub WriteLine(ByVal name As String, ByVal value As String)

            If Not WebSetup._writeLogs Or WebSetup._logFilePath = "" Then Exit Sub

            Try

                Dim writer As StreamWriter
                Try
                    ' Opening with append True creates the file if absent and adds to its end; if
                    ' it cannot be opened the call simply returns.
                    writer = New StreamWriter(WebSetup._logFilePath, True)
                Catch ex As Exception
                    Exit Sub
                End Try

                Dim sb As New System.Text.StringBuilder()

                sb.AppendFormat("{0}{1}", Format(Now, "yyyy-MM-dd HH:mm:ss"), vbTab)
                sb.AppendFormat("{0}{1}{1}{1}", name, vbTab)
                sb.AppendFormat("{0}{1}", value, Environment.NewLine)


                ' Any exception from here on is discarded by the outer Catch, so logging problems
                ' do not reach the caller.
                writer.Write(sb.ToString)
                writer.Flush()
                writer.Close()

            Catch ex As Exception
                ' tady nic nedelat, je to jen logovani
            End Try


        End Sub


    End Class


    Public Class SetupInstaller

        ''' <summary>
        ''' From context params gets a param value. Config Source is usually MSI command-line / context parameters.
        ''' </summary>
        ''' <param name="context">The context for the Install, Commit, Rollback, and Uninstall method implementations. </param>
        ''' <param name="paramName">Name of the parameter to be read from a context.</param>
        ''' <returns></returns>
        Public Shared Function GetContextParamValue(ByVal context As InstallContext, ByVal paramName As String) As String


            ' Parameters is a StringDictionary, so a missing name yields Nothing; Nothing and ""
            ' both count as unspecified below, get logged, and are still returned for the caller
            ' to handle.
            Dim value As String = context.Parameters(paramName)

            If value Is DBNull.Value OrElse value = "" Then

                Dim text As String = String.Format("""{0}"" not specified, see properties of installer primary output in custom actions and params in ""CustomActionData"".", paramName)
                WebSetup.Log.WriteLine("GetContextParamValue", text)
            End If

            Return value

        End Function


        Public Shared Function GetMetabasePathVDir(ByVal targetSite As String, ByVal targetVDir As String) As String


            '
            ' <param name="targetSite">Target site, i.e. /LM/W3SVC/1 or 1.</param>
            ' <param name="targetVDir">Target vdir, i.e. TEST or / for a root application.</param>
            '
            ' IIS://localhost/W3SVC/1/Root/<targetVDir>

            ' Trim leading "/LM/" if it exists on targetSite:

            ' <example>Example targetSite = "/LM/W3SVC/778576112", targetVDir = "/PartnerWebMemberArea"
            ' returns IIS://localhost/W3SVC/778576112/Root//PartnerWebMemberArea</example>

            If targetSite.StartsWith("/LM/") Then
                targetSite = targetSite.Substring(4)
            End If



            Return String.Format("IIS://localhost/{0}/Root/{1}", targetSite, targetVDir)


        End Function

        ''' <summary>
        ''' Does anything only when targetSite starts with "/LM/"; any other form returns at once.
        ''' It then runs aspnet_regiis -s for the site path, creates the pool if needed and binds
        ''' the virtual directory to it, logging each failure and carrying on.
        ''' </summary>
        Public Shared Sub SetIISApplicationPool(ByVal AppPoolName As String, ByVal targetSite As String, ByVal targetVDir As String)

            ' First, trim off leading "/LM" if it exists on targetSite
            If targetSite.StartsWith("/LM/") Then
                targetSite = targetSite.Substring(4)

                Dim info As New System.Diagnostics.ProcessStartInfo()
                info.FileName = Path.Combine(Environment.GetEnvironmentVariable("SystemRoot"), "Microsoft.NET\Framework\v2.0.50727\aspnet_regiis.exe")
                ' The -s switch installs ASP.NET script maps at the given metabase path, e.g. "-s
                ' W3SVC/1/ROOT/TEST".
                info.Arguments = String.Format("-s {0}/ROOT/{1}", targetSite, targetVDir)
                info.CreateNoWindow = True
                info.UseShellExecute = False

                WebSetup.Log.WriteLine("SetIISApplicationPool", "info.FileName = " + info.FileName)
                WebSetup.Log.WriteLine("SetIISApplicationPool", "info.Arguments = " + info.Arguments)


                ' The process is started without waiting for it to exit, so the pool setup below
                ' runs alongside it.
                System.Diagnostics.Process.Start(info)

                Try
                    ' The pool path is the W3SVC/AppPools node, which CreateApplicationPool
                    ' requires.
                    CreateApplicationPool("IIS://localhost/W3SVC/AppPools", AppPoolName)
                Catch ex As Exception
                    WebSetup.Log.WriteLine("CreateApplicationPool", ex.Message)
                End Try


                Dim metabasePath As String

                Try
                    metabasePath = GetMetabasePathVDir(targetSite, targetVDir)
                    AssignVDirToAppPool(metabasePath, AppPoolName)
                Catch ex As Exception
                    WebSetup.Log.WriteLine("AssignVDirToAppPool", ex.Message)
                End Try

            End If

        End Sub

        ''' <summary>
        ''' Adds an IIsApplicationPool child under metabasePath unless one of that name exists;
        ''' paths not ending in "/W3SVC/AppPools" are only logged. Each outcome, exceptions
        ''' included, ends in a log line, not an error for the caller.
        ''' </summary>
        Public Shared Sub CreateApplicationPool(ByVal metabasePath As String, ByVal appPoolName As String)


            Try


                If metabasePath.EndsWith("/W3SVC/AppPools") Then
                    Dim exists As Boolean = AppPoolExists(metabasePath, appPoolName)
                    If Not exists Then
                        Dim rootAppPools As DirectoryEntry = New DirectoryEntry(metabasePath)
                        Dim newAppPool As DirectoryEntry = rootAppPools.Children.Add(appPoolName, "IIsApplicationPool")
                        ' CommitChanges writes the new pool to the metabase; until then the child
                        ' exists only in memory.
                        newAppPool.CommitChanges()

                        WebSetup.Log.WriteLine("CreateApplicationPool", "AppPoolCreated. MetabasePath=""" & metabasePath & """, AppPoolName=""" & appPoolName)

                    Else
                        WebSetup.Log.WriteLine("CreateApplicationPool", "AppPoolExists. MetabasePath=""" & metabasePath & """, AppPoolName=""" & appPoolName)
                    End If

                Else

                    WebSetup.Log.WriteLine("CreateApplicationPool", "Application pools can only be created in the */W3SVC/AppPools node.")
                End If

            Catch ex As Exception
                Dim text As String = String.Format("Failed to create AppPool ""{0}"", MetabasePath: ""{1}"", Exception: {2}", appPoolName, metabasePath, ex.Message)
                WebSetup.Log.WriteLine("CreateApplicationPool", text)
            End Try

        End Sub

        ''' <summary>
        ''' Makes the virtual directory at metabasePath an application in the named pool by calling
        ''' the ADSI AppCreate3 method, then sets AppIsolated and commits. Entries that are not
        ''' virtual directories are only logged, and exceptions are logged, not thrown.
        ''' </summary>
        Public Shared Sub AssignVDirToAppPool(ByVal metabasePath As String, ByVal appPoolName As String)

            Try

                Dim objVdir As DirectoryEntry = New DirectoryEntry(metabasePath)
                Dim schemaClassName As String = objVdir.SchemaClassName

                ' A SchemaClassName such as "IIsWebVirtualDir" passes this test; a site or pool
                ' entry does not.
                If schemaClassName.EndsWith("VirtualDir") Then
                    ' Objects can only be added to AppPools collection if they are a VirtualDir object:
                    Dim appCreate3Options() As Object = New Object() {0, appPoolName, True}
                    objVdir.Invoke("AppCreate3", appCreate3Options)
                    objVdir.Properties("AppIsolated").Item(0) = "2"
                    objVdir.CommitChanges()
                    WebSetup.Log.WriteLine("AssignVDirToAppPool", "AppPoolAssigned. objVdir.Name=""" & objVdir.Name & """, objVdir.Path=""" & objVdir.Path)

                Else
                    WebSetup.Log.WriteLine("AssignVDirToAppPool", "Only virtual directories can be assigned to application pools")
                End If


            Catch ex As Exception
                WebSetup.Log.WriteLine("AssignVDirToAppPool", "Failed in AssignVDirToAppPool with the following exception: " & ex.Message)
            End Try

        End Sub

        Private Shared Function AppPoolExists(ByVal metabasePath As String, ByVal appPoolName As String) As Boolean

            ' First, check to see if the AppPool currently exists
            metabasePath = metabasePath & "/" & appPoolName

            Dim exists As Boolean = DirectoryEntry.Exists(metabasePath)
            Return exists

        End Function

        ''' <summary>
        ''' Grants Modify to one IIS worker account on each listed directory; a failure on one
        ''' directory is logged and the loop moves on. The account depends on the InetStp
        ''' MajorVersion: 7 picks IIS_IUSRS, 6 picks ASPNET. If that key is absent, reg is Nothing
        ''' and the exception leaves this method before any directory is touched.
        ''' </summary>
        Public Shared Sub SetAccessRights(DIRs As ArrayList)

            ' Check IIS version and if Major>6, then change WindowsAccountUserName to IIS_IUSRS
            ' - Added 8.6.2014

            Dim reg As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\InetStp")
            Dim iismajorver As String = reg.GetValue("MajorVersion")

            Dim WindowsAccountUserName As String = IIf(CDbl(iismajorver) > 6, "IIS_IUSRS", "ASPNET")
            '
            For Each directory As String In DIRs
                Try
                    GrantModifyAccessToFolder(WindowsAccountUserName, directory)
                    Log.WriteLine("SetAccessRights", String.Format("Directory: ""{0}""", directory))
                Catch ex As Exception
                    Log.WriteLine("SetAccessRights Error", String.Format("Directory: ""{0}"", Exception: {1}", directory, ex.Message))
                End Try
            Next

        End Sub

        ''' <summary>
        ''' Adds an Allow Modify rule that ObjectInherit and ContainerInherit pass down to files and
        ''' subfolders. SetAccessRule first removes the account's existing Allow rules on the
        ''' folder, so this replaces its allowed rights. SetAccessControl then applies the change to
        ''' disk.
        ''' </summary>
        Private Shared Sub GrantModifyAccessToFolder(ByVal windowsAccountUserName As String, ByVal folderName As String)


            Dim dirInfo As DirectoryInfo = Nothing
            Dim dirSecurity As DirectorySecurity = Nothing

            'Create a new FileSystemAccessRule for the DIR

            Dim fsRule As FileSystemAccessRule = Nothing

            'Set DirectoryInfo to be for folder to grant access to.

            dirInfo = New DirectoryInfo(folderName)

            'Get the current DirectorySecurity object from the DirectoryInfo object.

            dirSecurity = dirInfo.GetAccessControl()

            'Initialize the new instance of FileSystemAccessrule for DIR

            fsRule = New FileSystemAccessRule(windowsAccountUserName, FileSystemRights.Modify, InheritanceFlags.ObjectInherit Or InheritanceFlags.ContainerInherit, PropagationFlags.None, AccessControlType.Allow)

            'Set the Access Rule for DIR

            dirSecurity.SetAccessRule(fsRule)

            'Finally, Assign the rule to DIR

            dirInfo.SetAccessControl(dirSecurity)

        End Sub

        Public Shared Sub CreateWebAppShortcut(ByVal shortcutFileName As String, ByVal targetVDir As String)

            Dim filePath As String = GetDesktopFilePath(shortcutFileName)
            Dim webAppUrl As String = String.Format("http://localhost/{0}/", targetVDir)
            Dim fileContent As String = String.Format("[InternetShortcut]{0}URL={1}", vbCrLf, webAppUrl)

            RemoveWebAppShortcut(shortcutFileName)

            Try
                Dim sw As New StreamWriter(filePath)
                sw.Write(fileContent)
                sw.Close()
            Catch ex As Exception
                WebSetup.Log.WriteLine("CreateWebAppShortcut", "Exception: " & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Deletes the shortcut if present; every error is swallowed without a log line.
        ''' </summary>
        Public Shared Sub RemoveWebAppShortcut(ByVal shortcutFileName As String)

            Dim filePath As String = GetDesktopFilePath(shortcutFileName)


            Try
                If File.Exists(filePath) Then
                    File.Delete(filePath)
                End If
            Catch
            End Try


        End Sub

        ''' <summary>
        ''' Desktop resolves to the desktop folder of the account the process runs as.
        ''' </summary>
        Private Shared Function GetDesktopFilePath(ByVal shortcutFileName As String) As String

            Dim desktopFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            Dim filePath As String = Path.Combine(desktopFolder, shortcutFileName)

            Return filePath

        End Function

    End Class


End Class
