' Wraps a labelled text box as a reusable control, with label, text, height, read-only, casing,
' length and style settings exposed as dependency properties that the CLR properties only forward
' to. Beyond plain storage it adds two behaviours on the inner box. Pressing Enter pushes pending
' text through the bindings at once. When Decimal is set, keystrokes that would not leave a number
' are refused before they reach the box. Focus and UpdateBinding find the inner box by name, while
' the input handler receives it as the event sender.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class FormTextBox
    Inherits UserControl

    ' --- Dependency Properties (Public API) ---

    Public Shared ReadOnly LabelTextProperty As DependencyProperty =
        DependencyProperty.Register("LabelText", GetType(String), GetType(FormTextBox),
        New PropertyMetadata(String.Empty))

    Public Shared ReadOnly LabelStyleProperty As DependencyProperty =
        DependencyProperty.Register("LabelStyle", GetType(Style), GetType(FormTextBox),
        New PropertyMetadata(Nothing))

    Public Shared ReadOnly LabelMarginProperty As DependencyProperty =
        DependencyProperty.Register("LabelMargin", GetType(Thickness), GetType(FormTextBox),
        New PropertyMetadata(New Thickness(0)))

    ''' <summary>
    ''' Because the default is an empty string, a new control reads an empty string rather than
    ''' Nothing, though a binding or caller can still store Nothing later.
    ''' </summary>
    Public Shared ReadOnly TextProperty As DependencyProperty =
        DependencyProperty.Register("Text", GetType(String), GetType(FormTextBox),
        New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Shared ReadOnly InputHeightProperty As DependencyProperty =
        DependencyProperty.Register("InputHeight", GetType(Double), GetType(FormTextBox),
        New PropertyMetadata(30.0R))

    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty =
        DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(FormTextBox),
        New PropertyMetadata(False))

    ''' <summary>
    ''' Only stored and exposed here; no code in this class reads it.
    ''' </summary>
    Public Shared ReadOnly ShowAsteriskProperty As DependencyProperty =
        DependencyProperty.Register("ShowAsterisk", GetType(Boolean), GetType(FormTextBox),
        New PropertyMetadata(False))

    Public Shared ReadOnly TextBoxStyleProperty As DependencyProperty =
        DependencyProperty.Register("TextBoxStyle", GetType(Style), GetType(FormTextBox),
        New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Uses the WPF CharacterCasing enum; Normal leaves typed letters unchanged.
    ''' </summary>
    Public Shared ReadOnly CharacterCasingProperty As DependencyProperty =
            DependencyProperty.Register("CharacterCasing", GetType(CharacterCasing),
            GetType(FormTextBox), New PropertyMetadata(CharacterCasing.Normal))

    ''' <summary>
    ''' When True, only a number can be typed: digits and one decimal separator, with a leading
    ''' minus sign if NegativeValues allows it.
    ''' </summary>
    Public Shared ReadOnly DecimalProperty As DependencyProperty =
        DependencyProperty.Register("Decimal", GetType(Boolean), GetType(FormTextBox),
        New PropertyMetadata(False))

    ''' <summary>
    ''' Defaults to True, so a Decimal box accepts a leading minus until this is set to False. It
    ''' has no effect while Decimal is False.
    ''' </summary>
    Public Shared ReadOnly NegativeValuesProperty As DependencyProperty =
        DependencyProperty.Register("NegativeValues", GetType(Boolean), GetType(FormTextBox),
        New PropertyMetadata(True))

    ''' <summary>
    ''' Passed to the inner TextBox; 0 means no limit.
    ''' </summary>
    Public Shared ReadOnly MaxLengthProperty As DependencyProperty =
        DependencyProperty.Register("MaxLength", GetType(Integer), GetType(FormTextBox),
        New PropertyMetadata(0))

    ' --- Properties ---

    Public Property ShowAsterisk As Boolean
        Get
            Return GetValue(ShowAsteriskProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowAsteriskProperty, value)
        End Set
    End Property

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
            If v Is Nothing Then
                Return New Thickness(0)
            End If
            Return DirectCast(v, Thickness)
        End Get
        Set(value As Thickness)
            SetValue(LabelMarginProperty, value)
        End Set
    End Property

    Public Property Text As String
        Get
            Return GetValue(TextProperty)
        End Get
        Set(value As String)
            SetValue(TextProperty, value)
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

    Public Property IsReadOnly As Boolean
        Get
            Return GetValue(IsReadOnlyProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsReadOnlyProperty, value)
        End Set
    End Property

    Public Property CharacterCasing As CharacterCasing
        Get
            ' CType unboxes the stored enum; the registered type guarantees it is a
            ' CharacterCasing.
            Return CType(GetValue(CharacterCasingProperty), CharacterCasing)
        End Get
        Set(value As CharacterCasing)
            SetValue(CharacterCasingProperty, value)
        End Set
    End Property

    Public Property TextBoxStyle As Style
        Get
            Return GetValue(TextBoxStyleProperty)
        End Get
        Set(value As Style)
            SetValue(TextBoxStyleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Brackets escape Decimal, a Visual Basic keyword, so the property can keep that name;
    ''' unqualified uses inside the class must also write [Decimal].
    ''' </summary>
    Public Property [Decimal] As Boolean
        Get
            Return GetValue(DecimalProperty)
        End Get
        Set(value As Boolean)
            SetValue(DecimalProperty, value)
        End Set
    End Property

    Public Property NegativeValues As Boolean
        Get
            Return GetValue(NegativeValuesProperty)
        End Get
        Set(value As Boolean)
            SetValue(NegativeValuesProperty, value)
        End Set
    End Property

    Public Property MaxLength As Integer
        Get
            Return GetValue(MaxLengthProperty)
        End Get
        Set(value As Integer)
            SetValue(MaxLengthProperty, value)
        End Set
    End Property

    ' --- Constructor ---

    Public Sub New()
        InitializeComponent()
    End Sub

    ' --- Public Methods ---

    Public Shadows Function Focus() As Boolean
        ' DirectCast yields Nothing if no element has this name and throws if the element found is
        ' not a TextBox. Because Focus is declared Shadows, this runs only through a
        ' FormTextBox-typed reference.
        Dim txt = DirectCast(FindName("InnerTextBox"), TextBox)
        If txt IsNot Nothing Then
            Return txt.Focus()
        End If
        Return MyBase.Focus()
    End Function

    ''' <summary>
    ''' Forces pending text outward in two steps: first the inner TextBox's own Text binding, then
    ''' this control's Text binding. The order matters when the inner box is bound to this control's
    ''' Text. The first push refreshes Text, so the second carries the latest typed value rather
    ''' than the previous one. Either step is skipped when its binding is absent.
    ''' </summary>
    Public Sub UpdateBinding()
        Dim txt = DirectCast(FindName("InnerTextBox"), TextBox)
        If txt IsNot Nothing Then
            Dim be = txt.GetBindingExpression(TextBox.TextProperty)
            If be IsNot Nothing Then be.UpdateSource()
        End If
        Dim expression = GetBindingExpression(TextProperty)
        If expression IsNot Nothing Then expression.UpdateSource()
    End Sub

    ' --- Event Handlers ---

    Private Sub InnerTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Only Enter commits the text. e.Handled is left unset, so the key still reaches the
        ' TextBox and any later listeners.
        If e.Key = Key.Enter Then
            UpdateBinding()
        End If
    End Sub

    ''' <summary>
    ''' With Decimal set, typing that would not leave a number (as far as typed) is refused.
    ''' </summary>
    Private Sub InnerTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' Without Decimal, every character passes unchecked.
        If Not [Decimal] Then Return
        Dim txt = DirectCast(sender, TextBox)
        ' Builds the text as it would be after this keystroke, with the selected run replaced by
        ' the typed text. Example: Text 12.5 with the 2 selected (start 1, length 1) and 7 typed
        ' gives 17.5.
        Dim proposed = txt.Text.Remove(txt.SelectionStart, txt.SelectionLength).Insert(txt.SelectionStart, e.Text)
        ' Takes the separator from the current culture, so where the separator is a comma, typing
        ' a period is refused.
        Dim separator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        ' With NegativeValues set and a period separator, the pattern is ^-?\d*(\.\d*)?$. It
        ' accepts partial entries such as an empty box, a lone minus, 5. or .5, and refuses a
        ' second separator or a minus anywhere but first. Regex.Escape keeps the separator
        ' literal.
        Dim pattern = "^" & If(NegativeValues, "-?", "") & "\d*(" & System.Text.RegularExpressions.Regex.Escape(separator) & "\d*)?$"
        ' Setting Handled to True stops the character from being inserted; a match lets it
        ' through.
        e.Handled = Not System.Text.RegularExpressions.Regex.IsMatch(proposed, pattern)
    End Sub

End Class
