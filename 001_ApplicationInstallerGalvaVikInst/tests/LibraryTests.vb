' Tests the library classes one at a time against a fresh site folder. DatabaseConnectionList is
' tested over Web.config, VirtualDirectoryManager over the metabase file that NewSite names in
' IIS_METABASE, and Impersonation by switching the thread to an account. The framework tool run
' and FileManager's text reading and writing are tested too. The account used depends on who runs
' the tests, because only root may switch to another user.
Imports System.Security.Principal

Public Class LibraryTests
    ' Root switches the thread to nobody; any other user may only impersonate itself.
    Private Shared ReadOnly Self As String = WindowsIdentity.GetCurrent().Name
    Private Shared ReadOnly Account As String = If(Self = "root", "nobody", Self)

    ''' <summary>
    ''' Four entries: one with an extra Connect Timeout part, an Access file with a database
    ''' password, a SQL Server copy with a user and password, and one whose provider Parse doesn't
    ''' know.
    ''' </summary>
    Private Const Connections As String =
        "<add key=""databaseMain"" value=""Provider=SQLOLEDB;Data Source=srv;Initial Catalog=Shop;Integrated Security=SSPI;Connect Timeout=5"" />" +
        "<add key=""DatabaseFile"" value=""Provider=Microsoft.Jet.OLEDB.4.0;Data Source=shop.mdb;Jet OLEDB:Database Password=pw"" />" +
        "<add key=""DatabaseCopy"" value=""Provider=SQLOLEDB;Data Source=srv;Initial Catalog=Shop;User ID=sa;Password=x"" />" +
        "<add key=""DatabaseBroken"" value=""Provider=Unknown;Data Source=srv"" />"

    <Fact>
    Public Sub DatabaseConnectionListReadsAndUpdatesTheConnections()
        Dim dir As String = NewSite(Connections)
        Dim list As New DatabaseConnectionList(Path.Combine(dir, "Web.config"))
        Dim names As New List(Of String)
        For Each connection As BaseClasses.Configuration.DatabaseConnection In list.GetConnectionList()
            names.Add(connection.ConnectionName)
        Next
        ' The list keeps the file's order and leaves out the unknown provider. HomePage and Title,
        ' whose values have no name=value parts, are left out too, so three names remain.
        Assert.Equal({"databaseMain", "DatabaseFile", "DatabaseCopy"}, names)

        Dim file As BaseClasses.Configuration.DatabaseConnection = list.Item("DatabaseFile")
        Assert.Equal(BaseClasses.Configuration.DatabaseConnection.ServerType.Access, file.TypeOfServer)
        Assert.Equal("pw", file.DatabasePassword)
        Assert.Null(list.Item("Title"))
        ' Looking up srv and Shop returns databaseMain, the first of the two entries with that
        ' server and database.
        Assert.Equal("databaseMain", list.Item("srv", "Shop").ConnectionName)
        Assert.True(list.Item("srv", "Shop").IntegratedSecurity)
        Assert.Null(list.Item("srv", "Other"))

        Dim copy As BaseClasses.Configuration.DatabaseConnection = list.Item("DatabaseCopy")
        copy.ConnectionName = "DatabaseNew"
        ' Update is expected to find the entry by its ConnectionName, so a renamed copy matches
        ' nothing, returns False and writes nothing.
        Assert.False(list.Update(copy))
        Assert.False(list.Update(Nothing))
        Dim main As BaseClasses.Configuration.DatabaseConnection = list.Item("databaseMain")
        main.DatabaseName = "Sales"
        Assert.True(list.Update(main))
        Dim config As String = WebConfig(dir)
        ' Only the updated entry is rewritten: its Connect Timeout part comes back after the known
        ' parts. The rest of the file, down to the indentation before system.web, stays as it was.
        Assert.Contains("value=""Provider=SQLOLEDB;Data Source=srv;Initial Catalog=Sales;Integrated Security=SSPI;Connect Timeout=5""", config)
        Assert.Contains("<add key=""DatabaseCopy"" value=""Provider=SQLOLEDB;Data Source=srv;Initial Catalog=Shop;User ID=sa;Password=x"" />", config)
        Assert.Contains("  <system.web>", config)

        ' A configuration file that doesn't exist gives an empty list rather than an exception.
        Assert.Empty(New DatabaseConnectionList(Path.Combine(dir, "missing.config")).GetConnectionList())
    End Sub

    <Fact>
    Public Sub VirtualDirectoryManagerKeepsTheMetabase()
        Dim dir As String = NewSite("")
        ' The vdir name is trimmed into the IIS path, and an empty name yields the site root.
        Assert.Equal("IIS://localhost/W3SVC/1/Root/Shop", VirtualDirectoryManager.GetIISPath("localhost", "1", " Shop "))
        Assert.Equal("W3SVC/1/Root", VirtualDirectoryManager.GetVirtualDirectoryPath("localhost", "1", ""))
        Dim manager As New VirtualDirectoryManager()
        Assert.True(manager.Create("localhost", "1", dir, "Blog", True, "realm", False, True, False))
        Assert.Equal("/LM/W3SVC/1/Root/Blog", Metabase("Blog", "AppRoot"))
        Assert.Equal("realm", Metabase("Blog", "Realm"))
        Assert.Equal("True", Metabase("Blog", "AuthBasic"))
        ' The same name on site 2, which the metabase file doesn't hold, is expected to fail.
        Assert.False(manager.Create("localhost", "2", dir, "Blog", True, Nothing, False, True, False))

        Assert.True(manager.Update("localhost", "1", "/srv/blog", "Blog", True, Nothing, True, False, False))
        ' Seeded so that the test can see that a failed lookup leaves the ByRef value unchanged.
        Dim physicalPath As String = "unchanged"
        Assert.True(VirtualDirectoryManager.GetPhysicalPath("localhost", "1", "Blog", physicalPath))
        Assert.Equal("/srv/blog", physicalPath)
        Assert.Equal("False", Metabase("Blog", "AuthBasic"))
        Assert.False(manager.Update("localhost", "1", dir, "Missing", True, Nothing, True, False, False))
        Assert.False(VirtualDirectoryManager.GetPhysicalPath("localhost", "1", "Missing", physicalPath))
        Assert.Equal("/srv/blog", physicalPath)

        ' Delete takes either the server, site and name, or an IIS path of the parent plus a name.
        ' Deleting a child leaves the root key in place.
        manager.Delete("localhost", "1", "Blog")
        Assert.False(VirtualDirectoryManager.VirDirExists(VirtualDirectoryManager.GetIISPath("localhost", "1", "Blog")))
        manager.Delete(VirtualDirectoryManager.GetIISPath("localhost", "1", ""), "Shop")
        Assert.False(VirtualDirectoryManager.VirDirExists(VirtualDirectoryManager.GetIISPath("localhost", "1", "Shop")))
        Assert.True(VirtualDirectoryManager.VirDirExists(VirtualDirectoryManager.GetIISPath("localhost", "1", "")))
        Environment.SetEnvironmentVariable("IIS_METABASE", Nothing)
        ' With IIS_METABASE cleared, even the root is reported missing.
        Assert.False(VirtualDirectoryManager.VirDirExists(VirtualDirectoryManager.GetIISPath("localhost", "1", "")))
    End Sub

    <Fact>
    Public Sub CreateVirtualDirRunsAsTheGivenAccount()
        Dim dir As String = NewSite("")
        Dim manager As New VirtualDirectoryManager()
        ' An unknown account must fail before anything reaches the metabase, so no AppRoot is
        ' written.
        Assert.False(manager.CreateVirtualDir(dir, "Shop", True, Nothing, True, False, True, "no-such-user", "", ""))
        Assert.DoesNotContain("AppRoot", File.ReadAllText(Path.Combine(dir, "metabase.xml")))
        Assert.True(manager.CreateVirtualDir(dir, "Shop", True, Nothing, True, False, True, Account, "", ""))
        Assert.Equal("/LM/W3SVC/1/Root/Shop", Metabase("Shop", "AppRoot"))
        ' After a successful run, the thread is back on the test's own identity.
        Assert.Equal(Self, WindowsIdentity.GetCurrent().Name)
        Assert.True(manager.CreateVirtualDirWithoutImpersonation(dir, "Blog", False, Nothing, True, False, True))
        Assert.Equal(dir, Metabase("Blog", "Path"))
        ' Without the site root nothing is created.
        File.WriteAllText(Path.Combine(dir, "metabase.xml"), "<Metabase />")
        Assert.False(manager.CreateVirtualDirWithoutImpersonation(dir, "Blog", False, Nothing, True, False, True))
    End Sub

    <Fact>
    Public Sub ImpersonationSwitchesTheThreadToTheAccount()
        Dim impersonation As New Impersonation()
        Assert.False(impersonation.impersonateValidUser("no-such-user", "", ""))
        Assert.True(impersonation.impersonateValidUser(Account, "", ""))
        Assert.Equal(Account, WindowsIdentity.GetCurrent().Name)
        ' undoImpersonation must return the thread to the identity read when the class was loaded.
        impersonation.undoImpersonation()
        Assert.Equal(Self, WindowsIdentity.GetCurrent().Name)
    End Sub

    <Fact>
    Public Sub AspNetRegIISRunsTheFrameworksTool()
        Dim dir As String = NewSite("")
        ' Version 20 maps to the v2.0.50727 folder under the framework root that NewSite
        ' registered, and 11 maps to Nothing.
        Assert.Equal(Path.Combine(Root, "stubs", "aspnet_regiis", "bin", "v2.0.50727"), VirtualDirectoryManager.GetFrameworkDirectory("20", ""))
        Assert.Null(VirtualDirectoryManager.GetFrameworkDirectory("11", ""))
        ' An empty string means success; on failure, the tool's error text is returned instead.
        Assert.Equal("", VirtualDirectoryManager.AspNetRegIIS("20", "W3SVC/1/Root/Shop"))
        Assert.Equal("-sn", Metabase("Shop", "AspNetRegIIS"))
        Assert.StartsWith("Error: The metabase key W3SVC/1/Root/Missing does not exist.", VirtualDirectoryManager.AspNetRegIIS("20", "W3SVC/1/Root/Missing"))
    End Sub

    <Fact>
    Public Sub FileManagerReadsWritesAndAppends()
        Dim file As String = Path.GetTempFileName()
        ' Non-ASCII text must survive the round trip, and passing True appends instead of
        ' overwriting.
        FileManager.WriteTextFile(file, "Grüße")
        FileManager.WriteTextFile(file, " und mehr", True)
        Assert.Equal("Grüße und mehr", FileManager.ReadTextFile(file))
        ' A missing file surfaces as FileNotFoundException, not as empty text.
        Assert.Throws(Of FileNotFoundException)(Function() FileManager.ReadTextFile(file + ".missing"))
    End Sub
End Class
