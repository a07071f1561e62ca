' Lets the user edit the MySQL connection stored in the registry. On load, the form is filled from
' saved values with defaults. Both buttons log in to the built-in mysql schema with the typed
' host, port and credentials, then look up the typed database name in INFORMATION_SCHEMA.SCHEMATA.
' Testing only reports the outcome. Saving also writes the registry, reruns
' Application.EnsureDatabaseRegistrySettings so DBHelper picks up the values, refreshes the login
' window's company list and closes the window.
Imports MySql.Data.MySqlClient

Public Class DatabaseSettingsWindow

    Private Sub DatabaseSettingsWindow_Loaded(sender As Object, e As RoutedEventArgs)
        Dim dbHost = RegistryHelper.GetDbHost()
        Dim dbPort = RegistryHelper.GetDbPort()
        Dim dbName = RegistryHelper.GetDbName()
        Dim dbUser = RegistryHelper.GetDbUser()
        Dim dbPassword = RegistryHelper.GetDbPassword()

        ' Blank registry values fall back to localhost, 3306 and root for display only; nothing is
        ' written until Save.
        txtHost.Text = If(String.IsNullOrWhiteSpace(dbHost), "localhost", dbHost)
        txtPort.Text = If(String.IsNullOrWhiteSpace(dbPort), "3306", dbPort)
        txtUser.Text = If(String.IsNullOrWhiteSpace(dbUser), "root", dbUser)

        Dim company = RegistryHelper.GetCompany()
        ' Uses the same precedence as Application.EnsureDatabaseRegistrySettings: saved name, else
        ' company lower-cased, else the fixed fallback name.
        txtDatabaseName.Text = If(Not String.IsNullOrWhiteSpace(dbName), dbName, If(Not String.IsNullOrWhiteSpace(company), company.ToLower(), "galrevex"))

        If Not String.IsNullOrWhiteSpace(dbPassword) Then
            ' The password box is left empty when nothing is saved.
            txtPassword.Password = dbPassword
        End If
    End Sub

    ''' <summary>
    ''' The built-in mysql schema on the typed host, port and login; the builder quotes any ; or
    ''' quote in the typed values.
    ''' </summary>
    Private Function MasterConnectionString(port As String) As String
        Dim builder As New MySqlConnectionStringBuilder()
        builder("Server") = txtHost.Text
        builder("Port") = port
        ' Connecting to the built-in mysql schema checks host and login without requiring the
        ' chosen database to exist, so a missing database is reported separately.
        builder("Database") = "mysql"
        builder("Uid") = txtUser.Text
        builder("Pwd") = txtPassword.Password
        Return builder.ConnectionString
    End Function

    Private Sub BtnTestConnection_Click(sender As Object, e As RoutedEventArgs)
        ' Step 1: Test connection string validity with Master database
        Try
            ' Uses the port text exactly as typed, unlike Save, which substitutes 3306 when it is
            ' blank.
            Dim masterConnString = MasterConnectionString(txtPort.Text)

            Using conn = New MySqlConnection(masterConnString)
                conn.Open()

                ' Step 2: Check if selected database exists
                Dim selectedDb = txtDatabaseName.Text
                Dim checkDbSql = "SELECT SCHEMA_NAME FROM INFORMATION_SCHEMA.SCHEMATA WHERE SCHEMA_NAME = @dbName"

                Using cmd As New MySqlCommand(checkDbSql, conn)
                    ' The name is sent as a parameter value, not spliced into the SQL text, so
                    ' quotes in it do not alter the query.
                    cmd.Parameters.AddWithValue("@dbName", selectedDb)
                    ' ExecuteScalar returns the matching schema name, or Nothing when no row
                    ' matches.
                    Dim result = cmd.ExecuteScalar()

                    If Not ErpCommon.Var.IsLogNullorEmpty(result) Then
                        ' Database exists, connection is valid
                        MessageBox.Show($"Connection Successful. Database '{selectedDb}' found.", "Success", MessageBoxButton.OK, MessageBoxImage.Information)
                    Else
                        ' Database was not found
                        MessageBox.Show($"Database '{selectedDb}' was not found. Please select a valid database.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End Using
            End Using
        Catch ex As MySqlException
            ' Invalid connection string or credentials
            MessageBox.Show($"Connection Failed: Invalid connection string or credentials.{Environment.NewLine}{ex.Message}", "Connection Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' The MySqlException Catch is listed first, so server and login errors get the
            ' credentials message; any other failure lands here.
            MessageBox.Show($"Connection Failed: {ex.Message}", "Connection Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub BtnSave_Click(sender As Object, e As RoutedEventArgs)
        ' A blank port becomes 3306, and that value is used both for the check and for what is
        ' saved.
        Dim port As String = If(String.IsNullOrWhiteSpace(txtPort.Text), "3306", txtPort.Text)

        ' Step 1: Validate credentials and database existence against Master (mysql) database
        Dim selectedDb = txtDatabaseName.Text

        Try
            Dim masterConnString = MasterConnectionString(port)

            Using conn = New MySqlConnection(masterConnString)
                conn.Open()

                ' Step 2: Check if selected database exists
                Dim checkDbSql = "SELECT SCHEMA_NAME FROM INFORMATION_SCHEMA.SCHEMATA WHERE SCHEMA_NAME = @dbName"

                Using cmd As New MySqlCommand(checkDbSql, conn)
                    cmd.Parameters.AddWithValue("@dbName", selectedDb)
                    Dim result = cmd.ExecuteScalar()

                    If Not ErpCommon.Var.IsLogNullorEmpty(result) Then
                        ' Database exists, proceed to save
                        RegistryHelper.SaveDatabaseSettings(txtHost.Text, txtUser.Text, txtPassword.Password, selectedDb, port)

                        ' Dynamic Re-initialization: No need to restart
                        Application.EnsureDatabaseRegistrySettings()
                        If TypeOf Application.Current.MainWindow Is LoginWindow Then
                            ' Only when the main window is a LoginWindow is its company list
                            ' reloaded to reflect the new database.
                            TryCast(Application.Current.MainWindow, LoginWindow).InitializeCompanyList()
                        End If

                        MessageBox.Show("Database settings saved successfully.", "Success", MessageBoxButton.OK, MessageBoxImage.Information)
                        ' Closes only on success; on any failure the window stays open with the
                        ' typed values.
                        Me.Close()
                    Else
                        ' Database was not found
                        MessageBox.Show($"Database '{selectedDb}' was not found. Please select a valid database.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End Using
            End Using
        Catch ex As MySqlException
            ' Invalid connection string or credentials
            MessageBox.Show($"Invalid connection string or credentials.{Environment.NewLine}{ex.Message}", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show($"Validation Error: {ex.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
