' Stand-in for DevExpress' DXCommands: Close closes the window the command is raised in
' (the views bind it to the Escape key of a Window).
Public NotInheritable Class DXCommands
    Public Shared ReadOnly Close As New RoutedUICommand("Close", "Close", GetType(DXCommands))

    Shared Sub New()
        CommandManager.RegisterClassCommandBinding(GetType(Window), New CommandBinding(Close, AddressOf OnClose))
    End Sub

    Private Shared Sub OnClose(sender As Object, e As ExecutedRoutedEventArgs)
        CType(sender, Window).Close()
    End Sub
End Class
