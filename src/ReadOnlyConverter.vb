''' <summary>
''' Umkehrung der Logik des EditableConverters
''' </summary>
Public Class ReadOnlyConverter
    Inherits EditableConverter
    ''' <summary>
    ''' Negates every result of the base converter, so a row without an ID yields False, which is
    ''' not read-only.
    ''' </summary>
    Public Overrides Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object
        Return Not MyBase.Convert(value, targetType, parameter, culture)
    End Function
End Class
