' Loads a barcode report for purchase bills once the window loads and shows it in three grids:
' completed, in-progress and pending bills. LoadReports asks the database helper for a dataset
' with at least three tables, turns each row into a BarcodeReportItem and binds one list to each
' grid. Any error while loading or converting is shown in a message box.
Imports System.ComponentModel
Imports System.Windows
Imports GarsaVia

Partial Public Class PurchaseBarcodingReportsWindow
    Inherits Window

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        LoadReports()
    End Sub

    Private Sub LoadReports()
        Dim completedList As New List(Of BarcodeReportItem)()
        Dim inProgressList As New List(Of BarcodeReportItem)()
        Dim pendingList As New List(Of BarcodeReportItem)()

        Try
            Dim ds = DBHelper.ExecutePurchaseReportsDataSet("BARCODE_REPORTS", Nothing)
            ' If the dataset is missing or has fewer than three tables, the loops are skipped and
            ' all three grids are bound to empty lists.
            If ds IsNot Nothing AndAlso ds.Tables.Count >= 3 Then
                ' Table 0: Completed
                For Each row As DataRow In ds.Tables(0).Rows
                    ' A null BillCategory becomes an empty string, but the other columns are
                    ' converted directly. A null date or weight therefore throws, and the catch
                    ' below reports it.
                    completedList.Add(New BarcodeReportItem() With {
                        .InvoiceNo = Convert.ToString(row("BillInvoiceNo")),
                        .InvoiceDate = Convert.ToDateTime(row("BillDate")),
                        .Category = If(IsDBNull(row("BillCategory")), "", Convert.ToString(row("BillCategory"))),
                        .SupplierName = Convert.ToString(row("SupplierName")),
                        .TotalGrwt = Convert.ToDecimal(row("TotalGrwt")),
                        .BarcodeCount = 0
                    })
                Next

                ' Table 1: In Progress
                For Each row As DataRow In ds.Tables(1).Rows
                    ' This is the only table whose BarcodeCount column is read. Completed and
                    ' pending rows keep the count at 0.
                    inProgressList.Add(New BarcodeReportItem() With {
                        .InvoiceNo = Convert.ToString(row("BillInvoiceNo")),
                        .InvoiceDate = Convert.ToDateTime(row("BillDate")),
                        .Category = If(IsDBNull(row("BillCategory")), "", Convert.ToString(row("BillCategory"))),
                        .SupplierName = Convert.ToString(row("SupplierName")),
                        .TotalGrwt = Convert.ToDecimal(row("TotalGrwt")),
                        .BarcodeCount = Convert.ToInt32(row("BarcodeCount"))
                    })
                Next

                ' Table 2: Pending
                For Each row As DataRow In ds.Tables(2).Rows
                    pendingList.Add(New BarcodeReportItem() With {
                        .InvoiceNo = Convert.ToString(row("BillInvoiceNo")),
                        .InvoiceDate = Convert.ToDateTime(row("BillDate")),
                        .Category = If(IsDBNull(row("BillCategory")), "", Convert.ToString(row("BillCategory"))),
                        .SupplierName = Convert.ToString(row("SupplierName")),
                        .TotalGrwt = Convert.ToDecimal(row("TotalGrwt")),
                        .BarcodeCount = 0
                    })
                Next
            End If

            ' The grids are bound only after all three tables convert. If any row throws, no grid
            ' gets a new source.
            CompletedGrid.ItemsSource = completedList
            InProgressGrid.ItemsSource = inProgressList
            PendingGrid.ItemsSource = pendingList

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading reports: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
End Class

''' <summary>
''' Holds one report row for any of the three grids. BarcodeCount is 0 unless the row comes from the
''' in-progress table.
''' </summary>
Public Class BarcodeReportItem
    Public Property InvoiceNo As String
    Public Property InvoiceDate As Date
    Public Property Category As String
    Public Property SupplierName As String
    Public Property TotalGrwt As Decimal
    Public Property BarcodeCount As Integer = 0
End Class
