' Lets the user edit each database connection in a DatabaseConnectionList, test it, and on OK
' write it back and run a stored-procedure load script for each edited one. The list box drives
' the flow: picking an entry first saves the fields of the previous connection, then loads the new
' one through UpdateUI, whose radio-button changes fire the CheckedChanged handlers that fill and
' enable the credential fields. SaveCurrentConnection is the one path from the form back into a
' connection object; it validates per server type and records the saved object in a pending map
' keyed by connection name. The OK handler walks the original list, passing each pending
' connection to Update and then to LoadStoredProceduresInDB, while Reset empties the pending map.
Imports BaseClasses
Public Class DatabaseConnectionsDialog
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New(ByVal databaseConnections As DatabaseConnectionList, _
                   ByVal applicationName As String, ByVal applicationDirectory As String)
        MyBase.New()

        ' Assigned before InitializeDatabaseList runs, because selecting the first entry there
        ' raises SelectedIndexChanged, which looks the selected name up in this list.
        _databaseConnections = databaseConnections
        ' Created here, before any selection can happen, so SaveCurrentConnection, Reset and OK
        ' always find a map to use.
        _updatedConnections = New Hashtable

        ' Within this class these two values are read only by LoadStoredProceduresInDB, through
        ' the AppName and AppDirectory properties.
        _appName = applicationName
        _appDirectory = applicationDirectory

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        InitializeDatabaseList()
    End Sub

