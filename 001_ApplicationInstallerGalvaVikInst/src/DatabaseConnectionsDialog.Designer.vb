Partial Public Class DatabaseConnectionsDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' components is required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resourceManager As New System.Resources.ResourceManager(GetType(DatabaseConnectionsDialog))
        Me.btnOK = New System.Windows.Forms.Button
        Me.lbxConnections = New System.Windows.Forms.ListBox
        Me.tbxDatabase = New System.Windows.Forms.TextBox
        Me.tbxServer = New System.Windows.Forms.TextBox
        Me.tbxUser = New System.Windows.Forms.TextBox
        Me.tbxPassword = New System.Windows.Forms.TextBox
        Me.rbtnAuth1 = New System.Windows.Forms.RadioButton
        Me.rbtnAuth2 = New System.Windows.Forms.RadioButton
        Me.lblDatabase = New System.Windows.Forms.Label
        Me.lblServer = New System.Windows.Forms.Label
        Me.lblUser = New System.Windows.Forms.Label
        Me.lblPassword = New System.Windows.Forms.Label
        Me.lblAuthentication = New System.Windows.Forms.Label
        Me.btnTestConnection = New System.Windows.Forms.Button
        Me.btnReset = New System.Windows.Forms.Button
        Me.lblDatabaseConnections = New System.Windows.Forms.Label
        Me.lblInstructions = New System.Windows.Forms.Label
        Me.rbtnAuth3 = New System.Windows.Forms.RadioButton
        Me.lblWorkgroupSecurity = New System.Windows.Forms.Label
        Me.tbxWorkgroupSecurity = New System.Windows.Forms.TextBox
        Me.btnBrowseServer = New System.Windows.Forms.Button
        Me.btnBrowseWorkgroup = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOK.Location = New System.Drawing.Point(344, 328)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(72, 23)
        Me.btnOK.TabIndex = 21
        Me.btnOK.Text = "OK"
        '
        'lbxConnections
        '
        Me.lbxConnections.Location = New System.Drawing.Point(8, 88)
        Me.lbxConnections.Name = "lbxConnections"
        Me.lbxConnections.Size = New System.Drawing.Size(136, 160)
        Me.lbxConnections.TabIndex = 2
        '
        'tbxDatabase
        '
        Me.tbxDatabase.Location = New System.Drawing.Point(272, 72)
        Me.tbxDatabase.Name = "tbxDatabase"
        Me.tbxDatabase.Size = New System.Drawing.Size(144, 20)
        Me.tbxDatabase.TabIndex = 4
        Me.tbxDatabase.Text = ""
        '
        'tbxServer
        '
        Me.tbxServer.Location = New System.Drawing.Point(272, 96)
        Me.tbxServer.Name = "tbxServer"
        Me.tbxServer.Size = New System.Drawing.Size(144, 20)
        Me.tbxServer.TabIndex = 6
        Me.tbxServer.Text = ""
        '
        'tbxUser
        '
        Me.tbxUser.Location = New System.Drawing.Point(272, 200)
        Me.tbxUser.Name = "tbxUser"
        Me.tbxUser.Size = New System.Drawing.Size(144, 20)
        Me.tbxUser.TabIndex = 13
        Me.tbxUser.Text = ""
        '
        'tbxPassword
        '
        Me.tbxPassword.Location = New System.Drawing.Point(272, 232)
        Me.tbxPassword.Name = "tbxPassword"
        Me.tbxPassword.Size = New System.Drawing.Size(144, 20)
        Me.tbxPassword.TabIndex = 15
        Me.tbxPassword.Text = ""
        '
        'rbtnAuth1
        '
        Me.rbtnAuth1.Location = New System.Drawing.Point(272, 120)
        Me.rbtnAuth1.Name = "rbtnAuth1"
        Me.rbtnAuth1.Size = New System.Drawing.Size(152, 24)
        Me.rbtnAuth1.TabIndex = 9
        Me.rbtnAuth1.Text = "Windows authentication"
        '
        'rbtnAuth2
        '
        Me.rbtnAuth2.Location = New System.Drawing.Point(272, 144)
        Me.rbtnAuth2.Name = "rbtnAuth2"
        Me.rbtnAuth2.Size = New System.Drawing.Size(168, 24)
        Me.rbtnAuth2.TabIndex = 10
        Me.rbtnAuth2.Text = "SQL Server name/password"
        '
        'lblDatabase
        '
        Me.lblDatabase.Location = New System.Drawing.Point(160, 72)
        Me.lblDatabase.Name = "lblDatabase"
        Me.lblDatabase.Size = New System.Drawing.Size(88, 16)
        Me.lblDatabase.TabIndex = 3
        Me.lblDatabase.Text = "Database:"
        Me.lblDatabase.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblServer
        '
        Me.lblServer.Location = New System.Drawing.Point(160, 96)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(88, 16)
        Me.lblServer.TabIndex = 5
        Me.lblServer.Text = "Server:"
        Me.lblServer.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUser
        '
        Me.lblUser.Location = New System.Drawing.Point(160, 200)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(96, 16)
        Me.lblUser.TabIndex = 12
        Me.lblUser.Text = "User name:"
        Me.lblUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(160, 232)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(112, 16)
        Me.lblPassword.TabIndex = 14
        Me.lblPassword.Text = "Password:"
        Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblAuthentication
        '
        Me.lblAuthentication.Location = New System.Drawing.Point(160, 120)
        Me.lblAuthentication.Name = "lblAuthentication"
        Me.lblAuthentication.Size = New System.Drawing.Size(96, 16)
        Me.lblAuthentication.TabIndex = 8
        Me.lblAuthentication.Text = "Authentication:"
        Me.lblAuthentication.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnTestConnection
        '
        Me.btnTestConnection.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnTestConnection.Location = New System.Drawing.Point(288, 296)
        Me.btnTestConnection.Name = "btnTestConnection"
        Me.btnTestConnection.Size = New System.Drawing.Size(112, 23)
        Me.btnTestConnection.TabIndex = 19
        Me.btnTestConnection.Text = "Test Connection"
        '
        'btnReset
        '
        Me.btnReset.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnReset.Location = New System.Drawing.Point(264, 328)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(72, 23)
        Me.btnReset.TabIndex = 20
        Me.btnReset.Text = "Reset"
        '
        'lblDatabaseConnections
        '
        Me.lblDatabaseConnections.Location = New System.Drawing.Point(8, 72)
        Me.lblDatabaseConnections.Name = "lblDatabaseConnections"
        Me.lblDatabaseConnections.Size = New System.Drawing.Size(120, 16)
        Me.lblDatabaseConnections.TabIndex = 1
        Me.lblDatabaseConnections.Text = "Database connections:"
        Me.lblDatabaseConnections.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblInstructions
        '
        Me.lblInstructions.Location = New System.Drawing.Point(8, 8)
        Me.lblInstructions.Name = "lblInstructions"
        Me.lblInstructions.Size = New System.Drawing.Size(408, 48)
        Me.lblInstructions.TabIndex = 0
        Me.lblInstructions.Text = "In order for your application to work correctly you need to update the database co" & _
        "nnection information in the Web.config file. Also, if required the stored proced" & _
        "ures will get installed in the database(s)."
        '
        'rbtnAuth3
        '
        Me.rbtnAuth3.Location = New System.Drawing.Point(272, 168)
        Me.rbtnAuth3.Name = "rbtnAuth3"
        Me.rbtnAuth3.Size = New System.Drawing.Size(168, 24)
        Me.rbtnAuth3.TabIndex = 11
        Me.rbtnAuth3.Text = "Workgroup security"
        '
        'lblWorkgroupSecurity
        '
        Me.lblWorkgroupSecurity.Location = New System.Drawing.Point(88, 264)
        Me.lblWorkgroupSecurity.Name = "lblWorkgroupSecurity"
        Me.lblWorkgroupSecurity.Size = New System.Drawing.Size(184, 16)
        Me.lblWorkgroupSecurity.TabIndex = 16
        Me.lblWorkgroupSecurity.Text = "Workgroup information file (.mdw):"
        Me.lblWorkgroupSecurity.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tbxWorkgroupSecurity
        '
        Me.tbxWorkgroupSecurity.Location = New System.Drawing.Point(272, 264)
        Me.tbxWorkgroupSecurity.Name = "tbxWorkgroupSecurity"
        Me.tbxWorkgroupSecurity.Size = New System.Drawing.Size(144, 20)
        Me.tbxWorkgroupSecurity.TabIndex = 17
        Me.tbxWorkgroupSecurity.Text = ""
        '
        'btnBrowseServer
        '
        Me.btnBrowseServer.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnBrowseServer.Location = New System.Drawing.Point(416, 96)
        Me.btnBrowseServer.Name = "btnBrowseServer"
        Me.btnBrowseServer.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseServer.TabIndex = 7
        Me.btnBrowseServer.Text = "..."
        '
        'btnBrowseWorkgroup
        '
        Me.btnBrowseWorkgroup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnBrowseWorkgroup.Location = New System.Drawing.Point(416, 264)
        Me.btnBrowseWorkgroup.Name = "btnBrowseWorkgroup"
        Me.btnBrowseWorkgroup.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseWorkgroup.TabIndex = 18
        Me.btnBrowseWorkgroup.Text = "..."
        '
        'DatabaseConnectionsDialog
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(448, 368)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnBrowseWorkgroup)
        Me.Controls.Add(Me.btnBrowseServer)
        Me.Controls.Add(Me.lblWorkgroupSecurity)
        Me.Controls.Add(Me.tbxWorkgroupSecurity)
        Me.Controls.Add(Me.tbxPassword)
        Me.Controls.Add(Me.tbxUser)
        Me.Controls.Add(Me.tbxServer)
        Me.Controls.Add(Me.tbxDatabase)
        Me.Controls.Add(Me.rbtnAuth3)
        Me.Controls.Add(Me.lblInstructions)
        Me.Controls.Add(Me.lblDatabaseConnections)
        Me.Controls.Add(Me.btnReset)
        Me.Controls.Add(Me.btnTestConnection)
        Me.Controls.Add(Me.lblAuthentication)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.lblServer)
        Me.Controls.Add(Me.lblDatabase)
        Me.Controls.Add(Me.rbtnAuth2)
        Me.Controls.Add(Me.rbtnAuth1)
        Me.Controls.Add(Me.lbxConnections)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resourceManager.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DatabaseConnectionsDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Verify Database Connections"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents lbxConnections As System.Windows.Forms.ListBox
    Friend WithEvents tbxDatabase As System.Windows.Forms.TextBox
    Friend WithEvents tbxServer As System.Windows.Forms.TextBox
    Friend WithEvents tbxUser As System.Windows.Forms.TextBox
    Friend WithEvents tbxPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblDatabase As System.Windows.Forms.Label
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents btnTestConnection As System.Windows.Forms.Button
    Friend WithEvents btnReset As System.Windows.Forms.Button
    Friend WithEvents lblDatabaseConnections As System.Windows.Forms.Label
    Friend WithEvents lblInstructions As System.Windows.Forms.Label
    Friend WithEvents rbtnAuth1 As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnAuth2 As System.Windows.Forms.RadioButton
    Friend WithEvents lblAuthentication As System.Windows.Forms.Label
    Friend WithEvents rbtnAuth3 As System.Windows.Forms.RadioButton
    Friend WithEvents lblWorkgroupSecurity As System.Windows.Forms.Label
    Friend WithEvents tbxWorkgroupSecurity As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseServer As System.Windows.Forms.Button
    Friend WithEvents btnBrowseWorkgroup As System.Windows.Forms.Button

End Class
