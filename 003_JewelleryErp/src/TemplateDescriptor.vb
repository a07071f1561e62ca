''' <summary>
''' Describes a selectable template by its code, name, description and Type.
''' </summary>
Public Class TemplateDescriptor
    Public Property Code As String = ""
    Public Property Name As String = ""
    Public Property Description As String = ""
    Public Property TemplateType As Type
End Class
