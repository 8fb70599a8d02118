' Creates, updates, looks up and removes IIS virtual directories through metabase paths opened
' with System.DirectoryServices, and runs the ASP.NET registration tool aspnet_regiis. GetIISPath
' builds the paths that the other methods open, and VirDirExists is checked before each entry is
' opened. CreateVirtualDir optionally impersonates a given account, deletes any directory of the
' same name under site 1 on localhost, and then recreates it with the requested path,
' authentication flags and application setting. AspNetRegIIS finds the tool through
' GetFrameworkDirectory, runs it and returns its error text.
Option Strict On
Option Explicit On

Imports System.DirectoryServices
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Public Class VirtualDirectoryManager

#Region "StaticHelpers"
    Public Shared Function GetIISPath( _
            ByVal sHost As String, _
            ByVal sServer As String, _
            ByVal sVirDirName As String) _
            As String
        Dim vdirPath As String

        If IsNothing(sVirDirName) OrElse sVirDirName.Length = 0 Then
            vdirPath = ""
        Else
            vdirPath = "/" + sVirDirName.Trim
        End If

        Return "IIS://" + sHost + "/W3SVC/" + sServer + "/Root" + vdirPath

    End Function

    Public Shared Function GetVirtualDirectoryPath(ByVal sHost As String, ByVal sServer As String, _
            ByVal sVirDirName As String) As String
        Dim vdirPath As String

        If IsNothing(sVirDirName) OrElse sVirDirName.Length = 0 Then
            vdirPath = ""
        Else
            vdirPath = "/" + sVirDirName.Trim
        End If

        Return "W3SVC/" + sServer + "/Root" + vdirPath
    End Function

    ''' <summary>
    ''' On success, the first value of the entry's Path property goes into sPhysicalPath and True is
    ''' returned. If the entry is missing or any error occurs, sPhysicalPath keeps its old value and
    ''' the result is False.
    ''' </summary>
    Public Shared Function GetPhysicalPath(ByVal sHost As String, ByVal sServer As String, ByVal sVirDirName As String, ByRef sPhysicalPath As String) As Boolean

        Try
            Dim sIISPath As String = GetIISPath(sHost, sServer, sVirDirName)
            If VirDirExists(sIISPath) Then
                Dim entry As New DirectoryEntry(sIISPath)
                If Not IsNothing(entry) AndAlso Not IsNothing(entry.Properties("Path")) Then
                    sPhysicalPath = CStr(entry.Properties("Path").Item(0))
                    entry.Close()
                    Return True
                End If
            End If
        Catch ex As Exception

        End Try


        Return False
    End Function


    ''' <summary>
    ''' Any exception counts as not found, except one that leaves Err.Number at 70, which is treated
    ''' as the entry existing.
    ''' </summary>
    Public Shared Function VirDirExists( _
            ByVal sIISPath As String) As Boolean

        Try
            Return DirectoryEntry.Exists(sIISPath)
        Catch ex As Exception
            If Err.Number = 70 Then
                Return True
            End If
            Return False
        End Try

    End Function

#End Region

#Region "Methods"

    ''' <summary>
    ''' Adds sVirDirName as a child of the site root, using the root's own schema class, and then
    ''' sets its properties. Returns True only when the root exists and no step throws; any
    ''' exception is swallowed and turned into False.
    ''' </summary>
    Public Overloads Function Create( _
            ByVal sHost As String, _
            ByVal sServer As String, _
            ByVal sPhysicalPath As String, _
            ByVal sVirDirName As String, _
            ByVal bIsApp As Boolean, _
            ByVal realm As String, _
            ByVal isAuthenticationAnonymous As Boolean, _
            ByVal isAuthenticationBasic As Boolean, _
            ByVal isIntegratedWindowsAuthentication As Boolean _
            ) As Boolean

        Const IN_PROCESS As Boolean = True

        Try
            Dim sServerName As String = GetIISPath(sHost, sServer, "")
            If VirDirExists(sServerName) Then
                Dim vroot As New DirectoryEntry(sServerName)
                Dim VD As DirectoryEntries = vroot.Children
                Dim newVDir As DirectoryEntry = VD.Add(sVirDirName, vroot.SchemaClassName)
                ' The new child is committed before its properties are written, so those
                ' properties are set on an entry that is already stored.
                newVDir.CommitChanges()
                newVDir.Properties("Path")(0) = sPhysicalPath
                newVDir.Properties("AccessRead")(0) = True
                ' A failure while setting the realm or an authentication flag skips the flags
                ' after it, but the directory is still saved with its path and read access.
                Try
                    ' A Nothing realm leaves the Realm property untouched, while an empty string
                    ' is written as given.
                    If Not IsNothing(realm) Then
                        newVDir.Properties("Realm")(0) = realm
                    End If
                    If Not isAuthenticationAnonymous Then
                        newVDir.Properties("AuthAnonymous")(0) = False
                    Else
                        newVDir.Properties("AuthAnonymous")(0) = True
                    End If
                    If Not isAuthenticationBasic Then
                        newVDir.Properties("AuthBasic")(0) = False
                    Else
                        newVDir.Properties("AuthBasic")(0) = True
                    End If
                    If Not isIntegratedWindowsAuthentication Then
                        newVDir.Properties("AuthNTLM")(0) = False
                    Else
                        newVDir.Properties("AuthNTLM")(0) = True
                    End If
                Catch ex As Exception
                End Try
                newVDir.CommitChanges()

                ' AppCreate with True makes the directory an in-process application, and AppDelete
                ' removes any application setting, so the result matches bIsApp in both cases.
                If bIsApp Then
                    newVDir.Invoke("AppCreate", New Object() {IN_PROCESS})
                    newVDir.CommitChanges()
                Else
                    newVDir.Invoke("AppDelete", Nothing)
                    newVDir.CommitChanges()
                End If

                vroot.CommitChanges()
                newVDir.Close()
                vroot.Close()
                Return True
            End If

        Catch ex As Exception
        End Try

        Return False

    End Function

    Public Overloads Function Update( _
            ByVal sHost As String, _
            ByVal sServer As String, _
            ByVal sPhysicalPath As String, _
            ByVal sVirDirName As String, _
            ByVal bIsApp As Boolean, _
            ByVal realm As String, _
            ByVal isAuthenticationAnonymous As Boolean, _
            ByVal isAuthenticationBasic As Boolean, _
            ByVal isIntegratedWindowsAuthentication As Boolean _
            ) As Boolean

        ' Turns host, site and name into the entry's full path and hands off to the path-based
        ' overload.
        Dim sIISPath As String = GetIISPath(sHost, sServer, sVirDirName)
        Return Update(sIISPath, sPhysicalPath, bIsApp, realm, isAuthenticationAnonymous, isAuthenticationBasic, isIntegratedWindowsAuthentication)

    End Function

    ''' <summary>
    ''' Rewrites path, read access, realm, authentication and the application setting on an existing
    ''' entry. When the entry is missing, nothing is created and False is returned.
    ''' </summary>
    Public Overloads Function Update( _
            ByVal sIISPath As String, _
            ByVal sPhysicalPath As String, _
            ByVal bIsApp As Boolean, _
            ByVal realm As String, _
            ByVal isAuthenticationAnonymous As Boolean, _
            ByVal isAuthenticationBasic As Boolean, _
            ByVal isIntegratedWindowsAuthentication As Boolean _
            ) As Boolean

        Const IN_PROCESS As Boolean = True

        Try

            If VirDirExists(sIISPath) Then
                Dim newVDir As New DirectoryEntry(sIISPath)
                newVDir.Properties("Path")(0) = sPhysicalPath
                newVDir.Properties("AccessRead")(0) = True

                ' As in Create, a failure on the realm or on one flag is swallowed, and the flags
                ' after it stay unchanged.
                Try
                    If Not IsNothing(realm) Then
                        newVDir.Properties("Realm")(0) = realm
                    End If
                    If Not isAuthenticationAnonymous Then
                        newVDir.Properties("AuthAnonymous")(0) = False
                    Else
                        newVDir.Properties("AuthAnonymous")(0) = True
                    End If
                    If Not isAuthenticationBasic Then
                        newVDir.Properties("AuthBasic")(0) = False
                    Else
                        newVDir.Properties("AuthBasic")(0) = True
                    End If
                    If Not isIntegratedWindowsAuthentication Then
                        newVDir.Properties("AuthNTLM")(0) = False
                    Else
                        newVDir.Properties("AuthNTLM")(0) = True
                    End If
                Catch ex As Exception
                End Try

                ' Properties are committed before the application call, so the path and
                ' authentication changes are kept even if AppCreate or AppDelete throws, though
                ' False is then returned.
                newVDir.CommitChanges()
                If bIsApp Then
                    newVDir.Invoke("AppCreate", New Object() {IN_PROCESS})
                Else
                    newVDir.Invoke("AppDelete", Nothing)
                End If
                newVDir.Close()
                Return True

            End If

        Catch ex As Exception
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Passes the site root path, because the directory is removed by a call on its parent.
    ''' </summary>
    Public Overloads Sub Delete(ByVal sHost As String, ByVal sServer As String, ByVal sVirDirName As String)

        Dim sIISPath As String = GetIISPath(sHost, sServer, "")
        Delete(sIISPath, sVirDirName)

    End Sub

    ''' <summary>
    ''' Calls the parent's Delete method with the class IISWebVirtualDir and the child name. Nothing
    ''' happens if the parent is missing, and every error, including the one a Nothing name raises,
    ''' is swallowed.
    ''' </summary>
    Public Overloads Sub Delete(ByVal sIISPath As String, ByVal sVirDirName As String)

        Dim DeleteMe As DirectoryEntry
        Dim ex As Exception

        Try
            'Argument for calling delete method
            Dim valueAry(1) As Object
            valueAry(0) = "IISWebVirtualDir"
            valueAry(1) = sVirDirName.ToString()

            If VirDirExists(sIISPath) Then
                DeleteMe = New DirectoryEntry(sIISPath)
                DeleteMe.Invoke("Delete", valueAry)
                DeleteMe.Close()
            End If

        Catch ex
        End Try

    End Sub

    ''' <summary>
    ''' Same as CreateVirtualDir with impersonation turned off and empty credentials; if an
    ''' exception ever reaches the Catch, Return Nothing converts to False.
    ''' </summary>
    Public Function CreateVirtualDirWithoutImpersonation(ByVal dir As String, ByVal vdirname As String, _
          ByVal bIsApp As Boolean, ByVal realm As String, _
                ByVal isAuthenticationAnonymous As Boolean, _
          ByVal isAuthenticationBasic As Boolean, _
          ByVal isIntegratedWindowsAuthentication As Boolean) As Boolean
        Try
            Return CreateVirtualDir(dir, vdirname, bIsApp, realm, isAuthenticationAnonymous, isAuthenticationBasic, _
                isIntegratedWindowsAuthentication, "", "", "", False)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Function CreateVirtualDir(ByVal dir As String, ByVal vdirname As String, _
            ByVal bIsApp As Boolean, ByVal realm As String, _
            ByVal isAuthenticationAnonymous As Boolean, _
            ByVal isAuthenticationBasic As Boolean, _
            ByVal isIntegratedWindowsAuthentication As Boolean, _
            ByVal username As String, ByVal domainname As String, ByVal password As String, _
            Optional ByVal bImpersonate As Boolean = True) As Boolean
        Dim bReturn As Boolean = False

        Try
            'run as application user
            Dim imp As New Impersonation

            ' When impersonation is requested and the logon fails, Exit Try leaves bReturn False
            ' and IIS is not touched.
            If bImpersonate AndAlso imp.impersonateValidUser(username, domainname, password) = False Then
                Exit Try
            End If

            'Create virtual directories
            Dim sIISPath As String = GetIISPath("localhost", "1", "")
            ' Any directory of the same name is removed first, so the Add inside Create does not
            ' meet an existing child with that name.
            Delete(sIISPath, vdirname)

            bReturn = Create("localhost", "1", dir, vdirname, _
                bIsApp, realm, isAuthenticationAnonymous, isAuthenticationBasic, _
                isIntegratedWindowsAuthentication)

            ' Reverts only when impersonation was started above, since undoImpersonation relies on
            ' the context that impersonateValidUser stored.
            If bImpersonate = True Then imp.undoImpersonation()
        Catch ex As Exception
            bReturn = False
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Runs aspnet_regiis.exe from the chosen framework folder and returns an empty string when it
    ''' exits with code 0. Otherwise the result holds its output and error text, each prefixed with
    ''' Error:, or the message of any exception raised while starting or reading the tool.
    ''' </summary>
    Public Shared Function AspNetRegIIS(ByVal version As String, ByVal path As String) As String

        Dim errorMessage As New StringBuilder

        Try
            Dim Exe As New Process
            Dim ExitCode As Int32 = -1
            Dim displayOutput As String
            Dim displayError As String

            Dim OutputReader As StreamReader
            Dim ErrorReader As StreamReader
            Dim TotalErrSB As StringBuilder
            Dim TotalOutSB As StringBuilder

            Exe.EnableRaisingEvents = False
            Exe.StartInfo.UseShellExecute = False
            Exe.StartInfo.RedirectStandardOutput = True
            Exe.StartInfo.RedirectStandardError = True
            Exe.StartInfo.CreateNoWindow = True
            Exe.StartInfo.WorkingDirectory = GetFrameworkDirectory(version, path)
            Exe.StartInfo.FileName = GetFrameworkDirectory(version, path) + "\aspnet_regiis.exe"
            ' Quotes are stripped from the path before it is wrapped in quotes, so
            ' W3SVC/1/Root/MyApp gives -sn "W3SVC/1/Root/MyApp"; an empty or Nothing path uses -s
            ' alone.
            If Not IsNothing(path) AndAlso path.Length > 0 Then
                Exe.StartInfo.Arguments = "-sn """ & path.Replace("""", "") & """"
            Else
                Exe.StartInfo.Arguments = "-s"
            End If
            Exe.Start()
            OutputReader = Exe.StandardOutput
            ErrorReader = Exe.StandardError
            TotalOutSB = New StringBuilder(1024)
            TotalErrSB = New StringBuilder(1024)

            ' Standard error is read alongside, so that a full error pipe can't stall the tool while
            ' standard output is read. Output is collected until the process exits. The reads after
            ' the loop pick up anything written last.
            Dim ErrorRead As System.Threading.Tasks.Task(Of String) = ErrorReader.ReadToEndAsync()
            ' ReadToEnd blocks until the tool closes its output, so the loop normally runs once,
            ' and WaitForExit(50) then polls in 50 ms steps until HasExited turns True.
            While (Not Exe.HasExited)
                TotalOutSB.Append(OutputReader.ReadToEnd())
                Exe.WaitForExit(50)
            End While

            TotalOutSB.Append(OutputReader.ReadToEnd())
            TotalErrSB.Append(ErrorRead.Result)

            displayError = TotalErrSB.ToString
            displayOutput = TotalOutSB.ToString
            ExitCode = Exe.ExitCode
            OutputReader.Close()
            ErrorReader.Close()

            Exe.Close()

            ' Output counts as an error only when the exit code is nonzero, so text written on
            ' success is discarded.
            If displayOutput.Length > 0 AndAlso ExitCode <> 0 Then
                errorMessage.Append("Error: " & displayOutput & vbCrLf)
            End If
            If displayError.Length > 0 AndAlso ExitCode <> 0 Then
                errorMessage.Append("Error: " & displayError)
            End If

        Catch ex As Exception
            errorMessage.Append("Error: " & ex.Message)
        End Try

        Return errorMessage.ToString

    End Function

    ''' <summary>
    ''' Reads InstallRoot from the .NET Framework registry key under HKEY_LOCAL_MACHINE and returns
    ''' the first subfolder whose name starts with v1.1 for version 11 or v2.0 for version 20.
    ''' Returns Nothing if that folder is missing or nothing in it matches.
    ''' </summary>
    Public Shared Function GetFrameworkDirectory(ByVal version As String, ByVal path As String) As String
        Dim key As String = "Software\Microsoft\.NetFramework"
        Dim nDir As String
        'Get the default version from the registry installroot key.
        Dim software As RegistryKey

        software = Registry.LocalMachine.OpenSubKey(key, False)
        nDir = software.GetValue("InstallRoot").ToString
        software.Close()

        '***** Added for iis 6 to set the directory to v1.1, if the user so wishes to
        ' set it to the framework version they wish. Currently only supports "v" versions.
        Dim dirstring As String = ""
        Dim strFileName As String
        'set the type of directory we need.
        Select Case version
            Case "11"
                dirstring = "v1.1"
            Case "20"
                dirstring = "v2.0"
        End Select
        If Directory.Exists(nDir) Then
            For Each strFileName In Directory.GetDirectories(nDir)
                Dim dirinfo As New DirectoryInfo(strFileName)
                If dirinfo.Name.StartsWith(dirstring) Then
                    Return strFileName
                End If
            Next
        End If
        Return Nothing
    End Function

#End Region        'Methods

End Class
