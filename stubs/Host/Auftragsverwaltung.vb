' Stand-in for the host's business layer for orders (ISH.BLL, with the TORTERIO.BLL names
' inheriting it). No database runs: each data call answers with a new table that has the columns
' its callers read and no rows, or with a neutral value. GetAuftragFromID answers one row with the
' given ID, and the stand-in counts IDs and order numbers up from 1. The template catalogues are
' rows of the template table (IsKatalog True, name in TEXT1). The stored layouts: by Bereich and
' per user the newer form with ucPositionsSubAuftraege; by edit ID the older form with the
' toolkit's grids dgPos and dgSub.
Namespace ISH.BLL

    ''' <summary>Builds the empty tables the stand-in answers with. A column is "Name" or "Name:Type".</summary>
    Friend Class Tables

        ''' <summary>
        ''' Each call builds a fresh table, so callers never share rows, and the data source
        ''' argument is read only by GetConfiguredValidationRules. The two counters are shared by
        ''' every caller in the process and only grow. GetNextAuftrag, SaveAuftrag for a row without
        ''' a positive ID, and InsertPosition all draw from the ID counter. An order number is the
        ''' four-digit year followed by the count padded to six digits, which is why GetNextAuftrag
        ''' can split it with Left 4 and Right 6. Saving a row from GetNextAuftrag answers the ID it
        ''' already reserved. GetAuftragFromID accepts its row's changes, so that row reads as
        ''' unchanged.
        ''' </summary>
        Public Shared Function Create(ParamArray columns As String()) As DataTable
            Dim dt As New DataTable
            For Each column In columns
                Dim parts = column.Split(":"c)
                dt.Columns.Add(parts(0), If(parts.Length > 1, Type.GetType("System." & parts(1)), GetType(String)))
            Next
            Return dt
        End Function

        ''' <summary>The columns of an order; positions and sub-orders are orders too.</summary>
        Public Shared Function Auftraege() As DataTable
            Return Create("ID:Int32", "ParentID:Int32", "Bereich:Int32", "Auftragsnummer", "Jahr", "Nummer",
                          "Auftragsnummer_Jahr", "Auftragsnummer_Nummer", "Kurztitel", "Langtitel", "StatusNum:Int32",
                          "StatusBem", "Beginndatum:DateTime", "Endedatum:DateTime", "Standort", "Projekt", "Firma:Int32",
                          "FirmaPostId:Int32", "Auftraggeber", "Bearbeiter", "Ausfuehrende", "Kategorie:Int32",
                          "OKategorie:Int32", "Kostenstelle", "Dienststelle", "Typ:Int32", "Wert:Double", "EinheitID:Int32",
                          "Tarif", "Kosten", "KostenGesch:Double", "IsPos:Boolean", "IsPrinted:Boolean", "AnwaltNOE",
                          "Schlagwoerter", "Bemerkung", "TechBemerkung", "NummerIntern", "CHDAT:DateTime", "CHUID:Int32",
                          "CRUID:Int32", "EditID:Int32", "DocCount:Int32", "_AssignedHID")
        End Function

    End Class

    Public Class FMAuftragsverwaltung

        Public Class ValidateableColumn
            Public Property Name As String
            Public Property NullValues As New List(Of String)
        End Class

        Private Shared m_LastID As Integer
        Private Shared m_LastNummer As Integer

#Region "Layouts and Bereich settings"

        ''' <summary>A stored edit layout: the order's title, the given part in the middle row, save and cancel.</summary>
        Private Shared Function EditLayout(namespaces As String, middle As String) As String
            Return "<Grid xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" " & namespaces & ">" &
                "<Grid.RowDefinitions><RowDefinition Height=""Auto""/><RowDefinition Height=""*""/><RowDefinition Height=""Auto""/></Grid.RowDefinitions>" &
                "<TextBox Name=""txtTitelKurz"" Text=""{Binding Auftrag2Edit[Kurztitel]}""/>" & middle &
                "<StackPanel Grid.Row=""2"" Orientation=""Horizontal"">" &
                "<Button Content=""Speichern"" Command=""{Binding CommandSave}""/><Button Content=""Abbrechen"" Command=""{Binding CommandCancel}""/>" &
                "</StackPanel></Grid>"
        End Function

        ''' <summary>The newer form, by Bereich or user: positions and sub-orders in ucPositionsSubAuftraege.</summary>
        Private Shared ReadOnly BereichLayout As String = EditLayout(
            "xmlns:local=""clr-namespace:Auftrag.Core;assembly=Auftrag.Core""", "<local:ucPositionsSubAuftraege Grid.Row=""1""/>")

        ''' <summary>The older form, by edit ID: positions and sub-orders in the toolkit's grids dgPos and dgSub.</summary>
        Private Shared ReadOnly IDLayout As String = EditLayout(
            "xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" xmlns:wpftk=""clr-namespace:Microsoft.Windows.Controls;assembly=WPFToolkit""",
            "<UniformGrid Grid.Row=""1"" Columns=""1"">" &
            "<wpftk:DataGrid x:Name=""dgPos"" ItemsSource=""{Binding SelectionSubPos}""/>" &
            "<wpftk:DataGrid x:Name=""dgSub"" ItemsSource=""{Binding SelectionSubAuftraege}"" IsReadOnly=""True""/>" &
            "</UniformGrid>")

        Public Shared Function GetEditXaml(ds As ISH.XMLStructure.ISHDataSource, userId As Integer) As String
            Return BereichLayout
        End Function

        Public Shared Function GetEditXamlByID(ds As ISH.XMLStructure.ISHDataSource, editId As Integer) As String
            Return IDLayout
        End Function

        Public Shared Function GetEditXamlFromBereich(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer) As String
            Return BereichLayout
        End Function

        Public Shared Function GetBereich(ds As ISH.XMLStructure.ISHDataSource, typeName As String, assignedKeyType As String, assignedKey As String, rkvId As String, hid As String, groupId As Integer, appSpaceId As Integer) As Integer
            Return 0
        End Function

        ''' <summary>-1: nothing is assigned for this Bereich.</summary>
        Public Shared Function GetBereichAssignedKey(ds As ISH.XMLStructure.ISHDataSource, typeName As String, assignedKeyType As String, bereich As Integer) As Integer
            Return -1
        End Function

        Public Shared Function GetBereichAssignedKeyType(ds As ISH.XMLStructure.ISHDataSource, typeName As String, bereich As Integer) As String
            Return ""
        End Function

        Public Shared Function GetBereichAssignSetting(ds As ISH.XMLStructure.ISHDataSource, setting As String, bereich As Integer) As Boolean
            Return False
        End Function

        Public Shared Function GetBereichAssign(ds As ISH.XMLStructure.ISHDataSource, typeName As String, assignedKeyType As String, bereich As Integer) As DataTable
            Return Tables.Create("AssignedKey", "AssignedKeyType", "RKV_KEY", "Displayname")
        End Function

        Public Shared Function DefaultValuePosition(ds As ISH.XMLStructure.ISHDataSource, typeName As String, bereich As Integer) As DataTable
            Return Tables.Create("AssignedKey", "AssignedKeyType")
        End Function

        Public Shared Function GetPositionColumnToHide(ds As ISH.XMLStructure.ISHDataSource, typeName As String, bereich As Integer) As DataTable
            Return Tables.Create("ColumnName")
        End Function

        Public Shared Function GetBereichSubColumns(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer, historyId As String) As DataTable
            Return Tables.Create("ColumnName", "DisplayName")
        End Function

        Public Shared Function GetBereichPositionColumns(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer, historyId As String) As DataTable
            Return Tables.Create("ColumnName", "DisplayName")
        End Function

        Public Shared Function CopyValuesToSubAuftrag(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer) As String
            Return Nothing
        End Function

        Public Shared Function GetBereichAssignValidateColumns(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer, level As Integer, statusNum As Integer) As List(Of ValidateableColumn)
            Return New List(Of ValidateableColumn)
        End Function

        Public Shared Function GetBereichAssignValidatePosColumns(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer, level As Integer, statusNum As Integer) As List(Of String)
            Return New List(Of String)
        End Function

        ''' <summary>The rules the host configures for a Bereich: what the caller handed the data source.</summary>
        Public Shared Function GetConfiguredValidationRules(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer) As Dictionary(Of Integer, String)
            Return ds.ValidationRules
        End Function

#End Region

#Region "Lookup lists"

        Public Shared Function GetEinheiten(ds As ISH.XMLStructure.ISHDataSource) As DataTable
            Return Tables.Create("ID:Int32", "Einheit")
        End Function

        Public Shared Function GetPrioritaeten(ds As ISH.XMLStructure.ISHDataSource) As DataTable
            Return Tables.Create("ID:Int32", "Prioritaet", "Farbe")
        End Function

        Public Shared Function GetTypen(ds As ISH.XMLStructure.ISHDataSource) As DataTable
            Return Tables.Create("ID:Int32", "Typ")
        End Function

        Public Shared Function GetDienststellen(ds As ISH.XMLStructure.ISHDataSource) As DataTable
            Return Tables.Create("ID", "Nummer", "Dienststelle")
        End Function

        Public Shared Function GetKategorien(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer, Optional withPositions As Boolean = False) As DataTable
            Return Tables.Create("ID:Int32", "Kategorie", "IsPos:Boolean", "Color")
        End Function

        Public Shared Function GetKategorienForPosition(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer) As DataTable
            Return GetKategorien(ds, bereich)
        End Function

        Public Shared Function GetOKategorien(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer) As DataTable
            Return Tables.Create("ID:Int32", "Kategorie")
        End Function

        Public Shared Function GetUKategorien(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer) As DataTable
            Return Tables.Create("ID:Int32", "Kategorie", "OKategorie:Int32", "OName")
        End Function

        Public Shared Function GetStatus(ds As ISH.XMLStructure.ISHDataSource, Optional bereich As Integer = 0, Optional withTemplates As Boolean = True) As DataTable
            Return Tables.Create("StatusNum:Int32", "StatusText", "IsTemplate:Boolean", "ClosedState:Boolean")
        End Function

        Public Shared Function IsClosedState(ds As ISH.XMLStructure.ISHDataSource, statusNum As Integer) As Boolean
            Return False
        End Function

        Public Shared Function IsTemplateState(ds As ISH.XMLStructure.ISHDataSource, statusNum As Integer) As Boolean
            Return False
        End Function

        Public Shared Function CheckSubStatusBeforeClose(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer) As Boolean
            Return False
        End Function

        Public Shared Function CheckPosStatusBeforeClose(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer) As Boolean
            Return False
        End Function

        Public Shared Sub CreateNewKategorie(ds As ISH.XMLStructure.ISHDataSource, kategorie As String, bereich As Integer)
        End Sub

#End Region

#Region "Persons"

        Public Shared Function SelectPersonHistory(ds As ISH.XMLStructure.ISHDataSource, column As String, standort As String, bereich As Integer) As DataTable
            Return Tables.Create("PNR", "Name")
        End Function

        Public Shared Function SelectPersonHistory_New(ds As ISH.XMLStructure.ISHDataSource, standort As String, bereich As Integer) As DataSet
            Dim result As New DataSet
            For Each name In {"Auftraggeber", "Bearbeiter", "Person1"}
                Dim dt = Tables.Create("PNR", "Name")
                dt.TableName = name
                result.Tables.Add(dt)
            Next
            Return result
        End Function

        Public Shared Function SelectPersonHistoryWithTimeSpan(ds As ISH.XMLStructure.ISHDataSource, liegIds As List(Of String), bereich As Integer, column As String, months As Integer, isPos As Boolean) As DataTable
            Return Tables.Create("liegId", "PNR", "Name", "IsChecked:Boolean")
        End Function

#End Region

#Region "Orders and positions"

        Public Shared Function GetAuftraege(ds As ISH.XMLStructure.ISHDataSource, parentId As String, withPositions As Boolean, filter As String, sort As String, withClosed As Boolean, parameters As Object) As DataTable
            Return Tables.Auftraege()
        End Function

        Public Shared Function GetPositions(ds As ISH.XMLStructure.ISHDataSource, auftragId As String) As DataTable
            Return Tables.Auftraege()
        End Function

        ''' <summary>The order with this ID; the stand-in knows nothing of it but its ID.</summary>
        Public Shared Function GetAuftragFromID(ds As ISH.XMLStructure.ISHDataSource, id As Integer) As DataRowView
            Dim dt = Tables.Auftraege()
            dt.Rows.Add(dt.NewRow)
            dt.Rows(0)("ID") = id
            dt.AcceptChanges()
            Return dt.DefaultView(0)
        End Function

        ''' <summary>A new order row of its table, with the next ID reserved.</summary>
        Public Shared Function GetNextAuftrag(ds As ISH.XMLStructure.ISHDataSource, Optional bereich As Object = Nothing, Optional standort As Object = Nothing, Optional kategorie As Object = Nothing, Optional parentId As Object = Nothing) As DataRow
            Dim row = Tables.Auftraege().Rows.Add()
            row("ID") = Threading.Interlocked.Increment(m_LastID)
            Dim nummer = NextAuftragsNr(ds)
            row("Auftragsnummer") = nummer
            row("Auftragsnummer_Jahr") = Left(nummer, 4)
            row("Auftragsnummer_Nummer") = Right(nummer, 6)
            If parentId IsNot Nothing Then row("ParentID") = parentId
            Return row
        End Function

        Public Shared Function NextAuftragsNr(ds As ISH.XMLStructure.ISHDataSource) As String
            Return Now.Year & Threading.Interlocked.Increment(m_LastNummer).ToString("000000")
        End Function

        Public Shared Function NextPosNr(ds As ISH.XMLStructure.ISHDataSource, auftragId As Integer) As String
            Return "1"
        End Function

        ''' <summary>Stores the row and answers its ID; a new row gets the next ID.</summary>
        Public Shared Function SaveAuftrag(ds As ISH.XMLStructure.ISHDataSource, row As DataRow, userId As Integer) As Integer
            If IsNumeric(row("ID")) AndAlso CInt(row("ID")) > 0 Then Return CInt(row("ID"))
            Return Threading.Interlocked.Increment(m_LastID)
        End Function

        Public Shared Function SaveAuftragIgnorePM(ds As ISH.XMLStructure.ISHDataSource, row As DataRow, userId As Integer) As Integer
            Return SaveAuftrag(ds, row, userId)
        End Function

        Public Shared Function InsertPosition(ds As ISH.XMLStructure.ISHDataSource, nummer As String, kurztitel As String, bemerkung As String, langtitel As String, auftraggeber As String, statusNum As Integer, statusBem As String, userId As Integer, beginndatum As Object, nutzung As String, standort As Object, kategorie As Object, parentId As Object) As Integer
            Return Threading.Interlocked.Increment(m_LastID)
        End Function

        Public Shared Sub MarkDeleted(ds As ISH.XMLStructure.ISHDataSource, id As Object, userId As Integer, withChildren As Boolean)
        End Sub

        Public Shared Sub InsertTemplatePosAssign(ds As ISH.XMLStructure.ISHDataSource, auftragId As Object, templatePosUid As Object)
        End Sub

        Public Shared Sub AssignHID(ds As ISH.XMLStructure.ISHDataSource, auftragId As Integer, hid As String, rkvId As String, gewerk As String)
        End Sub

        Public Shared Function GetAssigns(ds As ISH.XMLStructure.ISHDataSource, auftragId As Object) As DataTable
            Return Tables.Create("KEY", "VALUE")
        End Function

        Public Shared Function GetAssignedHID(ds As ISH.XMLStructure.ISHDataSource, auftragId As Object) As Object
            Return ""
        End Function

        Public Shared Function GetMangelUidFromAuftrag(ds As ISH.XMLStructure.ISHDataSource, auftragId As Object) As Integer
            Return 0
        End Function

        Public Shared Function GetLevelFromSubAuftrag(ds As ISH.XMLStructure.ISHDataSource, auftragId As Integer) As Integer
            Return 0
        End Function

        Public Shared Function GetBereichIdFromAuftragID(ds As ISH.XMLStructure.ISHDataSource, auftragId As Object) As Integer?
            Return Nothing
        End Function

        Public Shared Function GetStandortFromAuftragIncludeParents(ds As ISH.XMLStructure.ISHDataSource, auftragId As Object) As String
            Return ""
        End Function

        Public Shared Function GetDocumentCount(ds As ISH.XMLStructure.ISHDataSource, id As String, Optional extraId As String = Nothing) As Integer
            Return 0
        End Function

        Public Shared Function CheckNummerIntern(ds As ISH.XMLStructure.ISHDataSource, nummerIntern As String, auftragId As Integer, bereich As Integer) As Boolean
            Return False
        End Function

        Public Shared Function CheckDuplicatedAuftrag(ds As ISH.XMLStructure.ISHDataSource, standort As Object, kategorie As Integer, auftragId As Integer, bereich As Integer) As Boolean
            Return False
        End Function

        Public Shared Function IsPrinted(ds As ISH.XMLStructure.ISHDataSource, auftragId As Object) As Boolean
            Return False
        End Function

        Public Shared Sub SetPrinted(ds As ISH.XMLStructure.ISHDataSource, auftragId As Object)
        End Sub

        Public Shared Sub FormatAuftragRow(row As DataRow, pnrConverter As PNRNameConverter, standortConverter As RaumIDToStandortConverter, kategorieConverter As KategorieConverter)
        End Sub

        Public Shared Sub GetFolgeauftragSFK(ds As ISH.XMLStructure.ISHDataSource, row As DataRow)
        End Sub

        Public Shared Function GetAtvUniverse(ds As ISH.XMLStructure.ISHDataSource, ids As String, forWord As Boolean) As DataSet
            Return New DataSet
        End Function

        Public Shared Sub FlattenAtvTable(universe As DataSet)
        End Sub

#End Region

#Region "Template positions"

        Public Shared Function SelectTemplatePosKatalog(ds As ISH.XMLStructure.ISHDataSource, filter As String) As DataTable
            Return TemplatePosTable()
        End Function

        Public Shared Function SelectTemplatePosLastAtTop(ds As ISH.XMLStructure.ISHDataSource, katalog As Object, count As Integer, userId As Integer) As DataTable
            Return TemplatePosTable()
        End Function

        Public Shared Function SelectTemplatePos(ds As ISH.XMLStructure.ISHDataSource, katalogUid As Object) As DataTable
            Return TemplatePosTable()
        End Function

        Public Shared Sub SaveTemplatePos(ds As ISH.XMLStructure.ISHDataSource, changes As DataTable)
        End Sub

        Private Shared Function TemplatePosTable() As DataTable
            Return Tables.Create("TEMPLATE_POS_UID", "KATALOG_UID", "POS_NR_GES", "POS_NR_EB0", "POS_NR_EB1", "POS_NR_EB2",
                                 "POS_NR_EB3", "POS_NR_EB4", "TEXT1", "TEXT2", "TEXT3", "TEXT4", "TEXT5", "TEXT6",
                                 "AUFWAND_TYPID:Int32", "AUFWAND_WERT:Double", "AUFWAND_EINHEITID:Int32", "AUFWAND_TARIF",
                                 "AUFWAND_KOSTEN", "KOSTEN_ID", "IsKatalog:Boolean", "IsElement:Boolean", "IsRoot:Boolean")
        End Function

#End Region

    End Class

End Namespace

Namespace TORTERIO.BLL
    Public Class FMAuftragsverwaltung
        Inherits Global.ISH.BLL.FMAuftragsverwaltung
    End Class
End Namespace
