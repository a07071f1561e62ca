' Wraps a labelled combo box as a reusable control whose label, item source, selection, selection
' paths, input height and combo box style are all held as dependency properties. Each CLR property
' only forwards to GetValue and SetValue on its registered field. Values set from XAML, styles,
' bindings or code therefore all land in the same store. Focus looks up the inner combo box by
' name, so it depends on InitializeComponent having run in the constructor.
Imports System.Collections
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class FormComboBox
    Inherits UserControl

    ' --- Dependency Properties (Public API) ---

    Public Shared ReadOnly LabelTextProperty As DependencyProperty =
        DependencyProperty.Register("LabelText", GetType(String), GetType(FormComboBox),
        New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Each registered name must equal its CLR wrapper's name without the Property suffix. XAML
    ''' setters and bindings go straight to the property system and skip the wrapper, so logic added
    ''' to a setter would not run for them.
    ''' </summary>
    Public Shared ReadOnly LabelStyleProperty As DependencyProperty =
        DependencyProperty.Register("LabelStyle", GetType(Style), GetType(FormComboBox),
        New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Thickness is a value type, so every read hands back its own copy of the zero default and no
    ''' instance can alter another's margin through it.
    ''' </summary>
    Public Shared ReadOnly LabelMarginProperty As DependencyProperty =
        DependencyProperty.Register("LabelMargin", GetType(Thickness), GetType(FormComboBox),
        New PropertyMetadata(New Thickness(0)))

    ''' <summary>
    ''' Typed as the non-generic IEnumerable, so any list, array, collection view or DataView can be
    ''' assigned.
    ''' </summary>
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
        DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(FormComboBox),
        New PropertyMetadata(Nothing))

    ' SelectedItem: enlazado en ambos sentidos por defecto
    Public Shared ReadOnly SelectedItemProperty As DependencyProperty =
        DependencyProperty.Register("SelectedItem", GetType(Object), GetType(FormComboBox),
        New FrameworkPropertyMetadata(Nothing,
            FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ' SelectedValue: enlazado en ambos sentidos por defecto
    Public Shared ReadOnly SelectedValueProperty As DependencyProperty =
        DependencyProperty.Register("SelectedValue", GetType(Object), GetType(FormComboBox),
        New FrameworkPropertyMetadata(Nothing,
            FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Both path properties default to an empty string and are kept as plain strings; nothing in
    ''' this class checks that they name a real member of the items.
    ''' </summary>
    Public Shared ReadOnly SelectedValuePathProperty As DependencyProperty =
        DependencyProperty.Register("SelectedValuePath", GetType(String), GetType(FormComboBox),
        New PropertyMetadata(String.Empty))

    Public Shared ReadOnly DisplayMemberPathProperty As DependencyProperty =
        DependencyProperty.Register("DisplayMemberPath", GetType(String), GetType(FormComboBox),
        New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Measured in WPF device-independent units (1/96 inch); 30 applies to every instance that does
    ''' not set it.
    ''' </summary>
    Public Shared ReadOnly InputHeightProperty As DependencyProperty =
        DependencyProperty.Register("InputHeight", GetType(Double), GetType(FormComboBox),
        New PropertyMetadata(30.0R))

    Public Shared ReadOnly ComboBoxStyleProperty As DependencyProperty =
        DependencyProperty.Register("ComboBoxStyle", GetType(Style), GetType(FormComboBox),
        New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Width of the label; the default NaN sizes it to its text.
    ''' </summary>
    Public Shared ReadOnly LabelWidthProperty As DependencyProperty =
        DependencyProperty.Register("LabelWidth", GetType(Double), GetType(FormComboBox),
        New PropertyMetadata(Double.NaN))

    ' --- Properties ---

    Public Property LabelText As String
        Get
            ' GetValue returns Object; the narrowing to String is implicit, and the registered
            ' type keeps the stored value a String, so it cannot fail.
            Return GetValue(LabelTextProperty)
        End Get
        Set(value As String)
            SetValue(LabelTextProperty, value)
        End Set
    End Property

    Public Property LabelWidth As Double
        Get
            ' Unboxes the stored Double, which is NaN unless set.
            Return GetValue(LabelWidthProperty)
        End Get
        Set(value As Double)
            SetValue(LabelWidthProperty, value)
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
            ' The registered type keeps this property from holding Nothing, so this branch only
            ' repeats the zero margin that is already the default.
            If v Is Nothing Then
                Return New Thickness(0)
            End If
            Return DirectCast(v, Thickness)
        End Get
        Set(value As Thickness)
            SetValue(LabelMarginProperty, value)
        End Set
    End Property

    Public Property ItemsSource As IEnumerable
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public Property SelectedItem As Object
        Get
            Return GetValue(SelectedItemProperty)
        End Get
        Set(value As Object)
            SetValue(SelectedItemProperty, value)
        End Set
    End Property

    Public Property SelectedValue As Object
        Get
            ' SelectedValue and SelectedItem are stored separately; this class does nothing to
            ' keep them consistent with each other.
            Return GetValue(SelectedValueProperty)
        End Get
        Set(value As Object)
            SetValue(SelectedValueProperty, value)
        End Set
    End Property

    Public Property SelectedValuePath As String
        Get
            Return GetValue(SelectedValuePathProperty)
        End Get
        Set(value As String)
            SetValue(SelectedValuePathProperty, value)
        End Set
    End Property

    Public Property DisplayMemberPath As String
        Get
            Return GetValue(DisplayMemberPathProperty)
        End Get
        Set(value As String)
            SetValue(DisplayMemberPathProperty, value)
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

    Public Property ComboBoxStyle As Style
        Get
            Return GetValue(ComboBoxStyleProperty)
        End Get
        Set(value As Style)
            SetValue(ComboBoxStyleProperty, value)
        End Set
    End Property

    ' --- Constructor ---

    Public Sub New()
        InitializeComponent()
    End Sub

    ' --- Public Methods ---

    Public Shadows Function Focus() As Boolean
        ' Because Focus is declared Shadows rather than Overrides, this redirection runs only
        ' through a FormComboBox-typed reference; a call through UIElement focuses the UserControl
        ' itself. DirectCast yields Nothing when no element has this name and throws if the
        ' element found is not a ComboBox.
        Dim combo = DirectCast(FindName("InnerComboBox"), ComboBox)
        If combo IsNot Nothing Then
            Return combo.Focus()
        End If
        ' Reached only when no element named InnerComboBox exists; it then focuses the UserControl
        ' instead.
        Return MyBase.Focus()
    End Function

End Class
