' Builds and refreshes derived state for the order edit view model when its bound data changes.
' List-change handlers on the position and sub-order tables recompute summary text and sums. The
' PropertyChanged handler on the edited order row fills dependent fields such as company and
' default texts, then calls SaveRaiseCanExecuteChanged. That method recomputes IsDirty from the
' row and the four child tables and refreshes the command states. Helper methods load the person
' history views and add readable names to a table.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Diagnostics.CodeAnalysis
Imports ISH.BLL
Imports PMRuntime.Exceptions
Imports ISH.Security
Imports ISH.XMLStructure
Imports System.Windows.Documents
Imports ISH.DAL.GlobalTools.Dictionary
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.Prism.Logging
Imports ISH.Wpf.Common.BaseClasses
Imports ISH.Wpf.Common.Wizards
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Interactivity.InteractionRequest


Partial Public Class AuftragEditViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Rebuilds PosSum from the non-deleted position rows, then refreshes SummeGPVorschau. If the
    ''' table is Nothing or empty, PosSum becomes an empty string. Example in the type branch: one
    ''' row with Typ 3, empty EinheitID, Wert 2.5 and Kosten 10, where type 3 is named T. This
    ''' yields the keys "3;-1" and "3" and the text "T: 2.5 Kosten: T: 10 €".
    ''' </summary>
    Private Sub m_SelectionSubPosTable_DefaultViewListChanged(sender As Object, e As ComponentModel.ListChangedEventArgs)

        Dim PosSumText As String = ""

        If m_SelectionSubPosTable?.Rows.Count > 0 Then

            ' Summen für alle Typen
            Dim typSums As New Dictionary(Of String, Double)

            ' Summe alle Kosten pro Typ
            Dim auftragSums As New Dictionary(Of String, Double)

            ' Summen für alle Gewerke und Einheiten
            Dim einheitSums As New Dictionary(Of String, Double)


            For Each positionrow As DataRow In m_SelectionSubPosTable.Rows
                If positionrow.RowState <> DataRowState.Deleted AndAlso positionrow.RowState <> DataRowState.Detached Then
                    ' An empty Typ, EinheitID or Kostenstelle becomes the key "-1", so blank
                    ' values still group together. The lookup dictionaries built below map empty
                    ' IDs to "-1" in the same way.
                    Dim typ As String = If(positionrow("Typ").ToString() = String.Empty, -1, positionrow("Typ").ToString())
                    Dim einheit As String = If(positionrow("EinheitID").ToString() = String.Empty, -1, positionrow("EinheitID").ToString())
                    Dim kostenstelle As String = If(positionrow("Kostenstelle").ToString() = String.Empty, -1, positionrow("Kostenstelle").ToString()) & ";" & einheit
                    Dim typEinheit As String = typ & ";" & einheit
                    Dim wert As Double = 0
                    Dim kosten As Double = 0
                    ' Each key is created with 0 before any parsing. A row whose Wert or Kosten
                    ' does not parse still gets an entry, and that entry shows as 0 in the text.
                    If Not typSums.ContainsKey(typEinheit) Then
                        typSums.Add(typEinheit, 0)
                    End If
                    If Not auftragSums.ContainsKey(typ) Then
                        auftragSums.Add(typ, 0)
                    End If
                    If Not einheitSums.ContainsKey(kostenstelle) Then
                        einheitSums.Add(kostenstelle, 0)
                    End If
                    If Double.TryParse(positionrow("Wert").ToString(), wert) Then
                        typSums(typEinheit) += wert
                        einheitSums(kostenstelle) += wert
                    End If
                    If Double.TryParse(positionrow("Kosten").ToString(), kosten) Then
                        auftragSums(typ) += kosten
                    End If
                End If
            Next

            ' Unit ID to unit name lookup, shared by both output branches. A unit ID with no match
            ' prints as an empty unit.
            Dim einheitenDictionary As New Dictionary(Of String, String)
            If Not Einheiten Is Nothing AndAlso Einheiten.Count > 0 Then
                For Each einheit In Einheiten
                    Dim ID As String = If(einheit("ID").ToString() = String.Empty, -1, einheit("ID").ToString())
                    If Not einheitenDictionary.ContainsKey(ID) Then
                        einheitenDictionary.Add(ID, einheit("Einheit").ToString())
                    End If
                Next
            End If

            ' The area setting "PosKostSum" for the order's Bereich (0 when DBNull) chooses the
            ' output. When it is set, Wert sums are shown per trade and unit. Otherwise Wert is
            ' shown per type and unit, followed by Kosten per type. Costs appear only in the
            ' second branch.
            If FMAuftragsverwaltung.GetBereichAssignSetting(m_DataSource, "PosKostSum", TORTERIO.BLL.FMCommon.CheckDBNull(Of Integer)(Auftrag2Edit("Bereich"), 0)) Then

                ' GEWERK

                Dim GewerkDictionary As New Dictionary(Of String, String)
                If Not Kostenstellen Is Nothing AndAlso Kostenstellen.Count > 0 Then
                    For Each gewerk In Kostenstellen
                        Dim gewerkID As String = If(gewerk("ID").ToString() = String.Empty, -1, gewerk("ID").ToString())
                        If Not GewerkDictionary.ContainsKey(gewerkID) Then
                            GewerkDictionary.Add(gewerkID, gewerk("NAME").ToString())
                        End If
                    Next
                End If


                PosSumText &= " Gewerk: "
                For Each item As KeyValuePair(Of String, Double) In einheitSums
                    ' Keys were built as "Kostenstelle;EinheitID", so index 0 is the trade ID and
                    ' index 1 is the unit ID.
                    Dim values As String() = item.Key.Split(";")
                    Dim gewerkID As String = values(0)
                    Dim einheitID As String = values(1)
                    Dim gewerkText As String = If(GewerkDictionary.ContainsKey(gewerkID), GewerkDictionary(gewerkID), "Unbekanntes Gewerk")
                    Dim einheitText As String = If(einheitenDictionary.ContainsKey(einheitID), einheitenDictionary(einheitID), "")
                    ' Each entry ends with " , ". The final trim removes the trailing comma.
                    PosSumText &= gewerkText & ": " & item.Value & " " & einheitText & " , "

                Next
            Else

                ' TYPEN

                Dim TypenDictionary As New Dictionary(Of String, String)
                If Not Typen Is Nothing AndAlso Typen.Count > 0 Then
                    For Each typRow In Typen
                        Dim typenID As String = If(typRow("ID").ToString() = String.Empty, -1, typRow("ID").ToString())
                        If Not TypenDictionary.ContainsKey(typenID) Then
                            TypenDictionary.Add(typenID, typRow("Typ").ToString())
                        End If
                    Next
                End If

                ' Keys here are "Typ;EinheitID". Each entry is prefixed with ", ", and the
                ' TrimStart below removes the first one.
                For Each item As KeyValuePair(Of String, Double) In typSums
                    Dim values As String() = item.Key.Split(";")
                    Dim TypId As String = values(0)
                    Dim einheitID As String = values(1)
                    Dim einheitText As String = If(einheitenDictionary.ContainsKey(einheitID), einheitenDictionary(einheitID), "")
                    Dim TypText As String = If(TypenDictionary.ContainsKey(TypId), TypenDictionary(TypId), "Unbekannter Typ")
                    PosSumText &= ", " & TypText & ": " & item.Value & " " & einheitText

                Next

                ' remove leading comma
                PosSumText = PosSumText.TrimStart(",").Trim()

                PosSumText &= " Kosten: "
                ' Cost entries are keyed by type alone, so costs for one type add up across all
                ' units.
                For Each item As KeyValuePair(Of String, Double) In auftragSums
                    Dim TypId As String = item.Key
                    Dim TypText As String = If(TypenDictionary.ContainsKey(TypId), TypenDictionary(TypId), "Unbekannter Typ")
                    PosSumText &= TypText & ": " & item.Value & " €" & ", "
                    ' set additional data sum before save
                    AdditionalData.SumKosten = auftragSums.Values.Sum()
                Next
            End If

            ' Removes the trailing separator left by whichever branch ran. Spaces before the
            ' removed comma can remain.
            PosSumText = PosSumText.Trim().TrimEnd(",")

        End If

        PosSum = PosSumText
        SummeGPVorschau = GetSummeGPVorschau()

    End Sub


    ''' <summary>
    ''' Recomputes the effort and preview sums whenever the sub-order list changes.
    ''' </summary>
    Private Sub m_SelectionSubAuftraegeTable_DefaultViewListChanged(sender As Object, e As ComponentModel.ListChangedEventArgs)
        SummeAufwandGesch = GetSummeAufwandGesch()
        SummeVorschau = GetSummeVorschau()
    End Sub

    ''' <summary>
    ''' Recomputes IsDirty and refreshes the save, print, document and template commands. IsDirty
    ''' starts as False and stays False when no order row is loaded. Any exception is logged and not
    ''' rethrown.
    ''' </summary>
    Private Sub SaveRaiseCanExecuteChanged()
        Try
            ' with this solution the commands will only be raised once at a time

            IsDirty = False

            If Not m_Auftrag2Edit Is Nothing Then
                If Not m_Auftrag2Edit.Row.RowState = DataRowState.Unchanged Then
                    For Each column As DataColumn In m_Auftrag2Edit.Row.Table.Columns
                        ' Values are compared as text, Current against Original. A row edited back
                        ' to its first values is not dirty, even though its RowState stays
                        ' Modified. An added row has no Original version and is always dirty.
                        If Not m_Auftrag2Edit.Row.HasVersion(DataRowVersion.Original) OrElse Not m_Auftrag2Edit.Row(column, DataRowVersion.Current).ToString() = m_Auftrag2Edit.Row(column, DataRowVersion.Original).ToString() Then
                            IsDirty = True
                            Exit For
                        End If
                    Next
                End If

                ' GetChanges returns Nothing when a table has no changes, so both Nothing and zero
                ' rows count as clean. Any pending change in one of the four child tables marks
                ' the order dirty.
                Dim selectionSubPosTableChanges As DataTable = m_SelectionSubPosTable.GetChanges()
                If Not selectionSubPosTableChanges Is Nothing AndAlso selectionSubPosTableChanges.Rows.Count > 0 Then
                    IsDirty = True
                End If

                Dim selectionSubAuftraegeTableChanges As DataTable = m_SelectionSubAuftraegeTable.GetChanges()
                If Not selectionSubAuftraegeTableChanges Is Nothing AndAlso selectionSubAuftraegeTableChanges.Rows.Count > 0 Then
                    IsDirty = True
                End If

                Dim selectionSubPosTableMassnahmenChanges As DataTable = m_SelectionSubPosTableMassnahmen.GetChanges()
                If Not selectionSubPosTableMassnahmenChanges Is Nothing AndAlso selectionSubPosTableMassnahmenChanges.Rows.Count > 0 Then
                    IsDirty = True
                End If

                Dim selectionSubPosTableEvaluierungChanges As DataTable = m_SelectionSubPosTableEvaluierung.GetChanges()
                If Not selectionSubPosTableEvaluierungChanges Is Nothing AndAlso selectionSubPosTableEvaluierungChanges.Rows.Count > 0 Then
                    IsDirty = True
                End If
            End If


            ' The flag stops re-entry. If a CanExecute handler leads back here while the commands
            ' are being raised, the nested call does not raise them again.
            ' The flag is cleared in Finally, so a throwing handler cannot leave it set.
            If Not m_CanExecuteChangedRaised Then
                m_CanExecuteChangedRaised = True
                Try
                    CommandSave.RaiseCanExecuteChanged()
                    CommandSaveOnly.RaiseCanExecuteChanged()

                    CommandPrint.RaiseCanExecuteChanged()
                    CommandDocuments.RaiseCanExecuteChanged()

                    CommandTestSave.RaiseCanExecuteChanged()
                    CommandInsertTemplatePos.RaiseCanExecuteChanged()
                Finally
                    m_CanExecuteChangedRaised = False
                End Try
            End If

        Catch ex As Exception
            TORTERIO.LogHandler.LogError(GetType(AuftragEditViewModel), "Fehler beim Aktualisieren der Befehle.", ex)
        End Try

    End Sub

