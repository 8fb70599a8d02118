' Lists and edits database connection strings kept as application settings in a web configuration
' file. Each setting whose key begins with the prefix, in any letter case, is turned into a
' DatabaseConnection by DatabaseConnection.Parse, and settings for which Parse returns Nothing are
' passed over. Lookups either walk the editor's items by index or fetch one setting by key. Update
' writes a connection back into its existing setting and saves the file at once.
#Region "Imports directives"
Option Strict On
Option Explicit On
Imports System.Globalization
Imports BaseClasses.Configuration
#End Region

Public Class DatabaseConnectionList

    ''' <summary>
    ''' Both sides are compared in lower case, so keys such as DATABASE1 and database_main both
    ''' count as connections.
    ''' </summary>
    Private Const _ConnectionKeyPrefix As String = "Database"
    Private _SettingsEditor As AppSettingsEditor

#Region "Constructor"
    Public Sub New(ByVal webConfigPath As String)
        ' If the editor can't be built for the given path, a default editor takes its place and
        ' the exception does not escape.
        Try
            _SettingsEditor = New AppSettingsEditor(webConfigPath)
        Catch ex As Exception
            _SettingsEditor = New AppSettingsEditor()
        End Try
    End Sub
#End Region

#Region "Public Methods"
    Public Function GetConnectionList() As ArrayList
        Dim list As ArrayList = New ArrayList()
        If Not IsNothing(_SettingsEditor) Then
            Dim i As Integer, appSetting As AppSettingsItem, dbConnection As DatabaseConnection
            For i = 0 To _SettingsEditor.Count - 1
                appSetting = _SettingsEditor.Item(i)
                If appSetting.Key.ToLower(CultureInfo.InvariantCulture) _
                        .StartsWith(_ConnectionKeyPrefix.ToLower(CultureInfo.InvariantCulture)) Then
                    dbConnection = DatabaseConnection.Parse(appSetting.Key, appSetting.Value)
                    If Not IsNothing(dbConnection) Then
                        list.Add(dbConnection)
                    End If
                End If
            Next
        End If
        Return list
    End Function

    ''' <summary>
    ''' Fetches the setting by name through the editor and skips the prefix check, so a setting
    ''' outside the Database keys is parsed too if it is asked for by name.
    ''' </summary>
    Public Function Item(ByVal connectionName As String) As DatabaseConnection
        Dim connection As DatabaseConnection = Nothing
        Dim appSetting As AppSettingsItem = _SettingsEditor.Item(connectionName)
        If Not IsNothing(appSetting) Then
            connection = DatabaseConnection.Parse(connectionName, appSetting.Value)
        End If
        Return connection
    End Function

    ''' <summary>
    ''' Returns the first connection, in settings order, whose server and database names both equal
    ''' the arguments, or Nothing if none match.
    ''' </summary>
    Public Function Item(ByVal databaseServer As String, ByVal databaseName As String) As DatabaseConnection
        Dim i As Integer, appSetting As AppSettingsItem, dbConnection As DatabaseConnection
        For i = 0 To _SettingsEditor.Count - 1
            appSetting = _SettingsEditor.Item(i)
            If appSetting.Key.ToLower(CultureInfo.InvariantCulture) _
                    .StartsWith(_ConnectionKeyPrefix.ToLower(CultureInfo.InvariantCulture)) Then
                dbConnection = DatabaseConnection.Parse(appSetting.Key, appSetting.Value)
                If Not IsNothing(dbConnection) AndAlso _
                        dbConnection.DatabaseServer = databaseServer AndAlso _
                        dbConnection.DatabaseName = databaseName Then
                    Return dbConnection
                End If
            End If
        Next
        Return Nothing
    End Function

    Public Function Update(ByVal connection As DatabaseConnection) As Boolean
        If connection Is Nothing Then
            Return False
        End If

        ' Only a setting already present under the connection's name is rewritten; an unknown name
        ' returns False and the file is not saved.
        Dim appSetting As AppSettingsItem = _SettingsEditor.Item(connection.ConnectionName)
        If IsNothing(appSetting) Then
            Return False
        End If
        appSetting.Value = connection.ToConfigurationString(True)
        _SettingsEditor.Save()
        Return True
    End Function
#End Region


End Class
