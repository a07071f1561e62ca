Imports System.Windows
Imports System.Windows.Controls
Imports BizObjs
Imports Microsoft.Win32

''' <summary>
''' Declares the class with no members, so it adds no behavior of its own.
''' </summary>
Public Class InvoiceImportView
End Class
