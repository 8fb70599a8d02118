Imports System.Net
Imports System.Net.Sockets

Public Class DialogTests
    ''' <summary>
    ''' NewSite fills in {dir}, so the Access entry points at the shop.mdb that NewSite creates. The
    ''' last entry has no name=value parts and is left out of the list.
    ''' </summary>
    Private Const Connections As String =
        "<add key=""DatabaseMain"" value=""Provider=SQLOLEDB;Data Source=127.0.0.1,{port};Initial Catalog=Shop;Integrated Security=SSPI"" />" +
        "<add key=""DatabaseFile"" value=""Provider=Microsoft.Jet.OLEDB.4.0;Data Source={dir}/shop.mdb"" />" +
        "<add key=""DatabaseOra"" value=""Provider=MSDAORA;Data Source=orahost;User ID=scott;Password=tiger"" />" +
        "<add key=""DatabaseBroken"" value=""not a connection string"" />"

    ''' <summary>
    ''' T and R fetch a named TextBox or RadioButton from the window that a step is given.
    ''' </summary>
    Private Shared Function T(ByVal form As Form, ByVal name As String) As TextBox
        Return Find(Of TextBox)(form, name)
    End Function

    Private Shared Function R(ByVal form As Form, ByVal name As String) As RadioButton
        Return Find(Of RadioButton)(form, name)
    End Function

    ''' <summary>
    ''' Changing the list selection is what switches the fields to another connection in these
    ''' tests.
    ''' </summary>
    Private Shared Sub [Select](ByVal form As Form, ByVal index As Integer)
        Find(Of ListBox)(form, "lbxConnections").SelectedIndex = index
    End Sub

    ''' <summary>
    ''' Index 0 is the SQL Server entry with integrated security, 1 the Access file and 2 the Oracle
    ''' entry, following the file's order. For the Access entry, the test expects the database name
    ''' to be hidden and the workgroup file to appear only with the third sign-in choice.
    ''' </summary>
    <Fact>
    Public Sub TheFieldsFollowTheServerTypeAndTheSignIn()
        Dim dir As String = NewSite(Connections.Replace("{port}", "1"))
        Dim dlg As DatabaseConnectionsDialog = Dialog(dir)
        UI.Run(Sub() dlg.ShowDialog(),
               Sub(f)
                   Assert.Equal(3, Find(Of ListBox)(f, "lbxConnections").Items.Count)
                   Assert.True(T(f, "tbxDatabase").Visible)
                   Assert.Equal("Shop", T(f, "tbxDatabase").Text)
                   Assert.True(R(f, "rbtnAuth1").Checked)
                   Assert.False(T(f, "tbxUser").Enabled)
                   Assert.False(R(f, "rbtnAuth3").Visible)
                   R(f, "rbtnAuth2").Checked = True
                   Assert.True(T(f, "tbxUser").Enabled)
                   [Select](f, 1)
                   Assert.Equal("Database file:", Find(Of Label)(f, "lblServer").Text)
                   Assert.False(T(f, "tbxDatabase").Visible)
                   Assert.True(Find(Of Button)(f, "btnBrowseServer").Visible)
                   Assert.True(R(f, "rbtnAuth1").Checked)
                   R(f, "rbtnAuth2").Checked = True
                   Assert.Equal("Database password:", Find(Of Label)(f, "lblPassword").Text)
                   Assert.False(T(f, "tbxWorkgroupSecurity").Visible)
                   R(f, "rbtnAuth3").Checked = True
                   Assert.True(T(f, "tbxWorkgroupSecurity").Visible)
                   ' Leaving the Access entry with the third sign-in choice and no user or
                   ' password makes the dialog report missing values. After that box closes, the
                   ' next step sees the Oracle entry.
                   [Select](f, 2)
               End Sub,
               Message("Missing Values"),
               Sub(f)
                   Assert.Equal("Oracle name/password", R(f, "rbtnAuth2").Text)
                   Assert.True(R(f, "rbtnAuth2").Checked)
                   Assert.Equal("scott", T(f, "tbxUser").Text)
                   Assert.False(T(f, "tbxDatabase").Visible)
                   f.Close()
               End Sub)
    End Sub

    ''' <summary>
    ''' Each OK on an incomplete entry must raise a message and keep the same dialog open. Closing
    ''' the dialog at the end must leave Web.config exactly as it was.
    ''' </summary>
    <Fact>
    Public Sub MissingValuesAreReportedAndKeepTheDialogOpen()
        Dim dir As String = NewSite(Connections.Replace("{port}", "1"))
        Dim original As String = WebConfig(dir)
        Dim dlg As DatabaseConnectionsDialog = Dialog(dir)
        UI.Run(Sub() dlg.ShowDialog(),
               Sub(f)
                   T(f, "tbxDatabase").Text = ""
                   Click(f, "btnOK")
               End Sub,
               Message("Missing Values"),
               Sub(f)
                   T(f, "tbxDatabase").Text = "Shop"
                   [Select](f, 1)
                   ' For the Access entry, an empty file path gets its own message rather than
                   ' Missing Values.
                   T(f, "tbxServer").Text = ""
                   Click(f, "btnOK")
               End Sub,
               Message("Select Database File"),
               Sub(f)
                   T(f, "tbxServer").Text = Path.Combine(dir, "shop.mdb")
                   R(f, "rbtnAuth2").Checked = True
                   Click(f, "btnOK")
               End Sub,
               Message("Select Password"),
               Sub(f)
                   ' The workgroup choice with a user but no password is reported as missing
                   ' values. With a password added but no workgroup file, it is reported as a
                   ' missing workgroup file.
                   R(f, "rbtnAuth3").Checked = True
                   T(f, "tbxUser").Text = "admin"
                   Click(f, "btnOK")
               End Sub,
               Message("Missing Values"),
               Sub(f)
                   T(f, "tbxPassword").Text = "secret"
                   Click(f, "btnOK")
               End Sub,
               Message("Select Workgroup Information File"),
               Sub(f)
                   R(f, "rbtnAuth1").Checked = True
                   [Select](f, 2)
                   ' An empty server on the Oracle entry is caught as well.
                   T(f, "tbxServer").Text = ""
                   Click(f, "btnOK")
               End Sub,
               Message("Missing Values"),
               Sub(f)
                   Assert.Same(dlg, f)
                   f.Close()
               End Sub)
        Assert.Equal(original, WebConfig(dir))
    End Sub

    <Fact>
    Public Sub TestConnectionReportsSuccessOrTheFailure()
        ' Port 0 lets the system choose a free port. The SQL Server entry is expected to verify
        ' while this port listens, and to fail once its server points at port 1.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim dir As String = NewSite(Connections.Replace("{port}", CType(listener.LocalEndpoint, IPEndPoint).Port.ToString()))
        Dim dlg As DatabaseConnectionsDialog = Dialog(dir)
        UI.Run(Sub() dlg.ShowDialog(),
               Sub(f) Click(f, "btnTestConnection"),
               Message("Connection verified"),
               Sub(f)
                   T(f, "tbxServer").Text = "127.0.0.1,1"
                   Click(f, "btnTestConnection")
               End Sub,
               Message("Unable to verify connection"),
               Sub(f)
                   ' For the Access entry, the existing shop.mdb is expected to verify and a
                   ' missing file to fail.
                   [Select](f, 1)
                   Click(f, "btnTestConnection")
               End Sub,
               Message("Connection verified"),
               Sub(f)
                   T(f, "tbxServer").Text = Path.Combine(dir, "missing.mdb")
                   Click(f, "btnTestConnection")
               End Sub,
               Message("Unable to verify connection"),
               Sub(f) f.Close())
        listener.Stop()
    End Sub

    ''' <summary>
    ''' Reset is expected to drop the unsaved edits of every entry, not only the one shown. The
    ''' Access path changed before switching away still comes out as shop.mdb in Web.config.
    ''' </summary>
    <Fact>
    Public Sub ResetDropsTheEditsAndOKWritesThemAndLoadsTheStoredProcedures()
        Dim dir As String = NewSite(Connections.Replace("{port}", "1"))
        Dim dlg As DatabaseConnectionsDialog = Dialog(dir)
        UI.Run(Sub() dlg.ShowDialog(),
               Sub(f)
                   [Select](f, 1)
                   T(f, "tbxServer").Text = "changed.mdb"
                   [Select](f, 0)
                   T(f, "tbxServer").Text = "changed"
                   Click(f, "btnReset")
                   Assert.Equal("127.0.0.1,1", T(f, "tbxServer").Text)
                   T(f, "tbxDatabase").Text = "Sales"
                   R(f, "rbtnAuth2").Checked = True
                   T(f, "tbxUser").Text = "sa"
                   T(f, "tbxPassword").Text = "pw"
                   [Select](f, 2)
                   Click(f, "btnOK")
               End Sub)
        Dim config As String = WebConfig(dir)
        ' Switching from integrated security to a user name and password replaces the Integrated
        ' Security part with User ID and Password, in the order ToConfigurationString writes them.
        Assert.Contains("value=""Provider=SQLOLEDB;Data Source=127.0.0.1,1;Initial Catalog=Sales;User ID=sa;Password=pw""", config)
        Assert.Contains("Data Source=" + dir + "/shop.mdb""", config)
        ' The Oracle connection has no database name: its place stays, empty.
        Assert.Equal("MyApp " + dir + " 127.0.0.1,1 Sales sa pw > LoadStoredProcedures.log" + vbLf +
                     "MyApp " + dir + " orahost  scott tiger > LoadStoredProcedures.log" + vbLf,
                     File.ReadAllText(Path.Combine(dir, "StoredProcedures", "args.txt")))
    End Sub
End Class
