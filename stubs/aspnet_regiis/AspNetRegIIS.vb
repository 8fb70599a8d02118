' Stand-in for ASP.NET's aspnet_regiis.exe, which lives in a framework folder (<InstallRoot>\v2.0.50727).
' "-sn <key>" or "-s <key>" (the site root W3SVC/1/Root without a key) records in the IIS metabase
' stand-in (IIS_METABASE) that ASP.NET serves the key: the property AspNetRegIIS holds the option.
' A key that doesn't exist gets an error text and exit code 1.
Imports System.DirectoryServices

Module AspNetRegIIS
    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 OrElse (args(0) <> "-s" AndAlso args(0) <> "-sn") Then
            Console.WriteLine("Usage: aspnet_regiis -s|-sn [W3SVC/<site>/Root/<virtual directory>]")
            Return 1
        End If
        Dim key As String = If(args.Length > 1, args(1), "W3SVC/1/Root")
        Dim path As String = "IIS://localhost/" + key
        Try
            If Not DirectoryEntry.Exists(path) Then
                Console.WriteLine("The metabase key " + key + " does not exist.")
                Return 1
            End If
            Dim entry As New DirectoryEntry(path)
            entry.Properties("AspNetRegIIS")(0) = args(0)
            entry.CommitChanges()
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        Console.WriteLine("Finished installing ASP.NET for " + key + ".")
        Return 0
    End Function
End Module
