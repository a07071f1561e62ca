''' <summary>
''' Start &amp; session: sign in as LoginWindow runs it beneath WPF (DeviceIdentityService, then
''' common.sp_Ctrl_Authenticate and sp_Ctrl_GetUserCompanies with the values btnLogin_Click sends),
''' the company choice, and My profile's password change. PCs are activated and users made as
''' Company Management and User Management save them. Each test makes its own users and PCs and
''' removes them again, and puts back what it changed in `common`.
''' </summary>
<Collection("Database")>
Public Class LoginTests
    Implements IDisposable

    ''' <summary>
    ''' Database name handed to DatabaseFixture.Prepare. The first test expects this value as
    ''' DatabaseName and its upper-case form as CompanyCode, and Licence looks the company up by
    ''' that same upper-case code.
    ''' </summary>
    Private Const Company As String = "erp_test_login"
    Private Const TestPcName As String = "LOGIN-TEST"

    ''' <summary>
    ''' Read once per instance from the licence row. It is passed as a one-id string to p_CompanyIds
    ''' and CompanyIds, so each user and PC a test saves is assigned to this company only.
    ''' </summary>
    Private ReadOnly _companyId As Integer
    ''' <summary>
    ''' Ids of users created with userId 0. Dispose deletes each one. Saves that update an existing
    ''' id are not added, so no user is deleted twice.
    ''' </summary>
    Private ReadOnly _users As New List(Of Integer)
    ''' <summary>
    ''' NodeIds of the test's own PCs. DeleteNodes empties the list after deleting, so a Finally
    ''' block and Dispose can both call it without deleting a node twice.
    ''' </summary>
    Private ReadOnly _nodes As New List(Of Integer)
    ''' <summary>
    ''' This machine's GET_NODES row as it stood before ActivateThisPc changed it, or Nothing if the
    ''' machine had no row. Dispose uses it to decide between deleting the node and restoring it.
    ''' </summary>
    Private _thisPcBefore As DataRow
    ''' <summary>
    ''' Stays 0 unless ActivateThisPc ran. Dispose only touches this machine's node when it is above
    ''' 0.
    ''' </summary>
    Private _thisPcNodeId As Integer

    ''' <summary>
    ''' xUnit builds a fresh instance for every test, so Prepare runs before each test and the lists
    ''' start empty.
    ''' </summary>
    Public Sub New()
        DatabaseFixture.Prepare(Company)
        ' First throws if GET_COMPANY_LICENCES has no ERP_TEST_LOGIN row, so every test fails here
        ' if the company was not prepared.
        _companyId = Convert.ToInt32(Licence()("CompanyId"))
    End Sub

    <Fact>
    Public Sub SignIn_ChecksPasswordAndActiveUser_ThenListsTheCompany()
        ' Only this test uses the real machine, because DeviceIdentityService.GetDeviceKeyHash
        ' returns this PC's key and cannot be supplied for a made-up one.
        Dim deviceId = ActivateThisPc()
        Dim deviceKey = DeviceIdentityService.GetDeviceKeyHash()
        Dim name = NewUserName()
        Dim userId = SaveUser(0, name, "Ring#2024", 1, _companyId.ToString())
        Dim idle = NewUserName()
        SaveUser(0, idle, "Chain#2024", 0, _companyId.ToString())

        ' The password differs from the stored one only in the case of its first letter, so the
        ' check is case-sensitive.
        Assert.Equal("INVALID_PASSWORD", SignIn(name, "ring#2024", deviceId, deviceKey))
        ' The correct password is still refused for the user saved with isActive 0.
        Assert.Equal("INACTIVE_USER", SignIn(idle, "Chain#2024", deviceId, deviceKey))
        Dim ok = Authenticate(name, "Ring#2024", deviceId, deviceKey)
        Assert.Equal("SUCCESS", ok("AuthStatus").ToString())
        Assert.Equal(userId, Convert.ToInt32(ok("UserId")))

        ' The company list is checked against the password again. A wrong-case password gives zero
        ' rows rather than an error, as the last assertion below shows.
        Dim companies = UserCompanies(userId, deviceId, "Ring#2024")
        Assert.Equal(1, companies.Rows.Count)
        Assert.Equal("ERP_TEST_LOGIN", companies.Rows(0)("CompanyCode").ToString())
        Assert.Equal(Company, companies.Rows(0)("DatabaseName").ToString())
        Assert.Equal(0, UserCompanies(userId, deviceId, "ring#2024").Rows.Count)

        ' The company is chosen: ProceedWithCompanySession's routing, branch and cache warm-up.
        GarsaVia.DBHelper.CurrentCompany = companies.Rows(0)("CompanyCode").ToString().ToUpper()
        ' The cache is cleared before branches and tables are loaded, so the count below comes
        ' from the company just routed to, not from data cached by an earlier test.
        DataCache.Clear()
        BranchHelper.GetAllBranches(True)
        DataCache.RefreshAll()
        ' A non-empty AccountGroupsTable shows RefreshAll read through the newly set
        ' CurrentCompany.
        Assert.True(DataCache.AccountGroupsTable.Rows.Count > 0)
    End Sub

    <Fact>
    Public Sub SignIn_RefusesUnknownPcAndForeignKey()
        Dim name = NewUserName()
        SaveUser(0, name, "Ring#2024", 1, _companyId.ToString())
        ' The unknown id fails as not registered before any key comparison can happen.
        Assert.Equal("DEVICE_NOT_REGISTERED", SignIn(name, "Ring#2024", "TEST-UNKNOWN", NewKey()))

        ' A PC the login window has registered gets in once an administrator activates it, and
        ' only with its own key.
        Dim pc = NewPc()
        ' Saving with isActive 1 and the company id is the administrator's activation. Before it
        ' the PC is registered but cannot sign in.
        Assert.Equal("SUCCESS", SaveNode(pc.NodeId, pc.Id, TestPcName, 1, _companyId.ToString()))
        ' An active PC with someone else's key is refused, so a matching device id alone does not
        ' pass.
        Assert.Equal("DEVICE_KEY_MISMATCH", SignIn(name, "Ring#2024", pc.Id, NewKey()))
        Assert.Equal("SUCCESS", SignIn(name, "Ring#2024", pc.Id, pc.Key))
    End Sub

    <Fact>
    Public Sub SignIn_RefusesPcPastTheCompanyNodeLimit()
        Dim name = NewUserName()
        SaveUser(0, name, "Ring#2024", 1, _companyId.ToString())
        Dim first = NewPc()
        ' This PC is activated while the limit still has room, so it is counted in the
        ' ActiveNodesCount read below.
        Assert.Equal("SUCCESS", SaveNode(first.NodeId, first.Id, TestPcName, 1, _companyId.ToString()))
        ' The original limit is captured before the Try, so the Finally can put it back however
        ' the test ends.
        Dim maxNodes = Convert.ToInt32(Licence()("MaxNodes"))
        Try
            ' The limit is set equal to the current active count. For example, with 3 active nodes
            ' MaxNodes becomes 3, and the next activation has no free slot.
            SetMaxNodes(Convert.ToInt32(Licence()("ActiveNodesCount")))
            Dim extra = NewPc()
            ' SAVE_NODE refuses the activation past the limit, and the sign-in below then treats
            ' that PC as unregistered.
            Assert.Equal("FAILED", SaveNode(extra.NodeId, extra.Id, TestPcName, 1, _companyId.ToString()))
            Assert.Equal("DEVICE_NOT_REGISTERED", SignIn(name, "Ring#2024", extra.Id, extra.Key))

            ' Even when the PC is marked active for the company in the table itself.
            Using cn = GarsaVia.DBHelper.CreateConnection("COMMON")
                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(
                    "UPDATE nodes SET IsActive = 1 WHERE NodeID = @n; INSERT INTO node_companies (NodeID, CompanyId) VALUES (@n, @c)", cn)
                cmd.Parameters.AddWithValue("@n", extra.NodeId)
                cmd.Parameters.AddWithValue("@c", _companyId)
                cmd.ExecuteNonQuery()
            End Using
            ' Even with an active row and a company link, the PC beyond the limit gets
            ' DEVICE_NO_COMPANY, while the first PC, inside the limit, still signs in.
            Assert.Equal("DEVICE_NO_COMPANY", SignIn(name, "Ring#2024", extra.Id, extra.Key))
            Assert.Equal("SUCCESS", SignIn(name, "Ring#2024", first.Id, first.Key))
        Finally
            ' The test's PCs, including the hand-linked one, are removed before the limit is
            ' restored. DeleteNodes clears the list, so Dispose does not repeat these deletes.
            DeleteNodes()
            SetMaxNodes(maxNodes)
        End Try
    End Sub

    <Fact>
    Public Sub CompanySectionsAndUserFlags_ReachTheSession()
        Dim pc = NewPc()
        SaveNode(pc.NodeId, pc.Id, TestPcName, 1, _companyId.ToString())
        Dim name = NewUserName()
        ' canPurchase 0 is the only flag set differently from UserParams' defaults, and
        ' CanAccessPurchase is expected false below.
        Dim userId = SaveUser(0, name, "Ring#2024", 1, _companyId.ToString(), canPurchase:=0)
        CompanySectionService.SaveUserMenuPermissions(userId, name, "{""Sales"":false}")

        ' A snapshot of the company's sections is taken so the Finally can restore the licence for
        ' other tests.
        Dim saved = CompanySectionService.GetCompanySections(_companyId)
        Try
            ' The change is made on a clone, so the restore in the Finally still writes the
            ' unchanged settings.
            Dim licence = saved.Clone()
            licence.CanAccessRefining = False
            Assert.True(CompanySectionService.SaveCompanySections(licence))

            ' The CompanyId comes from the company row the session gets, not from _companyId.
            Dim row = UserCompanies(userId, pc.Id, "Ring#2024").Rows(0)
            Dim sections = CompanySectionService.GetCompanySections(Convert.ToInt32(row("CompanyId")))
            Assert.False(sections.IsViewEnabled("Refining", "Refining"))
            ' Sales stays enabled at company level even though the user's menu JSON turns Sales
            ' off. Company sections and user menu permissions are read separately, and the user's
            ' flag appears in MenuPermissions below.
            Assert.True(sections.IsViewEnabled("Sales", "IssueSales"))
            Assert.False(Convert.ToBoolean(row("CanAccessPurchase")))
            Assert.True(Convert.ToBoolean(row("CanAccessIssueSales")))
            Assert.False(CompanySectionPermissions.ParseMenuPermissions(row("MenuPermissions").ToString())("Sales"))
            Assert.Equal("{""Sales"":false}", CompanySectionService.GetUserMenuPermissions(userId, name))
        Finally
            CompanySectionService.SaveCompanySections(saved)
        End Try
    End Sub

    <Fact>
    Public Sub MyProfile_ChangePassword_ThenSignInWithTheNewOne()
        Dim pc = NewPc()
        SaveNode(pc.NodeId, pc.Id, TestPcName, 1, _companyId.ToString())
        Dim name = NewUserName()
        Dim userId = SaveUser(0, name, "Ring#2024", 1, _companyId.ToString())

        ' UserProfileWindow: the current password is checked against SELECT_USERS' hash and salt;
        ' the stored form still decrypts.
        Dim users = UsersById()
        ' The stored hash must equal SHA-256 of the password with the row's own salt. My profile
        ' relies on this to verify the current password.
        Assert.Equal(users(userId)("PasswordHash").ToString(),
                     GarsaVia.PasswordSecurityService.ComputeSha256("Ring#2024", users(userId)("PasswordSalt").ToString()))
        ' The same row also carries a reversible encrypted copy of the password.
        Assert.Equal("Ring#2024", GarsaVia.PasswordSecurityService.DecryptPassword(users(userId)("Password").ToString()))
        ' The existing row named Super was not written by this test and must decrypt too, so older
        ' rows and fresh saves share the key.
        Assert.Equal("Super@123", GarsaVia.PasswordSecurityService.DecryptPassword(
            users.Values.First(Function(r) r("UserName").ToString() = "Super")("Password").ToString()))
        ' This updates the same user. A new salt and hash are stored, and passing
        ' AssignedCompanyIds back unchanged keeps the company link that UserCompanies checks
        ' below.
        SaveUser(userId, name, "Bangle#2025", 1, users(userId)("AssignedCompanyIds").ToString())

        Assert.Equal("INVALID_PASSWORD", SignIn(name, "Ring#2024", pc.Id, pc.Key))
        Assert.Equal("SUCCESS", SignIn(name, "Bangle#2025", pc.Id, pc.Key))
        Assert.Equal(1, UserCompanies(userId, pc.Id, "Bangle#2025").Rows.Count)
    End Sub

    <Fact>
    Public Sub StoredPassword_EncryptedWithTheInstallationsSecret()
        Dim stored As String
        ' The variable must be set before EncryptPassword for the installation secret to be used.
        ' The Finally clears it so later code falls back to the built-in secret.
        Environment.SetEnvironmentVariable("ERP_MASTER_SECRET", "Branch-7f3c")
        Try
            ' stored is declared outside the Try so it can be decrypted again after the variable
            ' has been cleared.
            stored = GarsaVia.PasswordSecurityService.EncryptPassword("Ring#2024")
            Assert.Equal("Ring#2024", GarsaVia.PasswordSecurityService.DecryptPassword(stored))
        Finally
            Environment.SetEnvironmentVariable("ERP_MASTER_SECRET", Nothing)
        End Try
        ' The built-in secret does not open it.
        Assert.NotEqual("Ring#2024", GarsaVia.PasswordSecurityService.DecryptPassword(stored))
    End Sub

    ' ---- the calls LoginWindow, Company Management, User Management and My profile make ----

    Private Shared Function SignIn(userName As String, password As String, deviceId As String, keyHash As String) As String
        ' Only AuthStatus is returned, for tests that just compare the status code.
        Return Authenticate(userName, password, deviceId, keyHash)("AuthStatus").ToString()
    End Function

    ''' <summary>
    ''' Returns the first result row of the procedure, which carries AuthStatus and UserId.
    ''' </summary>
    Private Shared Function Authenticate(userName As String, password As String, deviceId As String, keyHash As String) As DataRow
        Return CallCommon("sp_Ctrl_Authenticate", New Dictionary(Of String, Object) From {
            {"p_UserName", userName}, {"p_Password", password}, {"p_DeviceId", deviceId}, {"p_DeviceKeyHash", keyHash}}).Rows(0)
    End Function

    ''' <summary>
    ''' Returns the whole table: one row per company the user may open, and no rows when the
    ''' password does not match.
    ''' </summary>
    Private Shared Function UserCompanies(userId As Integer, deviceId As String, password As String) As DataTable
        Return CallCommon("sp_Ctrl_GetUserCompanies", New Dictionary(Of String, Object) From {
            {"p_UserId", userId}, {"p_DeviceId", deviceId}, {"p_Password", password}})
    End Function

    Private Function SaveUser(userId As Integer, userName As String, password As String, isActive As Integer,
                              companyIds As String, Optional canPurchase As Integer = 1) As Integer
        ' A fresh salt on every save means saving the same password again stores a different hash.
        Dim salt = GarsaVia.PasswordSecurityService.GenerateRandomSalt()
        Dim row = CallCommon("sp_Ctrl_ManageUsers", UserParams("SAVE_USER", userId, userName, isActive, companyIds, canPurchase,
                                                               GarsaVia.PasswordSecurityService.EncryptPassword(password),
                                                               GarsaVia.PasswordSecurityService.ComputeSha256(password, salt), salt)).Rows(0)
        ' The new id is recorded before the status assertion, so Dispose still deletes the user if
        ' that assertion fails.
        If userId = 0 Then _users.Add(Convert.ToInt32(row("UserId")))
        Assert.Equal("SUCCESS", row("Status").ToString())
        Return Convert.ToInt32(row("UserId"))
    End Function

    Private Shared Function UsersById() As Dictionary(Of Integer, DataRow)
        ' SELECT_USERS ignores the placeholder values. ToDictionary throws if two rows share a
        ' UserId.
        Return CallCommon("sp_Ctrl_ManageUsers", UserParams("SELECT_USERS", 0, "", 1, "", 1, "", "", "")).
            Rows.Cast(Of DataRow)().ToDictionary(Function(r) Convert.ToInt32(r("UserId")))
    End Function

    ''' <summary>
    ''' Every permission flag is fixed at 1 and the role at USER. Only purchase access varies,
    ''' through canPurchase.
    ''' </summary>
    Private Shared Function UserParams(opMode As String, userId As Integer, userName As String, isActive As Integer, companyIds As String,
                                       canPurchase As Integer, password As String, hash As String, salt As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"p_OpMode", opMode}, {"p_UserId", userId}, {"p_UserName", userName}, {"p_Password", password}, {"p_UserRole", "USER"},
            {"p_IsActive", isActive}, {"p_CompanyIds", companyIds}, {"p_CanRetail", 1}, {"p_CanPurchase", canPurchase}, {"p_CanSales", 1},
            {"p_CanBarcode", 1}, {"p_CanNote", 1}, {"p_CanEInvoice", 1}, {"p_CanReports", 1}, {"p_CanAccounts", 1}, {"p_CanRefining", 1},
            {"p_CanSettings", 1}, {"p_CanUserMgmt", 1}, {"p_CanGeneralSettings", 1}, {"p_PasswordHash", hash}, {"p_PasswordSalt", salt}}
    End Function

    ''' <summary>This PC as the login window registers it, activated for the company alone.</summary>
    Private Function ActivateThisPc() As String
        Dim deviceId = DeviceIdentityService.GetDeviceId()
        ' The prior row is looked up before EnsureDeviceRegistered, which may create one, so
        ' Dispose can tell a new registration from an existing one.
        _thisPcBefore = Nodes().FirstOrDefault(Function(r) r("DeviceID").ToString() = deviceId)
        _thisPcNodeId = Convert.ToInt32(DeviceIdentityService.EnsureDeviceRegistered(False)("NodeID"))
        ' Saving with this company's id alone replaces whatever assignment the machine had.
        ' Dispose writes the earlier DeviceName, IsActive and AssignedCompanyIds back.
        Assert.Equal("SUCCESS", SaveNode(_thisPcNodeId, deviceId, DeviceIdentityService.GetDeviceName(), 1, _companyId.ToString()))
        Return deviceId
    End Function

    ''' <summary>A PC of the test's own, registered as EnsureDeviceRegistered registers one.</summary>
    Private Function NewPc() As (Id As String, Key As String, NodeId As Integer)
        Dim pc = RegisterPc(TestPcName)
        ' The node is recorded straight away, so Dispose deletes it even if the test fails later.
        _nodes.Add(pc.NodeId)
        Return pc
    End Function

    Private Shared Function NewKey() As String
        ' Two GUIDs in "N" form make 64 hex characters: the length of a hex SHA-256 value, but
        ' random, so it matches no registered PC's key.
        Return Guid.NewGuid().ToString("N") & Guid.NewGuid().ToString("N")
    End Function

    Private Shared Function NewUserName() As String
        ' "login_" plus 12 hex characters gives an 18-character name that is new on every call, so
        ' tests and repeated runs never collide.
        Return "login_" & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ''' <summary>
    ''' Returns only the Status of the first row of the first table, such as SUCCESS or FAILED.
    ''' </summary>
    Private Shared Function SaveNode(nodeId As Integer, deviceId As String, deviceName As String, isActive As Integer, companyIds As String) As String
        Return DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {
            {"OpMode", "SAVE_NODE"}, {"NodeId", nodeId}, {"DeviceId", deviceId}, {"DeviceName", deviceName},
            {"IsActive", isActive}, {"CompanyIds", companyIds}}).Tables(0).Rows(0)("Status").ToString()
    End Function

    Private Shared Function Nodes() As IEnumerable(Of DataRow)
        Return DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {{"OpMode", "GET_NODES"}}).Tables(0).Rows.Cast(Of DataRow)()
    End Function

    ''' <summary>
    ''' The licence is re-read on each call, so ActiveNodesCount reflects PCs activated earlier in
    ''' the same test.
    ''' </summary>
    Private Function Licence() As DataRow
        Return DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {{"OpMode", "GET_COMPANY_LICENCES"}}).
            Tables(0).Rows.Cast(Of DataRow)().First(Function(r) r("CompanyCode").ToString() = "ERP_TEST_LOGIN")
    End Function

    Private Sub SetMaxNodes(maxNodes As Integer)
        DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {
            {"OpMode", "UPDATE_COMPANY_MAX_NODES"}, {"CompanyId", _companyId}, {"MaxNodes", maxNodes}})
    End Sub

    Private Sub DeleteNodes()
        For Each nodeId In _nodes
            DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {{"OpMode", "DELETE_NODE"}, {"NodeId", nodeId}})
        Next
        _nodes.Clear()
    End Sub

    ''' <summary>
    ''' The order is: the test's PCs, then this machine's node, then users.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DeleteNodes()
        ' The machine was registered by this test, so its node is pushed onto the list and deleted
        ' like the test's own PCs.
        If _thisPcNodeId > 0 AndAlso _thisPcBefore Is Nothing Then
            _nodes.Add(_thisPcNodeId)
            DeleteNodes()
        ElseIf _thisPcBefore IsNot Nothing Then
            SaveNode(_thisPcNodeId, _thisPcBefore("DeviceID").ToString(), _thisPcBefore("DeviceName").ToString(),
                     Convert.ToInt32(_thisPcBefore("IsActive")), _thisPcBefore("AssignedCompanyIds").ToString())
        End If
        ' Only users this instance created are deleted.
        For Each userId In _users
            CallCommon("sp_Ctrl_ManageUsers", UserParams("DELETE_USER", userId, "", 1, "", 1, "", "", ""))
        Next
    End Sub
End Class
