''' <summary>
''' The editable ComboBox the purchase grid edits a category with: typing narrows the list to the
''' matching entries (ComboBoxTextBehavior.FilterOnText).
''' </summary>
Public Class SearchComboBoxEditor
    Inherits ComboBox

    Public Sub New()
        ComboBoxTextBehavior.SetFilterOnText(Me, True)
    End Sub

End Class
