' Stand-in for the column types of the "ISH.Wpf.Controls" assembly (namespace ISH.Wpf.Controls)
' that the Auftrag.Core XAML names. Each inherits the fitting WPF column.
Option Strict On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace ISH.Wpf.Controls

    ''' <summary>A text column (WPF's DataGridTextColumn).</summary>
    Public Class DataGridTextColumn
        Inherits System.Windows.Controls.DataGridTextColumn
    End Class

    ''' <summary>A text column (WPF's DataGridTextColumn).</summary>
    Public Class ExtendedTextBoxColumn
        Inherits System.Windows.Controls.DataGridTextColumn
    End Class

    ''' <summary>A combo box column with a fixed item list (WPF's DataGridComboBoxColumn).</summary>
    Public Class FixedComboBoxColumn
        Inherits DataGridComboBoxColumn
    End Class

    ''' <summary>A template column (WPF's DataGridTemplateColumn).</summary>
    Public Class DataGridTemplateColumn
        Inherits System.Windows.Controls.DataGridTemplateColumn
    End Class

    ''' <summary>
    ''' A bound date column: shows the value as a short date and edits it with a DatePicker.
    ''' </summary>
    Public Class DateColumn
        Inherits DataGridBoundColumn

        Protected Overrides Function GenerateElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Dim text As New TextBlock With {.Margin = New Thickness(2, 0, 2, 0), .VerticalAlignment = VerticalAlignment.Center}
            Dim b = TryCast(Binding, Binding)
            If b IsNot Nothing Then
                text.SetBinding(TextBlock.TextProperty, New Binding With {
                    .Path = b.Path, .Mode = BindingMode.OneWay, .StringFormat = "d",
                    .Converter = b.Converter, .ConverterParameter = b.ConverterParameter})
            End If
            Return text
        End Function

        Protected Overrides Function GenerateEditingElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Dim picker As New DatePicker
            If Binding IsNot Nothing Then picker.SetBinding(DatePicker.SelectedDateProperty, Binding)
            Return picker
        End Function
    End Class

End Namespace
