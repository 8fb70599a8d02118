' Stand-in for System.Data.OleDb.OleDbConnection, whose Mono version throws NotImplementedException, even
' from its finalizer. Open() opens the Access file named by Data Source (Provider Microsoft.Jet.OLEDB.*),
' or reaches the server named by Data Source over TCP: host, host,port or host\instance for SQL Server
' (port 1433), host, host:port or host:port/service for Oracle (port 1521). It throws when it can't.
Imports System.IO
Imports System.Net.Sockets

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Private ReadOnly _ConnectionString As String

        Public Sub New(ByVal connectionString As String)
            _ConnectionString = connectionString
        End Sub

        Private Function Part(ByVal name As String) As String
            For Each pair As String In _ConnectionString.Split(";"c)
                Dim equals As Integer = pair.IndexOf("="c)
                If equals > 0 AndAlso String.Equals(pair.Substring(0, equals).Trim(), name, StringComparison.OrdinalIgnoreCase) Then
                    Return pair.Substring(equals + 1).Trim()
                End If
            Next
            Return ""
        End Function

        Public Sub Open()
            Dim provider As String = Part("Provider").ToUpperInvariant()
            Dim dataSource As String = Part("Data Source")
            If provider.StartsWith("MICROSOFT.JET.OLEDB") Then
                File.Open(dataSource, FileMode.Open, FileAccess.Read).Close()
                Return
            End If
            Dim host As String = dataSource
            Dim port As Integer = If(provider.StartsWith("SQLOLEDB"), 1433, 1521)
            Dim separator As Integer = host.IndexOfAny(New Char() {","c, ":"c, "\"c, "/"c})
            If separator >= 0 Then
                Dim rest As String = host.Substring(separator + 1).Split("/"c)(0)
                If host(separator) <> "\"c AndAlso host(separator) <> "/"c Then
                    port = Integer.Parse(rest)
                End If
                host = host.Substring(0, separator)
            End If
            Using client As New TcpClient()
                Try
                    If Not client.ConnectAsync(host, port).Wait(5000) Then
                        Throw New TimeoutException("no answer within 5 seconds")
                    End If
                Catch ex As Exception
                    Dim cause As Exception = If(TypeOf ex Is AggregateException, ex.InnerException, ex)
                    Throw New InvalidOperationException("Cannot reach the server " + dataSource + " at " + host + ":" + port.ToString() + ": " + cause.Message)
                End Try
            End Using
        End Sub

        Public Sub Close()
        End Sub
    End Class

End Namespace
