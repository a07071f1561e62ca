''' <summary>
''' The POS barcode settings page. PreventDuplicateBarcodeAcrossTrials is stored in the registry
''' (PosBarcode\PreventDuplicateBarcodeAcrossTrials, 1 or 0) as soon as it changes; the sales
''' trial screen reads it through AppUtils.IsPreventDuplicateBarcodeAcrossTrials.
''' </summary>
Public Class PosBarcodeSettingsViewModel
    Inherits ViewModelBase

    Private _preventDuplicateBarcodeAcrossTrials As Boolean = AppUtils.IsPreventDuplicateBarcodeAcrossTrials()
    Public Property PreventDuplicateBarcodeAcrossTrials As Boolean
        Get
            Return _preventDuplicateBarcodeAcrossTrials
        End Get
        Set(value As Boolean)
            If SetProperty(_preventDuplicateBarcodeAcrossTrials, value, NameOf(PreventDuplicateBarcodeAcrossTrials)) Then
                RegistryHelper.WriteValue("PosBarcode", "PreventDuplicateBarcodeAcrossTrials", If(value, 1, 0))
            End If
        End Set
    End Property

End Class
