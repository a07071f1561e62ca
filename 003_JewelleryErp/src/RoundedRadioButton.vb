Namespace Common

    ''' <summary>
    ''' The round radio button the production screen marks the chosen worker with (WPF's own
    ''' RadioButton is drawn round).
    ''' </summary>
    Public Class RoundedRadioButton
        Inherits RadioButton
    End Class

End Namespace
