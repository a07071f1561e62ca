Imports GarsaVia

''' <summary>
''' Branch lookups for the open company. The branch rows come from sp_settings_advanced BRANCH
''' SELECT (the same rows the Branches screen edits) and are kept until a caller asks for a
''' refresh. The current branch is the one set for this PC in the registry (General\Branch).
''' A branch id of 0 or less stands for the current branch.
''' </summary>
Public Class BranchHelper

    Private Shared _branchesTable As DataTable

    ''' <summary>
    ''' Returns the cached branch table, reading it again when forceRefresh is set or nothing is
    ''' cached yet. A failed read keeps the previous table, or an empty one.
    ''' </summary>
    Public Shared Function GetAllBranches(forceRefresh As Boolean) As DataTable
        If forceRefresh OrElse _branchesTable Is Nothing Then
            Try
                Dim dt As DataTable = DBHelper.ExecuteSettingsAdvanced("BRANCH", "SELECT", Nothing)
                If dt IsNot Nothing Then _branchesTable = dt
            Catch ex As Exception
                ' Ignore
            End Try
        End If
        Return If(_branchesTable, New DataTable("Branches"))
    End Function

    Public Shared Function GetCurrentBranchId() As Integer
        Dim branchId As Integer
        If Integer.TryParse(RegistryHelper.GetBranch(), branchId) AndAlso branchId > 0 Then Return branchId
        Return 1
    End Function

    ''' <summary>
    ''' The row of the given branch, or Nothing when the branch is not found.
    ''' </summary>
    Public Shared Function GetBranchRow(branchId As Integer) As DataRow
        If branchId <= 0 Then branchId = GetCurrentBranchId()
        Dim dt As DataTable = GetAllBranches(False)
        If Not dt.Columns.Contains("BranchId") Then Return Nothing
        For Each row As DataRow In dt.Rows
            If Not IsDBNull(row("BranchId")) AndAlso Convert.ToInt32(row("BranchId")) = branchId Then Return row
        Next
        Return Nothing
    End Function

    Public Shared Function GetBranchCode(branchId As Integer) As String
        Return GetBranchText(GetBranchRow(branchId), "BranchCode")
    End Function

    Public Shared Function GetBranchStateCode(branchId As Integer) As String
        Return GetBranchText(GetBranchRow(branchId), "StateCode")
    End Function

    Public Shared Function GetCurrentBranchName() As String
        Return GetCurrentBranchAndDistrict().Item1
    End Function

    ''' <summary>
    ''' Name and district of the current branch, each "" when unknown.
    ''' </summary>
    Public Shared Function GetCurrentBranchAndDistrict() As Tuple(Of String, String)
        Dim row As DataRow = GetBranchRow(0)
        Return Tuple.Create(GetBranchText(row, "BranchName"), GetBranchText(row, "District"))
    End Function

    ''' <summary>
    ''' The regional manager numbers (RMMobile1 to RMMobile4) of the branch that are filled in.
    ''' </summary>
    Public Shared Function GetRegionalManagerMobiles(branchId As Integer) As List(Of String)
        Dim row As DataRow = GetBranchRow(branchId)
        Dim mobiles As New List(Of String)
        For i As Integer = 1 To 4
            Dim mobile As String = GetBranchText(row, "RMMobile" & i)
            If mobile <> "" Then mobiles.Add(mobile)
        Next
        Return mobiles
    End Function

    ''' <summary>
    ''' The trial (Tid) whose temporary sales lines already hold the barcode, other than
    ''' currentTid; 0 when none does.
    ''' </summary>
    Public Shared Function GetTidForBarcodeInTempSales(barcode As String, currentTid As Long) As Long
        Dim tid As Object = DBHelper.ExecuteRetailScalar("GET_TID_FOR_BARCODE", New With {.Barcode = barcode, .CurrentTid = currentTid})
        If tid Is Nothing OrElse IsDBNull(tid) Then Return 0
        Return Convert.ToInt64(tid)
    End Function

    ''' <summary>
    ''' A stored logo or signature as a PDF image; Nothing when the text is not a readable image.
    ''' </summary>
    Public Shared Function GetImageFromBase64(base64 As String) As iTextSharp.text.Image
        Try
            Return iTextSharp.text.Image.GetInstance(Convert.FromBase64String(base64.Trim()))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Upper-cases the first character and lower-cases the rest, so "COMPANY ADMIN" gives
    ''' "Company admin". Null or blank gives "".
    ''' </summary>
    Public Shared Function ToSentenceCase(str As String) As String
        Return DailyRateViewModel.ToSentenceCase(str)
    End Function

    Private Shared Function GetBranchText(row As DataRow, columnName As String) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains(columnName) OrElse IsDBNull(row(columnName)) Then Return ""
        Return row(columnName).ToString().Trim()
    End Function

End Class
