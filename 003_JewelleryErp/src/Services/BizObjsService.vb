Imports BizObjs
Imports BizObjs.BO

Namespace Services
''' <summary>
''' Centralized service for all database operations.
''' Wraps BizObjs DbHelper and provides clean static access
''' throughout the application.
''' </summary>
Public Class BizObjsService

    ''' <summary>
    ''' One shared instance per process serves every caller of this class.
    ''' </summary>
    Private Shared ReadOnly _dbHelper As New DbHelper()
    Private Shared ReadOnly _fLormevik As New FLormevik()

    ''' <summary>Direct access to the DbHelper instance.</summary>
    Public Shared ReadOnly Property Db As DbHelper
        Get
            Return _dbHelper
        End Get
    End Property

    ''' <summary>Direct access to the Lormevik business object.</summary>
    Public Shared ReadOnly Property LormevikBO As FLormevik
        Get
            Return _fLormevik
        End Get
    End Property

    ''' <summary>
    ''' Resolves the database name to use.
    ''' Priority: 1) Explicit dbName, 2) DBHelper.CurrentCompany, 3) DBHelper.DefaultDatabase,
    ''' 4) registry setting, 5) "galrevex".
    ''' </summary>
    Private Shared Function ResolveDbName(dbName As String) As String
        ' Whitespace-only counts as absent. An explicit name is returned untrimmed and with its
        ' case kept, unlike every later source.
        If Not String.IsNullOrWhiteSpace(dbName) Then
            Return dbName
        End If
        If Not String.IsNullOrWhiteSpace(GarsaVia.DBHelper.CurrentCompany) Then
            ' Trimmed and lowercased, so a company of " Gold " resolves to "gold".
            Return GarsaVia.DBHelper.CurrentCompany.Trim().ToLower()
        End If
        If Not String.IsNullOrWhiteSpace(GarsaVia.DBHelper.DefaultDatabase) Then
            Return GarsaVia.DBHelper.DefaultDatabase.Trim().ToLower()
        End If
        ' The registry is read only when both DBHelper values are blank, and again on each such
        ' call because nothing is cached.
        Dim regDb = RegistryHelper.GetDbName()
        If Not String.IsNullOrWhiteSpace(regDb) Then
            Return regDb.Trim().ToLower()
        End If
        ' Used only when every earlier source is null, empty or whitespace.
        Return "galrevex"
    End Function

    ''' <summary>
    ''' Executes a stored procedure by name with XML parameters.
    ''' </summary>
    ''' <param name="spName">Stored procedure name.</param>
    ''' <param name="xmlParams">XML parameter string.</param>
    ''' <param name="returnTableCount">Expected number of result tables.</param>
    ''' <param name="dbName">Optional database name override.</param>
    ''' <returns>DataSet from the stored procedure execution.</returns>
    Public Shared Function ExecuteStoredProcedure(spName As String, Optional xmlParams As String = "",
                                                   Optional returnTableCount As Integer = 1,
                                                   Optional dbName As String = Nothing) As DataSet
        ' The name is resolved on every call, so a change to CurrentCompany applies to the next
        ' call without rebuilding anything.
        Return _dbHelper.SelectSP(ResolveDbName(dbName), spName, xmlParams, returnTableCount)
    End Function

    ''' <summary>
    ''' Executes a SELECT query via SelectSPsl.
    ''' </summary>
    ''' <param name="sql">Query text.</param>
    ''' <param name="returnTableCount">Expected number of result tables.</param>
    ''' <param name="dbName">Optional database name override.</param>
    ''' <returns>DataSet with query results.</returns>
    Public Shared Function ExecuteTextQuery(sql As String, Optional returnTableCount As Integer = 1,
                                             Optional dbName As String = Nothing) As DataSet
        Return _dbHelper.SelectSPsl(ResolveDbName(dbName), sql, returnTableCount)
    End Function

    ''' <summary>
    ''' Executes an INSERT/UPDATE stored procedure with XML parameters.
    ''' </summary>
    ''' <param name="spName">Stored procedure name.</param>
    ''' <param name="xmlParams">XML parameter string.</param>
    ''' <param name="dbName">Optional database name override.</param>
    ''' <returns>Result message string.</returns>
    Public Shared Function ExecuteInsertSP(spName As String, Optional xmlParams As String = "",
                                            Optional dbName As String = Nothing) As String
        Return _dbHelper.insertSP(ResolveDbName(dbName), spName, xmlParams)
    End Function

    ''' <summary>
    ''' Executes a raw SQL INSERT/UPDATE statement.
    ''' </summary>
    ''' <param name="sql">Raw SQL statement.</param>
    ''' <param name="dbName">Optional database name override.</param>
    ''' <returns>Result message string.</returns>
    Public Shared Function ExecuteInsertText(sql As String, Optional dbName As String = Nothing) As String
        Return _dbHelper.insertSPsl(ResolveDbName(dbName), sql)
    End Function

    ''' <summary>
    ''' Performs CRUD operations via the FLormevik business object.
    ''' </summary>
    ''' <param name="spOrSql">Stored procedure or SQL statement.</param>
    ''' <param name="xml">XML parameter string.</param>
    ''' <param name="oMode">Operation mode.</param>
    ''' <param name="rCount">Expected result table count.</param>
    ''' <param name="dbName">Optional database name override.</param>
    ''' <param name="isComp">Whether this is a company-level query.</param>
    ''' <param name="isDec">Whether to decrypt the result.</param>
    ''' <returns>Result string.</returns>
    Public Shared Function ExecuteLormevikData(spOrSql As String, xml As String, oMode As String,
                                               Optional rCount As Integer = 1,
                                               Optional dbName As String = Nothing,
                                               Optional isComp As Boolean = False,
                                               Optional isDec As Boolean = False) As String
        ' The database name is resolved here, before the call. rCount is passed ahead of isComp
        ' and isDec, which is a different order from this method's parameter list.
        Return _fLormevik.GetData(ResolveDbName(dbName), spOrSql, xml, oMode, rCount, isComp, isDec)
    End Function

End Class
End Namespace
