Imports System.Data

''' <summary>
''' One service line of a purchase, old-purchase or (as SalesServiceRowViewModel) sales entry. Edits flow
''' Value/GstPer → CGST/SGST → Total → NetAmount → parent totals. The GST rate is always split in
''' half between CGST and SGST; for an interstate party the save adds the two back into IGST.
''' </summary>
Public Class ServiceRowViewModel
    Inherits ViewModelBase

    Private _service As String = ""
    Private _billNo As String = ""
    Private _value As Decimal = 0D
    Private _cgst As Decimal = 0D
    Private _sgst As Decimal = 0D
    Private _total As Decimal = 0D
    Private _rdof As Decimal = 0D
    Private _netAmount As Decimal = 0D
    Private _gstPer As Decimal = 0D
    Private _hsn As String = ""
    ' PurchaseEntryViewModel, OldPurchaseEntryViewModel or SalesEntryViewModel, used late-bound: each
    ' has BillInvoiceNo, ServicesTable and UpdateTotals.
    Private ReadOnly _parent As Object

    Public Sub New(parentViewModel As PurchaseEntryViewModel)
        _parent = parentViewModel
    End Sub

    Public Sub New(parentViewModel As OldPurchaseEntryViewModel)
        _parent = parentViewModel
    End Sub

    Protected Sub New(parentViewModel As SalesEntryViewModel)
        _parent = parentViewModel
    End Sub

    Public Property Service As String
        Get
            Return _service
        End Get
        Set(value As String)
            If Me.SetProperty(_service, value, NameOf(Service)) Then
                ' A blank or "0" bill number takes the parent's invoice number when a service is
                ' picked.
                If String.IsNullOrWhiteSpace(Me.BillNo) OrElse Me.BillNo = "0" Then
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
            Me.SetProperty(_billNo, value, NameOf(BillNo))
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

    Public Property GstPer As Decimal
        Get
            Return _gstPer
        End Get
        Set(value As Decimal)
            ' Recomputed on every assignment, so assigning the rate to itself refreshes the
            ' amounts.
            Me.SetProperty(_gstPer, value, NameOf(GstPer))
            UpdateGstAmounts()
        End Set
    End Property

    ''' <summary>
    ''' A stored amount can be set directly (loading a saved bill); the next Value, GstPer or
    ''' Service change recomputes it.
    ''' </summary>
    Public Property CGST As Decimal
        Get
            Return _cgst
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_cgst, value, NameOf(CGST)) Then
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
                _parent.UpdateTotals()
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

    ''' <summary>
    ''' Fills the row from a saved bill. The stored amounts are kept as they are (no service
    ''' lookup, no recomputation of the tax); Total and NetAmount follow from them. The parent
    ''' totals are not refreshed here: the caller adds the row and recomputes afterwards.
    ''' </summary>
    Public Sub LoadFromDatabase(serviceName As String, billNo As String, value As Decimal, gstPer As Decimal,
                                cgst As Decimal, sgst As Decimal, rdof As Decimal, hsn As String)
        _service = serviceName
        _billNo = billNo
        _value = value
        _gstPer = gstPer
        _cgst = cgst
        _sgst = sgst
        _rdof = rdof
        _hsn = hsn
        _total = _value + _cgst + _sgst
        _netAmount = _total + _rdof
        OnPropertyChanged(NameOf(Service))
        OnPropertyChanged(NameOf(BillNo))
        OnPropertyChanged(NameOf(Value))
        OnPropertyChanged(NameOf(GstPer))
        OnPropertyChanged(NameOf(CGST))
        OnPropertyChanged(NameOf(SGST))
        OnPropertyChanged(NameOf(Rdof))
        OnPropertyChanged(NameOf(HSN))
        OnPropertyChanged(NameOf(Total))
        OnPropertyChanged(NameOf(NetAmount))
    End Sub

    Private Sub Recalculate()
        Total = Value + CGST + SGST
    End Sub

    Private Sub RecalculateNetAmount()
        ' Rdof is added with its sign, e.g. Total 1030.00 and Rdof -0.30 give 1029.70.
        NetAmount = Total + Rdof
    End Sub

    Private Sub UpdateGstFromService()
        Dim gstPerValue As Decimal = 0D
        Dim hsnValue As String = ""
        If Not String.IsNullOrEmpty([Service]) Then
            Dim serviceName As String = [Service].Trim()
            Dim servicesTable As DataTable = If(_parent.ServicesTable IsNot Nothing, _parent.ServicesTable, DataCache.ServicesTable)
            If servicesTable IsNot Nothing Then
                ' The match is trimmed and case-insensitive, and the first matching row wins. No
                ' match leaves GST % at 0 and HSN blank.
                For Each row As DataRow In servicesTable.Rows
                    Dim rowServiceName As String = If(row.Table.Columns.Contains("ServiceName") AndAlso Not IsDBNull(row("ServiceName")), row("ServiceName").ToString().Trim(), "")
                    If rowServiceName.Equals(serviceName, StringComparison.OrdinalIgnoreCase) Then
                        If row.Table.Columns.Contains("GstPer") AndAlso Not IsDBNull(row("GstPer")) Then
                            Decimal.TryParse(row("GstPer").ToString(), gstPerValue)
                        End If
                        If row.Table.Columns.Contains("HSN") AndAlso Not IsDBNull(row("HSN")) Then
                            hsnValue = row("HSN").ToString().Trim()
                        End If
                        Exit For
                    End If
                Next
            End If
        End If
        Me.GstPer = gstPerValue
        Me.HSN = hsnValue
    End Sub

    ''' <summary>
    ''' Fields are written directly so Recalculate runs once, not once per CGST/SGST setter. Each
    ''' half is rounded on its own, e.g. Value 1000 and GstPer 3 give 15.00 + 15.00.
    ''' </summary>
    Private Sub UpdateGstAmounts()
        _cgst = Math.Round(_value * (_gstPer / 2D) / 100D, 2)
        _sgst = Math.Round(_value * (_gstPer / 2D) / 100D, 2)
        OnPropertyChanged(NameOf(CGST))
        OnPropertyChanged(NameOf(SGST))
        Recalculate()
    End Sub
End Class
