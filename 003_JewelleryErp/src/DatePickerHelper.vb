Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Provides Clear and Today command support for DatePicker controls.
'''   - Clear : sets SelectedDate to empty/null
'''   - Today : sets SelectedDate to today
''' </summary>
Public Class DatePickerHelper

    Public Shared ReadOnly ClearCommand As New RoutedUICommand("Clear", "Clear", GetType(DatePickerHelper))
    Public Shared ReadOnly TodayCommand As New RoutedUICommand("Today", "Today", GetType(DatePickerHelper))

    ''' <summary>
    ''' Runs once, before any shared member is first used. It binds both commands on the DatePicker
    ''' class, so every DatePicker in the application handles them without its own binding.
    ''' </summary>
    Shared Sub New()
        ' Register Clear command — vacates the date
        CommandManager.RegisterClassCommandBinding(GetType(DatePicker),
            New CommandBinding(ClearCommand, AddressOf OnClearCommandExecuted, AddressOf OnCanClearCommandExecute))

        ' Register Today command — sets the date to today
        CommandManager.RegisterClassCommandBinding(GetType(DatePicker),
            New CommandBinding(TodayCommand, AddressOf OnTodayCommandExecuted, AddressOf OnCanTodayCommandExecute))
    End Sub

    ' Clear: vacate the date (removes the date value)
    Private Shared Sub OnClearCommandExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        Dim dp = TryCast(sender, DatePicker)
        If dp IsNot Nothing Then
            dp.SelectedDate = Nothing
            ' The drop-down is closed after the change, so the command also dismisses the calendar
            ' when invoked from inside it.
            dp.IsDropDownOpen = False
        End If
    End Sub

    Private Shared Sub OnCanClearCommandExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim dp = TryCast(sender, DatePicker)
        ' Clear is disabled when there is no date to remove.
        e.CanExecute = dp IsNot Nothing AndAlso dp.SelectedDate.HasValue
    End Sub

    ' Today: stamp in today's date
    Private Shared Sub OnTodayCommandExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        Dim dp = TryCast(sender, DatePicker)
        If dp IsNot Nothing Then
            ' Today has a time of midnight, so no time portion is stored.
            dp.SelectedDate = DateTime.Today
            dp.IsDropDownOpen = False
        End If
    End Sub

    Private Shared Sub OnCanTodayCommandExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim dp = TryCast(sender, DatePicker)
        e.CanExecute = dp IsNot Nothing
    End Sub

End Class
