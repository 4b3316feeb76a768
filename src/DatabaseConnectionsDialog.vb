' Lets the user edit a list of named database connections of three server kinds (SQL Server,
' Microsoft Access and Oracle) in one dialog. When a name is picked in the list box,
' SaveCurrentConnection first writes the fields shown for the previously picked connection back
' into it, and then UpdateUI loads the new one. The authentication radio-button handlers fill or
' clear the user, password and workgroup boxes as those buttons change. Each connection saved this
' way is recorded by name in _updatedConnections, and OK passes those records to the
' DatabaseConnectionList through its Update method. Test connection saves the shown fields and
' then opens and closes an OLE DB connection built from them.
Option Strict Off
Option Explicit On
Imports System
Imports System.Collections
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows.Forms
Imports GalvaVik.Base.Configuration
Imports GalvaVik.Base.Configuration.DatabaseConnection

''' <summary>
''' Success is signalled through DialogResult, which btnOK_Click sets to OK only after all recorded
''' edits have been applied to DatabaseConnections.
''' </summary>
Public Class DatabaseConnectionsDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The connection whose values the edit fields show and into which SaveCurrentConnection writes
    ''' them. It is Nothing until the first list selection, and in that case SaveCurrentConnection,
    ''' UpdateUI and the radio handlers leave everything alone.
    ''' </summary>
    Private _currentConnection As DatabaseConnection
    ''' <summary>
    ''' Maps a ConnectionName to the DatabaseConnection last saved under that name. A later save of
    ''' the same name overwrites the entry, so each name appears once. It gains an entry for every
    ''' connection the user leaves, tests or confirms without a validation warning, whether or not
    ''' it was changed, and Reset empties it.
    ''' </summary>
    Private _updatedConnections As Hashtable

    ''' <summary>
    ''' Get or set the DatabaseConnections list
    ''' </summary>
    Private _databaseConnections As DatabaseConnectionList
    ''' <summary>
    ''' Exposes the list being edited. The dialog reads names and connections from it and, on OK,
    ''' applies the recorded edits to it through Update.
    ''' </summary>
    Public Property DatabaseConnections() As DatabaseConnectionList
        Get
            Return _databaseConnections
        End Get
        Set(ByVal Value As DatabaseConnectionList)
            _databaseConnections = Value
        End Set
    End Property

    Sub New(ByVal databaseConnections As DatabaseConnectionList)
        MyBase.New()

        ' The list must be stored before InitializeDatabaseList runs, because that method reads it
        ' through the property.
        _databaseConnections = databaseConnections
        ' Created here so every later save and Reset can use it without a Nothing check.
        _updatedConnections = New Hashtable()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Must run after InitializeComponent, which creates lbxConnections. Setting SelectedIndex
        ' inside it raises SelectedIndexChanged, and that handler loads the first connection into
        ' the fields.
        InitializeDatabaseList()
    End Sub

    ''' <summary>
    ''' Populate the list of connections names
    ''' </summary>
    Private Sub InitializeDatabaseList()
        ' With no list, the box stays empty and _currentConnection stays Nothing, so the other
        ' handlers leave the fields untouched.
        If Not IsNothing(DatabaseConnections) Then
            ' Update the list of connection names
            Dim connection As DatabaseConnection
            For Each connection In DatabaseConnections.GetConnectionList
                ' Only names are listed. The name is the key used everywhere in this dialog: the
                ' selection handler looks the connection up with DatabaseConnections.Item, and
                ' _updatedConnections is keyed by it.
                lbxConnections.Items.Add(connection.ConnectionName)
            Next
            ' Selecting the first entry raises SelectedIndexChanged. Because _currentConnection is
            ' still Nothing, SaveCurrentConnection returns True without validating, and the first
            ' connection is loaded.
            lbxConnections.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Set the text to the selected object's corresponding value.  
    ''' </summary>
    Private Sub lbxConnections_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbxConnections.SelectedIndexChanged
        ' Save data entered for last connection. When a value is missing, the warning is shown and
        ' the last connection stays selected, with its fields as entered.
        If SaveCurrentConnection() = False Then
            ' The handler is detached while the old name is reselected. Otherwise that reselection
            ' would raise this event again, call SaveCurrentConnection on the same incomplete
            ' fields, and show the warning a second time.
            RemoveHandler lbxConnections.SelectedIndexChanged, AddressOf lbxConnections_SelectedIndexChanged
            lbxConnections.SelectedItem = _currentConnection.ConnectionName
            AddHandler lbxConnections.SelectedIndexChanged, AddressOf lbxConnections_SelectedIndexChanged
            Return
        End If

        ' Set _currentConnection to selected connection
        Dim connectionName As String
        connectionName = CStr(lbxConnections.SelectedItem)
        ' The selected name is resolved to its DatabaseConnection before UpdateUI runs, because
        ' UpdateUI reads only _currentConnection.
        _currentConnection = DatabaseConnections.Item(connectionName)

        ' Update data
        UpdateUI()
    End Sub

    ''' <summary>
    ''' Set/reset Windows authentication/None radio button.
    ''' </summary>
    Private Sub rbtnAuth1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtnAuth1.CheckedChanged
        ' Runs when the user clicks the button and also when UpdateUI clears or sets it. It acts
        ' only on the checked state and leaves the other buttons' handlers to set up their fields
        ' when they become checked.
        If Not IsNothing(_currentConnection) Then
            ' For every server kind this option means no user or password is needed. Both boxes
            ' are disabled and emptied, and SaveCurrentConnection then stores Nothing for them.
            Select Case (_currentConnection.TypeOfServer)
                Case ServerType.SqlServer, ServerType.Oracle
                    If rbtnAuth1.Checked = True Then
                        lblUser.Enabled = False
                        tbxUser.Enabled = False
                        tbxUser.Text = ""
                        lblPassword.Enabled = False
                        tbxPassword.Enabled = False
                        tbxPassword.Text = ""
                    End If

                Case ServerType.MsAccess
                    If rbtnAuth1.Checked = True Then
                        lblUser.Enabled = False
                        tbxUser.Enabled = False
                        tbxUser.Text = ""
                        lblPassword.Enabled = False
                        ' The MS Access branch of rbtnAuth2 relabels the password as a database
                        ' password, so the plain caption is restored here.
                        lblPassword.Text = "Password:"
                        tbxPassword.Enabled = False
                        tbxPassword.Text = ""
                    End If


            End Select
        End If
    End Sub

    ''' <summary>
    ''' Set/reset server name/password radio button.
    ''' </summary>
    Private Sub rbtnAuth2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtnAuth2.CheckedChanged
        If Not IsNothing(_currentConnection) Then
            Select Case (_currentConnection.TypeOfServer)
                ' Name and password login for SQL Server or Oracle. The boxes are enabled and
                ' refilled from the saved UserName and Password, so switching back to this option
                ' shows the stored values.
                Case ServerType.SqlServer, ServerType.Oracle
                    If rbtnAuth2.Checked = True Then
                        lblUser.Enabled = True
                        tbxUser.Enabled = True
                        lblPassword.Enabled = True
                        ' Resets the caption that the MS Access branch below changes.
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

                ' For MS Access this option is a single database password with no user name. The
                ' user box stays disabled, and the password box shows DatabasePassword rather than
                ' Password.
                Case ServerType.MsAccess
                    If rbtnAuth2.Checked = True Then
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
    ''' Set/reset workgroup security radio button.
    ''' </summary>
    Private Sub rbtnAuth3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtnAuth3.CheckedChanged
        ' Only MS Access has a third option. UpdateUI hides this button for the other kinds and
        ' hides the workgroup controls for them itself, because this handler does nothing in those
        ' cases.
        If Not IsNothing(_currentConnection) Then
            Select Case (_currentConnection.TypeOfServer)
                Case ServerType.MsAccess
                    ' Checking shows the user, password and workgroup file fields, filled from
                    ' UserName, Password and SystemDatabase. Unchecking, which UpdateUI does
                    ' before choosing a button, hides the workgroup controls again.
                    If rbtnAuth3.Checked = True Then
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
    ''' Open file dialog to get database server file.
    ''' </summary>
    Private Sub btnBrowseServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseServer.Click
        Dim fileDialog As New OpenFileDialog()
        fileDialog.Title = "Select Microsoft Access Database File"
        fileDialog.InitialDirectory = "C:\"
        fileDialog.Filter = "Microsoft Access Databases (*.mdb)|*.mdb"
        fileDialog.RestoreDirectory = True

        ' Only the chosen path is copied into tbxServer. It reaches the connection's
        ' DatabaseServer when SaveCurrentConnection next runs, and VerifyConnection checks that
        ' the file exists.
        If (fileDialog.ShowDialog() = DialogResult.OK) Then
            Dim filePath As String = fileDialog.FileName
            If (filePath IsNot Nothing) Then
                tbxServer.Text = filePath
            End If
        End If
    End Sub

    ''' <summary>
    ''' Open file dialog to get workgroup file.
    ''' </summary>
    Private Sub btnBrowseWorkgroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseWorkgroup.Click
        Dim fileDialog As New OpenFileDialog()
        fileDialog.Title = "Select Workgroup Information File"
        fileDialog.InitialDirectory = "C:\"
        fileDialog.Filter = "mdw files (*.mdw)|*.mdw"
        fileDialog.RestoreDirectory = True

        ' The chosen workgroup file path goes into tbxWorkgroupSecurity, which
        ' SaveCurrentConnection requires when workgroup security is selected.
        If (fileDialog.ShowDialog() = DialogResult.OK) Then
            Dim filePath As String = fileDialog.FileName
            If (filePath IsNot Nothing) Then
                tbxWorkgroupSecurity.Text = filePath
            End If
        End If
    End Sub


    ''' <summary>
    ''' Updates the UI with _currentConnection's values.
    ''' </summary>
    Private Sub UpdateUI()
        ' First reconfigures the shared controls for the connection's server kind: captions, the
        ' Database box, the browse buttons and the third radio button. It then checks one
        ' authentication button, and the radio handlers raised by those Checked assignments fill
        ' the user, password and workgroup boxes.
        If Not IsNothing(_currentConnection) Then
            Select Case (_currentConnection.TypeOfServer)
                ' SQL Server is the only kind that shows and fills the Database box.
                Case ServerType.SqlServer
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
                    tbxDatabase.Text() = _currentConnection.DatabaseName
                    tbxServer.Text() = _currentConnection.DatabaseServer
                    ' Both buttons are cleared first so that setting one to True always raises
                    ' CheckedChanged, even when that button was already checked for the previous
                    ' connection. Its handler then reloads the user and password for this
                    ' connection.
                    rbtnAuth1.Checked = False
                    rbtnAuth2.Checked = False
                    ' Example: IntegratedSecurity True checks rbtnAuth1, which empties and
                    ' disables user and password. False checks rbtnAuth2, which fills them from
                    ' UserName and Password.
                    If _currentConnection.IntegratedSecurity = True Then
                        rbtnAuth1.Checked = True
                    Else
                        rbtnAuth2.Checked = True
                    End If
                Case ServerType.MsAccess
                    lblDatabase.Enabled = False
                    lblDatabase.Visible = False
                    tbxDatabase.Enabled = False
                    tbxDatabase.Visible = False
                    ' For MS Access, tbxServer holds the database file path and is saved to
                    ' DatabaseServer.
                    lblServer.Text = "Database file:"
                    btnBrowseServer.Enabled = True
                    btnBrowseServer.Visible = True
                    rbtnAuth1.Text = "None"
                    rbtnAuth2.Text = "Database password:"
                    rbtnAuth3.Text = "Workgroup security"
                    rbtnAuth3.Enabled = True
                    rbtnAuth3.Visible = True
                    tbxServer.Text() = _currentConnection.DatabaseServer
                    ' All three buttons are cleared. Unchecking rbtnAuth3 hides the workgroup
                    ' controls through its handler before the matching option is checked.
                    rbtnAuth1.Checked = False
                    rbtnAuth2.Checked = False
                    rbtnAuth3.Checked = False
                    ' The option is inferred from which fields are set, with DatabasePassword
                    ' taking priority over SystemDatabase. This works because
                    ' SaveCurrentConnection sets the fields of unused options to Nothing. Example:
                    ' DatabasePassword Nothing and SystemDatabase set selects workgroup security.
                    If IsNothing(_currentConnection.DatabasePassword) = False Then
                        rbtnAuth2.Checked = True
                    ElseIf IsNothing(_currentConnection.SystemDatabase) = False Then
                        rbtnAuth3.Checked = True
                    Else
                        rbtnAuth1.Checked = True
                    End If
                ' Oracle mirrors SQL Server but has no Database box, so only the server name and
                ' login are shown.
                Case ServerType.Oracle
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
                    tbxServer.Text() = _currentConnection.DatabaseServer
                    rbtnAuth1.Checked = False
                    rbtnAuth2.Checked = False
                    If _currentConnection.IntegratedSecurity = True Then
                        rbtnAuth1.Checked = True
                    Else
                        rbtnAuth2.Checked = True
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Get the values from the UI pertaining to _currentConnection.
    ''' </summary>
    ''' <returns>true, if values are properly entered.</returns>
    Private Function SaveCurrentConnection() As Boolean
        ' With no current connection there is nothing to validate, so it returns True. This is
        ' what lets the first selection at startup pass.
        If IsNothing(_currentConnection) = False Then
            Select Case (_currentConnection.TypeOfServer)
                Case ServerType.SqlServer
                    ' Both names are required. If either is empty, a warning is shown and False is
                    ' returned before anything is written, so the connection keeps its earlier
                    ' values.
                    If Me.tbxDatabase.Text.Length = 0 Or Me.tbxServer.Text.Length = 0 Then
                        System.Windows.Forms.MessageBox.Show("Please enter values for both the Database and Server names.", "Missing Values", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return False
                    Else
                        _currentConnection.DatabaseName = Me.tbxDatabase.Text
                        _currentConnection.DatabaseServer = Me.tbxServer.Text
                        ' Integrated security sets the stored user and password to Nothing, so
                        ' they are not kept for an option that does not use them.
                        If Me.rbtnAuth1.Checked = True Then
                            _currentConnection.IntegratedSecurity = True
                            _currentConnection.UserName() = Nothing
                            _currentConnection.Password() = Nothing
                        Else
                            _currentConnection.IntegratedSecurity = False
                            _currentConnection.UserName = Me.tbxUser.Text
                            _currentConnection.Password = Me.tbxPassword.Text
                        End If
                    End If
                Case ServerType.MsAccess
                    If Me.tbxServer.Text.Length = 0 Then
                        System.Windows.Forms.MessageBox.Show("Please select a database file.", "Select Database File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return False
                    Else
                        _currentConnection.DatabaseServer = Me.tbxServer.Text
                        ' Each option writes its own fields and sets the others to Nothing.
                        ' UpdateUI relies on this to pick the same option again from whichever
                        ' fields are non-Nothing.
                        If Me.rbtnAuth1.Checked = True Then
                            ' None authentication type
                            _currentConnection.UserName() = Nothing
                            _currentConnection.Password() = Nothing
                            _currentConnection.DatabasePassword() = Nothing
                            _currentConnection.SystemDatabase = Nothing
                        ElseIf Me.rbtnAuth2.Checked = True Then
                            ' Database password authentication type
                            If Me.tbxPassword.Text.Length = 0 Then
                                System.Windows.Forms.MessageBox.Show("Please select a database password.", "Select Password", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Return False
                            Else
                                _currentConnection.UserName() = Nothing
                                _currentConnection.Password() = Nothing
                                _currentConnection.DatabasePassword() = Me.tbxPassword.Text
                                _currentConnection.SystemDatabase() = Nothing
                            End If
                        ElseIf Me.rbtnAuth3.Checked = True Then
                            ' Workgroup security authentication type
                            If Me.tbxUser.Text.Length = 0 Or Me.tbxPassword.Text.Length = 0 Then
                                ' User name, password and workgroup file are all required. They
                                ' are checked in that order, and each failure shows its own
                                ' warning and returns False.
                                System.Windows.Forms.MessageBox.Show("Please select a user name and password.", "Missing Values", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Return False
                            ElseIf Me.tbxWorkgroupSecurity.Text.Length = 0 Then
                                System.Windows.Forms.MessageBox.Show("Please select a workgroup information file.", "Select Workgroup Information File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Return False
                            Else
                                _currentConnection.UserName() = Me.tbxUser.Text
                                _currentConnection.Password() = Me.tbxPassword.Text
                                _currentConnection.DatabasePassword() = Nothing
                                _currentConnection.SystemDatabase() = Me.tbxWorkgroupSecurity.Text
                            End If
                        End If
                    End If
                ' Same as SQL Server, except that only the server name is required.
                Case ServerType.Oracle
                    If Me.tbxServer.Text.Length = 0 Then
                        System.Windows.Forms.MessageBox.Show("Please enter a Server name.", "Missing Values", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return False
                    Else
                        _currentConnection.DatabaseServer = Me.tbxServer.Text
                        If Me.rbtnAuth1.Checked = True Then
                            _currentConnection.IntegratedSecurity = True
                            _currentConnection.UserName() = Nothing
                            _currentConnection.Password() = Nothing
                        Else
                            _currentConnection.IntegratedSecurity = False
                            _currentConnection.UserName = Me.tbxUser.Text
                            _currentConnection.Password = Me.tbxPassword.Text
                        End If
                    End If
            End Select
            ' Reached only after every check for the current kind has passed. The name keys the
            ' entry, so saving the same connection again replaces its earlier entry instead of
            ' adding a second one.
            _updatedConnections.Item(_currentConnection.ConnectionName) = _currentConnection
        End If
        Return (True)
    End Function

    ''' <summary>
    ''' Call SaveCurrentConnection which tries to, from the UI, update _currentConnection.  
    ''' If it fails (e.g. failed to get all necessary information), stop.
    ''' Else, Try connecting with the connection string.
    ''' </summary>
    Private Sub btnTestConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestConnection.Click
        ' Saving first means the test uses exactly what is shown, and the connection is recorded
        ' for OK even if the test then fails.
        If SaveCurrentConnection() = False Then
            Return
        End If

        ' VerifyConnection shows its own warning on failure, so only success is reported here.
        If IsNothing(_currentConnection) = False Then
            ' Check that _currentConnection is properly installed.
            If VerifyConnection(_currentConnection) = True Then
                System.Windows.Forms.MessageBox.Show("The database connection was verified successfully.", "Connection verified", MessageBoxButtons.OK)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the record of saved edits is dropped, so OK will update just the connections saved
    ''' after this point. The fields are reloaded from whatever DatabaseConnections.Item returns for
    ''' the selected name.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        ' Remove all updated and saved connections
        _updatedConnections.Clear()

        ' Set _currentConnection to selected connection
        Dim connectionName As String
        connectionName = CStr(lbxConnections.SelectedItem)
        _currentConnection = DatabaseConnections.Item(connectionName)

        ' Update data
        UpdateUI()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The form closes only after the connections are written, when DialogResult is set to OK
        ' below: a DialogResult on btnOK itself closes it under Mono before this handler runs.
        ' Setting None keeps the dialog open so the user can correct the reported field.
        If SaveCurrentConnection() = False Then
            Me.DialogResult = DialogResult.None
            Return
        End If

        ' Save all modified connection parameters
        For Each connection As DatabaseConnection In DatabaseConnections.GetConnectionList
            ' Walks the list rather than the Hashtable, so updates are applied in list order and
            ' only names with a saved entry are passed to Update.
            If _updatedConnections.ContainsKey(connection.ConnectionName) Then
                Dim newConnection As DatabaseConnection
                ' The Hashtable returns Object, so the entry is cast back to DatabaseConnection
                ' before Update.
                newConnection = CType(_updatedConnections.Item(connection.ConnectionName), DatabaseConnection)
                DatabaseConnections.Update(newConnection)
            End If
        Next
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Returns True only when an OLE DB connection built from ToConnectionString(True) opens. Each
    ''' failure is reported to the user here in a message box, so callers only test the result.
    ''' </summary>
    Private Function VerifyConnection(ByVal connection As DatabaseConnection) As Boolean
        ' Save and set cursor to WaitCursor
        Dim currentCursor As System.Windows.Forms.Cursor = System.Windows.Forms.Cursor.Current
        ' The previous cursor is kept so it can be restored after the connect attempt.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        Try
            ' If MS Access database file is missing, give error message.
            If connection.TypeOfServer = ServerType.MsAccess AndAlso Not File.Exists(connection.DatabaseServer) Then
                ' False is returned without attempting a connection, and the missing path is named
                ' in the warning.
                Dim errorMessage As String = "Unable to connect to database " + connection.DatabaseServer + ".  The file does not exist."
                System.Windows.Forms.MessageBox.Show(errorMessage, "Unable to verify connection", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            ' Form connection string
            Dim connectionString As String = connection.ToConnectionString(True)

            ' Connect and then disconnect
            Dim oleDbConnection As New OleDbConnection(connectionString)
            ' Open throws if the database cannot be reached or the login fails. Closing straight
            ' afterwards means the check holds no connection open.
            oleDbConnection.Open()
            oleDbConnection.Close()
        Catch ex As Exception
            ' Build error message
            Dim errorMessage As String
            ' The message text depends on the server kind. For SQL Server, the hint about the
            ' user's default database is added only when DatabaseName is blank.
            If connection.TypeOfServer = ServerType.SqlServer Then
                If connection.DatabaseName Is Nothing OrElse connection.DatabaseName.Trim() = "" Then
                    errorMessage = "Unable to connect to " & connection.DatabaseServer & " server.  Error: " & ex.Message _
                    & ControlChars.NewLine & ControlChars.NewLine & _
                    "Please make sure your database is running and your database account is still valid." _
                     & "  In addition, make sure that the database user has access to its default database.  Also, the SQL Server name could either be " + connection.DatabaseServer + " or " + connection.DatabaseServer + "\[instance name]."
                Else
                    errorMessage = "Unable to connect to " + connection.DatabaseName + " database on " + connection.DatabaseServer + " server.  Error: " & ex.Message _
                                      & ControlChars.NewLine & ControlChars.NewLine & _
                                      "Please make sure your database is running and your database account is still valid." _
                                       & "  Also, the SQL Server name could either be " + connection.DatabaseServer + " or " + connection.DatabaseServer + "\[instance name]."
                End If
            ElseIf connection.TypeOfServer = ServerType.MsAccess Then
                errorMessage = "Unable to connect to " + connection.DatabaseServer + " server.  Error: " & ex.Message
            ElseIf connection.TypeOfServer = ServerType.Oracle Then
                errorMessage = "Unable to connect to " + connection.DatabaseServer + " server.  Error: " & ex.Message
            End If

            ' Need to reset back from WaitCursor
            System.Windows.Forms.Cursor.Current = currentCursor

            ' Print error message
            System.Windows.Forms.MessageBox.Show(errorMessage, "Unable to verify connection", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try

        ' Need to reset back from WaitCursor
        System.Windows.Forms.Cursor.Current = currentCursor

        ' Reached only when both Open and Close succeeded.
        Return True
    End Function
End Class
