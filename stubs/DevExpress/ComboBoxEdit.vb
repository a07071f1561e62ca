' Stand-in for DevExpress' ComboBoxEdit: a plain WPF ComboBox (ItemsSource / SelectedItem as the views bind them).
Public Class ComboBoxEdit
    Inherits ComboBox
End Class
