' Shows cost values with a comma decimal separator and dot thousands grouping. Edited text is
' converted back to a comma-decimal string without grouping. Both directions parse with
' NumberStyles.Number and a custom NumberFormatInfo. Values that are DBNull or cannot be parsed
' pass through unchanged, and so does empty text on the way back.
Imports System.Windows.Data
Imports System.Globalization

Public Class TarifKostenStringDecimalConverter
    Implements IValueConverter

    Public Overridable Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        'formatierung und verrechnung mit . und , . WICHTIG!! Trennungen und keine tausendtrennung !!
        Dim myNumberFormatInfo As New NumberFormatInfo()
        myNumberFormatInfo.NumberDecimalSeparator = ","
        myNumberFormatInfo.NumberGroupSeparator = "."
        Dim myNumberStyles As NumberStyles = NumberStyles.Number
        Dim outvalue As Decimal
        If Not IsDBNull(value) AndAlso Decimal.TryParse(value, myNumberStyles, myNumberFormatInfo, outvalue) Then
            ' Whole numbers get no decimals and all others get two: 1234 becomes "1.234", and
            ' "1234,567" becomes "1.234,57".
            myNumberFormatInfo.NumberDecimalDigits = If(outvalue Mod 1 = 0, 0, 2)
            Return outvalue.ToString("N", myNumberFormatInfo)
        Else
            Return value
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        'formatierung und verrechnung mit . und , . WICHTIG!! Trennungen und keine tausendtrennung !!
        Dim inFormatInfo As New NumberFormatInfo()
        inFormatInfo.NumberDecimalSeparator = ","
        inFormatInfo.NumberGroupSeparator = "."
        Dim outFormatInfo As New NumberFormatInfo()
        outFormatInfo.NumberDecimalSeparator = ","
        outFormatInfo.NumberGroupSeparator = ""
        Dim myNumberStyles As NumberStyles = NumberStyles.Number

        Dim outvalue As Decimal
        ' Dots are read as grouping and commas as decimals, so "1.234,50" parses to 1234.50.
        If Not IsDBNull(value) AndAlso value <> String.Empty AndAlso Decimal.TryParse(value, myNumberStyles, inFormatInfo, outvalue) Then
            ' With no format string, the general format is used, which applies the comma and never
            ' inserts grouping. 1234.50 therefore returns "1234,50".
            Return outvalue.ToString(outFormatInfo)
        Else
            Return value
        End If
    End Function
End Class
