' Backs the weighing-scale settings page: it fills the serial-port dropdowns, loads the stored
' settings from a WeighingScaleService, lets the user run a live test and writes the chosen values
' back. The service only receives values; StartTesting and SaveSettings both copy the five
' Selected* values and ScaleName into it before calling Start or SaveSettings. During a test, the
' service's WeightChanged, ConnectionStatusChanged and ErrorOccurred events are passed to the
' captured dispatcher, which updates the texts and brushes. IsTesting is the shared flag:
' StopTesting acts only when it is True. Changing any serial setting stops a running test, so a
' test does not keep running on values the user has since changed.
Imports System.Collections.ObjectModel
Imports System.IO.Ports ' Needed to access the Parity and StopBits enums

Partial Public Class ScaleSettingsViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach the three event handlers; this one instance
    ''' serves both as the live-test connection and as the store that LoadSettings and SaveSettings
    ''' read and write.
    ''' </summary>
    Private WithEvents _scaleService As WeighingScaleService

    ''' <summary>
    ''' Set in the constructor, so the service events, which may be raised off the UI thread, can be
    ''' pushed back to the thread that owns the bound properties.
    ''' </summary>
    Private _dispatcher As System.Windows.Threading.Dispatcher

    ' --- Collections for ComboBox Dropdowns ---
    Private _comPorts As ObservableCollection(Of String)
    ''' <summary>
    ''' A snapshot of the port names taken once in the constructor.
    ''' </summary>
    Public Property ComPorts As ObservableCollection(Of String)
        Get
            Return _comPorts
        End Get
        Set(value As ObservableCollection(Of String))
            SetProperty(_comPorts, value, NameOf(ComPorts))
        End Set
    End Property

    Private _baudRates As ObservableCollection(Of Integer)
    Public Property BaudRates As ObservableCollection(Of Integer)
        Get
            Return _baudRates
        End Get
        Set(value As ObservableCollection(Of Integer))
            SetProperty(_baudRates, value, NameOf(BaudRates))
        End Set
    End Property

    Private _dataBitsList As ObservableCollection(Of Integer)
    Public Property DataBitsList As ObservableCollection(Of Integer)
        Get
            Return _dataBitsList
        End Get
        Set(value As ObservableCollection(Of Integer))
            SetProperty(_dataBitsList, value, NameOf(DataBitsList))
        End Set
    End Property

    Private _parities As ObservableCollection(Of Parity)
    Public Property Parities As ObservableCollection(Of Parity)
        Get
            Return _parities
        End Get
        Set(value As ObservableCollection(Of Parity))
            SetProperty(_parities, value, NameOf(Parities))
        End Set
    End Property

    Private _stopBitsList As ObservableCollection(Of StopBits)
    Public Property StopBitsList As ObservableCollection(Of StopBits)
        Get
            Return _stopBitsList
        End Get
        Set(value As ObservableCollection(Of StopBits))
            SetProperty(_stopBitsList, value, NameOf(StopBitsList))
        End Set
    End Property

    ' --- Selected Settings Properties (Bound to UI) ---
    Private _selectedComPort As String
    Public Property SelectedComPort As String
        Get
            Return _selectedComPort
        End Get
        Set(value As String)
            ' The serial setters call StopTesting whenever SetProperty returns True, so a test
            ' started with the old value ends as soon as the selection differs.
            If SetProperty(_selectedComPort, value, NameOf(SelectedComPort)) Then StopTesting()
        End Set
    End Property

    Private _selectedBaudRate As Integer
    Public Property SelectedBaudRate As Integer
        Get
            Return _selectedBaudRate
        End Get
        Set(value As Integer)
            If SetProperty(_selectedBaudRate, value, NameOf(SelectedBaudRate)) Then StopTesting()
        End Set
    End Property

    Private _selectedDataBits As Integer
    Public Property SelectedDataBits As Integer
        Get
            Return _selectedDataBits
        End Get
        Set(value As Integer)
            If SetProperty(_selectedDataBits, value, NameOf(SelectedDataBits)) Then StopTesting()
        End Set
    End Property

    Private _selectedParity As Parity
    Public Property SelectedParity As Parity
        Get
            Return _selectedParity
        End Get
        Set(value As Parity)
            If SetProperty(_selectedParity, value, NameOf(SelectedParity)) Then StopTesting()
        End Set
    End Property

    Private _selectedStopBits As StopBits
    Public Property SelectedStopBits As StopBits
        Get
            Return _selectedStopBits
        End Get
        Set(value As StopBits)
            If SetProperty(_selectedStopBits, value, NameOf(SelectedStopBits)) Then StopTesting()
        End Set
    End Property

    Private _scaleName As String
    ''' <summary>
    ''' Unlike the five serial settings, renaming the scale leaves a running test alone.
    ''' </summary>
    Public Property ScaleName As String
        Get
            Return _scaleName
        End Get
        Set(value As String)
            SetProperty(_scaleName, value, NameOf(ScaleName))
        End Set
    End Property

    ' --- Live Telemetry Properties ---
    Private _liveWeight As String
    Public Property LiveWeight As String
        Get
            Return _liveWeight
        End Get
        Set(value As String)
            SetProperty(_liveWeight, value, NameOf(LiveWeight))
        End Set
    End Property

    Private _statusText As String
    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(value As String)
            SetProperty(_statusText, value, NameOf(StatusText))
        End Set
    End Property

    Private _stabilityText As String
    Public Property StabilityText As String
        Get
            Return _stabilityText
        End Get
        Set(value As String)
            SetProperty(_stabilityText, value, NameOf(StabilityText))
        End Set
    End Property

    ''' <summary>
    ''' Becomes True only after _scaleService.Start returns without throwing, and False again in
    ''' StopTesting; ToggleTest branches on it.
    ''' </summary>
    Private _isTesting As Boolean
    Public Property IsTesting As Boolean
        Get
            Return _isTesting
        End Get
        Set(value As Boolean)
            SetProperty(_isTesting, value, NameOf(IsTesting))
        End Set
    End Property

    ' WPF Brushes for the visual indicators
    Private _connectionLightColor As System.Windows.Media.Brush
    Public Property ConnectionLightColor As System.Windows.Media.Brush
        Get
            Return _connectionLightColor
        End Get
        Set(value As System.Windows.Media.Brush)
            SetProperty(_connectionLightColor, value, NameOf(ConnectionLightColor))
        End Set
    End Property

    Private _stabilityTextColor As System.Windows.Media.Brush
    Public Property StabilityTextColor As System.Windows.Media.Brush
        Get
            Return _stabilityTextColor
        End Get
        Set(value As System.Windows.Media.Brush)
            SetProperty(_stabilityTextColor, value, NameOf(StabilityTextColor))
        End Set
    End Property

    ' --- Commands ---
    Public Property ToggleTestCommand As RelayCommand
    Public Property SaveCommand As RelayCommand

    ''' <summary>
    ''' Created on the UI thread (the settings page), whose dispatcher the event handlers use. The
    ''' port list holds the ports this PC reports; the port box also takes a typed name. The saved
    ''' settings are loaded last, and the page starts Offline.
    ''' </summary>
    Public Sub New()
        ' CurrentDispatcher belongs to whichever thread runs this constructor; on a worker thread
        ' the handlers' Invoke calls would target that thread instead of the UI.
        _dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher
        _scaleService = New WeighingScaleService()

        ComPorts = New ObservableCollection(Of String)(SerialPort.GetPortNames())
        ' Fixed choices; LoadSavedSettings assigns whatever baud rate the service holds, even one
        ' not in this list.
        BaudRates = New ObservableCollection(Of Integer) From {1200, 2400, 4800, 9600, 19200, 38400, 57600, 115200}
        DataBitsList = New ObservableCollection(Of Integer) From {5, 6, 7, 8}
        Parities = New ObservableCollection(Of Parity) From {Parity.None, Parity.Odd, Parity.Even, Parity.Mark, Parity.Space}
        StopBitsList = New ObservableCollection(Of StopBits) From {StopBits.One, StopBits.OnePointFive, StopBits.Two}

        ToggleTestCommand = New RelayCommand(AddressOf ToggleTest)
        SaveCommand = New RelayCommand(AddressOf SaveSettings)

        ' Runs before the status texts are set; its Selected* assignments each call StopTesting,
        ' which returns at once because IsTesting is still False.
        LoadSavedSettings()

        StatusText = "Disconnected"
        LiveWeight = "0.000"
        StabilityText = "Offline"
        ' The neutral colour (161, 159, 159) also marks the offline state in StartTesting's catch
        ' and in StopTesting.
        ConnectionLightColor = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(161, 159, 159))
        StabilityTextColor = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(161, 159, 159))
    End Sub

    Private Sub LoadSavedSettings()
        ' The service loads first so its properties hold the stored values copied below.
        _scaleService.LoadSettings()

        SelectedComPort = _scaleService.ComPort
        SelectedBaudRate = _scaleService.BaudRate
        SelectedDataBits = _scaleService.DataBits
        SelectedParity = _scaleService.ParityValue
        SelectedStopBits = _scaleService.StopBitsValue
        ScaleName = _scaleService.ScaleName
    End Sub

    Private Sub SaveSettings()
        Try
            ' Ends any live test before the service's properties are overwritten and stored.
            StopTesting()

            _scaleService.ComPort = SelectedComPort
            _scaleService.BaudRate = SelectedBaudRate
            _scaleService.DataBits = SelectedDataBits
            _scaleService.ParityValue = SelectedParity
            _scaleService.StopBitsValue = SelectedStopBits
            _scaleService.ScaleName = ScaleName

            ' An exception from the copy or the write lands in the Catch, so a failed save shows a
            ' message box instead of escaping the command.
            _scaleService.SaveSettings()

            System.Windows.MessageBox.Show("Weighing Scale settings saved successfully!", "Success",
                                           System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
        Catch ex As Exception
            System.Windows.MessageBox.Show("Failed to save settings: " & ex.Message, "Error",
                                           System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ToggleTest()
        ' One command acts as both Start and Stop, chosen by IsTesting.
        If IsTesting Then
            StopTesting()
        Else
            StartTesting()
        End If
    End Sub

    Private Sub StartTesting()
        Try
            ' Temporarily inject the selected settings into the service to test them live
            _scaleService.ComPort = SelectedComPort
            _scaleService.BaudRate = SelectedBaudRate
            _scaleService.DataBits = SelectedDataBits
            _scaleService.ParityValue = SelectedParity
            _scaleService.StopBitsValue = SelectedStopBits
            _scaleService.ScaleName = ScaleName

            ' The orange light marks the attempt; ConnectionStatusChanged later turns it green or
            ' red once the service reports.
            StatusText = "Connecting..."
            LiveWeight = "0.000"
            ConnectionLightColor = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Orange)

            _scaleService.Start()

            ' Reached only if Start returned normally; if it throws, IsTesting stays False, the
            ' catch restores the offline text and light, and the next toggle tries to start again.
            IsTesting = True
        Catch ex As Exception
            StatusText = "Disconnected"
            ConnectionLightColor = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(161, 159, 159))
            System.Windows.MessageBox.Show("Error starting test: " & ex.Message, "Error",
                                           System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Guarded by IsTesting, so repeat calls do nothing; only a call during a test stops the
    ''' service and resets both indicators to the neutral colour.
    ''' </summary>
    Public Sub StopTesting()
        If IsTesting Then
            _scaleService.Stop()
            IsTesting = False

            StatusText = "Disconnected"
            ConnectionLightColor = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(161, 159, 159))
            StabilityText = "Offline"
            StabilityTextColor = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(161, 159, 159))
        End If
    End Sub

    ' ==========================================
    ' EVENT HANDLERS UPDATE THE UI VIA THE DISPATCHER
    ' ==========================================

    Private Sub _scaleService_WeightChanged(weight As Decimal, isStable As Boolean) Handles _scaleService.WeightChanged
        ' Invoke is synchronous, so the raising thread waits until the UI has applied the values.
        ' F3 rounds to three decimals: 12.5 becomes 12.500 and 1.23456 becomes 1.235, with the
        ' separator taken from the current culture.
        _dispatcher.Invoke(Sub()
                               LiveWeight = weight.ToString("F3")

                               If isStable Then
                                   StabilityText = "Stable"
                                   ' Green for stable
                                   StabilityTextColor = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(46, 125, 50))
                               Else
                                   StabilityText = "Unstable"
                                   ' Amber for unstable
                                   StabilityTextColor = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(230, 81, 0))
                               End If
                           End Sub)
    End Sub

    ''' <summary>
    ''' A lost connection shows red, unlike the neutral colour StopTesting uses, so a dropped link
    ''' looks different from a test the user ended.
    ''' </summary>
    Private Sub _scaleService_ConnectionStatusChanged(isConnected As Boolean) Handles _scaleService.ConnectionStatusChanged
        _dispatcher.Invoke(Sub()
                               If isConnected Then
                                   StatusText = "Connected"
                                   ' Same green as the stable indicator
                                   ConnectionLightColor = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(46, 125, 50))
                               Else
                                   StatusText = "Disconnected"
                                   ConnectionLightColor = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Red)
                               End If
                           End Sub)
    End Sub

    ''' <summary>
    ''' IsTesting stays True here, so the next toggle runs StopTesting and a second toggle is needed
    ''' to start again.
    ''' </summary>
    Private Sub _scaleService_ErrorOccurred(message As String) Handles _scaleService.ErrorOccurred
        ' Replaces the weight text with "Error" instead of leaving the last reading on screen.
        _dispatcher.Invoke(Sub()
                               StatusText = "Error"
                               ConnectionLightColor = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Red)
                               LiveWeight = "Error"
                           End Sub)
    End Sub

End Class
