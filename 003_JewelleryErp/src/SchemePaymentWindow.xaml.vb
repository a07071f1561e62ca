' Hosts a Retail_Scheme view in a fixed-size window centred on its owner, creating a new
' Retail_SchemeViewModel when none is passed.
Imports System.Windows

Public Class SchemePaymentWindow
    Inherits Window

    Public Sub New()
        Me.New(New Retail_SchemeViewModel())
    End Sub

    Public Sub New(viewModel As Retail_SchemeViewModel)
        Title = "Easy Gold Scheme - POS Payment & Enrollment"
        Width = 1060
        Height = 650
        WindowStartupLocation = WindowStartupLocation.CenterOwner

        Content = New Retail_Scheme(viewModel)
    End Sub

End Class
