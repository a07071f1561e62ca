''' <summary>
''' Adds nothing to Retail_SchemeViewModel and inherits every member unchanged.
''' </summary>
Public Class SchemePaymentWindowViewModel
    Inherits Retail_SchemeViewModel
End Class
