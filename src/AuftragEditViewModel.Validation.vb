' Validates an order being edited in this view model, builds its status filter, loads its
' sub-orders and runs its save commands. ValidateAuftrag clears the row's column errors and
' recomputes them from area-, level- and status-dependent column rules, custom rules, closing
' checks against sub-orders and positions, and a send-status check. It then writes columns back
' onto themselves so bound controls show the new errors. OnCanSave runs that validation on every
' query and combines the resulting row errors with write permission, admin edit and dirty state.
' LoadFilterAuftragStates must run before StateFilter is read, because it creates
' m_FilterAuftragStates.
Imports System.ComponentModel
Imports Microsoft.Practices.Prism.Commands

Imports TORTERIO.XMLStructure
Imports TORTERIOPlugIn


Imports TORTERIO.BLL.FMCommon
Imports TORTERIO.BLL.FMAuftragsverwaltung

Imports TORTERIO.BLL.FMFirmen
Imports System.Windows

Partial Public Class AuftragEditViewModel
    Implements INotifyPropertyChanged


#Region "Validation"


    ''' <summary>
    ''' Validiert den Auftrag
    ''' </summary>
    ''' <remarks>nach TextChanged, Datum ausgewählt und Combo StateChanged aufrufen...</remarks>
    Private Sub ValidateAuftrag()
        ' Any exception in here is shown through ShowError and swallowed, so a failing validation
        ' never propagates into OnCanSave.
        Try
            If Me.Auftrag2Edit IsNot Nothing Then

                ' StatusNum and FirmaPostId are always written back at the end, even without an
                ' error, so that an error cleared by this run also disappears from the bound
                ' controls.
                Dim refreshFields As New HashSet(Of String)

                Auftrag2Edit.Row.SetColumnError("StatusNum", Nothing)
                refreshFields.Add("StatusNum")

                Auftrag2Edit.Row.SetColumnError("FirmaPostId", Nothing)
                refreshFields.Add("FirmaPostId")

                ' The 0 stays in the row after validation; the CInt/CType conversions of StatusNum
                ' below depend on it not being DBNull.
                If IsDBNull(Auftrag2Edit("StatusNum")) Then
                    'bei Null auf Ziel=0 setzen, nur für die Überprüfung notwendig!
                    Auftrag2Edit("StatusNum") = 0
                End If

                ' Level als Argument ausrechnen
                Dim level As Integer = If(Not IsDBNull(Auftrag2Edit("ID")), TORTERIO.BLL.FMAuftragsverwaltung.GetLevelFromSubAuftrag(m_DataSource, CInt(Auftrag2Edit("ID"))), 0)

                Dim bereich As Integer = TORTERIO.BLL.FMCommon.CheckDBNull(Of Integer)(Auftrag2Edit("Bereich"), 0)

                ' Both column lists depend on area, level and status, so changing the status
                ' changes which fields are checked.
                Dim auftragColumns As List(Of TORTERIO.BLL.FMAuftragsverwaltung.ValidateableColumn) = TORTERIO.BLL.FMAuftragsverwaltung.GetBereichAssignValidateColumns(m_DataSource, bereich, level, CType(Auftrag2Edit("StatusNum"), Integer))
                Dim posColumns As List(Of String) = TORTERIO.BLL.FMAuftragsverwaltung.GetBereichAssignValidatePosColumns(m_DataSource, bereich, level, CType(Auftrag2Edit("StatusNum"), Integer))
                ' All errors are cleared before the validators run, because they only add errors;
                ' a rule that no longer applies to the new status thus leaves no stale error
                ' behind.
                Auftrag2Edit.Row.ClearErrors()

                ' For template states every check below is skipped, including the NummerIntern and
                ' duplicate checks, so NummerInternExists and DuplicatedAuftrag keep their
                ' previous values.
                If Not ([TORTERIO].BLL.FMAuftragsverwaltung.IsTemplateState(m_DataSource, CInt(Auftrag2Edit("StatusNum")))) Then

                    AuftragValidation.ValidateAuftrag(Auftrag2Edit.Row, AdditionalData, auftragColumns)
                    AuftragValidation.ValidatePositions(m_SelectionSubPosTable, m_RecentAddedRow, posColumns)

                    AuftragValidation.ValidateCustomRules(m_DataSource, bereich, Me.Auftrag2Edit.Row, Me.m_SelectionSubPosTable)

                    'Workaround für die abschliessen Logik, weil keine GenValidation verwendet wird, da der 
                    'Auftrag und die Positionen direkt von der FMAuftragsverwaltung / Manager zurückgeliefert werden...

                    Try
                        ' The sub-order check runs only when the status is a closed state, an area
                        ' is set and CheckSubStatusBeforeClose allows it for that area. For
                        ' example, with three sub-orders of which the second is open, the error is
                        ' set once and the loop stops.
                        If Not IsDBNull(Me.Auftrag2Edit("StatusNum")) Then
                            If TORTERIO.BLL.FMAuftragsverwaltung.IsClosedState(Me.m_DataSource, Me.Auftrag2Edit("StatusNum")) AndAlso Not IsDBNull(Me.Auftrag2Edit("Bereich")) Then
                                Dim CanClose As Boolean = TORTERIO.BLL.FMAuftragsverwaltung.CheckSubStatusBeforeClose(Me.m_DataSource, Me.Auftrag2Edit("Bereich"))
                                If CanClose AndAlso Not IsNothing(Me.SelectionSubAuftraege) AndAlso Me.SelectionSubAuftraege.Count > 0 Then
                                    For Each row In Me.SelectionSubAuftraege
                                        If Not TORTERIO.BLL.FMAuftragsverwaltung.IsClosedState(Me.m_DataSource, row("StatusNum")) Then
                                            Me.Auftrag2Edit.Row.SetColumnError("StatusNum", "Der Auftrag darf nur abgeschlossen werden, wenn alle Subaufträge abgeschlossen sind.")
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If

                        ' If both checks fail, this message replaces the sub-order message, since
                        ' SetColumnError keeps only one text per column.
                        If Not IsDBNull(Me.Auftrag2Edit("StatusNum")) Then
                            If TORTERIO.BLL.FMAuftragsverwaltung.IsClosedState(Me.m_DataSource, Me.Auftrag2Edit("StatusNum")) AndAlso Not IsDBNull(Me.Auftrag2Edit("Bereich")) Then
                                Dim CanClose As Boolean = TORTERIO.BLL.FMAuftragsverwaltung.CheckPosStatusBeforeClose(Me.m_DataSource, Me.Auftrag2Edit("Bereich"))
                                If CanClose AndAlso Not IsNothing(Me.m_SelectionSubPosTable) AndAlso Me.m_SelectionSubPosTable.Rows.Count > 0 Then
                                    For Each row In Me.m_SelectionSubPosTable.Rows
                                        If Not TORTERIO.BLL.FMAuftragsverwaltung.IsClosedState(Me.m_DataSource, row("StatusNum")) Then
                                            Me.Auftrag2Edit.Row.SetColumnError("StatusNum", "Der Auftrag darf nur abgeschlossen werden, wenn alle Positionen abgeschlossen sind.")
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If

                        'Zu Ticket #339: in der GUI muss eine Bearbeiter zugeordnet sein, falls das Ziel einen Statustyp "verschickt" hat und das Ziel wird tatsächlich erreicht (!Beachte: Status wurde noch nicht gespeichert)

                        If (Not IsDBNull([Auftrag2Edit]("StatusNum")) AndAlso m_SendStatus.Contains(CInt(Auftrag2Edit("StatusNum")))) Then

                            ' For send statuses, a chosen contact is acceptable only if
                            ' KennzMailversand is set and equals 10 and an Email exists, or if
                            ' Ausfuehrende or Bearbeiter is filled. Without a contact, one of
                            ' those two fields must be filled. The same message goes on both
                            ' columns.
                            If Not IsDBNull(Auftrag2Edit("FirmaPostId")) Then
                                Dim firma = [TORTERIO].BLL.FMFirmen.GetAnsprechpartnerByAnsprechpartnerID(m_DataSource, CInt(Auftrag2Edit("FirmaPostId")))

                                If (IsDBNull(firma("KennzMailversand")) OrElse firma("KennzMailversand") <> 10 OrElse firma("Email").ToString() = String.Empty) AndAlso Auftrag2Edit("Ausfuehrende").ToString() = String.Empty AndAlso Auftrag2Edit("Bearbeiter").ToString() = String.Empty Then
                                    Auftrag2Edit.Row.SetColumnError("StatusNum", MsgNotSendable)
                                    Auftrag2Edit.Row.SetColumnError("FirmaPostId", MsgNotSendable)
                                End If
                            ElseIf Auftrag2Edit("Ausfuehrende").ToString() = String.Empty AndAlso Auftrag2Edit("Bearbeiter").ToString() = String.Empty Then
                                ' Kein Firmenpostfach ausgewählt und auch kein Ausführender/Bearbeiter
                                Auftrag2Edit.Row.SetColumnError("StatusNum", MsgNotSendable)
                                Auftrag2Edit.Row.SetColumnError("FirmaPostId", MsgNotSendable)
                            End If
                        End If

                        ' Workaround für fehlernden Neuvalidierung, siehe ticket #608, TFS #1200
                        Auftrag2Edit.BeginEdit()
                        ' Columns in error are written back onto themselves inside
                        ' BeginEdit/EndEdit so the bound controls pick up the newly set error
                        ' texts; each is removed from refreshFields so it is written only once.
                        For Each currentColumnInError In Auftrag2Edit.Row.GetColumnsInError()
                            Auftrag2Edit(currentColumnInError.ColumnName) = Auftrag2Edit(currentColumnInError.ColumnName)
                            refreshFields.Remove(currentColumnInError.ColumnName)
                        Next
                        ' Columns left in refreshFields have no error now, but are written back as
                        ' well so that their removed error text is refreshed.
                        For Each currentColumn In refreshFields
                            Auftrag2Edit(currentColumn) = Auftrag2Edit(currentColumn)
                        Next
                        Auftrag2Edit.EndEdit()

                    Catch ex As Exception
                        ' Failures in the closing and send checks are only logged, not shown, and
                        ' the NummerIntern and duplicate checks below still run.
                        TORTERIO.LogHandler.LogError(GetType(AuftragEditViewModel), "Fehler beim Validieren des Auftrages!", ex)
                    End Try


                    Dim nummerInternID As Object

                    ' An unsaved order passes ID 0 to CheckNummerIntern; an empty or null
                    ' NummerIntern counts as not existing.
                    If Not IsDBNull(Auftrag2Edit("NummerIntern")) AndAlso Auftrag2Edit("NummerIntern") <> String.Empty Then

                        nummerInternID = IIf(IsDBNull(Auftrag2Edit("ID")), 0, Auftrag2Edit("ID"))
                        NummerInternExists = CheckNummerIntern(m_DataSource, CStr(Auftrag2Edit("NummerIntern")), CInt(nummerInternID), bereich)
                    Else
                        NummerInternExists = False
                    End If

                    ' When the area setting DisableCheckDuplicateRoomKat is on, the duplicate
                    ' check is skipped and DuplicatedAuftrag is not touched. Without both Standort
                    ' and Kategorie it is reset to False.
                    If Not TORTERIO.BLL.FMAuftragsverwaltung.GetBereichAssignSetting(m_DataSource, "DisableCheckDuplicateRoomKat", bereich) Then

                        If Not (IsDBNull(Auftrag2Edit("Standort"))) AndAlso Not (IsDBNull(Auftrag2Edit("Kategorie"))) Then

                            Dim idAuftrag As Object = IIf(IsDBNull(Auftrag2Edit("ID")), 0, Auftrag2Edit("ID"))
                            Me.DuplicatedAuftrag = CheckDuplicatedAuftrag(m_DataSource, Auftrag2Edit("Standort"), CInt(Auftrag2Edit("Kategorie")), CInt(idAuftrag), bereich)

                        Else
                            DuplicatedAuftrag = False
                        End If
                    End If
                End If

                ' The layout update runs for template states too, after all errors have been set.
                m_AuftragEdit.UpdateLayout()
            End If

        Catch ex As Exception
            ' The full exception text is shown to the user, not a fixed message.
            TORTERIO.LogHandler.ShowError(GetType(AuftragEditViewModel), ex.ToString(), ex)
        End Try

    End Sub

    ''' <summary>
    ''' Checkt ob der Datensatz bearbeitet werden kann
    ''' </summary>
    Private Function CanEditAuftrag() As Boolean
        If m_Auftrag2Edit IsNot Nothing Then
            ' Aufträge können nur bearbeitet werden, wenn sie nicht in einem abgeschlossenen Status sind.
            Dim statusNum As Integer = CInt(m_Auftrag2Edit("StatusNum"))

            ' Status 60 or 70 returns False without consulting the closed states; any other status
            ' is editable only when it is not a closed state, and a missing order is never
            ' editable.
            Select Case statusNum
                Case 60, 70
                    ' Aufträge in diesen Status können nicht bearbeitet werden
                Case Else
                    If (Not TORTERIO.BLL.FMAuftragsverwaltung.IsClosedState(m_DataSource, statusNum)) Then
                        Return True
                    End If

            End Select
        End If

        Return False
    End Function

#End Region

#Region "Filter-Auftragstatus-Logik"

    Private Sub LoadFilterAuftragStates()
        ' The IsChecked column defaults to False for rows added later; the loop below sets it for
        ' the existing rows.
        m_FilterAuftragStates = StatusCache.ToTable
        m_FilterAuftragStates.Columns.Add("IsChecked", GetType(Boolean)).DefaultValue = False

        For Each r As DataRow In m_FilterAuftragStates.Rows
            'wenn auftrag als abgeschlossen definiert ist oder es die bereits auftragsannahme ist
            If (r("ClosedState") Or r("StatusNum") = 70) Then
                r("IsChecked") = False
            Else
                r("IsChecked") = True
            End If
        Next
        ' AcceptChanges and the initial ticks happen before the handler is attached, so setting up
        ' the table raises no StateFilter notification. Later toggles by the user do.
        m_FilterAuftragStates.AcceptChanges()

        AddHandler m_FilterAuftragStates.RowChanged, AddressOf OnFilterATVStatesChanged

        FilterAuftragStates = FilterAuftragStates
    End Sub

    ''' <summary>
    ''' Builds a row filter from the checked states. For example, with 10 and 20 checked the result
    ''' is "StatusNum = 10 OR StatusNum = 20 OR IsChanged = 1". With nothing checked it is an empty
    ''' string, meaning no status condition at all. The IsChanged term keeps changed rows visible
    ''' whatever their status.
    ''' </summary>
    Public ReadOnly Property StateFilter As String
        Get
            Dim result As String = ""

            For Each r As DataRow In m_FilterAuftragStates.Rows
                If Not IsDBNull(r("ischecked")) AndAlso r("ischecked") = True Then
                    Dim statusNum As Integer = CInt(r("StatusNum"))
                    result &= "StatusNum = " & statusNum & " OR "
                End If
            Next

            If result <> String.Empty Then
                result &= "IsChanged = 1"
            End If

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Any row change in the state table, such as ticking IsChecked, makes bindings re-read
    ''' StateFilter.
    ''' </summary>
    Private Sub OnFilterATVStatesChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        OnPropertyChanged("StateFilter")
    End Sub
#End Region

#Region "Subaufträge"


    ''' <summary>
    ''' Auflisten der Subaufträge
    ''' </summary>
    ''' <remarks>Achtung SelectionSubPostionen darf nicht zuerst abgefüllt werden, wegen dem TicketID</remarks>
    Private Sub LoadSubAuftraege()

        ' Without an order, or for an unsaved one, "-1" is passed as parent ID.
        Dim pSubAuftragParentID As String = If(m_Auftrag2Edit IsNot Nothing AndAlso Not IsDBNull(m_Auftrag2Edit("ID")), m_Auftrag2Edit("ID").ToString(), "-1")

        ' Basistabelle mit allen Subaufträgen
        m_SelectionSubAuftraegeTable = TORTERIO.BLL.FMAuftragsverwaltung.GetAuftraege(m_DataSource, pSubAuftragParentID, False, String.Empty, String.Empty, False, Nothing)

        ' IsChanged is only added when missing, while the three text columns are dropped and
        ' recreated on each load, so they are always string typed and filled only by the loop
        ' below.
        If Not m_SelectionSubAuftraegeTable.Columns.Contains("IsChanged") Then
            m_SelectionSubAuftraegeTable.Columns.Add("IsChanged", GetType(Boolean))
        End If

        If m_SelectionSubAuftraegeTable.Columns.Contains("OKatText") Then
            m_SelectionSubAuftraegeTable.Columns.Remove("OKatText")
        End If
        m_SelectionSubAuftraegeTable.Columns.Add("OKatText", GetType(String))

        If m_SelectionSubAuftraegeTable.Columns.Contains("KatText") Then
            m_SelectionSubAuftraegeTable.Columns.Remove("KatText")
        End If
        m_SelectionSubAuftraegeTable.Columns.Add("KatText", GetType(String))

        If m_SelectionSubAuftraegeTable.Columns.Contains("FullKatText") Then
            m_SelectionSubAuftraegeTable.Columns.Remove("FullKatText")
        End If
        m_SelectionSubAuftraegeTable.Columns.Add("FullKatText", GetType(String))

        ' While the flag is off, the bulk writes of the fill are not treated as user changes, and
        ' AcceptChanges afterwards leaves every row unchanged before the flag is turned back on.
        m_EnableSubAuftraegeRowChangedEvent = False


        Dim converter As New KategorieConverter
        For Each row As DataRow In m_SelectionSubAuftraegeTable.Rows
            row("IsChanged") = False
            row("OKatText") = converter.Convert(row("OKategorie"), GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
            row("KatText") = converter.Convert(row("Kategorie"), GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
            ' For example, "Gebäude" and "Heizung" give "Gebäude \ Heizung"; a missing part
            ' becomes empty, so only a category gives " \ Heizung".
            row("FullKatText") = (If(Not IsDBNull(row("OKatText")), row("OKatText").ToString(), "") & " \ " & If(Not IsDBNull(row("KatText")), row("KatText").ToString(), ""))
        Next

        m_SelectionSubAuftraegeTable.AcceptChanges()
        m_EnableSubAuftraegeRowChangedEvent = True

        ' This view is what the sub-order closing check in ValidateAuftrag iterates.
        SelectionSubAuftraege = m_SelectionSubAuftraegeTable.DefaultView

    End Sub

#End Region

#Region "Saving-commands"


#Region "Commands"


#Region "Only Save"
    Public ReadOnly Property CommandTestSave As DelegateCommand(Of String)
        Get
            Return m_CommandTestSave
        End Get
    End Property

    Public ReadOnly Property CommandSaveOnly As DelegateCommand(Of String)
        Get
            Return m_CommandSaveOnly
        End Get
    End Property

    ' aufgerufen vor Prints um nur den Speichervorgang zu triggern
    Private Sub OnSaveOnly(ByVal param As String)
        ' Unlike OnSave, a successful save keeps the form open; only on failure is an error shown,
        ' SavingError raised and the edit cancelled. Command states are refreshed in every case.
        Try

            Call Save()

        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(AuftragEditViewModel), "Fehler beim Speichern des Auftrags!", ex)
            ' An unsaved order reports ID 0 with the error.
            RaiseEvent SavingError(TORTERIO.BLL.FMCommon.CheckDBNull(Of Integer)(m_Auftrag2Edit("ID"), 0))

            ' Laut TFS17875 und Protokoll-Beschluß vom 02.01.2024 soll sichergestellt sein, dass
            ' nach dem Speichern eines Auftrages das Edit-Formular geschlossen wird.
            m_CommandCancel.Execute(String.Empty)
        Finally
            SaveRaiseCanExecuteChanged()
        End Try
    End Sub

#End Region

#Region "Save And Edit"

    Public ReadOnly Property CommandSave As DelegateCommand(Of String)
        Get
            Return m_CommandSave
        End Get
    End Property

    Private Sub OnSave(ByVal param As String)
        ' The location selector is closed before saving. After a successful save the edit is
        ' cancelled with COMMANDPARAM_CANCEL_SAVE unless param is "Print". After a failed one it
        ' is cancelled with an empty parameter, so a failed save always closes the form too.
        Try
            ' Standortauswahl beim Aktualisieren schließen, wenn sie offen ist.
            Call CloseStandortSelector()
            Call Save()

            ' TFS #17875: Auftrags-Edit IMMER verlassen, außer es wird das PrintPreviewPopup
            'aufgerufen
            If (param <> "Print") Then
                'V4.0.0.0 Setzen Parameter, der Auftrag wurde gespeichert und Editiervorgang soll abgebrochen werden
                m_CommandCancel.Execute(COMMANDPARAM_CANCEL_SAVE)
            End If

        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(AuftragEditViewModel), "Fehler beim Speichern des Auftrags!", ex)
            RaiseEvent SavingError(TORTERIO.BLL.FMCommon.CheckDBNull(Of Integer)(m_Auftrag2Edit("ID"), 0))
            m_CommandCancel.Execute(String.Empty)
        End Try
    End Sub

    Private Function OnCanSave(ByVal param As String) As Boolean

        ' Validation runs each time the command's executability is queried, so the errors that
        ' this method checks below come from this very call.
        ValidateAuftrag()

        If (Me.Auftrag2Edit IsNot Nothing) Then

            Dim result As Boolean = Not Auftrag2Edit.Row.HasErrors AndAlso m_SecPolicy.AllowWrite

            ' Only rows visible in each DefaultView are checked, and the loops keep iterating even
            ' once result is False.
            For Each row As DataRowView In m_SelectionSubPosTable.DefaultView
                result = result AndAlso Not row.Row.HasErrors
            Next

            For Each row As DataRowView In m_SelectionSubAuftraegeTable.DefaultView
                result = result AndAlso Not row.Row.HasErrors
            Next

            If (m_RecentAddedRow IsNot Nothing) Then
                result = result AndAlso Not m_RecentAddedRow.HasErrors
            End If

            Dim allowAlwaysSave As Boolean

            ' A dirty order needs no setting to be saved; a clean one is saveable only if the area
            ' setting AllowAlwaysSave is on (missing area counts as 0).
            If Not IsDirty Then
                allowAlwaysSave = GetBereichAssignSetting(m_DataSource, "AllowAlwaysSave", TORTERIO.BLL.FMCommon.CheckDBNull(Of Integer)(Auftrag2Edit("Bereich"), 0))
            Else
                allowAlwaysSave = False
            End If

            ' Saving requires no errors, write permission and admin edit, plus either changes or
            ' AllowAlwaysSave. For example, a clean order without that setting returns False.
            Return (result AndAlso CanAdminEdit) And (IsDirty OrElse allowAlwaysSave)

        End If

        ' Without an order being edited, saving is never possible.
        Return False
    End Function

#End Region

#End Region

#End Region
End Class
