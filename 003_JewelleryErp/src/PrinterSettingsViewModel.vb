Imports System.Collections.ObjectModel

''' <summary>
''' The Printers settings page: which installed printer takes thermal slips, reports and
''' passbooks, whether PDFs go straight to the printer and whether purchase vouchers are printed.
''' The values are kept by PrinterSettingsManager and saved with SaveCommand.
''' </summary>
Public Class PrinterSettingsViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Filled once by the constructor from the print system. It stays empty when that lookup fails,
    ''' and the printer properties below are never checked against it.
    ''' </summary>
    Public Property InstalledPrinters As New ObservableCollection(Of String)
    Public Property SaveCommand As RelayCommand

    ''' <summary>
    ''' Stays "" only until the constructor loads the stored settings over it.
    ''' </summary>
    Private _thermalPrinter As String = ""
    Public Property ThermalPrinter As String
        Get
            Return _thermalPrinter
        End Get
        Set(value As String)
            SetProperty(_thermalPrinter, value, NameOf(ThermalPrinter))
        End Set
    End Property

    Private _reportPrinter As String = ""
    Public Property ReportPrinter As String
        Get
            Return _reportPrinter
        End Get
        Set(value As String)
            SetProperty(_reportPrinter, value, NameOf(ReportPrinter))
        End Set
    End Property

    Private _passbookPrinter As String = ""
    Public Property PassbookPrinter As String
        Get
            Return _passbookPrinter
        End Get
        Set(value As String)
            SetProperty(_passbookPrinter, value, NameOf(PassbookPrinter))
        End Set
    End Property

    ''' <summary>
    ''' Like the other fields, its value comes from PrinterSettingsManager at construction and
    ''' reaches storage only through SaveSettings.
    ''' </summary>
    Private _directPrint As Boolean
    Public Property DirectPrint As Boolean
        Get
            Return _directPrint
        End Get
        Set(value As Boolean)
            SetProperty(_directPrint, value, NameOf(DirectPrint))
        End Set
    End Property

    Private _suppressPurchasePrint As Boolean
    Public Property SuppressPurchasePrint As Boolean
        Get
            Return _suppressPurchasePrint
        End Get
        Set(value As Boolean)
            SetProperty(_suppressPurchasePrint, value, NameOf(SuppressPurchasePrint))
        End Set
    End Property

    Public Sub New()
        ' Built with no CanExecute, so Save is always enabled, even with blank printer names.
        SaveCommand = New RelayCommand(AddressOf SaveSettings)
        Try
            ' Any exception during enumeration is swallowed, so the page still opens and the
            ' stored settings still load.
            For Each printerName As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                InstalledPrinters.Add(printerName)
            Next
        Catch ex As Exception
            ' No print system: the names can still be typed.
        End Try

        ' The fields are assigned directly instead of through the setters, so loading raises no
        ' property change notifications.
        Dim settings = PrinterSettingsManager.GetSettings()
        _thermalPrinter = settings.ThermalPrinter
        _reportPrinter = settings.ReportPrinter
        _passbookPrinter = settings.PassbookPrinter
        _directPrint = settings.DirectPrint
        _suppressPurchasePrint = settings.SuppressPurchasePrint
    End Sub

    ''' <summary>
    ''' Copies all five current values into one PrinterSettingsData and saves them together.
    ''' </summary>
    Private Sub SaveSettings()
        PrinterSettingsManager.SaveSettings(New PrinterSettingsData With {
            .ThermalPrinter = ThermalPrinter,
            .ReportPrinter = ReportPrinter,
            .PassbookPrinter = PassbookPrinter,
            .DirectPrint = DirectPrint,
            .SuppressPurchasePrint = SuppressPurchasePrint
        })
        ' Shown only after SaveSettings returns, so an exception thrown while saving skips the
        ' confirmation.
        CustomMessageBox.ShowBox("Printer settings saved successfully.", MsgBoxStyle.Information, "Printer Settings", Nothing)
    End Sub

End Class
