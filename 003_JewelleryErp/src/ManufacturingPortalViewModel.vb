' Hosts a manufacturing portal that shows one child view model at a time through CurrentViewModel,
' creating each child only on first access and then reusing it. Each of the six commands assigns
' its child to CurrentViewModel. Each assignment that changes the value re-raises the six
' Is...Selected flags, which test the current child's type, so navigation highlighting follows it.
' ShowDashboardCommand reloads dashboard data on every visit, while ShowProductionCommand reloads
' only an already-created production child. The constructor wires the commands and then opens the
' dashboard.
Imports System.ComponentModel

Partial Public Class ManufacturingPortalViewModel
    Inherits ViewModelBase

    Private _currentViewModel As Object

    Public Property CurrentViewModel As Object
        Get
            Return _currentViewModel
        End Get
        Set(value As Object)
            ' The flags are re-announced only inside this If, when SetProperty reports a change;
            ' re-selecting the same child raises nothing extra. Their getters read the field, so
            ' they must be raised after it is assigned.
            If SetProperty(_currentViewModel, value, "CurrentViewModel") Then
                OnPropertyChanged(NameOf(IsDashboardSelected))
                OnPropertyChanged(NameOf(IsDesignCreationSelected))
                OnPropertyChanged(NameOf(IsProductionSelected))
                OnPropertyChanged(NameOf(IsLossRecoverySelected))
                OnPropertyChanged(NameOf(IsSettingsSelected))
                OnPropertyChanged(NameOf(IsReportsSelected))
            End If
        End Set
    End Property

    ' Lazy initialization of child ViewModels
    Private _dashboardVM As MfgDashboardViewModel
    Public ReadOnly Property DashboardVM As MfgDashboardViewModel
        Get
            ' The dashboard child is the only one given a reference back to this portal; the
            ' others are built with no arguments.
            If _dashboardVM Is Nothing Then _dashboardVM = New MfgDashboardViewModel(Me)
            Return _dashboardVM
        End Get
    End Property

    Private _designCreationVM As MfgDesignCreationViewModel
    Public ReadOnly Property DesignCreationVM As MfgDesignCreationViewModel
        Get
            If _designCreationVM Is Nothing Then _designCreationVM = New MfgDesignCreationViewModel
            Return _designCreationVM
        End Get
    End Property

    Private _productionVM As MfgProductionViewModel
    Public ReadOnly Property ProductionVM As MfgProductionViewModel
        Get
            If _productionVM Is Nothing Then _productionVM = New MfgProductionViewModel
            Return _productionVM
        End Get
    End Property

    Private _lossRecoveryVM As MfgLossRecoveryViewModel
    Public ReadOnly Property LossRecoveryVM As MfgLossRecoveryViewModel
        Get
            If _lossRecoveryVM Is Nothing Then _lossRecoveryVM = New MfgLossRecoveryViewModel
            Return _lossRecoveryVM
        End Get
    End Property

    Private _settingsVM As MfgSettingsViewModel
    Public ReadOnly Property SettingsVM As MfgSettingsViewModel
        Get
            If _settingsVM Is Nothing Then _settingsVM = New MfgSettingsViewModel
            Return _settingsVM
        End Get
    End Property

    Private _reportsVM As MfgReportsViewModel
    Public ReadOnly Property ReportsVM As MfgReportsViewModel
        Get
            If _reportsVM Is Nothing Then _reportsVM = New MfgReportsViewModel
            Return _reportsVM
        End Get
    End Property

    ' Navigation UI Booleans for Highlighting
    Public ReadOnly Property IsDashboardSelected As Boolean
        Get
            ' The flags compare by type, not by instance, and all six are False while the field is
            ' Nothing.
            Return TypeOf _currentViewModel Is MfgDashboardViewModel
        End Get
    End Property

    Public ReadOnly Property IsDesignCreationSelected As Boolean
        Get
            Return TypeOf _currentViewModel Is MfgDesignCreationViewModel
        End Get
    End Property

    Public ReadOnly Property IsProductionSelected As Boolean
        Get
            Return TypeOf _currentViewModel Is MfgProductionViewModel
        End Get
    End Property

    Public ReadOnly Property IsLossRecoverySelected As Boolean
        Get
            Return TypeOf _currentViewModel Is MfgLossRecoveryViewModel
        End Get
    End Property

    Public ReadOnly Property IsSettingsSelected As Boolean
        Get
            Return TypeOf _currentViewModel Is MfgSettingsViewModel
        End Get
    End Property

    Public ReadOnly Property IsReportsSelected As Boolean
        Get
            Return TypeOf _currentViewModel Is MfgReportsViewModel
        End Get
    End Property

    ' Commands
    Public Property ShowDashboardCommand As RelayCommand
    Public Property ShowDesignCreationCommand As RelayCommand
    Public Property ShowProductionCommand As RelayCommand
    Public Property ShowLossRecoveryCommand As RelayCommand
    Public Property ShowSettingsCommand As RelayCommand
    Public Property ShowReportsCommand As RelayCommand

    ''' <summary>
    ''' The constructor builds the commands first, then shows the dashboard by direct assignment, so
    ''' the first view skips LoadDashboardData, which ShowDashboardCommand calls on later visits.
    ''' </summary>
    Public Sub New()
        ShowDashboardCommand = New RelayCommand(Sub()
                                                    ' Loading before the switch means the dashboard is
                                                    ' refreshed before it becomes current.
                                                    DashboardVM.LoadDashboardData()
                                                    CurrentViewModel = DashboardVM
                                                End Sub, Nothing)
        ShowDesignCreationCommand = New RelayCommand(Sub() CurrentViewModel = DesignCreationVM, Nothing)
        ShowProductionCommand = New RelayCommand(Sub()
                                                     ' This reads the field, not the property, so the
                                                     ' reload runs only on return visits; on the first
                                                     ' visit ProductionVM creates the instance below
                                                     ' without this call.
                                                     If _productionVM IsNot Nothing Then _productionVM.LoadAllWorkspaceData()
                                                     CurrentViewModel = ProductionVM
                                                 End Sub, Nothing)
        ShowLossRecoveryCommand = New RelayCommand(Sub() CurrentViewModel = LossRecoveryVM, Nothing)
        ShowSettingsCommand = New RelayCommand(Sub() CurrentViewModel = SettingsVM, Nothing)
        ShowReportsCommand = New RelayCommand(Sub() CurrentViewModel = ReportsVM, Nothing)

        ' Set default view
        CurrentViewModel = DashboardVM
    End Sub
End Class
