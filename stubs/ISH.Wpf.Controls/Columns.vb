' Stand-in for the column types of the "ISH.Wpf.Controls" assembly (namespace ISH.Wpf.Controls)
' that the Auftrag.Core XAML names. Each inherits the fitting WPF column.
Option Strict On

Imports System.Windows.Controls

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

    ''' <summary>A date column, shown and edited as text (WPF's DataGridTextColumn).</summary>
    Public Class DateColumn
        Inherits System.Windows.Controls.DataGridTextColumn
    End Class

End Namespace
