' Code-behind for the journal book view; it only loads its XAML layout.
Partial Public Class JournalBookView
    Inherits System.Windows.Controls.UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
