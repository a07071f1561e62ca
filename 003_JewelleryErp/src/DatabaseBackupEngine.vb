Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports MySql.Data.MySqlClient
Imports GarsaVia

''' <summary>
''' Produces MySQL backup files and decides who may make them and for which databases.
''' BackupDatabaseAsync runs on a worker thread: it lists the tables, streams DROP and CREATE
''' statements and 200-row INSERT batches into a temp .sql file, and optionally zips it. It then
''' either encrypts the file into the destination folder with EncryptFile or moves it there,
''' reporting progress from 3 to 100 percent. EncryptFile and DecryptFile share one file layout: the
''' MagicHeader bytes, a 16-byte IV, then AES ciphertext keyed by the SHA-256 of the trimmed
''' password. The role checks and the database list read the signed-in user's role, name and
''' databases from application resources, falling back to application properties.
''' </summary>
Public Class DatabaseBackupEngine

    ' Header magical bytes to verify our encrypted backup files
    Private Shared ReadOnly MagicHeader As Byte() = System.Text.Encoding.ASCII.GetBytes("MELBEFEN_ENC_BKP\x01")

    ''' <summary>
    ''' Checks if the current authenticated user has Super/Admin privileges.
    ''' </summary>
    Public Shared Function IsUserAuthorizedForBackup() As Boolean
        ' Any failure while reading session state denies access by returning False instead of
        ' propagating.
        Try
            Dim userRole As String = ""
            ' Application resources are the first source for the role. Application.Current is
            ' Nothing outside a running WPF application, so every lookup guards it.
            If Application.Current IsNot Nothing AndAlso Application.Current.Resources.Contains("CurrentUserRole") Then
                userRole = TryCast(Application.Current.Resources("CurrentUserRole"), String)
            End If

            ' Application properties are read only when the resource gave nothing usable, so a
            ' resource value wins when both are set.
            If String.IsNullOrWhiteSpace(userRole) AndAlso Application.Current IsNot Nothing AndAlso Application.Current.Properties.Contains("UserRole") Then
                userRole = TryCast(Application.Current.Properties("UserRole"), String)
            End If

            Dim userName As String = ""
            If Application.Current IsNot Nothing AndAlso Application.Current.Resources.Contains("CurrentUserName") Then
                userName = TryCast(Application.Current.Resources("CurrentUserName"), String)
            End If

            If String.IsNullOrWhiteSpace(userName) AndAlso Application.Current IsNot Nothing AndAlso Application.Current.Properties.Contains("UserName") Then
                userName = TryCast(Application.Current.Properties("UserName"), String)
            End If

            ' Role matching is case-insensitive and accepts three spellings per level, so "super
            ' admin", "Super_Admin" and "SUPER" all count. An empty or missing role matches none
            ' of them.
            Dim isSuperAdmin As Boolean = String.Equals(userRole, "SUPER", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(userRole, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(userRole, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase)

            ' Company-level administrators also pass, so this check admits more roles than
            ' IsSuperAdmin.
            Dim isCompanyAdmin As Boolean = String.Equals(userRole, "COMPANY_ADMIN", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(userRole, "COMPANY ADMIN", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(userRole, "ADMIN", StringComparison.OrdinalIgnoreCase)

            ' A role outside both groups, including any unknown text, returns False.
            Return isSuperAdmin OrElse isCompanyAdmin
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks if the current authenticated user is a SUPER_ADMIN.
    ''' </summary>
    Public Shared Function IsSuperAdmin() As Boolean
        ' Any exception yields False, the same as in IsUserAuthorizedForBackup.
        Try
            Dim userRole As String = ""
            ' Uses the same resource-then-property lookup order for the role.
            If Application.Current IsNot Nothing AndAlso Application.Current.Resources.Contains("CurrentUserRole") Then
                userRole = TryCast(Application.Current.Resources("CurrentUserRole"), String)
            End If

            If String.IsNullOrWhiteSpace(userRole) AndAlso Application.Current IsNot Nothing AndAlso Application.Current.Properties.Contains("UserRole") Then
                userRole = TryCast(Application.Current.Properties("UserRole"), String)
            End If

            Dim userName As String = ""
            If Application.Current IsNot Nothing AndAlso Application.Current.Resources.Contains("CurrentUserName") Then
                userName = TryCast(Application.Current.Resources("CurrentUserName"), String)
            End If

            If String.IsNullOrWhiteSpace(userName) AndAlso Application.Current IsNot Nothing AndAlso Application.Current.Properties.Contains("UserName") Then
                userName = TryCast(Application.Current.Properties("UserName"), String)
            End If

            ' Only the three super-admin spellings qualify; the company-admin spellings accepted
            ' by IsUserAuthorizedForBackup return False here.
            Return String.Equals(userRole, "SUPER", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(userRole, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(userRole, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a list of unique, assigned database names for the current user based on their assigned companies.
    ''' Returns Nothing if the user is a SUPER_ADMIN.
    ''' </summary>
    Public Shared Function GetAssignedDatabasesForCurrentUser() As List(Of String)
        ' Nothing, not an empty list, signals a super admin, so callers must test for Nothing
        ' before treating the result as a filter.
        If IsSuperAdmin() Then
            Return Nothing ' Null indicates Super Admin (all databases)
        End If

        ' The case-insensitive set collapses duplicates such as "Shop" and "shop", and every name
        ' added is trimmed and lowercased as well.
        Dim authorizedDbs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' Read assigned databases directly from the session resources!
        Try
            ' The first source is a list of names stored in the session. Errors here are swallowed
            ' so that the next source is tried.
            If Application.Current IsNot Nothing AndAlso Application.Current.Resources.Contains("AuthorizedDatabases") Then
                Dim sessionDbs = TryCast(Application.Current.Resources("AuthorizedDatabases"), IEnumerable(Of String))
                If sessionDbs IsNot Nothing Then
                    For Each dbName In sessionDbs
                        ' The shared "common" database is never returned as an assignable
                        ' database, whichever source supplies the names.
                        If Not String.IsNullOrWhiteSpace(dbName) AndAlso Not dbName.Equals("common", StringComparison.OrdinalIgnoreCase) Then
                            authorizedDbs.Add(dbName.Trim().ToLowerInvariant())
                        End If
                    Next
                End If
            End If
        Catch
        End Try

        ' The second source runs only when the session gave no names: it looks up the user's
        ' company IDs and maps them to database names.
        If authorizedDbs.Count = 0 Then
            ' Fetch dynamically from common database
            Try
                Dim username As String = ""
                If Application.Current IsNot Nothing AndAlso Application.Current.Resources.Contains("CurrentUserName") Then
                    username = TryCast(Application.Current.Resources("CurrentUserName"), String)
                End If

                If String.IsNullOrWhiteSpace(username) AndAlso Application.Current IsNot Nothing AndAlso Application.Current.Properties.Contains("UserName") Then
                    username = TryCast(Application.Current.Properties("UserName"), String)
                End If

                ' Without a user name there is nothing to match, so this source is skipped and the
                ' fallback below applies.
                If Not String.IsNullOrWhiteSpace(username) Then
                    Dim db As New DBHelper()
                    ' The request is a parameter map with operation mode SELECT_USERS. It is
                    ' serialized to JSON for the stored procedure on the COMMON database.
                    Dim params As New Dictionary(Of String, Object) From {
                        {"p_OpMode", "SELECT_USERS"}, {"p_UserId", 0}, {"p_UserName", ""}, {"p_Password", ""}, {"p_UserRole", ""},
                        {"p_IsActive", 1}, {"p_CompanyIds", ""}, {"p_CanRetail", 1}, {"p_CanPurchase", 1}, {"p_CanSales", 1},
                        {"p_CanBarcode", 1}, {"p_CanNote", 1}, {"p_CanEInvoice", 1}, {"p_CanReports", 1}, {"p_CanAccounts", 1},
                        {"p_CanRefining", 1}, {"p_CanSettings", 1}, {"p_CanUserMgmt", 1}, {"p_CanGeneralSettings", 1},
                        {"p_PasswordHash", ""}, {"p_PasswordSalt", ""}
                    }
                    Dim ds = db.MySelectSP_mysql("COMMON", "sp_Ctrl_ManageUsers", GarsaVia.Utilities.SerializeJson(params))
                    If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                        Dim assignedCompanyIds As String = ""
                        ' The result is scanned in client code for the current user, comparing
                        ' trimmed names case-insensitively. The first match ends the scan.
                        For Each row As DataRow In ds.Tables(0).Rows
                            If row.Table.Columns.Contains("UserName") AndAlso Not IsDBNull(row("UserName")) AndAlso String.Equals(row("UserName").ToString().Trim(), username.Trim(), StringComparison.OrdinalIgnoreCase) Then
                                ' A matching row without an AssignedCompanyIds value leaves the ID
                                ' text empty, which skips the metadata lookup below.
                                If Not row.Table.Columns.Contains("AssignedCompanyIds") OrElse IsDBNull(row("AssignedCompanyIds")) Then Exit For
                                assignedCompanyIds = row("AssignedCompanyIds").ToString()
                                Exit For
                            End If
                        Next

                        If Not String.IsNullOrWhiteSpace(assignedCompanyIds) Then
                            ' The metadata procedure is called with empty parameters, and its
                            ' first table is read as CompanyId-to-DatabaseName rows.
                            Dim metaDs = db.MySelectSP_mysql("COMMON", "sp_Ctrl_GetMetadata", "")
                            If metaDs IsNot Nothing AndAlso metaDs.Tables.Count > 0 Then
                                ' Splits the comma list into trimmed, non-empty IDs: "3, 7,,3"
                                ' gives 3, 7 and 3. The repeat is harmless because only membership
                                ' is tested.
                                Dim allowedCIdsList As List(Of String) = assignedCompanyIds.Split(","c).Select(Function(x) x.Trim()).Where(Function(x) Not String.IsNullOrEmpty(x)).ToList()
                                For Each row As DataRow In metaDs.Tables(0).Rows
                                    ' IDs are compared as trimmed text, so "7" matches a CompanyId
                                    ' of 7 but not "07".
                                    Dim rowCId As String = row("CompanyId").ToString().Trim()
                                    If allowedCIdsList.Contains(rowCId) Then
                                        Dim dbName As String = row("DatabaseName").ToString().Trim().ToLowerInvariant()
                                        If Not dbName.Equals("common", StringComparison.OrdinalIgnoreCase) Then
                                            authorizedDbs.Add(dbName)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Catch
            End Try
        End If

        ' The third source is used only when both earlier sources produced nothing. It tries the
        ' current company from resources, then DBHelper.CurrentCompany, then
        ' DBHelper.DefaultDatabase.
        If authorizedDbs.Count = 0 Then
            Dim targetDb = ""
            If Application.Current IsNot Nothing AndAlso Application.Current.Resources.Contains("CurrentCompany") Then
                targetDb = TryCast(Application.Current.Resources("CurrentCompany"), String)
            End If
            If String.IsNullOrWhiteSpace(targetDb) Then targetDb = DBHelper.CurrentCompany
            If String.IsNullOrWhiteSpace(targetDb) Then targetDb = DBHelper.DefaultDatabase

            If Not String.IsNullOrWhiteSpace(targetDb) AndAlso Not targetDb.Equals("common", StringComparison.OrdinalIgnoreCase) Then
                authorizedDbs.Add(targetDb.Trim().ToLowerInvariant())
            End If
        End If

        ' May return an empty list when no source yields a name other than common.
        Return authorizedDbs.ToList()
    End Function

    ''' <summary>
    ''' Encrypts a file stream using AES-256-CBC.
    ''' </summary>
    Public Shared Sub EncryptFile(inputPath As String, outputPath As String, password As String)
        ' A blank password is replaced by a fixed fallback text, and any other password is
        ' trimmed. DecryptFile applies the same rule to derive the same key, so "secret " and
        ' "secret" produce identical keys.
        Dim pwdText As String = If(String.IsNullOrWhiteSpace(password), "CHANGE_ME_BACKUP_PASSPHRASE", password.Trim())
        ' Create key from password using SHA256
        Dim key As Byte() = System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(pwdText))

        ' The 32-byte SHA-256 digest gives a 256-bit AES key; mode and padding are the Aes
        ' defaults, CBC with PKCS7.
        Using aesAlg = System.Security.Cryptography.Aes.Create()
            aesAlg.Key = key
            ' A fresh random IV for each file means encrypting the same input twice gives
            ' different output.
            aesAlg.GenerateIV()

            ' FileMode.Create truncates any existing file at outputPath.
            Using outFs As New System.IO.FileStream(outputPath, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None, 65536)
                ' Write magic header and IV first
                outFs.Write(MagicHeader, 0, MagicHeader.Length)
                ' The IV is stored unencrypted right after the header, because DecryptFile reads
                ' it back from that position.
                outFs.Write(aesAlg.IV, 0, aesAlg.IV.Length)

                ' Write encrypted data stream
                Using cryptoStream As New System.Security.Cryptography.CryptoStream(outFs, aesAlg.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
                    ' The plaintext streams through the CryptoStream in buffered chunks, so large
                    ' dumps are never held in memory.
                    Using inFs As New System.IO.FileStream(inputPath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read, 65536)
                        ' Disposing the CryptoStream at its End Using writes the final padded
                        ' block, so the output file is incomplete until then.
                        inFs.CopyTo(cryptoStream)
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Decrypts an encrypted file using AES-256-CBC.
    ''' </summary>
    Public Shared Function DecryptFile(inputPath As String, outputPath As String, password As String) As Boolean
        ' Every failure, including a missing file, a wrong header or a decryption error, is
        ' reported as False rather than thrown.
        Try
            ' Uses the same key derivation as EncryptFile. A password that differs after trimming
            ' gives a different key.
            Dim pwdText As String = If(String.IsNullOrWhiteSpace(password), "CHANGE_ME_BACKUP_PASSPHRASE", password.Trim())
            Dim key As Byte() = System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(pwdText))

            Using inFs As New System.IO.FileStream(inputPath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                ' Verify magic header
                Dim fileHeader(MagicHeader.Length - 1) As Byte
                ' A file shorter than the header is rejected before any output file is created.
                If inFs.Read(fileHeader, 0, MagicHeader.Length) <> MagicHeader.Length Then
                    Return False ' Incomplete header
                End If

                ' A byte-by-byte comparison against MagicHeader rejects files that lack the header
                ' EncryptFile writes.
                For i = 0 To MagicHeader.Length - 1
                    If fileHeader(i) <> MagicHeader(i) Then Return False
                Next

                ' Read initialization vector
                Dim iv(15) As Byte
                ' The 16 bytes after the header are the IV written by EncryptFile; fewer than 16
                ' means a truncated file.
                If inFs.Read(iv, 0, 16) <> 16 Then
                    Return False
                End If

                Using aesAlg = System.Security.Cryptography.Aes.Create()
                    aesAlg.Key = key
                    aesAlg.IV = iv

                    Using outFs As New System.IO.FileStream(outputPath, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None, 65536)
                        ' The CryptoStream reads inFs from its current position, just after the
                        ' IV, so only the ciphertext is decrypted.
                        Using cryptoStream As New System.Security.Cryptography.CryptoStream(inFs, aesAlg.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Read)
                            ' A wrong key usually shows up as a padding error at the end of the
                            ' stream, which the Catch turns into False.
                            cryptoStream.CopyTo(outFs)
                        End Using
                    End Using
                End Using
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asynchronously tests MySQL connection settings.
    ''' </summary>
    Public Shared Async Function TestConnectionAsync(profile As DatabaseBackupProfile) As Task(Of System.Tuple(Of Boolean, String))
        ' The blocking open and queries run on the thread pool. The Tuple carries the success flag
        ' and a display message.
        Return Await Task.Run(Function() As System.Tuple(Of Boolean, String)
                                  Try
                                      Using connection As New MySql.Data.MySqlClient.MySqlConnection(profile.GetConnectionString())
                                          ' Opening the connection checks the host, credentials
                                          ' and database named in the profile's connection string.
                                          connection.Open()

                                          ' Get connection info & tables count
                                          Dim serverVersion As String = connection.ServerVersion
                                          Dim catalog As String = connection.Database
                                          Dim tableCount As Integer = 0

                                          ' Try fetching table counts to verify database access rights
                                          Try
                                              ' Counting the rows of SHOW FULL TABLES filtered to
                                              ' BASE TABLE leaves views out. The 15-second limit
                                              ' keeps the test short.
                                              Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SHOW FULL TABLES WHERE Table_type = 'BASE TABLE';", connection)
                                                  cmd.CommandTimeout = 15
                                                  Using reader As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                                                      While reader.Read()
                                                          tableCount += 1
                                                      End While
                                                  End Using
                                              End Using
                                          Catch
                                              ' Fallback if privileges are read-limited
                                              Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SHOW TABLES;", connection)
                                                  ' Plain SHOW TABLES is the fallback when the
                                                  ' filtered query fails, and its count also includes
                                                  ' views.
                                                  cmd.CommandTimeout = 15
                                                  Using reader As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                                                      While reader.Read()
                                                          tableCount += 1
                                                      End While
                                                  End Using
                                              End Using
                                          End Try

                                          ' The message has three lines: the server version, the
                                          ' database name and the table count.
                                          Return System.Tuple.Create(True, $"Connected to Database Server v{serverVersion}{Environment.NewLine}Database: {catalog}{Environment.NewLine}Accessible Tables: {tableCount}")
                                      End Using
                                  Catch ex As Exception
                                      ' Any failure, such as bad credentials or an unreachable
                                      ' host, becomes (False, exception message) instead of an
                                      ' exception.
                                      Return System.Tuple.Create(False, ex.Message)
                                  End Try
                              End Function)
    End Function

    ''' <summary>
    ''' Asynchronously dumps schema & data into a SQL backup script, with optional Zip compression and AES-256 encryption.
    ''' </summary>
    Public Shared Async Function BackupDatabaseAsync(profile As DatabaseBackupProfile,
                                                    destinationDirectory As String,
                                                    compressAsZip As Boolean,
                                                    encryptBackup As Boolean,
                                                    encryptionPassword As String,
                                                    progressCallback As Action(Of Double, String),
                                                    cancellationToken As CancellationToken) As Task(Of BackupResult)

        ' The whole pipeline runs on a worker thread and returns a BackupResult. Failures and
        ' cancellation are reported through Success and Message rather than thrown.
        Return Await Task.Run(Function() As BackupResult
                                  Dim stopwatch = System.Diagnostics.Stopwatch.StartNew()
                                  Dim result As New BackupResult
                                  ' These paths are declared outside the Try so the Catch can
                                  ' delete whichever intermediate files exist.
                                  Dim tempSqlFilePath As String = ""
                                  Dim tempZipFilePath As String = ""
                                  Dim finalOutputFilePath As String = ""

                                  Try
                                      ' 1. Ensure target directory exists
                                      If Not System.IO.Directory.Exists(destinationDirectory) Then
                                          ' CreateDirectory also creates any missing parent
                                          ' folders of the destination.
                                          System.IO.Directory.CreateDirectory(destinationDirectory)
                                      End If

                                      ' 2. Build target file naming
                                      Dim safeDbName = String.Join("_", profile.Database.Split(System.IO.Path.GetInvalidFileNameChars()))
                                      Dim timestamp = DateTime.Now

                                      ' The stamp has second resolution in yyyyMMdd_HHmmss form.
                                      ' With the sanitized database name it forms a shared base,
                                      ' so a database "my:db" gives my_db_backup_<stamp> for the
                                      ' .sql, .zip and encrypted names.
                                      Dim timestampStr = timestamp.ToString("yyyyMMdd_HHmmss")

                                      Dim sqlFileName = $"{safeDbName}_backup_{timestampStr}.sql"
                                      ' The raw dump goes to the temp folder first; only the
                                      ' finished file lands in the destination directory.
                                      tempSqlFilePath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), sqlFileName)

                                      ' 3. Perform Native MySQL Dump Generation
                                      progressCallback?.Invoke(3.0, $"Connecting to remote database [{profile.Database}] on {profile.Server}...")

                                      Dim tablesCount As Integer = 0
                                      Dim rowsCount As Long = 0

                                      ' One connection serves every query, so the table listing,
                                      ' the CREATE lookups and the row reads run one after another
                                      ' on it.
                                      Using connection As New MySql.Data.MySqlClient.MySqlConnection(profile.GetConnectionString())
                                          connection.Open()

                                          ' 3a. Fetch all tables
                                          If cancellationToken.IsCancellationRequested Then Throw New OperationCanceledException()

                                          ' Where the filtered query is permitted, only base
                                          ' tables are listed; otherwise the fallback lists every
                                          ' name, views included.
                                          Dim tables As New List(Of String)()
                                          Try
                                              Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SHOW FULL TABLES WHERE Table_type = 'BASE TABLE';", connection)
                                                  cmd.CommandTimeout = 60
                                                  Using reader As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                                                      While reader.Read()
                                                          tables.Add(reader.GetString(0))
                                                      End While
                                                  End Using
                                              End Using
                                          Catch
                                              ' Fallback if privileges are read-limited
                                              Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SHOW TABLES;", connection)
                                                  cmd.CommandTimeout = 60
                                                  Using reader As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                                                      While reader.Read()
                                                          tables.Add(reader.GetString(0))
                                                      End While
                                                  End Using
                                              End Using
                                          End Try

                                          tablesCount = tables.Count
                                          result.TotalTables = tablesCount

                                          ' An empty list aborts through the Catch, so no backup
                                          ' file is produced for a database with no visible
                                          ' tables.
                                          If tablesCount = 0 Then
                                              Throw New Exception($"No accessible tables found in database '{profile.Database}'.")
                                          End If

                                          progressCallback?.Invoke(8.0, $"Found {tables.Count} tables. Starting SQL dump...")

                                          ' Open stream writer with large buffer
                                          Using fileStream As New System.IO.FileStream(tempSqlFilePath, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None, 65536)
                                              Using writer As New System.IO.StreamWriter(fileStream, System.Text.Encoding.UTF8, 65536)

                                                  ' Write header
                                                  writer.WriteLine("-- ========================================================")
                                                  writer.WriteLine($"-- Melbefen ERP Database Backup Dump")
                                                  writer.WriteLine($"-- Server: {profile.Server}:{profile.Port}")
                                                  writer.WriteLine($"-- Database: {profile.Database}")
                                                  writer.WriteLine($"-- Exported On: {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
                                                  writer.WriteLine($"-- Total Tables: {tables.Count}")
                                                  writer.WriteLine("-- ========================================================")
                                                  writer.WriteLine()
                                                  ' Disabling foreign key checks lets the restore
                                                  ' drop, create and fill tables in listing order even
                                                  ' when tables reference each other.
                                                  writer.WriteLine("SET FOREIGN_KEY_CHECKS = 0;")
                                                  ' NO_AUTO_VALUE_ON_ZERO keeps a restored 0 in an
                                                  ' AUTO_INCREMENT column as 0 instead of assigning
                                                  ' the next sequence value.
                                                  writer.WriteLine("SET SQL_MODE = 'NO_AUTO_VALUE_ON_ZERO';")
                                                  ' With autocommit off, the restored data is
                                                  ' committed by the COMMIT written at the end of the
                                                  ' script.
                                                  writer.WriteLine("SET AUTOCOMMIT = 0;")
                                                  ' Matches the writer's UTF-8 encoding so that
                                                  ' multi-byte text is read back correctly on restore.
                                                  writer.WriteLine("SET NAMES utf8mb4;")
                                                  writer.WriteLine()

                                                  Dim currentTableIndex As Integer = 0
                                                  For Each tableName In tables
                                                      If cancellationToken.IsCancellationRequested Then Throw New OperationCanceledException()

                                                      currentTableIndex += 1
                                                      ' Table progress spans 8 to 83 percent and advances
                                                      ' as each table starts. With 4 tables, the first
                                                      ' reports 8 + 1/4 × 75 = 26.75 and the last reports
                                                      ' 83.
                                                      Dim progressPercent = 8.0 + ((CDbl(currentTableIndex) / CDbl(tables.Count)) * 75.0)
                                                      progressCallback?.Invoke(progressPercent, $"Dumping table [{tableName}] ({currentTableIndex}/{tables.Count})...")

                                                      ' Identifier with backticks escaped for use inside SQL statements
                                                      Dim quotedName As String = tableName.Replace("`", "``")

                                                      writer.WriteLine($"-- --------------------------------------------------------")
                                                      writer.WriteLine($"-- Table structure & data for `{tableName}`")
                                                      writer.WriteLine($"-- --------------------------------------------------------")
                                                      ' The DROP comes first so that a restore replaces
                                                      ' each existing table. The doubled backticks keep
                                                      ' names containing a backtick inside the identifier,
                                                      ' so a`b becomes `a``b`.
                                                      writer.WriteLine($"DROP TABLE IF EXISTS `{quotedName}`;")

                                                      ' 3b. Get CREATE TABLE statement
                                                      Try
                                                          ' SHOW CREATE TABLE returns the table name in column
                                                          ' 0 and the full DDL in column 1, which is the value
                                                          ' read below.
                                                          Using createCmd As New MySql.Data.MySqlClient.MySqlCommand($"SHOW CREATE TABLE `{quotedName}`;", connection)
                                                              createCmd.CommandTimeout = 300
                                                              Using createReader As MySql.Data.MySqlClient.MySqlDataReader = createCmd.ExecuteReader()
                                                                  If createReader.Read() Then
                                                                      Dim createSql = createReader.GetString(1)
                                                                      writer.WriteLine($"{createSql};")
                                                                  End If
                                                              End Using
                                                          End Using
                                                      Catch ex As Exception
                                                          ' A failed DDL lookup is written as an SQL comment,
                                                          ' and the dump continues with the rows of the same
                                                          ' table.
                                                          writer.WriteLine($"-- Warning: could not get CREATE TABLE for `{tableName}`: {ex.Message}")
                                                      End Try

                                                      writer.WriteLine()

                                                      ' 3c. Retrieve rows data
                                                      Using selectCmd As New MySql.Data.MySqlClient.MySqlCommand($"SELECT * FROM `{quotedName}`;", connection)
                                                          ' The long timeout covers large tables, which are
                                                          ' streamed through a single SELECT.
                                                          selectCmd.CommandTimeout = 600
                                                          Using dataReader As MySql.Data.MySqlClient.MySqlDataReader = selectCmd.ExecuteReader()
                                                              Dim columnCount = dataReader.FieldCount
                                                              ' rowsBatch counts the rows in the INSERT being
                                                              ' built and returns to 0 after each flush.
                                                              Dim rowsBatch As Integer = 0
                                                              Dim sbInserts As New System.Text.StringBuilder()

                                                              While dataReader.Read()
                                                                  ' Cancellation is checked per row so that a long
                                                                  ' table stops promptly. The exception reaches the
                                                                  ' outer Catch, which deletes the temp files.
                                                                  If cancellationToken.IsCancellationRequested Then Throw New OperationCanceledException()

                                                                  rowsCount += 1
                                                                  rowsBatch += 1

                                                                  If rowsBatch = 1 Then
                                                                      sbInserts.Clear()
                                                                      ' No column list is written, so a restore relies on
                                                                      ' the SELECT * column order matching the CREATE
                                                                      ' TABLE written above.
                                                                      sbInserts.Append($"INSERT INTO `{quotedName}` VALUES ")
                                                                  Else
                                                                      sbInserts.Append(", ")
                                                                  End If

                                                                  sbInserts.Append("(")
                                                                  For colIndex = 0 To columnCount - 1
                                                                      ' A comma goes before every column except the first,
                                                                      ' keeping values aligned with the column order.
                                                                      If colIndex > 0 Then sbInserts.Append(",")

                                                                      ' NULLs are written as the bare keyword, never
                                                                      ' quoted.
                                                                      If dataReader.IsDBNull(colIndex) Then
                                                                          sbInserts.Append("NULL")
                                                                      Else
                                                                          ' Resolve native column value, handling MySQL invalid date schemas gracefully
                                                                          Dim value As Object = Nothing
                                                                          Dim skipColumn As Boolean = False

                                                                          ' GetValue can throw for values the driver cannot
                                                                          ' convert, such as zero dates. The fallback then
                                                                          ' reads the column as a MySqlDateTime.
                                                                          Try
                                                                              value = dataReader.GetValue(colIndex)
                                                                          Catch
                                                                              ' Fallback if the BLOB or date schema has invalid legacy MySQL elements
                                                                              Try
                                                                                  Dim mySqlDateTime = dataReader.GetMySqlDateTime(colIndex)
                                                                                  ' An invalid date, such as an all-zero one, is
                                                                                  ' written as the zero literal so the restored value
                                                                                  ' matches the source.
                                                                                  If Not mySqlDateTime.IsValidDateTime Then
                                                                                      ' Handle MySQL 0000-00-00 dates gracefully
                                                                                      sbInserts.Append("'0000-00-00 00:00:00'")
                                                                                      skipColumn = True
                                                                                  Else
                                                                                      value = mySqlDateTime.GetDateTime()
                                                                                  End If
                                                                              Catch
                                                                                  ' If the column cannot be read as a date either,
                                                                                  ' NULL is written in its place.
                                                                                  sbInserts.Append("NULL")
                                                                                  skipColumn = True
                                                                              End Try
                                                                          End Try

                                                                          ' When the fallback has already appended a literal,
                                                                          ' the type dispatch below is skipped for this
                                                                          ' column.
                                                                          If skipColumn Then Continue For

                                                                          If TypeOf value Is Boolean Then
                                                                              ' Booleans are written as the numbers 1 or 0.
                                                                              sbInserts.Append(If(CBool(value), "1", "0"))
                                                                          ElseIf TypeOf value Is Byte() Then
                                                                              Dim binaryData = CType(value, Byte())
                                                                              ' Binary values become a hex literal, so bytes 0A FF
                                                                              ' are written as 0x0AFF and need no escaping.
                                                                              sbInserts.Append("0x" & Convert.ToHexString(binaryData))
                                                                          ElseIf TypeOf value Is DateTime Then
                                                                              Dim dtValue = CType(value, DateTime)
                                                                              ' Uses a fixed year-month-day hour:minute:second
                                                                              ' pattern, so fractional seconds are not written.
                                                                              sbInserts.Append($"'{dtValue:yyyy-MM-dd HH:mm:ss}'")
                                                                          ElseIf TypeOf value Is MySql.Data.Types.MySqlDateTime Then
                                                                              ' AllowZeroDateTime hands dates over as MySqlDateTime; its text is culture-formatted, which the server reads as 0000-00-00.
                                                                              Dim mdtValue = CType(value, MySql.Data.Types.MySqlDateTime)
                                                                              ' Valid values are formatted like DateTime above;
                                                                              ' invalid ones become the zero literal.
                                                                              sbInserts.Append(If(mdtValue.IsValidDateTime, $"'{mdtValue.GetDateTime():yyyy-MM-dd HH:mm:ss}'", "'0000-00-00 00:00:00'"))
                                                                          ElseIf TypeOf value Is TimeSpan Then
                                                                              Dim tsValue = CType(value, TimeSpan)
                                                                              ' TIME values can be negative or exceed 24 hours, so
                                                                              ' hours come from TotalHours and the sign is added
                                                                              ' separately. Minus 26 h 5 min 3 s is written
                                                                              ' '-26:05:03'.
                                                                              Dim tsAbs = tsValue.Duration()
                                                                              Dim tsSign = If(tsValue.Ticks < 0, "-", "")
                                                                              sbInserts.Append($"'{tsSign}{CLng(Math.Truncate(tsAbs.TotalHours))}:{tsAbs:mm\:ss}'")
                                                                          ElseIf TypeOf value Is SByte OrElse TypeOf value Is Byte OrElse TypeOf value Is Int16 OrElse TypeOf value Is UInt16 OrElse TypeOf value Is Int32 OrElse TypeOf value Is UInt32 OrElse TypeOf value Is Int64 OrElse TypeOf value Is UInt64 OrElse TypeOf value Is Decimal OrElse TypeOf value Is Double OrElse TypeOf value Is Single Then
                                                                              ' Invariant culture keeps a dot as the decimal
                                                                              ' separator, so 12.5 is written 12.5 even under a
                                                                              ' culture that uses a comma.
                                                                              sbInserts.Append(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture))
                                                                          Else
                                                                              ' Any other type is written as a quoted string from
                                                                              ' its ToString text. Backslashes are doubled first
                                                                              ' so the escapes added afterwards are not doubled
                                                                              ' again, which turns a\b'c into 'a\\b''c'.
                                                                              Dim strValue = value.ToString()
                                                                              ' Escape to make SQL-compliant structure
                                                                              strValue = strValue.Replace("\", "\\").Replace("'", "''").Replace(Chr(0), "\0").Replace(vbCrLf, "\r\n").Replace(vbLf, "\n").Replace(vbCr, "\r")
                                                                              sbInserts.Append($"'{strValue}'")
                                                                          End If
                                                                      End If
                                                                  Next
                                                                  ' Closes this row's value tuple; the statement
                                                                  ' itself stays open until the batch is flushed.
                                                                  sbInserts.Append(")")

                                                                  ' Write 200 rows in a single bulk INSERT to accelerate restore speeds
                                                                  If rowsBatch >= 200 Then
                                                                      ' Every 200 rows the statement is closed and
                                                                      ' written, so 450 rows give INSERTs of 200, 200 and
                                                                      ' 50 rows.
                                                                      sbInserts.Append(";")
                                                                      writer.WriteLine(sbInserts.ToString())
                                                                      rowsBatch = 0
                                                                  End If
                                                              End While

                                                              ' Flush any remaining inserts
                                                              If rowsBatch > 0 Then
                                                                  ' Writes the last partial batch. A table with no
                                                                  ' rows gets no INSERT, only its DROP and CREATE.
                                                                  sbInserts.Append(";")
                                                                  writer.WriteLine(sbInserts.ToString())
                                                              End If
                                                          End Using
                                                      End Using
                                                      writer.WriteLine()
                                                  Next

                                                  ' Commits the whole restore and turns foreign key
                                                  ' checking back on after all tables are loaded.
                                                  writer.WriteLine("COMMIT;")
                                                  writer.WriteLine("SET FOREIGN_KEY_CHECKS = 1;")
                                                  writer.WriteLine("-- End of Backup")
                                              End Using
                                          End Using
                                      End Using

                                      ' Setup Backup summary with stats
                                      result.TotalRows = rowsCount

                                      ' 4. Compression stage
                                      Dim currentFilePath = tempSqlFilePath
                                      ' Compression reads the finished temp dump, so it only
                                      ' starts after the writer and connection are closed.
                                      If compressAsZip Then
                                          progressCallback?.Invoke(85.0, $"Compressing SQL dump into ZIP archive...")

                                          Dim zipFileName = $"{safeDbName}_backup_{timestampStr}.zip"
                                          tempZipFilePath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), zipFileName)

                                          ' Removes a leftover zip with the same name, since the
                                          ' archive is created from scratch.
                                          If System.IO.File.Exists(tempZipFilePath) Then
                                              System.IO.File.Delete(tempZipFilePath)
                                          End If

                                          Using zipFs As System.IO.FileStream = System.IO.File.Create(tempZipFilePath)
                                              Using archive As New System.IO.Compression.ZipArchive(zipFs, System.IO.Compression.ZipArchiveMode.Create)
                                                  ' The archive holds a single entry named like the
                                                  ' .sql file, read from the temp dump.
                                                  System.IO.Compression.ZipFileExtensions.CreateEntryFromFile(archive, tempSqlFilePath, sqlFileName, System.IO.Compression.CompressionLevel.Optimal)
                                              End Using
                                          End Using

                                          currentFilePath = tempZipFilePath
                                          ' Remove the temporary SQL dump
                                          Try
                                              ' A failed delete is ignored because the zip already
                                              ' holds the data.
                                              If System.IO.File.Exists(tempSqlFilePath) Then System.IO.File.Delete(tempSqlFilePath)
                                          Catch
                                          End Try
                                      End If

                                      ' 5. Encryption stage
                                      If encryptBackup Then
                                          progressCallback?.Invoke(93.0, $"Securing and encrypting backup file (AES-256)...")
                                          ' The encrypted name keeps the inner type, such as
                                          ' .zip.enc for a compressed dump, so the type of the
                                          ' decrypted content shows in the name.
                                          Dim fileExt = If(compressAsZip, ".zip.enc", ".sql.enc")
                                          Dim fileNameEnc = $"{safeDbName}_backup_{timestampStr}{fileExt}"
                                          finalOutputFilePath = System.IO.Path.Combine(destinationDirectory, fileNameEnc)

                                          ' An existing destination file with the same name is
                                          ' replaced.
                                          If System.IO.File.Exists(finalOutputFilePath) Then System.IO.File.Delete(finalOutputFilePath)

                                          ' Encrypt
                                          EncryptFile(currentFilePath, finalOutputFilePath, encryptionPassword)
                                          result.IsEncrypted = True

                                          ' Remove intermediate file
                                          Try
                                              ' Removes whichever intermediate was encrypted, the
                                              ' .zip or the .sql, ignoring failures.
                                              If System.IO.File.Exists(currentFilePath) Then System.IO.File.Delete(currentFilePath)
                                          Catch
                                          End Try
                                      Else
                                          ' Simply move the unencrypted file to destination
                                          Dim fileExt = If(compressAsZip, ".zip", ".sql")
                                          Dim fileName = $"{safeDbName}_backup_{timestampStr}{fileExt}"
                                          finalOutputFilePath = System.IO.Path.Combine(destinationDirectory, fileName)

                                          ' File.Move throws when the target already exists, so an
                                          ' older file with the same name is deleted first.
                                          If System.IO.File.Exists(finalOutputFilePath) Then System.IO.File.Delete(finalOutputFilePath)
                                          System.IO.File.Move(currentFilePath, finalOutputFilePath)
                                          result.IsEncrypted = False
                                      End If

                                      stopwatch.Stop()

                                      ' Compile final result object
                                      Dim fileInfo As New System.IO.FileInfo(finalOutputFilePath)
                                      result.Success = True
                                      result.FilePath = finalOutputFilePath
                                      ' The size reported is that of the final file, which is
                                      ' compressed and/or encrypted as requested.
                                      result.FileSizeBytes = fileInfo.Length
                                      result.Duration = stopwatch.Elapsed
                                      Dim encLabel = If(result.IsEncrypted, " [Encrypted/Protected]", "")
                                      ' The message combines the size text from BackupResult with
                                      ' a label that appears only for encrypted output.
                                      result.Message = $"Done ({result.FormattedSize}){encLabel}"
                                      ' 100 percent is reported only on success; the Catch path
                                      ' makes no final progress call.
                                      progressCallback?.Invoke(100.0, result.Message)

                                      Return result

                                  Catch ex As Exception
                                      ' Reached on any failure, including the
                                      ' OperationCanceledException raised by a cancellation check.
                                      stopwatch.Stop()
                                      ' Clean up temp garbage
                                      Try
                                          ' Only the temp-folder intermediates are deleted here,
                                          ' and each delete is skipped when its path was never
                                          ' set.
                                          If Not String.IsNullOrWhiteSpace(tempSqlFilePath) AndAlso System.IO.File.Exists(tempSqlFilePath) Then
                                              System.IO.File.Delete(tempSqlFilePath)
                                          End If
                                          If Not String.IsNullOrWhiteSpace(tempZipFilePath) AndAlso System.IO.File.Exists(tempZipFilePath) Then
                                              System.IO.File.Delete(tempZipFilePath)
                                          End If
                                      Catch
                                      End Try

                                      ' TotalTables may already be set when the failure happens
                                      ' after the tables were listed.
                                      result.Success = False
                                      result.Duration = stopwatch.Elapsed
                                      result.Message = ex.Message
                                      Return result
                                  End Try
                              End Function)
    End Function

End Class
