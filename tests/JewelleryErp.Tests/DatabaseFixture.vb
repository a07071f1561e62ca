Imports System.Diagnostics
Imports System.IO
Imports MySql.Data.MySqlClient

' The tests share one MariaDB and its `common` database: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points GarsaVia.DBHelper at the local MariaDB (ERP_DB_HOST / ERP_DB_PORT / ERP_DB_USER / ERP_DB_PASSWORD)
''' and makes a company database of the tests' own with database/install.sh, then loads the named test data.
''' </summary>
Public Class DatabaseFixture

    Public Shared ReadOnly RepoRoot As String = FindRepoRoot()
    Private Shared ReadOnly Installed As New HashSet(Of String)

    Public Shared Sub Prepare(company As String, ParamArray dataFiles As String())
        GarsaVia.DBHelper.Server = Env("ERP_DB_HOST", "127.0.0.1")
        GarsaVia.DBHelper.Port = CInt(Env("ERP_DB_PORT", "3306"))
        GarsaVia.DBHelper.UserId = Env("ERP_DB_USER", "root")
        GarsaVia.DBHelper.Password = Env("ERP_DB_PASSWORD", "")
        GarsaVia.DBHelper.CurrentCompany = company
        ' The program's cache holds one company's masters: a test of another company starts without them.
        JewelleryErp.DataCache.Clear()

        If Installed.Add(company) Then Install(company)

        Using cn = GarsaVia.DBHelper.CreateConnection(company)
            For Each f In dataFiles
                Call New MySqlScript(cn, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Data", f))).Execute()
            Next
        End Using
    End Sub

    ''' <summary>The test company is made anew on its first use in a run, so its tables have the current schema.</summary>
    Private Shared Sub Install(company As String)
        Using cn As New MySqlConnection($"Server={GarsaVia.DBHelper.Server};Port={GarsaVia.DBHelper.Port};User Id={GarsaVia.DBHelper.UserId};Password={GarsaVia.DBHelper.Password}")
            cn.Open()
            Call New MySqlCommand($"DROP DATABASE IF EXISTS `{company}`", cn).ExecuteNonQuery()
        End Using
        Dim psi As New ProcessStartInfo("bash", $"database/install.sh {company}") With {
            .WorkingDirectory = RepoRoot, .RedirectStandardError = True, .UseShellExecute = False}
        Using p = Process.Start(psi)
            Dim err = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException("install.sh failed: " & err)
        End Using
    End Sub

    Private Shared Function Env(name As String, fallback As String) As String
        Dim v = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(v), fallback, v)
    End Function

    Private Shared Function FindRepoRoot() As String
        Dim dir = New DirectoryInfo(AppContext.BaseDirectory)
        While dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(dir.FullName, "database", "install.sh"))
            dir = dir.Parent
        End While
        Return dir.FullName
    End Function
End Class
