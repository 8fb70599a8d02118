''' <summary>
''' Runs ApplicationInstaller against fresh site folders in two ways: in process through Install,
''' with the Dir, Vdir and Framework parameters set and UI.Run answering its windows, or as a
''' separate process through InstallUtil. The tests check the appSettings values it rewrites in
''' Web.config and the metabase properties of the Shop virtual directory. They also check that a
''' failing framework tool is shown in a window before the install goes on, and that a missing
''' folder makes the run roll back.
''' </summary>
Public Class InstallerTests
    Private Const Connections As String =
        "<add key=""DatabaseMain"" value=""Provider=SQLOLEDB;Data Source=127.0.0.1,1;Initial Catalog=Shop;Integrated Security=SSPI"" />"

    Private Shared Sub Install(ByVal dir As String, ByVal ParamArray steps As Action(Of Form)())
        Dim installer As New ApplicationInstaller()
        installer.Context = New InstallContext()
        installer.Context.Parameters("Dir") = dir
        installer.Context.Parameters("Vdir") = "Shop"
        installer.Context.Parameters("Framework") = "20"
        ' The installer is given an empty saved-state table. Each window it opens is answered by
        ' the next step, and any window left over fails the test.
        UI.Run(Sub() installer.Install(New Hashtable()), steps)
    End Sub

    <Fact>
    Public Sub InstallRewritesWebConfigAndUpdatesTheVirtualDirectory()
        Dim dir As String = NewSite("", "<authentication mode=""Windows"" />")
        Install(dir)
        ' The HomePage value, written by NewSite as MyApp/Default.aspx, is expected to begin with
        ' the virtual directory name afterwards, while Title keeps MyApp.
        Assert.Contains("value=""Shop/Default.aspx""", WebConfig(dir))
        Assert.Contains("value=""MyApp""", WebConfig(dir))
        Dim physicalPath As String = Nothing
        Assert.True(VirtualDirectoryManager.GetPhysicalPath("localhost", "1", "Shop", physicalPath))
        Assert.Equal(dir, physicalPath)
        ' With Windows authentication and no impersonation, anonymous and NTLM access are expected
        ' on and Basic off. The tool run is expected to leave -sn under AspNetRegIIS.
        Assert.Equal("True", Metabase("Shop", "AccessRead"))
        Assert.Equal("True", Metabase("Shop", "AuthAnonymous"))
        Assert.Equal("False", Metabase("Shop", "AuthBasic"))
        Assert.Equal("True", Metabase("Shop", "AuthNTLM"))
        Assert.Equal("-sn", Metabase("Shop", "AspNetRegIIS"))

        ' Impersonation turns Windows authentication off, whatever the authentication mode.
        dir = NewSite("", "<authentication mode=""Forms"" /><identity impersonate=""true"" />")
        Install(dir)
        Assert.Equal("False", Metabase("Shop", "AuthAnonymous"))
        Assert.Equal("True", Metabase("Shop", "AuthNTLM"))
    End Sub

    <Fact>
    Public Sub AnAspNetRegIISFailureIsShownAndTheInstallGoesOn()
        Dim dir As String = NewSite("")
        ' The framework root is pointed at the site's bin folder, which holds only the two
        ' resource files NewSite writes. The window that follows is answered by closing it, and
        ' the install must still rewrite Web.config.
        UseFrameworkRoot(Path.Combine(dir, "bin"))
        Install(dir, Sub(box)
                         Assert.Equal("", box.Text)
                         box.Close()
                     End Sub)
        Assert.Contains("value=""Shop/Default.aspx""", WebConfig(dir))
    End Sub

    <Fact>
    Public Sub InstallOpensTheDialogForDatabaseConnections()
        ' A Web.config in the ASP.NET 2.0 namespace, with two connections.
        Dim dir As String = NewSite(Connections + Connections.Replace("DatabaseMain", "DatabaseLog").Replace("Shop", "Log"))
        ' Web.config is rewritten with a default namespace on its root element. Both connections
        ' must still be found, and the namespace must survive the save.
        Dim xmlns As String = "<configuration xmlns=""http://schemas.microsoft.com/.NetConfiguration/v2.0"">"
        File.WriteAllText(Path.Combine(dir, "Web.config"), WebConfig(dir).Replace("<configuration>", xmlns))
        ' The stored-procedure script is deleted, yet the install is still expected to finish
        ' after the dialog's OK.
        File.Delete(Path.Combine(dir, "StoredProcedures", "LoadStoredProcedures.bat"))
        Install(dir,
                Sub(dlg)
                    Assert.Equal("Verify Database Connections", dlg.Text)
                    Assert.Equal(2, Find(Of ListBox)(dlg, "lbxConnections").Items.Count)
                    Find(Of TextBox)(dlg, "tbxDatabase").Text = "Sales"
                    ' The next window expected after OK is the unable-to-verify message for the
                    ' connection at port 1.
                    Click(dlg, "btnOK")
                End Sub,
                Message("Unable to verify connection"))
        Assert.Contains("Initial Catalog=Sales;Integrated Security=SSPI", WebConfig(dir))
        ' The second connection, left untouched in the dialog, keeps its database name Log.
        Assert.Contains("Initial Catalog=Log;", WebConfig(dir))
        Assert.StartsWith(xmlns, WebConfig(dir))
    End Sub

    Private Shared Function InstallUtil(ByVal ParamArray args As String()) As String
        ' Runs installutil under mono with the given switches, followed by the installer's own
        ' assembly. The result is the exit code, a space, and everything the tool printed.
        Dim start As New ProcessStartInfo("mono", Path.Combine(Root, "stubs", "installutil", "bin", "installutil.exe") + " " + String.Join(" ", args) +
                                          " " + GetType(ApplicationInstaller).Assembly.Location)
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        Using run As Process = Process.Start(start)
            ' A window that nobody answers would keep it running.
            If Not run.WaitForExit(60000) Then run.Kill()
            run.WaitForExit()
            Return run.ExitCode.ToString() + " " + run.StandardOutput.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub InstallCommitUninstallAndRollbackRunThroughInstallUtil()
        Dim dir As String = NewSite("")
        Assert.StartsWith("0 ", InstallUtil("/Dir=" + dir, "/Vdir=Shop", "/Framework=20"))
        Assert.Contains("value=""Shop/Default.aspx""", WebConfig(dir))
        Assert.Equal("-sn", Metabase("Shop", "AspNetRegIIS"))
        ' /u uninstalls the same assembly; only its printed text is checked.
        Assert.Contains("uninstalled", InstallUtil("/u", "/Dir=" + dir))
        ' A Dir that doesn't exist is expected to fail with exit code 1 and a rollback.
        Dim output As String = InstallUtil("/Dir=" + Path.Combine(dir, "missing"))
        Assert.StartsWith("1 ", output)
        Assert.Contains("rolled back", output)

        ' Without a virtual directory, Web.config is left as it is.
        dir = NewSite("")
        Dim original As String = WebConfig(dir)
        Assert.StartsWith("0 ", InstallUtil("/Dir=" + dir))
        Assert.Equal(original, WebConfig(dir))
    End Sub
End Class
