''' <summary>
''' One supplier (or party) ledger as the entry and report screens list it. Code, Id, SupplierId
''' and DocRefNo are the names the screens use for the ledger code; they all read AcCode.
''' </summary>
Public Class SupplierItem
    ''' <summary>
    ''' The constructor assigns each argument to the property of the same name, unchanged: nothing
    ''' is trimmed or checked, so a Nothing string or a Nothing BranchId is stored as it is.
    ''' </summary>
    Public Sub New(acCode As String, branchId As Integer?, name As String, email As String, mobile As String, gstin As String,
                   address1 As String, address2 As String, address3 As String, post As String, pin As String,
                   district As String, state As String, stateCode As String,
                   tdsThreshold As Decimal, tdsPercent As Decimal, pan As String)
        Me.AcCode = acCode
        Me.BranchId = branchId
        Me.Name = name
        Me.Email = email
        Me.Mobile = mobile
        Me.GSTIN = gstin
        Me.Address1 = address1
        Me.Address2 = address2
        Me.Address3 = address3
        Me.Post = post
        Me.Pin = pin
        Me.District = district
        Me.State = state
        Me.StateCode = stateCode
        Me.TdsThreshold = tdsThreshold
        Me.TdsPercent = tdsPercent
        Me.PAN = pan
    End Sub

    Public Property AcCode As String
    ''' <summary>
    ''' BranchId is nullable, so Nothing is kept apart from branch 0.
    ''' </summary>
    Public Property BranchId As Integer?
    Public Property Name As String
    Public Property Email As String
    Public Property Mobile As String
    Public Property GSTIN As String
    Public Property Address1 As String
    Public Property Address2 As String
    Public Property Address3 As String
    Public Property Post As String
    Public Property Pin As String
    Public Property District As String
    Public Property State As String
    Public Property StateCode As String
    Public Property TdsThreshold As Decimal
    Public Property TdsPercent As Decimal
    Public Property PAN As String

    ''' <summary>
    ''' Code, Id, SupplierId and DocRefNo have no fields or setters of their own. Each one reads
    ''' AcCode whenever it is read, so assigning AcCode after construction changes all four at once.
    ''' </summary>
    Public ReadOnly Property Code As String
        Get
            Return AcCode
        End Get
    End Property

    Public ReadOnly Property Id As String
        Get
            Return AcCode
        End Get
    End Property

    Public ReadOnly Property SupplierId As String
        Get
            Return AcCode
        End Get
    End Property

    ''' <summary>
    ''' A screen that binds DocRefNo, Code or Id gets the same ledger code, so switching which of
    ''' these names a screen uses does not change its data.
    ''' </summary>
    Public ReadOnly Property DocRefNo As String
        Get
            Return AcCode
        End Get
    End Property
End Class
