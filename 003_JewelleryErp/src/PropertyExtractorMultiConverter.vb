Imports System
Imports System.Data
Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Data

''' <summary> <b>Descripción General</b>
''' <para/> Convierte una propiedad con valores múltiples, extrae y muestra 
''' el valor de la propiedad especificada en el segundo ParameterMulti.
''' </summary>
Public Class PropertyExtractorMultiConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' values holds the record or object first and the field name second. The parameter "Secondary"
    ''' marks the second label. Every path returns a string.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Without both values there is nothing to look up.
        If values Is Nothing OrElse values.Length < 2 Then
            Return String.Empty
        End If

        Dim ObjGeneral = values(0)
        Dim ObjPropNombre = values(1)
        ' This is an exact match; any other parameter, or none, means the primary label.
        Dim IsSecondary As Boolean = (parameter?.ToString() = "Secondary")

        'Si la propiedad view no tiene asignada la propiedad element 
        'se devuelve un valor vacío.
        If ObjGeneral Is Nothing Then Return String.Empty

        'Si el objeto es un string devuelve el string en caso de que sea el primer label
        'y un valor vacío en caso de que sea el segundo label.
        'Este caso está pensadpara la columna de descripción del Datagrid 
        If TypeOf ObjGeneral Is String Then
            ' A plain string item fills only the primary label.
            If IsSecondary Then
                Return String.Empty
            Else
                Return ObjGeneral.ToString()
            End If
        End If

        ' A null name becomes "" so the empty check below covers both cases.
        Dim PropNombre As String = If(ObjPropNombre?.ToString(), "")

        'Si no hay texto en "text" o es null en el XAML, devuelve el 'valor original
        If String.IsNullOrEmpty(PropNombre) Then
            ' With no field name, the primary label shows the whole item's ToString and the
            ' secondary stays blank.
            Return If(IsSecondary, String.Empty, ObjGeneral.ToString())
        End If

        'Si recibe una cadena vacía "" solamente debe mostrarse el valor del label primario
        If IsSecondary AndAlso String.IsNullOrEmpty(PropNombre) Then
            Return String.Empty
        End If

        'Caso 1: Es un dataRowView
        If TypeOf ObjGeneral Is DataRowView Then
            Dim OrowView As DataRowView = DirectCast(ObjGeneral, DataRowView)

            'Si la PropNombre es un campo de la tabla de la que provienen los datos,
            'devuelve el valor del campo linkado.
            If OrowView.Row.Table.Columns.Contains(PropNombre) Then
                ' DBNull values and missing columns both show as "".
                Dim OResult = OrowView(PropNombre)
                Return If(OResult IsNot Nothing AndAlso Not IsDBNull(OResult), OResult.ToString(), String.Empty)
            End If

            'Si no encuentra en el datarowview la propiedad del propiedadnombre original
            're devuelve un vacío.
            Return String.Empty
        End If

        'Caso 2: Es una propiedad del objeto
        Dim OPropInfo As PropertyInfo = ObjGeneral.GetType().GetProperty(PropNombre)

        'Si la propiedad existe en caso 2
        'se devuelve el valor o un "" en caso de que el valor sea nulo.
        If OPropInfo IsNot Nothing Then
            ' Only public properties are found, matched by exact case. An exception thrown inside
            ' the getter propagates out of the converter wrapped in TargetInvocationException.
            Dim OValue As Object = OPropInfo.GetValue(ObjGeneral, Nothing)
            Return If(OValue IsNot Nothing, OValue.ToString(), String.Empty)
        End If

        ' Si no se encuentra la propiedad, retorna un valor vacío
        Return String.Empty
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
