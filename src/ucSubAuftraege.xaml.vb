' Configures one of two data grids, sub-orders or positions, from column settings fetched when the
' control loads. ListContent chooses the grid. The Loaded handler reads the AuftragEditViewModel
' from the DataContext and fetches configuration rows for its Bereich and a history number,
' retrying with an empty history value when none come back. Matching rows set each column's
' header, display name, visibility and position. Grid columns without a matching row are
' collapsed, and with no configuration at all every column is shown.
Imports System.Windows
Imports System.Windows.Controls

Public Class ucSubAuftraege
    ''' <summary>
    ''' Selects which grid the Loaded handler shows and configures; the other grid is collapsed.
    ''' </summary>
    Public Enum ContentType
        Subauftraege
        Positions
    End Enum
    Public Shared ReadOnly ListContentProperty _
As DependencyProperty = DependencyProperty.Register(
"ListContent", GetType(ContentType),
GetType(ucSubAuftraege), New PropertyMetadata(Nothing))

    Public Property ListContent As ContentType
        Get
            Return CInt(Me.GetValue(ListContentProperty))
        End Get
        Set(ByVal value As ContentType)
            Me.SetValue(ListContentProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Does nothing unless the DataContext is an AuftragEditViewModel, leaving grid visibility
    ''' unchanged. The history number is one more than the count of Auftrag2EditHistory entries.
    ''' </summary>
    Private Sub ucSubAuftraege_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        If Me.DataContext IsNot Nothing AndAlso TypeOf Me.DataContext Is AuftragEditViewModel Then
            Dim vm As AuftragEditViewModel = CType(Me.DataContext, AuftragEditViewModel)

            Dim history_id As Integer = vm.Auftrag2EditHistory.Count + 1

            Dim bereich As Integer = vm.Auftrag2Edit.Item("Bereich")

            Dim listgrid As DataGrid = Nothing
            Dim columns_dt As DataTable = Nothing
            Select Case Me.ListContent
                Case ContentType.Subauftraege
                    Me.dgSubAuftraege.Visibility = Windows.Visibility.Visible
                    Me.dgPos.Visibility = Windows.Visibility.Collapsed

                    listgrid = Me.dgSubAuftraege

                    columns_dt = ISH.BLL.FMAuftragsverwaltung.GetBereichSubColumns(vm.DataSource, bereich, history_id)

                    If columns_dt Is Nothing OrElse columns_dt.Rows.Count = 0 Then
                        ' Nochmal auf Standard Wert prüfen
                        columns_dt = ISH.BLL.FMAuftragsverwaltung.GetBereichSubColumns(vm.DataSource, bereich, "")
                    End If

                Case ContentType.Positions
                    Me.dgSubAuftraege.Visibility = Windows.Visibility.Collapsed
                    Me.dgPos.Visibility = Windows.Visibility.Visible

                    listgrid = Me.dgPos

                    columns_dt = ISH.BLL.FMAuftragsverwaltung.GetBereichPositionColumns(vm.DataSource, bereich, history_id)

                    If columns_dt Is Nothing OrElse columns_dt.Rows.Count = 0 Then
                        ' Nochmal auf Standard Wert prüfen
                        columns_dt = ISH.BLL.FMAuftragsverwaltung.GetBereichPositionColumns(vm.DataSource, bereich, "")
                    End If
            End Select

            If listgrid IsNot Nothing Then


                If columns_dt IsNot Nothing AndAlso columns_dt.Rows.Count > 0 Then

                    ' Liste der konfigurierten Spalten
                    Dim configuredColumns As New List(Of String)

                    ' Anzeigename
                    ' Reihenfolge
                    ' Enabled
                    Dim rn As Integer = 0
                    ' Each matched configuration row's position rn becomes the display index of
                    ' its column, so the row order in columns_dt sets the column order.
                    For Each col As DataRow In columns_dt.Rows

                        configuredColumns.Add(col("ColumnName").ToString.ToLower)

                        Dim cn As Integer = 0
                        ' A column matches when the configured ColumnName equals its binding path,
                        ' ignoring case; only the first match is used.
                        For Each c As DataGridColumn In listgrid.Columns
                            If col("ColumnName").ToString.ToLower = ISH.Wpf.Common.GridViewColumnHelper.GetBindingPath(c).ToLower Then
                                ' Eigenschaften setzen
                                c.Header = col("DisplayName")
                                ISH.Wpf.Common.GridViewColumnHelper.SetDisplayName(c, col("DisplayName"))
                                c.Visibility = Windows.Visibility.Visible

                                ' Reihenfolge der Spalten ändern
                                listgrid.Columns.Move(cn, rn)
                                rn += 1
                                ' Leaving the loop right after Move matters, because moving
                                ' changes the collection being enumerated. Example: with columns
                                ' A, B, C and configuration rows C then A, C moves from 2 to 0
                                ' giving C, A, B, A is already at 1, and B is collapsed later.
                                Exit For
                            End If
                            cn += 1
                        Next

                        ' rn advances only when a grid column matched, so it never passes the
                        ' column count.
                    Next

                    ' Alle Spalten die nicht definiert wurden, auf Invisible setzen
                    For Each c As DataGridColumn In listgrid.Columns
                        ' The binding path is lowercased to match the lowercased names stored
                        ' above; configured names that matched no column stay in the list but
                        ' affect nothing.
                        If Not configuredColumns.Contains(ISH.Wpf.Common.GridViewColumnHelper.GetBindingPath(c).ToLower) Then
                            c.Visibility = Windows.Visibility.Collapsed
                        End If
                    Next

                Else
                    ' Alle Spalten sichtbar machen, wenn keine definiert sind
                    For Each c As DataGridColumn In listgrid.Columns
                        c.Visibility = Windows.Visibility.Visible
                    Next

                End If

            End If

        End If

    End Sub
End Class
