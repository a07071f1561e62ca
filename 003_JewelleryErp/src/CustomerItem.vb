''' <summary>
''' One customer ledger as the retail counter and the sales report hold it.
''' </summary>
Public Class CustomerItem
    ''' <summary>
    ''' All fifteen arguments are Strings, so a swapped pair still compiles. Callers must keep this
    ''' exact order. The values are stored as given, with no trimming or checks.
    ''' </summary>
    Public Sub New(acCode As String, branchId As String, name As String, email As String, gstin As String,
                   address1 As String, address2 As String, address3 As String, post As String, pin As String,
                   district As String, state As String, stateCode As String, phone As String, pan As String)
        ' Me. is needed because each parameter has the same name as its property. Without it, the
        ' parameter would be assigned to itself and the property would stay Nothing.
        Me.AcCode = acCode
        Me.BranchId = branchId
        Me.Name = name
        Me.Email = email
        Me.GSTIN = gstin
        Me.Address1 = address1
        Me.Address2 = address2
        Me.Address3 = address3
        Me.Post = post
        Me.Pin = pin
        Me.District = district
        Me.State = state
        Me.StateCode = stateCode
        Me.Phone = phone
        Me.PAN = pan
    End Sub

    Public Property AcCode As String
    Public Property BranchId As String
    Public Property Name As String
    Public Property Email As String
    Public Property GSTIN As String
    Public Property Address1 As String
    Public Property Address2 As String
    Public Property Address3 As String
    Public Property Post As String
    Public Property Pin As String
    Public Property District As String
    Public Property State As String
    Public Property StateCode As String
    Public Property Phone As String
    Public Property PAN As String
End Class
