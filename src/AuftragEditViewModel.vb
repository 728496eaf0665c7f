' Holds the state for editing one order row and its positions, sub-orders and lookup lists, and
' raises PropertyChanged so bindings refresh. Assigning Auftrag2Edit drives the loading. It loads
' the area-dependent data and the list of Bearbeiter, then loads the order's positions or copies a
' template's positions. It sets the defaults for new position rows and loads the sub-orders, the
' history text and the document count. Assigning SelectionSubPosTable splits the positions into
' separate Massnahmen and Evaluierung copies. The lookup caches are Shared, so every instance sees
' the same DataView objects.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.ServiceLocation
Imports Microsoft.VisualBasic.FileIO
Imports ISH.BLL.LROOE
Imports ISHPlugIn
Imports ISH.LocalizationManager.ParameterHandling
Imports ISH.BLL

Partial Public Class AuftragEditViewModel

    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Public command parameter whose value is the same text as its name.
    ''' </summary>
    Public Const COMMANDPARAM_CANCEL_SAVE As String = "COMMANDPARAM_CANCEL_SAVE"

    ''' <summary>
    ''' The order row being edited; it is set only through the Auftrag2Edit setter.
    ''' </summary>
    Private WithEvents m_Auftrag2Edit As DataRowView

    Private m_NummerInternExists As Boolean

    ''' <summary>
    ''' m_SelectionSubPos is the DefaultView of m_SelectionSubPosTable. The Massnahmen and
    ''' Evaluierung views sit on separate tables made by ToTable, so edits in them do not flow back
    ''' to the main positions table.
    ''' </summary>
    Private WithEvents m_SelectionSubPos As DataView
    Private WithEvents m_SelectionSubPosMassnahmen As DataView
    Private WithEvents m_SelectionSubPosEvaluierung As DataView
    Private m_SelectionSubAuftraege As DataView

    Private m_Auftrag2EditHistoryString As String
    Private m_Status As DataView
    Private m_Kategorien As DataView
    Private m_PosKategorien As DataView
    Private m_Oberkategorien As DataView
    Private m_Unterkategorien As DataView
    Private m_ATGeberHistory As DataView
    Private m_Person1History As DataView
    Private m_BearbeiterHistory As DataView
    Private m_Bearbeiter As DataView

    Private m_CanEdit As Boolean
    Private m_CanAdminEdit As Boolean

    Private m_AuftragEdit As AuftragEdit
    Private m_DuplicatedAuftrag As Boolean

    Private m_RechnungenZurPosition As DataView
    Private m_RechnungenShowAll As Boolean

    Private m_SelectedItem As DataRowView

    Private m_SummeGPVorschau As Double
    Private m_SummeAufwandGesch As Double
    Private m_SummeVorschau As Double

    Private m_IsDirty As Boolean

    Private m_IsSaving As Boolean

    Private m_DataSource As ISH.XMLStructure.ISHDataSource
    Private m_PluginManager As ISH.PlugInLib.PlugInManager

    Private m_SecPolicy As LROOESecurityPolicy

    ''' <summary>
    ''' True from the first to the last statement of the Auftrag2Edit setter, so code reacting to
    ''' changes can tell a reload from a user edit.
    ''' </summary>
    Private m_IsAuftrag2EditChanging As Boolean
    Private m_TempRowFilter As String

    Private m_Parent As DataRowView
    Private m_ParentParent As DataRowView

    Private m_StandortSelectorForm As StandortSelector

    Private m_GewerkFilter As String

    Public Property IsNewAuftrag As Boolean

    Private AdditionalData As New AdditionalAuftragData

    Private m_ColumnPositions As DataTable

    Private m_FilterAuftragStates As DataTable

    ''' <summary>
    ''' Shared by all instances and keyed by an integer. Each entry maps column-like names to string
    ''' values.
    ''' </summary>
    Public Shared ReadOnly Property SavedNewAuftragValues As New Dictionary(Of Integer, Dictionary(Of String, String))

    Public Property GewerkFilter As String
        Get
            Return m_GewerkFilter
        End Get
        Set(value As String)
            m_GewerkFilter = value
            OnPropertyChanged("GewerkFilter")
        End Set
    End Property

    Public Property ColumnPositions As DataTable
        Get
            Return m_ColumnPositions
        End Get
        Set(value As DataTable)
            m_ColumnPositions = value
        End Set
    End Property


    ''' <summary>
    ''' Only the table is kept: the getter returns its DefaultView. A view passed in therefore loses
    ''' its own filter and sort. Setting Nothing clears the table.
    ''' </summary>
    Public Property FilterAuftragStates As DataView
        Get
            Return m_FilterAuftragStates.DefaultView
        End Get
        Set(value As DataView)
            m_FilterAuftragStates = If(value Is Nothing, Nothing, value.Table)
            OnPropertyChanged("FilterAuftragStates")
        End Set
    End Property

    Public Property SubPosDataGrid As ISH.Wpf.Controls.DataGrid

    Private m_LiegBearbeiterConverter As New LiegBearbeiterConverter

    ''' <summary>
    ''' Fills Bearbeiter from the converter's table for the given Standort. If that table is empty,
    ''' it falls back to the person history for the order's area and the first six characters of its
    ''' Standort. This fallback reads m_Auftrag2Edit rather than the argument, so that field must
    ''' already hold the new row.
    ''' </summary>
    Private Sub GetBearbeiter(standort As Object)
        Dim bearbeiterTable = DirectCast(m_LiegBearbeiterConverter.Convert(standort, Nothing, Nothing, Nothing), DataTable)
        If bearbeiterTable.Rows.Count > 0 Then
            Bearbeiter = bearbeiterTable.DefaultView
        Else
            ' A DBNull Bereich is passed on as 0.
            Dim bereich As Integer = CInt(If(IsDBNull(m_Auftrag2Edit.Item("bereich")), 0, m_Auftrag2Edit.Item("bereich")))
            ' For example, "ABCDEF12" becomes "ABCDEF", while an empty Standort or one of only 3
            ' characters gives String.Empty.
            Dim standortWithoutObjekttyp As String = If(m_Auftrag2Edit.Item("standort").ToString = String.Empty OrElse m_Auftrag2Edit.Item("standort").ToString.Length < 6, _
                                                                String.Empty, _
                                                                m_Auftrag2Edit.Item("standort").ToString.Substring(0, 6))

            Bearbeiter = FMAuftragsverwaltung.SelectPersonHistory(m_DataSource, "Bearbeiter", _
                                                                  standortWithoutObjekttyp, bereich).DefaultView
        End If
    End Sub

    Public Property IsDirty As Boolean
        Get
            Return m_IsDirty
        End Get
        Set(value As Boolean)
            m_IsDirty = value
            OnPropertyChanged("IsDirty")
        End Set
    End Property

    ''' <summary>
    ''' Open report windows, one per Guid key.
    ''' </summary>
    Dim m_ReportWindows As New Dictionary(Of Guid, FReports)

    Private m_StdPrior As Integer

    Public Property AssignCompanyFromGewerkStandort As Boolean
    Public Property KategorieDefaultTexts As DataTable
    Public Property StandortObjekttypText As DataTable
    Public Property StandortLiegIDText As DataTable

    Private m_CurrentAuftragsnummer As String
    Private m_SelectedSubAuftraege As IList

    Private m_PosSum As String

    Private WithEvents m_SelectionSubPosTable As DataTable
    Private WithEvents m_SelectionSubPosTableMassnahmen As DataTable
    Private WithEvents m_SelectionSubPosTableEvaluierung As DataTable
    Private WithEvents m_SelectionSubAuftraegeTable As DataTable

    ''' <summary>
    ''' Shared lookup views. The read-only properties below return these objects directly, so a
    ''' filter or sort set on one is seen by every instance.
    ''' </summary>
    Private Shared KostenstelleCache As DataView
    Private Shared EinheitenCache As DataView
    Private Shared FirmenCache As DataView
    Private Shared TypenCache As DataView
    Private Shared PrioritaetenCache As DataView
    Private Shared DienststellenCache As DataView
    Private Shared VergabeTypenCache As DataView
    Private Shared KategorienCache As DataView
    Private Shared PosKategorienCache As DataView
    Private Shared StatusCache As DataView
    Private Shared KatOCache As DataView
    Private Shared KatUCache As DataView

    ''' <summary>
    ''' A HashSet, so adding a status number twice keeps a single entry.
    ''' </summary>
    Private m_SendStatus As New HashSet(Of Integer)

    Private m_InstanceID As Guid
    Private m_RecentAddedRow As DataRow
    Private m_EnablePositionRowChanged As Boolean = True
    Private m_CanExecuteChangedRaised As Boolean

    ''' <summary>
    ''' Message text saying that, at the current status, a company mailbox with mail flag "Auftrag"
    ''' and an e-mail address, or an Ausführender/Bearbeiter, must be chosen.
    ''' </summary>
    Private Const MsgNotSendable As String = "Bei dem aktuellen Status muss ein Firmenpostfach mit Mailversandkennzeichnung ""Auftrag"" und Emailadresse oder ein Ausführender/Bearbeiter ausgewählt werden."


#Region "Commands"
    Private m_CommandTestSave As DelegateCommand(Of String)
    Private m_CommandSaveOnly As DelegateCommand(Of String)
    Private m_CommandSave As DelegateCommand(Of String)
    Private m_CommandStandortChanged As DelegateCommand(Of Object)
    Private m_CommandCancel As DelegateCommand(Of String)
    Private m_CommandPrint As DelegateCommand(Of String)

    Private m_CommandNewSubAuftrag As DelegateCommand(Of Object)
    ''' <summary>
    ''' Lower-case column names covering identity, numbering, short title, status, print/document
    ''' counters and change/creation fields.
    ''' </summary>
    Private m_NotCopyColumns As String() = {"id", "parentid", "auftragsnummer", "auftragsnummer_jahr", "auftragsnummer_nummer", "jahr", "nummer", "kurztitel", "statusnum", "statusbem", "isprinted", "doccount", "chdat", "chuid", "cruid"}
    Private m_CommandDeleteSubAuftrag As DelegateCommand(Of Object)
    Private m_CommandShowPosDocuments As DelegateCommand(Of Object)
    Private m_CommandEditSubAuftrag As DelegateCommand(Of Object)
    Private m_CommandSetStatus As DelegateCommand(Of Object)
    Private m_CommandSelectPerson As DelegateCommand(Of System.Windows.FrameworkElement)
    Private m_CommandDocuments As DelegateCommand(Of String)


    Public Event GetATVDocPath As GetATVDocPathEventHandler

    ''' <summary>
    ''' Further document categories and words that the document dialog shows beside the order's own.
    ''' </summary>
    Public Property DocumentsExtraCatIds As IEnumerable(Of Integer) = New Integer() {}
    ''' <summary>
    ''' Both lists start as empty arrays rather than Nothing, so callers can enumerate them without
    ''' a null check.
    ''' </summary>
    Public Property DocumentsExtraWordIds As IEnumerable(Of Integer) = New Integer() {}

    Private m_CommandSelectStandort As DelegateCommand(Of String)

    Private m_CommandNewKat As DelegateCommand(Of String)

    Private m_BearbeitenCommand As DelegateCommand(Of Object)

    Private m_CommandCreatePos As DelegateCommand(Of Object)
    Private m_CommandHistory As DelegateCommand(Of String)
    Private m_CommandGoToMangel As DelegateCommand(Of String)
    Private m_CommandGoToAnlage As DelegateCommand(Of String)
    Private m_CommandInsertTemplatePosFast As DelegateCommand(Of DataRowView)
    Private m_CommandInsertTemplatePos As DelegateCommand(Of String)

    Private m_CommandSchlagwoerter As DelegateCommand(Of Object)
    Public Event Closed As ClosedEventHandler
    Public Event Saving As SavingEventHandler
    Public Event SavingError As SavingErrorEventHandler

