' Reads and writes company section flags and per-user menu permission JSON through the one stored
' procedure sp_Ctrl_ManageCompanySections in the common database, picking the operation with an
' op-mode string. Each database method opens its own connection from GetCommonConnectionString,
' sends the same full parameter set through AddProcParameters, and maps company rows with
' MapReaderToPermissions. GetCompanySections writes a row back when none is found, so reads can
' cause writes. ApplySessionViewPermissions combines the company flags, the user row's flags and
' the user's menu JSON into Boolean entries in the WPF application resources. It fills a per-view
' table first and then derives the parent-section entries from that table, so the per-view pass
' must run first.
Imports System.Windows
Imports MySql.Data.MySqlClient
Imports GarsaVia

''' <summary>
''' Purpose: This service manages reading/writing company section permissions from the common database via stored procedure.
''' Scope: Stored procedure: common.sp_Ctrl_ManageCompanySections handles all DB operations.
''' </summary>
Public Class CompanySectionService

    ''' <summary>
    ''' The host, port and credentials come from DBHelper, and the database is fixed to common. The
    ''' extra options are appended as raw text after the builder's output, so they are not checked
    ''' by the builder.
    ''' </summary>
    Private Shared Function GetCommonConnectionString() As String
        Dim builder As New MySqlConnectionStringBuilder()
        builder("Server") = DBHelper.Server
        builder("Port") = DBHelper.Port
        builder("Database") = "common"
        builder("User Id") = DBHelper.UserId
        builder("Password") = DBHelper.Password
        Return builder.ConnectionString & ";Convert Zero Datetime=True;AllowUserVariables=True;Connection Timeout=15;"
    End Function

    ''' <summary>Add all stored-procedure parameters to the command.</summary>
    Private Shared Sub AddProcParameters(cmd As MySqlCommand, opMode As String,
                                          Optional companyId As Integer = 0,
                                          Optional perms As CompanySectionPermissions = Nothing,
                                          Optional userId As Integer = 0,
                                          Optional userName As String = "",
                                          Optional menuPerms As String = Nothing)
        ' Every op mode receives the same fixed set of parameters. Modes that don't use a value
        ' still send a default for it: company id 0, each flag 1, NULL menu JSON, user id 0 and an
        ' empty user name.
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("p_OpMode", opMode)
        ' A supplied perms object takes precedence over the companyId argument. Without perms,
        ' companyId is used, and it defaults to 0.
        cmd.Parameters.AddWithValue("p_CompanyId", If(perms IsNot Nothing, perms.CompanyId, companyId))
        ' Each flag is sent as 1 or 0. With no perms object all twelve flags go as 1, so a GET_ALL
        ' or GET_USER_PERMS call sends twelve 1s.
        cmd.Parameters.AddWithValue("p_CanRetail", If(If(perms IsNot Nothing, perms.CanAccessRetail, True), 1, 0))
        cmd.Parameters.AddWithValue("p_CanPurchase", If(If(perms IsNot Nothing, perms.CanAccessPurchase, True), 1, 0))
        cmd.Parameters.AddWithValue("p_CanSales", If(If(perms IsNot Nothing, perms.CanAccessIssueSales, True), 1, 0))
        cmd.Parameters.AddWithValue("p_CanBarcode", If(If(perms IsNot Nothing, perms.CanAccessBarcoding, True), 1, 0))
        cmd.Parameters.AddWithValue("p_CanNote", If(If(perms IsNot Nothing, perms.CanAccessCreditDebitNote, True), 1, 0))
        cmd.Parameters.AddWithValue("p_CanEInvoice", If(If(perms IsNot Nothing, perms.CanAccessEInvoiceEWaybill, True), 1, 0))
        cmd.Parameters.AddWithValue("p_CanReports", If(If(perms IsNot Nothing, perms.CanAccessReports, True), 1, 0))
        cmd.Parameters.AddWithValue("p_CanAccounts", If(If(perms IsNot Nothing, perms.CanAccessAccounts, True), 1, 0))
        cmd.Parameters.AddWithValue("p_CanRefining", If(If(perms IsNot Nothing, perms.CanAccessRefining, True), 1, 0))
        cmd.Parameters.AddWithValue("p_CanSettings", If(If(perms IsNot Nothing, perms.CanAccessSettings, True), 1, 0))
        cmd.Parameters.AddWithValue("p_CanUserMgmt", If(If(perms IsNot Nothing, perms.CanAccessUserManagement, True), 1, 0))
        cmd.Parameters.AddWithValue("p_CanGeneralSettings", If(If(perms IsNot Nothing, perms.CanAccessGeneralSettings, True), 1, 0))
        ' The menu JSON is chosen in this order: perms.MenuPermissionsJson, then the menuPerms
        ' argument, then DBNull. An empty string counts as absent, so "" reaches the procedure as
        ' NULL.
        Dim menuPermsValue As Object = DBNull.Value
        If perms IsNot Nothing AndAlso Not String.IsNullOrEmpty(perms.MenuPermissionsJson) Then
            menuPermsValue = perms.MenuPermissionsJson
        ElseIf Not String.IsNullOrEmpty(menuPerms) Then
            menuPermsValue = menuPerms
        End If
        cmd.Parameters.AddWithValue("p_MenuPermissions", menuPermsValue)
        cmd.Parameters.AddWithValue("p_UserId", userId)
        ' A Nothing user name is sent as an empty string, not NULL.
        cmd.Parameters.AddWithValue("p_UserName", If(userName, ""))
    End Sub

    ''' <summary>
    ''' Convert.ToBoolean turns numeric column values into Booleans, so 0 becomes False and any
    ''' non-zero value becomes True. A NULL flag column or a missing flag column throws here, and
    ''' the calling method's Catch then handles it.
    ''' </summary>
    Private Shared Function MapReaderToPermissions(reader As MySqlDataReader) As CompanySectionPermissions
        Dim p As New CompanySectionPermissions With {
            .CompanyId = Convert.ToInt32(reader("CompanyId")),
            .CanAccessRetail = Convert.ToBoolean(reader("CanAccessRetail")),
            .CanAccessPurchase = Convert.ToBoolean(reader("CanAccessPurchase")),
            .CanAccessIssueSales = Convert.ToBoolean(reader("CanAccessIssueSales")),
            .CanAccessBarcoding = Convert.ToBoolean(reader("CanAccessBarcoding")),
            .CanAccessCreditDebitNote = Convert.ToBoolean(reader("CanAccessCreditDebitNote")),
            .CanAccessEInvoiceEWaybill = Convert.ToBoolean(reader("CanAccessEInvoiceEWaybill")),
            .CanAccessReports = Convert.ToBoolean(reader("CanAccessReports")),
            .CanAccessAccounts = Convert.ToBoolean(reader("CanAccessAccounts")),
            .CanAccessRefining = Convert.ToBoolean(reader("CanAccessRefining")),
            .CanAccessSettings = Convert.ToBoolean(reader("CanAccessSettings")),
            .CanAccessUserManagement = Convert.ToBoolean(reader("CanAccessUserManagement")),
            .CanAccessGeneralSettings = Convert.ToBoolean(reader("CanAccessGeneralSettings"))
        }
        ' Hydrate MenuPermissionsJson from the dedicated column (new format).
        Try
            ' This read sits inside its own Try, so a result set without a MenuPermissions column
            ' still gives the flag values. In that case MenuPermissionsJson keeps whatever value
            ' the object had when it was created.
            If Not IsDBNull(reader("MenuPermissions")) Then
                p.MenuPermissionsJson = Convert.ToString(reader("MenuPermissions"))
            End If
        Catch
            ' Column may not exist in older schema — silently skip.
        End Try
        Return p
    End Function

    ''' <summary>
    ''' Schema setup is handled by the database scripts; nothing to do here.
    ''' </summary>
    Public Shared Sub EnsureSchema()
    End Sub

    ''' <summary>
    ''' Reads a company's section permission flags.
    ''' If no row exists, a default all-true entry is saved and returned.
    ''' </summary>
    Public Shared Function GetCompanySections(companyId As Integer) As CompanySectionPermissions
        ' This object carries only the company id. It is what the caller gets back for an invalid
        ' id, a missing row or any failure.
        Dim perms As New CompanySectionPermissions With {.CompanyId = companyId}
        ' An id of zero or less never touches the database.
        If companyId <= 0 Then Return perms
        Try
            Using conn As New MySqlConnection(GetCommonConnectionString())
                conn.Open()
                Using cmd As New MySqlCommand("sp_Ctrl_ManageCompanySections", conn)
                    AddProcParameters(cmd, "GET_BY_ID", companyId)
                    Using reader As MySqlDataReader = cmd.ExecuteReader()
                        If reader.Read() Then
                            perms = MapReaderToPermissions(reader)
                        Else
                            ' SaveCompanySections runs on its own connection. Its Boolean result
                            ' is ignored here, so a failed save still returns the default object.
                            reader.Close()
                            ' Save defaults so they exist for future queries
                            SaveCompanySections(perms)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' silently fallback to defaults
        End Try
        ' Exceptions are swallowed above, so the caller cannot tell a missing row apart from a
        ' connection or mapping failure; both give the default object.
        Return perms
    End Function

    ''' <summary>
    ''' Upserts the section permissions for a company.
    ''' </summary>
    Public Shared Function SaveCompanySections(perms As CompanySectionPermissions) As Boolean
        ' A Nothing object or a company id of zero or less returns False without opening a
        ' connection.
        If perms Is Nothing OrElse perms.CompanyId <= 0 Then Return False
        Try
            Using conn As New MySqlConnection(GetCommonConnectionString())
                conn.Open()
                Using cmd As New MySqlCommand("sp_Ctrl_ManageCompanySections", conn)
                    ' With perms passed by name, the company id, all flags and the menu JSON come
                    ' from perms. The user id is sent as 0 and the user name as an empty string.
                    AddProcParameters(cmd, "SAVE_COMPANY_SECTIONS", perms:=perms)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' True means only that the procedure ran without raising an exception; any exception
            ' becomes False below.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetches section permissions for all companies. Key = CompanyId.
    ''' </summary>
    Public Shared Function GetAllCompanySections() As Dictionary(Of Integer, CompanySectionPermissions)
        ' Stays empty if the connection or the query fails.
        Dim result As New Dictionary(Of Integer, CompanySectionPermissions)()
        Try
            Using conn As New MySqlConnection(GetCommonConnectionString())
                conn.Open()
                Using cmd As New MySqlCommand("sp_Ctrl_ManageCompanySections", conn)
                    AddProcParameters(cmd, "GET_ALL")
                    Using reader As MySqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            Dim perms = MapReaderToPermissions(reader)
                            ' If two rows share a CompanyId, the later row replaces the earlier
                            ' one. If a row fails to map, the loop stops, and the rows already
                            ' collected are still returned.
                            result(perms.CompanyId) = perms
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' silently return empty dictionary
        End Try
        Return result
    End Function

    ' ── Per-User Menu Permissions ─────────────────────────────────────────────

    ''' <summary>
    ''' Schema setup is handled by the database scripts; nothing to do here.
    ''' </summary>
    Public Shared Sub EnsureUserMenuPermissionsSchema()
    End Sub

    ''' <summary>Returns the raw JSON string of view-section keys granted to a user for the current company.</summary>
    Public Shared Function GetUserMenuPermissions(userId As Integer, Optional userName As String = "") As String
        ' The request is told apart only by userId and userName; the company id goes as 0 and
        ' every flag as 1. Only the first row's MenuPermissions value is used.
        Try
            Using conn As New MySqlConnection(GetCommonConnectionString())
                conn.Open()
                Using cmd As New MySqlCommand("sp_Ctrl_ManageCompanySections", conn)
                    AddProcParameters(cmd, "GET_USER_PERMS", userId:=userId, userName:=userName)
                    Using reader As MySqlDataReader = cmd.ExecuteReader()
                        If reader.Read() AndAlso Not IsDBNull(reader("MenuPermissions")) Then
                            Return Convert.ToString(reader("MenuPermissions"))
                        End If
                    End Using
                End Using
            End Using
        Catch
        End Try
        ' An empty string stands for no row, a NULL column or any error alike.
        Return String.Empty
    End Function

    ''' <summary>Fetches menu permissions for ALL users of the current company. Key = UserId.</summary>
    Public Shared Function GetAllUserMenuPermissions() As Dictionary(Of Integer, String)
        ' Maps each user id to its raw JSON text.
        Dim result As New Dictionary(Of Integer, String)
        Try
            Using conn As New MySqlConnection(GetCommonConnectionString())
                conn.Open()
                Using cmd As New MySqlCommand("sp_Ctrl_ManageCompanySections", conn)
                    AddProcParameters(cmd, "GET_ALL_USER_PERMS")
                    Using reader As MySqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            ' Rows with a NULL UserId are skipped, and a NULL MenuPermissions
                            ' value is stored as "". A repeated user id keeps the last row. An
                            ' error part-way through returns the entries read so far.
                            If Not IsDBNull(reader("UserId")) Then
                                Dim uid = Convert.ToInt32(reader("UserId"))
                                Dim json = If(IsDBNull(reader("MenuPermissions")), "", Convert.ToString(reader("MenuPermissions")))
                                result(uid) = json
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Saves (upserts) per-user menu permissions.
    ''' </summary>
    Public Shared Sub SaveUserMenuPermissions(userId As Integer, userName As String, menuPermissionsJson As String)
        Try
            Using conn As New MySqlConnection(GetCommonConnectionString())
                conn.Open()
                Using cmd As New MySqlCommand("sp_Ctrl_ManageCompanySections", conn)
                    ' Failures are passed on to the caller. An empty JSON string
                    ' reaches the procedure as DB NULL.
                    AddProcParameters(cmd, "SAVE_USER_PERMS", userId:=userId, userName:=userName, menuPerms:=menuPermissionsJson)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
            ' Throw with no argument rethrows the same exception with its original stack trace.
            Throw
        End Try
    End Sub

    ''' <summary>Safely reads a Boolean from a DataRow; returns <paramref name="defaultValue"/>
    ''' when the column is absent or DB-NULL.</summary>
    Private Shared Function GetRowBoolSafe(row As DataRow, colName As String, defaultValue As Boolean) As Boolean
        ' Returns the default when the row is Nothing, has no table, lacks the column or holds
        ' DBNull. It also returns the default when the conversion fails: a text value such as
        ' "yes" makes Convert.ToBoolean throw, and the empty Catch drops through to the default.
        If row IsNot Nothing AndAlso row.Table IsNot Nothing AndAlso
           row.Table.Columns.Contains(colName) AndAlso Not IsDBNull(row(colName)) Then
            Try : Return Convert.ToBoolean(row(colName)) : Catch : End Try
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Sets Application.Current.Resources values based on the current user's
    ''' section flags and user-level menu permissions (MenuPermissions JSON),
    ''' gated by the company-level section toggles (CompanySectionPermissions).
    ''' SuperAdmins bypass the user-level restrictions entirely.  CompanyAdmins
    ''' always get the settings sections.
    ''' </summary>
    Public Shared Sub ApplySessionViewPermissions(uRow As DataRow,
                                                   compSections As CompanySectionPermissions,
                                                   isSuper As Boolean,
                                                   isCompAdmin As Boolean,
                                                   Optional userMenuPermsOverride As String = Nothing)
        ' With no WPF Application object there are no resources to write, so the method does
        ' nothing.
        If Application.Current Is Nothing Then Exit Sub

        ' ── 1. Section flags from the user row ──
        If compSections Is Nothing Then compSections = New CompanySectionPermissions()
        ' isSuper short-circuits the row lookup. A missing column or a Nothing uRow defaults to
        ' True, so a user row without flag columns passes every section at this step.
        Dim canRetail       As Boolean = isSuper OrElse GetRowBoolSafe(uRow, "CanAccessRetail",           True)
        Dim canPurch        As Boolean = isSuper OrElse GetRowBoolSafe(uRow, "CanAccessPurchase",         True)
        Dim canSales        As Boolean = isSuper OrElse GetRowBoolSafe(uRow, "CanAccessIssueSales",       True)
        Dim canBarcode      As Boolean = isSuper OrElse GetRowBoolSafe(uRow, "CanAccessBarcoding",        True)
        Dim canNote         As Boolean = isSuper OrElse GetRowBoolSafe(uRow, "CanAccessCreditDebitNote",  True)
        Dim canEInvoice     As Boolean = isSuper OrElse GetRowBoolSafe(uRow, "CanAccessEInvoiceEWaybill", True)
        Dim canReports      As Boolean = isSuper OrElse GetRowBoolSafe(uRow, "CanAccessReports",          True)
        Dim canAccounts     As Boolean = isSuper OrElse GetRowBoolSafe(uRow, "CanAccessAccounts",         True)
        Dim canRefining     As Boolean = isSuper OrElse GetRowBoolSafe(uRow, "CanAccessRefining",         True)
        ' Company admins get Settings and GeneralSettings whatever the row says.
        Dim canSettings     As Boolean = isSuper OrElse isCompAdmin OrElse GetRowBoolSafe(uRow, "CanAccessSettings",    True)
        Dim canGenSettings  As Boolean = isSuper OrElse isCompAdmin OrElse GetRowBoolSafe(uRow, "CanAccessGeneralSettings", True)

        ' ── 2. User-level menu permissions (MenuPermissions JSON / DB column) ─
        Dim userMenuPermsJson As String = userMenuPermsOverride
        ' The JSON source is chosen in order: a non-blank override, then the row's MenuPermissions
        ' column, then a database lookup by the row's UserId or UserName.
        If String.IsNullOrWhiteSpace(userMenuPermsJson) AndAlso uRow IsNot Nothing Then
            If uRow.Table.Columns.Contains("MenuPermissions") AndAlso Not IsDBNull(uRow("MenuPermissions")) Then
                userMenuPermsJson = Convert.ToString(uRow("MenuPermissions"))
            Else
                Dim uid = If(uRow.Table.Columns.Contains("UserId") AndAlso Not IsDBNull(uRow("UserId")), Convert.ToInt32(uRow("UserId")), 0)
                Dim un  = If(uRow.Table.Columns.Contains("UserName") AndAlso Not IsDBNull(uRow("UserName")), Convert.ToString(uRow("UserName")), "")
                ' The lookup runs only with a positive id or a non-blank name. Otherwise
                ' userMenuPermsJson keeps the override's value, which is Nothing or blank.
                If uid > 0 OrElse Not String.IsNullOrWhiteSpace(un) Then
                    userMenuPermsJson = GetUserMenuPermissions(uid, un)
                End If
            End If
        End If
        ' The result is checked for Nothing before use below.
        Dim userViewPerms As Dictionary(Of String, Boolean) = CompanySectionPermissions.ParseMenuPermissions(userMenuPermsJson)

        ' ── 3. Write per-view resources (AND of company + user levels) ────────
        Dim catalog As List(Of CompanySectionItem) = CompanySectionPermissions.GetDefaultSectionCatalog()
        ' Keys are compared ignoring case, so catalog keys that differ only by case share one
        ' result, and the last one written wins.
        Dim viewResults As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        For Each entry As CompanySectionItem In catalog
            ' Company-level gate
            If Not compSections.IsViewEnabled(entry.Key, entry.ParentSectionKey) Then
                ' The company gate comes first, so a view the company has disabled stays False
                ' even for a SuperAdmin.
                viewResults(entry.Key) = False
                Application.Current.Resources("CanAccessView_" & entry.Key) = False
                Continue For
            End If

            ' SuperAdmins get everything — no user-level restrictions apply.
            If isSuper Then
                viewResults(entry.Key) = True
                Application.Current.Resources("CanAccessView_" & entry.Key) = True
                Continue For
            End If

            ' User-level gate from the section flags and MenuPermissions
            Dim companyVisible = True
            ' A parent key not listed here leaves companyVisible True. Manufacturing has no user
            ' flag and is always True at this step.
            Select Case entry.ParentSectionKey
                Case "RetailRate"         : companyVisible = canRetail
                Case "Purchase"           : companyVisible = canPurch
                Case "IssueSales"         : companyVisible = canSales
                Case "Barcoding"          : companyVisible = canBarcode
                Case "CreditDebitNote"    : companyVisible = canNote
                Case "EInvoiceEWaybill"   : companyVisible = canEInvoice
                Case "Reports"            : companyVisible = canReports
                Case "Accounts"           : companyVisible = canAccounts
                Case "Refining"           : companyVisible = canRefining
                Case "Manufacturing"      : companyVisible = True
                Case "Settings"           : companyVisible = canSettings
                Case "GeneralSettings"    : companyVisible = canGenSettings
            End Select
            ' Entries in the Reports & Audit category are also hidden when canReports is False,
            ' whatever their parent key. For example, an entry under the Accounts parent with
            ' canAccounts True and canReports False ends up False.
            If String.Equals(entry.Category, "Reports & Audit", StringComparison.OrdinalIgnoreCase) AndAlso Not canReports Then
                companyVisible = False
            End If

            Dim allowed As Boolean = companyVisible

            ' The user's JSON can only narrow access. A key set to False denies the view, while a
            ' key set to True keeps companyVisible as it is. With companyVisible False and the
            ' JSON saying true, the result is still False; a key missing from the JSON leaves
            ' companyVisible unchanged.
            If userViewPerms IsNot Nothing AndAlso userViewPerms.ContainsKey(entry.Key) Then
                allowed = companyVisible AndAlso userViewPerms(entry.Key)
            End If

            viewResults(entry.Key) = allowed
            Application.Current.Resources("CanAccessView_" & entry.Key) = allowed
        Next

        ' ── 4. Write parent-section resources ─
        Application.Current.Resources("CanAccessRetail") = catalog.Where(Function(i) i.ParentSectionKey = "RetailRate").Any(Function(i) viewResults(i.Key))
        Application.Current.Resources("CanAccessPurchase") = catalog.Where(Function(i) i.ParentSectionKey = "Purchase").Any(Function(i) viewResults(i.Key))
        Application.Current.Resources("CanAccessIssueSales") = catalog.Where(Function(i) i.ParentSectionKey = "IssueSales").Any(Function(i) viewResults(i.Key))
        Application.Current.Resources("CanAccessBarcoding") = catalog.Where(Function(i) i.ParentSectionKey = "Barcoding").Any(Function(i) viewResults(i.Key))
        Application.Current.Resources("CanAccessCreditDebitNote") = catalog.Where(Function(i) i.ParentSectionKey = "CreditDebitNote").Any(Function(i) viewResults(i.Key))
        Application.Current.Resources("CanAccessEInvoiceEWaybill") = catalog.Where(Function(i) i.ParentSectionKey = "EInvoiceEWaybill").Any(Function(i) viewResults(i.Key))
        Application.Current.Resources("CanAccessReports") = catalog.Where(Function(i) String.Equals(i.Category, "Reports & Audit", StringComparison.OrdinalIgnoreCase)).Any(Function(i) viewResults(i.Key))
        Application.Current.Resources("CanAccessAccounts") = catalog.Where(Function(i) String.Equals(i.Category, "Financial Accounts", StringComparison.OrdinalIgnoreCase)).Any(Function(i) viewResults(i.Key))
        Application.Current.Resources("CanAccessRefining") = catalog.Where(Function(i) i.ParentSectionKey = "Refining").Any(Function(i) viewResults(i.Key))
        Application.Current.Resources("CanAccessManufacturing") = catalog.Where(Function(i) i.ParentSectionKey = "Manufacturing").Any(Function(i) viewResults(i.Key))
        Application.Current.Resources("CanAccessSettings") = catalog.Where(Function(i) i.ParentSectionKey = "Settings").Any(Function(i) viewResults(i.Key))
        ' Copies the Settings value that was just computed, so both entries always agree.
        Application.Current.Resources("CanAccessAdvanceSettings") = Application.Current.Resources("CanAccessSettings")
        ' User management depends only on the role: True for a SuperAdmin or a CompanyAdmin,
        ' otherwise False. Neither the row's CanAccessUserManagement column nor the company flag
        ' is read here.
        Application.Current.Resources("CanAccessUserManagement") = If(isSuper, True, isCompAdmin)
        Application.Current.Resources("CanAccessGeneralSettings") = catalog.Where(Function(i) i.ParentSectionKey = "GeneralSettings").Any(Function(i) viewResults(i.Key))

    End Sub

End Class
