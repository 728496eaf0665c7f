' Supplies the order editor with its lookup lists and keeps the editable position rows consistent.
' The constructor stores the data source and security policy, binds every command to its handlers
' and loads lists that do not depend on the order's Bereich. Lists that do depend on it, such as
' categories, statuses and mail-trigger states, are loaded once m_Auftrag2Edit is set. Row events
' on the position and sub-order tables number new positions, fill default values, recompute Kosten
' from Wert and Tarif, and re-evaluate whether saving is possible. The shared flag
' m_EnablePositionRowChanged switches these handlers off while the code writes to the rows itself,
' so they do not fire again.
#Region " Imports "

Imports System.Globalization
Imports System.Windows
Imports ISH
Imports ISH.BLL
Imports ISH.BLL.LROOE
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports ISHPlugIn
Imports Microsoft.Practices.Prism.Commands
Imports System.ComponentModel
Imports LiegenschaftsOrganisation.View.LiegenschaftAuswahl.Base
Imports Rechnung.Base

#End Region

Partial Public Class AuftragEditViewModel
    Implements INotifyPropertyChanged


#Region " Properties "


    Private m_AllowPosChangedEvent As Boolean = True




    ''' <summary>
    ''' Like the other properties in this region, the setter raises PropertyChanged on every
    ''' assignment, even when the value has not changed.
    ''' </summary>
    Public Property NummerInternExists() As Boolean
        Get
            Return m_NummerInternExists
        End Get
        Set(ByVal value As Boolean)
            m_NummerInternExists = value
            OnPropertyChanged("NummerInternExists")
        End Set
    End Property

    Private m_IsOpeningEdit As Boolean = False
    Public Property IsOpeningEdit() As Boolean
        Get
            Return m_IsOpeningEdit
        End Get
        Set(ByVal value As Boolean)
            m_IsOpeningEdit = value
            OnPropertyChanged("IsOpeningEdit")
        End Set
    End Property

    Private m_Auftrag2EditHistory As New Stack(Of DataRowView)
    Public Property Auftrag2EditHistory() As Stack(Of DataRowView)
        Get
            Return m_Auftrag2EditHistory
        End Get
        Set(ByVal value As Stack(Of DataRowView))
            m_Auftrag2EditHistory = value
            OnPropertyChanged("Auftrag2EditHistory")
        End Set
    End Property

    Public Property AuftragEdit() As AuftragEdit
        Get
            Return m_AuftragEdit
        End Get
        Set(ByVal value As AuftragEdit)
            m_AuftragEdit = value
            OnPropertyChanged("AuftragEdit")
        End Set
    End Property


    Public Property DuplicatedAuftrag() As Boolean
        Get
            Return m_DuplicatedAuftrag
        End Get
        Set(ByVal value As Boolean)
            m_DuplicatedAuftrag = value
            OnPropertyChanged("DuplicatedAuftrag")
        End Set
    End Property

    Private m_IsPrintedVisibility As Visibility = Visibility.Collapsed
    ''' <summary>
    ''' DBNull counts as False. The getter and setter read and write m_Auftrag2Edit directly, so
    ''' that row must be set before the property is used.
    ''' </summary>
    Public Property IsPrinted() As Boolean
        Get
            Return Not IsDBNull(m_Auftrag2Edit("IsPrinted")) AndAlso CBool(m_Auftrag2Edit("IsPrinted"))
        End Get
        Set(ByVal value As Boolean)
            m_Auftrag2Edit("IsPrinted") = value
            OnPropertyChanged("IsPrinted")
        End Set
    End Property

    Public Property SelectedItem() As Object
        Get
            Return m_SelectedItem
        End Get
        Set(ByVal value As Object)
            ' Any value that is not a DataRowView is stored as Nothing, so the getter yields only
            ' a DataRowView or Nothing.
            Dim s = TryCast(value, DataRowView)
            If s IsNot Nothing Then
                m_SelectedItem = s
            Else
                m_SelectedItem = Nothing
            End If

            OnPropertyChanged("SelectedItem")
        End Set
    End Property

    Public ReadOnly Property DataSource() As ISHDataSource
        Get
            Return m_DataSource
        End Get
    End Property

    'Summe aufwandgeschätzes Geld

    Public Property SummeAufwandGesch As Double
        Get
            Return m_SummeAufwandGesch
        End Get
        Set(value As Double)
            m_SummeAufwandGesch = value
            OnPropertyChanged("SummeAufwandGesch")
        End Set
    End Property

    Public Property SummeVorschau As Double
        Get
            Return m_SummeVorschau
        End Get
        Set(value As Double)
            m_SummeVorschau = value
            OnPropertyChanged("SummeVorschau")
        End Set
    End Property

    Public Property SummeGPVorschau As Double
        Get
            Return m_SummeGPVorschau
        End Get
        Set(value As Double)
            m_SummeGPVorschau = value
            OnPropertyChanged("SummeGPVorschau")
        End Set
    End Property

    Public Property Parent() As DataRowView
        Get
            Return m_Parent
        End Get
        Set(ByVal value As DataRowView)
            m_Parent = value
            OnPropertyChanged("Parent")
        End Set
    End Property
    Public Property ParentParent() As DataRowView
        Get
            Return m_ParentParent
        End Get
        Set(ByVal value As DataRowView)
            m_ParentParent = value
            OnPropertyChanged("ParentParent")
        End Set
    End Property


    Public Property PosSum() As String
        Get
            Return m_PosSum
        End Get
        Set(ByVal value As String)
            m_PosSum = value
            OnPropertyChanged("PosSum")
        End Set
    End Property


