' A WPF user control that lets the user pick persons for one column of a bound data row. Picks are
' made by checking suggestion rows in a combo box or through a separate person selector dialog.
' When the DataContext becomes a DataRowView, ReloadPersons works out a Bereich ID and
' Liegenschaft keys and has LoadPersons fill any missing entries of a cache shared by all
' instances. It then copies the matching rows into the combo box's items. Checking an item raises
' RowChanged, so UpdateText rebuilds the semicolon-separated PNR string, sets MinNames/MaxNames
' column errors and writes the string back to the row. The m_EnableEvents flag must be cleared
' around programmatic check changes so they are not written back.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Data
Imports ISH.XMLStructure
Imports ISH.BLL
Imports ISH.PlugInLib
Imports ISH.Wpf.Common
Imports ISH.Wpf.Controls

''' <summary>
''' Interaction logic for MultipersonSelector.xaml
''' </summary>
Partial Public Class MultiPersonSelector
    Inherits UserControl

    ''' <summary>
    ''' Shared caches keyed first by Bereich ID, then by Liegenschaft key. The key is the first six
    ''' characters of a Standort, an assigned RKV_KEY or "EMPTY_LIEG". GetHistorieCache picks one
    ''' dictionary by ColumnName and IsPos, so each column keeps separate entries for position rows
    ''' and other rows.
    ''' </summary>
    Private Shared m_AuftraggeberHistory As New Dictionary(Of Integer, Dictionary(Of String, DataView))
    Private Shared m_BearbeiterHistory As New Dictionary(Of Integer, Dictionary(Of String, DataView))
    Private Shared m_AusfuehrendeHistory As New Dictionary(Of Integer, Dictionary(Of String, DataView))
    Private Shared m_AuftraggeberPosHistory As New Dictionary(Of Integer, Dictionary(Of String, DataView))
    Private Shared m_BearbeiterPosHistory As New Dictionary(Of Integer, Dictionary(Of String, DataView))
    Private Shared m_AusfuehrendePosHistory As New Dictionary(Of Integer, Dictionary(Of String, DataView))
    ''' <summary>
    ''' Cache used instead of the history caches when GetHistory is False. LoadPersons fills it per
    ''' key from LiegBearbeiterConverter, and a key may map to Nothing when the converter returns no
    ''' table.
    ''' </summary>
    Private Shared m_Bearbeiter As New Dictionary(Of Integer, Dictionary(Of String, DataView))
    Private Shared m_PNR2NameConverter As New PNRNameConverter
    Private m_LiegBearbeiterConverter As New LiegBearbeiterConverter
    Private m_AuftragRow As DataRowView
    Private m_ItemsSource As DataView
    ''' <summary>
    ''' Semicolon-separated PNR string for the bound column. ReloadPersons seeds it from the row,
    ''' and UpdateText rebuilds it from the checked items plus m_FIPASelectedPersons before it is
    ''' written back to the row.
    ''' </summary>
    Private m_PNRs As String
    ''' <summary>
    ''' Shared by all instances and set once by SetDataSource. If no project is active it stays
    ''' Nothing, and the next constructed instance tries again.
    ''' </summary>
    Private Shared m_ds As ISHDataSource

    ''' <summary>
    ''' Cleared while code changes IsChecked itself, so OnItemsRowChanged ignores those changes
    ''' instead of writing them back to the bound row.
    ''' </summary>
    Private m_EnableEvents As Boolean = True
    ''' <summary>
    ''' PNRs from the column value that have no matching row among the items. UpdateText appends
    ''' them, so persons chosen in the dialog but absent from the suggestions are kept.
    ''' </summary>
    Private m_FIPASelectedPersons As New List(Of String)

    Private Shared Sub SetDataSource()
        If m_ds Is Nothing Then
            If ISH.XMLStructure.XMLProject.ActiveProject IsNot Nothing Then
                m_ds = ISH.XMLStructure.XMLProject.ActiveProject.GetDataSource(My.Settings.DataSource)
            End If
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        SetDataSource()
    End Sub

    Private Sub MultiPersonSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Binds Tag to the bound column with ValidatesOnDataErrors. DataRowView reports column
        ' errors through IDataErrorInfo, so the errors UpdateText sets with SetColumnError show as
        ' validation errors on this control.
        Dim b As New Binding(Me.ColumnName)
        b.ValidatesOnDataErrors = True
        Me.SetBinding(System.Windows.FrameworkElement.TagProperty, b)

        ' Left shows btnLeft carrying LabelText and hides the right button. Right shows only
        ' cmdSelectPersons. RightWithLabel shows lblLeft, applies ButtonMargin to it and shows the
        ' right button.
        Select Case Me.ButtonPosition
            Case ButtonPositions.Left
                btnLeft.Visibility = Windows.Visibility.Visible
                lblLeft.Visibility = Windows.Visibility.Collapsed
                cmdSelectPersons.Visibility = Windows.Visibility.Collapsed
                lblBtnLeft.Content = Me.LabelText
            Case ButtonPositions.Right
                btnLeft.Visibility = Windows.Visibility.Collapsed
                lblLeft.Visibility = Windows.Visibility.Collapsed
                cmdSelectPersons.Visibility = Windows.Visibility.Visible
            Case ButtonPositions.RightWithLabel
                btnLeft.Visibility = Windows.Visibility.Collapsed
                lblLeft.Visibility = Windows.Visibility.Visible
                cmdSelectPersons.Visibility = Windows.Visibility.Visible
                lblLeft.Margin = Me.ButtonMargin
        End Select

        SetInternalTextBoxViewTextWrapping()

        ' Unloaded detached the suggestions; loading again restores them for the same record.
        If m_ItemsSource Is Nothing AndAlso m_AuftragRow IsNot Nothing Then Me.ReloadPersons()

    End Sub

    Private Sub SetInternalTextBoxViewTextWrapping()
        ' FindName returns Nothing until the combo box template has been applied, and in that case
        ' wrapping is left unchanged.
        Dim tbx As TextBox = TryCast(cmbInternal.Template.FindName("PART_EditableTextBox", cmbInternal), TextBox)

        If tbx IsNot Nothing Then
            tbx.TextWrapping = System.Windows.TextWrapping.Wrap
        End If
    End Sub

    Private Sub MultiPersonSelector_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Detaches from the table so an unloaded control stops reacting to row changes. Loaded
        ' attaches it again.
        If m_ItemsSource IsNot Nothing Then RemoveHandler m_ItemsSource.Table.RowChanged, AddressOf OnItemsRowChanged
        m_ItemsSource = Nothing
    End Sub

    Private Sub CheckBox_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Public Enum ButtonPositions
        RightWithLabel
        Right
        Left
    End Enum

    ''' <summary>
    ''' MinNames and MaxNames both default to 1, so an unconfigured control requires exactly one
    ''' person, and MaxNames 1 also makes checking exclusive in OnItemsRowChanged.
    ''' </summary>
    Public Shared ReadOnly MinNamesProperty As DependencyProperty = DependencyProperty.Register("MinNames", GetType(Integer), GetType(MultiPersonSelector), New PropertyMetadata(1))
    Public Property MinNames() As Integer
        Get
            Return GetValue(MinNamesProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(MinNamesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MaxNamesProperty As DependencyProperty = DependencyProperty.Register("MaxNames", GetType(Integer), GetType(MultiPersonSelector), New PropertyMetadata(1))
    Public Property MaxNames() As Integer
        Get
            Return GetValue(MaxNamesProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(MaxNamesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ButtonMarginProperty As DependencyProperty = DependencyProperty.Register("ButtonMargin", GetType(Thickness), GetType(MultiPersonSelector), New PropertyMetadata(New Thickness With {.Left = 0, .Top = 0, .Bottom = 0, .Right = 0}))
    Public Property ButtonMargin() As Thickness
        Get
            ' Falls back to a zero Thickness when the stored value is Nothing.
            Dim e As Object = GetValue(ButtonMarginProperty)
            If e Is Nothing Then
                Return New Thickness
            End If

            Return e
        End Get
        Set(ByVal value As Thickness)
            SetValue(ButtonMarginProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ButtonPositionProperty As DependencyProperty = DependencyProperty.Register("ButtonPosition", GetType(ButtonPositions), GetType(MultiPersonSelector), New PropertyMetadata(ButtonPositions.Left))
    Public Property ButtonPosition() As ButtonPositions
        Get
            Return GetValue(ButtonPositionProperty)
        End Get
        Set(ByVal value As ButtonPositions)
            SetValue(ButtonPositionProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LabelTextProperty As DependencyProperty = DependencyProperty.Register("LabelText", GetType(String), GetType(MultiPersonSelector), New PropertyMetadata(Nothing))
    Public Property LabelText() As String
        Get
            Return GetValue(LabelTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(LabelTextProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ColumnNameProperty As DependencyProperty = DependencyProperty.Register("ColumnName", GetType(String), GetType(MultiPersonSelector), New PropertyMetadata(Nothing))
    Public Property ColumnName() As String
        Get
            Return GetValue(ColumnNameProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ColumnNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' True takes suggestions from the history caches through SelectPersonHistoryWithTimeSpan.
    ''' False takes them per key from LiegBearbeiterConverter into m_Bearbeiter.
    ''' </summary>
    Public Shared ReadOnly GetHistoryProperty As DependencyProperty = DependencyProperty.Register("GetHistory", GetType(Boolean), GetType(MultiPersonSelector), New PropertyMetadata(True))
    Public Property GetHistory() As Boolean
        Get
            Return GetValue(GetHistoryProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(GetHistoryProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' When False and GetHistory is True, ReloadPersons ignores the row's Standort and loads
    ''' suggestions for all of the current user's assigned Liegenschaften.
    ''' </summary>
    Public Shared ReadOnly GetHistoryFromSingleLiegenschaftProperty As DependencyProperty = DependencyProperty.Register("GetHistoryFromSingleLiegenschaft", GetType(Boolean), GetType(MultiPersonSelector), New PropertyMetadata(True))
    Public Property GetHistoryFromSingleLiegenschaft() As Boolean
        Get
            Return GetValue(GetHistoryFromSingleLiegenschaftProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(GetHistoryFromSingleLiegenschaftProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Adds the "EMPTY_LIEG" key to the list of assigned Liegenschaften that ReloadPersons loads.
    ''' </summary>
    Public Shared ReadOnly IncludeHistoryFromEmptyStandortProperty As DependencyProperty = DependencyProperty.Register("IncludeHistoryFromEmptyStandort", GetType(Boolean), GetType(MultiPersonSelector), New PropertyMetadata(False))
    Public Property IncludeHistoryFromEmptyStandort() As Boolean
        Get
            Return GetValue(IncludeHistoryFromEmptyStandortProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IncludeHistoryFromEmptyStandortProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Makes GetStandort return an empty string, which sends ReloadPersons down the
    ''' assigned-Liegenschaften path.
    ''' </summary>
    Public Shared ReadOnly IgnoreLiegenschaftProperty As DependencyProperty = DependencyProperty.Register("IgnoreLiegenschaft", GetType(Boolean), GetType(MultiPersonSelector), New PropertyMetadata(False))
    Public Property IgnoreLiegenschaft() As Boolean
        Get
            Return GetValue(IgnoreLiegenschaftProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IgnoreLiegenschaftProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Months of history queried. For position rows, LoadPersons uses the Bereich key
    ''' "HistoryTimeSpanInMonthForPos" instead when that key is greater than 0.
    ''' </summary>
    Public Shared ReadOnly HistoryTimeSpanInMonthProperty As DependencyProperty = DependencyProperty.Register("HistoryTimeSpanInMonth", GetType(Integer), GetType(MultiPersonSelector), New PropertyMetadata(12))
    Public Property HistoryTimeSpanInMonth() As Integer
        Get
            Return GetValue(HistoryTimeSpanInMonthProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(HistoryTimeSpanInMonthProperty, value)
        End Set
    End Property

    Private ReadOnly Property IsPos As Boolean
        Get
            Dim rtn As Boolean
            ' Reads the row's isPos column. DBNull and a missing row both count as False, which
            ' selects the non-position caches.
            If m_AuftragRow IsNot Nothing Then
                rtn = ISH.BLL.FMCommon.CheckDBNull(m_AuftragRow("isPos"), False)
            Else
                rtn = False
            End If
            Return rtn
        End Get
    End Property

    ''' <summary>
    ''' Returns the row's Bereich, or the Bereich of its parent Auftrag when Bereich is DBNull. It
    ''' returns -1 when there is no row, no ParentID or no parent Bereich, and -1 is then used as an
    ''' ordinary cache key.
    ''' </summary>
    Private Function GetBereichID() As Integer
        Dim rtn As Integer = -1
        If m_AuftragRow IsNot Nothing Then
            If IsDBNull(m_AuftragRow("Bereich")) Then
                If Not IsDBNull(m_AuftragRow("ParentID")) Then
                    Dim dBereich As Nullable(Of Integer) = FMAuftragsverwaltung.GetBereichIdFromAuftragID(m_ds, m_AuftragRow("ParentID"))
                    If dBereich.HasValue Then
                        rtn = dBereich.Value
                    End If
                End If
            Else
                rtn = m_AuftragRow("Bereich")
            End If
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Returns the row's Standort, falling back to the parent chain through ParentID when it is
    ''' DBNull. It returns an empty string when there is no row, when nothing is found or when
    ''' IgnoreLiegenschaft is set.
    ''' </summary>
    Private Function GetStandort() As String
        Dim standort As String = String.Empty

        If IgnoreLiegenschaft Then
            Return String.Empty
        End If

        If m_AuftragRow IsNot Nothing Then
            If IsDBNull(m_AuftragRow("Standort")) Then
                If Not IsDBNull(m_AuftragRow("ParentID")) Then
                    standort = FMAuftragsverwaltung.GetStandortFromAuftragIncludeParents(m_ds, m_AuftragRow("ParentID"))
                End If
            Else
                standort = m_AuftragRow("Standort")
            End If
        End If

        Return standort
    End Function

    ''' <summary>
    ''' Rebuilds the suggestion list for the current row from the cache. Only missing keys are
    ''' loaded, and the rows are copied so that IsChecked changes never reach the shared cache.
    ''' Afterwards the items are synchronised with the column value and the display text is
    ''' refreshed. With no row, only UpdateText runs.
    ''' </summary>
    Private Sub ReloadPersons()
        Try
            If m_AuftragRow IsNot Nothing Then
                Dim bereichID As Integer = Me.GetBereichID()
                Dim standort As String = Me.GetStandort()
                Dim standortShort As String = String.Empty
                Dim singleLiegs As List(Of String) = Nothing

                'Test if we need a Liegenschaft or if we need the history for an assigned liegenschaft
                If (Not Me.GetHistoryFromSingleLiegenschaft AndAlso Me.GetHistory) OrElse standort = String.Empty Then
                    Dim assignedLiegsTab As DataTable = ISH.BLL.FMCommon.GetAssignedLiegsFromCurrentUser(m_ds, PlugInManager.Instance.SecurityProvider, "Auftragsverwaltung")
                    singleLiegs = New List(Of String)
                    If assignedLiegsTab IsNot Nothing AndAlso assignedLiegsTab.Rows.Count > 0 Then
                        ' Takes the RKV_KEY of every assigned row as a cache key. An empty or
                        ' Nothing table leaves the list empty.
                        Dim liegIDs() As String = assignedLiegsTab.Rows.Cast(Of Object).Select(Function(drLieg) CType(drLieg, DataRow)).Select(Function(drLieg) drLieg("RKV_KEY").ToString).ToArray
                        singleLiegs.AddRange(liegIDs)
                    End If
                    If Me.IncludeHistoryFromEmptyStandort Then
                        singleLiegs.Add("EMPTY_LIEG")
                    End If
                Else
                    standortShort = If(standort = String.Empty, "", standort.Substring(0, 6))
                End If


                Dim historieDic As Dictionary(Of Integer, Dictionary(Of String, DataView)) = Nothing
                ' Which cache is read must match the one LoadPersons writes for the same
                ' GetHistory value, or the key checks below would never be satisfied.
                If Me.GetHistory Then
                    historieDic = Me.GetHistorieCache
                Else
                    historieDic = m_Bearbeiter
                End If

                If historieDic IsNot Nothing Then
                    If standortShort <> String.Empty Then
                        ' Loads this single key only when it is absent, so later instances for the
                        ' same Bereich and key reuse the cached view.
                        If Not historieDic.ContainsKey(bereichID) OrElse Not historieDic(bereichID).ContainsKey(standortShort) Then
                            Me.LoadPersons(bereichID, New List(Of String)(New String() {standortShort}))
                        End If
                        ' ToTable makes a new table, so each instance checks rows in its own copy.
                        ' A key stored as Nothing leaves m_ItemsSource Nothing.
                        m_ItemsSource = historieDic(bereichID)(standortShort)?.ToTable.DefaultView
                    ElseIf singleLiegs IsNot Nothing AndAlso singleLiegs.Count > 0 Then
                        Dim singleLiegTab As DataTable = Nothing
                        Dim missingLiegs As New List(Of String)
                        ' Collects every key without a cache entry so that LoadPersons can fetch
                        ' them all in one call.
                        For Each liegID As String In singleLiegs
                            If Not historieDic.ContainsKey(bereichID) OrElse Not historieDic(bereichID).ContainsKey(liegID) Then
                                missingLiegs.Add(liegID)
                            End If
                        Next
                        If missingLiegs?.Count > 0 Then
                            Me.LoadPersons(bereichID, missingLiegs)
                        End If
                        ' Merges the per-key views into one table. Keys whose entry is Nothing are
                        ' skipped, and the table stays Nothing if no key has data.
                        For Each liegID As String In singleLiegs
                            If historieDic.ContainsKey(bereichID) AndAlso historieDic(bereichID).ContainsKey(liegID) AndAlso historieDic(bereichID)(liegID) IsNot Nothing Then
                                If singleLiegTab Is Nothing Then
                                    singleLiegTab = historieDic(bereichID)(liegID).ToTable
                                Else
                                    singleLiegTab.Merge(historieDic(bereichID)(liegID).ToTable)
                                End If
                            End If
                        Next

                        If singleLiegTab IsNot Nothing Then
                            Dim columns As New List(Of String)
                            For Each col As DataColumn In singleLiegTab.Columns
                                If col.ColumnName.ToLower <> "liegid" Then
                                    columns.Add(col.ColumnName)
                                End If
                            Next
                            ' Drops the liegid column and keeps only distinct rows, so a person
                            ' found under several Liegenschaften appears once. The result is then
                            ' sorted by Name.
                            m_ItemsSource = New DataView(singleLiegTab).ToTable(True, columns.ToArray).DefaultView
                            m_ItemsSource.Sort = "Name"
                        Else
                            m_ItemsSource = Nothing
                        End If
                    End If
                Else
                    ' Reached when GetHistory is True and ColumnName is not one of the three names
                    ' GetHistorieCache knows; m_ItemsSource is then left unassigned.
                    ISH.LogHandler.LogError(GetType(MultiPersonSelector), "Column " & Me.ColumnName & " not correct.")
                End If

                If m_ItemsSource IsNot Nothing Then
                    ' Subscribes to this instance's private copy. Unloaded and DataContextChanged
                    ' remove the handler again.
                    AddHandler m_ItemsSource.Table.RowChanged, AddressOf OnItemsRowChanged
                    If Me.ColumnName <> String.Empty AndAlso m_AuftragRow.DataView.Table.Columns.Contains(Me.ColumnName) Then
                        m_PNRs = m_AuftragRow(Me.ColumnName).ToString
                        ' Ensures a trailing separator, so "0000123" becomes "0000123;" and the
                        ' last PNR matches the per-item Contains test.
                        If m_PNRs <> String.Empty AndAlso Not m_PNRs.EndsWith(";") Then
                            m_PNRs &= ";"
                        End If
                        ' Checking the items from the stored value must not fire
                        ' OnItemsRowChanged, which would write the same value straight back into
                        ' the row.
                        m_EnableEvents = False
                        Me.CheckPersonsAndGetFIPASelectedPersons(m_PNRs)
                        m_EnableEvents = True
                    End If
                End If

                ' Also set when m_ItemsSource is Nothing, which clears the previous row's
                ' suggestions. This includes the case where the user has no assigned
                ' Liegenschaften, so neither branch above runs.
                cmbInternal.ItemsSource = m_ItemsSource
            End If

            UpdateText()
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MultiPersonSelector), "Error in DataContextChanged.", ex)
        End Try
    End Sub

    Private Sub MultiPersonSelector_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Detaches from the previous row's item table before it is dropped, then reloads for the
        ' new context. Buttons are enabled only when the new context is a DataRowView.
        If m_ItemsSource IsNot Nothing Then RemoveHandler m_ItemsSource.Table.RowChanged, AddressOf OnItemsRowChanged
        m_ItemsSource = Nothing

        m_PNRs = String.Empty

        If TypeOf e.NewValue Is DataRowView Then
            m_AuftragRow = CType(e.NewValue, DataRowView)
            cmdSelectPersons.IsEnabled = True
            btnLeft.IsEnabled = True
        Else
            m_AuftragRow = Nothing
            cmdSelectPersons.IsEnabled = False
            btnLeft.IsEnabled = False
        End If

        Me.ReloadPersons()
    End Sub

    ''' <summary>
    ''' wird für den Personen-Dataset der Multipersonselektion geladen
    ''' </summary>
    Private Sub LoadPersons(bereich As Integer, liegIds As List(Of String))
        If GetHistory Then
            Dim historieDic As Dictionary(Of Integer, Dictionary(Of String, DataView)) = Me.GetHistorieCache
            If historieDic IsNot Nothing Then
                ' A positive Bereich setting overrides HistoryTimeSpanInMonth for position rows
                ' only. A value of 0 or less falls back to the property.
                Dim historyTimeSpanInMonthForPos As Integer = ISH.BLL.FMAuftragsverwaltung.GetBereichAssignedKey(m_ds, "HistoryTimeSpanInMonthForPos", ColumnName, bereich)
                Dim historyPerSingleLieg As DataTable = Nothing
                Dim isPosRow As Boolean = ISH.BLL.FMCommon.CheckDBNull(Of Boolean)(m_AuftragRow("isPos"), False)
                ' One query covers all requested keys, and the loop below splits the result by its
                ' liegId column.
                If historyTimeSpanInMonthForPos > 0 AndAlso isPosRow Then
                    historyPerSingleLieg = FMAuftragsverwaltung.SelectPersonHistoryWithTimeSpan(m_ds, liegIds, bereich, Me.ColumnName, historyTimeSpanInMonthForPos, isPosRow)
                Else
                    historyPerSingleLieg = FMAuftragsverwaltung.SelectPersonHistoryWithTimeSpan(m_ds, liegIds, bereich, Me.ColumnName, Me.HistoryTimeSpanInMonth, isPosRow)
                End If

                If Not historieDic.ContainsKey(bereich) Then
                    historieDic.Add(bereich, New Dictionary(Of String, DataView))
                End If
                For Each liegID As String In liegIds
                    ' Builds each key's view on an empty clone of the query result, then moves its
                    ' rows in. Every requested key gets an entry, even an empty one, so
                    ' ReloadPersons does not query it again.
                    Dim historyDV As New DataView(historyPerSingleLieg.Clone)
                    Dim histRows() As DataRow = historyPerSingleLieg.Select(String.Format("liegId = '{0}'", liegID))
                    For Each histRow As DataRow In histRows
                        historyDV.Table.ImportRow(histRow)
                        ' Deleting the moved rows and accepting the changes shrinks the result, so
                        ' the Select for each later key scans fewer rows.
                        histRow.Delete()
                    Next
                    historyPerSingleLieg.AcceptChanges()
                    historyDV.Sort = "Name"
                    ' Replaces an existing entry, which is how a reload after cmnuReload refreshes
                    ' data.
                    If historieDic(bereich).ContainsKey(liegID) Then
                        historieDic(bereich)(liegID) = historyDV
                    Else
                        historieDic(bereich).Add(liegID, historyDV)
                    End If
                Next
            Else
                ISH.LogHandler.LogError(GetType(MultiPersonSelector), "Column " & Me.ColumnName & " not correct.")
                Exit Sub
            End If
        Else
            ' Without history, each key is converted on its own. A Nothing table is still stored
            ' under the key, and ReloadPersons skips such entries.
            For Each liegID As String In liegIds
                Dim bearbeiter As DataTable = m_LiegBearbeiterConverter.Convert(liegID, Nothing, Nothing, Nothing)
                Dim bearbeiterDV As DataView = Nothing
                If bearbeiter IsNot Nothing Then
                    bearbeiterDV = New DataView(bearbeiter, "", "Name", DataViewRowState.CurrentRows)
                End If

                If Not m_Bearbeiter.ContainsKey(bereich) Then
                    m_Bearbeiter.Add(bereich, New Dictionary(Of String, DataView))
                End If
                If m_Bearbeiter(bereich).ContainsKey(liegID) Then
                    m_Bearbeiter(bereich)(liegID) = bearbeiterDV
                Else
                    m_Bearbeiter(bereich).Add(liegID, bearbeiterDV)
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Fires when the user toggles an item's check box. When MaxNames is 1, the first other checked
    ''' row is unchecked with events off so that change does not re-enter. The new PNR string is
    ''' then written to the bound column.
    ''' </summary>
    Private Sub OnItemsRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If m_EnableEvents Then
            If Me.MaxNames = 1 Then
                m_EnableEvents = False
                For Each drv As DataRowView In m_ItemsSource
                    If CBool(drv("IsChecked")) AndAlso Not drv.Row Is e.Row Then
                        drv("IsChecked") = False
                        Exit For
                    End If
                Next
                m_EnableEvents = True
            End If
            UpdateText()
            m_AuftragRow.Item(Me.ColumnName) = m_PNRs
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds m_PNRs from the items, sets the count errors on the bound column and shows the
    ''' names. It does nothing while there are no items.
    ''' </summary>
    Private Sub UpdateText()
        If (m_ItemsSource IsNot Nothing) Then
            Dim sep As String = ";"

            ' Checked rows with a non-blank PNR are zero-padded to seven characters and
            ' de-duplicated, then unioned with the extra PNRs. For example, checked "123" and
            ' "4567890" plus extra "0000042" give "0000123;4567890;0000042", with no trailing
            ' separator.
            Dim currentPersons As String = String.Join(sep, m_ItemsSource.Cast(Of Object).Select(Function(drv) CType(drv, DataRowView)).Where(Function(drv) drv("PNR").ToString.Trim <> "" AndAlso CBool(drv("IsChecked"))).Select(Function(drv) drv("PNR").ToString.PadLeft(7, CChar("0"))).Distinct.Union(m_FIPASelectedPersons))
            If currentPersons.Trim = sep Then currentPersons = ""
            m_PNRs = currentPersons

            ' Clears the previous error first, so the column carries at most the one error set
            ' below.
            m_AuftragRow.Row.SetColumnError(Me.ColumnName, Nothing)
            'Max Names Check
            Dim lst As String() = m_PNRs.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            Dim cnt As Integer = lst.Length
            If cnt > Me.MaxNames Then
                m_AuftragRow.Row.SetColumnError(Me.ColumnName, "Es dürfen maximal " & Me.MaxNames & " " & If(Me.LabelText <> String.Empty, Me.LabelText, "Personen") & " ausgewählt werden.")
            End If
            'Min Names Check
            If cnt < Me.MinNames AndAlso MinNames > 0 Then
                m_AuftragRow.Row.SetColumnError(Me.ColumnName, "Es " & If(Me.MinNames = 1, "muss", "müssen") & " mindestens " & Me.MinNames & " " & If(Me.LabelText <> String.Empty, Me.LabelText, "Personen") & " ausgewählt werden.")
            End If

            ' The combo box shows the names produced by PNRNameConverter, not the PNRs.
            Me.cmbInternal.Text = m_PNR2NameConverter.Convert(m_PNRs, Nothing, Nothing, Nothing)
        End If
    End Sub

    Private Sub cmdSelectPersons_Click(sender As Object, e As RoutedEventArgs)
        ' Opens the dialog preloaded with the current PNRs and limited to MaxNames picks.
        Dim selector As New Persons.PersonSelector(m_PNRs, Me.MaxNames, m_ds, ISH.BLL.Persons.Personselector.FormContent.MultipleSelection, ISH.BLL.Persons.Personselector.FormInitialState.Default, ISH.BLL.Persons.Personselector.ExternalActions.NotProjectRelated, Nothing)
        If selector.ShowSelector(Nothing) = System.Windows.Forms.DialogResult.OK Then
            CheckPersonsAndGetFIPASelectedPersons(selector.PNRs)
            UpdateText()
            ' Writes the dialog's own PNR string, not the m_PNRs that UpdateText just built from
            ' the items.
            m_AuftragRow.Item(Me.ColumnName) = selector.PNRs
        End If
    End Sub

    ''' <summary>
    ''' Sets each item's IsChecked from the PNR string and leaves in m_FIPASelectedPersons only the
    ''' PNRs with no item. For example, "0000123;0000456;" with only item 0000123 checks that item
    ''' and leaves ["0000456"]. Without items, every PNR stays in the list.
    ''' </summary>
    Private Sub CheckPersonsAndGetFIPASelectedPersons(PNRs As String)
        m_FIPASelectedPersons.Clear()
        For Each pnr As String In PNRs.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            If pnr.Trim <> String.Empty Then
                m_FIPASelectedPersons.Add(pnr)
            End If
        Next

        If m_ItemsSource IsNot Nothing Then
            m_EnableEvents = False
            For Each drv As DataRowView In m_ItemsSource
                ' A separator is added, so the last PNR matches without a trailing ";" too.
                drv("IsChecked") = (PNRs & ";").Contains(drv("PNR").ToString & ";")
                ' Removes PNRs that have an item, so UpdateText does not count them twice.
                If m_FIPASelectedPersons.Contains(drv("PNR")) Then
                    m_FIPASelectedPersons.Remove(drv("PNR"))
                End If
            Next

            m_EnableEvents = True
        End If
    End Sub

    ''' <summary>
    ''' Removes the whole Bereich entry from the shared cache that ReloadPersons reads, so every
    ''' instance re-queries that Bereich the next time it loads. This instance reloads at once.
    ''' </summary>
    Private Sub cmnuReload_Click(sender As Object, e As RoutedEventArgs)
        If m_AuftragRow IsNot Nothing Then
            Dim bereichID As Integer = Me.GetBereichID()
            Dim liegID As String

            If m_AuftragRow("standort").ToString <> String.Empty Then
                liegID = m_AuftragRow("standort").ToString.Substring(0, 6)
            Else
                liegID = String.Empty
            End If

            Dim historieDic As Dictionary(Of Integer, Dictionary(Of String, DataView)) = If(Me.GetHistory, Me.GetHistorieCache, m_Bearbeiter)
            ' Removes the whole Bereich entry from the shared cache that ReloadPersons reads, so
            ' every instance re-queries that Bereich the next time it loads.
            If historieDic IsNot Nothing AndAlso historieDic.ContainsKey(bereichID) Then historieDic.Remove(bereichID)

            Me.ReloadPersons()
        End If
    End Sub

    Private m_SuppressChange As Boolean = False
    ''' <summary>
    ''' Selecting an item must not replace the displayed names, so the selection is cleared at once.
    ''' The flag stops the SelectionChanged raised by that clearing from running this block again.
    ''' </summary>
    Private Sub cmbInternal_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not m_SuppressChange Then
            m_SuppressChange = True
            cmbInternal.SelectedItem = Nothing
            m_SuppressChange = False

            ' Queued through the Dispatcher so that the names are restored after the combo box has
            ' finished its own selection handling.
            Dispatcher.BeginInvoke(New Action(AddressOf UpdateText))
        End If
    End Sub

    ''' <summary>
    ''' Returns the shared history cache for ColumnName, picking the position variant when IsPos is
    ''' True. Any other column name returns Nothing, which callers log as an error.
    ''' </summary>
    Private Function GetHistorieCache() As Dictionary(Of Integer, Dictionary(Of String, DataView))
        Select Case Me.ColumnName
            Case "Auftraggeber"
                If Me.IsPos Then
                    Return m_AuftraggeberPosHistory
                Else
                    Return m_AuftraggeberHistory
                End If
            Case "Bearbeiter"
                If Me.IsPos Then
                    Return m_BearbeiterPosHistory
                Else
                    Return m_BearbeiterHistory
                End If
            Case "Ausfuehrende"
                If Me.IsPos Then
                    Return m_AusfuehrendePosHistory
                Else
                    Return m_AusfuehrendeHistory
                End If
            Case Else
                Return Nothing
        End Select
    End Function

End Class
