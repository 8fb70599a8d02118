Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.DirectoryServices
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Installer component that performs the custom install actions for a web application.
''' </summary>
<RunInstaller(True)> Public Class ApplicationInstaller
    Inherits System.Configuration.Install.Installer

    ''' <summary>
    ''' Overrides the Install method and performs custom installation actions.
    ''' </summary>
    ''' <param name="stateSaver">A dictionary to save state to.</param>
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)

        Dim appName As String
        Dim binDir As String
        Dim rootDir As String = ""
        Dim vDir As String = ""
        Dim framework As String = ""
        ' A missing parameter leaves the value empty. With an empty Dir, Path.Combine yields
        ' just "Web.config", which is resolved against the current directory.
        If Not IsNothing(Context.Parameters("Dir")) Then
            rootDir = Context.Parameters("Dir")
        End If
        If Not IsNothing(Context.Parameters("Vdir")) Then
            vDir = Context.Parameters("Vdir")
        End If
        If Not IsNothing(Context.Parameters("Framework")) Then
            framework = Context.Parameters("Framework")
        End If

        ' First, find the application name by opening the web.config file and
        ' looking for a resx file in the bin directory. The application name
        ' will be the part of the resx file name before the dot.

        ' Read the web.config.
        Dim configPath As String = Path.Combine(rootDir, "Web.config")
        Dim originalConfig As String = FileManager.ReadTextFile(configPath)
        Dim newConfig As String

        ' Primary code path: if the physical directory was not configured within
        ' IIS when the setup was generated, the installer is about to create a new
        ' virtual directory.
        If vDir.Length > 0 Then
            ' Add the settings into the IIS virtual directory configuration.
            Dim enableWindowsAuth As Boolean = True
            Dim enableBasicAuth As Boolean = False
            Dim enableImpersonation As Boolean = False
            ' Windows authentication mode in Web.config turns on impersonation but leaves
            ' Windows authentication on. A match at the very start of the text is not counted,
            ' because the test is > 0 and not >= 0.
            If originalConfig.IndexOf("authentication mode=""Windows""") > 0 Then
                enableImpersonation = True
            End If
            ' This check runs after the one above, so impersonate="true" wins. Impersonation
            ' stays on and Windows authentication is turned off, whatever the authentication
            ' mode.
            If originalConfig.IndexOf("identity impersonate=""true""") > 0 Then
                enableImpersonation = True
                enableWindowsAuth = False
            End If

            Dim appPath As String = VirtualDirectoryManager.GetIISPath("localhost", "1", vDir)

            ' If the virtual directory was successfully added. The default
            ' application name is mapped to the virtual directory name provided by 
            ' the user.
            If VirtualDirectoryManager.VirDirExists(appPath) Then
                ' Set the IIS path and root directory path (physical directory)
                ' along with default IIS properties.
                Dim vdManager As New VirtualDirectoryManager()
                vdManager.Update(appPath, rootDir, True, Nothing, enableWindowsAuth, enableBasicAuth, enableImpersonation)

                ' Register ASP.NET with the IIS application.
                If framework <> "" Then
                    Dim vdPath As String = _
                        VirtualDirectoryManager.GetVirtualDirectoryPath("localhost", "1", vDir)
                    Dim response As String = _
                        VirtualDirectoryManager.AspNetRegIIS(framework, vdPath)

                    ' A non-empty response is only displayed, and the install carries on.
                    If response <> "" Then
                        MessageBox.Show(response)
                    End If
                End If
            End If
        End If

        binDir = Path.Combine(rootDir, "bin")

        If Directory.Exists(binDir) Then
            ' Find the first resx file that isn't part of the base classes.
            Dim resxFiles As String() = _
                Directory.GetFiles(binDir, "*.resx")

            Dim fullName As String
            For Each fullName In resxFiles
                Dim shortName As String
                ' The file name without its folder. For example,
                ' "C:\site\bin\MyApp.Strings.resx" becomes "MyApp.Strings.resx".
                shortName = Path.GetFileName(fullName)

                ' The application name is everything before the dot.
                If IsNothing(appName) AndAlso Not shortName.StartsWith("BaseClasses") Then
                    ' Only the first matching file sets appName. "MyApp.Strings.resx" gives
                    ' "MyApp". The *.resx filter guarantees a dot is present.
                    appName = shortName.Substring(0, shortName.IndexOf("."))
                End If
            Next
        End If

        ' Next, if the user selected a new virtual directory, replace occurrences
        ' of the application name with the virtual directory name in the web.config
        ' file. We consider this change important so it's done first. The code 
        ' below that creates the database connections is less important, 
        ' since the user can always open the IIS Configuration dialog to 
        ' add connections after they have configured the virtual directory 
        ' within IIS.
        If Not IsNothing(appName) AndAlso appName.Length > 0 AndAlso vDir.Length > 0 AndAlso appName <> vDir Then
            ' Replace the app name with the virtual directory name all
            ' over the web.config file.
            newConfig = originalConfig.Replace(appName + "/", vDir + "/")
            ' Only text followed by a slash is replaced. With vDir "Shop",
            ' "MyApp/Default.aspx" becomes "Shop/Default.aspx", while a bare "MyApp" is left
            ' unchanged.
            FileManager.WriteTextFile(configPath, newConfig, False)
        End If

        ' Only the dialog step is guarded. An exception here is shown to the user but does not
        ' fail the install. Exceptions from the earlier steps propagate out of Install.
        Try
            ' Display the standard database connection dialog if the
            ' application has any database connections.
            Dim dbList As New DatabaseConnectionList(configPath)
            If dbList.GetConnectionList().Count > 0 Then
                ' appName is still Nothing here when no qualifying resx file was found.
                Dim dlg As New DatabaseConnectionsDialog(dbList, appName, rootDir)
                dlg.ShowDialog()
            End If
        Catch ex As Exception
            MessageBox.Show("Exception: " + ex.Message)
        End Try
    End Sub

    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
        MyBase.Commit(savedState)
    End Sub

    Public Overrides Sub Rollback(ByVal savedState As System.Collections.IDictionary)
        MyBase.Rollback(savedState)
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        MyBase.Uninstall(savedState)
    End Sub
End Class
