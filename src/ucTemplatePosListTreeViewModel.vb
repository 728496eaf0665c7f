Imports System.Collections.ObjectModel
Imports DOX.Framework.Core
Imports Microsoft.Practices.Prism.Commands
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

''' <summary>
''' The template catalogues as a tree of MyTreeViewItems, with the rows of the selected node in
''' TemplatePos. Changed template rows go back to the host unless the view model is read-only.
''' </summary>
Public Class ucTemplatePosListTreeViewModel
    Inherits ViewModelBase

    Private m_ReadOnly As Boolean
    Private m_Templates As DataTable
    Private m_TemplatePos As DataView
    Private m_SelectedItem As MyTreeViewItem
    Private m_SelectedRow As DataRowView
    Private m_SaveButtonEnabled As Boolean

    ''' <summary>
    ''' While False, edited rows are not handed to the host as they change.
    ''' </summary>
    Public m_AcceptChanges As Boolean = True

    ''' <summary>
    ''' True while TreeViewDragDropUpdate gets a new item rather than a moved one.
    ''' </summary>
    Public m_NewItemInsert As Boolean

    Public Event OnOKEvent As EventHandler

    Public Property DialogResult As Nullable(Of Boolean)

    Public ReadOnly Property MyTreeViewItems As New ObservableCollection(Of MyTreeViewItem)

    Public ReadOnly Property CommandOK As New DelegateCommand(Of Object)(Sub(p) CloseDialog(True))

    Public ReadOnly Property CommandCancel As New DelegateCommand(Of Object)(Sub(p) CloseDialog(False))

    Public Sub New(ds As TORTERIODataSource, isReadOnly As Boolean)
        m_ds = ds
        m_ReadOnly = isReadOnly

        ' The catalogue rows carry the template columns and head the tree; their template rows
        ' are loaded into one table that TemplatePos filters.
        Dim kataloge As DataTable = FMAuftragsverwaltung.SelectTemplatePosKatalog(ds, String.Empty)
        m_Templates = kataloge.Clone
        For Each katalog As DataRow In kataloge.Rows
            m_Templates.Merge(FMAuftragsverwaltung.SelectTemplatePos(ds, katalog("KATALOG_UID")))
        Next
        If Not m_Templates.Columns.Contains("IsSelected") Then m_Templates.Columns.Add("IsSelected", GetType(Boolean))
        m_Templates.AcceptChanges()
        m_TemplatePos = New DataView(m_Templates, "1 = 0", "POS_NR_GES", DataViewRowState.CurrentRows)

        For Each katalog As DataRowView In kataloge.DefaultView
            Dim root As New MyTreeViewItem(katalog)
            MyTreeViewItems.Add(root)
            ' Sorted by number, each parent comes before its children: "2.1" hangs under "2".
            Dim nodes As New Dictionary(Of String, MyTreeViewItem)
            For Each template As DataRowView In New DataView(m_Templates, "KATALOG_UID = '" & katalog("KATALOG_UID").ToString.Replace("'", "''") & "'", "POS_NR_GES", DataViewRowState.CurrentRows)
                Dim node As New MyTreeViewItem(template)
                Dim parentNr As String = If(node.PosNrGes.Contains("."), node.PosNrGes.Substring(0, node.PosNrGes.LastIndexOf(".")), "")
                If nodes.ContainsKey(parentNr) Then nodes(parentNr).Items.Add(node) Else root.Items.Add(node)
                nodes(node.PosNrGes) = node
            Next
        Next

        AddHandler m_Templates.RowChanged, AddressOf OnTemplateRowChanged
    End Sub

    Public ReadOnly Property TemplatePos As DataView
        Get
            Return m_TemplatePos
        End Get
    End Property

    ''' <summary>
    ''' Shows the rows of the selected node and of all nodes below it.
    ''' </summary>
    Public Property SelectedItem As MyTreeViewItem
        Get
            Return m_SelectedItem
        End Get
        Set(value As MyTreeViewItem)
            m_SelectedItem = value
            If value Is Nothing Then
                m_TemplatePos.RowFilter = "1 = 0"
            Else
                Dim katalog As String = "KATALOG_UID = '" & value.ItemDataRow("KATALOG_UID").ToString.Replace("'", "''") & "'"
                Dim nr As String = value.PosNrGes.Replace("'", "''")
                m_TemplatePos.RowFilter = If(value.IsKatalog, katalog, katalog & " AND (POS_NR_GES = '" & nr & "' OR POS_NR_GES LIKE '" & nr & ".*')")
            End If
            OnPropertyChanged("SelectedItem")
        End Set
    End Property

    Public WriteOnly Property DGSelectionChanged As Object
        Set(value As Object)
            m_SelectedRow = TryCast(value, DataRowView)
        End Set
    End Property

    Public Property SaveButtonEnabled As Boolean
        Get
            Return m_SaveButtonEnabled
        End Get
        Set(value As Boolean)
            m_SaveButtonEnabled = value
            OnPropertyChanged("SaveButtonEnabled")
        End Set
    End Property

    ''' <summary>
    ''' The rows checked with IsSelected, in every catalogue.
    ''' </summary>
    Public ReadOnly Property SelectedTemplatePos As DataView
        Get
            Return New DataView(m_Templates, "IsSelected = True", "POS_NR_GES", DataViewRowState.CurrentRows)
        End Get
    End Property

    ''' <summary>
    ''' Takes a moved item, or with m_NewItemInsert a new one, and hands its row to the host.
    ''' </summary>
    Public WriteOnly Property TreeViewDragDropUpdate As MyTreeViewItem
        Set(value As MyTreeViewItem)
            value.ItemDataRow.EndEdit()
            WriteBack()
        End Set
    End Property

    ''' <summary>
    ''' Deletes the item's rows and those of all items below it. A catalogue is not deleted.
    ''' </summary>
    Public WriteOnly Property DeleteItems As MyTreeViewItem
        Set(value As MyTreeViewItem)
            If value Is Nothing OrElse value.IsKatalog Then Return
            If TypeOf value.Parent Is MyTreeViewItem Then CType(value.Parent, MyTreeViewItem).Items.Remove(value)
            DeleteRows(value)
            WriteBack()
        End Set
    End Property

    Private Sub DeleteRows(item As MyTreeViewItem)
        For Each child As MyTreeViewItem In item.Items
            DeleteRows(child)
        Next
        item.ItemDataRow.Row.Delete()
    End Sub

    ''' <summary>
    ''' Shows the item's children in number order, opened, and selects the item if asked.
    ''' </summary>
    Public Sub SetMyTreeViewItems(item As MyTreeViewItem, selectItem As Boolean)
        item.Items.SortDescriptions.Clear()
        item.Items.SortDescriptions.Add(New ComponentModel.SortDescription("PosNrGes", ComponentModel.ListSortDirection.Ascending))
        item.IsExpanded = True
        item.IsSelected = selectItem
    End Sub

    Private Sub OnTemplateRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If m_AcceptChanges AndAlso e.Action = DataRowAction.Change Then WriteBack()
    End Sub

    Private Sub WriteBack()
        If m_ReadOnly Then Return
        Dim changes As DataTable = m_Templates.GetChanges()
        If changes Is Nothing Then Return
        FMAuftragsverwaltung.SaveTemplatePos(m_ds, changes)
        m_Templates.AcceptChanges()
        SaveButtonEnabled = False
    End Sub

    Private Sub CloseDialog(result As Boolean)
        DialogResult = result
        RaiseEvent OnOKEvent(Me, EventArgs.Empty)
    End Sub

End Class
