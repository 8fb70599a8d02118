' Turns an OLE DB connection string, as kept in an appSettings value, into typed fields and back
' again. Parse splits the value on semicolons and fills the fields whose names it knows. It keeps
' every other name=value part word for word in _OtherParts, then chooses the server type from the
' Provider part, and gives Nothing when that provider is not one of those listed.
' ToConfigurationString rebuilds the string in a fixed order from those fields, so parts may come
' back reordered but none is lost. ToConnectionString returns the same text.
Imports System.Text

Namespace Global.BaseClasses.Configuration

    ''' <summary>
    ''' A database connection kept as an OLE DB connection string in an appSettings entry.
    ''' </summary>
    Public Class DatabaseConnection

        ''' <summary>
        ''' Only Parse sets the type, from the Provider part. It is never written back, so changing
        ''' TypeOfServer alone leaves the output string as it was.
        ''' </summary>
        Public Enum ServerType
            SQLServer
            Access
            Oracle
        End Enum

        Public Property ConnectionName As String
        Public Property TypeOfServer As ServerType
        Public Property DatabaseServer As String
        Public Property DatabaseName As String
        Public Property IntegratedSecurity As Boolean
        Public Property UserName As String
        Public Property Password As String
        Public Property DatabasePassword As String
        Public Property SystemDatabase As String
        ''' <summary>
        ''' Kept with its original case and written back as the first part. Only Parse sets it.
        ''' </summary>
        Private _Provider As String
        ' The parts of the string that this class doesn't model, kept as they were.
        Private _OtherParts As New ArrayList()

        ''' <summary>
        ''' Reads an OLE DB connection string. Returns Nothing for a value without a known Provider, or
        ''' with a part that isn't name=value.
        ''' </summary>
        Public Shared Function Parse(ByVal key As String, ByVal value As String) As DatabaseConnection
            If IsNothing(value) Then
                Return Nothing
            End If
            Dim connection As New DatabaseConnection()
            connection.ConnectionName = key
            ' Empty parts, such as the one after a trailing semicolon, are skipped.
            For Each part As String In value.Split(";"c)
                If part.Trim().Length = 0 Then
                    Continue For
                End If
                Dim equals As Integer = part.IndexOf("="c)
                ' A part without '=' (IndexOf gives -1), or with nothing before it (0), makes the
                ' whole value unreadable. For example, "not a connection string" returns Nothing
                ' here.
                If equals <= 0 Then
                    Return Nothing
                End If
                ' Only the first '=' splits the part, so a value may itself contain '='. Spaces
                ' and any double or single quotes at either end are removed, so Password = 'a=b'
                ' gives a=b.
                Dim partValue As String = part.Substring(equals + 1).Trim().Trim(""""c, "'"c)
                ' Names match regardless of case and surrounding spaces. A name that appears twice
                ' keeps the later value.
                Select Case part.Substring(0, equals).Trim().ToLowerInvariant()
                    Case "provider"
                        connection._Provider = partValue
                    Case "data source"
                        connection.DatabaseServer = partValue
                    Case "initial catalog"
                        connection.DatabaseName = partValue
                    Case "integrated security"
                        ' Any value other than false or no counts as on, so SSPI, true and yes all
                        ' set it. The value itself is not kept; it is always written back as SSPI.
                        connection.IntegratedSecurity = partValue.ToLowerInvariant() <> "false" AndAlso partValue.ToLowerInvariant() <> "no"
                    Case "user id"
                        connection.UserName = partValue
                    Case "password"
                        connection.Password = partValue
                    Case "jet oledb:database password"
                        connection.DatabasePassword = partValue
                    Case "jet oledb:system database"
                        connection.SystemDatabase = partValue
                    Case Else
                        ' Kept trimmed, with its original name and value (for example Connect
                        ' Timeout=5), and appended after the known parts on output.
                        connection._OtherParts.Add(part.Trim())
                End Select
            Next
            ' A missing Provider is treated as an empty one and so returns Nothing. The match
            ' ignores case, so SQLOLEDB and sqloledb both give SQLServer.
            Select Case If(connection._Provider, "").ToLowerInvariant()
                Case "sqloledb", "sqloledb.1"
                    connection.TypeOfServer = ServerType.SQLServer
                Case "microsoft.jet.oledb.4.0"
                    connection.TypeOfServer = ServerType.Access
                Case "msdaora", "msdaora.1", "oraoledb.oracle", "oraoledb.oracle.1"
                    connection.TypeOfServer = ServerType.Oracle
                Case Else
                    Return Nothing
            End Select
            Return connection
        End Function

        ''' <summary>
        ''' The string to keep in the configuration file; includePasswords False leaves the passwords out.
        ''' </summary>
        Public Function ToConfigurationString(ByVal includePasswords As Boolean) As String
            ' Parts are written in a fixed order, not the order they were read.
            ' Provider=SQLOLEDB;Integrated Security=SSPI;Data Source=srv comes back as
            ' Provider=SQLOLEDB;Data Source=srv;Integrated Security=SSPI.
            Dim result As New StringBuilder("Provider=" + _Provider)
            Append(result, "Data Source", DatabaseServer)
            Append(result, "Initial Catalog", DatabaseName)
            If IntegratedSecurity Then
                Append(result, "Integrated Security", "SSPI")
            End If
            Append(result, "User ID", UserName)
            ' Leaving passwords out drops both the Password part and the Jet database password
            ' part. User ID is still written.
            If includePasswords Then
                Append(result, "Password", Password)
                Append(result, "Jet OLEDB:Database Password", DatabasePassword)
            End If
            Append(result, "Jet OLEDB:System Database", SystemDatabase)
            For Each part As String In _OtherParts
                result.Append(";" + part)
            Next
            Return result.ToString()
        End Function

        ''' <summary>
        ''' The OLE DB string that opens the connection; includePasswords as in ToConfigurationString.
        ''' </summary>
        Public Function ToConnectionString(ByVal includePasswords As Boolean) As String
            Return ToConfigurationString(includePasswords)
        End Function

        ''' <summary>
        ''' A field that is Nothing writes no part at all. Any other value is appended after a
        ''' semicolon as it is, without quoting.
        ''' </summary>
        Private Shared Sub Append(ByVal result As StringBuilder, ByVal name As String, ByVal value As String)
            If Not IsNothing(value) Then
                result.Append(";" + name + "=" + value)
            End If
        End Sub

    End Class

End Namespace
