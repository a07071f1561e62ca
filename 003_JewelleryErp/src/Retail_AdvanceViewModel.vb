' Backs one advance row on the retail screen. It holds the advance name, metal, item, make,
' amount, due date and remarks, and keeps the dependent values in step as they are edited. Metal,
' item and make form a cascade: each change refreshes the next option list from DataCache, and
' numeric entries are resolved to codes against the current metal and item. Choosing an advance
' name loads its limits and valid days, which set the default due date, the due-date ceiling and
' the minimum-amount check. Amount and BPer changes recompute BAmount and ask the parent to
' refresh totals, while IDataErrorInfo reports per-field errors to bindings.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class Retail_AdvanceViewModel
    Inherits ViewModelBase
    Implements IDataErrorInfo

    Private _slNo As Integer
    Public Property SlNo As Integer
        Get
            Return _slNo
        End Get
        Set(value As Integer)
            Me.SetProperty(_slNo, value, "SlNo")
        End Set
    End Property

    Private _ordNo As Integer = 0
    Public Property OrdNo As Integer
        Get
            Return _ordNo
        End Get
        Set(value As Integer)
            Me.SetProperty(_ordNo, value, "OrdNo")
        End Set
    End Property

    Private _metal As String = ""
    Public Property Metal As String
        Get
            Return _metal
        End Get
        Set(value As String)
            ' Input is trimmed and a numeric entry is swapped for the metal code it identifies
            ' before uppercasing, so a typed id and a typed code end up stored the same way.
            Dim resolved As String = ResolveMetalCode((If(value, "")).Trim())
            ' The item list is rebuilt only when SetProperty reports a change, and that rebuild in
            ' turn refreshes the make list.
            If Me.SetProperty(_metal, resolved.ToUpper(), "Metal") Then
                UpdateRowItemsList()
            End If
        End Set
    End Property

    Private _item As String = ""
    Public Property Item As String
        Get
            Return _item
        End Get
        Set(value As String)
            ' Item resolution uses the current _metal, so a numeric item entry depends on Metal
            ' being set first.
            Dim resolved As String = ResolveItemCode((If(value, "")).Trim())
            If Me.SetProperty(_item, resolved.ToUpper(), "Item") Then
                OnPropertyChanged(NameOf(ItemName))
                UpdateRowMakesList()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Alias over Item for bindings; writing it runs the Item setter with the same resolution and
    ''' list refresh.
    ''' </summary>
    Public Property ItemName As String
        Get
            Return Item
        End Get
        Set(value As String)
            Item = value
        End Set
    End Property

    Private _make As String = ""
    Public Property Make As String
        Get
            Return _make
        End Get
        Set(value As String)
            ' Numeric makes resolve against both the current metal and item; no refresh follows
            ' because makes end the cascade.
            Dim resolved As String = ResolveMakeCode((If(value, "")).Trim())
            Me.SetProperty(_make, resolved.ToUpper(), "Make")
        End Set
    End Property

    Private _advName As String = ""
    Public Property AdvName As String
        Get
            Return _advName
        End Get
        Set(value As String)
            ' Normalised to trimmed uppercase to match the entries built by UpdateRowAdvNamesList.
            Dim newVal = (If(value, "")).Trim().ToUpper()
            If Me.SetProperty(_advName, newVal, "AdvName") Then
                ' Every actual name change reloads the minimum amount and valid days, and may fill
                ' an empty due date.
                LookupAdvanceDetails(newVal)
            End If
        End Set
    End Property

    Private _advType As String = ""
    Public Property AdvType As String
        Get
            Return _advType
        End Get
        Set(value As String)
            Me.SetProperty(_advType, value, "AdvType")
        End Set
    End Property

    Private _amount As Decimal = 0
    Public Property Amount As Decimal
        Get
            Return _amount
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_amount, value, "Amount") Then
                RecalculateBilliard()
                OnPropertyChanged(NameOf(Amount))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Per-row option lists are readonly instances refilled in place by SyncObservableList, so
    ''' bindings keep the same collection objects.
    ''' </summary>
    Private ReadOnly _rowMetalsList As New ObservableCollection(Of String)()
    Public ReadOnly Property RowMetalsList As ObservableCollection(Of String)
        Get
            Return _rowMetalsList
        End Get
    End Property

    Private ReadOnly _rowItemsList As New ObservableCollection(Of String)()
    Public ReadOnly Property RowItemsList As ObservableCollection(Of String)
        Get
            Return _rowItemsList
        End Get
    End Property

    Private ReadOnly _rowMakesList As New ObservableCollection(Of String)()
    Public ReadOnly Property RowMakesList As ObservableCollection(Of String)
        Get
            Return _rowMakesList
        End Get
    End Property

    Private ReadOnly _rowAdvNamesList As New ObservableCollection(Of String)()
    Public ReadOnly Property RowAdvNamesList As ObservableCollection(Of String)
        Get
            Return _rowAdvNamesList
        End Get
    End Property

    ''' <summary>
    ''' Replaces the contents of targetList unless both hold the same entries in the same order,
    ''' ignoring case. For example, GOLD, SILVER against gold, silver counts as identical and the
    ''' list is left untouched, which avoids the Reset notification that Clear raises on bound
    ''' controls.
    ''' </summary>
    Private Sub SyncObservableList(targetList As ObservableCollection(Of String), newItems As IEnumerable(Of String))
        Dim newList = newItems.ToList()
        If targetList.Count = newList.Count Then
            Dim identical = True
            For i = 0 To targetList.Count - 1
                If Not String.Equals(targetList(i), newList(i), StringComparison.OrdinalIgnoreCase) Then
                    identical = False
                    Exit For
                End If
            Next
            If identical Then Return
        End If

        targetList.Clear()
        For Each entry In newList
            targetList.Add(entry)
        Next
    End Sub

    ''' <summary>
    ''' Fills the advance-name list with distinct trimmed uppercase names in cache order. When no
    ''' name is chosen yet, the first is assigned through the AdvName setter, which also loads that
    ''' advance's details; any exception is caught and ignored.
    ''' </summary>
    Public Sub UpdateRowAdvNamesList()
        Try
            Dim newList As New List(Of String)()
            Dim allNames = DataCache.GetAdvanceNames()
            For Each n In allNames
                Dim val = n.Trim().ToUpper()
                If Not newList.Contains(val) Then newList.Add(val)
            Next
            SyncObservableList(_rowAdvNamesList, newList)
            If String.IsNullOrWhiteSpace(_advName) AndAlso _rowAdvNamesList.Count > 0 Then
                AdvName = _rowAdvNamesList(0)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the advance's settings from the cached row. DBNull columns fall back to UNFIXED type,
    ''' zero minimums, 100 maximum percent and zero valid days. An unknown name resets the same
    ''' fields with an empty type, and a blank name returns early, keeping the previous limits.
    ''' </summary>
    Public Sub LookupAdvanceDetails(name As String)
        If String.IsNullOrWhiteSpace(name) Then Return
        Try
            Dim rowData = DataCache.GetAdvanceDetails(name)
            If rowData IsNot Nothing Then
                AdvType = If(IsDBNull(rowData("AdvType")), "UNFIXED", rowData("AdvType").ToString().Trim().ToUpper())
                _minAmount = If(IsDBNull(rowData("MinAmount")), 0, Convert.ToDecimal(rowData("MinAmount")))
                _minPercent = If(IsDBNull(rowData("MinPercent")), 0, Convert.ToDecimal(rowData("MinPercent")))
                _maxPercent = If(IsDBNull(rowData("MaxPercent")), 100, Convert.ToDecimal(rowData("MaxPercent")))
                _validDays = If(IsDBNull(rowData("ValidDays")), 0, Convert.ToInt32(rowData("ValidDays")))

                ' System Due Date Calculation
                OnPropertyChanged(NameOf(SystemDuedate))
                ' Only an empty due date takes the default; a due date already entered is kept
                ' even if the new validity period makes it too late, and the indexer then flags
                ' it.
                If _validDays > 0 AndAlso String.IsNullOrWhiteSpace(_duedate) Then
                    Duedate = SystemDuedate
                End If
                ' Re-raising Amount makes bindings query the indexer again, so the newly loaded
                ' minimum is checked against the current amount.
                OnPropertyChanged(NameOf(Amount))
            Else
                AdvType = ""
                _minAmount = 0
                _minPercent = 0
                _maxPercent = 100
                _validDays = 0
                OnPropertyChanged(NameOf(SystemDuedate))
                OnPropertyChanged(NameOf(Amount))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Today plus the valid days as dd-MM-yyyy, so 30 valid days gives the date 30 days from today.
    ''' It is empty when the advance has no validity period, which callers treat as no default and
    ''' no ceiling.
    ''' </summary>
    Public ReadOnly Property SystemDuedate As String
        Get
            If _validDays > 0 Then
                Return DateTime.Today.AddDays(_validDays).ToString("dd-MM-yyyy")
            End If
            Return ""
        End Get
    End Property

    Private _bPer As Decimal = 0
    Public Property BPer As Decimal
        Get
            Return _bPer
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_bPer, value, "BPer") Then
                RecalculateBilliard()
            End If
        End Set
    End Property

    Private _bAmount As Decimal = 0
    ''' <summary>
    ''' RecalculateBilliard writes the field directly and overwrites any value set here whenever
    ''' Amount or BPer changes.
    ''' </summary>
    Public Property BAmount As Decimal
        Get
            Return _bAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_bAmount, value, "BAmount")
        End Set
    End Property

    Private _duedate As String = ""
    Public Property Duedate As String
        Get
            Return _duedate
        End Get
        Set(value As String)
            ' The raw text is stored first and then normalised in place, so reading Duedate right
            ' after setting it can return a different string than was assigned.
            _duedate = value
            ValidateAndFormatDuedate()
            OnPropertyChanged(NameOf(Duedate))
        End Set
    End Property

    ''' <summary>
    ''' Rewrites _duedate as dd-MM-yyyy or replaces it with SystemDuedate. Blank and unparseable
    ''' input fall back to the system due date; with no validity period, unparseable text stays as
    ''' typed for the indexer to report. A date later than the ceiling is clamped to it, and
    ''' single-digit day and month gain zero padding.
    ''' </summary>
    Public Sub ValidateAndFormatDuedate()
        If String.IsNullOrWhiteSpace(_duedate) Then
            If Not String.IsNullOrEmpty(SystemDuedate) Then
                _duedate = SystemDuedate
            End If
            Return
        End If

        Dim input = _duedate.Trim()
        Dim parsedDate As DateTime

        ' Exact formats are tried with the invariant culture first; the TryParse fallback uses the
        ' current culture, so its reading of ambiguous input depends on machine settings.
        Dim formats As String() = {"dd-MM-yyyy", "yyyy-MM-dd", "dd/MM/yyyy", "d-M-yyyy", "d/M/yyyy"}
        If Not (DateTime.TryParseExact(input, formats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsedDate) OrElse
                DateTime.TryParse(input, parsedDate)) Then
            If Not String.IsNullOrEmpty(SystemDuedate) Then
                _duedate = SystemDuedate
            End If
            Return
        End If

        If _validDays > 0 Then
            Dim sysDueDate = DateTime.Today.AddDays(_validDays)
            If parsedDate.Date > sysDueDate.Date Then
                _duedate = SystemDuedate
                Return
            End If
        End If

        _duedate = parsedDate.ToString("dd-MM-yyyy")
    End Sub

    ''' <summary>
    ''' Filled by LookupAdvanceDetails: _minAmount feeds the Amount check, and _validDays drives
    ''' SystemDuedate and the due-date ceiling.
    ''' </summary>
    Private _minAmount As Decimal = 0
    Private _minPercent As Decimal = 0
    Private _maxPercent As Decimal = 100
    Private _validDays As Integer = 0
    ''' <summary>
    ''' Receives UpdateTotals whenever BAmount is recomputed; when it is Nothing, totals are not
    ''' pushed.
    ''' </summary>
    Private _parent As Retail_MasterViewModel
    Private _remarks As String = ""
    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            Me.SetProperty(_remarks, value, "Remarks")
        End Set
    End Property

    ''' <summary>
    ''' Starts the cascade. It keeps the current metal even when the cache no longer offers it, and
    ''' picks the first metal when none is set. The default goes straight to the field rather than
    ''' through Metal, so the item list is refreshed once, by the explicit call below.
    ''' </summary>
    Public Sub UpdateRowMetalsList()
        Try
            Dim newList As New List(Of String)()
            Dim allowedMetals = DataCache.GetMetalsByCategory("")
            For Each mType In allowedMetals
                Dim val = mType.Trim().ToUpper()
                If Not newList.Contains(val) Then newList.Add(val)
            Next
            If Not String.IsNullOrWhiteSpace(_metal) AndAlso Not newList.Contains(_metal.Trim().ToUpper()) Then
                newList.Add(_metal.Trim().ToUpper())
            End If
            SyncObservableList(_rowMetalsList, newList)
            If String.IsNullOrWhiteSpace(_metal) AndAlso _rowMetalsList.Count > 0 Then
                _metal = _rowMetalsList(0)
                OnPropertyChanged(NameOf(Metal))
            End If
            UpdateRowItemsList()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub UpdateRowItemsList()
        Try
            ' Items are filtered by the current metal, so this must run after _metal is settled.
            Dim selectedMetal = (If(_metal, "")).Trim().ToUpper()
            Dim newList As New List(Of String)()
            Dim allItems = DataCache.GetItemsByMetal(selectedMetal)
            For Each iType In allItems
                Dim val = iType.Trim().ToUpper()
                If Not newList.Contains(val) Then newList.Add(val)
            Next
            If Not String.IsNullOrWhiteSpace(_item) AndAlso Not newList.Contains(_item.Trim().ToUpper()) Then
                newList.Add(_item.Trim().ToUpper())
            End If
            SyncObservableList(_rowItemsList, newList)
            ' The default bypasses the Item setter, so Item and ItemName are announced by hand and
            ' the make refresh below runs once.
            If String.IsNullOrWhiteSpace(_item) AndAlso _rowItemsList.Count > 0 Then
                _item = _rowItemsList(0)
                OnPropertyChanged(NameOf(Item))
                OnPropertyChanged(NameOf(ItemName))
            End If
            UpdateRowMakesList()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub UpdateRowMakesList()
        Try
            Dim selectedMetal = (If(_metal, "")).Trim().ToUpper()
            Dim selectedItem = (If(_item, "")).Trim().ToUpper()
            Dim newList As New List(Of String)()
            ' Makes depend on metal and item, so a metal change reaches this list through
            ' UpdateRowItemsList.
            Dim allMakes = DataCache.GetMakesByMetalAndItem(selectedMetal, selectedItem)
            For Each mk In allMakes
                Dim val = mk.Trim().ToUpper()
                If Not newList.Contains(val) Then newList.Add(val)
            Next
            If Not String.IsNullOrWhiteSpace(_make) AndAlso Not newList.Contains(_make.Trim().ToUpper()) Then
                newList.Add(_make.Trim().ToUpper())
            End If
            SyncObservableList(_rowMakesList, newList)
            If String.IsNullOrWhiteSpace(_make) AndAlso _rowMakesList.Count > 0 Then
                _make = _rowMakesList(0)
                OnPropertyChanged(NameOf(Make))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' _parent is assigned before the refreshes. Advance names load first so the default advance's
    ''' validity period is in place, then the metal cascade fills metals, items and makes with their
    ''' first entries.
    ''' </summary>
    Public Sub New(parentViewModel As Retail_MasterViewModel)
        _parent = parentViewModel
        UpdateRowAdvNamesList()
        UpdateRowMetalsList()
    End Sub

    ''' <summary>
    ''' Non-numeric text, unknown target types, empty lookups and conversion failures all return
    ''' codeStr unchanged. IsNumeric accepts 12.5 but Convert.ToInt32 rejects that string, so the
    ''' catch returns 12.5 as typed. Because item and make lookups read _metal and _item, set Metal
    ''' before Item and Item before Make.
    ''' </summary>
    Public Function ResolveCode(targetType As String, codeStr As String) As String
        If Not IsNumeric(codeStr) Then Return codeStr
        Try
            Dim id As Integer = Convert.ToInt32(codeStr)
            Select Case targetType.ToUpper()
                Case "METAL"
                    Dim resolved = DataCache.ResolveMetalCode(id)
                    If Not String.IsNullOrWhiteSpace(resolved) Then Return resolved
                Case "ITEM"
                    Dim resolved = DataCache.ResolveItemCode(id, _metal)
                    If Not String.IsNullOrWhiteSpace(resolved) Then Return resolved
                Case "MAKE"
                    Dim resolved = DataCache.ResolveMakeCode(id, _metal, _item)
                    If Not String.IsNullOrWhiteSpace(resolved) Then Return resolved
            End Select
        Catch ex As Exception
        End Try
        Return codeStr
    End Function

    Public Function ResolveMetalCode(codeStr As String) As String
        Return ResolveCode("METAL", codeStr)
    End Function

    Public Function ResolveItemCode(codeStr As String) As String
        Return ResolveCode("ITEM", codeStr)
    End Function

    Public Function ResolveMakeCode(codeStr As String) As String
        Return ResolveCode("MAKE", codeStr)
    End Function

    ''' <summary>
    ''' BAmount is Amount times 100 over BPer, rounded to two places: Amount 5000 with BPer 91.6
    ''' gives 500000 / 91.6 = 5458.515..., stored as 5458.52. A zero or negative BPer leaves BAmount
    ''' equal to Amount and avoids dividing by zero.
    ''' </summary>
    Public Sub RecalculateBilliard()
        If _bPer > 0 Then
            _bAmount = Math.Round((_amount * 100) / _bPer, 2)
        Else
            _bAmount = _amount
        End If
        OnPropertyChanged(NameOf(BAmount))
        If _parent IsNot Nothing Then
            _parent.UpdateTotals()
        End If
    End Sub

    ''' <summary>
    ''' Only a positive amount, order number or BAmount marks a row as edited, so the defaults
    ''' filled in by the constructor never do.
    ''' </summary>
    Public Function IsRowEdited() As Boolean
        Return Amount > 0 OrElse OrdNo > 0 OrElse BAmount > 0
    End Function

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The minimum check runs first, so with a 1000 minimum an amount of 500 reports the minimum in
    ''' N2 format for the current culture. The negative message appears only when there is no
    ''' minimum, since a negative amount already falls below any positive one.
    ''' </summary>
    Default Public ReadOnly Property DataErrorInfoItem(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            If columnName = "Amount" Then
                If _minAmount > 0 AndAlso Amount < _minAmount Then
                    Return $"Amount must be at least {_minAmount:N2}"
                ElseIf Amount < 0 Then
                    Return "Amount cannot be negative"
                End If
            ElseIf columnName = "AdvName" Then
                If String.IsNullOrWhiteSpace(AdvName) Then
                    Return "Advance Name is required"
                End If
            ElseIf columnName = "Duedate" Then
                ' An empty due date is not an error. Errors appear only for text the normaliser
                ' left in place: unparseable input with no validity period, or a late date kept by
                ' LookupAdvanceDetails.
                If Not String.IsNullOrWhiteSpace(Duedate) Then
                    Dim parsedDate As DateTime
                    Dim input = Duedate.Trim()
                    Dim formats As String() = {"dd-MM-yyyy", "yyyy-MM-dd", "dd/MM/yyyy", "d-M-yyyy", "d/M/yyyy"}
                    If Not (DateTime.TryParseExact(input, formats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsedDate) OrElse
                            DateTime.TryParse(input, parsedDate)) Then
                        Return "Invalid date format"
                    End If
                    If _validDays > 0 Then
                        Dim sysDueDate = DateTime.Today.AddDays(_validDays)
                        If parsedDate.Date > sysDueDate.Date Then
                            Return $"Due Date cannot be after allowed System Due Date ({sysDueDate:dd-MM-yyyy})"
                        End If
                    End If
                End If
            End If
            Return Nothing
        End Get
    End Property
End Class