#Region "Property definitions"

    ''' <summary>
    ''' Applies field dependencies after a change to the edited order, then refreshes the dirty flag
    ''' and commands. It does nothing while saving or opening, so loading a record or writing it
    ''' back does not fill defaults or overwrite fields. Property names are compared without regard
    ''' to case.
    ''' </summary>
    Private Sub m_Auftrag2Edit_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles m_Auftrag2Edit.PropertyChanged
        If m_IsSaving OrElse m_IsOpeningEdit Then
            Return
        End If

        Filter_Kategorie()

        If e.PropertyName.ToLower() = "Standort".ToLower() OrElse e.PropertyName.ToLower() = "Projekt".ToLower() Then
            ' The company is filled from site and trade only when the setting is on, the company
            ' is DBNull or 0, and both Projekt and Standort are set. A company already chosen is
            ' never replaced.
            If AssignCompanyFromGewerkStandort Then
                If IsDBNull(m_Auftrag2Edit("Firma")) OrElse m_Auftrag2Edit("Firma") = 0 Then
                    If Not IsDBNull(m_Auftrag2Edit("Projekt")) AndAlso Not IsDBNull(m_Auftrag2Edit("Standort")) Then
                        Dim FirmaNummer As Integer = 0
                        Dim FirmaAnsprechpartner As Integer = 0
                        ' FirmaNummer and FirmaAnsprechpartner are filled by the call and written
                        ' to Firma and FirmaPostId. Both stay 0 if the call does not set them.
                        FMCommon.GetFirmaFromStandortUndGewerk(m_DataSource, m_Auftrag2Edit("Standort").ToString(), m_Auftrag2Edit("Projekt").ToString(), FirmaNummer, FirmaAnsprechpartner)
                        m_Auftrag2Edit("Firma") = FirmaNummer
                        m_Auftrag2Edit("FirmaPostId") = FirmaAnsprechpartner
                    End If
                End If
            End If
        End If


        If e.PropertyName.ToLower() = "Kategorie".ToLower() Then
            'Category Default Texts
            If Not KategorieDefaultTexts Is Nothing AndAlso Not IsDBNull(m_Auftrag2Edit("Kategorie")) Then
                ' Default texts for the chosen category. Each match names a target field in
                ' RKV_KEY and a text in Displayname.
                Dim kategorieDefaults As IEnumerable(Of DataRow) = From dr As DataRow In KategorieDefaultTexts.Rows Where dr("AssignedKey") = m_Auftrag2Edit("Kategorie")

                For Each dr As DataRow In kategorieDefaults
                    ' Category defaults fill only fields that are DBNull or empty, so text the
                    ' user has already typed is kept.
                    If IsDBNull(m_Auftrag2Edit.Item(dr("RKV_KEY"))) OrElse m_Auftrag2Edit(dr("RKV_KEY").ToString()) = String.Empty Then
                        m_Auftrag2Edit.Item(dr("RKV_KEY")) = dr("Displayname")
                    End If
                Next
            End If
        End If

        If e.PropertyName.ToLower() = "Standort".ToLower() Then
            'Objekttyp
            If Not StandortObjekttypText Is Nothing AndAlso Not IsDBNull(m_Auftrag2Edit("Standort")) AndAlso m_Auftrag2Edit("Standort").ToString().Length >= 6 Then
                Dim objekttypTable As DataTable = FMLiegenschaftsLayer.GetLiegDatenByLIEGID(m_DataSource, Left(m_Auftrag2Edit("Standort").ToString(), 6))
                If objekttypTable.Rows.Count > 0 Then
                    Dim objektTyp As String = objekttypTable?.Rows(0)?("Objekttyp").ToString()
                    If (objektTyp <> String.Empty) Then
                        Dim objektTypDefaults As IEnumerable(Of DataRow) = From dr As DataRow In StandortObjekttypText.Rows Where dr("AssignedKey") = objektTyp
                        For Each dr As DataRow In objektTypDefaults
                            ' Object type defaults overwrite their target fields without checking
                            ' for existing text, unlike the category defaults.
                            m_Auftrag2Edit.Item(dr("RKV_KEY")) = dr("Displayname")
                        Next
                    End If
                End If
            End If
        End If

        If e.PropertyName.ToLower() = "Standort".ToLower() Then
            'LiegID
            If Not StandortLiegIDText Is Nothing AndAlso Not IsDBNull(m_Auftrag2Edit("Standort")) AndAlso m_Auftrag2Edit("Standort").ToString().Length >= 6 Then
                Dim liegIDTable As DataTable = FMLiegenschaftsLayer.GetLiegDatenByLIEGID(m_DataSource, Left(m_Auftrag2Edit("Standort").ToString(), 6))
                If liegIDTable.Rows.Count > 0 Then
                    Dim liegID As String = liegIDTable?.Rows(0)?("liegid").ToString()
                    If (liegID <> String.Empty) Then
                        Dim liegIDDefaults As IEnumerable(Of DataRow) = From dr As DataRow In StandortLiegIDText.Rows Where dr("AssignedKey") = liegID
                        For Each dr As DataRow In liegIDDefaults
                            m_Auftrag2Edit.Item(dr("RKV_KEY")) = dr("Displayname")
                        Next
                    End If
                End If
            End If
        End If

        ' Runs after all derived fields are written, so IsDirty and the command states include the
        ' changes made above.
        SaveRaiseCanExecuteChanged()

    End Sub

