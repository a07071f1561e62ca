' Copies one MySQL schema into a new one on the same server. It validates both names, creates the
' target and rebuilds its base tables, with rows if asked. It then re-adds foreign keys and
' recreates views, stored routines and triggers from the source's definitions. All work runs on
' one connection inside Task.Run, so session state carries from step to step: FOREIGN_KEY_CHECKS
' and the current database chosen by USE. Progress text goes to an optional callback, and
' exceptions inside the job come back as a failed ProvisioningResult instead of being thrown.
Imports MySql.Data.MySqlClient
Imports GarsaVia

''' <summary>
''' Outcome of one provisioning run; each count is filled in only when its stage finishes, so after
''' a failure only completed stages carry non-zero counts, and triggers are never counted.
''' </summary>
Public Class ProvisioningResult
    Public Property Success As Boolean
    Public Property Message As String
    Public Property TablesCount As Integer
    Public Property RoutinesCount As Integer
    Public Property ViewsCount As Integer
End Class

''' <summary>
''' Stateless; the shared ProvisionCompanyDatabaseAsync is its only public entry point.
''' </summary>
Public Class CompanyDatabaseProvisioner

    ''' <summary>
    ''' Builds the login from DBHelper's server, port, user and password, then appends extra driver
    ''' options as raw text. Called with no name, as the provisioner does, the connection has no
    ''' default database, so statements must qualify names with a schema or switch with USE. A given
    ''' name is trimmed and lowercased, matching how the provisioner normalises names.
    ''' </summary>
    Private Shared Function GetRootConnectionString(Optional dbName As String = Nothing) As String
        Dim builder As New MySqlConnectionStringBuilder()
        builder("Server") = DBHelper.Server
        builder("Port") = DBHelper.Port
        builder("User Id") = DBHelper.UserId
        builder("Password") = DBHelper.Password
        ' Convert Zero Datetime returns zero dates as DateTime.MinValue when read, Allow User
        ' Variables permits @variables in command text that are not bound parameters, and the
        ' 30-second timeout covers opening the connection.
        Dim connStr As String = builder.ConnectionString & ";Convert Zero Datetime=True;AllowUserVariables=True;Connection Timeout=30;"
        If Not String.IsNullOrWhiteSpace(dbName) Then
            connStr &= String.Format("Database={0};", dbName.Trim().ToLowerInvariant())
        End If
        Return connStr
    End Function

    ''' <summary>
    ''' Provisions a target database by replicating the structure (tables, procedures, functions, views, triggers) from a source database.
    ''' </summary>
    Public Shared Async Function ProvisionCompanyDatabaseAsync(sourceDbName As String, targetDbName As String, copyData As Boolean, progressCallback As Action(Of String)) As Task(Of ProvisioningResult)
        ' The whole job is blocking ADO.NET work wrapped in Task.Run, so progressCallback runs on
        ' a thread-pool thread and a handler that touches UI must marshal back itself. A Nothing
        ' name makes Trim throw inside the lambda, and the Catch turns that into a failed result.
        Return Await Task.Run(Function()
                                  Dim result As New ProvisioningResult()
                                  Try
                                      ' Names are normalised before any check, so " Shop_A "
                                      ' becomes "shop_a", and that form is used in every query and
                                      ' identifier below.
                                      Dim sDb As String = sourceDbName.Trim().ToLowerInvariant()
                                      Dim tDb As String = targetDbName.Trim().ToLowerInvariant()

                                      If String.IsNullOrWhiteSpace(sDb) OrElse String.IsNullOrWhiteSpace(tDb) Then
                                          result.Success = False
                                          result.Message = "Source and Target database names must not be empty."
                                          Return result
                                      End If

                                      ' Compared after normalising, so "ShopA" and " shopa" count
                                      ' as the same name.
                                      If sDb.Equals(tDb, StringComparison.OrdinalIgnoreCase) Then
                                          result.Success = False
                                          result.Message = "Source and Target database names cannot be the same."
                                          Return result
                                      End If

                                      ' Prevent MySQL injection through the target database name
                                      If Not System.Text.RegularExpressions.Regex.IsMatch(tDb, "^[a-zA-Z0-9_]+$") Then
                                          result.Success = False
                                          result.Message = "Target database name can only contain letters, numbers, and underscores."
                                          Return result
                                      End If

                                      progressCallback?.Invoke("Connecting to database server...")

                                      ' One connection serves every step because
                                      ' FOREIGN_KEY_CHECKS and USE are session state that later
                                      ' statements depend on.
                                      Using conn As New MySqlConnection(GetRootConnectionString())
                                          conn.Open()

                                          ' 1. Check Target existence
                                          Using cmd As New MySqlCommand("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = @tDb;", conn)
                                              cmd.Parameters.AddWithValue("@tDb", tDb)
                                              ' Only tables are counted, so an existing but empty
                                              ' schema passes; CREATE DATABASE IF NOT EXISTS then
                                              ' reuses it with whatever character set it already
                                              ' has.
                                              Dim tblCount As Integer = Convert.ToInt32(cmd.ExecuteScalar())
                                              If tblCount > 0 Then
                                                  result.Success = False
                                                  result.Message = $"Database '{tDb}' already exists and contains {tblCount} tables. Please choose a different database name."
                                                  Return result
                                              End If
                                          End Using

                                          ' 2. Check Source existence
                                          Using cmd As New MySqlCommand("SELECT COUNT(*) FROM information_schema.schemata WHERE schema_name = @sDb;", conn)
                                              cmd.Parameters.AddWithValue("@sDb", sDb)
                                              Dim dbCount As Integer = Convert.ToInt32(cmd.ExecuteScalar())
                                              ' Checked against schemata rather than tables, so a
                                              ' source schema with no tables still passes.
                                              If dbCount = 0 Then
                                                  result.Success = False
                                                  result.Message = $"Source database '{sDb}' was not found on the database server."
                                                  Return result
                                              End If
                                          End Using

                                          progressCallback?.Invoke($"Creating database `{tDb}`...")

                                          ' Create the target database if not existent
                                          Using cmd As New MySqlCommand($"CREATE DATABASE IF NOT EXISTS `{tDb}` CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci;", conn)
                                              ' The utf8mb4 settings become the new schema's
                                              ' defaults only; tables cloned with LIKE keep the
                                              ' source's own table and column settings.
                                              cmd.ExecuteNonQuery()
                                          End Using

                                          ' Disable foreign key checks to prevent circular dependency and creation failures
                                          Using cmd As New MySqlCommand("SET FOREIGN_KEY_CHECKS = 0;", conn)
                                              ' The setting is session-scoped, affecting only this
                                              ' connection, and it also means the later ALTER
                                              ' TABLE statements add foreign keys without checking
                                              ' the copied rows against them.
                                              cmd.ExecuteNonQuery()
                                          End Using

                                          ' 3. Clone Tables (Structure and Optional Data)
                                          Dim tables As New List(Of String)
                                          ' Only BASE TABLE rows are taken because views also
                                          ' appear in information_schema.tables and are rebuilt
                                          ' separately from their definitions.
                                          Using cmd As New MySqlCommand("SELECT table_name FROM information_schema.tables WHERE table_schema = @sDb AND table_type = 'BASE TABLE' ORDER BY table_name;", conn)
                                              cmd.Parameters.AddWithValue("@sDb", sDb)
                                              Using reader As MySqlDataReader = cmd.ExecuteReader()
                                                  While reader.Read()
                                                      tables.Add(reader.GetString(0))
                                                  End While
                                              End Using
                                          End Using

                                          Dim tableCounter As Integer = 0
                                          For Each tableName In tables
                                              tableCounter += 1
                                              Dim executionMode As String = If(copyData, "structure & data", "structure")
                                              progressCallback?.Invoke($"Cloning table ({tableCounter}/{tables.Count}): `{tableName}` ({executionMode})...")

                                              ' CREATE TABLE ... LIKE copies columns, indexes and
                                              ' table options but not foreign keys, which is why
                                              ' constraints are rebuilt in a separate pass after
                                              ' this loop.
                                              Using cmd As New MySqlCommand($"DROP TABLE IF EXISTS `{tDb}`.`{tableName}`; CREATE TABLE `{tDb}`.`{tableName}` LIKE `{sDb}`.`{tableName}`;", conn)
                                                  cmd.CommandTimeout = 300
                                                  cmd.ExecuteNonQuery()
                                              End Using

                                              If copyData Then
                                                  ' SELECT * lines up with the target because LIKE
                                                  ' gave it the identical column order; this command
                                                  ' gets the longest timeout, 600 seconds, since it
                                                  ' moves every row.
                                                  Using cmdData As New MySqlCommand($"INSERT INTO `{tDb}`.`{tableName}` SELECT * FROM `{sDb}`.`{tableName}`;", conn)
                                                      cmdData.CommandTimeout = 600
                                                      cmdData.ExecuteNonQuery()
                                                  End Using
                                              End If
                                          Next

                                          ' Foreign keys are added once every table exists in the target.
                                          Dim fkStatements As New List(Of String)
                                          ' key_column_usage has one row per column, so grouping
                                          ' by table and constraint and concatenating in
                                          ' ordinal_position order yields one row per constraint.
                                          ' A two-column key (order_id, line_no) referencing (id,
                                          ' line) becomes `order_id`,`line_no` and `id`,`line`,
                                          ' matched by position. The join to
                                          ' referential_constraints supplies the ON UPDATE and ON
                                          ' DELETE rules.
                                          Using cmd As New MySqlCommand("SELECT k.table_name, k.constraint_name, GROUP_CONCAT(CONCAT('`', k.column_name, '`') ORDER BY k.ordinal_position), k.referenced_table_schema, k.referenced_table_name, GROUP_CONCAT(CONCAT('`', k.referenced_column_name, '`') ORDER BY k.ordinal_position), r.update_rule, r.delete_rule FROM information_schema.key_column_usage k JOIN information_schema.referential_constraints r ON r.constraint_schema = k.constraint_schema AND r.constraint_name = k.constraint_name AND r.table_name = k.table_name WHERE k.table_schema = @sDb AND k.referenced_table_name IS NOT NULL GROUP BY k.table_name, k.constraint_name, k.referenced_table_schema, k.referenced_table_name, r.update_rule, r.delete_rule ORDER BY k.table_name, k.constraint_name;", conn)
                                              cmd.Parameters.AddWithValue("@sDb", sDb)
                                              Using reader As MySqlDataReader = cmd.ExecuteReader()
                                                  While reader.Read()
                                                      Dim refSchema As String = reader.GetString(3)
                                                      ' A reference back to the source schema is
                                                      ' redirected to the target so the copy links to its
                                                      ' own tables; references into any other schema are
                                                      ' kept unchanged.
                                                      If refSchema.Equals(sDb, StringComparison.OrdinalIgnoreCase) Then refSchema = tDb
                                                      fkStatements.Add($"ALTER TABLE `{tDb}`.`{reader.GetString(0)}` ADD CONSTRAINT `{reader.GetString(1)}` FOREIGN KEY ({reader.GetString(2)}) REFERENCES `{refSchema}`.`{reader.GetString(4)}` ({reader.GetString(5)}) ON UPDATE {reader.GetString(6)} ON DELETE {reader.GetString(7)};")
                                                  End While
                                              End Using
                                          End Using
                                          ' Statements are collected first and run only after the
                                          ' reader closes, because the connection cannot run
                                          ' another command while a data reader is open on it.
                                          For Each fkSql In fkStatements
                                              Using cmd As New MySqlCommand(fkSql, conn)
                                                  cmd.CommandTimeout = 300
                                                  cmd.ExecuteNonQuery()
                                              End Using
                                          Next
                                          ' Set only after every constraint is added, so a failure
                                          ' in the foreign key pass leaves it at zero in the
                                          ' result.
                                          result.TablesCount = tableCounter

                                          ' 4. Clone Views
                                          Dim views As New List(Of String)
                                          ' Views are gathered in name order, which is also the
                                          ' order they are created in below.
                                          Using cmd As New MySqlCommand("SELECT table_name FROM information_schema.views WHERE table_schema = @sDb ORDER BY table_name;", conn)
                                              cmd.Parameters.AddWithValue("@sDb", sDb)
                                              Using reader As MySqlDataReader = cmd.ExecuteReader()
                                                  While reader.Read()
                                                      views.Add(reader.GetString(0))
                                                  End While
                                              End Using
                                          End Using

                                          Dim viewCounter As Integer = 0
                                          For Each viewName In views
                                              viewCounter += 1
                                              progressCallback?.Invoke($"Cloning view ({viewCounter}/{views.Count}): `{viewName}`...")

                                              Dim createViewSql As String = ""
                                              ' With the source as the default database the text names its
                                              ' tables and the view unqualified, so it is created over the
                                              ' target's own tables.
                                              Using cmd As New MySqlCommand($"USE `{sDb}`; SHOW CREATE VIEW `{sDb}`.`{viewName}`;", conn)
                                                  Using reader As MySqlDataReader = cmd.ExecuteReader()
                                                      If reader.Read() Then
                                                          ' Column 1 of SHOW CREATE VIEW holds the full CREATE
                                                          ' statement; the USE in the same command leaves sDb
                                                          ' as the connection's current database until the
                                                          ' next USE.
                                                          createViewSql = reader.GetString(1)
                                                      End If
                                                  End Using
                                              End Using

                                              ' A view that yields no definition is skipped but
                                              ' has already been counted in viewCounter.
                                              If Not String.IsNullOrWhiteSpace(createViewSql) Then
                                                  ' Clean DEFINER to allow running creation with target user context /preventing permission errors
                                                  Dim cleanedViewSql As String = System.Text.RegularExpressions.Regex.Replace(createViewSql, "CREATE\s+ALGORITHM=[^\s]+\s+DEFINER=`[^`]+`@`[^`]+`\s+SQL\s+SECURITY\s+[^\s]+\s+VIEW", "CREATE VIEW", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                                                  cleanedViewSql = System.Text.RegularExpressions.Regex.Replace(cleanedViewSql, "CREATE\s+DEFINER=`[^`]+`@`[^`]+`\s+VIEW", "CREATE VIEW", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                                                  ' USE switches to the target so the unqualified view
                                                  ' name resolves there, and dropping first lets the
                                                  ' create replace a view of the same name.
                                                  Using cmd As New MySqlCommand($"USE `{tDb}`; DROP VIEW IF EXISTS `{viewName}`; {cleanedViewSql}", conn)
                                                      cmd.CommandTimeout = 120
                                                      cmd.ExecuteNonQuery()
                                                  End Using
                                              End If
                                          Next
                                          result.ViewsCount = viewCounter

                                          ' 5. Clone Procedures and Functions
                                          Dim routines As New List(Of KeyValuePair(Of String, String)) ' Name -> Type
                                          ' Ordering by routine_type puts every FUNCTION before
                                          ' every PROCEDURE, each group in name order.
                                          Using cmd As New MySqlCommand("SELECT routine_name, routine_type FROM information_schema.routines WHERE routine_schema = @sDb ORDER BY routine_type, routine_name;", conn)
                                              cmd.Parameters.AddWithValue("@sDb", sDb)
                                              Using reader As MySqlDataReader = cmd.ExecuteReader()
                                                  While reader.Read()
                                                      routines.Add(New KeyValuePair(Of String, String)(reader.GetString(0), reader.GetString(1)))
                                                  End While
                                              End Using
                                          End Using

                                          Dim routineCounter As Integer = 0
                                          For Each routine In routines
                                              routineCounter += 1
                                              Dim rName As String = routine.Key
                                              Dim rType As String = routine.Value
                                              progressCallback?.Invoke($"Cloning {rType.ToLower()} ({routineCounter}/{routines.Count}): `{rName}`...")

                                              Dim createRoutineSql As String = ""
                                              ' Any type other than PROCEDURE is treated as a
                                              ' FUNCTION; both SHOW commands return the CREATE
                                              ' text in column 2.
                                              If rType.Equals("PROCEDURE", StringComparison.OrdinalIgnoreCase) Then
                                                  Using cmd As New MySqlCommand($"SHOW CREATE PROCEDURE `{sDb}`.`{rName}`;", conn)
                                                      Using reader As MySqlDataReader = cmd.ExecuteReader()
                                                          If reader.Read() Then
                                                              createRoutineSql = reader.GetString(2)
                                                          End If
                                                      End Using
                                                  End Using
                                              Else
                                                  Using cmd As New MySqlCommand($"SHOW CREATE FUNCTION `{sDb}`.`{rName}`;", conn)
                                                      Using reader As MySqlDataReader = cmd.ExecuteReader()
                                                          If reader.Read() Then
                                                              createRoutineSql = reader.GetString(2)
                                                          End If
                                                      End Using
                                                  End Using
                                              End If

                                              If Not String.IsNullOrWhiteSpace(createRoutineSql) Then
                                                  ' Without DEFINER the routine's definer becomes the
                                                  ' account running this connection; the rest of the
                                                  ' text, including any SQL SECURITY characteristic,
                                                  ' is kept as the source had it.
                                                  Dim cleanedRoutineSql As String = System.Text.RegularExpressions.Regex.Replace(createRoutineSql, "CREATE\s+DEFINER=`[^`]+`@`[^`]+`\s+", "CREATE ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                                                  Dim dropCommand As String = If(rType.Equals("PROCEDURE", StringComparison.OrdinalIgnoreCase), $"DROP PROCEDURE IF EXISTS `{rName}`;", $"DROP FUNCTION IF EXISTS `{rName}`;")

                                                  ' USE, DROP and CREATE go out as one command, so the
                                                  ' routine lands in the target under its source name.
                                                  Using cmd As New MySqlCommand($"USE `{tDb}`; {dropCommand} {cleanedRoutineSql}", conn)
                                                      cmd.CommandTimeout = 180
                                                      cmd.ExecuteNonQuery()
                                                  End Using
                                              End If
                                          Next
                                          result.RoutinesCount = routineCounter

                                          ' 6. Clone Triggers
                                          Dim triggers As New List(Of String)
                                          ' Triggers come last, after any data copy, so rows
                                          ' inserted by INSERT ... SELECT never fire them.
                                          Using cmd As New MySqlCommand("SELECT trigger_name FROM information_schema.triggers WHERE trigger_schema = @sDb;", conn)
                                              cmd.Parameters.AddWithValue("@sDb", sDb)
                                              Using reader As MySqlDataReader = cmd.ExecuteReader()
                                                  While reader.Read()
                                                      triggers.Add(reader.GetString(0))
                                                  End While
                                              End Using
                                          End Using

                                          For Each trigName In triggers
                                              Dim createTrigSql As String = ""
                                              Using cmd As New MySqlCommand($"SHOW CREATE TRIGGER `{sDb}`.`{trigName}`;", conn)
                                                  Using reader As MySqlDataReader = cmd.ExecuteReader()
                                                      If reader.Read() Then
                                                          ' Column 2 of SHOW CREATE TRIGGER holds the original
                                                          ' CREATE TRIGGER statement.
                                                          createTrigSql = reader.GetString(2)
                                                      End If
                                                  End Using
                                              End Using

                                              If Not String.IsNullOrWhiteSpace(createTrigSql) Then
                                                  ' Same DEFINER removal as for routines; the
                                                  ' trigger's table must already exist in the target
                                                  ' from the table step.
                                                  Dim cleanedTrigSql As String = System.Text.RegularExpressions.Regex.Replace(createTrigSql, "CREATE\s+DEFINER=`[^`]+`@`[^`]+`\s+", "CREATE ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                                                  Using cmd As New MySqlCommand($"USE `{tDb}`; DROP TRIGGER IF EXISTS `{trigName}`; {cleanedTrigSql}", conn)
                                                      cmd.CommandTimeout = 120
                                                      cmd.ExecuteNonQuery()
                                                  End Using
                                              End If
                                          Next

                                          ' Re-enable foreign key checks on the active DB connection before closing
                                          Using cmd As New MySqlCommand("SET FOREIGN_KEY_CHECKS = 1;", conn)
                                              cmd.ExecuteNonQuery()
                                          End Using

                                          ' Reached only when every stage ran without an
                                          ' exception; the message reports tables, routines and
                                          ' views but not triggers.
                                          result.Success = True
                                          result.Message = $"Database `{tDb}` created and provisioned successfully from `{sDb}` ({result.TablesCount} tables, {result.RoutinesCount} procedures/functions, {result.ViewsCount} views)."
                                      End Using
                                  Catch ex As Exception
                                      ' Any exception stops the remaining stages; objects already
                                      ' created in the target stay, and only the counts of
                                      ' finished stages are set.
                                      result.Success = False
                                      result.Message = "Database provisioning error: " & ex.Message
                                  End Try
                                  Return result
                              End Function)
    End Function
End Class
