' Stand-in for the WPF Toolkit assembly "WPFToolkit" (namespace Microsoft.Windows.Controls):
' only the grid members that the Auftrag.Core sources use. Everything else is WPF's own
' System.Windows.Controls.DataGrid, which these types inherit and hand on to.
Option Strict On

Imports System.Windows.Controls

Namespace Microsoft.Windows.Controls

    ''' <summary>Which part of the grid an edit command acts on (same values as WPF's enum).</summary>
    Public Enum DataGridEditingUnit
        Row = 1
    End Enum

    ''' <summary>
    ''' Arguments of <see cref="DataGrid.RowEditEnding"/>. Wraps WPF's arguments, so Cancel is
    ''' handed straight back to the grid.
    ''' </summary>
    Public Class DataGridRowEditEndingEventArgs
        Inherits EventArgs

        Private ReadOnly m_Inner As System.Windows.Controls.DataGridRowEditEndingEventArgs

        Public Sub New(inner As System.Windows.Controls.DataGridRowEditEndingEventArgs)
            If inner Is Nothing Then Throw New ArgumentNullException(NameOf(inner))
            m_Inner = inner
        End Sub

        Public Property Cancel As Boolean
            Get
                Return m_Inner.Cancel
            End Get
            Set(value As Boolean)
                m_Inner.Cancel = value
            End Set
        End Property
    End Class

    ''' <summary>WPF's DataGrid with the toolkit's RowEditEnding event and CancelEdit overload.</summary>
    Public Class DataGrid
        Inherits System.Windows.Controls.DataGrid

        ''' <summary>Raised after WPF's own RowEditEnding; setting Cancel cancels WPF's edit end.</summary>
        Public Shadows Event RowEditEnding As EventHandler(Of DataGridRowEditEndingEventArgs)

        Protected Overrides Sub OnRowEditEnding(e As System.Windows.Controls.DataGridRowEditEndingEventArgs)
            MyBase.OnRowEditEnding(e)
            RaiseEvent RowEditEnding(Me, New DataGridRowEditEndingEventArgs(e))
        End Sub

        Public Overloads Function CancelEdit(editingUnit As DataGridEditingUnit) As Boolean
            Return MyBase.CancelEdit(CType(CInt(editingUnit), System.Windows.Controls.DataGridEditingUnit))
        End Function
    End Class

    ''' <summary>The toolkit's cell type. WPF's grid creates WPF cells unless a row template uses this one.</summary>
    Public Class DataGridCell
        Inherits System.Windows.Controls.DataGridCell
    End Class

End Namespace
