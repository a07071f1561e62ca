Imports System.Windows.Media.Effects

Namespace Common

    ''' <summary>
    ''' A card: a white panel with rounded corners, inner spacing and a light shadow around its
    ''' content. Values set on the element replace these defaults.
    ''' </summary>
    Public Class Card
        Inherits Border

        Public Sub New()
            Background = Brushes.White
            CornerRadius = New CornerRadius(4)
            Padding = New Thickness(8)
            Effect = New DropShadowEffect With {.BlurRadius = 6, .ShadowDepth = 1, .Opacity = 0.2}
        End Sub

    End Class

End Namespace
