' Shows a user control whose content is defined entirely in XAML.
Imports System.Windows
Imports System.Windows.Controls

Public Class NoteEntryView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
