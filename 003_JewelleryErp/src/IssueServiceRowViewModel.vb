' Models one service row of an issue entry. It works out the CGST/SGST split, the total and the
' net amount from the entered value and a GST percentage looked up by service name. Changes
' cascade: Service fills BillNo and looks up GstPer and HSN; Value or GstPer recompute CGST and
' SGST; those feed Total, Total feeds NetAmount, and each NetAmount change calls the parent's
' UpdateTotals. The parent IssueEntryViewModel supplies the bill number, the services table and
' list, and the local-supplier flag. With a Nothing parent, the row uses DataCache.ServicesTable
' and the local half-and-half split.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data
Imports System.Linq

Public Class IssueServiceRowViewModel
    Inherits ViewModelBase
    Public ReadOnly Property ParentServicesList As ObservableCollection(Of String)
        Get
            ' If parent view model exists and provides ServicesList return it,
            ' otherwise return an empty ObservableCollection.
            If _parent IsNot Nothing AndAlso _parent.ServicesList IsNot Nothing Then
                Return _parent.ServicesList
            Else
                ' Without a parent list, each read returns a new empty collection, so items added
                ' to it are not kept between reads.
                Return New ObservableCollection(Of String)()
            End If
        End Get
    End Property

    Private _service As String = ""
    Private _billNo As String = ""
    Private _value As Decimal = 0D
    Private _cgst As Decimal = 0D
    Private _sgst As Decimal = 0D
    Private _total As Decimal = 0D
    Private _rdof As Decimal = 0D
    Private _netAmount As Decimal = 0D
    Private _gstPer As Decimal = 0D
    Private _parent As IssueEntryViewModel
    Private _hsn As String = ""

    Public Sub New(parentViewModel As IssueEntryViewModel)
        _parent = parentViewModel
    End Sub

    Public Property Service As String
        Get
            Return _service
        End Get
        Set(value As String)
            If Me.SetProperty(_service, value, NameOf(Service)) Then
                ' Only an empty, whitespace or "0" bill number is replaced by the parent's
                ' BillInvoiceNo, so a bill number already entered survives a service change.
                If _parent IsNot Nothing AndAlso (String.IsNullOrWhiteSpace(Me.BillNo) OrElse Me.BillNo = "0") Then
                    Me.BillNo = _parent.BillInvoiceNo
                End If
                UpdateGstFromService()
            End If
        End Set
    End Property

    Public Property BillNo As String
        Get
            Return _billNo
        End Get
        Set(value As String)
            If Me.SetProperty(_billNo, value, NameOf(BillNo)) Then
                If String.IsNullOrWhiteSpace(_billNo) OrElse _billNo = "0" Then
                    If _parent IsNot Nothing Then
                        ' Writes the field directly rather than through the setter, so the setter
                        ' is not re-entered, then raises a second notification for the substituted
                        ' value. Example: setting "0" with parent BillInvoiceNo "INV5" leaves
                        ' BillNo as "INV5".
                        _billNo = _parent.BillInvoiceNo
                        OnPropertyChanged(NameOf(BillNo))
                    End If
                End If
            End If
        End Set
    End Property

    Public Property Value As Decimal
        Get
            Return _value
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_value, value, NameOf(Value)) Then
                UpdateGstAmounts()
            End If
        End Set
    End Property

    Public Property CGST As Decimal
        Get
            Return _cgst
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_cgst, value, NameOf(CGST)) Then
                ' Hand-entered CGST or SGST only refresh Total; they are overwritten the next time
                ' Value, GstPer or Service changes.
                Recalculate()
            End If
        End Set
    End Property

    Public Property SGST As Decimal
        Get
            Return _sgst
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_sgst, value, NameOf(SGST)) Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Total As Decimal
        Get
            Return _total
        End Get
        Private Set(value As Decimal)
            If Me.SetProperty(_total, value, NameOf(Total)) Then
                RecalculateNetAmount()
            End If
        End Set
    End Property

    Public Property Rdof As Decimal
        Get
            Return _rdof
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_rdof, value, NameOf(Rdof)) Then
                RecalculateNetAmount()
            End If
        End Set
    End Property

    Public Property NetAmount As Decimal
        Get
            Return _netAmount
        End Get
        Private Set(value As Decimal)
            If Me.SetProperty(_netAmount, value, NameOf(NetAmount)) Then
                ' Every net amount change asks the parent, if any, to refresh its totals.
                If _parent IsNot Nothing Then _parent.UpdateTotals()
            End If
        End Set
    End Property

    Public Property GstPer As Decimal
        Get
            Return _gstPer
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_gstPer, value, NameOf(GstPer)) Then
                UpdateGstAmounts()
            End If
        End Set
    End Property

    Public Property HSN As String
        Get
            Return _hsn
        End Get
        Set(value As String)
            Me.SetProperty(_hsn, value, NameOf(HSN))
        End Set
    End Property

    Public Property HSNCode As String
        Get
            ' Reads and writes HSN, so both names hold one value, but change notifications carry
            ' only the HSN name.
            Return HSN
        End Get
        Set(value As String)
            HSN = value
        End Set
    End Property

    Private Sub Recalculate()
        Total = Value + CGST + SGST
    End Sub

    Private Sub RecalculateNetAmount()
        ' Rdof is added, so a negative Rdof lowers the amount. Example: Total 1180.40 with Rdof
        ' -0.40 gives NetAmount 1180.00.
        NetAmount = Total + Rdof
    End Sub

    Private Sub UpdateGstFromService()
        If Not String.IsNullOrEmpty([Service]) Then
            Dim serviceName As String = [Service].Trim()
            Dim hsnValue As String = ""
            Dim gstPerValue As Decimal = 0D

            ' 1) Prefer the services table from the parent IssueEntryViewModel (if available)
            Dim servicesTable As DataTable = If(_parent IsNot Nothing AndAlso _parent.ServicesTable IsNot Nothing, _parent.ServicesTable, DataCache.ServicesTable)

            ' 2) Look up by ServiceName
            If servicesTable IsNot Nothing Then
                ' Rows are scanned in order and the first whose trimmed ServiceName matches
                ' case-insensitively wins; with no match, a missing column or DBNull, GstPer stays
                ' 0 and HSN stays empty.
                For Each row As DataRow In servicesTable.Rows
                    Dim rowServiceName As String = If(row.Table.Columns.Contains("ServiceName") AndAlso Not IsDBNull(row("ServiceName")), row("ServiceName").ToString().Trim(), "")
                    If rowServiceName.Equals(serviceName, StringComparison.OrdinalIgnoreCase) Then
                        ' GST % column on services table is "GstPer"
                        If row.Table.Columns.Contains("GstPer") AndAlso Not IsDBNull(row("GstPer")) Then
                            Decimal.TryParse(row("GstPer").ToString(), gstPerValue)
                        End If
                        ' HSN column
                        If row.Table.Columns.Contains("HSN") AndAlso Not IsDBNull(row("HSN")) Then
                            hsnValue = row("HSN").ToString().Trim()
                        End If
                        Exit For
                    End If
                Next
            End If

            ' 3) Apply to row
            Me.GstPer = gstPerValue
            Me.HSN = hsnValue
            ' The GstPer setter recomputes only when the percentage changes, so this call also
            ' refreshes the amounts when it is unchanged.
            UpdateGstAmounts()
        Else
            Me.GstPer = 0D
            Me.HSN = ""
            UpdateGstAmounts()
        End If
    End Sub

    ''' <summary>
    ''' Writes the backing fields directly, raises both notifications itself, then calls Recalculate
    ''' once. For a non-local supplier the whole GST goes into CGST and SGST is 0; otherwise each
    ''' gets half.
    ''' </summary>
    Private Sub UpdateGstAmounts()
        ' Determine whether to apply SINGLE IGST (non-local supplier) or split CGST/SGST (local supplier)
        If _parent IsNot Nothing AndAlso Not _parent.IsLocalSupplier Then
            ' Non-local: Total GST applies as IGST
            _cgst = Math.Round(_value * _gstPer / 100D, 2)
            _sgst = 0D
        Else
            ' Local: Divide GST equally between CGST and SGST
            _cgst = Math.Round(_value * (_gstPer / 2D) / 100D, 2)
            ' Each half is rounded to two places separately. Example: Value 1000 and GstPer 3 give
            ' CGST 15.00, SGST 15.00 and Total 1030.00 locally; non-local gives CGST 30.00 and
            ' SGST 0.
            _sgst = Math.Round(_value * (_gstPer / 2D) / 100D, 2)
        End If

        OnPropertyChanged(NameOf(CGST))
        OnPropertyChanged(NameOf(SGST))
        Recalculate()
    End Sub
End Class
