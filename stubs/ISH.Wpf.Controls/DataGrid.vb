' Stand-in for the grid of the "ISH.Wpf.Controls" assembly (namespace ISH.Wpf.Controls): only
' the members that the Auftrag.Core sources use. It inherits WPF's own DataGrid and hands on to it.
Option Strict On

Imports System.Windows.Controls

Namespace ISH.Wpf.Controls

    ''' <summary>Which part of the grid an edit command acts on (same values as WPF's enum).</summary>
    Public Enum DataGridEditingUnit
        Row = 1
    End Enum

    ''' <summary>Arguments of <see cref="DataGrid.RowEditEnding"/>; Cancel is handed back to WPF.</summary>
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

    ''' <summary>Arguments of <see cref="DataGrid.CellEditEnding"/>; its handlers read none of them.</summary>
    Public Class DataGridCellEditEndingEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' Arguments of <see cref="DataGrid.AutoGeneratingColumn"/>; Column and Cancel are handed
    ''' back to WPF.
    ''' </summary>
    Public Class DataGridAutoGeneratingColumnEventArgs
        Inherits EventArgs

        Private ReadOnly m_Inner As System.Windows.Controls.DataGridAutoGeneratingColumnEventArgs

        Public Sub New(inner As System.Windows.Controls.DataGridAutoGeneratingColumnEventArgs)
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

        Public Property Column As DataGridColumn
            Get
                Return m_Inner.Column
            End Get
            Set(value As DataGridColumn)
                m_Inner.Column = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' WPF's DataGrid whose RowEditEnding, CellEditEnding and AutoGeneratingColumn events carry
    ''' this assembly's argument types. Each is raised right after WPF's own event.
    ''' </summary>
    Public Class DataGrid
        Inherits System.Windows.Controls.DataGrid

        Public Shadows Event RowEditEnding As EventHandler(Of DataGridRowEditEndingEventArgs)
        Public Shadows Event CellEditEnding As EventHandler(Of DataGridCellEditEndingEventArgs)
        Public Shadows Event AutoGeneratingColumn As EventHandler(Of DataGridAutoGeneratingColumnEventArgs)

        Protected Overrides Sub OnRowEditEnding(e As System.Windows.Controls.DataGridRowEditEndingEventArgs)
            MyBase.OnRowEditEnding(e)
            RaiseEvent RowEditEnding(Me, New DataGridRowEditEndingEventArgs(e))
        End Sub

        Protected Overrides Sub OnCellEditEnding(e As System.Windows.Controls.DataGridCellEditEndingEventArgs)
            MyBase.OnCellEditEnding(e)
            RaiseEvent CellEditEnding(Me, New DataGridCellEditEndingEventArgs)
        End Sub

        Protected Overrides Sub OnAutoGeneratingColumn(e As System.Windows.Controls.DataGridAutoGeneratingColumnEventArgs)
            MyBase.OnAutoGeneratingColumn(e)
            RaiseEvent AutoGeneratingColumn(Me, New DataGridAutoGeneratingColumnEventArgs(e))
        End Sub

        Public Overloads Function CancelEdit(editingUnit As DataGridEditingUnit) As Boolean
            Return MyBase.CancelEdit(CType(CInt(editingUnit), System.Windows.Controls.DataGridEditingUnit))
        End Function
    End Class

    ''' <summary>This assembly's cell type. WPF's grid creates WPF cells unless a row template uses this one.</summary>
    Public Class DataGridCell
        Inherits System.Windows.Controls.DataGridCell
    End Class

End Namespace
