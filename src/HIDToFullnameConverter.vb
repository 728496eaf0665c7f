Imports System.Windows.Data
''' <summary>
''' WPF binding value converter built on ISH.BLL.DataConverterBase whose Convert returns a fixed
''' string for any input, while ConvertBack returns Nothing, so it only serves one-way bindings.
''' </summary>
Public Class HIDToFullnameConverter
    Inherits ISH.BLL.DataConverterBase
    Implements IValueConverter

    ''' <summary>
    ''' Overridable, so a subclass can supply its own conversion and still be the binding's
    ''' IValueConverter.
    ''' </summary>
    Public Overridable Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Return "test"
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' One-way converter. ConvertBack returns Nothing, so bindings using it must not write
        ' back.
        Return Nothing
    End Function
End Class
