' Saves, cancels and prints the order that this view model is editing. Save first checks whether
' someone else changed the order since it was loaded. Inside one transaction it then writes the
' main order, its three kinds of new or changed positions, the deleted positions and the changed
' sub-orders. After the commit it formats the row and, for a new order, stores selected column
' values in a dictionary shared by all instances. Cancel either discards the pending edit or keeps
' it, then returns to the previous edit on the history stack or closes. Print makes the user save
' a changed order before it opens a report window.
Imports System.Windows
Imports System.Windows.Controls
Imports TORTERIO.BLL
Imports TORTERIO.BLL.DRARALIO
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure
Imports Microsoft.Practices.Prism.Commands

Partial Public Class AuftragEditViewModel
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Commands"

    ''' <summary>
    ''' Any exception rolls back the open transaction and is rethrown to the caller. Row states are
    ''' accepted only after the commit, so rows whose save failed stay Added, Modified or Deleted
    ''' and are written again on the next save.
    ''' </summary>
    Private Sub Save()

        Try
            ' Only an order that already has an ID can have been changed by someone else. A result
            ' other than Nothing reports the time and user of that other change, and the user may
            ' abort the save.
            If Not IsDBNull(Auftrag2Edit("ID")) Then
                Dim changedResult As FMCommon.CheckDataChangedResult = TORTERIO.BLL.FMCommon.CheckDataChanged(m_DataSource, "ATV_Auftrag", "ID", Auftrag2Edit("ID"), Auftrag2Edit("CHDAT"), Auftrag2Edit("CHUID"))
                If Not changedResult Is Nothing Then
                    If MsgBox(String.Format("Der Auftrag wurde am {0} von {1} geändert, wollen Sie ihn überschreiben?", changedResult.chDAT.ToString("dd.MM.yyyy HH:mm:ss"), changedResult.UserName), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Speichern...") = MsgBoxResult.No Then Return
                End If
            End If

            ' m_IsSaving is set back to False both after the commit and in the Catch block, so it
            ' stays True only while the save is running.
            m_IsSaving = True

            m_DataSource.BeginTransaction()
            Dim newAuftragID As Integer

            ' A new order gets its number here. The year and serial parts are cut from it, so a
            ' number of "1234000567" gives "1234" as the first four characters and "000567" as the
            ' last six.
            If IsDBNull(Auftrag2Edit("Auftragsnummer")) Then
                Auftrag2Edit("Auftragsnummer") = FMAuftragsverwaltung.NextAuftragsNr(m_DataSource)
                Auftrag2Edit("Jahr") = Left(Auftrag2Edit("Auftragsnummer"), 4)
                Auftrag2Edit("Nummer") = Right(Auftrag2Edit("Auftragsnummer"), 6)
                Auftrag2Edit("AUFTRAGSNUMMER_JAHR") = Left(Auftrag2Edit("Auftragsnummer"), 4)
                Auftrag2Edit("AUFTRAGSNUMMER_NUMMER") = Right(Auftrag2Edit("Auftragsnummer"), 6)
            End If

            ' SaveAuftrag returns the order's database ID. Every position and follow-up event
            ' below is linked to this returned value.
            newAuftragID = FMAuftragsverwaltung.SaveAuftrag(m_DataSource, Auftrag2Edit.Row, TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.ID)
            ' This reads the Original version and must run before AcceptChanges below. After
            ' AcceptChanges, current and original Firma are equal and the change would never be
            ' detected. A new order's added row has no Original version and is skipped.
            If Auftrag2Edit.Row.HasVersion(DataRowVersion.Original) AndAlso Auftrag2Edit("Firma").Equals(Auftrag2Edit.Row("Firma", DataRowVersion.Original)) = False Then
                TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(DataSource, "ATV", "FirmaAenderung", CStr(newAuftragID), Nothing, TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.ID)
            End If
            ' This must run before the ID is assigned two lines below, because a null ID is what
            ' marks the order as new here.
            If IsDBNull(Auftrag2Edit("ID")) AndAlso Auftrag2Edit("Bereich") = 10002 Then
                TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(DataSource, "ATV", "NewSFKAuftrag", newAuftragID, Nothing, TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.ID)
            End If
            m_Auftrag2Edit("ID") = newAuftragID
            ' AcceptChanges clears the row's Original version, so any comparison with the loaded
            ' values has to happen above this line.
            m_Auftrag2Edit.Row.AcceptChanges()


            ' Only Added and ModifiedCurrent rows are selected, so unchanged positions are not
            ' written again. ParentID always points to the ID just saved, which ties the positions
            ' of a new order to it.
            For Each rowSubPos As DataRow In SelectionSubPos.Table.Select("", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
                Dim newPosAuftragID As Integer
                rowSubPos("ParentID") = newAuftragID
                If IsDBNull(rowSubPos("Auftragsnummer")) Then
                    Dim posNr As String = TORTERIO.BLL.FMAuftragsverwaltung.NextPosNr(m_DataSource, newAuftragID)
                    rowSubPos("Auftragsnummer") = posNr
                End If
                newPosAuftragID = TORTERIO.BLL.FMAuftragsverwaltung.SaveAuftrag(m_DataSource, rowSubPos, TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.ID)
                ' A returned ID of 0 counts as a failed save. The exception reaches the Catch
                ' block, which rolls back every write made so far in this save.
                If newPosAuftragID = 0 Then Throw New DataException("Eine Position konnte nicht gespeichert werden!")
                rowSubPos("ID") = newPosAuftragID
                ' The row is still Added at this point because AcceptChanges on the position table
                ' only runs after the commit. A template assignment is therefore inserted once, on
                ' the first save of the position.
                If rowSubPos.RowState = DataRowState.Added AndAlso SelectionSubPosTable.Columns.Contains("TEMPLATE_POS_UID") AndAlso Not IsDBNull(rowSubPos("TEMPLATE_POS_UID")) Then
                    Call FMAuftragsverwaltung.InsertTemplatePosAssign(m_DataSource, rowSubPos("ID"), rowSubPos("TEMPLATE_POS_UID"))
                End If
            Next

            ' Measure positions are marked with AnwaltNOE "Massnahmen" and IsPos 1 before they are
            ' saved.
            For Each rowSubPosMassnahmen As DataRow In SelectionSubPosMassnahmen.Table.Select("", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
                Dim newPosAuftragID As Integer
                rowSubPosMassnahmen("ParentID") = newAuftragID
                rowSubPosMassnahmen("AnwaltNOE") = "Massnahmen"
                rowSubPosMassnahmen("IsPos") = 1
                If IsDBNull(rowSubPosMassnahmen("Auftragsnummer")) Then
                    Dim posNr As String = TORTERIO.BLL.FMAuftragsverwaltung.NextPosNr(m_DataSource, newAuftragID)
                    rowSubPosMassnahmen("Auftragsnummer") = posNr
                End If
                ' An empty Schlagwoerter means no follow-up order has been created for this
                ' measure yet. The new order's ID is stored in that field, so saving the same row
                ' again does not create a second order.
                If rowSubPosMassnahmen("Schlagwoerter").ToString = "" Then
                    ' The code reads ID, Auftragsnummer_Jahr and Auftragsnummer_Nummer from this
                    ' row before saving it, so GetNextAuftrag has to return them already filled.
                    Dim NewAuftrag As DataRow = TORTERIO.BLL.FMAuftragsverwaltung.GetNextAuftrag(m_DataSource)

                    NewAuftrag("StatusNum") = 10
                    NewAuftrag("StatusBem") = ""
                    NewAuftrag("Bereich") = 10000
                    NewAuftrag("Kurztitel") = "AP Evaluierung"

                    NewAuftrag("Auftraggeber") = Auftrag2Edit("Auftraggeber")
                    NewAuftrag("Bearbeiter") = rowSubPosMassnahmen("Auftraggeber")
                    NewAuftrag("Beginndatum") = Date.Now
                    NewAuftrag("Endedatum") = rowSubPosMassnahmen("Beginndatum")
                    NewAuftrag("Standort") = Auftrag2Edit("Standort")
                    NewAuftrag("Bemerkung") = rowSubPosMassnahmen("Kurztitel")
                    NewAuftrag("TechBemerkung") = rowSubPosMassnahmen("Langtitel")

                    rowSubPosMassnahmen("Schlagwoerter") = NewAuftrag("ID").ToString
                    rowSubPosMassnahmen("Auftragsnummer_Jahr") = NewAuftrag("Auftragsnummer_Jahr").ToString
                    rowSubPosMassnahmen("Auftragsnummer_Nummer") = NewAuftrag("Auftragsnummer_Nummer").ToString

                    FMAuftragsverwaltung.SaveAuftrag(m_DataSource, NewAuftrag, TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.ID)

                    ' Auftrag2Edit("ID") already holds newAuftragID at this point, so the event
                    ' refers to the saved main order.
                    TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(m_DataSource, "Auftragsverwaltung", "SFK_Massnahme", Auftrag2Edit("ID"), New SFK_Massnahme_Params(If(IsDBNull(NewAuftrag("Standort")), "", Left(Auftrag2Edit("Standort"), 6) & " ") & "Neuer SFK-Mangel/-Beanstandung", If(IsDBNull(NewAuftrag("Auftraggeber")), "", NewAuftrag("Auftraggeber")), "", If(IsDBNull(NewAuftrag("Standort")), "", NewAuftrag("Standort")), rowSubPosMassnahmen("Kurztitel")), 1)
                End If

                newPosAuftragID = TORTERIO.BLL.FMAuftragsverwaltung.SaveAuftrag(m_DataSource, rowSubPosMassnahmen, TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.ID)
                If newPosAuftragID = 0 Then Throw New DataException("Eine Position konnte nicht gespeichert werden!")
                rowSubPosMassnahmen("ID") = newPosAuftragID
                If rowSubPosMassnahmen.RowState = DataRowState.Added AndAlso rowSubPosMassnahmen.Table.Columns.Contains("TEMPLATE_POS_UID") AndAlso Not IsDBNull(rowSubPosMassnahmen("TEMPLATE_POS_UID")) Then
                    Call FMAuftragsverwaltung.InsertTemplatePosAssign(m_DataSource, rowSubPosMassnahmen("ID"), rowSubPosMassnahmen("TEMPLATE_POS_UID"))
                End If
            Next

            ' Evaluation positions are marked "Evaluierung", and their long title is always
            ' overwritten with the short title.
            For Each rowSubPosEval As DataRow In SelectionSubPosEvaluierung.Table.Select("", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
                Dim newPosAuftragID As Integer
                rowSubPosEval("ParentID") = newAuftragID
                rowSubPosEval("AnwaltNOE") = "Evaluierung"
                rowSubPosEval("Langtitel") = rowSubPosEval("Kurztitel")
                rowSubPosEval("IsPos") = 1
                If IsDBNull(rowSubPosEval("Auftragsnummer")) Then
                    Dim posNr As String = TORTERIO.BLL.FMAuftragsverwaltung.NextPosNr(m_DataSource, newAuftragID)
                    rowSubPosEval("Auftragsnummer") = posNr
                End If
                newPosAuftragID = TORTERIO.BLL.FMAuftragsverwaltung.SaveAuftrag(m_DataSource, rowSubPosEval, TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.ID)
                If newPosAuftragID = 0 Then Throw New DataException("Eine Position konnte nicht gespeichert werden!")
                rowSubPosEval("ID") = newPosAuftragID
                If rowSubPosEval.RowState = DataRowState.Added AndAlso rowSubPosEval.Table.Columns.Contains("TEMPLATE_POS_UID") AndAlso Not IsDBNull(rowSubPosEval("TEMPLATE_POS_UID")) Then
                    Call FMAuftragsverwaltung.InsertTemplatePosAssign(m_DataSource, rowSubPosEval("ID"), rowSubPosEval("TEMPLATE_POS_UID"))
                End If
            Next

            'zum Löschen markieren Positionen
            For Each rowSubPos As DataRow In SelectionSubPosTable.Select("", "", DataViewRowState.Deleted)
                ' A deleted row only has its Original version, so the ID must be read from there.
                ' Reading the current version of a deleted row throws.
                FMAuftragsverwaltung.MarkDeleted(m_DataSource, rowSubPos("ID", DataRowVersion.Original), TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.ID, True)
            Next

            'änderungen in tblSubs übernehmen
            For Each rowSubAuftrag As DataRow In m_SelectionSubAuftraegeTable.Select("", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
                If FMAuftragsverwaltung.SaveAuftrag(m_DataSource, rowSubAuftrag, TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.ID) = 0 Then Throw New DataException("Ein Subauftrag konnte nicht gespeichert werden!")
                ' The flag is turned off around the reset of IsChanged, so that this write is not
                ' handled by the code the flag guards.
                m_EnableSubAuftraegeRowChangedEvent = False
                rowSubAuftrag("IsChanged") = False
                m_EnableSubAuftraegeRowChangedEvent = True
            Next

            ' All writes from the concurrency check onward are committed together here.
            ' FormatAuftragRow and everything after it run outside the transaction.
            m_DataSource.CommitTransaction()

            FMAuftragsverwaltung.FormatAuftragRow(Auftrag2Edit.Row, New TORTERIO.BLL.PNRNameConverter(m_DataSource), New TORTERIO.BLL.RaumIDToStandortConverter(m_DataSource), New TORTERIO.BLL.KategorieConverter(m_DataSource))
            m_IsSaving = False

            '********* Speichern der Fallspezifischen Werte (eben für Erstellung von SFK Massnahmen Aufträgen)
            If IsNewAuftrag Then

                ' The assignment rows for this Bereich name the columns (AssignedKey) whose values
                ' are remembered. The values are stored because the order may no longer exist when
                ' they are used.
                Dim dtBereichAssigns As DataTable = FMAuftragsverwaltung.GetBereichAssign(m_DataSource, "SaveColumnForNewAuftrag", "Name", CInt(Auftrag2Edit("Bereich")))

                If Not dtBereichAssigns Is Nothing AndAlso dtBereichAssigns.Rows.Count > 0 Then ' If BereichAssign found

                    ' SavedNewAuftragValues is accessed through the class name, so it is shared by
                    ' all instances. It holds one dictionary per Bereich, which each new order of
                    ' that Bereich overwrites.
                    If Not AuftragEditViewModel.SavedNewAuftragValues.ContainsKey(CInt(Auftrag2Edit("Bereich"))) Then
                        AuftragEditViewModel.SavedNewAuftragValues.Add(CInt(Auftrag2Edit("Bereich")), New Dictionary(Of String, String))
                    End If

                    Dim spezValues As Dictionary(Of String, String) = AuftragEditViewModel.SavedNewAuftragValues(CInt(Auftrag2Edit("Bereich")))

                    ' spezCols makes sure that only the first assignment row for each AssignedKey
                    ' is used during this save.
                    Dim spezCols As New HashSet(Of String)
                    For Each rowAssign As DataRow In dtBereichAssigns.Rows
                        If Not spezCols.Contains(CStr(rowAssign("AssignedKey"))) Then
                            spezCols.Add(CStr(rowAssign("AssignedKey")))
                            If Not spezValues.ContainsKey(CStr(rowAssign("AssignedKey"))) Then         ' If Value for Column not yet declared
                                spezValues.Add(CStr(rowAssign("AssignedKey")), Auftrag2Edit(rowAssign("AssignedKey").ToString).ToString)   ' Because while executing this Auftrag may not exist anymore, thats why the Values get saved separately
                            Else
                                spezValues(CStr(rowAssign("AssignedKey"))) = Auftrag2Edit(rowAssign("AssignedKey").ToString).ToString
                            End If
                        End If
                    Next
                    ' Only keys that contain "@" are kept. For example, with "Standort" and
                    ' "@Standort", only "@Standort" stays. ToList takes a copy of the keys first,
                    ' because the dictionary cannot be changed while it is being enumerated.
                    Call (From tCol As String In spezValues.Keys Where tCol.ToLower.IndexOf("@") = -1).ToList.ForEach(Sub(v) spezValues.Remove(v))

                End If
            End If
            '******************** ENDE Speichern der Fallspezifischen Werte

            m_EnableSubAuftraegeRowChangedEvent = False
            ' The row-changed handling is switched off while the tables are accepted.
            ' AcceptChanges clears Added and Modified states and removes the Deleted rows, which
            ' the selects above depend on, so it has to come last.
            m_EnablePositionRowChanged = False
            SelectionSubPosTable.AcceptChanges()
            m_SelectionSubAuftraegeTable.AcceptChanges()
            m_EnableSubAuftraegeRowChangedEvent = True
            m_EnablePositionRowChanged = True

            CommandNewSubAuftrag.RaiseCanExecuteChanged()

            ' Subscribers receive the ID that was saved, which is new for a new order.
            RaiseEvent Saving(newAuftragID)
            PlugInManager.Instance.ElementsDataProviders("ATVManData").PublishAll(XMLDocument.XMLDoc.CurrentXMLDoc)

        Catch ex As Exception
            ' A failure can happen before BeginTransaction, for example in the concurrency dialog,
            ' so the rollback only runs when a transaction is open.
            If m_DataSource.HasTransaction Then m_DataSource.RollbackTransaction()
            m_IsSaving = False
            Throw ex
        End Try

    End Sub

    Public ReadOnly Property CommandStandortChanged As DelegateCommand(Of Object)
        Get
            Return m_CommandStandortChanged
        End Get
    End Property
    ''' <summary>
    ''' The Bearbeiter list is reloaded for the Standort currently in the row.
    ''' </summary>
    Private Sub OnStandortChanged(ByVal param As Object)
        GetBearbeiter(Auftrag2Edit.Item("Standort"))
    End Sub
    Private Function OnCanStandortChanged(ByVal param As Object) As Boolean
        Return True
    End Function

    Public ReadOnly Property CommandCancel As DelegateCommand(Of String)
        Get
            Return m_CommandCancel
        End Get
    End Property
    ''' <summary>
    ''' COMMANDPARAM_CANCEL_SAVE keeps the row as it is. Any other parameter throws away the unsaved
    ''' edit according to the row's state.
    ''' </summary>
    Private Sub OnCancel(ByVal param As String)
        Try
            CloseStandortSelector()
            'den AuftragsEdit löschen, wenn er User nicht speichern möchte
            If param <> COMMANDPARAM_CANCEL_SAVE Then
                'neuen Auftrag aus tabelle löschen
                If Auftrag2Edit.Row.RowState = DataRowState.Detached Then
                    ' A detached row was never added to its table, so deleting the row view is
                    ' enough.
                    Auftrag2Edit.Delete()
                ElseIf Auftrag2Edit.Row.RowState = DataRowState.Modified Then
                    ' RejectChanges acts on the whole table, so it reverts pending changes on
                    ' every row in it, not only on this order.
                    Auftrag2Edit.Row.Table.RejectChanges()
                    If IsNewAuftrag Then
                        Auftrag2Edit.Row.Table.Rows.Remove(Auftrag2Edit.Row)
                    End If  'neue aufträge wieder rauschmeißen
                ElseIf Auftrag2Edit.Row.RowState = DataRowState.Added Then    'abbruch vor speichern
                    ' An Added row that already has an ID is kept. Only a row without an ID is
                    ' removed.
                    If IsDBNull(Auftrag2Edit.Row("ID")) OrElse Auftrag2Edit.Row("ID").ToString = "" Then
                        Auftrag2Edit.Row.Table.Rows.Remove(Auftrag2Edit.Row)
                    End If
                End If
            End If

            ' The history stack holds earlier edits that this one was opened from. Cancelling
            ' returns to the most recent one instead of closing.
            If m_Auftrag2EditHistory.Count > 0 Then
                ' m_IsOpeningEdit stays True, and DataContext stays Nothing, while the row and the
                ' layout are swapped. Bindings are attached again only after the previous edit is
                ' fully restored.
                m_IsOpeningEdit = True
                Auftrag2Edit = Nothing
                AuftragEdit.DataContext = Nothing
                Auftrag2Edit = m_Auftrag2EditHistory.Pop
                ' The previous row's EditID, or its Bereich when this is the last entry in the
                ' history, decides which AuftragEdit layout is built. Its Edit element is then
                ' moved into this view.
                If Not IsDBNull(Auftrag2Edit("EditID")) Then             'Evt. set a reference to the AuftragEDit_Module in the dSet, loost the binding 
                    Dim tmpAE As New AuftragEdit(m_DataSource, CInt(Auftrag2Edit("EditID")), m_InstanceID)
                    tmpAE.LayoutRoot.Children.Clear()
                    Me.AuftragEdit.LayoutRoot.Children.Clear()
                    Me.AuftragEdit.LayoutRoot.Children.Add(tmpAE.Edit)
                ElseIf m_Auftrag2EditHistory.Count = 0 Then  'Test for emergency Backup
                    Dim tmpAE As New AuftragEdit(m_DataSource, Auftrag2Edit("Bereich"), m_InstanceID, Global.Auftrag.Core.AuftragEdit.AuftragEditType.Auftrag)
                    tmpAE.LayoutRoot.Children.Clear()
                    Me.AuftragEdit.LayoutRoot.Children.Clear()
                    Me.AuftragEdit.LayoutRoot.Children.Add(tmpAE.Edit)
                End If
                m_IsOpeningEdit = False
                AuftragEdit.DataContext = Me
                ' On application exit, each call pops one level and calls itself again. With two
                ' stacked edits, that means two pops and then a third call that reaches the Else
                ' branch and closes.
                If param = "ApplicationExit" Then OnCancel(param)
            Else
                ' When no history is left, the edit ends. The report windows are closed, Closed is
                ' raised and the exit handler is removed.
                SelectionSubPos = Nothing
                CloseAllReportWindows()
                RaiseEvent Closed()


                RemoveHandler PlugInManager.Instance.RequestApplicationExitEvent, AddressOf OnApplicationExit

            End If

        Catch ex As Exception

        End Try
    End Sub

    Public ReadOnly Property CommandPrint As DelegateCommand(Of String)
        Get
            Return m_CommandPrint
        End Get
    End Property
    Private Sub OnPrint(ByVal param As String)


        ' The save command's state is refreshed first, so that CanExecute below reflects the
        ' current input.
        SaveRaiseCanExecuteChanged()

        Dim start As Boolean = False
        Dim canSave As Boolean = m_CommandSave.CanExecute(Nothing)

        ' A changed order is printed only if it can be saved and the user agrees, and it is saved
        ' first with the "Print" parameter. If it cannot be saved, the user is shown an error. An
        ' unchanged order is printed directly. If the user declines to save, start stays False and
        ' nothing is printed.
        If IsDirty AndAlso canSave AndAlso MsgBox("Der Auftrag muss gespeichert werden, bevor er gedruckt werden kann." & vbNewLine & _
            "Möchten sie ihn speichern?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Drucken...") = MsgBoxResult.Yes Then
            start = True
            m_CommandSave.Execute("Print")
        ElseIf Not m_CommandSave.CanExecute(Nothing) AndAlso IsDirty Then
            MsgBox("Der Auftrag enthält Fehler." & vbNewLine _
            & "Bitte überprüfen sie ihre Eingaben!", MsgBoxStyle.Exclamation, "Drucken...")
        ElseIf Not IsDirty Then
            start = True       'Wird NUR bei einem nicht geänderten Auftrag genutzt und kann dann ohne speichern gedruckt werden
        End If

        If start Then
            Try
                Dim customerIDs As String() = {"000000-000-000"}
                Dim abgleich As String = ""
                ' When there are no current IDs, no report window is opened.
                Dim ids As String = Me.GetCurrentIds
                If ids <> String.Empty Then

                    Dim reportsPath As String = PlugInManager.ReportsPath
                    Dim reportViewer As FReports = New FReports(reportsPath, "ATV", customerIDs, m_DataSource.Connection, abgleich, TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.Name, ReportWindowStyle.NormalWindow, EnumReportAusgabe.Standard)
                    reportViewer.Filter = FReports.FilterScope.ProtokollService
                    AddHandler reportViewer.FormClosing, AddressOf ReportFormClosing
                    AddHandler reportViewer.ArrangeReportWindows, AddressOf ArrangeReportWindows
                    AddHandler reportViewer.MinimizeReportWindows, AddressOf MinimizeWindows
                    AddHandler reportViewer.RestoreReportWindows, AddressOf RestoreWindows

                    AddHandler reportViewer.UpdateReportDataSetEvent, AddressOf UpdateReportDataSet
                    ' @aufids receives the ID string from GetCurrentIds, and @bereich the order's
                    ' Bereich.
                    reportViewer.SQLParameters.Add("@aufids", ids)
                    reportViewer.SQLParameters.Add("@bereich", CStr(m_Auftrag2Edit("bereich")))
                    Dim Aufnummer = TORTERIO.BLL.FMCommon.GetAuftragsnummernbyIDs(m_DataSource, PlugInManager.Instance.SecurityProvider, ids)
                    reportViewer.ZusatzinfoForEmail = Aufnummer
                    ' Each viewer is stored in m_ReportWindows under its ID, and its window events
                    ' are wired to this view model.
                    m_ReportWindows.Add(reportViewer.ID, reportViewer)
                    reportViewer.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
                    reportViewer.Show()

                    reportViewer.SelectedReport = "Auftrag"

                    reportViewer.RunReport()

                End If

            Catch ex As Exception
                ' Report errors are shown through LogHandler and do not reach the caller.
                TORTERIO.LogHandler.ShowError(GetType(AuftragEditViewModel), ex.Message, ex)
            End Try
        End If


    End Sub
    ''' <summary>
    ''' Save assigns a number when it is null, so a new order becomes printable after its first
    ''' save.
    ''' </summary>
    Private Function OnCanPrint(ByVal param As String) As Boolean
        Dim ret As Boolean
        If (Auftrag2Edit IsNot Nothing) AndAlso Not IsDBNull(Auftrag2Edit("Auftragsnummer")) AndAlso Auftrag2Edit("Auftragsnummer").ToString <> "" Then
            ret = True
        Else
            ret = False
        End If
        Return ret
    End Function

    Public ReadOnly Property CommandNewSubAuftrag As DelegateCommand(Of Object)
        Get
            Return m_CommandNewSubAuftrag
        End Get
    End Property

#End Region


End Class
