''' <summary>
''' A node of the template tree over one template row: a catalogue, a template or an element.
''' </summary>
Public Class MyTreeViewItem
    Inherits TreeViewItem

    Public ReadOnly Property ItemDataRow As DataRowView

    ''' <summary>
    ''' The position number, e.g. "2.1.4"; a move sets the new number here before the row.
    ''' </summary>
    Public Property PosNrGes As String

    Public Sub New(row As DataRowView)
        ItemDataRow = row
        PosNrGes = row("POS_NR_GES").ToString
        Header = PosNrGes & " - " & Text
    End Sub

    Public ReadOnly Property Text As String
        Get
            Return ItemDataRow("TEXT1").ToString
        End Get
    End Property

    Public ReadOnly Property IsElement As Boolean
        Get
            Return ISH.BLL.FMCommon.CheckDBNull(ItemDataRow("IsElement"), False)
        End Get
    End Property

    Public ReadOnly Property IsKatalog As Boolean
        Get
            Return ISH.BLL.FMCommon.CheckDBNull(ItemDataRow("IsKatalog"), False)
        End Get
    End Property

End Class
