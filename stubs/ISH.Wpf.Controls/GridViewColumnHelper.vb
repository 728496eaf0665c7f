' Stand-in for the column helper of the "ISH.Wpf.Controls" assembly (namespace ISH.Wpf.Common):
' only the members that the Auftrag.Core sources use.
Option Strict On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace ISH.Wpf.Common

    Public NotInheritable Class GridViewColumnHelper

        Private Sub New()
        End Sub

        ''' <summary>A display name stored on a column (attached property).</summary>
        Private Shared ReadOnly DisplayNameProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("DisplayName", GetType(Object), GetType(GridViewColumnHelper), New PropertyMetadata(Nothing))

        Public Shared Sub SetDisplayName(column As DataGridColumn, value As Object)
            If column Is Nothing Then Throw New ArgumentNullException(NameOf(column))
            column.SetValue(DisplayNameProperty, value)
        End Sub

        ''' <summary>
        ''' The path of the column's binding (for a combo box column: its SelectedValue,
        ''' SelectedItem or Text binding), else its SortMemberPath, else "".
        ''' </summary>
        Public Shared Function GetBindingPath(column As DataGridColumn) As String
            If column Is Nothing Then Return ""
            Dim candidates As BindingBase() = {}
            Dim bound = TryCast(column, DataGridBoundColumn)
            If bound IsNot Nothing Then candidates = {bound.Binding}
            Dim combo = TryCast(column, DataGridComboBoxColumn)
            If combo IsNot Nothing Then candidates = {combo.SelectedValueBinding, combo.SelectedItemBinding, combo.TextBinding}
            For Each candidate In candidates
                Dim b = TryCast(candidate, Binding)
                If b IsNot Nothing AndAlso b.Path IsNot Nothing AndAlso Not String.IsNullOrEmpty(b.Path.Path) Then Return b.Path.Path
            Next
            Return If(column.SortMemberPath, "")
        End Function

    End Class

End Namespace