#End Region

#Region "Property Changed"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

    ''' <summary>
    ''' Setting a non-null row loads everything that depends on it, in the order below. Setting
    ''' Nothing only clears the field. Both cases then notify, refresh the save command, reload the
    ''' column positions and update the report windows.
    ''' </summary>
    Public Property Auftrag2Edit As DataRowView
        Get
            Return m_Auftrag2Edit
        End Get
        Set(value As DataRowView)
            m_IsAuftrag2EditChanging = True
            If value IsNot Nothing Then
                m_Auftrag2Edit = value
                ' Runs right after the field is assigned, so this loader and the ones after it see
                ' the new row.
                LoadBereichDependendCache()
                ' Must follow the field assignment, because GetBearbeiter's fallback reads
                ' m_Auftrag2Edit.
                GetBearbeiter(value("Standort"))
                GetPersonHistory()
                NummerInternExists = False
                DuplicatedAuftrag = False
                ' Read once here and reused for the template and unit lookups below, where a
                ' DBNull Bereich becomes 0.
                Dim bereich As Object = m_Auftrag2Edit("Bereich")
                ' The four area settings load only when Bereich has a value. Otherwise they keep
                ' whatever values they held before.
                If m_Auftrag2Edit IsNot Nothing AndAlso Not IsDBNull(bereich) Then
                    AssignCompanyFromGewerkStandort = FMAuftragsverwaltung.GetBereichAssignSetting(m_DataSource, "AssignCompanyFromGewerkStandort", CInt(bereich))
                    KategorieDefaultTexts = FMAuftragsverwaltung.GetBereichAssign(m_DataSource, "KategorieDefaultText", "ID", CInt(bereich))
                    StandortObjekttypText = FMAuftragsverwaltung.GetBereichAssign(m_DataSource, "StandortDefaultText", "Objekttyp", CInt(bereich))
                    StandortLiegIDText = FMAuftragsverwaltung.GetBereichAssign(m_DataSource, "StandortLiegDefaultText", "ID", CInt(bereich))
                End If
                ' An existing order (ID set) loads its own positions and looks up its parent. The
                ' grandparent is looked up only when a parent row was found and that parent has a
                ' ParentID itself.
                If m_Auftrag2Edit IsNot Nothing AndAlso Not IsDBNull(m_Auftrag2Edit("ID")) Then
                    SelectionSubPosTable = FMAuftragsverwaltung.GetPositions(m_DataSource, CStr(m_Auftrag2Edit("ID")))
                    If Not IsDBNull(m_Auftrag2Edit("ParentID")) Then
                        Parent = FMAuftragsverwaltung.GetAuftragFromID(m_DataSource, CInt(m_Auftrag2Edit("ParentID")))
                        If Parent IsNot Nothing AndAlso Not IsDBNull(Parent("ParentID")) Then
                            ParentParent = FMAuftragsverwaltung.GetAuftragFromID(m_DataSource, CInt(Parent("ParentID")))
                        End If
                    End If
                Else
                    ' This branch handles an order without ID. A missing Bereich is passed as 0.
                    Dim templateAuftragId As Integer = FMAuftragsverwaltung.GetBereichAssignedKey(m_DataSource, "TemplateAuftragId", "ID", TORTERIO.BLL.FMCommon.CheckDBNull(Of Integer)(bereich, 0))
                    ' The template's positions get their IDs cleared. AcceptChanges then marks the
                    ' rows Unchanged, because SetAdded throws on rows that are not Unchanged.
                    ' After SetAdded each copied row is in the Added state, so it is treated as a
                    ' new row of this order.
                    If templateAuftragId > 0 Then
                        Dim templatePositions As DataTable = FMAuftragsverwaltung.GetPositions(m_DataSource, CStr(templateAuftragId))
                        For Each row As DataRow In templatePositions.Rows
                            row("ID") = DBNull.Value
                            row("ParentID") = DBNull.Value
                        Next
                        templatePositions.AcceptChanges()
                        For Each row As DataRow In templatePositions.Rows
                            row.SetAdded()
                        Next
                        SelectionSubPosTable = templatePositions
                    Else
                        ' With no template configured (key 0 or below), positions are queried with
                        ' ID 0.
                        SelectionSubPosTable = FMAuftragsverwaltung.GetPositions(m_DataSource, CStr(0))
                    End If
                End If
                ' New position rows default to today's date, but only if the column exists.
                If SelectionSubPosTable IsNot Nothing AndAlso SelectionSubPosTable.Columns.Contains("Beginndatum") Then
                    SelectionSubPosTable.Columns("Beginndatum").DefaultValue = Now.Date
                End If
                ' These defaults apply to every row added to the positions table afterwards: IsPos
                ' True, status 10 with text "Offen", Wert 1. The columns must exist in the loaded
                ' table.
                m_SelectionSubPosTable.Columns("IsPos").DefaultValue = True
                m_SelectionSubPosTable.Columns("StatusNum").DefaultValue = 10
                m_SelectionSubPosTable.Columns("StatusBem").DefaultValue = "Offen"
                m_SelectionSubPosTable.Columns("Wert").DefaultValue = 1
                ' Any key above -1, including 0, is taken as configured. For -1 the default
                ' becomes the ID of the first row in Einheiten.
                Dim einheitId As Integer = FMAuftragsverwaltung.GetBereichAssignedKey(m_DataSource, "Default", "Einheit", TORTERIO.BLL.FMCommon.CheckDBNull(Of Integer)(bereich, 0))
                If einheitId > -1 Then
                    m_SelectionSubPosTable.Columns("EinheitID").DefaultValue = einheitId
                Else
                    m_SelectionSubPosTable.Columns("EinheitID").DefaultValue = Einheiten(0)("ID")
                End If
                ' Untyped helper columns EB0–EB4. The table is new on each assignment, so the
                ' names do not clash with earlier additions.
                m_SelectionSubPosTable.Columns.Add("EB0")
                m_SelectionSubPosTable.Columns.Add("EB1")
                m_SelectionSubPosTable.Columns.Add("EB2")
                m_SelectionSubPosTable.Columns.Add("EB3")
                m_SelectionSubPosTable.Columns.Add("EB4")
                ' Runs after the positions are in place.
                LoadSubAuftraege()
                ' Cleared first so that GetAuftrag2EditHistoryString builds the text from an empty
                ' string.
                Auftrag2EditHistoryString = ""
                GetAuftrag2EditHistoryString(m_Auftrag2Edit, Auftrag2EditHistoryString)
                ' The count is written only when it is above zero and the column exists. A count
                ' of 0 leaves the row's current value untouched.
                If Not IsDBNull(value("Auftragsnummer")) Then
                    Dim docCount As Integer = FMAuftragsverwaltung.GetDocumentCount(m_DataSource, CStr(value("Auftragsnummer")))
                    If docCount > 0 AndAlso Auftrag2Edit.Row.Table.Columns.Contains("DocCount") Then
                        Auftrag2Edit("DocCount") = docCount
                    End If
                End If
            Else
                m_Auftrag2Edit = Nothing
            End If
            ' The steps from here on run for both null and non-null values. The flag is cleared
            ' last.
            OnPropertyChanged("Auftrag2Edit")
            SaveRaiseCanExecuteChanged()
            LoadColumnPositions()
            UpdateReportWindows()
            m_IsAuftrag2EditChanging = False
        End Set
    End Property

    ''' <summary>
    ''' The getter returns Nothing when no order is set. A DBNull number gives an empty string,
    ''' because DBNull.ToString returns "". The setter needs Auftrag2Edit to be non-null.
    ''' </summary>
    Public Property CurrentAuftragsnummer As String
        Get
            Return Auftrag2Edit?("Auftragsnummer")?.ToString()
        End Get
        Set(value As String)
            Auftrag2Edit("Auftragsnummer") = value
            OnPropertyChanged("CurrentAuftragsnummer")
        End Set
    End Property

    Public Property SelectionSubPosTable As DataTable
        Get
            Return m_SelectionSubPosTable
        End Get
        Set(value As DataTable)
            ' Computed sort key holding the last six characters of "00000" + Auftragsnummer
            ' (SUBSTRING is 1-based). "7" gives "000007", "123" gives "000123" and "1234567" gives
            ' "234567". Text sorting therefore follows numeric order up to six digits. A table
            ' passed in must not already contain PosNRSort, or Add throws.
            value.Columns.Add("PosNRSort", GetType(String), "substring('00000' + Auftragsnummer,len(auftragsnummer),99)")
            m_SelectionSubPosTable = value
            OnPropertyChanged("SelectionSubPosTable")
            ' The field is assigned before the SelectionSubPos setter because that setter attaches
            ' handlers to m_SelectionSubPosTable, not to the view passed in.
            SelectionSubPos = m_SelectionSubPosTable?.DefaultView
            SelectionSubPos.Sort = "PosNRSort"
            ' The filter on the main default view is set temporarily so ToTable can copy the
            ' Massnahmen and the Evaluierung rows, sorted by PosNRSort, into independent tables.
            ' It is then cleared. Each filter change also raises ListChanged on the handler
            ' attached just before.
            With SelectionSubPos
                .RowFilter = "AnwaltNOE = 'Massnahmen'"
                ' The copy is stored in the field before the property is set, because that setter
                ' attaches ColumnChanged to the field's table.
                m_SelectionSubPosTableMassnahmen = .ToTable()
                SelectionSubPosMassnahmen = m_SelectionSubPosTableMassnahmen.DefaultView
                .RowFilter = "AnwaltNOE = 'Evaluierung'"
                m_SelectionSubPosTableEvaluierung = .ToTable()
                SelectionSubPosEvaluierung = m_SelectionSubPosTableEvaluierung.DefaultView
                .RowFilter = ""
            End With
        End Set
    End Property

    ''' <summary>
    ''' Handlers are removed and added on m_SelectionSubPosTable rather than on value, so that field
    ''' must already reference the new table. Removal happens only when a previous view existed.
    ''' </summary>
    Public Property SelectionSubPos As DataView
        Get
            Return m_SelectionSubPos
        End Get
        Set(value As DataView)
            If m_SelectionSubPos IsNot Nothing Then
                RemoveHandler m_SelectionSubPosTable.DefaultView.ListChanged, AddressOf m_SelectionSubPosTable_DefaultViewListChanged
                RemoveHandler m_SelectionSubPosTable.ColumnChanged, AddressOf m_SelectionSubPosTable_ColumnChanged
            End If
            m_SelectionSubPos = value
            AddHandler m_SelectionSubPosTable.DefaultView.ListChanged, AddressOf m_SelectionSubPosTable_DefaultViewListChanged
            AddHandler m_SelectionSubPosTable.ColumnChanged, AddressOf m_SelectionSubPosTable_ColumnChanged
            OnPropertyChanged("SelectionSubPos")
        End Set
    End Property

    ''' <summary>
    ''' Like SelectionSubPos, the handler goes on m_SelectionSubAuftraegeTable, which must be set
    ''' first. Both sums are recomputed on every assignment.
    ''' </summary>
    Public Property SelectionSubAuftraege As DataView
        Get
            Return m_SelectionSubAuftraege
        End Get
        Set(value As DataView)
            If m_SelectionSubAuftraege IsNot Nothing Then
                RemoveHandler m_SelectionSubAuftraegeTable.DefaultView.ListChanged, AddressOf m_SelectionSubAuftraegeTable_DefaultViewListChanged
            End If
            m_SelectionSubAuftraege = value
            AddHandler m_SelectionSubAuftraegeTable.DefaultView.ListChanged, AddressOf m_SelectionSubAuftraegeTable_DefaultViewListChanged
            SummeAufwandGesch = GetSummeAufwandGesch()
            SummeVorschau = GetSummeVorschau()
            OnPropertyChanged("SelectionSubAuftraege")
        End Set
    End Property

    Public Property SelectionSubPosMassnahmen As DataView
        Get
            Return m_SelectionSubPosMassnahmen
        End Get
        Set(value As DataView)
            If SelectionSubPosMassnahmen IsNot Nothing Then
                RemoveHandler m_SelectionSubPosTableMassnahmen.ColumnChanged, AddressOf m_SelectionSubPosTable_ColumnChanged
            End If
            ' A null view makes the comparison yield Nothing, which If treats as False, so the
            ' block is skipped. If any row has a non-empty Schlagwoerter, the whole unfiltered
            ' view is copied, passed to GetFolgeauftraegeSFK and used in place of value.
            If value?.Table.Rows.Count > 0 Then
                value.RowFilter = "Schlagwoerter <> ''"
                If value.ToTable()?.Rows.Count > 0 Then
                    ' The filter must be cleared before ToTable, or the copy would hold only the
                    ' rows with Schlagwoerter.
                    value.RowFilter = ""
                    Dim massnahmenTable As DataTable = value.ToTable()
                    GetFolgeauftraegeSFK(massnahmenTable)
                    m_SelectionSubPosTableMassnahmen = massnahmenTable
                    value = m_SelectionSubPosTableMassnahmen.DefaultView
                Else
                    value.RowFilter = ""
                End If
            End If
            m_SelectionSubPosMassnahmen = value
            ' Attached to the field's table, which at this point is either the copy made above or
            ' the table assigned by the caller beforehand.
            AddHandler m_SelectionSubPosTableMassnahmen.ColumnChanged, AddressOf m_SelectionSubPosTable_ColumnChanged
            OnPropertyChanged("SelectionSubPosMassnahmen")
        End Set
    End Property

    Public Property SelectionSubPosEvaluierung As DataView
        Get
            Return m_SelectionSubPosEvaluierung
        End Get
        Set(value As DataView)
            If SelectionSubPosEvaluierung IsNot Nothing Then
                RemoveHandler m_SelectionSubPosTableEvaluierung.ColumnChanged, AddressOf m_SelectionSubPosTable_ColumnChanged
            End If
            m_SelectionSubPosEvaluierung = value
            ' As with Massnahmen, the handler goes on the field's table, which the caller must set
            ' before this property.
            AddHandler m_SelectionSubPosTableEvaluierung.ColumnChanged, AddressOf m_SelectionSubPosTable_ColumnChanged
            OnPropertyChanged("SelectionSubPosEvaluierung")
        End Set
    End Property

    Public Property SelectedSubAuftraege As IList
        Get
            Return m_SelectedSubAuftraege
        End Get
        Set(value As IList)
            m_SelectedSubAuftraege = value
            ' The status command re-evaluates whether it can run each time the selection list is
            ' replaced.
            CommandSetStatus.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedSubAuftraege")
        End Set
    End Property

    ''' <summary>
    ''' Returns the Shared cache directly, so it is Nothing until that cache has been filled.
    ''' </summary>
    Public ReadOnly Property Kostenstellen As DataView
        Get
            Return KostenstelleCache
        End Get
    End Property

    Public ReadOnly Property Einheiten As DataView
        Get
            Return EinheitenCache
        End Get
    End Property

    Public ReadOnly Property Prioritaeten As DataView
        Get
            Return PrioritaetenCache
        End Get
    End Property

    Public ReadOnly Property Firmen As DataView
        Get
            Return FirmenCache
        End Get
    End Property

    Public ReadOnly Property Typen As DataView
        Get
            Return TypenCache
        End Get
    End Property

    Public ReadOnly Property Dienststellen As DataView
        Get
            Return DienststellenCache
        End Get
    End Property

    Public ReadOnly Property VergabeTypen As DataView
        Get
            Return VergabeTypenCache
        End Get
    End Property

    ''' <summary>
    ''' Kategorien and the properties below store the value and raise PropertyChanged with their own
    ''' name. They do not check whether the value actually changed.
    ''' </summary>
    Public Property Kategorien As DataView
        Get
            Return m_Kategorien
        End Get
        Set(value As DataView)
            m_Kategorien = value
            OnPropertyChanged("Kategorien")
        End Set
    End Property

    Public Property Status As DataView
        Get
            Return m_Status
        End Get
        Set(value As DataView)
            m_Status = value
            OnPropertyChanged("Status")
        End Set
    End Property

    Public Property PosKategorien As DataView
        Get
            Return m_PosKategorien
        End Get
        Set(value As DataView)
            m_PosKategorien = value
            OnPropertyChanged("PosKategorien")
        End Set
    End Property

    Public Property Oberkategorien As DataView
        Get
            Return m_Oberkategorien
        End Get
        Set(value As DataView)
            m_Oberkategorien = value
            OnPropertyChanged("Oberkategorien")
        End Set
    End Property

    Public Property Unterkategorien As DataView
        Get
            Return m_Unterkategorien
        End Get
        Set(value As DataView)
            m_Unterkategorien = value
            OnPropertyChanged("Unterkategorien")
        End Set
    End Property

    Public Property Auftrag2EditHistoryString As String
        Get
            Return m_Auftrag2EditHistoryString
        End Get
        Set(value As String)
            m_Auftrag2EditHistoryString = value
            OnPropertyChanged("Auftrag2EditHistoryString")
        End Set
    End Property

    Public Property CanEdit As Boolean
        Get
            Return m_CanEdit
        End Get
        Set(value As Boolean)
            m_CanEdit = value
            OnPropertyChanged("CanEdit")
        End Set
    End Property

    Public Property CanAdminEdit As Boolean
        Get
            Return m_CanAdminEdit
        End Get
        Set(value As Boolean)
            m_CanAdminEdit = value
            OnPropertyChanged("CanAdminEdit")
        End Set
    End Property

    Public Property ATGeberHistory As DataView
        Get
            Return m_ATGeberHistory
        End Get
        Set(value As DataView)
            m_ATGeberHistory = value
            OnPropertyChanged("ATGeberHistory")
        End Set
    End Property

    Public Property Person1History As DataView
        Get
            Return m_Person1History
        End Get
        Set(value As DataView)
            m_Person1History = value
            OnPropertyChanged("Person1History")
        End Set
    End Property

    Public Property BearbeiterHistory As DataView
        Get
            Return m_BearbeiterHistory
        End Get
        Set(value As DataView)
            m_BearbeiterHistory = value
            OnPropertyChanged("BearbeiterHistory")
        End Set
    End Property

    Public Property Bearbeiter As DataView
        Get
            Return m_Bearbeiter
        End Get
        Set(value As DataView)
            ' Set by GetBearbeiter either from the converter's table or from the person-history
            ' fallback.
            m_Bearbeiter = value
            OnPropertyChanged("Bearbeiter")
        End Set
    End Property
End Class
