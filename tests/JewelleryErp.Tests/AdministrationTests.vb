Imports System.Diagnostics
Imports System.IO
Imports System.IO.Compression
Imports MySql.Data.MySqlClient

''' <summary>
''' Administration from the header's user menu: User Management (users, companies, menu
''' permissions), Company Management (registered PCs and the node limit, cloning a company
''' database), Database Backup and Print Templates, each through the service or the payload its
''' view model sends. Users, PCs, companies and databases made here are removed again.
''' </summary>
<Collection("Database")>
Public Class AdministrationTests
    Implements IDisposable

    ''' <summary>
    ''' Company serves two roles: it is the database that DatabaseFixture prepares, and it is the
    ''' schema that every Scalar, Exec and TableRowCounts connection opens on. Its uppercase form,
    ''' ERP_TEST_ADMIN, is the company code that the constructor and MappingParams look up.
    ''' </summary>
    Private Const Company As String = "erp_test_admin"
    Private Const TestPcName As String = "ADMIN-TEST"

    ''' <summary>
    ''' Read once in the constructor, then used wherever a call must name this company: licences,
    ''' node limits, PC and user assignments, and template mappings.
    ''' </summary>
    Private ReadOnly _companyId As Integer
    ''' <summary>
    ''' Ids of users created by SaveUser. A test that deletes its own user removes the id here, so
    ''' Dispose does not delete it again.
    ''' </summary>
    Private ReadOnly _users As New List(Of Integer)
    ''' <summary>
    ''' Node ids of PCs registered by NewPc. DeleteNodes empties this list, so a second call does
    ''' nothing.
    ''' </summary>
    Private ReadOnly _nodes As New List(Of Integer)
    ''' <summary>
    ''' Databases made by the tests. Each name is added before the database is created, so Dispose
    ''' drops it even when an assertion fails partway.
    ''' </summary>
    Private ReadOnly _databases As New List(Of String)

    Public Sub New()
        DatabaseFixture.Prepare(Company)
        ' First throws if the prepared database holds no company with this code. The id is stored
        ' as an Integer and turned back into a string where the procedures expect a
        ' comma-separated company list.
        _companyId = Convert.ToInt32(Companies().First(Function(r) r("CompanyCode").ToString() = "ERP_TEST_ADMIN")("CompanyId"))
    End Sub

    <Fact>
    Public Sub UserGivenCompanyAndMenus_SignsInSeeingOnlyThose()
        Dim pc = NewPc()
        ' The PC must be registered and active for the company before sign-in, because
        ' authentication takes the device id and key hash.
        Assert.Equal("SUCCESS", SaveNode(pc.NodeId, pc.Id, 1, _companyId.ToString())("Status").ToString())

        ' The permissions tab: Point of Sale and the sales report ticked, everything else off.
        Dim granted = {"RetailSales", "SalesReport"}
        ' UserManagement is left out of the catalog. Every other view gets an entry that is true
        ' only when it is in granted, so the serialized menu lists ticked and unticked views
        ' alike.
        Dim catalog = CompanySectionPermissions.GetDefaultSectionCatalog().Where(Function(i) i.Key <> "UserManagement").ToList()
        Dim menu = CompanySectionPermissions.SerializeMenuPermissions(
            catalog.ToDictionary(Function(i) i.Key, Function(i) granted.Contains(i.Key)))
        ' The parent section keys of the ticked views. SaveUser turns these into the p_Can* flags,
        ' and duplicates do no harm because UserParams only tests membership.
        Dim parents = catalog.Where(Function(i) granted.Contains(i.Key)).Select(Function(i) i.ParentSectionKey).ToList()

        ' Twelve hex characters of a GUID keep repeated runs from colliding on the user name.
        Dim name = "admin_" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' A user id of -1 makes SaveUser treat this as a new user and record the returned id for
        ' cleanup.
        Dim userId = SaveUser(-1, name, "Ring#2024", _companyId.ToString(), parents)
        ' Menu permissions are stored separately, once the user exists, keyed by the returned id.
        CompanySectionService.SaveUserMenuPermissions(userId, name, menu)

        ' The list User Management shows.
        Dim listed = Users().Single(Function(r) Convert.ToInt32(r("UserId")) = userId)
        ' With a single company assigned, the list shows the bare id with no separator.
        Assert.Equal(_companyId.ToString(), listed("AssignedCompanyIds").ToString())
        ' The stored menu JSON must come back exactly as it was serialized.
        Assert.Equal(menu, CompanySectionService.GetAllUserMenuPermissions()(userId))

        ' Signing in: the assigned company alone, with the section flags and the ticked views.
        Assert.Equal("SUCCESS", CallCommon("sp_Ctrl_Authenticate", New Dictionary(Of String, Object) From {
            {"p_UserName", name}, {"p_Password", "Ring#2024"}, {"p_DeviceId", pc.Id}, {"p_DeviceKeyHash", pc.Key}}).Rows(0)("AuthStatus").ToString())
        ' Returns one row for each company the user may open on this PC.
        Dim session = CallCommon("sp_Ctrl_GetUserCompanies", New Dictionary(Of String, Object) From {
            {"p_UserId", userId}, {"p_DeviceId", pc.Id}, {"p_Password", "Ring#2024"}})
        ' Single fails unless exactly the one assigned company comes back.
        Assert.Equal(_companyId, Convert.ToInt32(session.Rows.Cast(Of DataRow)().Single()("CompanyId")))
        Dim row = session.Rows(0)
        ' The section flags follow the p_Can* values sent by SaveUser. Purchase and Accounts were
        ' not among the parents, so their flags were sent as 0.
        Assert.True(Convert.ToBoolean(row("CanAccessRetail")))
        Assert.False(Convert.ToBoolean(row("CanAccessPurchase")))
        Assert.False(Convert.ToBoolean(row("CanAccessAccounts")))
        Dim views = CompanySectionPermissions.ParseMenuPermissions(row("MenuPermissions").ToString())
        ' Only true entries are kept, then sorted. granted is already in alphabetical order, so
        ' the arrays compare element by element.
        Assert.Equal(granted, views.Where(Function(v) v.Value).Select(Function(v) v.Key).OrderBy(Function(k) k).ToArray())

        ' Edited to a second name, then deleted: gone from the list.
        SaveUser(userId, name & "x", "Ring#2024", _companyId.ToString(), parents)
        ' Saving again with the existing id renames that user in place. Because the id is
        ' positive, SaveUser does not record it a second time.
        Assert.Equal(name & "x", Users().Single(Function(r) Convert.ToInt32(r("UserId")) = userId)("UserName").ToString())
        Assert.Equal("SUCCESS", CallCommon("sp_Ctrl_ManageUsers", UserParams("DELETE_USER", userId, "", "", {}, "", "", "")).Rows(0)("Status").ToString())
        Assert.DoesNotContain(Users(), Function(r) Convert.ToInt32(r("UserId")) = userId)
        ' The user is already deleted, so Dispose must not delete it again.
        _users.Remove(userId)
    End Sub

    <Fact>
    Public Sub NodePastTheCompanyLimit_IsRefused()
        Dim first = NewPc()
        ' Registering one active PC guarantees that ActiveNodesCount is at least 1.
        Assert.Equal("SUCCESS", SaveNode(first.NodeId, first.Id, 1, _companyId.ToString())("Status").ToString())
        ' The original limit is kept so the Finally block can put it back.
        Dim maxNodes = Convert.ToInt32(Licence()("MaxNodes"))
        Try
            Dim active = Convert.ToInt32(Licence()("ActiveNodesCount"))
            ' A limit below the number of active PCs is refused. For example, with 3 active PCs a
            ' limit of 2 fails and a limit of 3 succeeds, leaving 0 places free.
            Assert.Equal("FAILED", SetMaxNodes(active - 1))
            Assert.Equal("SUCCESS", SetMaxNodes(active))
            Assert.Equal(0, Convert.ToInt32(Licence()("AvailableNodesCount")))

            Dim extra = NewPc()
            ' With no free place, saving a second active PC fails and the active count stays the
            ' same.
            Dim refused = SaveNode(extra.NodeId, extra.Id, 1, _companyId.ToString())
            Assert.Equal("FAILED", refused("Status").ToString())
            Assert.Equal(active, Convert.ToInt32(Licence()("ActiveNodesCount")))
            ' Saved inactive, the PC is kept and waits for a free place.
            Assert.Equal("SUCCESS", SaveNode(extra.NodeId, extra.Id, 0, _companyId.ToString())("Status").ToString())
        Finally
            ' Nodes are deleted before the limit is restored. DeleteNodes clears _nodes, so
            ' Dispose does not repeat the deletion.
            DeleteNodes()
            SetMaxNodes(maxNodes)
        End Try
    End Sub

    <Fact>
    Public Sub CompanyDatabase_ClonedFromTheTestCompany_IsListed()
        Dim target = "erp_clone_" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' Recorded before any provisioning call, so the clone is dropped even if an assertion
        ' below fails.
        _databases.Add(target)

        ' A database that already holds tables is never cloned over.
        Dim refused = CompanyDatabaseProvisioner.ProvisionCompanyDatabaseAsync(target, Company, False, Nothing).Result
        Assert.False(refused.Success)
        Assert.Contains("already exists", refused.Message)

        Dim result = CompanyDatabaseProvisioner.ProvisionCompanyDatabaseAsync(Company, target, True, Nothing).Result
        Assert.True(result.Success, result.Message)
        ' The routine count reported by provisioning must match information_schema for the source,
        ' and then for the clone.
        Assert.Equal(Scalar($"SELECT COUNT(*) FROM information_schema.routines WHERE routine_schema = '{Company}'"), result.RoutinesCount)
        Assert.Equal(result.RoutinesCount, Scalar($"SELECT COUNT(*) FROM information_schema.routines WHERE routine_schema = '{target}'"))
        ' Seeded rows are copied along with the structure, so the account-group counts must match.
        Assert.Equal(Scalar($"SELECT COUNT(*) FROM `{Company}`.tbl_Acc_Groups"), Scalar($"SELECT COUNT(*) FROM `{target}`.tbl_Acc_Groups"))
        ' The clone's view reads the clone's own tables.
        Assert.Equal(1, result.ViewsCount)
        ' No view in the clone may mention the source schema in backticks. Such a view would read
        ' the source database's tables instead of the clone's.
        Assert.Equal(0, Scalar($"SELECT COUNT(*) FROM information_schema.views WHERE table_schema = '{target}' AND view_definition LIKE '%`{Company}`%'"))
        ' The view runs against the clone's own tables and returns no rows there.
        Assert.Equal(0, Scalar($"SELECT COUNT(*) FROM `{target}`.vw_Mfg_Job_Balances"))

        ' SaveCompany registers it as the window sends it; the list shows it with its session.
        Dim saved = CallCommon("sp_Ctrl_ManageCompanies", CompanyParams("SAVE_COMPANY", 0, target.ToUpper(), "Clone " & target, target, "2026-2027")).Rows(0)
        Assert.Equal("SUCCESS", saved("Status").ToString())
        Dim newId = Convert.ToInt32(saved("CompanyId"))
        Try
            Dim listed = Companies().Single(Function(r) Convert.ToInt32(r("CompanyId")) = newId)
            Assert.Equal(target, listed("DatabaseName").ToString())
            Assert.Equal("2026-2027", listed("CurrentSessionName").ToString())
            ' A second company that points at a database already registered is refused with ERROR.
            Assert.Equal("ERROR", CallCommon("sp_Ctrl_ManageCompanies", CompanyParams("SAVE_COMPANY", 0, "OTHER_" & target.ToUpper(), "Other", target, "")).Rows(0)("Status").ToString())
        Finally
            ' The delete runs in Finally, so a failed list assertion still removes the company
            ' row. The clone database itself is dropped in Dispose.
            Assert.Equal("SUCCESS", CallCommon("sp_Ctrl_ManageCompanies", CompanyParams("DELETE_COMPANY", newId, "", "", "", "")).Rows(0)("Status").ToString())
        End Try
        Assert.DoesNotContain(Companies(), Function(r) Convert.ToInt32(r("CompanyId")) = newId)
    End Sub

    <Fact>
    Public Sub Backup_WrittenDecryptedAndRestoredIntoAnEmptyDatabase()
        ' Single fails unless the saved backup settings hold exactly one profile for the test
        ' database.
        Dim profile = DatabaseBackupConfigManager.LoadSettings().Databases.Single(Function(p) p.Database = Company)
        Dim folder = Path.Combine(Path.GetTempPath(), "erp_admin_backup_" & Guid.NewGuid().ToString("N"))
        Dim restored = "erp_restore_" & Guid.NewGuid().ToString("N").Substring(0, 10)
        _databases.Add(restored)
        Try
            ' The table is created in the test database, because Exec connects there. Its TIME
            ' values include one over 24 hours and one negative, to check that durations survive
            ' the dump.
            Exec("CREATE TABLE tbl_test_spans (Id INT PRIMARY KEY, Span TIME); INSERT INTO tbl_test_spans VALUES (1, '26:15:00'), (2, '-01:30:00')")
            Dim result = DatabaseBackupEngine.BackupDatabaseAsync(profile, folder, True, True, "Vault#2024", Nothing, Threading.CancellationToken.None).Result
            Assert.True(result.Success, result.Message)
            Assert.EndsWith(".zip.enc", result.FilePath)

            ' Removes the trailing ".enc", turning x.zip.enc into x.zip.
            Dim zipPath = result.FilePath.Substring(0, result.FilePath.Length - 4)
            Assert.True(DatabaseBackupEngine.DecryptFile(result.FilePath, zipPath, "Vault#2024"))
            ZipFile.ExtractToDirectory(zipPath, folder)
            ' The archive must hold exactly one .sql dump.
            Dim sqlFile = Directory.GetFiles(folder, "*.sql").Single()

            ' An empty database, so the restored table counts come only from the dump.
            Exec($"CREATE DATABASE `{restored}` CHARACTER SET utf8mb4")
            RunSqlFile(restored, sqlFile)

            ' Counted after tbl_test_spans exists, so that table is included, and the backup's
            ' TotalTables must equal the number of base tables.
            Dim tables = TableRowCounts(Company)
            Assert.Equal(result.TotalTables, tables.Count)
            ' The two dictionaries are compared by their contents, so every table must exist in
            ' both with the same row count.
            Assert.Equal(tables, TableRowCounts(restored))
            ' The test database is seeded with 24 account groups.
            Assert.Equal(24L, tables("tbl_Acc_Groups"))
            ' ...with their dates (the seeded process stages carry created_at).
            Assert.Equal(tables("tbl_Mfg_Processes"), CLng(Scalar($"SELECT COUNT(*) FROM `{restored}`.tbl_Mfg_Processes r JOIN tbl_Mfg_Processes p ON p.process_code = r.process_code AND p.created_at = r.created_at")))
            ' ...and their durations, a day and more or negative.
            Assert.Equal(2, Scalar($"SELECT COUNT(*) FROM `{restored}`.tbl_test_spans r JOIN tbl_test_spans s ON s.Id = r.Id AND s.Span = r.Span"))
        Finally
            ' The span table is dropped here because it lives in the shared test database, not in
            ' a database that Dispose drops.
            Exec("DROP TABLE IF EXISTS tbl_test_spans")
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub TemplateMapping_SavedThenResolvedAtPrintTime()
        ' The picked template is the first discovered code, other than the default, whose code
        ' contains "Sls" ignoring case. First throws if there is none.
        Dim defaultCode = TemplateResolver.GetDefaultTemplateCode("TAX_INVOICE")
        Dim chosen = TemplateResolver.GetDiscoveredTemplates().Select(Function(t) t.Code).
            First(Function(c) c <> defaultCode AndAlso c.IndexOf("Sls", StringComparison.OrdinalIgnoreCase) >= 0)
        Try
            SaveMapping("TAX_INVOICE", chosen)

            ' The settings page reads it back for the company...
            Dim mapped = GarsaVia.DBHelper.SelectSP("COMMON", "sp_PdfMapping", MappingParams("RESOLVE_STYLE", "TAX_INVOICE", "")).Tables(0)
            Assert.Equal(chosen, mapped.Rows(0)("TemplateCode").ToString())
            ' ...and a print in the open company, whose invoice carries its branch id, uses it.
            Assert.Equal(chosen, TemplateResolver.ResolveTemplate(1, "tax invoice").GetType().Name)
            ' A document type with no mapping falls back to its default template.
            Assert.Equal(TemplateResolver.GetDefaultTemplateCode("CREDIT_NOTE"), TemplateResolver.ResolveTemplate(1, "CREDIT_NOTE").GetType().Name)
        Finally
            ' An empty template code clears the mapping, after which the default is resolved
            ' again.
            SaveMapping("TAX_INVOICE", "")
        End Try
        Assert.Equal(defaultCode, TemplateResolver.ResolveTemplate(1, "TAX_INVOICE").GetType().Name)
    End Sub

    ' ---- the calls the administration windows make ----

    Private Function SaveUser(userId As Integer, userName As String, password As String, companyIds As String,
                              sections As IEnumerable(Of String)) As Integer
        ' A fresh salt on every save. The SHA-256 hash is computed from the password and this
        ' salt, and an encrypted form of the password is sent as well.
        Dim salt = GarsaVia.PasswordSecurityService.GenerateRandomSalt()
        Dim row = CallCommon("sp_Ctrl_ManageUsers", UserParams("SAVE_USER", userId, userName, companyIds, sections.ToArray(),
                                                               GarsaVia.PasswordSecurityService.EncryptPassword(password),
                                                               GarsaVia.PasswordSecurityService.ComputeSha256(password, salt), salt)).Rows(0)
        Assert.Equal("SUCCESS", row("Status").ToString())
        Dim savedId = Convert.ToInt32(row("UserId"))
        ' Only new users are recorded for cleanup, since an update returns an existing id.
        If userId <= 0 Then _users.Add(savedId)
        Return savedId
    End Function

    ''' <summary>UserManagementSettingsViewModel's payload: each p_Can* flag is set when one of the section's views is ticked.</summary>
    Private Shared Function UserParams(opMode As String, userId As Integer, userName As String, companyIds As String, sections As String(),
                                       password As String, hash As String, salt As String) As Dictionary(Of String, Object)
        ' For SAVE_USER, a flag is 1 only when its section was passed in. For every other op mode,
        ' all flags are 1. p_CanUserMgmt is always 1.
        Dim flag = Function(section As String) If(opMode = "SAVE_USER" AndAlso Not sections.Contains(section), 0, 1)
        Return New Dictionary(Of String, Object) From {
            {"p_OpMode", opMode}, {"p_UserId", userId}, {"p_UserName", userName}, {"p_Password", password}, {"p_UserRole", "USER"},
            {"p_IsActive", 1}, {"p_CompanyIds", companyIds}, {"p_CanRetail", flag("RetailRate")}, {"p_CanPurchase", flag("Purchase")},
            {"p_CanSales", flag("IssueSales")}, {"p_CanBarcode", flag("Barcoding")}, {"p_CanNote", flag("CreditDebitNote")},
            {"p_CanEInvoice", flag("EInvoiceEWaybill")}, {"p_CanReports", flag("Reports")}, {"p_CanAccounts", flag("Accounts")},
            {"p_CanRefining", flag("Refining")}, {"p_CanSettings", flag("Settings")}, {"p_CanUserMgmt", 1},
            {"p_CanGeneralSettings", flag("GeneralSettings")}, {"p_PasswordHash", hash}, {"p_PasswordSalt", salt}}
    End Function

    Private Shared Function Users() As IEnumerable(Of DataRow)
        ' The same procedure serves listing, saving and deleting, selected by p_OpMode.
        Return CallCommon("sp_Ctrl_ManageUsers", UserParams("SELECT_USERS", 0, "", "", {}, "", "", "")).Rows.Cast(Of DataRow)()
    End Function

    Private Shared Function CompanyParams(opMode As String, companyId As Integer, code As String, name As String, database As String,
                                          session As String) As Dictionary(Of String, Object)
        ' Every op mode sends the same fixed active flag, session id and session dates. Only the
        ' id, code, name, database and session name vary.
        Return New Dictionary(Of String, Object) From {
            {"p_OpMode", opMode}, {"p_CompanyId", companyId}, {"p_CompanyCode", code}, {"p_CompanyName", name},
            {"p_DatabaseName", database}, {"p_IsActive", 1}, {"p_SessionId", 0}, {"p_SessionName", session},
            {"p_StartDate", "2026-04-01"}, {"p_EndDate", "2027-03-31"}, {"p_IsCurrentSession", 1}}
    End Function

    Private Shared Function Companies() As IEnumerable(Of DataRow)
        Return CallCommon("sp_Ctrl_ManageCompanies", CompanyParams("GET_COMPANIES", 0, "", "", "", "")).Rows.Cast(Of DataRow)()
    End Function

    Private Function MappingParams(opMode As String, docType As String, templateCode As String) As String
        ' The procedure takes a JSON string rather than parameters, so the dictionary is
        ' serialized, always scoped to this test's company.
        Return GarsaVia.Utilities.SerializeJson(New Dictionary(Of String, Object) From {
            {"p_OpMode", opMode}, {"p_CompanyId", _companyId}, {"p_CompanyCode", "ERP_TEST_ADMIN"},
            {"p_DocumentType", docType}, {"p_TemplateCode", templateCode}, {"p_data", ""}})
    End Function

    Private Sub SaveMapping(docType As String, templateCode As String)
        GarsaVia.DBHelper.insertSP("COMMON", "sp_PdfMapping", MappingParams("SAVE_MAPPING", docType, templateCode))
    End Sub

    ''' <summary>A PC of the test's own, registered as the login window registers one.</summary>
    Private Function NewPc() As (Id As String, Key As String, NodeId As Integer)
        ' The returned id and key are what authentication checks. The node id is recorded so
        ' DeleteNodes can remove the PC.
        Dim pc = RegisterPc(TestPcName)
        _nodes.Add(pc.NodeId)
        Return pc
    End Function

    Private Shared Function SaveNode(nodeId As Integer, deviceId As String, isActive As Integer, companyIds As String) As DataRow
        ' Returns the first result row, where callers read Status.
        Return DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {
            {"OpMode", "SAVE_NODE"}, {"NodeId", nodeId}, {"DeviceId", deviceId}, {"DeviceName", TestPcName},
            {"IsActive", isActive}, {"CompanyIds", companyIds}}).Tables(0).Rows(0)
    End Function

    Private Function Licence() As DataRow
        ' The procedure returns licences for all companies, and this test's row is picked by id.
        Return DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {{"OpMode", "GET_COMPANY_LICENCES"}}).
            Tables(0).Rows.Cast(Of DataRow)().First(Function(r) Convert.ToInt32(r("CompanyId")) = _companyId)
    End Function

    Private Function SetMaxNodes(maxNodes As Integer) As String
        Return DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {
            {"OpMode", "UPDATE_COMPANY_MAX_NODES"}, {"CompanyId", _companyId}, {"MaxNodes", maxNodes}}).Tables(0).Rows(0)("Status").ToString()
    End Function

    Private Sub DeleteNodes()
        For Each nodeId In _nodes
            ' Each recorded node is deleted, whatever state an earlier assertion left it in.
            DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {{"OpMode", "DELETE_NODE"}, {"NodeId", nodeId}})
        Next
        _nodes.Clear()
    End Sub

    ' ---- the server, as an administrator restoring a dump reaches it ----

    Private Shared Function Scalar(sql As String) As Integer
        ' Opens on the test database, so unqualified table names resolve there. The COUNT(*)
        ' result is converted to Integer.
        Using cn = GarsaVia.DBHelper.CreateConnection(Company)
            Return Convert.ToInt32(New MySqlCommand(sql, cn).ExecuteScalar())
        End Using
    End Function

    Private Shared Sub Exec(sql As String)
        Using cn = GarsaVia.DBHelper.CreateConnection(Company)
            ' The command text may hold several statements, as the span table setup does.
            Call New MySqlCommand(sql, cn).ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function TableRowCounts(database As String) As Dictionary(Of String, Long)
        Dim counts As New Dictionary(Of String, Long)
        Using cn = GarsaVia.DBHelper.CreateConnection(Company)
            Dim names As New List(Of String)
            ' Base tables only, so views such as the job-balance view are not counted.
            Using rd = New MySqlCommand($"SELECT table_name FROM information_schema.tables WHERE table_schema = '{database}' AND table_type = 'BASE TABLE'", cn).ExecuteReader()
                While rd.Read()
                    names.Add(rd.GetString(0))
                End While
            End Using
            ' Counting starts only after the reader is closed, because one connection cannot run a
            ' new command while a reader is still open on it.
            For Each t In names
                counts(t) = Convert.ToInt64(New MySqlCommand($"SELECT COUNT(*) FROM `{database}`.`{t}`", cn).ExecuteScalar())
            Next
        End Using
        Return counts
    End Function

    ''' <summary>Loads a dump with the mariadb client, as install.sh loads the schema.</summary>
    Private Shared Sub RunSqlFile(database As String, file As String)
        ' The client connects over TCP using the same server, port and user as the application,
        ' with the target database as its last argument.
        Dim psi As New ProcessStartInfo("mariadb", $"--protocol=tcp -h {GarsaVia.DBHelper.Server} -P {GarsaVia.DBHelper.Port} -u {GarsaVia.DBHelper.UserId} {database}") With {
            .RedirectStandardInput = True, .RedirectStandardError = True, .UseShellExecute = False}
        ' The password is passed through the environment rather than on the command line.
        psi.Environment("MYSQL_PWD") = GarsaVia.DBHelper.Password
        Using p = Process.Start(psi)
            ' Error output starts draining before the dump is written, so a client that fills its
            ' error stream cannot stall while input is still being fed to it.
            Dim err = p.StandardError.ReadToEndAsync()
            p.StandardInput.Write(IO.File.ReadAllText(file))
            ' Closing input signals the end of the dump, which lets the client finish and exit.
            p.StandardInput.Close()
            p.WaitForExit()
            ' A non-zero exit code fails the test with the client's error output as the message.
            Assert.True(p.ExitCode = 0, err.Result)
        End Using
    End Sub

    ''' <summary>
    ''' Cleanup runs nodes first, then users, then databases. DROP DATABASE IF EXISTS also covers
    ''' names recorded before their database was ever created.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DeleteNodes()
        For Each userId In _users
            CallCommon("sp_Ctrl_ManageUsers", UserParams("DELETE_USER", userId, "", "", {}, "", "", ""))
        Next
        For Each db In _databases
            Exec($"DROP DATABASE IF EXISTS `{db}`")
        Next
    End Sub
End Class
