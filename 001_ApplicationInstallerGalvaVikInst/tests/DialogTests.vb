Imports BaseClasses.Configuration

Public Class DialogTests
    <Fact>
    Public Sub Probe()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "Web.config"), "<configuration><appSettings><add key=""DatabaseMain"" value=""Provider=SQLOLEDB;Data Source=srv;Initial Catalog=Shop;Integrated Security=SSPI"" /></appSettings></configuration>")
        Dim dlg As New DatabaseConnectionsDialog(New DatabaseConnectionList(Path.Combine(dir, "Web.config")), "MyApp", dir)
        UI.Run(Sub() dlg.ShowDialog(),
               Sub(f)
                   Find(Of TextBox)(f, "tbxServer").Text = ""
                   Click(f, "btnOK")
               End Sub,
               Message("Missing Values"),
               Sub(f)
                   Assert.Same(dlg, f)
                   f.Close()
               End Sub)
    End Sub
End Class
