''' <summary>
''' Edits one scheme definition through bindable properties. Its YES/NO text fields are also exposed
''' as Boolean properties, and it builds display strings for the duration, EMI rule, instalment
''' limits and fine. Setters go through SetProperty, and only when that call returns True do they
''' raise notifications for each computed property that reads the changed field. Each Boolean
''' wrapper reads its text field case-insensitively and writes back through the text property, so a
''' change from either side notifies both names. The display strings are rebuilt on every read and
''' hold no state.
''' </summary>
Public Class SchemeDefinitionModel
    Inherits ViewModelBase

    ''' <summary>
    ''' The defaults describe an eleven-month scheme with EmiMin 500, EmiMax 100000 and EmiVar 100.
    ''' Fixed EMI and branch mode are on, the other flags are off, and there is no fine and no
    ''' instalment limit.
    ''' </summary>
    Private _slno As Integer = 0
    Private _scheme As String = ""
    Private _agent As String = "NO"
    Private _prefix As String = ""
    Private _emidate As Integer = 10
    Private _exdays As Integer = 5
    Private _duration As Integer = 11
    Private _emiMin As Decimal = 500D
    Private _emiVar As Decimal = 100D
    Private _emiMax As Decimal = 100000D
    Private _fine As Decimal = 0D
    Private _fineMode As String = "PER"
    Private _braMode As String = "YES"
    Private _braAct As String = "NO"
    Private _cntAct As String = "NO"
    Private _fixemi As String = "YES"
    Private _maxInsts As Integer = 0
    Private _maxMntlyInsts As Integer = 0
    Private _womode As String = "NO"
    Private _braScr As Integer = 0
    Private _braFro As Integer = 0
    Private _state As String = "KERALA"

    Public Property Slno As Integer
        Get
            Return _slno
        End Get
        Set(value As Integer)
            Me.SetProperty(_slno, value, "Slno")
        End Set
    End Property

    Public Property Scheme As String
        Get
            Return _scheme
        End Get
        Set(value As String)
            Me.SetProperty(_scheme, value, "Scheme")
        End Set
    End Property

    Public Property Agent As String
        Get
            Return _agent
        End Get
        Set(value As String)
            ' The dependent notification fires only when SetProperty returns True. Assignments
            ' through IsAgentAllowed also land here, so both names are raised together.
            If Me.SetProperty(_agent, value, "Agent") Then
                OnPropertyChanged("IsAgentAllowed")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads True only for "YES" in any letter case; "Y", an empty string or Nothing read as False.
    ''' The setter always writes the upper-case "YES" or "NO" through Agent.
    ''' </summary>
    Public Property IsAgentAllowed As Boolean
        Get
            Return String.Equals(_agent, "YES", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(value As Boolean)
            Agent = If(value, "YES", "NO")
        End Set
    End Property

    Public Property Prefix As String
        Get
            Return _prefix
        End Get
        Set(value As String)
            ' Nothing becomes an empty string before upper-casing, so the field never holds
            ' Nothing. Surrounding spaces are kept, e.g. " ab" is stored as " AB".
            Me.SetProperty(_prefix, (If(value, "")).ToUpper(), "Prefix")
        End Set
    End Property

    Public Property Emidate As Integer
        Get
            Return _emidate
        End Get
        Set(value As Integer)
            Me.SetProperty(_emidate, value, "Emidate")
        End Set
    End Property

    Public Property Exdays As Integer
        Get
            Return _exdays
        End Get
        Set(value As Integer)
            Me.SetProperty(_exdays, value, "Exdays")
        End Set
    End Property

    Public Property Duration As Integer
        Get
            Return _duration
        End Get
        Set(value As Integer)
            If Me.SetProperty(_duration, value, "Duration") Then
                OnPropertyChanged("DurationDisplay")
            End If
        End Set
    End Property

    Public Property EmiMin As Decimal
        Get
            Return _emiMin
        End Get
        Set(value As Decimal)
            ' All three EMI amounts feed FormattedEmiRule, so each of their setters re-announces
            ' it when the value changes.
            If Me.SetProperty(_emiMin, value, "EmiMin") Then
                OnPropertyChanged("FormattedEmiRule")
            End If
        End Set
    End Property

    Public Property EmiVar As Decimal
        Get
            Return _emiVar
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_emiVar, value, "EmiVar") Then
                OnPropertyChanged("FormattedEmiRule")
            End If
        End Set
    End Property

    Public Property EmiMax As Decimal
        Get
            Return _emiMax
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_emiMax, value, "EmiMax") Then
                OnPropertyChanged("FormattedEmiRule")
            End If
        End Set
    End Property

    Public Property Fine As Decimal
        Get
            Return _fine
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_fine, value, "Fine") Then
                OnPropertyChanged("FineDisplay")
            End If
        End Set
    End Property

    Public Property FineMode As String
        Get
            Return _fineMode
        End Get
        Set(value As String)
            ' FineDisplay reads both Fine and FineMode, so a change to either one raises it.
            If Me.SetProperty(_fineMode, value, "FineMode") Then
                OnPropertyChanged("FineDisplay")
            End If
        End Set
    End Property

    Public Property BraMode As String
        Get
            Return _braMode
        End Get
        Set(value As String)
            If Me.SetProperty(_braMode, value, "BraMode") Then
                OnPropertyChanged("IsBranchActive")
            End If
        End Set
    End Property

    Public Property IsBranchActive As Boolean
        Get
            Return String.Equals(_braMode, "YES", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(value As Boolean)
            BraMode = If(value, "YES", "NO")
        End Set
    End Property

    Public Property BraAct As String
        Get
            Return _braAct
        End Get
        Set(value As String)
            If Me.SetProperty(_braAct, value, "BraAct") Then
                OnPropertyChanged("IsOnlineActive")
            End If
        End Set
    End Property

    Public Property IsOnlineActive As Boolean
        Get
            Return String.Equals(_braAct, "YES", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(value As Boolean)
            BraAct = If(value, "YES", "NO")
        End Set
    End Property

    Public Property CntAct As String
        Get
            Return _cntAct
        End Get
        Set(value As String)
            If Me.SetProperty(_cntAct, value, "CntAct") Then
                OnPropertyChanged("IsCounterActive")
            End If
        End Set
    End Property

    Public Property IsCounterActive As Boolean
        Get
            Return String.Equals(_cntAct, "YES", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(value As Boolean)
            CntAct = If(value, "YES", "NO")
        End Set
    End Property

    Public Property Fixemi As String
        Get
            Return _fixemi
        End Get
        Set(value As String)
            ' Three other names read _fixemi: IsFixedEmi, the alias Fix_emi and FormattedEmiRule.
            ' All three are raised whenever the value changes.
            If Me.SetProperty(_fixemi, value, "Fixemi") Then
                OnPropertyChanged("IsFixedEmi")
                OnPropertyChanged("Fix_emi")
                OnPropertyChanged("FormattedEmiRule")
            End If
        End Set
    End Property

    Public Property IsFixedEmi As Boolean
        Get
            Return String.Equals(_fixemi, "YES", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(value As Boolean)
            Fixemi = If(value, "YES", "NO")
        End Set
    End Property

    ''' <summary>
    ''' A second name for the same field. Reads return _fixemi and writes go through Fixemi, so the
    ''' two names can never hold different values.
    ''' </summary>
    Public Property Fix_emi As String
        Get
            Return _fixemi
        End Get
        Set(value As String)
            Fixemi = value
        End Set
    End Property

    Public Property MaxInsts As Integer
        Get
            Return _maxInsts
        End Get
        Set(value As Integer)
            If Me.SetProperty(_maxInsts, value, "MaxInsts") Then
                OnPropertyChanged("FormattedInstallmentLimits")
            End If
        End Set
    End Property

    Public Property MaxMntlyInsts As Integer
        Get
            Return _maxMntlyInsts
        End Get
        Set(value As Integer)
            If Me.SetProperty(_maxMntlyInsts, value, "MaxMntlyInsts") Then
                OnPropertyChanged("FormattedInstallmentLimits")
            End If
        End Set
    End Property

    Public Property Womode As String
        Get
            Return _womode
        End Get
        Set(value As String)
            If Me.SetProperty(_womode, value, "Womode") Then
                OnPropertyChanged("IsWeightMode")
            End If
        End Set
    End Property

    Public Property IsWeightMode As Boolean
        Get
            Return String.Equals(_womode, "YES", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(value As Boolean)
            Womode = If(value, "YES", "NO")
        End Set
    End Property

    Public Property BraScr As Integer
        Get
            Return _braScr
        End Get
        Set(value As Integer)
            Me.SetProperty(_braScr, value, "BraScr")
        End Set
    End Property

    Public Property BraFro As Integer
        Get
            Return _braFro
        End Get
        Set(value As Integer)
            Me.SetProperty(_braFro, value, "BraFro")
        End Set
    End Property

    Public Property State As String
        Get
            Return _state
        End Get
        Set(value As String)
            Me.SetProperty(_state, value, "State")
        End Set
    End Property

    Public ReadOnly Property DurationDisplay As String
        Get
            ' Duration 11 gives "11 Mos". There is no singular form, so 1 gives "1 Mos".
            Return $"{_duration} Mos"
        End Get
    End Property

    ''' <summary>
    ''' The three cases are checked in order. Fixed EMI shows only the minimum, e.g. "₹500 (Fixed)",
    ''' and ignores EmiMax and EmiVar. Otherwise a positive EmiMax above EmiMin gives a range with
    ''' the variation, e.g. "₹500-₹100,000 (+₹100)" under en-US grouping. An EmiMax of zero, or one
    ''' not above the minimum, drops the range and gives "₹500 (+₹100)". N0 rounds to whole numbers
    ''' and uses the current culture's separators.
    ''' </summary>
    Public ReadOnly Property FormattedEmiRule As String
        Get
            If IsFixedEmi Then
                Return $"₹{_emiMin:N0} (Fixed)"
            ElseIf _emiMax > 0D AndAlso _emiMax > _emiMin Then
                Return $"₹{_emiMin:N0}-₹{_emiMax:N0} (+₹{_emiVar:N0})"
            Else
                Return $"₹{_emiMin:N0} (+₹{_emiVar:N0})"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The parts are joined with ", ". MaxInsts above zero gives "n / txn"; otherwise the first
    ''' part is "Balance". MaxMntlyInsts adds "n / mo" only when it is above zero. So 0 and 0 give
    ''' "Balance", 3 and 0 give "3 / txn", and 0 and 2 give "Balance, 2 / mo".
    ''' </summary>
    Public ReadOnly Property FormattedInstallmentLimits As String
        Get
            Dim parts As New List(Of String)

            If _maxInsts > 0 Then
                parts.Add($"{_maxInsts} / txn")
            Else
                parts.Add("Balance")
            End If

            If _maxMntlyInsts > 0 Then
                parts.Add($"{_maxMntlyInsts} / mo")
            End If

            Return String.Join(", ", parts)
        End Get
    End Property

    ''' <summary>
    ''' A zero fine reads "Nil" whatever the mode. Mode "PER", in any letter case, prints the
    ''' Decimal unformatted with a percent sign, so 2.5 shows "2.5%" and 2.50 shows "2.50%". Any
    ''' other mode prints a rounded whole-rupee amount, e.g. 50 gives "₹50".
    ''' </summary>
    Public ReadOnly Property FineDisplay As String
        Get
            If _fine = 0D Then
                Return "Nil"
            ElseIf String.Equals(_fineMode, "PER", StringComparison.OrdinalIgnoreCase) Then
                Return $"{_fine}%"
            Else
                Return $"₹{_fine:N0}"
            End If
        End Get
    End Property

End Class
