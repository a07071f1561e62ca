' Stand-in for MahApps.Metro.IconPacks' PackIconMaterial: a control carrying the icon Kind.
' It draws no glyph (a blank placeholder of the size the view gives it).
Public Class PackIconMaterial
    Inherits Control

    Public Shared ReadOnly KindProperty As DependencyProperty =
        DependencyProperty.Register("Kind", GetType(PackIconMaterialKind), GetType(PackIconMaterial),
                                    New PropertyMetadata(PackIconMaterialKind.None))

    Public Property Kind As PackIconMaterialKind
        Get
            Return CType(GetValue(KindProperty), PackIconMaterialKind)
        End Get
        Set(value As PackIconMaterialKind)
            SetValue(KindProperty, value)
        End Set
    End Property
End Class

' Stand-in for the element form <iconPacks:Material Kind="..."/> the views write: a Material icon.
Public Class Material
    Inherits PackIconMaterial
End Class
