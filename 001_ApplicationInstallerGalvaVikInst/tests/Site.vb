' Builds the folders that the installer tests work on and points the code under test at them.
' NewSite writes a fresh temporary folder with Web.config, a stored-procedure script, an empty
' database file and a metabase file holding the root and Shop keys. It then sets IIS_METABASE and
' the framework root for every later call. Both are process-wide, so the assembly turns off
' parallel test runs.
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A web application's folder as the installer finds it, with the IIS metabase stand-in and the
''' framework folder of the aspnet_regiis stand-in set up for it.
''' </summary>
Module Site
    ''' <summary>
    ''' Five levels above the test binaries' folder, which is where the stubs folder is looked up.
    ''' </summary>
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))

    Public Function NewSite(ByVal appSettings As String, Optional ByVal systemWeb As String = "") As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "bin"))
        Directory.CreateDirectory(Path.Combine(dir, "StoredProcedures"))
        File.WriteAllText(Path.Combine(dir, "bin", "BaseClasses.Strings.resx"), "")
        File.WriteAllText(Path.Combine(dir, "bin", "MyApp.Strings.resx"), "")
        File.WriteAllText(Path.Combine(dir, "shop.mdb"), "")
        ' appSettings always ends with HomePage and Title, after the entries passed in, with {dir}
        ' already replaced. The line breaks and indents around system.web let tests check that
        ' saving keeps them.
        File.WriteAllText(Path.Combine(dir, "Web.config"), "<configuration>" + vbLf + "  <appSettings>" + appSettings.Replace("{dir}", dir) +
            "<add key=""HomePage"" value=""MyApp/Default.aspx"" /><add key=""Title"" value=""MyApp"" /></appSettings>" + vbLf +
            "  <system.web>" + systemWeb + "</system.web>" + vbLf + "</configuration>")
        Dim script As String = Path.Combine(dir, "StoredProcedures", "LoadStoredProcedures.bat")
        ' The script only appends its arguments to args.txt, which is how DialogTests sees what
        ' the stored-procedure load was called with.
        File.WriteAllText(script, "#!/bin/sh" + vbLf + "echo ""$@"" >> args.txt" + vbLf)
        Dim metabase As String = Path.Combine(dir, "metabase.xml")
        File.WriteAllText(metabase, "<Metabase><Key Path=""W3SVC/1/Root"" Class=""IIsWebVirtualDir"" /><Key Path=""W3SVC/1/Root/Shop"" Class=""IIsWebVirtualDir"" /></Metabase>")
        ' Made writable and runnable for all users, since CreateVirtualDir may run as another
        ' account.
        Process.Start("chmod", "a+rwx " + script + " " + metabase).WaitForExit()
        Environment.SetEnvironmentVariable("IIS_METABASE", metabase)
        UseFrameworkRoot(Path.Combine(Root, "stubs", "aspnet_regiis", "bin"))
        Return dir
    End Function

    Public Sub UseFrameworkRoot(ByVal dir As String)
        ' A registry of the tests' own, which any user may write and the installutil runs read.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "registry"))
        ' Flushed so that separate installutil processes read the new root.
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\.NETFramework")
        key.SetValue("InstallRoot", dir)
        key.Flush()
    End Sub

    Public Function Metabase(ByVal vdir As String, ByVal name As String) As Object
        ' Reads the first value of a property of a virtual directory under site 1 on localhost.
        Return New DirectoryEntry(VirtualDirectoryManager.GetIISPath("localhost", "1", vdir)).Properties(name)(0)
    End Function

    Public Function WebConfig(ByVal dir As String) As String
        Return File.ReadAllText(Path.Combine(dir, "Web.config"))
    End Function

    Public Function Dialog(ByVal dir As String) As DatabaseConnectionsDialog
        Return New DatabaseConnectionsDialog(New DatabaseConnectionList(Path.Combine(dir, "Web.config")), "MyApp", dir)
    End Function
End Module
