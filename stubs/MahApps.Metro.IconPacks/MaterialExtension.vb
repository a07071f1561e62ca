' Stand-in for MahApps.Metro.IconPacks' markup forms {iconPacks:Material Kind=...} and
' {iconPacks:MaterialDesign Kind=...}: each gives a (blank) Material icon of that Kind.
' The real MaterialDesign pack has its own kind list; here it shares PackIconMaterialKind.
Public Class MaterialExtension
    Inherits MarkupExtension

    Public Property Kind As PackIconMaterialKind

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return New PackIconMaterial With {.Kind = Kind}
    End Function
End Class

Public Class MaterialDesignExtension
    Inherits MarkupExtension

    Public Property Kind As PackIconMaterialKind

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return New PackIconMaterial With {.Kind = Kind}
    End Function
End Class
