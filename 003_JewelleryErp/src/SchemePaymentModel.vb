''' <summary>
''' Adds nothing, so it behaves exactly like Retail_SchemeModel.
''' </summary>
Public Class SchemePaymentModel
    Inherits Retail_SchemeModel
End Class
