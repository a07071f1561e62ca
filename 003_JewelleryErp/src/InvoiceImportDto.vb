''' <summary>
''' Holds invoice data read from a document as typed values. Each value is wrapped with its text
''' form, a confidence score, its source text, its page and a warning. The generic wrapper's
''' constructor copies the value into ExtractedValue and CorrectedValue, and below 75 confidence it
''' replaces the value and sets a warning. The header, supplier, customer, line item and tax classes
''' each build their fields at confidence 100 with fixed defaults, so none of them start flagged.
''' InvoiceImportResult creates one of each section, plus item and validation lists, the raw text
''' and the file path.
''' </summary>
Public Class ExtractedFieldDto(Of T)
    Public Property FieldName As String = ""
    Public Property ExtractedValue As String = ""
    Public Property CorrectedValue As String = ""
    Public Property Confidence As Double = 100.0
    Public Property SourceText As String = ""
    Public Property PageNumber As Integer = 1
    Public Property WarningMessage As String = ""

    ''' <summary>
    ''' The typed value can be replaced on low confidence, while ExtractedValue still keeps the
    ''' original text.
    ''' </summary>
    Public Property Value As T

    ''' <summary>
    ''' This constructor skips the low-confidence check, so setting Confidence afterwards never
    ''' changes Value or WarningMessage.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(name As String, val As T, conf As Double, Optional rawText As String = "", Optional pageNum As Integer = 1, Optional warning As String = "")
        FieldName = name
        Value = val
        Confidence = conf
        SourceText = rawText
        PageNumber = pageNum
        WarningMessage = warning

        ' For manual editing scenario, new value is the extracted value initially
        ExtractedValue = If(val Is Nothing, "", val.ToString())
        ' Both strings start identical, e.g. a Decimal 12.5 gives "12.5" in each, and the
        ' low-confidence branch below leaves them untouched.
        CorrectedValue = ExtractedValue

        ' The comparison is strict: 75.0 passes unflagged, while 74.9 is flagged.
        If conf < 75.0 Then
            ' The test uses the boxed runtime value rather than T, so a String field holding
            ' Nothing fails it and goes to the Else branch.
            If TypeOf CObj(val) Is String Then
                Value = CType(CObj("Needs Manual Check"), T)
            Else
                ' For value types this gives the type's default, e.g. 0 for Decimal, not Nothing.
                Value = Nothing
            End If
            ' This replaces any warning passed in as an argument.
            WarningMessage = "Low confidence: Needs Manual Check"
        End If
    End Sub
End Class

Public Class InvoiceHeaderDto
    Public Property InvoiceNo As New ExtractedFieldDto(Of String)("InvoiceNo", "", 100.0)
    ''' <summary>
    ''' Date.Today is read when each header object is created, so the default date is the day of
    ''' construction.
    ''' </summary>
    Public Property InvoiceDate As New ExtractedFieldDto(Of Date)("InvoiceDate", Date.Today, 100.0)
    Public Property IRN As New ExtractedFieldDto(Of String)("IRN", "", 100.0)
    Public Property PlaceOfSupply As New ExtractedFieldDto(Of String)("PlaceOfSupply", "", 100.0)
    Public Property TransportationMode As New ExtractedFieldDto(Of String)("TransportationMode", "", 100.0)
    Public Property ReverseCharge As New ExtractedFieldDto(Of String)("ReverseCharge", "No", 100.0)
    ''' <summary>
    ''' These defaults also become ExtractedValue and CorrectedValue, so they look like extracted
    ''' text.
    ''' </summary>
    Public Property PaymentMode As New ExtractedFieldDto(Of String)("PaymentMode", "Credit", 100.0)
End Class

Public Class SupplierDto
    Public Property SupplierName As New ExtractedFieldDto(Of String)("SupplierName", "", 100.0)
    Public Property SupplierAddress As New ExtractedFieldDto(Of String)("SupplierAddress", "", 100.0)
    Public Property SupplierGSTIN As New ExtractedFieldDto(Of String)("SupplierGSTIN", "", 100.0)
    Public Property SupplierState As New ExtractedFieldDto(Of String)("SupplierState", "", 100.0)
    Public Property SupplierStateCode As New ExtractedFieldDto(Of String)("SupplierStateCode", "", 100.0)
    Public Property Contact As New ExtractedFieldDto(Of String)("Contact", "", 100.0)
    Public Property Email As New ExtractedFieldDto(Of String)("Email", "", 100.0)
End Class