#End Region

    Public Sub New(ByVal ds As ISHDataSource, ByVal PMan As PlugInManager, ByVal SecPol As LROOESecurityPolicy, ByVal InstanceID As Guid)
        m_DataSource = ds
        m_PluginManager = PMan
        m_SecPolicy = SecPol
        m_InstanceID = InstanceID
        ' The layout's editability follows the rights of the handed policy.
        EditableConverter.CanWrite = SecPol.AllowWrite
        EditableConverter.GroupLevel = SecPol.GroupLevel

        ' m_CommandTestSave and m_CommandSaveOnly share the same execute and can-execute handlers,
        ' so they behave identically. Commands created without a second delegate can always
        ' execute.
        m_CommandTestSave = New DelegateCommand(Of String)(AddressOf OnSaveOnly, AddressOf OnCanSave)
        m_CommandSaveOnly = New DelegateCommand(Of String)(AddressOf OnSaveOnly, AddressOf OnCanSave)
        m_CommandSave = New DelegateCommand(Of String)(AddressOf OnSave, AddressOf OnCanSave)
        m_CommandStandortChanged = New DelegateCommand(Of Object)(AddressOf OnStandortChanged, AddressOf OnCanStandortChanged)
        m_CommandCancel = New DelegateCommand(Of String)(AddressOf OnCancel)
        m_CommandPrint = New DelegateCommand(Of String)(AddressOf OnPrint, AddressOf OnCanPrint)
        m_CommandNewSubAuftrag = New DelegateCommand(Of Object)(AddressOf OnNewSubAuftrag, AddressOf OnCanNewSubAuftrag)
        m_CommandDeleteSubAuftrag = New DelegateCommand(Of Object)(AddressOf OnDeleteSubAuftrag, AddressOf OnCanDeleteSubAuftrag)
        m_CommandShowPosDocuments = New DelegateCommand(Of Object)(AddressOf OnShowPosDocuments, AddressOf OnCanShowPosDocuments)
        m_CommandEditSubAuftrag = New DelegateCommand(Of Object)(AddressOf OnEditSubAuftrag)
        m_CommandSetStatus = New DelegateCommand(Of Object)(AddressOf OnSetStatus, AddressOf OnCanSetStatus)
        m_CommandSelectPerson = New DelegateCommand(Of FrameworkElement)(AddressOf OnSelectPerson)
        m_CommandDocuments = New DelegateCommand(Of String)(AddressOf OnDocuments, AddressOf OnCanDocuments)
        m_CommandSelectStandort = New DelegateCommand(Of String)(AddressOf OnSelectStandort, AddressOf OnCanSelectStandort)
        m_CommandNewKat = New DelegateCommand(Of String)(AddressOf OnNewKat, AddressOf OnCanNewKat)
        m_BearbeitenCommand = New DelegateCommand(Of Object)(AddressOf OnBearbeitenRechnung, AddressOf OnCanBearbeitenRechnung)
        m_CommandCreatePos = New DelegateCommand(Of Object)(AddressOf OnCreatePos, AddressOf OnCanCreatePos)
        m_CommandHistory = New DelegateCommand(Of String)(AddressOf OnHistory, AddressOf OnCanHistory)
        m_CommandGoToMangel = New DelegateCommand(Of String)(AddressOf OnGoToMangel, AddressOf OnCanGoToMangel)
        m_CommandGoToAnlage = New DelegateCommand(Of String)(AddressOf OnGoToAnlage, AddressOf OnCanGoToAnlage)
        m_CommandInsertTemplatePosFast = New DelegateCommand(Of DataRowView)(AddressOf OnInsertTemplatePosFast)
        m_CommandInsertTemplatePos = New DelegateCommand(Of String)(AddressOf OnInsertTemplatePos, AddressOf OnCanInsertTemplatePos)
        m_CommandSchlagwoerter = New DelegateCommand(Of Object)(AddressOf OnSchlagwoerter)

        ' The Bereich-independent lists are loaded here. The Bereich-dependent lists need
        ' m_Auftrag2Edit and are loaded later, in LoadBereichDependendCache.
        LoadBereichIndependendCache()

        ' The handler is attached to the shared PlugInManager instance, so that instance keeps a
        ' reference to this view model for as long as the subscription exists.
        AddHandler ISH.PlugInLib.PlugInManager.Instance.RequestApplicationExitEvent, AddressOf OnApplicationExit
    End Sub

    Private Sub LoadBereichIndependendCache()
        ' The block runs only while EinheitenCache is Nothing, so after one load, later calls
        ' reuse these lists. FirmenCache is outside the check and is reloaded on every call.
        If EinheitenCache Is Nothing Then
            EinheitenCache = Global.ISH.BLL.FMAuftragsverwaltung.GetEinheiten(m_DataSource).DefaultView
            AppendNoSelectionRow(EinheitenCache.Table, DBNull.Value, "keine Einheit")

            PrioritaetenCache = Global.ISH.BLL.FMAuftragsverwaltung.GetPrioritaeten(m_DataSource).DefaultView
            AppendNoSelectionRow(PrioritaetenCache.Table, DBNull.Value, "keine Priorität", "")

            TypenCache = Global.ISH.BLL.FMAuftragsverwaltung.GetTypen(m_DataSource).DefaultView
            AppendNoSelectionRow(TypenCache.Table, DBNull.Value, "keine Auswahl")

            DienststellenCache = Global.ISH.BLL.FMAuftragsverwaltung.GetDienststellen(m_DataSource).DefaultView
            AppendNoSelectionRow(DienststellenCache.Table, DBNull.Value, DBNull.Value, "keine Auswahl")

            Dim tblVergabeTyp As New DataTable

            ' Columns added without a type are String columns, so the values 1 and 2 below are
            ' stored as the text "1" and "2", and the first row holds DBNull.
            tblVergabeTyp.Columns.Add("Display")
            tblVergabeTyp.Columns.Add("Value")

            tblVergabeTyp.Rows.Add("keine Auswahl", DBNull.Value)
            tblVergabeTyp.Rows.Add("Intern", 1)
            tblVergabeTyp.Rows.Add("Extern", 2)

            VergabeTypenCache = tblVergabeTyp.DefaultView

            Dim sp = Global.ISH.PlugInLib.PlugInManager.Instance.SecurityProvider
            Dim kst = FMKostenLayer.SelectKostenstellenList(m_DataSource, sp, sp.CurrentUser.Organisation, False, String.Empty)

            ' The expression is a DataColumn expression that can be overridden through
            ' PropertyService. With the default, a row with NAME 'Lager' and ID 'A1' shows 'Lager
            ' (A1)' in KOSTNAME.
            Dim nameExpression = PropertyService.[Get](Of String)("RKVView.Kostmanagement.NameExpression", "NAME + ' (' + ID + ')'")
            kst.Columns.Add("KOSTNAME", GetType(String), nameExpression)
            KostenstelleCache = kst.DefaultView
        End If

        FirmenCache = Global.ISH.BLL.FMFirmen.GetFirmenListSimple(m_DataSource).DefaultView
    End Sub


    ''' <summary>
    ''' Values are assigned by position in column order. The ItemArray assignment throws if more
    ''' values are passed than the table has columns, so each caller passes one value per leading
    ''' column, with DBNull as the empty key.
    ''' </summary>
    Private Sub AppendNoSelectionRow(dt As DataTable, ParamArray values As Object())
        Dim row = dt.NewRow

        row.ItemArray = values
        dt.Rows.InsertAt(row, 0)    'insert at first position
        ' AcceptChanges marks the inserted row Unchanged, so it does not count as a pending
        ' addition. It also accepts any other pending changes in the table.
        dt.AcceptChanges()
    End Sub

    Private Sub LoadColumnPositions()
        If (m_Auftrag2Edit IsNot Nothing) Then
            ' A DBNull Bereich is read with the fallback 0 passed to CheckDBNull, so an order
            ' without a Bereich uses the column settings for Bereich 0.
            Dim bereich As Integer = TORTERIO.BLL.FMCommon.CheckDBNull(Of Integer)(m_Auftrag2Edit("Bereich"), 0)
            ColumnPositions = FMAuftragsverwaltung.GetPositionColumnToHide(m_DataSource, "ColumnPositions", bereich)
        End If
    End Sub

    Private Sub LoadBereichDependendCache()
        ' Without a current order there is no Bereich, so all Bereich-dependent lists keep their
        ' previous content.
        If (m_Auftrag2Edit Is Nothing) Then
            Return
        End If

        Dim bereich As Integer = TORTERIO.BLL.FMCommon.CheckDBNull(Of Integer)(m_Auftrag2Edit("Bereich"), 0)

        ' Kategorien und Status eines Bereiches
        KategorienCache = FMAuftragsverwaltung.GetKategorien(m_DataSource, bereich).DefaultView
        PosKategorienCache = FMAuftragsverwaltung.GetKategorienForPosition(m_DataSource, bereich).DefaultView
        StatusCache = FMAuftragsverwaltung.GetStatus(m_DataSource, bereich, False).DefaultView()
        KatOCache = FMAuftragsverwaltung.GetOKategorien(m_DataSource, bereich).DefaultView
        KatUCache = FMAuftragsverwaltung.GetUKategorien(m_DataSource, bereich).DefaultView

        'Set cache to get AuftragEditorView connected to cache
        Kategorien = KategorienCache
        PosKategorien = PosKategorienCache
        Status = StatusCache
        Oberkategorien = KatOCache
        ' Unterkategorien is a separate DataView over the same table, so the RowFilter that
        ' Filter_Kategorie sets on it does not narrow KatUCache.
        Unterkategorien = New DataView(KatUCache.Table)
        ' Status refers to the same view as StatusCache, so removing the template statuses here
        ' also removes them from the bound Status list. Delete only marks the rows, and
        ' AcceptChanges then removes them from the table.
        If m_SecPolicy.GroupLevel > 100 Then
            'Templatestatus löschen

            For Each view As DataRowView In StatusCache
                If CBool(view("IsTemplate")) Then
                    view.Delete()
                End If
            Next
            StatusCache.Table.AcceptChanges()
        End If

        'Load AssignKey for SendMail
        m_SendStatus.Clear()

        ' The keys are collected into m_SendStatus as integers. A key such as "3" is added as 3,
        ' and a key whose text is not an integer is skipped.
        Dim tbl As DataTable = FMAuftragsverwaltung.GetBereichAssign(m_DataSource, "SendMailState", "StatusNum", bereich)

        For Each row As DataRow In tbl.Rows
            If Not m_SendStatus.Contains(row("AssignedKey")) Then
                Dim AssignKeyValue As Integer
                If Int32.TryParse(CType(row("AssignedKey"), String), AssignKeyValue) Then
                    m_SendStatus.Add(AssignKeyValue)
                End If
            End If
        Next

        ' Filter_Kategorie must run after Unterkategorien has been created above, because it sets
        ' that view's RowFilter.
        LoadFilterAuftragStates()
        Filter_Kategorie()
    End Sub

    Private Sub Filter_Kategorie()
        ' OKategorie takes precedence over Kurztitel, which is matched against OName. Single
        ' quotes are doubled for the filter syntax, so O'Neil becomes 'O''Neil'. The filter "1=2"
        ' hides every subcategory when neither value is set.
        If (Not IsDBNull(m_Auftrag2Edit("OKategorie"))) Then
            Unterkategorien.RowFilter = "OKategorie = '" & m_Auftrag2Edit("OKategorie").ToString().Replace("'", "''") & "'"
        ElseIf (Not IsDBNull(m_Auftrag2Edit("Kurztitel"))) Then
            Unterkategorien.RowFilter = "OName = '" & m_Auftrag2Edit("Kurztitel").ToString().Replace("'", "''") & "'"
        Else
            Unterkategorien.RowFilter = "1=2"
        End If
    End Sub

    ''' <summary>
    ''' Walks up the ParentID chain recursively and prepends one entry per level, loading each
    ''' parent from the data source. For order 3 under 2 under root 1, the text grows from ",
    ''' Subauftrag:  3" to "Aktueller Auftrag:  1, Subauftrag:  2, Subauftrag:  3".
    ''' </summary>
    Private Sub GetAuftrag2EditHistoryString(ByVal Auftrag As DataRowView, ByRef HistoryString As String)
        If Not IsDBNull(Auftrag("ParentID")) Then
            HistoryString = ", Subauftrag:  " & Auftrag("Auftragsnummer") & HistoryString
            Dim Auftrag2 As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(m_DataSource, CInt(Auftrag("ParentID")))
            GetAuftrag2EditHistoryString(Auftrag2, HistoryString)
        Else
            HistoryString = "Aktueller Auftrag:  " & Auftrag("Auftragsnummer") & HistoryString
        End If
    End Sub

    Private Function GetSummeVorschau() As Double

        Return 0

    End Function

    ''' <summary>
    ''' Adds up KostenGesch over the sub-orders and counts DBNull as 0, so the values 100, DBNull
    ''' and 50.5 give 150.5. Any exception makes the result -1 rather than a partial sum.
    ''' </summary>
    Private Function GetSummeAufwandGesch() As Double
        Dim Summe As Double = 0

        Try
            If m_SelectionSubAuftraege IsNot Nothing Then

                For Each row As DataRowView In m_SelectionSubAuftraege
                    Summe += If(IsDBNull(row.Item("KostenGesch")), 0, row.Item("KostenGesch"))

                Next
            End If
        Catch ex As Exception
            Summe = -1
        End Try
        Return Summe

    End Function
    ''' <summary>
    ''' Kosten is handled as text: empty text counts as 0, and other text is converted to Double on
    ''' addition. Text that cannot be converted throws, which makes the result -1.
    ''' </summary>
    Private Function GetSummeGPVorschau() As Double
        Dim Summe As Double = 0
        Try
            If SelectionSubPos IsNot Nothing Then

                For Each row As DataRowView In SelectionSubPos
                    Summe += If(row.Item("Kosten").ToString = String.Empty, 0, row.Item("Kosten").ToString)

                Next
            End If
        Catch ex As Exception
            Summe = -1
        End Try
        Return Summe

    End Function

    ''' <summary>
    ''' Beim Anlegen einer neuen Zeile, wird geprueft, was fuer Bereich und wird die richtige Spalte in der Datentabelle gesucht und dort UserColValue gesetzt
    ''' </summary>
    Private Sub m_SelectionSubPosTable_TableNewRow(sender As Object, e As DataTableNewRowEventArgs) Handles m_SelectionSubPosTable.TableNewRow
        ' The new row is held in m_RecentAddedRow only while this handler runs and is reset to
        ' Nothing at the end.
        m_RecentAddedRow = e.Row

        ' Positions are numbered automatically only when the AutoCalcPosNr setting is on for the
        ' order's Bereich.
        If FMAuftragsverwaltung.GetBereichAssignSetting(m_DataSource, "AutoCalcPosNr", Auftrag2Edit("Bereich")) Then
            SetNewPosAuftragsnummer(m_RecentAddedRow)
        End If

        ' Each settings row names a target column in AssignedKeyType and a default value in
        ' AssignedKey. Names that are not columns of the position table are skipped.
        Dim table = FMAuftragsverwaltung.DefaultValuePosition(m_DataSource, "ColumnPositionsValue", 6000)

        If table.Rows.Count > 0 Then
            For Each row As DataRow In table.Rows
                If e.Row.Table.Columns.Contains(row("AssignedKeyType")) Then
                    e.Row.Item(row("AssignedKeyType")) = row("AssignedKey")
                End If
            Next
        End If
        SaveRaiseCanExecuteChanged()
        m_RecentAddedRow = Nothing
    End Sub

    ''' <summary>
    ''' Fügt die Positionsnummer hinzu
    ''' </summary>
    ''' <param name="row"></param>
    Private Sub SetNewPosAuftragsnummer(row As DataRow)
        ' Errors are reported through LogHandler instead of being thrown, so a failed numbering
        ' leaves the new row's Auftragsnummer unset.
        Try
            If row Is Nothing Then Return

            ' Only an empty number is replaced, so a number that was typed in or copied is kept.
            If (IsDBNull(row("Auftragsnummer")) OrElse row("Auftragsnummer") Is Nothing) Then
                Dim neueNummer As Integer = 1
                If m_SelectionSubPosTable?.Rows.Count > 0 Then
                    Dim postNr As Integer = 0
                    For Each comp In m_SelectionSubPosTable.Rows
                        ' The Deleted check comes first, because reading the current value of a
                        ' deleted row throws. AndAlso stops before that read.
                        If comp IsNot row AndAlso comp.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(comp("Auftragsnummer")) AndAlso comp("Auftragsnummer") IsNot Nothing Then
                            ' Hole aktuelle Nummer
                            Dim am As Integer = 0
                            If Integer.TryParse(comp("Auftragsnummer").ToString().Trim(), am) Then
                                ' Nr bestimmen
                                If am > postNr Then
                                    postNr = am
                                End If
                            End If
                        End If
                    Next
                    ' The new number is the highest numeric Auftragsnummer plus one. The numbers
                    ' "1", " 7 " and "A" give 8, because "A" is ignored, and a table with no
                    ' numeric numbers gives 1.
                    neueNummer = postNr + 1
                End If

                row("Auftragsnummer") = neueNummer
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(AuftragEditViewModel), "Fehler beim Weiterführen der Positionsnummer.", ex)
        End Try
    End Sub

    Private Sub m_SelectionSubPosTable_RowChanged(sender As Object, e As DataRowChangeEventArgs) Handles m_SelectionSubPosTable.RowChanged
        ' Deleted and detached rows are skipped because their current values cannot be read. The
        ' flag is False while CalcPosKosten writes Kosten, so that write does not start another
        ' calculation.
        If m_EnablePositionRowChanged AndAlso e.Row.RowState <> DataRowState.Deleted AndAlso e.Row.RowState <> DataRowState.Detached Then

            CalcPosKosten(e.Row)

            ' Only added or modified rows change whether saving is possible. For example, a row
            ' returned to Unchanged by AcceptChanges does not trigger a re-evaluation.
            If e.Row.RowState = DataRowState.Added OrElse e.Row.RowState = DataRowState.Modified Then
                SaveRaiseCanExecuteChanged()
            End If
        End If
    End Sub
    Private Sub m_SelectionSubPosTableMassnahmen_RowChanged(sender As Object, e As DataRowChangeEventArgs) Handles m_SelectionSubPosTableMassnahmen.RowChanged
        If m_EnablePositionRowChanged AndAlso e.Row.RowState <> DataRowState.Deleted AndAlso e.Row.RowState <> DataRowState.Detached Then

            If e.Row.RowState = DataRowState.Added OrElse e.Row.RowState = DataRowState.Modified Then
                SaveRaiseCanExecuteChanged()
            End If
        End If
    End Sub
    Private Sub m_SelectionSubPosTableEvaluierung_RowChanged(sender As Object, e As DataRowChangeEventArgs) Handles m_SelectionSubPosTableEvaluierung.RowChanged
        If m_EnablePositionRowChanged AndAlso e.Row.RowState <> DataRowState.Deleted AndAlso e.Row.RowState <> DataRowState.Detached Then

            If e.Row.RowState = DataRowState.Added OrElse e.Row.RowState = DataRowState.Modified Then
                SaveRaiseCanExecuteChanged()
            End If
        End If
    End Sub

    Private m_EnableSubAuftraegeRowChangedEvent As Boolean = True
    Private Sub m_SelectionSubAuftraegeTable_RowChanged(sender As Object, e As DataRowChangeEventArgs) Handles m_SelectionSubAuftraegeTable.RowChanged
        If m_EnableSubAuftraegeRowChangedEvent Then
            ' Writing IsChanged raises RowChanged again on the same row. Clearing the flag first
            ' makes that nested call do nothing, which prevents endless recursion.
            m_EnableSubAuftraegeRowChangedEvent = False
            e.Row("IsChanged") = True
            SaveRaiseCanExecuteChanged()
            m_EnableSubAuftraegeRowChangedEvent = True
        End If
    End Sub

    Private Sub CalcPosKosten(ByVal row As DataRow)

        If m_EnablePositionRowChanged Then
            Dim Stundensatz As Double = 0
            Dim Dauer As Double = 0

            ' Both values are parsed with the current culture. If either is empty or not a number,
            ' Kosten keeps its previous value.
            If Double.TryParse(row("Wert").ToString(), Dauer) AndAlso Double.TryParse(row("Tarif").ToString(), Stundensatz) Then
                Dim InfoFormat As New NumberFormatInfo
                InfoFormat.NumberDecimalSeparator = ","
                InfoFormat.NumberGroupSeparator = "."

                ' Writing Kosten raises the row and column change events again. With the flag off,
                ' those events do nothing, so the calculation does not recurse.
                m_EnablePositionRowChanged = False
                ' The product is written with a comma as the decimal separator, so Wert 1.5 times
                ' Tarif 3 is stored as "4,5".
                row("Kosten") = (Dauer * Stundensatz).ToString(InfoFormat)
                m_EnablePositionRowChanged = True
            End If
        End If
    End Sub

    Private Sub m_SelectionSubPosTable_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)

        If m_EnablePositionRowChanged Then
            ' The column name is compared in lower case, so "Wert" and "WERT" both trigger the
            ' recalculation. Changes to any other column only re-evaluate whether saving is
            ' possible.
            If e.Column.ColumnName.ToLower() = "wert" OrElse e.Column.ColumnName.ToLower() = "tarif" Then
                CalcPosKosten(e.Row)
            End If
            SaveRaiseCanExecuteChanged()
        End If
    End Sub

End Class
