Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Text
Imports System.Xml
Imports System.Text.RegularExpressions

''' <summary>
''' Runs MySQL stored procedures and raw SQL text against a per-company database and returns the
''' results as DataSets, DataTables, single values, affected-row counts or JSON text. The many
''' module wrappers pair a fixed procedure name with an operation mode. They pass through
''' ExecuteProcedure, ExecuteProcedureDataSet, ExecuteProcedureScalar or ExecuteProcedureNonQuery,
''' which turn the payload into one JSON string with ExtractJsonPayload/BuildJsonPayload. That
''' string is then handed to MySelectSP_mysql or MyInsertSP_mysql as a single parameter named
''' p_data, and GetMySqlParams adds it to the command. The connection settings and CurrentCompany
''' are shared mutable state that every call reads when it opens its connection. Select paths throw
''' exceptions with sanitized messages. Insert paths return errors as text prefixed "Database Error
''' :- " or "Exception :- ", which the integer-returning wrappers turn back into exceptions.
''' </summary>
Public Class DBHelper

    ' The database server the program is set up for, and the login it uses there: the program's
    ' start writes them to the registry (Application.EnsureDatabaseRegistrySettings) and they are
    ' the defaults below. ERP_DB_HOST / ERP_DB_USER / ERP_DB_PASSWORD name another server, e.g.
    ' 127.0.0.1 on a developer's machine.
    Public Shared ReadOnly DefaultServer As String = FromEnvironment("ERP_DB_HOST", "203.0.113.10")
    ''' <summary>
    ''' These three values are fixed once, when the class is first initialized, so changing the
    ''' environment variables after DBHelper has been used has no effect until the process restarts.
    ''' </summary>
    Public Shared ReadOnly DefaultUserId As String = FromEnvironment("ERP_DB_USER", "root")
    Public Shared ReadOnly DefaultPassword As String = FromEnvironment("ERP_DB_PASSWORD", "CHANGE_ME")

    ''' <summary>
    ''' GetConnectionString reads these on every call, so assigning one redirects every later
    ''' connection from any caller in the process, not just the current one.
    ''' </summary>
    Public Shared Property Server As String = DefaultServer
    Public Shared Property Port As Integer = 3306
    Public Shared Property UserId As String = DefaultUserId
    Public Shared Property Password As String = DefaultPassword
    ''' <summary>
    ''' Reached only when no company is passed and CurrentCompany itself is an empty string, because
    ''' a non-blank company argument is trimmed and so can never become "".
    ''' </summary>
    Public Shared Property DefaultDatabase As String = "selnelio"
    ''' <summary>
    ''' Used whenever a caller passes no company or a blank one. The database name is this value
    ''' lowercased, so "SELNELIO" opens database "selnelio".
    ''' </summary>
    Public Shared Property CurrentCompany As String = "SELNELIO"

    ''' <summary>
    ''' OMode is compared case-insensitively. "S" runs a stored procedure and converts the DataSet
    ''' to JSON, and "I"/"U" run one in a transaction and return the count or error text. "TS" and
    ''' "TI"/"TU" treat sp as raw SQL text and ignore JsonParams, and any other mode returns "{}". A
    ''' Nothing OMode fails inside the Try and so comes back as the error JSON.
    ''' </summary>
    Public Shared Function GetDataJson(Company As String, sp As String, JsonParams As String, OMode As String) As String
        Try
            Dim DcHelper As New DBHelper()
            Select Case OMode.ToUpperInvariant()
                Case "S"
                    Return Utilities.CnvDataSetToJson(DcHelper.MySelectSP_mysql(Company, sp, JsonParams))
                Case "I", "U"
                    Return DcHelper.MyInsertSP_mysql(Company, sp, JsonParams)
                Case "TS"
                    Return Utilities.CnvDataSetToJson(DcHelper.MySelectSPsl_mysql(Company, sp))
                Case "TI", "TU"
                    Return DcHelper.MyInsertSPsl_mysql(Company, sp)
                Case Else
                    Return "{}"
            End Select
        Catch ex As Exception
            ' The message is passed through the JSON serializer so that quotes in it cannot break
            ' the surrounding object, and the caller always gets JSON back, even on failure.
            Return "{""error"": " & Utilities.SerializeJson(ex.Message) & "}"
        End Try
    End Function

    ''' <summary>
    ''' The fallback is used only when the variable is not set at all; a variable set to an empty
    ''' string yields "" rather than the fallback.
    ''' </summary>
    Private Shared Function FromEnvironment(name As String, fallback As String) As String
        Return If(Environment.GetEnvironmentVariable(name), fallback)
    End Function

    ''' <summary>
    ''' Examples: Company "  Acme " is trimmed to "Acme" and gives database "acme". "common" in any
    ''' letter case gives "common". Nothing or whitespace uses CurrentCompany, so "SELNELIO" gives
    ''' "selnelio".
    ''' </summary>
    Public Shared Function GetConnectionString(Optional ByVal Company As String = Nothing) As String

        Dim dbName = If(String.IsNullOrWhiteSpace(Company), CurrentCompany, Company.Trim())
        ' Special case: COMMON DB
        Dim database As String
        If dbName.Equals("COMMON", StringComparison.OrdinalIgnoreCase) Then
            database = "common"
        ElseIf dbName = "" Then
            database = DefaultDatabase
        Else
            database = dbName.ToLowerInvariant()
        End If

        ' The builder quotes server, user and password values, so characters such as ";" in a
        ' password cannot split the connection string. The options appended afterwards are added
        ' as raw text.
        Dim builder As New MySqlConnectionStringBuilder()
        builder("Server") = Server
        builder("Port") = Port
        builder("Database") = database
        builder("User Id") = UserId
        builder("Password") = Password
        ' Zero dates are converted instead of failing on read, "@name" user variables are allowed
        ' in SQL text, TCP keep-alive is added only on Windows, and opening waits at most 15
        ' seconds.
        Dim connStr As String = builder.ConnectionString & ";" &
                                "Convert Zero Datetime=True;AllowUserVariables=True;" &
                                If(OperatingSystem.IsWindows(), "KeepAlive=30;", "") & "Connection Timeout=15;"


        Return connStr
    End Function

    ''' <summary>
    ''' Returns the company name, not the database name: GetConnectionString lowercases it later.
    ''' The Mfg wrappers pass the result on as the company, so a blank argument resolves to
    ''' CurrentCompany here rather than downstream.
    ''' </summary>
    Public Shared Function GetMfgDatabaseName(Optional ByVal Company As String = Nothing) As String
        Return If(String.IsNullOrWhiteSpace(Company), CurrentCompany, Company.Trim())
    End Function

    ''' <summary>
    ''' Rules run from most specific to most general: the full phrases first, then "MySQL
    ''' host(s)"/"MySQL server", then vendor names alone. If the general rule ran first, the longer
    ''' phrases would no longer match. Example: "Unable to connect to any of the specified MySQL
    ''' hosts." becomes "Unable to connect to the database server. Please verify the server
    ''' connection." No replacement text matches any pattern, so sanitizing an already cleaned
    ''' message leaves it unchanged.
    ''' </summary>
    Public Shared Function SanitizeDbErrorMessage(ByVal rawMessage As String) As String
        If String.IsNullOrEmpty(rawMessage) Then Return String.Empty
        Dim cleanMessage = rawMessage
        cleanMessage = Text.RegularExpressions.Regex.Replace(cleanMessage, "Unable to connect to any of the specified MySQL hosts\.?", "Unable to connect to the database server. Please verify the server connection.", Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' Example: "...; check the manual that corresponds to your MySQL server version for the
        ' right syntax to use near 'x'" becomes "...; check the query syntax near 'x'".
        cleanMessage = Text.RegularExpressions.Regex.Replace(cleanMessage, "check the manual that corresponds to your (MySQL|MariaDB) server version for the right syntax to use", "check the query syntax", Text.RegularExpressions.RegexOptions.IgnoreCase)
        cleanMessage = Text.RegularExpressions.Regex.Replace(cleanMessage, "(MySQL|MariaDB)\s+hosts?", "database server", Text.RegularExpressions.RegexOptions.IgnoreCase)
        cleanMessage = Text.RegularExpressions.Regex.Replace(cleanMessage, "(MySQL|MariaDB)\s+server", "database server", Text.RegularExpressions.RegexOptions.IgnoreCase)
        cleanMessage = Text.RegularExpressions.Regex.Replace(cleanMessage, "\bMySqlException\b", "Database Error", Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' Word boundaries keep vendor names inside longer words untouched. "SQL Server" and
        ' "PostgreSQL" are replaced too, so no vendor name survives in the message.
        cleanMessage = Text.RegularExpressions.Regex.Replace(cleanMessage, "\b(MySQL|MariaDB|Oracle|SQL Server|PostgreSQL)\b", "Database", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return cleanMessage
    End Function

    ''' <summary>
    ''' Returns an already opened connection that the caller owns and must dispose, which every
    ''' caller here does with Using. A failure to open is rethrown as a plain Exception with the
    ''' sanitized message and the original as InnerException.
    ''' </summary>
    Private Function MyCreateConnection(Company As String) As MySqlConnection

        Dim conn As New MySqlConnection(GetConnectionString(Company))
        Try
            conn.Open()
            Return conn
        Catch ex As Exception
            Throw New Exception(SanitizeDbErrorMessage(ex.Message), ex)
        End Try

    End Function

    ''' <summary>
    ''' Fill adds one DataTable per result set the procedure returns (Table, Table1, ...) to a
    ''' DataSet named "ResultDS". Any failure, including the parameter parsing, is rethrown with a
    ''' sanitized message.
    ''' </summary>
    Public Function MySelectSP_mysql(ByVal Company As String, ByVal SpName As String, ByVal XmlParams As String) As DataSet
        Dim ds As New DataSet("ResultDS")
        Try
            Using cn As MySqlConnection = MyCreateConnection(Company)
                Using cmd As New MySqlCommand(SpName, cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    ' 28800 seconds is eight hours, so long-running reports are not cut off by the
                    ' command timeout.
                    cmd.CommandTimeout = 28800
                    ' Parameters must be on the command before the adapter runs it; blank
                    ' parameter text adds none.
                    GetMySqlParams(XmlParams, cmd)
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(ds)
                    End Using
                End Using
            End Using
            Return ds
        Catch ex As Exception
            Throw New Exception(SanitizeDbErrorMessage(ex.Message), ex)
        End Try
    End Function

    ''' <summary>
    ''' SpName is executed as complete SQL text with no parameters, so every value must already be
    ''' written into the text. Several SELECT statements yield several tables.
    ''' </summary>
    Public Function MySelectSPsl_mysql(ByVal Company As String, ByVal SpName As String) As DataSet
        Dim ds As New DataSet("ResultDS")
        Try
            Using cn As MySqlConnection = MyCreateConnection(Company)
                Using cmd As New MySqlCommand(SpName, cn)
                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = 28800
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(ds)
                    End Using
                End Using
            End Using
            Return ds
        Catch ex As Exception
            Throw New Exception(SanitizeDbErrorMessage(ex.Message), ex)
        End Try

    End Function

    ''' <summary>
    ''' Runs the procedure inside its own transaction and returns the ExecuteNonQuery count as text,
    ''' for example "1". Failures never throw out of this method: a MySqlException returns "Database
    ''' Error :- ..." and anything else returns "Exception :- ...". That includes a failed
    ''' connection open, because MyCreateConnection rethrows it as a plain Exception. Callers must
    ''' therefore check whether the result parses as an integer.
    ''' </summary>
    Public Function MyInsertSP_mysql(ByVal Company As String, ByVal SpName As String, ByVal XmlParams As String) As String

        Dim strResult As String
        Try
            Using cn As MySqlConnection = MyCreateConnection(Company)
                Using tran As MySqlTransaction = cn.BeginTransaction()
                    Try
                        Using cmd As New MySqlCommand(SpName, cn, tran)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandTimeout = 28800
                            GetMySqlParams(XmlParams, cmd)
                            ' Despite the variable name, this holds the row count ExecuteNonQuery
                            ' reports; that count is what the method returns on success.
                            Dim insertID As Integer = cmd.ExecuteNonQuery()
                            ' Commit comes only after the procedure finished without error, so a
                            ' failure anywhere before it leaves nothing committed.
                            tran.Commit()
                            strResult = insertID.ToString()
                        End Using
                    Catch
                        ' Rolling back before rethrowing undoes any partial writes from the failed
                        ' call; the outer Catch then turns the exception into result text.
                        tran.Rollback()
                        Throw
                    End Try
                End Using
            End Using
        Catch myex As MySqlException
            strResult = "Database Error :- " + SanitizeDbErrorMessage(myex.Message)
        Catch ex As Exception
            strResult = "Exception :- " + SanitizeDbErrorMessage(ex.Message)
        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' Same flow as MyInsertSP_mysql, but Sql is raw text with no parameters. Several statements in
    ''' the text share one transaction, so for changes MySQL can roll back they either all commit or
    ''' all roll back.
    ''' </summary>
    Public Function MyInsertSPsl_mysql(ByVal Company As String, ByVal SpName As String) As String

        Dim strResult As String
        Try
            Using cn As MySqlConnection = MyCreateConnection(Company)
                Using tran As MySqlTransaction = cn.BeginTransaction()
                    Try
                        Using cmd As New MySqlCommand(SpName, cn, tran)
                            cmd.CommandType = CommandType.Text
                            cmd.CommandTimeout = 28800
                            Dim insertID As Integer = cmd.ExecuteNonQuery()
                            tran.Commit()
                            strResult = insertID.ToString()
                        End Using
                    Catch
                        tran.Rollback()
                        Throw
                    End Try
                End Using
            End Using
        Catch myex As MySqlException
            ' The prefixes here match the ones ExecuteNonQuery and ExecuteProcedureNonQuery look
            ' for when deciding to throw.
            strResult = "Database Error :- " + SanitizeDbErrorMessage(myex.Message)
        Catch ex As Exception
            strResult = "Exception :- " + SanitizeDbErrorMessage(ex.Message)
        End Try
        Return strResult

    End Function

    ''' <summary>
    ''' Accepts two formats. Text starting with "{" or "[" is read as a JSON dictionary, one
    ''' parameter per key. Otherwise it is read as XML, where the root's first child holds elements
    ''' each with an &lt;arg&gt; name and a &lt;val&gt; value. Example: {"p_data":"{\"Id\":7}"} adds
    ''' one parameter p_data with the text {"Id":7}. Blank input adds no parameters.
    ''' </summary>
    Private Sub GetMySqlParams(ByVal XmlOrJsonParams As String, ByVal cmd As MySqlCommand)
        If String.IsNullOrWhiteSpace(XmlOrJsonParams) Then Return

        Dim trimmedParams = XmlOrJsonParams.Trim()
        If trimmedParams.StartsWith("{") OrElse trimmedParams.StartsWith("[") Then
            ' Attempt to parse as JSON dictionary
            Try
                Dim dict = Utilities.DeserializeJsonToDict(trimmedParams)
                If dict IsNot Nothing AndAlso dict.Count > 0 Then
                    For Each kvp In dict
                        ' Leading "@" and "?" characters are stripped in any number, so "@@id" and
                        ' "?id" both become parameter "id".
                        Dim pName = kvp.Key.Trim().TrimStart("@"c, "?"c)
                        ' A JSON null becomes DBNull so the procedure receives SQL NULL.
                        Dim pValue = If(kvp.Value Is Nothing, DBNull.Value, kvp.Value)
                        cmd.Parameters.AddWithValue(pName, pValue)
                    Next
                    Return
                End If
            Catch
                ' Not a parameter dictionary; no parameters are added
            End Try
            ' JSON-looking text never falls through to the XML parser, even when it could not be
            ' read as a dictionary; in that case the command simply has no parameters.
            Return
        End If

        Dim doc As New XmlDocument
        Try
            doc.LoadXml(trimmedParams)
            ' Only the first child element of the root is read, because of the Exit For below.
            ' Example: <r><p><i><arg>@id</arg><val>5</val></i></p></r> adds parameter "id" with
            ' the string "5".
            For Each ParentNode As XmlElement In doc.DocumentElement
                For Each ChildNode As XmlElement In ParentNode
                    ' An entry without <arg> or <val>, or a non-element child, fails here and ends
                    ' as "GetParams Exception :- ...".
                    Dim argName As String = ChildNode.Item("arg").InnerText.Trim().TrimStart("@"c)
                    Dim argVal As Object = ChildNode.Item("val").InnerText
                    ' A blank or whitespace-only <val> is sent as SQL NULL rather than as an empty
                    ' string.
                    If String.IsNullOrWhiteSpace(argVal.ToString()) Then argVal = DBNull.Value
                    cmd.Parameters.AddWithValue(argName, argVal)
                Next
                Exit For
            Next
        Catch ex As Exception
            Throw New Exception("GetParams Exception :- " + ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Each module wrapper below fixes the procedure name and uses CurrentCompany. The plain form
    ''' returns the table ExecuteProcedure selects, the DataSet form returns every result set, and
    ''' the Scalar form returns the first cell of the selected table.
    ''' </summary>
    Public Shared Function ExecuteRetail(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Retail", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteRetailDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Retail", payload, opMode)
    End Function

    Public Shared Function ExecuteRetailScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Object
        Return ExecuteProcedureScalar("sp_Retail", payload, opMode)
    End Function

    ''' <summary>
    ''' Builds the JSON itself, adding Section and Target (both set to section) plus OpMode, and
    ''' then passes it on as a string with no opMode, so ExtractJsonPayload returns it unchanged.
    ''' Example: section "Print", opMode "GET", no payload gives
    ''' {"Section":"Print","Target":"Print","OpMode":"GET"}. A payload that is already a JSON string
    ''' is sent as-is, without those keys.
    ''' </summary>
    Public Shared Function ExecuteSettingsAdvanced(ByVal section As String, ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Dim jsonPayload = BuildJsonPayload(section, opMode, payload)
        Return ExecuteProcedure("sp_settings_advanced", jsonPayload)
    End Function

    ''' <summary>
    ''' Returns the ExecuteNonQuery count; error text from the procedure call is rethrown as an
    ''' exception by ExecuteProcedureNonQuery.
    ''' </summary>
    Public Shared Function ExecuteSettingsAdvancedNonQuery(ByVal section As String, ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Integer
        Dim jsonPayload = BuildJsonPayload(section, opMode, payload)
        Return ExecuteProcedureNonQuery("sp_settings_advanced", jsonPayload)
    End Function

    Public Shared Function ExecuteGeneralQueries(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_generalQuries", payload, opMode, Nothing)
    End Function

    ' payload is not optional here: a call ("GET_X", Nothing) took this overload (company "GET_X").
    Public Shared Function ExecuteGeneralQueries(ByVal company As String, ByVal opMode As String, ByVal payload As Object) As DataTable
        Return ExecuteProcedure("sp_generalQuries", payload, opMode, company)
    End Function

    Public Shared Function ExecuteGeneralQueriesDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_generalQuries", payload, opMode)
    End Function

    Public Shared Function ExecuteGeneralQueriesScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Object
        Return ExecuteProcedureScalar("sp_generalQuries", payload, opMode)
    End Function

    ''' <summary>
    ''' The Mfg wrappers alone accept a company, which selects the database; a blank company falls
    ''' back to CurrentCompany.
    ''' </summary>
    Public Shared Function ExecuteMfg(ByVal opMode As String, Optional ByVal payload As Object = Nothing, Optional ByVal company As String = Nothing) As DataTable
        Dim targetDb As String = GetMfgDatabaseName(company)
        Return ExecuteProcedure("sp_Mfg_Job", payload, opMode, targetDb)
    End Function

    Public Shared Function ExecuteMfgDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing, Optional ByVal company As String = Nothing) As DataSet
        Dim targetDb As String = GetMfgDatabaseName(company)
        Return ExecuteProcedureDataSet("sp_Mfg_Job", payload, opMode, targetDb)
    End Function

    Public Shared Function ExecuteMfgScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing, Optional ByVal company As String = Nothing) As Object
        Dim targetDb As String = GetMfgDatabaseName(company)
        Return ExecuteProcedureScalar("sp_Mfg_Job", payload, opMode, targetDb)
    End Function

    Public Shared Function ExecuteMfgGeneral(ByVal opMode As String, Optional ByVal payload As Object = Nothing, Optional ByVal company As String = Nothing) As DataTable
        Dim targetDb As String = GetMfgDatabaseName(company)
        Return ExecuteProcedure("sp_Mfg_General", payload, opMode, targetDb)
    End Function

    Public Shared Function ExecuteMfgGeneralDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing, Optional ByVal company As String = Nothing) As DataSet
        Dim targetDb As String = GetMfgDatabaseName(company)
        Return ExecuteProcedureDataSet("sp_Mfg_General", payload, opMode, targetDb)
    End Function

    Public Shared Function ExecuteMfgGeneralScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing, Optional ByVal company As String = Nothing) As Object
        Dim targetDb As String = GetMfgDatabaseName(company)
        Return ExecuteProcedureScalar("sp_Mfg_General", payload, opMode, targetDb)
    End Function

    Public Shared Function ExecuteSales(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Sales", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteSalesDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Sales", payload, opMode)
    End Function

    Public Shared Function ExecuteSalesGeneral(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Sales_General", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteSalesGeneralDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Sales_General", payload, opMode)
    End Function

    Public Shared Function ExecuteSalesGeneralScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Object
        Return ExecuteProcedureScalar("sp_Sales_General", payload, opMode)
    End Function

    Public Shared Function ExecuteIssue(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Issue", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteIssueDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Issue", payload, opMode)
    End Function

    Public Shared Function ExecuteIssueGeneral(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Issue_General", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteIssueGeneralDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Issue_General", payload, opMode)
    End Function

    Public Shared Function ExecuteIssueGeneralScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Object
        Return ExecuteProcedureScalar("sp_Issue_General", payload, opMode)
    End Function

    Public Shared Function ExecutePurchase(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Purchase", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecutePurchaseDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Purchase", payload, opMode)
    End Function

    Public Shared Function ExecutePurchaseGen(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        ' MySQL routine names are not case sensitive, so the capitalization used here does not
        ' change which procedure runs.
        Return ExecuteProcedure("Sp_Purchase_Gen", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecutePurchaseGenDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("Sp_Purchase_Gen", payload, opMode)
    End Function

    Public Shared Function ExecutePurchaseGenScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Object
        Return ExecuteProcedureScalar("Sp_Purchase_Gen", payload, opMode)
    End Function

    Public Shared Function ExecuteOldPurchase(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_OldPurchase", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteOldPurchaseDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_OldPurchase", payload, opMode)
    End Function

    Public Shared Function ExecuteOldPurGeneral(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_OldPur_General", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteOldPurGeneralDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_OldPur_General", payload, opMode)
    End Function

    Public Shared Function ExecuteOldPurGeneralScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Object
        Return ExecuteProcedureScalar("sp_OldPur_General", payload, opMode)
    End Function

    Public Shared Function ExecutePurchaseReports(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_PurchaseReports", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecutePurchaseReportsDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_PurchaseReports", payload, opMode)
    End Function

    Public Shared Function ExecuteBarcoding(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Barcoding", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteBarcodingDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Barcoding", payload, opMode)
    End Function

    Public Shared Function ExecuteBarcodingScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Object
        Return ExecuteProcedureScalar("sp_Barcoding", payload, opMode)
    End Function

    Public Shared Function ExecuteRefining(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("Sp_Refining", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteRefiningDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("Sp_Refining", payload, opMode)
    End Function

    Public Shared Function ExecuteCDNotes(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_CDNotes", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteCDNotesDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_CDNotes", payload, opMode)
    End Function

    Public Shared Function ExecuteCDNotesScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Object
        Return ExecuteProcedureScalar("sp_CDNotes", payload, opMode)
    End Function

    Public Shared Function ExecuteRatefixing(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Ratefixing", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteRatefixingDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Ratefixing", payload, opMode)
    End Function

    Public Shared Function ExecuteRatefixingScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Object
        Return ExecuteProcedureScalar("sp_Ratefixing", payload, opMode)
    End Function

    Public Shared Function ExecuteRegTransfer(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_RegTransfer", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteRegTransferDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_RegTransfer", payload, opMode)
    End Function

    Public Shared Function ExecuteRegTransferScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Object
        Return ExecuteProcedureScalar("sp_RegTransfer", payload, opMode)
    End Function

    Public Shared Function ExecuteRegister(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_register", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteRegisterDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_register", payload, opMode)
    End Function

    Public Shared Function ExecuteAccReports(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_accReports", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteAccReportsDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_accReports", payload, opMode)
    End Function

    Public Shared Function ExecuteAccReportsScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Object
        Return ExecuteProcedureScalar("sp_accReports", payload, opMode)
    End Function

    Public Shared Function ExecuteEinvoice(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Einvoice", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteEinvoiceDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Einvoice", payload, opMode)
    End Function

    Public Shared Function ExecuteEinvoiceScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Object
        Return ExecuteProcedureScalar("sp_Einvoice", payload, opMode)
    End Function

    Public Shared Function ExecuteRate(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Rate", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteRateDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Rate", payload, opMode)
    End Function

    Public Shared Function ExecuteKeralaBoardRate(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_KeralaBoardRate", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteKeralaBoardRateDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_KeralaBoardRate", payload, opMode)
    End Function

    Public Shared Function ExecuteKeralaBoardRateScalar(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Object
        Return ExecuteProcedureScalar("sp_KeralaBoardRate", payload, opMode)
    End Function

    Public Shared Function ExecuteAccVouchers(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_accvouchers", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteAccVouchersDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_accvouchers", payload, opMode)
    End Function

    Public Shared Function ExecuteAccBook(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Accbook", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteAccBookDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Accbook", payload, opMode)
    End Function

    Public Shared Function ExecuteAccLedger(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_AccLedger", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteAccLedgerDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_AccLedger", payload, opMode)
    End Function

    Public Shared Function ExecuteAccBalanceSheet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_accbalancesheet", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteAccGroups(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_AccGroups", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteAccGroupsDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_AccGroups", payload, opMode)
    End Function

    ''' <summary>
    ''' Makes exactly the same call as ExecuteSchemes; the two names can be used interchangeably.
    ''' </summary>
    Public Shared Function ExecuteScheme(ByVal action As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Schemes", payload, action, Nothing)
    End Function

    Public Shared Function ExecuteSchemeDataSet(ByVal action As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Schemes", payload, action)
    End Function

    Public Shared Function ExecuteSchemes(ByVal action As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Schemes", payload, action, Nothing)
    End Function

    Public Shared Function ExecuteSchemesDataSet(ByVal action As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Schemes", payload, action)
    End Function

    Public Shared Function ExecuteSuppliers(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Suppliers", payload, opMode, Nothing)
    End Function

    ''' <summary>
    ''' Returns the affected-row count or throws; ExecuteProcedureNonQuery turns the error text into
    ''' an exception.
    ''' </summary>
    Public Shared Function ExecuteSuppliersNonQuery(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As Integer
        Return ExecuteProcedureNonQuery("sp_Suppliers", payload, opMode)
    End Function

    Public Shared Function ExecuteDocSave(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Doc_Save", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteDocSaveDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Doc_Save", payload, opMode)
    End Function

    Public Shared Function ExecuteReceiptSave(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Receipt_Save", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteReceiptSaveDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Receipt_Save", payload, opMode)
    End Function

    Public Shared Function ExecuteReceiptGeneral(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataTable
        Return ExecuteProcedure("sp_Receipt_General", payload, opMode, Nothing)
    End Function

    Public Shared Function ExecuteReceiptGeneralDataSet(ByVal opMode As String, Optional ByVal payload As Object = Nothing) As DataSet
        Return ExecuteProcedureDataSet("sp_Receipt_General", payload, opMode)
    End Function

    ''' <summary>
    ''' Follows one of three paths. When isStoredProcedure is False, sql runs as text against
    ''' CurrentCompany and the first result set is returned. When it is True and parameters has
    ''' entries but no "p_data" key, each entry becomes its own procedure parameter, so {"p_id":5}
    ''' sends p_id = 5. Otherwise the call goes through ExecuteProcedure, which sends one p_data
    ''' parameter and chooses the table by its column rules.
    ''' </summary>
    Public Shared Function ExecuteQuery(ByVal sql As String, Optional ByVal parameters As Dictionary(Of String, Object) = Nothing, Optional ByVal isStoredProcedure As Boolean = False) As DataTable
        If isStoredProcedure Then
            Dim dbHelper As New DBHelper()
            ' Serialize parameters if provided
            Dim jsonParams As String = ""
            ' The "p_data" check sends prepared single-parameter payloads through
            ' ExtractJsonPayload, which passes a JSON p_data value on as the whole payload instead
            ' of nesting it inside another object.
            If parameters IsNot Nothing AndAlso parameters.Count > 0 AndAlso Not parameters.ContainsKey("p_data") Then
                jsonParams = Utilities.SerializeJson(parameters)
                Dim ds = dbHelper.MySelectSP_mysql(CurrentCompany, sql, jsonParams)
                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                    Return ds.Tables(0)
                End If
                Return New DataTable("Result")
            Else
                ' With parameters Nothing or empty, BuildJsonPayload serializes an empty
                ' dictionary, and that becomes the p_data value.
                Return ExecuteProcedure(sql, parameters)
            End If
        Else
            Dim dbHelper As New DBHelper()
            Dim ds = dbHelper.MySelectSPsl_mysql(CurrentCompany, sql)
            Return ds.Tables(0)
        End If
    End Function

    ''' <summary>
    ''' Argument order differs from the main ExecuteProcedure overload: company comes first here,
    ''' and no opMode is added.
    ''' </summary>
    Public Shared Function ExecuteProcedure(ByVal company As String, ByVal spName As String, ByVal payload As Dictionary(Of String, Object)) As DataTable
        Return ExecuteProcedure(spName, payload, Nothing, company)
    End Function

    ''' <summary>
    ''' Uses the same three paths as ExecuteQuery, but returns the affected-row count. Any
    ''' non-numeric result, such as "Database Error :- ...", is thrown as an Exception whose message
    ''' is that text.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal sql As String, Optional ByVal parameters As Dictionary(Of String, Object) = Nothing, Optional ByVal isStoredProcedure As Boolean = False) As Integer
        If isStoredProcedure Then
            Dim dbHelper As New DBHelper()
            Dim jsonParams As String = ""
            If parameters IsNot Nothing AndAlso parameters.Count > 0 AndAlso Not parameters.ContainsKey("p_data") Then
                jsonParams = Utilities.SerializeJson(parameters)
                Dim result = dbHelper.MyInsertSP_mysql(CurrentCompany, sql, jsonParams)
                Dim val As Integer
                If Integer.TryParse(result, val) Then
                    Return val
                End If
                Throw New Exception(result)
            Else
                Return ExecuteProcedureNonQuery(sql, parameters)
            End If
        Else
            Dim dbHelper As New DBHelper()
            Dim result = dbHelper.MyInsertSPsl_mysql(CurrentCompany, sql)
            Dim val As Integer
            If Integer.TryParse(result, val) Then
                Return val
            End If
            Throw New Exception(result)
        End If
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when there are no rows or columns. A
    ''' SQL NULL in that cell comes back as DBNull.Value, not Nothing.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal sql As String, Optional ByVal parameters As Dictionary(Of String, Object) = Nothing, Optional ByVal isStoredProcedure As Boolean = False) As Object
        Dim dt = ExecuteQuery(sql, parameters, isStoredProcedure)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso dt.Columns.Count > 0 Then
            Return dt.Rows(0)(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' DBHelper keeps no instance state, so these Shared wrappers create a throwaway instance and
    ''' each call opens and closes its own connection.
    ''' </summary>
    Public Shared Function SelectSP(ByVal Company As String, ByVal SpName As String, ByVal XmlParams As String) As DataSet
        Dim dcHelper As New DBHelper
        Return dcHelper.MySelectSP_mysql(Company, SpName, XmlParams)
    End Function
    Public Shared Function SelectSPsl(ByVal Company As String, ByVal Sql As String) As DataSet
        Dim dcHelper As New DBHelper
        Return dcHelper.MySelectSPsl_mysql(Company, Sql)
    End Function

    Public Shared Function insertSP(ByVal Company As String, ByVal SpName As String, ByVal XmlParams As String) As String

        Dim dcHelper As New DBHelper
        Return dcHelper.MyInsertSP_mysql(Company, SpName, XmlParams)

    End Function

    Public Shared Function insertSPsl(ByVal Company As String, ByVal Sql As String) As String

        Dim dcHelper As New DBHelper
        Return dcHelper.MyInsertSPsl_mysql(Company, Sql)

    End Function

    ''' <summary>
    ''' Returns an open connection that the caller must close or dispose. Unlike MyCreateConnection,
    ''' a failure to open surfaces the driver's own exception and message.
    ''' </summary>
    Public Shared Function CreateConnection(Optional ByVal Company As String = Nothing) As MySqlConnection

        Dim connStr = GetConnectionString(Company)

        Dim conn As New MySqlConnection(connStr)
        conn.Open()
        Return conn

    End Function

    ''' <summary>
    ''' Merges the payload into a case-insensitive dictionary and adds routing keys. A Dictionary(Of
    ''' String, Object) is copied entry by entry, and a later key that differs only by case
    ''' overwrites the value but keeps the first spelling, so {"id":1,"ID":2} gives "id":2. Any
    ''' other object is read through its readable public properties, so an anonymous object {.Id =
    ''' 3} with opMode "SAVE" gives {"Id":3,"OpMode":"SAVE"}.
    ''' </summary>
    Public Shared Function BuildJsonPayload(ByVal target As String, ByVal opMode As String, ByVal payloadObj As Object) As String
        Dim dict As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        If payloadObj IsNot Nothing Then

            If TypeOf payloadObj Is Dictionary(Of String, Object) Then
                For Each kvp In DirectCast(payloadObj, Dictionary(Of String, Object))
                    dict(kvp.Key) = kvp.Value
                Next

            ElseIf TypeOf payloadObj Is String Then
                Dim itemStr As String = CStr(payloadObj).Trim()
                ' A JSON object string is returned untouched, so neither Section/Target nor OpMode
                ' is added to it. A string that is not JSON is dropped, and only the metadata keys
                ' remain.
                If itemStr.StartsWith("{") Then Return itemStr

            Else
                ' If it's a class/model object
                Dim props = payloadObj.GetType().GetProperties()
                For Each prop In props
                    If prop.CanRead Then
                        dict(prop.Name) = prop.GetValue(payloadObj, Nothing)
                    End If
                Next
            End If

        End If

        ' Standard metadata injection
        If Not String.IsNullOrEmpty(target) Then
            ' These are set after the payload is copied, so they overwrite payload keys of the
            ' same name in any letter case.
            dict("Section") = target
            dict("Target") = target
        End If
        If Not String.IsNullOrEmpty(opMode) Then
            dict("OpMode") = opMode
        End If

        Return Utilities.SerializeJson(dict)
    End Function

    ''' <summary>
    ''' Tries three cases in order. First, a dictionary whose "p_data" value is JSON text returns
    ''' that text as it stands, without OpMode. Second, a JSON string gets OpMode added unless it
    ''' already has the key. Third, anything else goes through BuildJsonPayload with no target. A
    ''' dictionary whose p_data is not JSON falls to the third case, where p_data is serialized as
    ''' an ordinary key.
    ''' </summary>
    Private Shared Function ExtractJsonPayload(ByVal payload As Object, ByVal opMode As String) As String
        If payload IsNot Nothing AndAlso TypeOf payload Is Dictionary(Of String, Object) Then
            Dim dict = DirectCast(payload, Dictionary(Of String, Object))
            If dict.ContainsKey("p_data") AndAlso dict("p_data") IsNot Nothing Then
                Dim pStr = dict("p_data").ToString().Trim()
                If pStr.StartsWith("{") Then Return pStr
            End If
        End If

        If TypeOf payload Is String AndAlso CStr(payload).Trim().StartsWith("{") Then
            Dim payloadStr = CStr(payload).Trim()
            If Not String.IsNullOrEmpty(opMode) Then
                Try
                    Dim dict = Utilities.DeserializeJsonToDict(payloadStr)
                    ' Guards against a Nothing result from DeserializeJsonToDict, so OpMode can
                    ' still be added.
                    If dict Is Nothing Then dict = New Dictionary(Of String, Object)()

                    ' Only the spellings "OpMode" and "opmode" are checked, so a caller's own
                    ' value under either spelling wins over the opMode argument.
                    If Not dict.ContainsKey("OpMode") AndAlso Not dict.ContainsKey("opmode") Then
                        dict("OpMode") = opMode
                    End If
                    Return Utilities.SerializeJson(dict)
                Catch
                    ' If the text cannot be parsed, it is sent exactly as given and OpMode is not
                    ' added.
                    Return payloadStr
                End Try
            Else
                Return payloadStr
            End If
        End If

        ' Fallback to generic serialized payload and inject routing metadata
        Return BuildJsonPayload(Nothing, opMode, payload)
    End Function

    ''' <summary>
    ''' The payload JSON is serialized again as a JSON string value, so the procedure receives one
    ''' parameter, p_data, holding the payload text. Example: payload {"Id":7} with opMode "GET"
    ''' gives {"Id":7,"OpMode":"GET"}, sent as {"p_data":"{\"Id\":7,\"OpMode\":\"GET\"}"}.
    ''' GetMySqlParams turns that into p_data = {"Id":7,"OpMode":"GET"}.
    ''' </summary>
    Public Shared Function ExecuteProcedureDataSet(ByVal spName As String, Optional ByVal payload As Object = Nothing, Optional ByVal opMode As String = Nothing, Optional ByVal company As String = Nothing) As DataSet
        Dim jsonPayload = ExtractJsonPayload(payload, opMode)
        Dim dbHelper As New DBHelper()
        Return dbHelper.MySelectSP_mysql(If(company, CurrentCompany), spName, "{""p_data"":" & Utilities.SerializeJson(jsonPayload) & "}")
    End Function

    ''' <summary>
    ''' Returns the first result set that has a SalesId, IssueId or PurchaseId column, otherwise the
    ''' last result set. Example: the sets [totals, rows with SalesId] return the second set, and
    ''' [header, lines] with neither column return lines. An empty DataSet returns an empty table
    ''' named "Result".
    ''' </summary>
    Public Shared Function ExecuteProcedure(ByVal spName As String, Optional ByVal payload As Object = Nothing, Optional ByVal opMode As String = Nothing, Optional ByVal company As String = Nothing) As DataTable
        Dim ds = ExecuteProcedureDataSet(spName, payload, opMode, company)
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
            For Each t As DataTable In ds.Tables
                If t.Columns.Contains("SalesId") OrElse t.Columns.Contains("IssueId") OrElse t.Columns.Contains("PurchaseId") Then
                    Return t
                End If
            Next
            ' Fallback to last table if no match (common for other types of reports)
            Return ds.Tables(ds.Tables.Count - 1)
        End If
        Return New DataTable("Result")
    End Function

    ''' <summary>
    ''' The value comes from the table ExecuteProcedure chose, which with several result sets may
    ''' not be the first one the procedure returned.
    ''' </summary>
    Public Shared Function ExecuteProcedureScalar(ByVal spName As String, Optional ByVal payload As Object = Nothing, Optional ByVal opMode As String = Nothing, Optional ByVal company As String = Nothing) As Object
        Dim dt = ExecuteProcedure(spName, payload, opMode, company)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso dt.Columns.Count > 0 Then
            Return dt.Rows(0)(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends the same single p_data parameter as ExecuteProcedureDataSet, but through
    ''' MyInsertSP_mysql, so the call runs in a transaction and returns the affected-row count.
    ''' Result text starting with a known error prefix is rethrown with that text, and any other
    ''' non-numeric text becomes an InvalidOperationException naming the procedure.
    ''' </summary>
    Public Shared Function ExecuteProcedureNonQuery(ByVal spName As String, Optional ByVal payload As Object = Nothing, Optional ByVal opMode As String = Nothing, Optional ByVal company As String = Nothing) As Integer
        Dim jsonPayload = ExtractJsonPayload(payload, opMode)
        Dim dbHelper As New DBHelper()
        Dim res = dbHelper.MyInsertSP_mysql(If(company, CurrentCompany), spName, "{""p_data"":" & Utilities.SerializeJson(jsonPayload) & "}")
        Dim affected As Integer
        If Integer.TryParse(res, affected) Then Return affected
        If Not String.IsNullOrEmpty(res) AndAlso (res.StartsWith("Database Error") OrElse res.StartsWith("MySqlException") OrElse res.StartsWith("Exception")) Then
            Throw New Exception(res)
        End If
        Throw New InvalidOperationException("Stored procedure '" & spName & "' execution failed: " & res)
    End Function

    ''' <summary>
    ''' Instance form of GetDataJson. The parameter text may be XML or JSON, since GetMySqlParams
    ''' accepts both, and it is used only by the "S", "I" and "U" modes.
    ''' </summary>
    Public Function GetData(ByVal Company As String, ByVal sp As String, ByVal XmlOrJsonParams As String, ByVal OMode As String, Optional ByVal iscomp As Boolean = False, Optional ByVal isdec As Boolean = False) As String
        Return GetDataJson(Company, sp, XmlOrJsonParams, OMode)
    End Function

End Class
