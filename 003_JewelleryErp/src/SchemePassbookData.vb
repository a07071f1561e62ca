''' <summary>
''' Holds plain data for a scheme passbook: one header object with scheme, customer, totals and
''' notices, and one row object per payment. Defaults leave unset fields as empty strings, zero or
''' Nothing.
''' </summary>
Public Class SchemePassbookHeaderData
    Public Property SchemeName As String = ""
    ''' <summary>
    ''' Nullable, so Nothing leaves the mode unknown, distinct from False.
    ''' </summary>
    Public Property IsWeightMode As Boolean? = Nothing
    Public Property EmiTargetDay As Integer = 0

    Public Property ChitNo As String = ""
    Public Property SchNo As String = ""
    Public Property EgCode As String = ""
    Public Property CustomerName As String = ""
    Public Property MobileNumber As String = ""
    ''' <summary>
    ''' Created per instance, so each header starts with its own empty list.
    ''' </summary>
    Public Property AddressLines As New List(Of String)

    Public Property TotalAmount As Decimal = 0D
    Public Property TotalWeight As Decimal = 0D

    Public Property MalayalamNoticeLegacy As String = "kvIow t¢mkv sN¿p¶Xn\v Xncn¨dnbÂ tcJ \nÀ_ÔamWv."
    Public Property MalayalamNoticeUnicode As String = "സ്കീം ക്ലോസ് ചെയ്യുന്നതിന് തിരിച്ചറിയൽ രേഖ നിർബന്ധമാണ്."
    Public Property EnglishNotice As String = "Identity card is necessary while closing the scheme."
End Class


Public Class SchemePassbookRowData
    Public Property SlNo As Integer = 1
    Public Property Amount As Decimal = 0D
    ''' <summary>
    ''' Defaults to the moment the row is created.
    ''' </summary>
    Public Property ReceiptDate As Date = Date.Now
    Public Property ReceiptDateText As String = ""
    ''' <summary>
    ''' Nothing on a Date gives its minimum value, 1/1/0001, not a null.
    ''' </summary>
    Public Property TargetDate As Date = Nothing
    Public Property TargetDateText As String = ""
    Public Property Weight As Decimal = 0D
    Public Property PaymentMode As String = ""
    Public Property ReceiptNo As String = ""
End Class