#End Region

#Region "Dataview for history combobox"


    ''' <summary>
    ''' Loads the history lists for the order's area and property. A DBNull bereich becomes 0, and a
    ''' standort shorter than six characters becomes an empty string. The result is expected to hold
    ''' at least three tables, in the order: client, processor, person 1. Each view shows current
    ''' rows sorted by Name.
    ''' </summary>
    Protected Sub GetPersonHistory()

        If m_Auftrag2Edit Is Nothing Then Return

        Dim BereichID As Integer = If(IsDBNull(m_Auftrag2Edit("bereich")), 0, m_Auftrag2Edit("bereich"))
        Dim Standort As String = If(m_Auftrag2Edit("standort").ToString() = String.Empty OrElse m_Auftrag2Edit("standort").ToString().Length < 6, String.Empty, m_Auftrag2Edit("standort").ToString().Substring(0, 6))

        Dim PersonHistDs As DataSet = FMAuftragsverwaltung.SelectPersonHistory_New(m_DataSource, Standort, BereichID)

        ATGeberHistory = New DataView(PersonHistDs.Tables(0), "", "Name", DataViewRowState.CurrentRows)
        BearbeiterHistory = New DataView(PersonHistDs.Tables(1), "", "Name", DataViewRowState.CurrentRows)
        Person1History = New DataView(PersonHistDs.Tables(2), "", "Name", DataViewRowState.CurrentRows)
    End Sub

    ''' <summary>
    ''' Adds a Name column and fills it by converting each row's PNR with PNRNameConverter in the
    ''' current culture. The table must have a PNR column and no existing Name column. The column is
    ''' added even when the table has no rows.
    ''' </summary>
    Private Sub GetNames(dt As DataTable)
        dt.Columns.Add("Name")
        Dim converter = New PNRNameConverter()

        If dt.Rows.Count > 0 Then


            For Each drow As DataRow In dt.Rows
                drow("Name") = converter.Convert(drow("PNR"), GetType(String), Nothing, System.Globalization.CultureInfo.CurrentCulture)
            Next

        End If
    End Sub

#End Region


End Class