Public Class CustomerDto
    Public Property CustomerName As New ExtractedFieldDto(Of String)("CustomerName", "", 100.0)
    Public Property CustomerAddress As New ExtractedFieldDto(Of String)("CustomerAddress", "", 100.0)
    Public Property CustomerGSTIN As New ExtractedFieldDto(Of String)("CustomerGSTIN", "", 100.0)
    Public Property CustomerState As New ExtractedFieldDto(Of String)("CustomerState", "", 100.0)
    Public Property CustomerStateCode As New ExtractedFieldDto(Of String)("CustomerStateCode", "", 100.0)
End Class

Public Class InvoiceItemDto
    ''' <summary>
    ''' SlNo is a plain Integer with no confidence or warning attached, unlike the wrapped fields.
    ''' </summary>
    Public Property SlNo As Integer = 1
    Public Property Description As New ExtractedFieldDto(Of String)("Description", "", 100.0)
    ''' <summary>
    ''' The "UNKNOWN" placeholder becomes the value and both strings, at full confidence.
    ''' </summary>
    Public Property Metal As New ExtractedFieldDto(Of String)("Metal", "UNKNOWN", 100.0)
    Public Property Item As New ExtractedFieldDto(Of String)("Item", "UNKNOWN", 100.0)
    Public Property Purity As New ExtractedFieldDto(Of String)("Purity", "UNKNOWN", 100.0)
    Public Property HSNCode As New ExtractedFieldDto(Of String)("HSNCode", "", 100.0)
    Public Property GrossWeight As New ExtractedFieldDto(Of Decimal)("GrossWeight", 0D, 100.0)
    Public Property NetWeight As New ExtractedFieldDto(Of Decimal)("NetWeight", 0D, 100.0)
    Public Property RatePerGram As New ExtractedFieldDto(Of Decimal)("RatePerGram", 0D, 100.0)
    Public Property StoneCharge As New ExtractedFieldDto(Of Decimal)("StoneCharge", 0D, 100.0)
    Public Property Amount As New ExtractedFieldDto(Of Decimal)("Amount", 0D, 100.0)
End Class

Public Class TaxSummaryDto
    Public Property TaxableAmount As New ExtractedFieldDto(Of Decimal)("TaxableAmount", 0D, 100.0)
    Public Property CGSTPercent As New ExtractedFieldDto(Of Decimal)("CGSTPercent", 0D, 100.0)
    Public Property CGSTAmount As New ExtractedFieldDto(Of Decimal)("CGSTAmount", 0D, 100.0)
    Public Property SGSTPercent As New ExtractedFieldDto(Of Decimal)("SGSTPercent", 0D, 100.0)
    Public Property SGSTAmount As New ExtractedFieldDto(Of Decimal)("SGSTAmount", 0D, 100.0)
    Public Property IGSTPercent As New ExtractedFieldDto(Of Decimal)("IGSTPercent", 0D, 100.0)
    Public Property IGSTAmount As New ExtractedFieldDto(Of Decimal)("IGSTAmount", 0D, 100.0)
    Public Property TCSPercent As New ExtractedFieldDto(Of Decimal)("TCSPercent", 0D, 100.0)
    Public Property TCSAmount As New ExtractedFieldDto(Of Decimal)("TCSAmount", 0D, 100.0)
    Public Property RoundOff As New ExtractedFieldDto(Of Decimal)("RoundOff", 0D, 100.0)
    Public Property FinalAmount As New ExtractedFieldDto(Of Decimal)("FinalAmount", 0D, 100.0)
End Class

Public Class ValidationMessageDto
    ''' <summary>
    ''' A message made without the flag counts as a non-warning.
    ''' </summary>
    Public Property IsWarning As Boolean = False
    Public Property FieldName As String = ""
    Public Property Message As String = ""

    Public Sub New()
    End Sub

    Public Sub New([field] As String, msg As String, Optional isWarn As Boolean = False)
        Me.FieldName = [field]
        Me.Message = msg
        Me.IsWarning = isWarn
    End Sub
End Class

Public Class InvoiceImportResult
    ''' <summary>
    ''' Every section is created with the result, so none start as Nothing, and Items and
    ''' ValidationMessages start empty.
    ''' </summary>
    Public Property Header As New InvoiceHeaderDto()
    Public Property Supplier As New SupplierDto()
    Public Property Customer As New CustomerDto()
    Public Property Items As New List(Of InvoiceItemDto)()
    Public Property TaxSummary As New TaxSummaryDto()
    Public Property ValidationMessages As New List(Of ValidationMessageDto)()
    Public Property RawText As String = ""
    Public Property FilePath As String = ""
End Class
