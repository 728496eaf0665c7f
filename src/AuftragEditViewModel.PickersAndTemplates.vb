' Supplies the command handlers of the order-editing view model that open pickers and dialogs, add
' positions to the sub-position table, switch to other plugins and manage the open report windows.
' Each command is a read-only property returning a backing field, with an On handler doing the
' work and an OnCan function deciding whether the command is enabled. The handlers share the
' edited order row (Auftrag2Edit, m_Auftrag2Edit), the sub-position table and view, the security
' policy and the m_ReportWindows dictionary keyed by report ID. Report windows tagged IGNORE are
' left in the dictionary by the closing handler, so CloseAllReportWindows tags each one before
' closing it.
Imports Microsoft.Practices.Prism.Commands
Imports System.ComponentModel
Imports TORTERIO
Imports TORTERIO.BLL
Imports TORTERIO.BLL.DRARALIO
Imports TORTERIO.XMLStructure
Imports TORTERIO.WPF
Imports System.Windows.Input
Imports TORTERIO.PlugInLib
Imports TORTERIOPlugIn

Partial Public Class AuftragEditViewModel
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Opens the location selector non-modally, preselecting the order's current location (DBNull
    ''' becomes an empty string). Only one selector exists at a time: while the field is set, a
    ''' further call just brings the open one to the front.
    ''' </summary>
    Private Sub OnSelectStandort(ByVal param As String)
        If m_StandortSelectorForm Is Nothing Then
            m_StandortSelectorForm = New StandortSelector(m_DataSource, If(IsDBNull(Auftrag2Edit.Item("Standort")), "", Auftrag2Edit.Item("Standort")))
            m_StandortSelectorForm.Show()
            ' The handler runs when the selector closes. Only a positive dialog result writes the
            ' chosen location and reloads the list of editors for it.
            AddHandler m_StandortSelectorForm.Closed,
             Sub(s, e)
                 If m_StandortSelectorForm.NonModualDialogResult.GetValueOrDefault Then
                     'Selektierter Stanndort festhalten
                     Auftrag2Edit.Item("Standort") = m_StandortSelectorForm.ToString
                     'Liste der Bearbeiter neue füllen
                     GetBearbeiter(Auftrag2Edit.Item("Standort"))
                 End If
                 ' Cleared on every close, confirmed or not, so the next call builds a fresh
                 ' selector.
                 m_StandortSelectorForm = Nothing
             End Sub

        Else
            m_StandortSelectorForm.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Forcing the result to False before closing makes the Closed handler skip writing a location,
    ''' so a programmatic close never changes the order.
    ''' </summary>
    Private Sub CloseStandortSelector()
        If Not (m_StandortSelectorForm Is Nothing) Then
            m_StandortSelectorForm.NonModualDialogResult = False
            m_StandortSelectorForm.Close()
        End If
    End Sub

    ''' <summary>
    ''' Always enabled; the parameter is ignored.
    ''' </summary>
    Private Function OnCanSelectStandort(param As String) As Boolean
        Return True
    End Function

    Public ReadOnly Property CommandNewKat As DelegateCommand(Of String)
        Get
            Return m_CommandNewKat
        End Get
    End Property
    ''' <summary>
    ''' Creates the category in the order's current area only when the input dialog returns True,
    ''' then reloads that area's categories.
    ''' </summary>
    Private Sub OnNewKat(param As String)
        Dim nk As New NewKatWindow
        If nk.ShowDialog() Then
            FMAuftragsverwaltung.CreateNewKategorie(m_DataSource, nk.Text, Auftrag2Edit("Bereich"))
            ' The current category, whatever it is, is saved and restored around reloading the
            ' list, so replacing the bound Kategorien list does not change the order's category.
            Dim akt As Object = Auftrag2Edit("Kategorie")
            Kategorien = FMAuftragsverwaltung.GetKategorien(m_DataSource, Auftrag2Edit("Bereich")).DefaultView
            Auftrag2Edit("Kategorie") = akt
        End If
    End Sub
    ''' <summary>
    ''' The parameter "admin", in any letter case, also requires a group level of 100 or lower. For
    ''' example, level 150 with write permission gives False for "admin" but True for any other
    ''' value. An empty or Nothing parameter checks write permission alone, because VB compares
    ''' Nothing as an empty string.
    ''' </summary>
    Private Function OnCanNewKat(param As String) As Boolean
        If param <> String.Empty Then
            If param.ToLower = "admin" Then
                Return (m_SecPolicy.GroupLevel <= 100 AndAlso m_SecPolicy.AllowWrite)
            End If
        End If
        Return m_SecPolicy.AllowWrite
    End Function

    Public ReadOnly Property BearbeitenCommand As DelegateCommand(Of Object)
        Get
            Return m_BearbeitenCommand
        End Get
    End Property
    ''' <summary>
    ''' Accepts either a whole view model, whose edited row is used, or a DataRowView directly. Any
    ''' other type, or a row whose ID is still DBNull, leads to the "not yet saved" message instead
    ''' of the invoice dialog.
    ''' </summary>
    Private Sub OnBearbeitenRechnung(param As Object)
        Try
            Dim drv As DataRowView = Nothing
            If TypeOf param Is AuftragEditViewModel Then
                drv = DirectCast(param, AuftragEditViewModel).Auftrag2Edit
            ElseIf TypeOf param Is DataRowView Then
                drv = DirectCast(param, DataRowView)
            End If
            If Not drv Is Nothing AndAlso Not IsDBNull(drv("ID")) Then
                ' The dialog is modal and disposed by Using. It works on the saved order ID
                ' together with the plugin manager.
                Using rga As New FRechnungsauswahl(m_DataSource, drv("ID"), m_PluginManager) With {.StartPosition = Forms.FormStartPosition.CenterParent,
                                                                                                  .Icon = System.Drawing.Icon.FromHandle(My.Resources.Resources.PlugInIcon.GetHicon)}
                    If rga.ShowDialog() = Forms.DialogResult.OK Then
                    End If
                End Using
            Else
                MsgBox("Diese Position ist noch nicht gespeichert." & vbCrLf & "Speichern Sie den Auftrag, um Rechnungen zuweisen zu können.", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(AuftragEditViewModel), "Fehler beim laden der Rechnungszuweisung." & vbCrLf & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Enabled by write permission only; the saved-row check happens inside the handler.
    ''' </summary>
    Private Function OnCanBearbeitenRechnung(param As Object) As Boolean
        Return m_SecPolicy.AllowWrite
    End Function


    Public ReadOnly Property CommandCreatePos As DelegateCommand(Of Object)
        Get
            Return m_CommandCreatePos
        End Get
    End Property
    ''' <summary>
    ''' Appends a blank position built from the order itself. The title is "Kurztitel - Langtitel"
    ''' only when both are non-empty, e.g. "A" and "B" give "A - B", while "A" and "" give "A".
    ''' </summary>
    Private Sub OnCreatePos(param As Object)
        Dim r = m_SelectionSubPosTable.NewRow
        r("IsPos") = True
        r("Kurztitel") = m_Auftrag2Edit("Kurztitel").ToString & If(m_Auftrag2Edit("Kurztitel").ToString <> String.Empty AndAlso m_Auftrag2Edit("Langtitel").ToString <> String.Empty, " - ", "") & m_Auftrag2Edit("Langtitel").ToString
        ' The number is the current row count plus one, e.g. 3 existing rows give 4.
        r("Auftragsnummer") = m_SelectionSubPosTable.Rows.Count + 1
        ' Takes the ID of the first entry in Typen, so Typen must hold at least one row.
        r("Typ") = Typen.Item(0).Item("ID")
        m_SelectionSubPosTable.Rows.Add(r)
    End Sub
    Private Function OnCanCreatePos(param As Object) As Boolean
        Return True
    End Function

    Public ReadOnly Property CommandHistory As DelegateCommand(Of String)
        Get
            Return m_CommandHistory
        End Get
    End Property

    ''' <summary>
    ''' Shows the change history of the current order in a modeless WPF window.
    ''' </summary>
    Private Sub OnHistory(param As String)
        Try
            Dim oWin As New Windows.Window
            ' The implicit Integer conversion throws for an unsaved order whose ID is DBNull. The
            ' Catch below then reports it.
            Dim auftragId As Integer = m_Auftrag2Edit("ID")
            Dim dh As New DataHistory With {
                .ViewModel = New DataHistoryViewModel(m_DataSource, auftragId)}

            ' Lets the WPF window receive keyboard input while it runs modelessly next to Windows
            ' Forms code.
            Windows.Forms.Integration.ElementHost.EnableModelessKeyboardInterop(oWin)
            oWin.Title = "Historie für den Auftrag " & m_Auftrag2Edit("Auftragsnummer")
            oWin.Content = dh
            oWin.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
            oWin.Width = 850
            oWin.Height = 300
            oWin.Show()
        Catch ex As Exception
            LogHandler.ShowError(GetType(AuftragEditViewModel), "Fehler beim laden der Datenhistorie", ex)
        End Try
    End Sub
    Private Function OnCanHistory(param As String) As Boolean
        Return True
    End Function

    Public ReadOnly Property CommandGoToMangel As DelegateCommand(Of String)
        Get
            Return m_CommandGoToMangel
        End Get
    End Property
    ''' <summary>
    ''' Looks up the defect linked to this order by its ID and hands its UID to the plugin switch.
    ''' Any lookup or switch error is shown, not rethrown.
    ''' </summary>
    Private Sub OnGoToMangel(param As String)
        Try
            Dim mangelUid As Integer = FMAuftragsverwaltung.GetMangelUidFromAuftrag(m_DataSource, m_Auftrag2Edit("ID"))
            PlugInManager.PluginSwitch.SwitchPluginBaudokumentationMangel(mangelUid)

        Catch ex As Exception
            LogHandler.ShowError(GetType(AuftragEditViewModel), "Fehler beim Wechslen zum Mangel!", ex)
        End Try
    End Sub
    Private Function OnCanGoToMangel(param As String) As Boolean
        Return True
    End Function

    Public ReadOnly Property CommandGoToAnlage As DelegateCommand(Of String)
        Get
            Return m_CommandGoToAnlage
        End Get
    End Property
    ''' <summary>
    ''' Looks up the assigned object for the order and switches to it by its string form. Conversion
    ''' or lookup errors end in the Catch.
    ''' </summary>
    Private Sub OnGoToAnlage(param As String)
        Try
            Dim anlageUID As Object = FMAuftragsverwaltung.GetAssignedHID(m_DataSource, m_Auftrag2Edit("ID"))
            PlugInManager.PluginSwitch.SwitchPluginDOX("", CStr(anlageUID))

        Catch ex As Exception
            LogHandler.ShowError(GetType(AuftragEditViewModel), "Fehler beim Wechslen zur Anlage!", ex)
        End Try
    End Sub
    Private Function OnCanGoToAnlage(param As String) As Boolean
        Return True
    End Function


    Public ReadOnly Property CommandInsertTemplatePosFast As DelegateCommand(Of DataRowView)
        Get
            Return m_CommandInsertTemplatePosFast
        End Get
    End Property
    ''' <summary>
    ''' Inserts a single template row without opening the selector. A Nothing parameter fails inside
    ''' the Try and is reported.
    ''' </summary>
    Private Sub OnInsertTemplatePosFast(param As DataRowView)
        Try
            InsertTemplatePos(param.Row)

        Catch ex As Exception
            LogHandler.ShowError(GetType(AuftragEditViewModel), "Fehler beim einfügen einer Vorlagezeile!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns one template row into a new sub-position. Rows whose TEMPLATE_POS_UID is DBNull are
    ''' silently skipped.
    ''' </summary>
    Private Sub InsertTemplatePos(ByVal templateRow As DataRow)
        If Not IsDBNull(templateRow("TEMPLATE_POS_UID")) Then
            'nicht alt --> Neue Position einfügen

            If Not SelectionSubPosTable.Columns.Contains("TEMPLATE_POS_UID") Then
                ' The column is added on first use, so the template UID can be stored on tables
                ' loaded without it.
                SelectionSubPosTable.Columns.Add("TEMPLATE_POS_UID", GetType(Guid))
            End If
            Dim newRow = SelectionSubPos.Table.NewRow
            ' Dashes become dots, e.g. "1-2-3" becomes "1.2.3".
            Dim p = templateRow("POS_NR_GES").ToString.Replace("-", ".")
            ' A number starting with "@" is computed by SetNewPosAuftragsnummer when the area's
            ' AutoCalcPosNr setting is on. Otherwise it is stored as is, "@" included.
            If p.StartsWith("@") Then
                If FMAuftragsverwaltung.GetBereichAssignSetting(m_DataSource, "AutoCalcPosNr", Auftrag2Edit("Bereich")) Then
                    SetNewPosAuftragsnummer(newRow)
                Else
                    newRow("Auftragsnummer") = p
                End If

            Else
                newRow("Auftragsnummer") = p
            End If

            ' The six text fields are joined with single spaces, so empty fields leave runs of
            ' spaces in the title.
            newRow("Kurztitel") = templateRow("text1").ToString & " " &
                        templateRow("text2").ToString & " " &
                        templateRow("text3").ToString & " " &
                        templateRow("text4").ToString & " " &
                        templateRow("text5").ToString & " " &
                        templateRow("text6").ToString

            newRow("TEMPLATE_POS_UID") = templateRow("TEMPLATE_POS_UID")
            'Aufwand
            newRow("Typ") = templateRow("AUFWAND_TYPID")
            newRow("Wert") = templateRow("AUFWAND_WERT")
            newRow("EinheitID") = templateRow("AUFWAND_EINHEITID")
            newRow("Tarif") = templateRow("AUFWAND_TARIF")
            newRow("Kosten") = templateRow("AUFWAND_KOSTEN")


            ' Date only, with the time of day cut off.
            newRow("Beginndatum") = DateAndTime.Now.Date
            newRow("Kostenstelle") = templateRow("KOSTEN_ID")

            ' Each level is left-padded to five characters so that string sorting matches numeric
            ' order, e.g. "7" becomes "00007". Longer values keep only their last five characters,
            ' e.g. "123456" becomes "23456".
            newRow("EB0") = Strings.Right("00000" & templateRow("POS_NR_EB0").ToString, 5)
            newRow("EB1") = Strings.Right("00000" & templateRow("POS_NR_EB1").ToString, 5)
            newRow("EB2") = Strings.Right("00000" & templateRow("POS_NR_EB2").ToString, 5)
            newRow("EB3") = Strings.Right("00000" & templateRow("POS_NR_EB3").ToString, 5)
            newRow("EB4") = Strings.Right("00000" & templateRow("POS_NR_EB4").ToString, 5)


            SelectionSubPos.Table.Rows.Add(newRow)
        End If
    End Sub

    Public ReadOnly Property CommandInsertTemplatePos As DelegateCommand(Of String)
        Get
            Return m_CommandInsertTemplatePos
        End Get
    End Property
    ''' <summary>
    ''' Opens the template tree and inserts every selected entry whose IsElement flag is true. Other
    ''' selected entries, which are not positions, are passed over.
    ''' </summary>
    Private Sub OnInsertTemplatePos(param As String)
        'Vorlageauswahl öffnen


        Try
            Dim templateSelector As New FSelectTemplatePosTree(m_DataSource, True)

            If templateSelector.ShowDialog() Then
                Dim selectedTemplates = templateSelector.ViewModel.SelectedTemplatePos
                If Not selectedTemplates Is Nothing Then
                    For Each drv As DataRowView In selectedTemplates

                        'nur position öffnen!!!
                        If drv("IsElement") Then
                            InsertTemplatePos(drv.Row)

                        End If
                    Next

                    'neue Sortierung erzeugen
                    ' A sorted view over the same table the rows were added to.
                    Dim view As New DataView(SelectionSubPos.Table, "", "EB0,EB1,EB2,EB3,EB4", DataViewRowState.CurrentRows)
                    ' Replacing the view makes the grid show all rows, the new ones included,
                    ' ordered by the five padded level columns.
                    SelectionSubPos = view

                End If
            End If


        Catch ex As Exception
            LogHandler.ShowError(GetType(AuftragEditViewModel), "Fehler beim einfügen einer Vorlagezeile!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Requires write permission and an order that has been saved, i.e. one with a non-DBNull ID.
    ''' </summary>
    Private Function OnCanInsertTemplatePos(param As String) As Boolean
        Return m_SecPolicy.AllowWrite AndAlso Not Auftrag2Edit Is Nothing AndAlso Not IsDBNull(Auftrag2Edit.Item("ID"))
    End Function


    Public ReadOnly Property CommandSchlagwoerter As DelegateCommand(Of Object)
        Get
            Return m_CommandSchlagwoerter
        End Get
    End Property

    ''' <summary>
    ''' Edits the order's keywords in a modal dialog.
    ''' </summary>
    Private Sub OnSchlagwoerter(ByVal param As Object)

        Dim dlg As New FDocAddSchlagwort(m_DataSource, enumSchlagwort.ATV, Auftrag2Edit.Item("Schlagwoerter").ToString, "ATV")
        dlg.StartPosition = Forms.FormStartPosition.CenterParent
        dlg.ShowDialog()
        ' Written back however the dialog was closed, taking whatever value the dialog's
        ' Schlagwort property holds.
        Auftrag2Edit.Item("Schlagwoerter") = dlg.Schlagwort
    End Sub


    ''' <summary>
    ''' Returns the edited order's ID as text, or an empty string when no order row is set.
    ''' </summary>
    Private Function GetCurrentIds() As String
        Dim key As String = ""
        If Not (Auftrag2Edit Is Nothing) Then
            key &= Auftrag2Edit.Item("ID")
        End If
        Return key
    End Function

    ''' <summary>
    ''' Drops the closing report from the dictionary unless it was tagged IGNORE. If the order is
    ''' not yet marked as printed, asks whether to mark it. Errors are only logged, never shown.
    ''' </summary>
    Private Sub ReportFormClosing(ByVal sender As Object, ByVal e As Forms.FormClosingEventArgs)
        Try
            Dim frm As FReports = DirectCast(sender, FReports)
            Dim key As Guid = frm.ID

            If (m_ReportWindows.ContainsKey(key)) Then
                If frm.Tag <> "IGNORE" Then
                    m_ReportWindows.Remove(key)
                End If
            End If

            If Not FMAuftragsverwaltung.IsPrinted(m_DataSource, Auftrag2Edit("ID")) Then
                If MsgBox("Soll der Auftrag als gedruckt gekennzeichnet werden?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question,
                      "Gedruckt...") = MsgBoxResult.Yes Then
                    FMAuftragsverwaltung.SetPrinted(m_DataSource, Auftrag2Edit.Item("ID"))
                    IsPrinted = True
                End If
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(AuftragEditViewModel), ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tagging each window before closing it stops ReportFormClosing from removing entries from the
    ''' dictionary while its Values are being enumerated. The dictionary is emptied once at the end.
    ''' </summary>
    Private Sub CloseAllReportWindows()
        '// close all reports windows
        Try
            For Each reportWindow As FReports In m_ReportWindows.Values
                reportWindow.Tag = "IGNORE"
                reportWindow.Close()
                reportWindow.Dispose()
            Next
            m_ReportWindows.Clear()
        Catch ex As Exception
            ' nothing to do -> forms are already closed in most cases when the Close() method is getting called the 2nd time ;-)
        End Try
    End Sub

    Private Sub UpdateReportWindows()
        Dim objectId As String() = {"000000-000-000"}
        Dim emptyStr As String = ""
        Dim currentKey As String = GetCurrentIds()
        For Each reportWindow In m_ReportWindows.Values
            reportWindow.SelectedObjects = emptyStr
            reportWindow.ObjectList = objectId
            reportWindow.SQLParameters("@aufids") = currentKey

        Next
    End Sub

    ''' <summary>
    ''' Tiles all report windows side by side across the working area of the screen holding the
    ''' sender, each at full height.
    ''' </summary>
    Private Sub ArrangeReportWindows(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim screen As Forms.Screen = Forms.Screen.FromHandle(DirectCast(sender, FReports).Handle)
        ' position all open windows in a tile-like way ... 
        Dim width As Integer = CInt(CDbl(screen.WorkingArea.Width) / m_ReportWindows.Count)
        Dim counter As Integer = 0

        Dim reportWindow As Forms.Form
        For Each reportWindow In m_ReportWindows.Values
            ' Windows are set back to normal state first so that the new location and size take
            ' effect.
            reportWindow.WindowState = Forms.FormWindowState.Normal
            reportWindow.Location = New Drawing.Point(width * counter, 0)
            reportWindow.Size = New System.Drawing.Size(width, screen.WorkingArea.Height)
            counter += 1
        Next
    End Sub

    ''' <summary>
    ''' Minimizes every open report window at once.
    ''' </summary>
    Private Sub MinimizeWindows(ByVal sender As Object, ByVal e As System.EventArgs)
        For Each reportWindow As Forms.Form In m_ReportWindows.Values
            reportWindow.WindowState = Forms.FormWindowState.Minimized
        Next
    End Sub

    ''' <summary>
    ''' Restores every open report window to normal state, each keeping the position and size it
    ''' had.
    ''' </summary>
    Private Sub RestoreWindows(ByVal sender As Object, ByVal e As System.EventArgs)
        For Each reportWindow As Forms.Form In m_ReportWindows.Values
            reportWindow.WindowState = Forms.FormWindowState.Normal
        Next
    End Sub

End Class
