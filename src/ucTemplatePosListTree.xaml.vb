' Code-behind for a WPF view that shows template positions twice: as a tree grouped under
' catalogue nodes (trvItems) and as a data grid of rows (dgTemplate). Grid and tree selections,
' cell edits and deletions are forwarded to a view model that is taken from the DataContext and
' also published as the "DataContextProxy" resource for XAML bindings. New positions are created
' from the context menu or by dragging one tree item onto another. Both paths write a dotted
' number into POS_NR_GES and its parts into POS_NR_EB0 to POS_NR_EB4, add a MyTreeViewItem under
' the target, and then pass that item to the view model through TreeViewDragDropUpdate followed by
' SetMyTreeViewItems. While rows are edited, the view model's m_AcceptChanges and m_NewItemInsert
' flags are switched around these calls.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports DOX.Framework.Core
Imports ISH.Wpf.Controls

''' <summary>
''' Interaktionslogik für ucTemplatePosListTree.xaml
''' </summary>
Public Class ucTemplatePosListTree

    ''' <summary>
    ''' Stays Nothing until a DataContext of the view model type arrives, which is why several
    ''' handlers check it before using it.
    ''' </summary>
    Private _ViewModel As ucTemplatePosListTreeViewModel

    ''' <summary>
    ''' Assigned from DataContextChanged; the handlers below read this property rather than the
    ''' DataContext itself.
    ''' </summary>
    Public Property ViewModel() As ucTemplatePosListTreeViewModel
        Get
            Return _ViewModel
        End Get
        Set(ByVal Value As ucTemplatePosListTreeViewModel)
            _ViewModel = Value
        End Set
    End Property

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    ''' <summary>
    ''' Writes True into IsSelected for every row highlighted in the grid; rows that are not
    ''' highlighted keep their current value.
    ''' </summary>
    Private Sub MnuSetSelected_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        For Each dr As DataRowView In Me.dgTemplate.SelectedItems
            dr("IsSelected") = True
        Next

    End Sub

    ''' <summary>
    ''' Counterpart of MnuSetSelected_Click: writes False into IsSelected for the highlighted rows
    ''' only.
    ''' </summary>
    Private Sub MnuResetSelected_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        For Each dr As DataRowView In Me.dgTemplate.SelectedItems
            dr("IsSelected") = False
        Next

    End Sub

    ''' <summary>
    ''' Passes only the grid's current SelectedItem to the view model, a single row even when
    ''' several are highlighted, and does nothing before a view model is present.
    ''' </summary>
    Private Sub DgTemplate_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)

        If Not ViewModel Is Nothing Then
            ViewModel.DGSelectionChanged = dgTemplate.SelectedItem
        End If

    End Sub

    ''' <summary>
    ''' The cast expects the tree to hold MyTreeViewItem objects; a cleared selection reaches the
    ''' view model as Nothing.
    ''' </summary>
    Private Sub TreeView_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))

        If Not ViewModel Is Nothing Then
            Dim myItem As MyTreeViewItem = CType(Me.trvItems.SelectedItem, MyTreeViewItem)
            ViewModel.SelectedItem = myItem
        End If

    End Sub

    ''' <summary>
    ''' Only a non-null value of the view model type is taken, so any other DataContext leaves the
    ''' previous ViewModel and proxy in place. TryFindResource also searches ancestor and
    ''' application resources, so a proxy found higher up gets its DataContext replaced rather than
    ''' a local one being added.
    ''' </summary>
    Private Sub ucTemplatePosListTree_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        'store the ViewModel if needed
        If e.NewValue IsNot Nothing AndAlso TypeOf e.NewValue Is ucTemplatePosListTreeViewModel Then
            Me.ViewModel = DirectCast(e.NewValue, ucTemplatePosListTreeViewModel)
            'ensure we have a resource to access the view model from XAML binding
            Dim res = DirectCast(Me.TryFindResource("DataContextProxy"), FrameworkElement)
            If res Is Nothing Then
                res = New FrameworkElement() With {.DataContext = Me.ViewModel}
                Me.Resources.Add("DataContextProxy", res)
            Else
                res.DataContext = Me.ViewModel
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables saving as soon as any cell edit in the grid ends.
    ''' </summary>
    Private Sub DgTemplate_CellEditEnding(sender As Object, e As System.Windows.Controls.DataGridCellEditEndingEventArgs)
        If Not ViewModel Is Nothing Then
            ViewModel.SaveButtonEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Adds a template at the top of the selected node's catalogue.
    ''' </summary>
    Private Sub MnuAddRoot_Click(sender As Object, e As RoutedEventArgs)
        ' Climbs from the selected node through Parent until it reaches a catalogue node. If
        ' nothing is selected or no ancestor is a catalogue, katalog ends as Nothing and
        ' AddTemplateItem returns without adding.
        Dim katalog As MyTreeViewItem = ViewModel?.SelectedItem
        Do While katalog IsNot Nothing AndAlso Not katalog.IsKatalog
            katalog = TryCast(katalog.Parent, MyTreeViewItem)
        Loop
        AddTemplateItem(katalog)
    End Sub

    ''' <summary>
    ''' Adds the new template directly under the selected node, whether that node is a catalogue or
    ''' a template.
    ''' </summary>
    Private Sub MnuAddSubNode_Click(sender As Object, e As RoutedEventArgs)
        AddTemplateItem(ViewModel?.SelectedItem)
    End Sub

    ''' <summary>
    ''' Adds a template row below target, built like the copy that drag and drop makes and
    ''' numbered after target's last child, e.g. "2.1.3" as the third child of "2.1".
    ''' </summary>
    Private Sub AddTemplateItem(target As MyTreeViewItem)
        ' With no target there is nothing to add to, and no row is created.
        If target Is Nothing Then Return
        ' The number counts existing children and does not read their numbers. For example, a
        ' catalogue with four children gives "5", because a catalogue contributes no prefix.
        Dim result As String = If(target.IsKatalog, "", target.PosNrGes.Replace(".", "-") & "-") & (target.Items.Count + 1)
        ' BeginEdit keeps the new row in edit state while its columns are filled below.
        Dim tmpRowView As DataRowView = ViewModel.TemplatePos.AddNew
        tmpRowView.BeginEdit()
        tmpRowView("IsKatalog") = False
        tmpRowView("IsElement") = True
        ' The catalogue UID is copied from the target, so the new template stays in its parent's
        ' catalogue, which the drop handler also requires for moves.
        tmpRowView("KATALOG_UID") = target.ItemDataRow("KATALOG_UID").ToString
        ' A fresh GUID gives the row its own identity. The drop handler compares this UID to tell
        ' the dragged item apart from the target.
        tmpRowView("TEMPLATE_POS_UID") = System.Guid.NewGuid.ToString
        tmpRowView("POS_NR_GES") = result.Replace("-", ".")
        ' Splitting on "-" gives one part per level, e.g. "2-1-3" gives "2", "1", "3". These fill
        ' POS_NR_EB0 to POS_NR_EB2, and EB3 and EB4 are set to empty; levels past the fifth are
        ' not written.
        Dim strArray() As String = result.Split("-")
        For i As Integer = 0 To 4
            tmpRowView("POS_NR_EB" & i) = If(i < strArray.Length, strArray(i), String.Empty)
        Next

        ' The tree item is attached under the target before the view model is told.
        ' m_NewItemInsert is True only while TreeViewDragDropUpdate and SetMyTreeViewItems run and
        ' is reset right after.
        Dim newTreeItm As New MyTreeViewItem(tmpRowView)
        target.Items.Add(newTreeItm)
        ViewModel.m_NewItemInsert = True
        ViewModel.TreeViewDragDropUpdate = newTreeItm
        ViewModel.SetMyTreeViewItems(target, False)
        ViewModel.m_NewItemInsert = False
    End Sub

    ''' <summary>
    ''' Toggles IsSelected on each highlighted row: DBNull or True becomes False, and False becomes
    ''' True. m_AcceptChanges is off for the loop and turned back on after it.
    ''' </summary>
    Private Sub CheckBox_Click(sender As Object, e As RoutedEventArgs)
        ViewModel.m_AcceptChanges = False
        For Each dr As DataRowView In Me.dgTemplate.SelectedItems
            If IsDBNull(dr("IsSelected")) OrElse dr("IsSelected") Then
                dr("IsSelected") = False
            Else
                dr("IsSelected") = True
            End If
        Next
        ViewModel.m_AcceptChanges = True
    End Sub

    ''' <summary>
    ''' Grid cell mouse-down: on an already selected cell the event is marked handled unless the
    ''' row's IsRoot is True. A DBNull IsRoot counts as not root. Unselected cells always pass the
    ''' event on.
    ''' </summary>
    Private Sub FrameworkElement_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        Dim Cell As System.Windows.Controls.DataGridCell = sender
        If Not Cell Is Nothing AndAlso Cell.IsSelected Then
            Dim dr As DataRowView = Cell.DataContext
            If Not IsDBNull(dr("IsRoot")) AndAlso dr("IsRoot") Then
                e.Handled = False
            Else
                e.Handled = True
            End If
        End If
    End Sub

