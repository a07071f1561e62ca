' Handles the confirm screen's back button and defines a payment line whose reference text follows
' its payment mode. The button returns to the edit prompt or to the main menu, depending on
' whether the edit began from the edit-trial screen. On a mode change, the reference is replaced
' by that mode's template only while it is empty or still holds a template, so references the user
' typed are kept.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel

Partial Public Class Retail_Confirm
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Does nothing when DataContext is not a Retail_MasterViewModel.
    ''' </summary>
    Private Sub BackToMainMenu_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, Retail_MasterViewModel)
        If vm IsNot Nothing Then
            If vm.IsEditingFromEditTrialScreen Then
                vm.SetState(Retail_MasterViewModel.POSState.EditPrompt)
            Else
                vm.SetState(Retail_MasterViewModel.POSState.MainMenu)
            End If
        End If
    End Sub
End Class


Public Class Retail_ConfirmPaymentItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _slNo As Integer
    Public Property SlNo As Integer
        Get
            Return _slNo
        End Get
        Set(value As Integer)
            If _slNo <> value Then
                _slNo = value
                OnPropertyChanged(NameOf(SlNo))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as Cash while the reference starts empty, so the first mode change fills in a
    ''' template.
    ''' </summary>
    Private _modeOfPayment As String = "Cash"
    Public Property ModeOfPayment As String
        Get
            Return _modeOfPayment
        End Get
        Set(value As String)
            If _modeOfPayment <> value Then
                Dim oldValue As String = _modeOfPayment
                _modeOfPayment = value
                OnPropertyChanged(NameOf(ModeOfPayment))
                ' IsDevicePaymentMode is derived from the mode, so it is announced alongside it.
                OnPropertyChanged(NameOf(IsDevicePaymentMode))

                ' Automatically update Reference Details dynamically
                Dim currentRef = (If(_referenceDetails, "")).Trim().ToUpper()
                ' Templates are recognised by shape. Switching from Cash to Cheque turns CASH
                ' COUNTER into CHEQUE NO / BANK, and a mode such as Wallet gives WALLET REF. A
                ' typed cheque number matches no pattern and is left alone.
                If String.IsNullOrEmpty(currentRef) OrElse currentRef = "CASH COUNTER" OrElse currentRef.EndsWith("COUNTER") OrElse currentRef.EndsWith("REF") OrElse currentRef.Contains("PENDING") OrElse currentRef = "CHEQUE NO / BANK" OrElse ((currentRef.StartsWith("UPI [") OrElse currentRef.StartsWith("CARD [")) AndAlso currentRef.EndsWith("] - CLICK CONNECT")) OrElse currentRef = "BANK API / NEFT / RTGS" Then
                    Select Case (If(value, "")).Trim().ToUpper()
                        Case "CASH"
                            ReferenceDetails = "CASH COUNTER"
                        Case "UPI"
                            ReferenceDetails = $"UPI [{RegistryHelper.GetMerchantUpiId().ToUpper()}] - CLICK CONNECT"
                        Case "CARD"
                            ReferenceDetails = $"CARD [{RegistryHelper.GetCardDeviceProvider().ToUpper()}] - CLICK CONNECT"
                        Case "BANK TRANSFER"
                            ReferenceDetails = "BANK API / NEFT / RTGS"
                        Case "CHEQUE"
                            ReferenceDetails = "CHEQUE NO / BANK"
                        Case Else
                            ReferenceDetails = $"{(If(value, "")).ToUpper()} REF"
                    End Select
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' True for UPI, CARD and BANK TRANSFER, in any case or spacing.
    ''' </summary>
    Public ReadOnly Property IsDevicePaymentMode As Boolean
        Get
            Dim m = (If(_modeOfPayment, "")).Trim().ToUpper()
            Return m = "UPI" OrElse m = "CARD" OrElse m = "BANK TRANSFER"
        End Get
    End Property

    Private _amount As Decimal = 0
    Public Property Amount As Decimal
        Get
            Return _amount
        End Get
        Set(value As Decimal)
            If _amount <> value Then
                _amount = value
                OnPropertyChanged(NameOf(Amount))
            End If
        End Set
    End Property

    Private _referenceDetails As String = ""
    Public Property ReferenceDetails As String
        Get
            Return _referenceDetails
        End Get
        Set(value As String)
            ' Stored uppercase, with Nothing becoming empty text, so the template matching in
            ' ModeOfPayment can compare in uppercase.
            Dim newVal = If(value IsNot Nothing, value.ToUpper(), "")
            If _referenceDetails <> newVal Then
                _referenceDetails = newVal
                OnPropertyChanged(NameOf(ReferenceDetails))
            End If
        End Set
    End Property
End Class
