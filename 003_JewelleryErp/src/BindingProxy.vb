' Freezable that holds one bindable Data value. Placed in resources, it inherits a DataContext, so
' elements outside the visual tree, such as DataGrid columns, can bind through it.
Imports System
Imports System.Windows

Public Class BindingProxy
    Inherits Freezable
    Protected Overrides Function CreateInstanceCore() As Freezable
        Return New BindingProxy()
    End Function
    Public Shared ReadOnly DataProperty As DependencyProperty =
        DependencyProperty.Register("Data", GetType(Object), GetType(BindingProxy), New FrameworkPropertyMetadata(Nothing))

    Public Property Data() As Object
        Get
            Return GetValue(DataProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(DataProperty, value)
        End Set
    End Property
End Class