#Region "Drag and Drop"

    ''' <summary>
    ''' Tree item under the pointer when the left button went down. It becomes the drag payload, and
    ''' mouse up clears it.
    ''' </summary>
    Private m_DragItem As MyTreeViewItem
    ''' <summary>
    ''' Press point in tree coordinates, used for the drag threshold in trvItems_MouseMove.
    ''' </summary>
    Private m_DragPos As Point

    ''' <summary>
    ''' Hit-tests the point, then climbs the visual tree with GetParent until it meets a
    ''' MyTreeViewItem. It returns Nothing when nothing is hit, when the top is passed, or when
    ''' GetParent throws, as it does for elements that are not visuals.
    ''' </summary>
    Private Function GetItemAtPosition(ByVal source As Visual, ByVal pos As Point) As MyTreeViewItem
        Dim hitResult As Object = System.Windows.Media.VisualTreeHelper.HitTest(source,
        pos)
        If hitResult Is Nothing Then
            Return Nothing
        Else
            Dim element As Object = hitResult.VisualHit
            Dim found As Boolean = False
            Do Until found
                If TypeOf element Is MyTreeViewItem Then
                    found = True
                    Return element
                End If
                Try
                    If Not element Is Nothing Then
                        element = VisualTreeHelper.GetParent(element)
                    Else
                        Return Nothing
                    End If
                Catch ex As Exception
                    Return Nothing
                End Try
            Loop
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Hooked to PreviewMouseDown, so the press position and item are recorded as the tunnelling
    ''' event reaches the tree, before its items handle the click.
    ''' </summary>
    Private Sub trvItems_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles trvItems.PreviewMouseDown
        If (e.LeftButton = MouseButtonState.Pressed) Then
            m_DragPos = e.GetPosition(sender)
            m_DragItem = Me.GetItemAtPosition(sender, m_DragPos)
        End If
    End Sub

    ''' <summary>
    ''' Clearing the item stops a later move with the button still down from starting a drag.
    ''' </summary>
    Private Sub trvItems_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles trvItems.MouseUp
        m_DragItem = Nothing
    End Sub

    ''' <summary>
    ''' A drag starts only after moving more than 3 units on either axis. For example, a press at
    ''' (10,10) followed by a move to (14,11) starts one, while a move to (12,12) does not.
    ''' DoDragDrop carries the MyTreeViewItem itself, which trvItems_Drop reads back by type.
    ''' </summary>
    Private Sub trvItems_MouseMove(sender As Object, e As MouseEventArgs) Handles trvItems.MouseMove
        Try
            If ((e.LeftButton = MouseButtonState.Pressed) AndAlso (m_DragItem IsNot Nothing)) Then
                Dim pos As Point = e.GetPosition(sender)
                If ((Math.Abs((m_DragPos.X - pos.X)) > 3) _
                            OrElse (Math.Abs((m_DragPos.Y - pos.Y)) > 3)) Then
                    DragDrop.DoDragDrop(Me.trvItems,
                    m_DragItem,
                    DragDropEffects.Move Or DragDropEffects.Copy)
                End If
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(DOX.Framework.Core.TypeEdit), "Fehler beim Drag/Drop Vorgang.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' A drop is acted on only when all of these hold: the dragged item is an element, its
    ''' TEMPLATE_POS_UID differs from the target's, it has no children, and it is in the target's
    ''' catalogue. The user must also confirm. Dropping an item on itself does nothing and shows no
    ''' message. Holding Ctrl copies the item; otherwise it moves.
    ''' </summary>
    Private Sub trvItems_Drop(sender As Object, e As DragEventArgs) Handles trvItems.Drop
        Try
            ViewModel.m_AcceptChanges = False
            Dim droppedTreeItm As MyTreeViewItem = CType(e.Data.GetData(GetType(MyTreeViewItem)), MyTreeViewItem)
            Dim AllowCopy As Boolean = True

            If Not droppedTreeItm Is Nothing Then
                Dim target As MyTreeViewItem = Me.GetItemAtPosition(sender, e.GetPosition(sender))
                If Not target Is Nothing Then
                    If droppedTreeItm.IsElement Then 'Only Template can drop
                        If droppedTreeItm.ItemDataRow("TEMPLATE_POS_UID").ToString <> target.ItemDataRow("TEMPLATE_POS_UID").ToString Then
                            If droppedTreeItm.Items.Count = 0 Then 'only "Vorlage" can drop
                                If droppedTreeItm.ItemDataRow("KATALOG_UID").ToString = target.ItemDataRow("KATALOG_UID").ToString Then 'Drop in the same catalog
                                    If MsgBox("Wollen Sie das Item nach " & target.Text & " verschieben? ", MsgBoxStyle.Information + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                        ' Taken before any change, because a move detaches the
                                        ' item from this parent.
                                        Dim parentNode As MyTreeViewItem = CType(droppedTreeItm.Parent, MyTreeViewItem)

                                        ' The new position, dash-separated, is the target's number
                                        ' plus "-" plus the last character of the dragged item's
                                        ' PosNrGes; on a catalogue that character alone. For
                                        ' example, target "2.1" and item "3.4" give "2-1-4".
                                        Dim result As String = target.PosNrGes
                                        Dim ch As Char = droppedTreeItm.PosNrGes.Chars(droppedTreeItm.PosNrGes.Length - 1)
                                        result = If(target.IsKatalog, "", result.Replace(".", "-") & "-") & ch

                                        Dim same_pos As Boolean = False
                                        Dim cur_last As String = ""

                                        ' Each child's dotted PosNrGes is compared with dots as
                                        ' dashes, so "2-1-4" matches the child "2.1.4". cur_last
                                        ' ends as the last child's number, dash-separated.
                                        Dim check_txt As String = result.Replace(".", "-")
                                        ' cur_last only matters when same_pos is set, which needs
                                        ' at least one child, so only the loop's value is ever
                                        ' used below.
                                        If target.Items.Count > 0 Then
                                            For Each sameLevelTreeView As MyTreeViewItem In target.Items
                                                If sameLevelTreeView.PosNrGes.Replace(".", "-") = check_txt Then
                                                    same_pos = True
                                                End If
                                                cur_last = sameLevelTreeView.PosNrGes.Replace(".", "-")
                                            Next
                                        Else
                                            cur_last = 1
                                        End If

                                        ' If the computed number is already used by a child of the
                                        ' target, the user can take the number after the last
                                        ' child instead. Declining clears AllowCopy and ends the
                                        ' drop with no change.
                                        If same_pos = True Then
                                            If MsgBox("Diese Vorlage existiert schon! Wollen Sie eine neue anlegen?", MsgBoxStyle.Information + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                                ' Only the final character is taken as a digit and
                                                ' raised by one. For example, "2-1-4" becomes
                                                ' "2-1-5".
                                                Dim lastDigit As String = cur_last.Chars(cur_last.Length - 1)
                                                Dim nextNumber As Integer = Integer.Parse(lastDigit)
                                                nextNumber = nextNumber + 1
                                                result = cur_last.Remove(cur_last.Length - 1)
                                                result &= nextNumber
                                            Else
                                                AllowCopy = False
                                            End If
                                        End If

                                        If AllowCopy Then
                                            ' Without Ctrl the item itself moves. It is detached
                                            ' from its old parent, renumbered, and its existing
                                            ' DataRow is rewritten in place before it is re-added
                                            ' under the target.
                                            If Not e.KeyStates.HasFlag(DragDropKeyStates.ControlKey) Then 'Just Drag
                                                parentNode.Items.Remove(droppedTreeItm)

                                                droppedTreeItm.PosNrGes = result.Replace("-", ".")
                                                ' Headers read as "number - text", so the header
                                                ' must be rebuilt after PosNrGes changes.
                                                droppedTreeItm.Header = droppedTreeItm.PosNrGes & " - " & droppedTreeItm.Text

                                                Dim strArray() As String

                                                strArray = result.Split("-")
                                                Dim i As Integer = 0
                                                For Each element As String In strArray
                                                    droppedTreeItm.ItemDataRow("POS_NR_EB" & i) = element
                                                    i += 1
                                                Next
                                                ' Blanks the remaining POS_NR_EB columns up to index
                                                ' 4, so parts left from a deeper old number do not
                                                ' linger.
                                                Do While i <= 4
                                                    droppedTreeItm.ItemDataRow("POS_NR_EB" & i) = String.Empty
                                                    i += 1
                                                Loop

                                                droppedTreeItm.ItemDataRow("POS_NR_GES") = droppedTreeItm.PosNrGes

                                                target.Items.Add(droppedTreeItm)
                                                ViewModel.TreeViewDragDropUpdate = droppedTreeItm
                                                ViewModel.SetMyTreeViewItems(target, False)
                                            Else 'Duplicate

                                                ' With Ctrl, a new row first takes every value of
                                                ' the dragged row through ItemArray. Catalogue, kind
                                                ' flags, UID and number are then overwritten, so the
                                                ' copy gets its own identity and position and the
                                                ' original row is untouched.
                                                Dim tmpRowView As DataRowView = ViewModel.TemplatePos.AddNew
                                                tmpRowView.BeginEdit()
                                                tmpRowView.Row.ItemArray = droppedTreeItm.ItemDataRow.Row.ItemArray

                                                tmpRowView("IsKatalog") = False
                                                tmpRowView("IsElement") = True
                                                tmpRowView("KATALOG_UID") = target.ItemDataRow("KATALOG_UID").ToString
                                                tmpRowView("TEMPLATE_POS_UID") = System.Guid.NewGuid.ToString

                                                tmpRowView("POS_NR_GES") = result.Replace("-", ".")
                                                Dim strArray() As String

                                                strArray = result.Split("-")
                                                Dim i As Integer = 0
                                                For Each element As String In strArray
                                                    tmpRowView("POS_NR_EB" & i) = element
                                                    i += 1
                                                Next
                                                Do While i <= 4
                                                    tmpRowView("POS_NR_EB" & i) = String.Empty
                                                    i += 1
                                                Loop

                                                Dim newTreeItm As New MyTreeViewItem(tmpRowView)
                                                newTreeItm.Header = newTreeItm.PosNrGes & " - " & newTreeItm.Text

                                                target.Items.Add(newTreeItm)

                                                ViewModel.m_NewItemInsert = True
                                                ViewModel.TreeViewDragDropUpdate = newTreeItm
                                                ViewModel.SetMyTreeViewItems(target, False)
                                                ViewModel.m_NewItemInsert = False
                                            End If
                                        End If
                                    End If
                                Else
                                    MsgBox("Diese Vorlage kann nicht in einen anderen Katalog versetzt werden.", MsgBoxStyle.Information)
                                End If
                            Else
                                MsgBox("Eine Vorlage mit unterliegenden Vorlagen kann nicht verschoben werden.", MsgBoxStyle.Information)
                            End If
                        End If
                    ElseIf droppedTreeItm.IsKatalog Then 'Catalog cannot be dragdroped
                        MsgBox("Diese Vorlage kann nicht verschoben werden.", MsgBoxStyle.Information)
                    ElseIf droppedTreeItm.Items.Count Then 'Template with children cannot be dragdroped
                        MsgBox("Eine Vorlage mit unterliegenden Vorlagen kann nicht verschoben werden.", MsgBoxStyle.Information)
                    End If
                End If
            End If
            ' m_AcceptChanges is turned back on after a normal drop and also in the error path
            ' below.
            ViewModel.m_AcceptChanges = True
        Catch ex As Exception
            ViewModel.m_AcceptChanges = True
            ISH.LogHandler.ShowError(GetType(ucTemplatePosListTree), "Fehler beim Drag&Drop!", ex)
        End Try

    End Sub

#End Region

#Region "TreeView ContextMenu"

    ''' <summary>
    ''' Hands the selected tree item, or Nothing, to the view model's DeleteItems.
    ''' </summary>
    Private Sub MnuDeleteNode_Click(sender As Object, e As RoutedEventArgs)
        ViewModel.DeleteItems = ViewModel.SelectedItem
    End Sub

#End Region

    ''' <summary>
    ''' Handles the grid's own cell-edit-ending event type, with the same effect as
    ''' DgTemplate_CellEditEnding.
    ''' </summary>
    Private Sub dgTemplate_CellEditEnding_1(sender As Object, e As ISH.Wpf.Controls.DataGridCellEditEndingEventArgs)
        If Not ViewModel Is Nothing Then
            ViewModel.SaveButtonEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Refresh re-reads the tree's items and UpdateLayout runs a layout pass at once, so changed
    ''' headers and numbers become visible; no data is written here.
    ''' </summary>
    Private Sub MnuSave_Click(sender As Object, e As RoutedEventArgs)
        Me.trvItems.Items.Refresh()
        Me.trvItems.UpdateLayout()
    End Sub

    ''' <summary>
    ''' Public form of the same refresh, for callers outside the view.
    ''' </summary>
    Public Sub RefreshTreeItems()
        Me.trvItems.Items.Refresh()
        Me.trvItems.UpdateLayout()
    End Sub

End Class
