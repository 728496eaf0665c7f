' Handles the sub-orders and documents of the order being edited: creating, deleting, opening and
' bulk re-statusing sub-orders, picking persons for person fields, and opening the document dialog
' for an order or one of its positions. Sub-orders live in SelectionSubAuftraege, whose rows are
' saved through the data-source helpers using the current user's ID. Opening a sub-order pushes
' the current order onto Auftrag2EditHistory and swaps the edit layout, so it must happen after
' any save the user asked for. Document counts are read back after the dialog closes so the shown
' counts follow what the user added or removed.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports TORTERIO.BLL.FMAuftragsverwaltung
Imports TORTERIO.BLL.FMCommon
Imports TORTERIO.BLL.FMDocuments
Imports RKVView.BLL
Imports TORTERIO.Wpf.Common
Imports TORTERIO.BLL.DRARALIO
Imports TORTERIOPlugIn
Imports Microsoft.Practices.Prism.Commands

Partial Public Class AuftragEditViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Builds a new sub-order under the current order, fills it from the parent according to the
    ''' area's copy setting, saves it, and opens it for editing.
    ''' </summary>
    Private Sub OnNewSubAuftrag(param As Object)
        Dim row_subauftrag As DataRow = GetNextAuftrag(DataSource, Nothing, Nothing, Nothing, Auftrag2Edit("ID"))

        ' Defaults are set and accepted first; the area's NewStatus then overrides StatusNum, for
        ' example 10 becomes 20 when NewStatus is 20, while 0 or less keeps 10.
        row_subauftrag("ParentID") = Auftrag2Edit("ID")
        row_subauftrag("Kurztitel") = "Subauftrag"

        row_subauftrag("StatusNum") = 10
        row_subauftrag("Bereich") = Auftrag2Edit("Bereich")
        row_subauftrag("Auftraggeber") = Auftrag2Edit("Auftraggeber")


        row_subauftrag.AcceptChanges()
        Dim newStatus As Integer = GetBereichAssignedKey(DataSource, "NewStatus", "StatusNum", CInt(Auftrag2Edit("Bereich")))
        If newStatus > 0 Then
            row_subauftrag("StatusNum") = newStatus
        End If

        ' Without a loaded sub-order list nothing is copied, saved or opened here.
        If SelectionSubAuftraege IsNot Nothing Then
            Dim subAuftragListRow As DataRow
            subAuftragListRow = SelectionSubAuftraege.Table.NewRow

            ' Only columns that also exist in the list table are copied, so the list row gets the
            ' new ID and the final StatusNum.
            For Each col As DataColumn In row_subauftrag.Table.Columns
                If SelectionSubAuftraege.Table.Columns.Contains(col.ColumnName) Then
                    subAuftragListRow(col.ColumnName) = row_subauftrag.Item(col.ColumnName)
                End If
            Next
            ' Nothing means copy nothing from the parent, an empty string means copy every parent
            ' column, and anything else is a semicolon list such as "Standort;;Kosten", which
            ' yields Standort and Kosten.
            Dim copyColumns = CopyValuesToSubAuftrag(DataSource, CInt(Auftrag2Edit("Bereich")))

            If copyColumns IsNot Nothing Then
                If copyColumns = String.Empty Then
                    For Each col As DataColumn In Auftrag2Edit.Row.Table.Columns
                        ' Names are lowercased before the check, so m_NotCopyColumns is matched by
                        ' lowercase names, and excluded columns are skipped in both modes.
                        If Not m_NotCopyColumns.Contains(col.ColumnName.ToLower) Then
                            If SelectionSubAuftraege.Table.Columns.Contains(col.ColumnName) Then
                                subAuftragListRow(col.ColumnName) = Auftrag2Edit(col.ColumnName)
                            End If
                        End If
                    Next
                Else
                    For Each col As String In copyColumns.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                        If Not m_NotCopyColumns.Contains(col.ToLower) Then
                            ' A listed name is copied only when both the parent table and the list
                            ' table have it; other names are ignored silently.
                            If SelectionSubAuftraege.Table.Columns.Contains(col) AndAlso Auftrag2Edit.Row.Table.Columns.Contains(col) Then
                                subAuftragListRow(col) = Auftrag2Edit(col)
                            End If
                        End If
                    Next
                End If

                ' This is a substring test on the lowercased list, so any listed name that
                ' contains "_assignedhid" also triggers the assignment. It uses the
                ' sub-order's ID that was copied into subAuftragListRow above.
                If copyColumns = String.Empty OrElse copyColumns.ToLower.Contains("_AssignedHID".ToLower) Then
                    If Auftrag2Edit.Row.Table.Columns.Contains("_AssignedHID") AndAlso Auftrag2Edit("_AssignedHID").ToString <> String.Empty Then
                        AssignHID(DataSource, CInt(subAuftragListRow("ID")), CStr(Auftrag2Edit("_AssignedHID")), "", "")
                    End If
                End If
            End If

            ' The row is added and accepted before saving, and the last row of the view is then
            ' taken as the new sub-order to open.
            SelectionSubAuftraege.Table.Rows.Add(subAuftragListRow)
            SelectionSubAuftraege.Table.AcceptChanges()
            Dim rowView_subauftrag As DataRowView = SelectionSubAuftraege.Item(SelectionSubAuftraege.Count - 1)

            SaveAuftrag(DataSource, subAuftragListRow, DRARALIOSecurityProvider.CurrentUser.ID)
            OnEditSubAuftrag(rowView_subauftrag)
        End If

    End Sub

    ''' <summary>
    ''' A parent without an ID has not been saved yet, so there is nothing to link the new
    ''' sub-order's ParentID to.
    ''' </summary>
    Private Function OnCanNewSubAuftrag(param As Object) As Boolean
        Return m_Auftrag2Edit IsNot Nothing AndAlso Not IsDBNull(m_Auftrag2Edit("ID"))
    End Function

    Public ReadOnly Property CommandDeleteSubAuftrag As DelegateCommand(Of Object)
        Get
            Return m_CommandDeleteSubAuftrag
        End Get
    End Property

    ''' <summary>
    ''' The sub-order is marked deleted through the host at once and leaves the list, so a later
    ''' save neither stores nor deletes it again.
    ''' </summary>
    Private Sub OnDeleteSubAuftrag(param As Object)
        Dim rowView As DataRowView = TryCast(param, DataRowView)
        If rowView Is Nothing Then Return
        ' A row without an ID was never stored, so it is only removed from the list.
        If Not IsDBNull(rowView("ID")) Then
            MarkDeleted(m_DataSource, rowView("ID"), DRARALIOSecurityProvider.CurrentUser.ID, True)
        End If
        ' The flag is off while the row is deleted and accepted, so code that checks it does not
        ' treat the removal as a user edit; AcceptChanges then drops the deleted row from the
        ' table.
        m_EnableSubAuftraegeRowChangedEvent = False
        rowView.Row.Delete()
        rowView.Row.AcceptChanges()
        m_EnableSubAuftraegeRowChangedEvent = True
    End Sub

    Private Function OnCanDeleteSubAuftrag(param As Object) As Boolean
        Return True
    End Function


    Public ReadOnly Property CommandShowPosDocuments As DelegateCommand(Of Object)
        Get
            Return m_CommandShowPosDocuments
        End Get
    End Property

    ''' <summary>
    ''' Opens the documents of one position, keyed by order number and position ID, then refreshes
    ''' that row's document count.
    ''' </summary>
    Private Sub OnShowPosDocuments(param As Object)

        Dim rowView As DataRowView = TryCast(param, DataRowView)
        Dim positionId As String = $"{Auftrag2Edit?("Auftragsnummer")}_{rowView?("ID")}"
        ' The pattern needs at least one character on each side of an underscore: "A100_7" passes,
        ' while "_7" (no order number) or "A100_" (no position ID) shows the error.
        If Not positionId Like "?*_?*" Then
            MessageBox.Show("Es können keine Dokumente zu dieser Position angezeigt werden. Wurde der Auftrag gespeichert?", "Fehler", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ' The position ID is passed as an extra attribute ID, and ShowDocuments adds the combined
        ' key as well.
        ShowDocuments(positionId, New String() {rowView?("ID").ToString})
        rowView("doccount") = GetDocumentCount(m_DataSource, positionId, rowView?("ID").ToString)
    End Sub

    Private Function OnCanShowPosDocuments(param As Object) As Boolean
        Return True
    End Function

    Public ReadOnly Property CommandEditSubAuftrag As DelegateCommand(Of Object)
        Get
            Return m_CommandEditSubAuftrag
        End Get
    End Property

    ''' <summary>
    ''' Opens the sub-order in param in place of the current order, after refreshing it if it is out
    ''' of date and after asking whether to save pending changes.
    ''' </summary>
    Private Sub OnEditSubAuftrag(param As Object)
        IsOpeningEdit = True
        Dim rowView As DataRowView
        If param IsNot Nothing AndAlso TypeOf param Is DataRowView Then
            rowView = DirectCast(param, DataRowView)
            Dim updateID As Object
            If Not IsDBNull(rowView.Item("ID")) Then
                ' If the row is out of date, the sub-orders are reloaded and param is replaced
                ' by the fresh row with the same ID. The filter assumes ID is numeric. A
                ' sub-order that is gone after the reload is not opened.
                If CheckDataChanged(m_DataSource, "ATV_Auftrag", "ID", rowView.Item("ID"), rowView.Item("CHDAT"), rowView.Item("CHUID")) IsNot Nothing Then
                    updateID = rowView.Item("ID")
                    LoadSubAuftraege()
                    Dim freshView As New DataView(m_SelectionSubAuftraege.Table, "ID = " & updateID, "", DataViewRowState.CurrentRows)
                    If freshView.Count = 0 Then
                        m_IsOpeningEdit = False
                        Return
                    End If
                    param = freshView.Item(0)

                End If
            End If

            ' Without pending changes No is assumed, so the sub-order opens without asking; Cancel
            ' leaves the current order open.
            Dim msgResult As MsgBoxResult = MsgBoxResult.No
            If CommandSaveOnly.CanExecute(String.Empty) Then
                msgResult = MsgBox("Möchten Sie Ihre Änderungen speichern?" & vbNewLine &
                           "Nicht gespeicherte Änderungen gehen beim Öffnen eines Subauftrages verloren.", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "Subauftrag bearbeiten...")
            End If
            If msgResult = MsgBoxResult.Yes Then CommandSaveOnly.Execute(String.Empty)
            If msgResult = MsgBoxResult.Yes Or msgResult = MsgBoxResult.No Then
                ' The current order goes onto the history stack before it is replaced, and the
                ' DataContext is cleared so the old bindings let go before the new row is set.
                Auftrag2EditHistory.Push(Auftrag2Edit)
                Auftrag2Edit = Nothing
                AuftragEdit.DataContext = Nothing
                Auftrag2Edit = CType(param, DataRowView)

                ' RejectChanges drops unsaved edits in the sub-order's row, so the editor starts
                ' from the stored values.
                Auftrag2Edit.Row.RejectChanges()
                Dim bereichID As Integer
                If param IsNot Nothing Then
                    bereichID = CInt(CType(param, DataRowView).Item("Bereich"))
                End If
                ' A sub-order with its own EditID gets that layout; otherwise the area's sub-order
                ' layout is built from Bereich.
                If Not IsDBNull(Auftrag2Edit("EditID")) Then
                    Dim newAuftragEdit As New AuftragEdit(m_DataSource, CInt(Auftrag2Edit("EditID")), m_InstanceID)
                    newAuftragEdit.LayoutRoot.Children.Clear()
                    AuftragEdit.LayoutRoot.Children.Clear()
                    AuftragEdit.LayoutRoot.Children.Add(newAuftragEdit.Edit)

                Else
                    Dim subAuftragEdit As New AuftragEdit(m_DataSource, bereichID, m_InstanceID, AuftragEdit.AuftragEditType.SubAuftrag)
                    subAuftragEdit.LayoutRoot.Children.Clear()
                    AuftragEdit.LayoutRoot.Children.Clear()
                    AuftragEdit.LayoutRoot.Children.Add(subAuftragEdit.Edit)

                End If
                CanEdit = CanEditAuftrag()
                ' Setting the DataContext back to this view model rebinds the new layout to the
                ' sub-order now in Auftrag2Edit.
                AuftragEdit.DataContext = Me
            End If
        End If
        m_IsOpeningEdit = False
    End Sub

    ''' <summary>
    ''' Used to set status to some subauftraege
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CommandSetStatus As DelegateCommand(Of Object)
        Get
            Return m_CommandSetStatus
        End Get
    End Property

    ''' <summary>
    ''' Sets the status in param on all selected sub-orders in two passes: every row is validated
    ''' first, and rows are changed and saved only when no row produced a message.
    ''' </summary>
    Private Sub OnSetStatus(param As Object)
        Dim progress As TORTERIO.WProgress = Nothing
        Try
            Dim rowViews() As DataRowView = (From c As DataRowView In SelectedSubAuftraege Select c).ToArray

            ' A progress window is shown only for more than five selected sub-orders, and it is
            ' closed on every path below.
            If SelectedSubAuftraege.Count > 5 Then
                progress = TORTERIO.WProgress.ShowProgress("Subaufträge werden werden validiert...")
                progress.Show()
            End If
            Dim validateCols As IEnumerable(Of ValidateableColumn) = Nothing
            Dim validateMsg As String = ""
            Dim refresh As Boolean = False
            For i As Integer = 0 To rowViews.Length - 1
                Dim rowView As DataRowView = rowViews(i)
                If progress IsNot Nothing Then
                    progress.Text = String.Format("Subauftrag {0}/{1} validiert...", i, rowViews.Length)
                End If
                If TypeOf rowView Is DataRowView Then
                    Dim level = GetLevelFromSubAuftrag(m_DataSource, CInt(rowView("ID")))

                    ' The columns to validate depend on the area, the sub-order's level and the
                    ' target status, so the same row can pass for one status and fail for another.
                    validateCols = GetBereichAssignValidateColumns(m_DataSource, CType(rowView("Bereich"), Integer), level, param)
                    AuftragValidation.ValidateAuftrag(rowView.Row, AdditionalData, validateCols)
                    If rowView.Row.HasErrors Then
                        validateMsg &= rowView.Item("Auftragsnummer") & ":" & vbNewLine
                        Dim errcols = rowView.Row.GetColumnsInError
                        For Each col As DataColumn In errcols
                            validateMsg &= rowView.Row.GetColumnError(col) & vbNewLine
                        Next
                    End If
                    ' Users whose group level is above 100 may not re-status a sub-order that is
                    ' already in a closed state.
                    If m_SecPolicy.GroupLevel > 100 AndAlso IsClosedState(CType(m_DataSource, TORTERIODataSource), CInt(rowView("StatusNum"))) Then
                        validateMsg &= rowView.Item("Auftragsnummer") & ": Der Subauftrag ist bereits abgeschlossen." & vbNewLine
                    End If
                    If Not IsDBNull(rowView.Item("ID")) Then
                        ' Out-of-date rows block the change and set refresh, so the list is
                        ' reloaded after the message.
                        If CheckDataChanged(m_DataSource, "ATV_Auftrag", "ID", rowView.Item("ID"), rowView.Item("CHDAT"), rowView.Item("CHUID")) IsNot Nothing Then
                            validateMsg &= rowView.Item("Auftragsnummer") & ": Der Subauftrag ist nicht aktuell." & vbNewLine
                            refresh = True
                        End If
                    End If
                End If
            Next i
            If validateMsg = String.Empty Then
                ' All saves share one transaction; an exception in any save rolls back every
                ' change made in this pass.
                m_DataSource.BeginTransaction()
                For i As Integer = 0 To rowViews.Length - 1
                    If progress IsNot Nothing Then
                        progress.Text = String.Format("Subauftrag {0}/{1} geändert...", i, rowViews.Length)
                    End If
                    Dim rowView As DataRowView = rowViews(i)
                    If TypeOf rowView Is DataRowView Then
                        With rowView.Row
                            .Item("StatusNum") = CInt(param)
                            SaveAuftragIgnorePM(m_DataSource, rowView.Row, DRARALIOSecurityProvider.CurrentUser.ID)
                        End With
                    End If
                Next
                ' Rows are accepted before the commit, so the list no longer shows them as
                ' changed.
                SelectionSubAuftraege.Table.AcceptChanges()
                m_DataSource.CommitTransaction()
                If progress IsNot Nothing Then
                    progress.Close()
                End If
            Else
                If progress IsNot Nothing Then
                    progress.Close()
                End If
                If refresh Then validateMsg &= "Die Subaufträge werden neu geladen."
                ' The trailing line break is trimmed so the message box ends on the last message.
                validateMsg = validateMsg.TrimEnd(Environment.NewLine.ToCharArray)
                MsgBox("Bei einem oder mehreren der ausgewählten Subaufträgen kann der Status leider nicht geändert werden." & vbNewLine &
                           validateMsg)
            End If

            If refresh Then
                LoadSubAuftraege()
            End If
        Catch ex As Exception
            If progress IsNot Nothing Then
                progress.Close()
            End If
            If m_DataSource.HasTransaction Then m_DataSource.RollbackTransaction()
            TORTERIO.LogHandler.ShowError(GetType(AuftragEditViewModel), "Fehler beim Ändern des Status.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' The command is enabled only while at least one sub-order is selected.
    ''' </summary>
    Private Function OnCanSetStatus(param As Object) As Boolean
        Return SelectedSubAuftraege IsNot Nothing AndAlso SelectedSubAuftraege.Count > 0
    End Function

    Public ReadOnly Property CommandSelectPerson As DelegateCommand(Of FrameworkElement)
        Get
            Return m_CommandSelectPerson
        End Get
    End Property

    Public ReadOnly Property CommandDocuments As DelegateCommand(Of String)
        Get
            Return m_CommandDocuments
        End Get
    End Property

    ''' <summary>
    ''' Lets the user pick persons for a person field. The element's Tag names the column, either as
    ''' "Column;Number", for example "Bearbeiter;3", or as a plain column name.
    ''' </summary>
    Private Sub OnSelectPerson(param As FrameworkElement)
        Dim rowView As DataRowView = Nothing
        If param.DataContext IsNot Nothing AndAlso TypeOf param.DataContext Is DataRowView Then
            rowView = CType(param.DataContext, DataRowView)
        End If
        ' Elements that are not bound to a row fall back to the order being edited.
        If rowView Is Nothing Then rowView = Auftrag2Edit
        Dim pnr As String = ""
        Dim selector As Persons.PersonSelector = Nothing
        If param.Tag.ToString.Contains(";") AndAlso param.Tag.ToString.Split(";"c).Length > 1 Then
            Dim tag = param.Tag.ToString.Split(";"c)
            pnr = CStr(If(IsDBNull(rowView(tag(0))), "", rowView(tag(0))))
            ' A stored value gets a trailing semicolon before it is handed to the selector, for
            ' example "P1;P2" becomes "P1;P2;"; empty stays empty.
            If Not pnr.EndsWith(";") AndAlso pnr <> String.Empty Then pnr &= ";"

            selector = New Persons.PersonSelector(pnr, CInt(tag(1)), m_DataSource, Persons.PersonSelector.FormContent.UserList, Persons.PersonSelector.FormInitialState.Normal, Persons.PersonSelector.ExternalActions.Hidden, Nothing)
            If selector.ShowSelector(Nothing) = Windows.Forms.DialogResult.OK Then
                rowView(tag(0)) = selector.PNRs
                ' The row is written directly rather than through the binding, so the text box is
                ' refreshed from its source afterwards.
                param.GetBindingExpression(TextBox.TextProperty).UpdateTarget()
            End If
        Else
            pnr = CStr(If(IsDBNull(rowView.Item(param.Tag)), "", rowView.Item(param.Tag)))
            If Not pnr.EndsWith(";") AndAlso pnr <> String.Empty Then pnr &= ";"

            ' Without a number in the Tag, Auftraggeber and Bearbeiter pass 1 to the selector and
            ' every other column passes 5.
            selector = New Persons.PersonSelector(pnr, If(param.Tag = "Auftraggeber" Or param.Tag = "Bearbeiter", 1, 5), m_DataSource, Persons.PersonSelector.FormContent.UserList, Persons.PersonSelector.FormInitialState.Normal, Persons.PersonSelector.ExternalActions.Hidden, Nothing)

            If selector.ShowSelector(Nothing) = Windows.Forms.DialogResult.OK Then
                rowView.Item(param.Tag) = selector.PNRs
                param.GetBindingExpression(TextBox.TextProperty).UpdateTarget()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the documents of the whole order, using its order number both as the key and as the
    ''' only extra attribute ID.
    ''' </summary>
    Private Sub OnDocuments(param As String)
        Dim id As String = Auftrag2Edit("Auftragsnummer").ToString
        ShowDocuments(id, New String() {id})

        Dim count As Integer = GetDocumentCount(m_DataSource, id)

        ' A count of 0 is written too, so deleting every document clears the shown count.
        If count >= 0 AndAlso Auftrag2Edit.Row.Table.Columns.Contains("DocCount") Then Auftrag2Edit("DocCount") = count
    End Sub

    ''' <summary>
    ''' Shows the document dialog for id. Category 2001 and its word are created first so the dialog
    ''' has them to file under, and the dialog is modal and disposed once it closes.
    ''' </summary>
    Private Sub ShowDocuments(id As String, extraIds As IEnumerable(Of String))
        CreateCategory(m_DataSource, "2001", "Auftragsverwaltung", "", "Auftragsverwaltung")
        CreateWord(m_DataSource, 2001, 1, "Auftragsverwaltung")
        Dim documentPath As String = TORTERIO.PropertyService.Get("RKVView.ATV.DocPath")
        ' Subscribers to GetATVDocPath receive the configured base path before it is combined with
        ' id to give the folder.
        RaiseEvent GetATVDocPath(documentPath)

        Dim defSch As String = GetBereichAssignedKeyType(m_DataSource, "DefaultSchlagwort", Integer.Parse(Auftrag2Edit("Bereich")))
        Dim modifyable As Boolean = True
        Dim allowDocumentsOnClosedAuftrag As Boolean = GetBereichAssignSetting(m_DataSource, "AllowDocumentsOnClosedAuftrag", Integer.Parse(Auftrag2Edit("Bereich")))
        ' Documents become read-only only when the order is in a closed state and the area's
        ' AllowDocumentsOnClosedAuftrag setting is off.
        If IsClosedState(CType(m_DataSource, TORTERIODataSource), CInt(Auftrag2Edit("StatusNum"))) AndAlso Not allowDocumentsOnClosedAuftrag Then
            modifyable = False
        End If

        ' Union removes duplicates: {"A100"} with id "A100" gives one entry, while {"7"} with id
        ' "A100_7" gives both.
        Dim extraAttributeIds As IEnumerable(Of String) = extraIds.Union(New String() {id})
        Dim form As New FDoc(DirectCast(m_DataSource, TORTERIODataSource), m_PluginManager, 2001, 1, id, modifyable, IO.Path.Combine(documentPath, id), extraAttributeIds, DocumentsExtraCatIds, DocumentsExtraWordIds)
        form.DocServerPath = DocServerLib.DocServer.SettingDocServerPath
        form.DocServerVerifyPath = DocServerLib.DocServer.SettingDocServerVerifyPath
        form.DocServerTimeOut = DocServerLib.DocServer.SettingDocServerTimeOut
        form.DocServerUse = DocServerLib.DocServer.SettingUseDocServer
        form.DefaultSchlagwort = defSch
        form.ShowDialog()
        form.Dispose()
    End Sub

    ''' <summary>
    ''' Documents need both an order number, used as the key, and an ID, which marks the order as
    ''' saved.
    ''' </summary>
    Private Function OnCanDocuments(param As String) As Boolean
        If Auftrag2Edit IsNot Nothing Then
            Return Not IsDBNull(Auftrag2Edit("Auftragsnummer")) AndAlso Not IsDBNull(Auftrag2Edit("ID"))
        Else
            Return False
        End If
    End Function

    Public ReadOnly Property CommandSelectStandort As DelegateCommand(Of String)
        Get
            Return m_CommandSelectStandort
        End Get
    End Property

End Class
