Imports System.Collections.Concurrent
Imports System.IO.Ports
Imports JewelleryErp
Imports MySql.Data.MySqlClient

''' <summary>
''' General Settings window: the users list (sp_settings_general, with the payloads
''' GeneralSettingsViewModel's LoadUsers / SaveUser / DeleteUser send; the view model's constructor
''' reads the company name from the WPF application, so the calls are made as it makes them), and the
''' weighing scale page's live reading, taken from the scale stand-in in stubs/ through
''' WeighingScaleService as ScaleSettingsViewModel drives it.
''' </summary>
<Collection("Database")>
Public Class GeneralSettingsTests

    Private Const Company As String = "erp_test_general"

    Public Sub New()
        DatabaseFixture.Prepare(Company)
        Common("DELETE FROM users WHERE UserName LIKE 'gs\_%'")
    End Sub

    <Fact>
    Public Sub UsersList_SavedListedEditedDeleted()
        Assert.Equal("SUCCESS", SaveUser(0, "gs_cashier", "Cash@2024", "CASHIER", True)("Status").ToString())
        Dim row = Listed("gs_cashier")
        Assert.Equal(("Cash@2024", "CASHIER", True), (row("Password").ToString(), row("UserRole").ToString(), Convert.ToBoolean(row("IsActive"))))
        Dim id = Convert.ToInt32(row("UserId"))
        Assert.True(SignInCheckPasses(id, "Cash@2024"))
        Assert.Equal(Company, Common($"SELECT c.DatabaseName FROM user_companies uc JOIN companies c USING (CompanyId) WHERE uc.UserId = {id}"))

        ' Sent back with the password as listed: role and state change, the password stays.
        Assert.Equal("SUCCESS", SaveUser(id, "gs_cashier", row("Password").ToString(), "MANAGER", False)("Status").ToString())
        row = Listed("gs_cashier")
        Assert.Equal(("MANAGER", False), (row("UserRole").ToString(), Convert.ToBoolean(row("IsActive"))))
        Assert.True(SignInCheckPasses(id, "Cash@2024"))

        SaveUser(id, "gs_cashier", "Gold@2025", "MANAGER", True)
        Assert.True(SignInCheckPasses(id, "Gold@2025"))
        Assert.False(SignInCheckPasses(id, "Cash@2024"))

        Assert.Equal("SUCCESS", Users("DELETE_USER", {"UserId", id}).Rows(0)("Status").ToString())
        Assert.Null(Listed("gs_cashier"))
    End Sub

    <Fact>
    Public Sub UsersList_RefusesDuplicateNameAndDeletingSuper()
        Dim first = Convert.ToInt32(SaveUser(0, "gs_one", "One@2024", "USER", True)("UserId"))
        Dim second = Convert.ToInt32(SaveUser(0, "gs_two", "Two@2024", "USER", True)("UserId"))

        Dim renamed = SaveUser(second, "gs_one", "Two@2024", "USER", True)
        Assert.Equal(("ERROR", "Username 'gs_one' already exists."), (renamed("Status").ToString(), renamed("Message").ToString()))
        Assert.Equal("ERROR", SaveUser(0, "gs_one", "x", "USER", True)("Status").ToString())

        Dim super = Convert.ToInt32(Listed("Super")("UserId"))
        Assert.Equal("ERROR", Users("DELETE_USER", {"UserId", super}).Rows(0)("Status").ToString())
        Assert.NotNull(Listed("Super"))
        Assert.NotNull(Listed("gs_two"))
        Assert.Equal(first, Convert.ToInt32(Listed("gs_one")("UserId")))
    End Sub

    <Fact>
    Public Sub Scale_ReadingTakenFromTheStandIn()
        Using scale As New StandIn("WeighingScale", "--weight", "12.345")
            Dim readings As New BlockingCollection(Of (Weight As Decimal, Stable As Boolean))
            Using service As New WeighingScaleService()
                AddHandler service.WeightChanged, Sub(w, s) readings.Add((w, s))
                ' ScaleSettingsViewModel.StartTesting: the page's values, then Start.
                service.ComPort = scale.Ready.Substring("Scale on ".Length).Trim()
                service.BaudRate = 9600
                service.DataBits = 8
                service.ParityValue = Parity.None
                service.StopBitsValue = StopBits.One
                service.ScaleName = "Counter scale"
                service.Start()
                Assert.True(service.IsConnected)

                Assert.Equal(12.345D, NextStable(readings))

                ' A new weight on the pan reads unstable first, then settles.
                scale.Put("7.25")
                Dim first = NextReading(readings, Function(r) r.Weight = 7.25D)
                Assert.False(first.Stable)
                Assert.Equal(7.25D, NextStable(readings))

                service.Stop()
                Assert.False(service.IsConnected)
            End Using
        End Using
    End Sub

    ' ---------------------------------------------------------------------------------------------

    ''' <summary>sp_settings_general as GeneralSettingsViewModel calls it: Target USER, OpMode, the values.</summary>
    Private Shared Function Users(opMode As String, ParamArray values As Object()) As DataTable
        Dim p As New Dictionary(Of String, Object) From {{"Target", "USER"}, {"OpMode", opMode}}
        For i As Integer = 0 To values.Length - 1 Step 2
            p(values(i).ToString()) = values(i + 1)
        Next
        Return GarsaVia.DBHelper.ExecuteProcedure("sp_settings_general", p, Nothing, Nothing)
    End Function

    ''' <summary>SaveUser's payload; the Status / Message / UserId row answered.</summary>
    Private Shared Function SaveUser(id As Integer, name As String, password As String, role As String, active As Boolean) As DataRow
        Return Users("SAVE_USER", "UserId", id, "UserName", name, "Password", password, "UserRole", role, "IsActive", If(active, 1, 0)).Rows(0)
    End Function

    ''' <summary>The user's row of LoadUsers' list, or Nothing.</summary>
    Private Shared Function Listed(name As String) As DataRow
        Return Users("SELECT_USERS").AsEnumerable().FirstOrDefault(Function(r) r("UserName").ToString() = name)
    End Function

    ''' <summary>The sign-in's password check: PasswordHash is the SHA-256 of the password and the salt.</summary>
    Private Shared Function SignInCheckPasses(userId As Integer, password As String) As Boolean
        Dim salt = Common($"SELECT PasswordSalt FROM users WHERE UserId = {userId}")
        Return Common($"SELECT PasswordHash FROM users WHERE UserId = {userId}") = GarsaVia.PasswordSecurityService.ComputeSha256(password, salt)
    End Function

    Private Shared Function Common(sql As String) As String
        Using cn = GarsaVia.DBHelper.CreateConnection("common")
            Using cmd As New MySqlCommand(sql, cn)
                Return Convert.ToString(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>The next reading that matches, within a bounded wait for each.</summary>
    Private Shared Function NextReading(readings As BlockingCollection(Of (Weight As Decimal, Stable As Boolean)),
                                        match As Func(Of (Weight As Decimal, Stable As Boolean), Boolean)) As (Weight As Decimal, Stable As Boolean)
        For i As Integer = 1 To 100
            Dim r As (Weight As Decimal, Stable As Boolean)
            If Not readings.TryTake(r, TimeSpan.FromSeconds(5)) Then Exit For
            If match(r) Then Return r
        Next
        Throw New TimeoutException("The scale sent no such reading.")
    End Function

    Private Shared Function NextStable(readings As BlockingCollection(Of (Weight As Decimal, Stable As Boolean))) As Decimal
        Return NextReading(readings, Function(r) r.Stable).Weight
    End Function

End Class
