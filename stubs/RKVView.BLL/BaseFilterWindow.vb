' Stand-in for the filter window base class of the "RKVView.BLL" assembly (namespace
' TORTERIO.BLL): the members that the Auftrag.Core FilterWindow uses.
Option Strict On

Imports System.Collections.Generic
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls

Namespace TORTERIO.BLL

    ''' <summary>
    ''' A window that lists the rows of a DataView in a grid with a text filter and, on OK, selects
    ''' the chosen row in a combo box. A derived window supplies the grid, the OK button and the
    ''' filter through the overridable properties.
    ''' </summary>
    Public Class BaseFilterWindow
        Inherits Window

        Private ReadOnly m_Source As DataView
        Private ReadOnly m_ComboBox As ComboBox
        Private ReadOnly m_HiddenColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(itemsSource As DataView, cmb As ComboBox)
            Me.New(itemsSource, cmb, Nothing)
        End Sub

        ''' <param name="hiddenColumns">Column names left out of the grid, separated by ';' or ','.</param>
        Public Sub New(itemsSource As DataView, cmb As ComboBox, hiddenColumns As String)
            m_Source = itemsSource
            m_ComboBox = cmb
            For Each column In If(hiddenColumns, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                If column.Trim().Length > 0 Then m_HiddenColumns.Add(column.Trim())
            Next
            AddHandler Loaded, AddressOf Window_Loaded
        End Sub

        Public Overridable ReadOnly Property dgSource As Microsoft.Windows.Controls.DataGrid
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property bOK As Button
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property dgSourceFilter As TORTERIO.Wpf.Controls.DataViewFilter
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>Hands a copy of the view (so the caller's view is never filtered) to the grid and the filter.</summary>
        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            Dim view As DataView = Nothing
            If m_Source IsNot Nothing AndAlso m_Source.Table IsNot Nothing Then
                view = New DataView(m_Source.Table, m_Source.RowFilter, m_Source.Sort, m_Source.RowStateFilter)
            End If
            Dim grid = dgSource
            If grid IsNot Nothing Then
                RemoveHandler grid.AutoGeneratingColumn, AddressOf Grid_AutoGeneratingColumn
                AddHandler grid.AutoGeneratingColumn, AddressOf Grid_AutoGeneratingColumn
                grid.IsReadOnly = True
                grid.CanUserAddRows = False
                grid.SelectionMode = DataGridSelectionMode.Single
                grid.ItemsSource = view
            End If
            If dgSourceFilter IsNot Nothing Then dgSourceFilter.DataView = view
            UpdateOkButton()
        End Sub

        Private Sub Grid_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs)
            If m_HiddenColumns.Contains(e.PropertyName) Then e.Cancel = True
        End Sub

        Private Function SelectedRow() As DataRowView
            Return If(dgSource Is Nothing, Nothing, TryCast(dgSource.SelectedItem, DataRowView))
        End Function

        Private Sub UpdateOkButton()
            If bOK IsNot Nothing Then bOK.IsEnabled = SelectedRow() IsNot Nothing
        End Sub

        Private Sub CloseWith(result As Boolean)
            Try
                DialogResult = result ' closes a window shown with ShowDialog
            Catch ex As InvalidOperationException
                Close() ' shown with Show: there is no dialog result
            End Try
        End Sub

        ''' <summary>Selects the chosen row in the combo box and closes with DialogResult True.</summary>
        Protected Sub OK_Click(sender As Object, e As RoutedEventArgs)
            Dim row = SelectedRow()
            If row Is Nothing Then Return
            If m_ComboBox IsNot Nothing Then
                Dim path = m_ComboBox.SelectedValuePath
                If Not String.IsNullOrEmpty(path) AndAlso row.Row.Table.Columns.Contains(path) Then
                    m_ComboBox.SelectedValue = row(path)
                Else
                    For Each item In m_ComboBox.Items
                        Dim itemRow = TryCast(item, DataRowView)
                        If itemRow IsNot Nothing AndAlso itemRow.Row Is row.Row Then
                            m_ComboBox.SelectedItem = item
                            Exit For
                        End If
                    Next
                End If
            End If
            CloseWith(True)
        End Sub

        Protected Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
            CloseWith(False)
        End Sub

        ''' <summary>OK is enabled only while a row is selected.</summary>
        Protected Sub dgSource_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            UpdateOkButton()
        End Sub

    End Class

End Namespace
