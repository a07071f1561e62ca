' Wraps a labelled date picker as a reusable control. Label text, style and margin, a nullable
' selected date, input height and date picker style are all exposed as dependency properties. Each
' CLR property only forwards to GetValue and SetValue on its registered field, so values set from
' XAML, styles, bindings or code all share one store.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class FormDatePicker
    Inherits UserControl

    ' --- Dependency Properties (Public API) ---

    Public Shared ReadOnly LabelTextProperty As DependencyProperty =
        DependencyProperty.Register("LabelText", GetType(String), GetType(FormDatePicker),
        New PropertyMetadata(String.Empty))

    Public Shared ReadOnly LabelStyleProperty As DependencyProperty =
        DependencyProperty.Register("LabelStyle", GetType(Style), GetType(FormDatePicker),
        New PropertyMetadata(Nothing))

    Public Shared ReadOnly LabelMarginProperty As DependencyProperty =
        DependencyProperty.Register("LabelMargin", GetType(Thickness), GetType(FormDatePicker),
        New PropertyMetadata(New Thickness(0)))

    ' BindsTwoWayByDefault: WPF sabe sincronizar el control con el ViewModel
    Public Shared ReadOnly SelectedDateProperty As DependencyProperty =
        DependencyProperty.Register("SelectedDate", GetType(Date?), GetType(FormDatePicker),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Uses the same 30-unit default as the combo box and text box controls, so the three line up
    ''' in height unless one is overridden.
    ''' </summary>
    Public Shared ReadOnly InputHeightProperty As DependencyProperty =
        DependencyProperty.Register("InputHeight", GetType(Double), GetType(FormDatePicker),
        New PropertyMetadata(30.0R))

    Public Shared ReadOnly DatePickerStyleProperty As DependencyProperty =
        DependencyProperty.Register("DatePickerStyle", GetType(Style), GetType(FormDatePicker),
        New PropertyMetadata(Nothing))

    ' --- Properties ---

    Public Property LabelText As String
        Get
            Return GetValue(LabelTextProperty)
        End Get
        Set(value As String)
            SetValue(LabelTextProperty, value)
        End Set
    End Property

    Public Property LabelStyle As Style
        Get
            Return GetValue(LabelStyleProperty)
        End Get
        Set(value As Style)
            SetValue(LabelStyleProperty, value)
        End Set
    End Property

    Public Property LabelMargin As Thickness
        Get
            Dim v = GetValue(LabelMarginProperty)
            ' Falls back to a zero margin, which matches the registered default.
            If v Is Nothing Then Return New Thickness(0)
            Return DirectCast(v, Thickness)
        End Get
        Set(value As Thickness)
            SetValue(LabelMarginProperty, value)
        End Set
    End Property

    Public Property SelectedDate As Date?
        Get
            ' DirectCast to Date? accepts both a boxed Date and null, so Nothing here means no
            ' date has been picked.
            Return DirectCast(GetValue(SelectedDateProperty), Date?)
        End Get
        Set(value As Date?)
            ' Assigning Nothing clears the date, returning the property to its default state.
            SetValue(SelectedDateProperty, value)
        End Set
    End Property

    Public Property InputHeight As Double
        Get
            Return GetValue(InputHeightProperty)
        End Get
        Set(value As Double)
            SetValue(InputHeightProperty, value)
        End Set
    End Property

    Public Property DatePickerStyle As Style
        Get
            Return GetValue(DatePickerStyleProperty)
        End Get
        Set(value As Style)
            SetValue(DatePickerStyleProperty, value)
        End Set
    End Property

    ' --- Constructor ---

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