#End Region

    ''' <summary>
    ''' The connection shown in the form and the target of every save; it stays Nothing until the
    ''' first selection, and the handlers that read it test for Nothing first.
    ''' </summary>
    Private _currentConnection As Configuration.DatabaseConnection
    ''' <summary>
    ''' Connections saved since the dialog opened or since the last Reset, keyed by ConnectionName;
    ''' saving the same connection again replaces its entry, so each name appears at most once.
    ''' </summary>
    Private _updatedConnections As Hashtable
    Private _appName As String
    Private _appDirectory As String

    Private _databaseConnections As DatabaseConnectionList
    ''' <summary>
    ''' Setting this after construction does not refill the list box, which is filled only from the
    ''' constructor.
    ''' </summary>
    Property DatabaseConnections() As DatabaseConnectionList
        Get
            Return _databaseConnections
        End Get
        Set(ByVal Value As DatabaseConnectionList)
            _databaseConnections = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed unquoted as the first script argument, unlike the later arguments, which go through
    ''' QuoteArgument.
    ''' </summary>
    Property AppName() As String
        Get
            Return _appName
        End Get
        Set(ByVal Value As String)
            _appName = Value
        End Set
    End Property

    ''' <summary>
    ''' Base folder for the script path, the quoted second script argument, and the working
    ''' directory set before the script starts.
    ''' </summary>
    Property AppDirectory() As String
        Get
            Return _appDirectory
        End Get
        Set(ByVal Value As String)
            _appDirectory = Value
        End Set
    End Property


    ''' <summary>
    ''' Adds names in GetConnectionList order; when DatabaseConnections is Nothing the list stays
    ''' empty and no connection is ever loaded.
    ''' </summary>
    Private Sub InitializeDatabaseList()
        If Not IsNothing(DatabaseConnections) Then
            Dim connection As Configuration.DatabaseConnection
            For Each connection In DatabaseConnections.GetConnectionList()
                lbxConnections.Items.Add(connection.ConnectionName)
            Next
            ' This selection raises SelectedIndexChanged, which is what loads the first connection
            ' into the form; with _currentConnection still Nothing, the save step inside it does
            ' nothing.
            lbxConnections.SelectedIndex = 0
        End If
    End Sub

    Private Sub lbxConnections_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbxConnections.SelectedIndexChanged
        ' Stores the fields of the connection being left; the switch goes ahead whatever the save
        ' returns, and when validation fails the message is shown and that connection is not added
        ' to the pending map.
        SaveCurrentConnection()

        ' Update the UI to the newly selected connection info
        Dim connectionName As String = CType(lbxConnections.SelectedItem, String)
        Dim connection As Configuration.DatabaseConnection = DatabaseConnections.Item(connectionName)
        _currentConnection = connection
        ' UpdateUI sets the radio buttons, and their CheckedChanged handlers then fill the user
        ' and password boxes from this connection.
        UpdateUI()
    End Sub

    ''' <summary>
    ''' The first choice means integrated security for SQL Server and Oracle and no security for
    ''' Access, so in both cases the credential boxes are emptied and disabled; nothing happens when
    ''' the button is being unchecked.
    ''' </summary>
    Private Sub rbtnAuth1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbtnAuth1.CheckedChanged
        If Not IsNothing(_currentConnection) Then
            Select Case _currentConnection.TypeOfServer
                Case Configuration.DatabaseConnection.ServerType.SQLServer, Configuration.DatabaseConnection.ServerType.Oracle
                    If rbtnAuth1.Checked Then
                        lblUser.Enabled = False
                        tbxUser.Enabled = False
                        tbxUser.Text = ""
                        lblPassword.Enabled = False
                        tbxPassword.Enabled = False
                        tbxPassword.Text = ""
                    End If
                Case Configuration.DatabaseConnection.ServerType.Access
                    If rbtnAuth1.Checked Then
                        lblUser.Enabled = False
                        tbxUser.Enabled = False
                        tbxUser.Text = ""
                        lblPassword.Enabled = False
                        lblPassword.Text = "Password:"
                        tbxPassword.Enabled = False
                        tbxPassword.Text = ""
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' For SQL Server and Oracle the second choice is a name and password taken from UserName and
    ''' Password; for Access it is a database password only, so the user box is cleared and the
    ''' password box shows DatabasePassword under a changed caption, which the other cases set back
    ''' to Password.
    ''' </summary>
    Private Sub rbtnAuth2_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbtnAuth2.CheckedChanged
        If Not IsNothing(_currentConnection) Then
            Select Case _currentConnection.TypeOfServer
                Case Configuration.DatabaseConnection.ServerType.SQLServer, Configuration.DatabaseConnection.ServerType.Oracle
                    If rbtnAuth2.Checked Then
                        lblUser.Enabled = True
                        tbxUser.Enabled = True
                        lblPassword.Enabled = True
                        lblPassword.Text = "Password:"
                        tbxPassword.Enabled = True
                        If Not IsNothing(_currentConnection) Then
                            tbxUser.Text = _currentConnection.UserName
                        Else
                            tbxUser.Text = ""
                        End If
                        If Not IsNothing(_currentConnection) Then
                            tbxPassword.Text = _currentConnection.Password
                        Else
                            tbxPassword.Text = ""
                        End If
                    End If
                Case Configuration.DatabaseConnection.ServerType.Access
                    If rbtnAuth2.Checked Then
                        lblUser.Enabled = False
                        tbxUser.Enabled = False
                        tbxUser.Text = ""
                        lblPassword.Enabled = True
                        lblPassword.Text = "Database password:"
                        tbxPassword.Enabled = True
                        If Not IsNothing(_currentConnection) Then
                            tbxPassword.Text = _currentConnection.DatabasePassword
                        Else
                            tbxPassword.Text = ""
                        End If
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The third choice is handled only for Access, where it means workgroup security: user name,
    ''' password and the workgroup file held in SystemDatabase. Unlike the other two handlers it
    ''' also acts on unchecking, hiding the workgroup controls again when an Access connection moves
    ''' to another choice.
    ''' </summary>
    Private Sub rbtnAuth3_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbtnAuth3.CheckedChanged
        If Not IsNothing(_currentConnection) Then
            Select Case _currentConnection.TypeOfServer
                Case Configuration.DatabaseConnection.ServerType.Access
                    If rbtnAuth3.Checked Then
                        lblUser.Enabled = True
                        tbxUser.Enabled = True
                        lblPassword.Enabled = True
                        lblPassword.Text = "Password:"
                        tbxPassword.Enabled = True
                        If Not IsNothing(_currentConnection) Then
                            tbxUser.Text = _currentConnection.UserName
                        Else
                            tbxUser.Text = ""
                        End If
                        If Not IsNothing(_currentConnection) Then
                            tbxPassword.Text = _currentConnection.Password
                        Else
                            tbxPassword.Text = ""
                        End If
                        lblWorkgroupSecurity.Enabled = True
                        lblWorkgroupSecurity.Visible = True
                        tbxWorkgroupSecurity.Enabled = True
                        tbxWorkgroupSecurity.Visible = True
                        btnBrowseWorkgroup.Enabled = True
                        btnBrowseWorkgroup.Visible = True
                        If Not IsNothing(_currentConnection) Then
                            tbxWorkgroupSecurity.Text = _currentConnection.SystemDatabase
                        Else
                            tbxWorkgroupSecurity.Text = ""
                        End If
                    Else
                        lblWorkgroupSecurity.Enabled = False
                        lblWorkgroupSecurity.Visible = False
                        tbxWorkgroupSecurity.Enabled = False
                        tbxWorkgroupSecurity.Visible = False
                        btnBrowseWorkgroup.Enabled = False
                        btnBrowseWorkgroup.Visible = False
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' For Access the server box holds the database file path, and UpdateUI shows this button only
    ''' for Access connections.
    ''' </summary>
    Private Sub btnBrowseServer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowseServer.Click
        Dim ofdFileDialog As New OpenFileDialog
        With ofdFileDialog
            ' set the title
            .Title = "Select Microsoft Access Database File"

            ' Set the initial directory to the root of drive C
            .InitialDirectory = "C:\"

            ' filter the file dialog box to .mdb files
            .Filter = "Microsoft Access Databases (*.mdb)|*.mdb"

            ' restore the current directory before closing
            .RestoreDirectory = True

            If .ShowDialog = DialogResult.OK Then
                Dim filename As String = .FileName
                If (Not filename Is Nothing) Then
                    tbxServer.Text = filename
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' The chosen .mdw path lands in the workgroup box, which SaveCurrentConnection stores in
    ''' SystemDatabase.
    ''' </summary>
    Private Sub btnBrowseWorkgroup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowseWorkgroup.Click
        Dim ofdFileDialog As New OpenFileDialog
        With ofdFileDialog
            ' set the title
            .Title = "Select Workgroup Information File"

            ' Set the initial directory to the root of drive C
            .InitialDirectory = "C:\"

            ' filter the file dialog box to .mdw files
            .Filter = "mdw files (*.mdw)|*.mdw"

            ' restore the current directory before closing
            .RestoreDirectory = True

            If .ShowDialog = DialogResult.OK Then
                Dim filename As String = .FileName
                If (Not filename Is Nothing) Then
                    tbxWorkgroupSecurity.Text = filename
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Lays out the form for the current server type by relabelling shared controls: tbxServer
    ''' holds a server name for SQL Server and Oracle but a file path for Access, and the three
    ''' radio buttons change meaning per type. Only server and database values are loaded directly;
    ''' the credential boxes are filled by the CheckedChanged handlers that the final Checked
    ''' assignments raise.
    ''' </summary>
    Private Sub UpdateUI()
        If Not IsNothing(_currentConnection) Then
            Select Case _currentConnection.TypeOfServer
                Case Configuration.DatabaseConnection.ServerType.SQLServer
                    lblDatabase.Enabled = True
                    lblDatabase.Visible = True
                    lblDatabase.Text = "Database:"
                    tbxDatabase.Enabled = True
                    tbxDatabase.Visible = True
                    lblServer.Text = "Server:"
                    btnBrowseServer.Enabled = False
                    btnBrowseServer.Visible = False
                    rbtnAuth1.Text = "Windows authentication"
                    rbtnAuth2.Text = "SQL Server name/password"
                    rbtnAuth3.Enabled = False
                    rbtnAuth3.Visible = False
                    lblWorkgroupSecurity.Enabled = False
                    lblWorkgroupSecurity.Visible = False
                    tbxWorkgroupSecurity.Enabled = False
                    tbxWorkgroupSecurity.Visible = False
                    btnBrowseWorkgroup.Enabled = False
                    btnBrowseWorkgroup.Visible = False
                    tbxDatabase.Text = _currentConnection.DatabaseName
                    tbxServer.Text = _currentConnection.DatabaseServer
                    ' Clearing both before setting one makes a CheckedChanged event fire even when
                    ' the same button was already checked for the previous connection, so the
                    ' credential boxes are refilled from this one.
                    rbtnAuth1.Checked = False
                    rbtnAuth2.Checked = False
                    If _currentConnection.IntegratedSecurity Then
                        rbtnAuth1.Checked = True
                    Else
                        rbtnAuth2.Checked = True
                    End If
                ' The workgroup controls are not touched in this case; the third button's handler
                ' shows or hides them.
                Case Configuration.DatabaseConnection.ServerType.Access
                    lblDatabase.Enabled = False
                    lblDatabase.Visible = False
                    tbxDatabase.Enabled = False
                    tbxDatabase.Visible = False
                    lblServer.Text = "Database file:"
                    btnBrowseServer.Enabled = True
                    btnBrowseServer.Visible = True
                    rbtnAuth1.Text = "None"
                    rbtnAuth2.Text = "Database password:"
                    rbtnAuth3.Text = "Workgroup security"
                    rbtnAuth3.Enabled = True
                    rbtnAuth3.Visible = True
                    tbxServer.Text = _currentConnection.DatabaseServer
                    rbtnAuth1.Checked = False
                    rbtnAuth2.Checked = False
                    rbtnAuth3.Checked = False
                    ' Order is database password, then workgroup file, then none, and only Nothing
                    ' counts as unset, so an empty DatabasePassword still picks the password
                    ' option. Example: DatabasePassword Nothing and SystemDatabase holding a path
                    ' checks the third button, whose handler shows the workgroup controls with
                    ' that path.
                    If Not IsNothing(_currentConnection.DatabasePassword) Then
                        rbtnAuth2.Checked = True
                    ElseIf Not IsNothing(_currentConnection.SystemDatabase) Then
                        rbtnAuth3.Checked = True
                    Else
                        rbtnAuth1.Checked = True
                    End If
                ' Oracle has no database name box, so tbxDatabase is hidden and its text is not
                ' reloaded here.
                Case Configuration.DatabaseConnection.ServerType.Oracle
                    lblDatabase.Enabled = False
                    lblDatabase.Visible = False
                    tbxDatabase.Enabled = False
                    tbxDatabase.Visible = False
                    lblServer.Text = "Server:"
                    btnBrowseServer.Enabled = False
                    btnBrowseServer.Visible = False
                    rbtnAuth1.Text = "Windows authentication"
                    rbtnAuth2.Text = "Oracle name/password"
                    rbtnAuth3.Enabled = False
                    rbtnAuth3.Visible = False
                    lblWorkgroupSecurity.Enabled = False
                    lblWorkgroupSecurity.Visible = False
                    tbxWorkgroupSecurity.Enabled = False
                    tbxWorkgroupSecurity.Visible = False
                    btnBrowseWorkgroup.Enabled = False
                    btnBrowseWorkgroup.Visible = False
                    tbxServer.Text = _currentConnection.DatabaseServer
                    rbtnAuth1.Checked = False
                    rbtnAuth2.Checked = False
                    If _currentConnection.IntegratedSecurity Then
                        rbtnAuth1.Checked = True
                    Else
                        rbtnAuth2.Checked = True
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Copies the form fields into the current connection after validating them for its server
    ''' type, and returns False with a message at the first missing value. Values the chosen
    ''' authentication does not use are set to Nothing, so a saved connection carries one set of
    ''' credentials; with no current connection it returns True.
    ''' </summary>
    Private Function SaveCurrentConnection() As Boolean
        ' Get new values from UI and store in collection
        If Not IsNothing(_currentConnection) Then
            Select Case _currentConnection.TypeOfServer
                Case Configuration.DatabaseConnection.ServerType.SQLServer
                    ' Both boxes are checked before anything is written, so a failed SQL Server
                    ' save leaves the connection object unchanged.
                    If (tbxDatabase.Text.Length = 0) Or (tbxServer.Text.Length = 0) Then
                        MessageBox.Show("Please enter values for both the Database and Server names.", "Missing Values", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return False
                    End If
                    _currentConnection.DatabaseName = tbxDatabase.Text
                    _currentConnection.DatabaseServer = tbxServer.Text
                    If rbtnAuth1.Checked Then
                        _currentConnection.IntegratedSecurity = True
                        _currentConnection.UserName = Nothing
                        _currentConnection.Password = Nothing
                    Else
                        _currentConnection.IntegratedSecurity = False
                        _currentConnection.UserName = tbxUser.Text
                        _currentConnection.Password = tbxPassword.Text
                    End If
                Case Configuration.DatabaseConnection.ServerType.Access
                    ' The file path is written before the authentication checks below, so a later
                    ' failure in this case still leaves the new path in the connection object.
                    If (tbxServer.Text.Length = 0) Then
                        MessageBox.Show("Please select a database file.", "Select Database File", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return False
                    End If
                    _currentConnection.DatabaseServer = tbxServer.Text
                    ' IntegratedSecurity is not set for Access; the choice is carried by which of
                    ' DatabasePassword and SystemDatabase is non-Nothing, the same order UpdateUI
                    ' reads them in. With no button checked, only the path is saved.
                    If rbtnAuth1.Checked Then
                        _currentConnection.UserName = Nothing
                        _currentConnection.Password = Nothing
                        _currentConnection.DatabasePassword = Nothing
                        _currentConnection.SystemDatabase = Nothing
                    ElseIf rbtnAuth2.Checked Then
                        If tbxPassword.Text.Length = 0 Then
                            MessageBox.Show("Please select a database password.", "Select Password", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Return False
                        End If
                        _currentConnection.UserName = Nothing
                        _currentConnection.Password = Nothing
                        _currentConnection.DatabasePassword = tbxPassword.Text
                        _currentConnection.SystemDatabase = Nothing
                    ElseIf rbtnAuth3.Checked Then
                        ' User name and password are checked before the workgroup file, so with
                        ' all three empty only the first message appears.
                        If (tbxUser.Text.Length = 0) Or
                           (tbxPassword.Text.Length = 0) Then
                            MessageBox.Show("Please select a user name and password.", "Missing Values", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Return False
                        Else
                            If (tbxWorkgroupSecurity.Text.Length = 0) Then
                                MessageBox.Show("Please select a workgroup information file.", "Select Workgroup Information File", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Return False
                            Else
                                _currentConnection.UserName = tbxUser.Text
                                _currentConnection.Password = tbxPassword.Text
                                _currentConnection.DatabasePassword = Nothing
                                _currentConnection.SystemDatabase = tbxWorkgroupSecurity.Text
                            End If
                        End If
                    End If
                ' Same shape as the SQL Server case without a database name; with the name and
                ' password option chosen, empty boxes are saved as empty strings without a
                ' message.
                Case Configuration.DatabaseConnection.ServerType.Oracle
                    If (tbxServer.Text.Length = 0) Then
                        MessageBox.Show("Please enter a Server name.", "Missing Values", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return False
                    End If
                    _currentConnection.DatabaseServer = tbxServer.Text
                    If rbtnAuth1.Checked Then
                        _currentConnection.IntegratedSecurity = True
                        _currentConnection.UserName = Nothing
                        _currentConnection.Password = Nothing
                    Else
                        _currentConnection.IntegratedSecurity = False
                        _currentConnection.UserName = tbxUser.Text
                        _currentConnection.Password = tbxPassword.Text
                    End If
            End Select
            ' Reached only when every check in the chosen case passed; assigning through Item adds
            ' the name or replaces its earlier entry.
            _updatedConnections.Item(_currentConnection.ConnectionName) = _currentConnection
        End If
        Return (True)
    End Function

    ''' <summary>
    ''' Saving first makes the test use the values now in the form, and a failed save skips the
    ''' test; VerifyConnection shows its own failure message, so only success is reported here.
    ''' </summary>
    Private Sub btnTestConnection_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTestConnection.Click
        If SaveCurrentConnection() = True Then
            ' Got current connection, now test the connection
            If Not IsNothing(_currentConnection) Then
                If VerifyConnection(_currentConnection) Then
                    MessageBox.Show("The database connection was verified successfully.", "Connection verified", MessageBoxButtons.OK)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops every pending edit and reloads the selected connection without saving the fields
    ''' first; the form then shows whatever DatabaseConnections.Item returns for that name.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReset.Click
        _updatedConnections.Clear()
        Dim connectionName As String = CType(lbxConnections.SelectedItem, String)
        Dim connection As Configuration.DatabaseConnection = DatabaseConnections.Item(connectionName)
        _currentConnection = connection
        UpdateUI()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The dialog closes only once the values are saved, so a missing value keeps it open and
        ' the user can correct it.
        If SaveCurrentConnection() = False Then
            Exit Sub
        End If
        ' Walk through the updated database connections
        Try
            Cursor.Current = Cursors.WaitCursor
            Dim oldConnection As Configuration.DatabaseConnection
            ' Walks the original list rather than the map, so updates happen in list order and
            ' only for names still in the list; each updated connection then has its script run,
            ' whose result is not checked here.
            For Each oldConnection In DatabaseConnections.GetConnectionList()
                If _updatedConnections.ContainsKey(oldConnection.ConnectionName) Then
                    ' Update database connection info
                    Dim connection As Configuration.DatabaseConnection = _updatedConnections.Item(oldConnection.ConnectionName)
                    DatabaseConnections.Update(connection)
                    LoadStoredProceduresInDB(connection)
                End If
            Next
        Catch ex As Exception
            ' An exception leaves the dialog open because DialogResult is never set, while the
            ' Finally still restores the arrow cursor.
            Throw ex
        Finally
            Cursor.Current = Cursors.Arrow
        End Try
        ' Setting DialogResult closes a form shown modally and hands OK back to the caller.
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Returns True when an OleDb connection built from the connection's own connection string
    ''' opens; any exception becomes a message tailored to the server type and a False result.
    ''' </summary>
    Private Function VerifyConnection(ByVal connection As Configuration.DatabaseConnection) As Boolean
        Dim errMsg As String

        Dim currentCursor As Cursor = Cursor.Current
        Cursor.Current = Cursors.WaitCursor

        Try
            ' Check for MS Access
            If connection.TypeOfServer = Configuration.DatabaseConnection.ServerType.Access Then
                If (Not System.IO.File.Exists(connection.DatabaseServer)) Then
                    errMsg = "Unable to connect to database " + connection.DatabaseServer + _
                        ".  The file does not exist."
                    MessageBox.Show(errMsg, "Unable to verify connection", _
                                       MessageBoxButtons.OK, _
                                       MessageBoxIcon.Exclamation)
                    Return False
                End If
            End If

            ' Get the OleDb connection string value
            Dim oleDbConnectionString As String = _
                            connection.ToConnectionString(True)
            Dim oleDbConnection As New _
                    System.Data.OleDb.OleDbConnection(oleDbConnectionString)
            ' Opening is the whole test; the connection is closed at once and nothing is queried.
            oleDbConnection.Open()
            oleDbConnection.Close()
        Catch ex As Exception
            If connection.TypeOfServer = Configuration.DatabaseConnection.ServerType.SQLServer Then
                ' The SQL Server message depends on whether a database name was given; without one
                ' it also mentions the login's default database. Example: server db1 and no name
                ' give a message suggesting db1 or db1\[instance name].
                If connection.DatabaseName Is Nothing OrElse
                        connection.DatabaseName.Trim = "" Then
                    errMsg = "Unable to connect to " + connection.DatabaseServer + _
                        " server.  Error: " + ex.Message + _
                        ControlChars.NewLine + ControlChars.NewLine + _
                        "Please make sure your database is running and your database " + _
                         "account is still valid.  In addition, make sure that the " + _
                         "database user has access to its default database.  Also, the SQL Server " + _
                         "name could either be " + connection.DatabaseServer + " or " + _
                         connection.DatabaseServer + "\[instance name]."
                Else
                    errMsg = "Unable to connect to " + connection.DatabaseName + _
                    " database on " + connection.DatabaseServer + " server.  Error: " + ex.Message + _
                        ControlChars.NewLine + ControlChars.NewLine + _
                        "Please make sure your database is running and your database " + _
                        "account is still valid.  Also, the SQL Server " + _
                        "name could either be " + connection.DatabaseServer + " or " + _
                        connection.DatabaseServer + "\[instance name]."
                End If
            ElseIf connection.TypeOfServer = Configuration.DatabaseConnection.ServerType.Access Then
                errMsg = "Unable to connect to " + connection.DatabaseServer + _
                    " server.  Error: " + ex.Message
            ElseIf connection.TypeOfServer = Configuration.DatabaseConnection.ServerType.Oracle Then
                errMsg = "Unable to connect to " + connection.DatabaseServer + _
                    " server.  Error: " + ex.Message
            End If
            ' The cursor is put back before the message box so the wait cursor is not shown over
            ' it.
            Cursor.Current = currentCursor
            MessageBox.Show(errMsg, "Unable to verify connection", _
                               MessageBoxButtons.OK, _
                               MessageBoxIcon.Exclamation)
            Return False
        End Try
        Cursor.Current = currentCursor
        Return True
    End Function

    ''' <summary>
    ''' Runs LoadStoredProcedures.bat from the StoredProcedures folder for one connection and waits
    ''' for it to end. Returns False only when something inside the Try throws; a missing script is
    ''' reported but still returns True.
    ''' </summary>
    Private Function LoadStoredProceduresInDB(ByVal dbCon As Configuration.DatabaseConnection) As Boolean
        Dim param As String = ""
        Dim pathToScript As String = System.IO.Path.Combine(AppDirectory, "StoredProcedures\LoadStoredProcedures.bat")
        If System.IO.File.Exists(pathToScript) Then
            ' Argument order is name, quoted directory, server, database, then user and password
            ' when integrated security is off. Example: name App, directory C:\A, server srv,
            ' database db, integrated security gives  App "C:\A" "srv" "db" >
            ' LoadStoredProcedures.log.
            param = " " + AppName + " """ + AppDirectory + """ " + QuoteArgument(dbCon.DatabaseServer) + " " + QuoteArgument(dbCon.DatabaseName)
            If (Not dbCon.IntegratedSecurity) Then
                param += " " + QuoteArgument(dbCon.UserName) + " " + QuoteArgument(dbCon.Password)
            End If
            param += " > LoadStoredProcedures.log"
            Try
                ' Sets the working directory of the whole process, so the script runs in the
                ' StoredProcedures folder and later relative paths in the program resolve from
                ' there too.
                System.IO.Directory.SetCurrentDirectory(AppDirectory + "\StoredProcedures")
                Dim startInfo As New System.Diagnostics.ProcessStartInfo(pathToScript, param)
                startInfo.RedirectStandardOutput = False
                startInfo.ErrorDialog = True
                startInfo.CreateNoWindow = True
                startInfo.UseShellExecute = False
                Dim process As System.Diagnostics.Process = System.Diagnostics.Process.Start(startInfo)
                ' Each pass waits up to two seconds for exit, sleeps two more and repaints the
                ' dialog; no other window messages are handled on this thread meanwhile.
                Do While Not process.WaitForExit(2000)
                    System.Threading.Thread.Sleep(2000)
                    Refresh()
                Loop
                process.Close()
            Catch ex As System.Exception
                MessageBox.Show(ex.Message, "Unable to load stored procedures", _
                                   MessageBoxButtons.OK, _
                                   MessageBoxIcon.Exclamation)
                Return False
            End Try
        Else
            ' The missing script is reported, and the function then falls through to return True.
            MessageBox.Show(pathToScript + " does not exist!", "Unable to verify connection", _
                               MessageBoxButtons.OK, _
                               MessageBoxIcon.Exclamation)
        End If
        Return True
    End Function

    ' Wraps a value in quotes so the command interpreter treats it as a single argument
    Private Shared Function QuoteArgument(ByVal value As String) As String
        ' Nothing or empty becomes an empty quoted argument, so the arguments after it keep their places.
        If String.IsNullOrEmpty(value) Then
            Return """"""
        End If
        ' Embedded quotes are doubled inside the outer pair; for example ab"c becomes "ab""c".
        Return """" + value.Replace("""", """""") + """"
    End Function

End Class
