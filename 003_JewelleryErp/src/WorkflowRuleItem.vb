''' <summary>
''' One stock issue/receipt workflow rule. Only the first five values are required; the rest default
''' to an outward, same-stock-return rule with a receipt applicable and sort order 1.
''' </summary>
Public Class WorkflowRuleItem
    Public Property Code As String               ' WSTK001
    Public Property DisplayName As String        ' Job Work
    Public Property Description As String        ' Returns ON approval
    Public Property DefaultIssueLabel As String  ' Job Work Out (Approval)
    Public Property DefaultReceiptLabel As String ' Job Work Return (Auto)
    ' --- NEW COLUMNS ---
    Public Property IssueTypeId As Integer      ' 1 for Outward, 2 for Inward
    Public Property IssueTypeName As String     ' "OUTWARD" or "INWARD"
    Public Property TransactionNature As String ' SAME_STOCK_RETURN / CASH_SETTLEMENT etc
    Public Property DefaultFromCategory As String ' [ALL CATEGORIES] / Defaults to From choice
    Public Property DefaultToCategory As String   ' [SAME CATEGORY] / Defaults to From choice
    Public Property IsReceiptApplicable As Boolean
    Public Property SortOrder As Integer

    ' --- CONSTRUCTOR: UPDATED TO SUPPORT NEW PARAMETERS AND DEFAULTS ---
    Public Sub New(code As String, displayName As String, description As String, defaultIssue As String, defaultReceipt As String,
                   Optional issueTypeId As Integer = 1, Optional issueTypeName As String = "OUTWARD",
                   Optional transactionNature As String = "SAME_STOCK_RETURN",
                   Optional defaultFromCategory As String = "[ALL CATEGORIES]",
                   Optional defaultToCategory As String = "[SAME CATEGORY]",
                   Optional isReceiptApplicable As Boolean = True, Optional sortOrder As Integer = 1)
        Me.Code = code
        Me.DisplayName = displayName
        Me.Description = description
        Me.DefaultIssueLabel = defaultIssue
        Me.DefaultReceiptLabel = defaultReceipt
        ' Id and name are stored as given and never checked against each other, so a caller
        ' passing one should pass the matching other.
        Me.IssueTypeId = issueTypeId
        Me.IssueTypeName = issueTypeName
        Me.TransactionNature = transactionNature
        Me.DefaultFromCategory = defaultFromCategory
        Me.DefaultToCategory = defaultToCategory
        Me.IsReceiptApplicable = isReceiptApplicable
        Me.SortOrder = sortOrder
    End Sub

    ''' <summary>
    ''' Lists and combo boxes without a template show the rule by its display name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.DisplayName
    End Function
End Class
