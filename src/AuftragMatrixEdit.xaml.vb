' Edits an order as a matrix of categories per hour. Each assigned winter-service usage gets two
' rows, and each row has 24 hour slots plus a blocked flag. When the data context becomes an
' AuftragEditViewModel, the DataContextChanged handler builds the grid table from the assigned
' usages, fills it from the order's existing positions and colours the cells by category.
' OnSetKategorie writes a chosen category into the selected cells, and the view model's Saving
' event runs OnSaving, which updates or inserts one position per filled slot. The grid's DataView
' is the state these steps share, so OnSaving needs the DataContextChanged handler to have filled
' it first.
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports Microsoft.Practices.Prism.Commands
Imports DOX.Framework.Core.ModuleLayers
Imports ISH.BLL
Imports ISH.PlugInLib
Partial Public Class AuftragMatrixEdit
    Inherits UserControl

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub
    ''' <summary>
    ''' Marks the position that stores a row's blocked flag. It is matched against the position's
    ''' Kurztitel when loading, and a flag is only shown as set if that position's Kategorie equals
    ''' KatGesperrtId.
    ''' </summary>
    Const KatGesperrtText As String = "{{GESPERRT}}"
    Const KatGesperrtId As Integer = -100

    ''' <summary>
    ''' The parameter is a category ID, or Nothing to clear the selected cells.
    ''' </summary>
    Public ReadOnly Property CommandSetKategorie As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnSetKategorie)


    Private Sub AuftragMatrixEdit_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub AuftragMatrixEdit_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Try
            ' The previous view model's save must no longer reach this control.
            Dim oldAv As AuftragEditViewModel = TryCast(e.OldValue, AuftragEditViewModel)
            If oldAv IsNot Nothing Then RemoveHandler oldAv.Saving, AddressOf OnSaving
            Dim av As AuftragEditViewModel = e.NewValue
            If av IsNot Nothing AndAlso av.Auftrag2Edit IsNot Nothing Then

                ' Removing the handler first keeps it from being attached twice if the same view
                ' model is assigned again.
                RemoveHandler av.Saving, AddressOf OnSaving
                AddHandler av.Saving, AddressOf OnSaving
                Dim dtMtxAssigneds As DataTable = WI.DBLayerWI.SelectWinterdienstByHID(av.DataSource, av.Auftrag2Edit.Item("_AssignedHID").ToString())
                ' The upper bound is evaluated once, from the original row count. Each insert
                ' shifts the rows, so index i always lands on an original row and its copy goes
                ' right after it. For example, rows A,B,C give i = 0,2,4 and end up as A, A@2, B,
                ' B@2, C, C@2.
                For i = 0 To dtMtxAssigneds.Rows.Count * 2 - 1 Step 2
                    Dim copyRow = dtMtxAssigneds.NewRow
                    copyRow.ItemArray = dtMtxAssigneds.Rows(i).ItemArray
                    With copyRow
                        .Item("NUTZUNG_NAME") = .Item("NUTZUNG_NAME") & "@2"
                        .Item("HID") = .Item("HID") & "@2"
                        .Item("NUTZUNG_DISPLAYNAME") = ""
                    End With
                    dtMtxAssigneds.Rows.InsertAt(copyRow, i + 1)
                Next
                For t As Integer = 0 To 23
                    ' Each hour t gets three columns: the category ID, its display text, and the
                    ' ID of the position that stores it. Right pads the hour to two digits: t=5
                    ' gives "005" and then "05".
                    dtMtxAssigneds.Columns.Add("ZEIT_" & Right("00" & t, 2), GetType(Integer))
                    dtMtxAssigneds.Columns.Add("KATTEXT_" & Right("00" & t, 2), GetType(String))
                    dtMtxAssigneds.Columns.Add("ATVPOSID_" & Right("00" & t, 2), GetType(Integer))
                Next

                dtMtxAssigneds.Columns.Add("GESPERRT", GetType(Boolean))
                dtMtxAssigneds.Columns.Add("ATVPOSID_GESPERRT", GetType(Integer))

                dtMtxAssigneds.Columns.Add("ROW_VISIBLE", GetType(Boolean))

                For Each row As DataRow In dtMtxAssigneds.Rows
                    ' Only usages with State 10 are shown at first. Rows that have a stored
                    ' position are made visible further down.
                    row.Item("ROW_VISIBLE") = row.Item("State") = 10
                    row.Item("GESPERRT") = False
                Next
                ' Sorting by NUTZUNG_NAME keeps each "@2" copy next to its original, as long as
                ' names are not prefixes of one another.
                Dim dvMtxAssigneds As New DataView(dtMtxAssigneds, "", "NUTZUNG_NAME", DataViewRowState.CurrentRows)

                Dim dtKats As DataTable = ISH.BLL.FMAuftragsverwaltung.GetKategorien(av.DataSource, CInt(av.Auftrag2Edit.Item("Bereich")), True)
                ' This empty-named row is skipped by the dictionary, the button filter and the
                ' cell style.
                dtKats.Rows.Add(DBNull.Value, "")


                Dim dic As New Dictionary(Of Integer, String)
                For Each rk As DataRow In dtKats.Rows
                    If rk.Item("Kategorie").ToString <> String.Empty Then
                        dic.Add(rk.Item("ID"), rk.Item("Kategorie"))
                    End If
                Next

                ' Puts a "clear" entry first in the button list. Its ID is null, which
                ' OnSetKategorie treats as removing the assignment.
                Dim rowloeschen As DataRow = dtKats.NewRow
                rowloeschen.Item("ID") = DBNull.Value
                rowloeschen.Item("Kategorie") = "zuweisung Löschen"
                rowloeschen.Item("IsPos") = True
                rowloeschen.Item("Color") = "#FFFFFF"
                dtKats.Rows.InsertAt(rowloeschen, 0)
                btnList.ItemsSource = New DataView(dtKats, "Kategorie <> ''", "", DataViewRowState.CurrentRows)


                Dim dtPos As DataTable = ISH.BLL.FMAuftragsverwaltung.GetPositions(av.DataSource, av.Auftrag2Edit.Item("ID").ToString())
                For Each rpos As DataRow In dtPos.Rows
                    Dim nutzung = rpos.Item("Langtitel").ToString
                    Dim aHID = rpos.Item("Bemerkung").ToString
                    Dim katTitel = rpos.Item("Kurztitel").ToString
                    Dim katId As Integer? = If(IsDBNull(rpos.Item("Kategorie")), Nothing, rpos.Item("Kategorie"))
                    For Each dr As DataRowView In dvMtxAssigneds
                        ' Bemerkung holds the HID of the target row, including the "@2" suffix for
                        ' second rows.
                        If aHID = dr.Item("HID") Then
                            dr.Item("ROW_VISIBLE") = True
                            If katTitel = "GESPERRT" Then
                                dr.Item("GESPERRT") = (katId.HasValue AndAlso katId = KatGesperrtId)
                                dr.Item("ATVPOSID_GESPERRT") = rpos.Item("ID")
                            Else
                                ' Kurztitel names the ZEIT_xx column directly. A category ID
                                ' missing from dic throws, and the Catch below reports it.
                                dr.Item(katTitel) = If(katId.HasValue, katId, DBNull.Value)
                                dr.Item("KATTEXT_" & Right(katTitel, 2)) = If(katId.HasValue, dic.Item(katId), "")
                                dr.Item("ATVPOSID_" & Right(katTitel, 2)) = rpos.Item("ID")
                            End If
                        End If
                    Next
                Next

                ' The view was created with an empty filter, so in practice the else branch
                ' applies. This hides rows that are neither in State 10 nor have a stored
                ' position.
                If dvMtxAssigneds.RowFilter <> String.Empty Then
                    dvMtxAssigneds.RowFilter = "(" & dvMtxAssigneds.RowFilter & ") AND ROW_VISIBLE <> 0"
                Else
                    dvMtxAssigneds.RowFilter = "ROW_VISIBLE <> 0"
                End If

                Dim mystyle = GetTextColumnStyle(dtKats)
                ' Column 0 keeps its default style. Every other text column gets the colour
                ' triggers.
                For i As Integer = 1 To dgMatrix.Columns.Count - 1
                    Dim col = dgMatrix.Columns(i)
                    If TypeOf (col) Is DataGridTextColumn Then
                        DirectCast(col, DataGridTextColumn).ElementStyle = mystyle
                    End If
                Next

                dgMatrix.ItemsSource = dvMtxAssigneds
                ' The handler is attached only after the table has been filled, so loading does
                ' not change CHDAT, but every later edit does. This includes the ATVPOSID values
                ' written back during saving.
                AddHandler dtMtxAssigneds.RowChanged, New DataRowChangeEventHandler(
                    Sub(s, e2)
                        av.Auftrag2Edit.Item("CHDAT") = Date.Now
                    End Sub)
            Else
                dgMatrix.ItemsSource = Nothing
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(AuftragMatrixEdit), "Fehler beim laden der Daten." & vbCrLf & ex.Message, ex)
        End Try
    End Sub
    Private Sub OnSetKategorie(param As Object)
        ' The categories are reloaded here, so names always come from the current Bereich of the
        ' order.
        If dgMatrix.SelectedCells.Count > 0 Then
            Dim av As AuftragEditViewModel
            av = DataContext
            Dim dtKats As DataTable = ISH.BLL.FMAuftragsverwaltung.GetKategorien(av.DataSource, CInt(av.Auftrag2Edit.Item("Bereich")), True)
            dtKats.Rows.Add(DBNull.Value, "")
            Dim dic As New Dictionary(Of Integer, String)
            For Each rk As DataRow In dtKats.Rows
                If rk.Item("Kategorie").ToString <> String.Empty Then
                    dic.Add(rk.Item("ID"), rk.Item("Kategorie"))
                End If
            Next

            For Each cellInfo As DataGridCellInfo In dgMatrix.SelectedCells
                ' The first two display columns are not hour cells, so they are skipped.
                If cellInfo.Column.DisplayIndex > 1 Then
                    Dim selectedView As DataRowView = cellInfo.Item
                    ' SortMemberPath is the text column of the cell, for example KATTEXT_07.
                    ' Right(…, 2) then gives "07", so the ID goes to ZEIT_07. With Nothing, both
                    ' columns are cleared.
                    selectedView.Item(cellInfo.Column.SortMemberPath) = If(param Is Nothing, DBNull.Value, dic.Item(CInt(param)))
                    selectedView.Item("ZEIT_" & Right(cellInfo.Column.SortMemberPath, 2)) = If(param Is Nothing, DBNull.Value, param)

                End If
            Next
        End If
    End Sub
    Private Sub OnSaving(id As Integer)
        Dim av As AuftragEditViewModel = Me.DataContext
        If av IsNot Nothing Then
            ISH.BLL.FMAuftragsverwaltung.GetPositions(av.DataSource, av.Auftrag2Edit.Item("ID").ToString())
            ' Only rows that pass the visibility filter are saved.
            Dim dvMtxAssigneds As DataView = dgMatrix.ItemsSource
            Dim currentUserId = PlugInManager.Instance.SecurityProvider.CurrentUser.ID
            For Each rdw As DataRowView In dvMtxAssigneds
                For Each col As DataColumn In rdw.DataView.Table.Columns
                    If col.ColumnName.ToUpper.StartsWith("ZEIT_") Then
                        Dim posId = rdw.Item("ATVPOSID_" & Right(col.ColumnName, 2))
                        Dim item = rdw.Item(col.ColumnName)
                        ' An existing position is updated even when the cell is empty. This writes
                        ' a null Kategorie, which is how a cleared assignment is stored.
                        If Not IsDBNull(posId) Then
                            Dim auftrag = ISH.BLL.FMAuftragsverwaltung.GetAuftragFromID(av.DataSource, posId)
                            auftrag.Item("Kategorie") = item
                            ISH.BLL.FMAuftragsverwaltung.SaveAuftrag(av.DataSource, auftrag.Row, currentUserId)
                        Else
                            ' An empty slot without a position creates nothing.
                            If Not IsDBNull(item) AndAlso item IsNot Nothing Then
                                Dim auftrag = av.Auftrag2Edit
                                posId = ISH.BLL.FMAuftragsverwaltung.InsertPosition(av.DataSource, Right(col.ColumnName, 2), col.ColumnName,
                                                                rdw.Item("HID"), "", "", 10, "", currentUserId,
                                                                Nothing, rdw.Item("NUTZUNG_NAME").ToString, auftrag.Item("Standort"), item, auftrag.Item("ID"))
                                ' Storing the new ID makes the next save update this position
                                ' instead of inserting a second one.
                                rdw.Item("ATVPOSID_" & Right(col.ColumnName, 2)) = posId
                            End If
                        End If
                    ElseIf col.ColumnName.ToUpper = "GESPERRT" Then
                        Dim posId = rdw.Item("ATVPOSID_GESPERRT")
                        If Not IsDBNull(posId) Then
                            Dim auftrag = ISH.BLL.FMAuftragsverwaltung.GetAuftragFromID(av.DataSource, posId)
                            ' Unchecking keeps the position but sets its Kategorie to null. The
                            ' loader then shows the flag as cleared.
                            auftrag.Item("Kategorie") = If(CBool(rdw.Item("GESPERRT")), KatGesperrtId, DBNull.Value)
                            ISH.BLL.FMAuftragsverwaltung.SaveAuftrag(av.DataSource, auftrag.Row, currentUserId)
                        Else
                            If CBool(rdw.Item("GESPERRT")) Then
                                Dim auftrag = av.Auftrag2Edit
                                ' "99" takes the place of the hour for the blocked-flag position.
                                posId = ISH.BLL.FMAuftragsverwaltung.InsertPosition(av.DataSource, "99", col.ColumnName,
                                                                rdw.Item("HID"), "", "", 10, "", currentUserId,
                                                                Nothing, rdw.Item("NUTZUNG_NAME").ToString, auftrag.Item("Standort"), KatGesperrtId, auftrag.Item("ID"))
                                rdw.Item("ATVPOSID_GESPERRT") = posId
                            End If
                        End If
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds one trigger per named category. When a cell's text equals the category name, both
    ''' background and foreground take the category colour, so the cell shows as a solid block. A
    ''' Color value that ColorConverter cannot parse throws here.
    ''' </summary>
    Private Function GetTextColumnStyle(dtKats As DataTable) As Style
        Dim myStyle As New Style(GetType(TextBlock))
        myStyle.Setters.Add(New Setter(TextBlock.PaddingProperty, New Thickness(3)))
        For Each rk As DataRow In dtKats.Rows
            If rk.Item("Kategorie").ToString <> String.Empty Then
                Dim trig = New Trigger With {.Property = TextBlock.TextProperty, .Value = rk.Item("Kategorie").ToString}
                Dim c As New SolidColorBrush(ColorConverter.ConvertFromString(rk.Item("Color")))
                trig.Setters.Add(New Setter(TextBlock.BackgroundProperty, c))
                trig.Setters.Add(New Setter(TextBlock.ForegroundProperty, c))
                myStyle.Triggers.Add(trig)
            End If
        Next
        Return myStyle
    End Function
End Class
