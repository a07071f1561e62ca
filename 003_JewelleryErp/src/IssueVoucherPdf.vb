' Declares a class that adds no members and takes all its behaviour from Selnelio_IssVoc_Tmpl.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Windows

Public Class IssueVoucherPdf
    Inherits Selnelio_IssVoc_Tmpl

End Class
