' Prepares report data for the order editor when a report is requested through
' UpdateReportDataSetEventArgs. For the two ATV report types it builds a data universe from the
' current order IDs, writes a Word document or an Excel workbook and offers to open the file. For
' any other report type it edits a copy of the incoming table: codes become readable names, Code
' 39 barcode images are added and, for the SFK report, attached photos and plan extracts are
' appended as rows. The handler hands its result back through e.UpdatedData. The file also holds
' property-change notification, a shared status cache, cancel-on-exit handling, a follow-up order
' lookup, and small parameter types and delegates.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports ISH
Imports ISH.BLL
Imports ISH.BLL.LROOE
Imports ISH.BLL.LROOE.UpdateReportDataSetEventArgs
Imports ISH.BLL.Report
Imports ISH.BLL.Types
Imports ISH.ISHGeometrics
Imports ISH.XMLStructure

Partial Public Class AuftragEditViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Fills e.UpdatedData or writes a document file, depending on e.ReportType. Any exception is
    ''' logged in the Catch block and not rethrown, so the caller gets whatever state e.UpdatedData
    ''' had reached when the error occurred.
    ''' </summary>
    Private Sub UpdateReportDataSet(sender As Object, e As UpdateReportDataSetEventArgs)
        Try
            Dim pnrNameConverter As New PNRNameConverter
            Dim raumToStandortConverter As New RaumIDToStandortConverter With {.AddAddress = True}

            ' Works on a copy so the caller's e.Data keeps its original values. The two ATV
            ' branches build their own universe and never use this copy.
            If e.Data IsNot Nothing Then e.UpdatedData = e.Data.Copy()

            If e.ReportType = ReportTypes.ATV Then
                ' The universe is disposed when the Using block ends, after the document has been
                ' written. The Word branch asks for it with True, the Excel branch with False.
                Using uni = FMAuftragsverwaltung.GetAtvUniverse(m_DataSource, GetCurrentIds, True)
                    If uni IsNot Nothing AndAlso uni.Tables.Count > 0 AndAlso uni.Tables.Contains("Aufträge") Then
                        ' The output goes to the user's personal documents folder. The report name
                        ' gets a timestamp suffix, so repeated runs do not overwrite each other.
                        Dim resultOutPutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), $"{e.ReportName}_{Now.ToString("yyyyMMddhhmmss")}.docx")
                        Word.NewWordFromTemplate(m_DataSource, e.ReportPath, resultOutPutPath, uni.Tables("Aufträge"))
                        ' The prompt only appears if the writer actually produced the file.
                        ' Process.Start opens it with the application associated with .docx.
                        If File.Exists(resultOutPutPath) Then
                            Dim res = MsgBox("Möchten Sie den Bericht öffnen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Bericht...")
                            If res = MsgBoxResult.Yes Then Process.Start(resultOutPutPath)
                        End If
                    End If
                End Using
            ElseIf e.ReportType = ReportTypes.ATVExcel Then
                Using uni = FMAuftragsverwaltung.GetAtvUniverse(m_DataSource, GetCurrentIds, False)
                    If uni IsNot Nothing AndAlso uni.Tables.Count > 0 Then
                        Dim xlsConfig As ExcelReportConfig = New ExcelReportConfig(e.ReportName, e.ReportPath)
                        ' The display names are fetched before the universe's columns are changed.
                        ' They are keyed by column name and applied to the captions further down.
                        Dim dDisplayNames = Word.GetColumnDisplayNames(m_DataSource, m_Auftrag2Edit("Bereich"), uni.DataSetName)
                        UniversHelper.RemoveTabColumnsFromTable(uni)

                        ' Wenn diese Vorlage verwendet wird alle Reports aufbereiten
                        Dim lWorkSheetNames As List(Of String) = Excel.GetWorksheetNames(e.ReportPath)
                        ' The sheet names are compared in lower case, so any casing of
                        ' "Gesamtaufträge" in the template triggers the flattening. The flattening
                        ' runs once for each matching sheet.
                        For Each sheet In lWorkSheetNames
                            If sheet.ToLower = "Gesamtaufträge".ToLower() Then FMAuftragsverwaltung.FlattenAtvTable(uni)
                        Next

                        ' Only the Caption changes; ColumnName stays, so code that looks columns
                        ' up by name still works. Columns without an entry keep their current
                        ' caption.
                        If dDisplayNames IsNot Nothing AndAlso dDisplayNames.Count > 0 Then
                            ' Die Spaltenbezeichnungen vom Feld abrufen und ersetzen
                            For Each dt As DataTable In uni.Tables
                                For Each col As DataColumn In dt.Columns
                                    If dDisplayNames.ContainsKey(col.ColumnName) Then col.Caption = dDisplayNames(col.ColumnName)
                                Next

                                ' Caption edits are schema changes, not row changes. This call
                                ' marks any pending row edits in the table as unchanged before the
                                ' workbook is written.
                                dt.AcceptChanges()
                            Next
                        End If
                        Excel.WriteExcel(m_DataSource, uni, xlsConfig, True)

                        If File.Exists(xlsConfig.OutPutPath) Then
                            Dim res = MsgBox("Möchten Sie den Bericht öffnen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Bericht...")
                            If res = MsgBoxResult.Yes Then Process.Start(xlsConfig.OutPutPath)
                        End If
                    End If
                End Using
            Else
                ' Each barcode column is added only when its source column exists. The per-row
                ' code further down checks for the barcode column, not the source, so the two
                ' checks stay paired.
                If e.UpdatedData IsNot Nothing Then
                    If e.UpdatedData.Columns.Contains("Auftragsnummer") Then e.UpdatedData.Columns.Add("BarcodeImage", GetType(Byte()))
                    If e.UpdatedData.Columns.Contains("Kostenstelle") Then e.UpdatedData.Columns.Add("BarcodeKosten", GetType(Byte()))
                    If e.UpdatedData.Columns.Contains("Anlage") Then e.UpdatedData.Columns.Add("BarcodeAnlage", GetType(Byte()))
                    For Each dr As DataRow In e.UpdatedData.Rows
                        ' The person fields are passed through the PNR converter so the report
                        ' shows names instead of the raw stored values.
                        If e.UpdatedData.Columns.Contains("Auftraggeber") Then dr("Auftraggeber") = pnrNameConverter.Convert(dr("Auftraggeber"), GetType(String), Nothing, System.Globalization.CultureInfo.CurrentCulture)
                        If e.UpdatedData.Columns.Contains("Bearbeiter") Then dr("Bearbeiter") = pnrNameConverter.Convert(dr("Bearbeiter"), GetType(String), Nothing, System.Globalization.CultureInfo.CurrentCulture)
                        If e.UpdatedData.Columns.Contains("Ausfuehrende") Then dr("Ausfuehrende") = pnrNameConverter.Convert(dr("Ausfuehrende"), GetType(String), Nothing, System.Globalization.CultureInfo.CurrentCulture)
                        If e.UpdatedData.Columns.Contains("StatusNum") Then
                            ' Looks the status number up in the status table. For example, a
                            ' StatusNum of 7 with a matching row becomes that row's StatusText;
                            ' with no match it becomes "Unbekannter Status (7)". The column then
                            ' holds text instead of a number.
                            If Status.ToTable.Select("StatusNum=" & dr("StatusNum")).FirstOrDefault IsNot Nothing Then
                                dr("StatusNum") = Status.ToTable.Select("StatusNum=" & dr("StatusNum"))(0)("StatusText")
                            Else
                                dr("StatusNum") = $"Unbekannter Status ({dr("StatusNum")})"
                            End If
                        End If
                        ' Auftragstypen abrufen und zuweisen
                        If e.UpdatedData.Columns.Contains("Typ") AndAlso Not IsDBNull(dr("Typ")) AndAlso dr("Typ") <> String.Empty Then
                            Dim tdrs = Typen.ToTable.Select("ID=" & dr("Typ"))
                            If tdrs.Length > 0 Then dr("Typ") = tdrs(0)("Typ")
                        End If
                        ' BAULISTE Die GUID in RKVKEY konvertieren
                        If e.UpdatedData.Columns.Contains("Standort") Then
                            ' The converter is created with AddAddress = True, so the location
                            ' text includes the address.
                            dr("Standort") = raumToStandortConverter.Convert(dr("Standort"), GetType(String), Nothing, System.Globalization.CultureInfo.CurrentCulture)
                        End If

                        ' Barcode für die Server namensgebung erzeugen
                        If e.UpdatedData.Columns.Contains("BarcodeImage") Then
                            ' The Code 39 bitmap is saved as BMP into memory, and the stream's
                            ' bytes are copied into a byte array stored in the row. Both the
                            ' stream and the bitmap are disposed before the next row. The order
                            ' number is not checked for empty text, unlike the two cases below.
                            Dim BMP As Bitmap = Code39.GetImage(CStr(dr("Auftragsnummer")))
                            Dim stream = New MemoryStream
                            BMP.Save(stream, Imaging.ImageFormat.Bmp)
                            Dim btArr(CInt(stream.Length)) As Byte
                            stream.Position = 0
                            stream.Read(btArr, 0, btArr.Length)
                            stream.Dispose()
                            BMP.Dispose()
                            dr("BarcodeImage") = btArr
                        End If
                        ' The cost-centre and asset barcodes are only drawn when their value's
                        ' text is not empty. Otherwise the byte column stays DBNull for that row.
                        If e.UpdatedData.Columns.Contains("BarcodeKosten") AndAlso dr("Kostenstelle").ToString <> String.Empty Then
                            Dim BMP As Bitmap = Code39.GetImage(CStr(dr("Kostenstelle")))
                            Dim stream = New MemoryStream
                            BMP.Save(stream, Imaging.ImageFormat.Bmp)
                            Dim btArr(CInt(stream.Length)) As Byte
                            stream.Position = 0
                            stream.Read(btArr, 0, btArr.Length)
                            stream.Dispose()
                            BMP.Dispose()
                            dr("BarcodeKosten") = btArr
                        End If
                        If e.UpdatedData.Columns.Contains("BarcodeAnlage") AndAlso dr("Anlage").ToString <> String.Empty Then
                            Dim BMP As Bitmap = Code39.GetImage(CStr(dr("Anlage")))
                            Dim stream = New MemoryStream
                            BMP.Save(stream, Imaging.ImageFormat.Bmp)
                            Dim btArr(CInt(stream.Length)) As Byte
                            stream.Position = 0
                            stream.Read(btArr, 0, btArr.Length)
                            stream.Dispose()
                            BMP.Dispose()
                            dr("BarcodeAnlage") = btArr
                        End If
                    Next
                End If

                'SFK Bericht
                If e.ReportName.ToLower() = "SFK_Bericht".ToLower() AndAlso e.DataSetName.ToLower() = "fm_auftrag_atv_sfk_beilagen" Then
                    e.UpdatedData.Columns.Add("Bild", GetType(Byte()))
                    Dim bildLR As Integer = 1
                    ' If UpdatedData is Nothing the comparison yields Nothing, which If treats as
                    ' False, so the photo and plan steps are skipped.
                    If e?.UpdatedData?.Rows.Count > 0 Then
                        For Each rw As DataRow In e.UpdatedData.Select("isBild = 1")
                            rw.Item("Bild") = FMBauDoku.GetDocumentImageCorrected(m_DataSource, rw.Item("docid"), New Size(0, 1000))
                            ' Alternates the caption side by position. The 1st, 3rd, 5th… photo
                            ' gets 1 and the 2nd, 4th… gets 2. bildLR ends one past the number of
                            ' photos and decides the side of the plan images.
                            rw.Item("BildLR") = If(bildLR Mod 2 = 0, 2, 1)  'Sortierung nach Untserschrift - links oder rechts
                            bildLR += 1
                        Next
                        'Einfügen der Planzeichnung, wenn vorhanden
                        Dim fmAuftragId = e.UpdatedData.Rows.Item(0)("aufid")
                        Dim query As String = ""
                        ' X and Y are the midpoint of the area's bounding box. For example,
                        ' AREA_X1 = 10 and AREA_X2 = 30 give X = 20. This point later centres the
                        ' plan extracts.
                        query += "select auftrag.ID, webplan.PLAN_ID, (area.AREA_X1 + area.AREA_X2) /2 as 'X', (area.AREA_Y1 + area.AREA_Y2)/2 as 'Y' from ATV_Auftrag auftrag" & vbCrLf
                        query += "left join fmsProject proj on substring(auftrag.Standort,0,15) = proj.RKV_KEY" & vbCrLf
                        query += "left join fmsProjectWebPlan webplan on proj.Id = webplan.PROJECT_ID" & vbCrLf
                        ' Only areas with no END_DATE are joined, and only those whose RKV_ID
                        ' contains the order's Standort text.
                        query += "left join T_ITEMS_AREA area on area.GEWERK_ID = 49 and area.RKV_ID like '%' + auftrag.Standort + '%' and area.END_DATE is null" & vbCrLf
                        query += "where webplan.END_DATE is null and  auftrag.ID = " & If(IsNumeric(fmAuftragId), CLng(fmAuftragId).ToString(), "NULL") & vbCrLf
                        Dim result = m_DataSource.RunQuery(query)

                        ' Only the first matching plan and room point are used. A row whose left
                        ' joins found no plan or room has no picture to add.
                        If result?.Rows.Count > 0 AndAlso Not IsDBNull(result.Rows.Item(0)("PLAN_ID")) AndAlso Not IsDBNull(result.Rows.Item(0)("X")) Then
                            Dim currRoomPoint As ISHPoint = New ISHPoint(result.Rows.Item(0)("X"), result.Rows.Item(0)("Y"))

                            ' PLAN_ID is rebuilt as a Guid from its string form. The check above
                            ' guarantees it is not DBNull.
                            Dim planId As Guid = New Guid(result.Rows.Item(0)("PLAN_ID").ToString())
                            Dim tbl = FMWebPlan.SelectWebPlanLayerByPlanId(FMBauDoku.DataSource, planId)
                            'Schneidet mir den Raum aus der Planzeichnung raus
                            Dim image As Byte()
                            ' The first layer row supplies the layer ID. Without any layer row, no
                            ' plan image is added.
                            If tbl?.Rows.Count > 0 Then
                                Dim layerId As System.Guid = tbl.Rows.Item(0).Item("layer_id")
                                Dim vi As ViewInfo = FMWebPlan.GetViewInfo(FMBauDoku.DataSource, planId)
                                Dim scale As Double = 15
                                Dim scale_start As Double = 15
                                Dim picWidth As Integer = 1700
                                Dim PicHeight As Integer = 800
                                Dim scale_hide As Boolean = False
                                ' Renders a 1700×800 extract around the room's midpoint at scale
                                ' 15. This is the close-up view.
                                image = FMWebPlan.GetPlanImageFromPoint(FMBauDoku.DataSource, planId, Nothing, currRoomPoint, scale, scale_start, picWidth, PicHeight, scale_hide, layerId, vi)
                                ' A Nothing image gives Nothing from ?.ToString, which VB compares
                                ' as equal to "", so no row is added. A real byte array's ToString
                                ' is never empty.
                                If image?.ToString <> "" Then
                                    Dim tx As DataRow = e.UpdatedData.NewRow()

                                    tx.Item("Bild") = FMDocuments.CorrectPictureOrientationAndResize(image, New Size(1700, 800))
                                    ' bildLR is not incremented for plan rows, so both plan images
                                    ' get the same side value. For example, after three photos
                                    ' bildLR is 4 and both get 2.
                                    tx.Item("BildLR") = If(bildLR Mod 2 = 0, 2, 1)
                                    tx.Item("isBild") = "1"
                                    tx.Item("DocName") = "Planübersicht"
                                    e.UpdatedData.Rows.Add(tx)
                                End If
                                ' A second render at scale 50 around the same point gives a
                                ' zoomed-out overview of the same width and height.
                                scale = 50.0
                                scale_start = 50.0
                                picWidth = 1700
                                scale_hide = True
                                scale_hide = False
                                image = FMWebPlan.GetPlanImageFromPoint(FMBauDoku.DataSource, planId, Nothing, currRoomPoint, scale, scale_start, picWidth, PicHeight, scale_hide, layerId, vi)
                                If image?.ToString <> "" Then
                                    Dim tx As DataRow = e.UpdatedData.NewRow()

                                    tx.Item("Bild") = FMDocuments.CorrectPictureOrientationAndResize(image, New Size(1700, 800))
                                    tx.Item("BildLR") = If(bildLR Mod 2 = 0, 2, 1)  'Sortierung nach Untserschrift - links oder rechts
                                    tx.Item("isBild") = "1"
                                    tx.Item("DocName") = "Planübersicht_ZoomOut"
                                    e.UpdatedData.Rows.Add(tx)
                                End If
                            End If
                        End If
                    End If
                End If

                ' Marks the reformatted values and added image rows as unchanged before the caller
                ' reads the table.
                e.UpdatedData.AcceptChanges()
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(AuftragEditViewModel), "Fehler beim Erstellen des Berichtes.", ex)
        End Try
    End Sub

#Region "INotifyPropertyChanged"
    ''' <summary>
    ''' Exceptions thrown by PropertyChanged handlers are logged here and never reach the
    ''' caller.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal Name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
        Catch ex As Exception
            LogHandler.LogError(GetType(AuftragEditViewModel), "Fehler beim Melden der Änderung von " & Name & ".", ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Stores the status table's default view in the shared StatusCache. It must be called with a
    ''' data source before any code reads StatusCache.
    ''' </summary>
    Public Shared Sub LoadStatusCache(ds As ISHDataSource)
        StatusCache = FMAuftragsverwaltung.GetStatus(ds).DefaultView
    End Sub

    ''' <summary>
    ''' Handles the form-closing event by discarding the order still being edited.
    ''' </summary>
    Private Sub OnApplicationExit(ByVal sender As Object, ByRef e As System.Windows.Forms.FormClosingEventArgs)
        CancelAuftragBeforeExit()
    End Sub

    ''' <summary>
    ''' Storniert den Auftrag vor dem Verlassen des Programms
    ''' </summary>
    ''' <remarks>Wird bei OnApplicationExit aufgerufen</remarks>
    Public Sub CancelAuftragBeforeExit()
        ' Does nothing when no order is being edited. Otherwise it runs the cancel path with the
        ' reason "ApplicationExit".
        If Auftrag2Edit IsNot Nothing Then OnCancel("ApplicationExit")
    End Sub

    ''' <summary>
    ''' Ermittelt die Folgeaufträge zu den Mängeln der Tabelle
    ''' </summary>
    ''' <param name="dtMangelMitFolgeauftrag">Zum füllende Tabelle mit den Mängeln welche Folgeaufträge haben</param>
    Public Sub GetFolgeauftraegeSFK(ByRef dtMangelMitFolgeauftrag As DataTable)
        ' A Nothing or empty table is left unchanged. Otherwise two follow-up columns are added to
        ' the schema before the row loop, so the lookup can write to them.
        If dtMangelMitFolgeauftrag?.Rows.Count > 0 Then
            dtMangelMitFolgeauftrag.Columns.Add("FolgeAuftragNummer")
            dtMangelMitFolgeauftrag.Columns.Add("FolgeAuftragStatus")

            For Each dr As DataRow In dtMangelMitFolgeauftrag.Rows
                ' Only defects with non-empty keywords are looked up. The other rows keep DBNull
                ' in the new columns.
                If dr.Item("Schlagwoerter").ToString <> "" Then
                    FMAuftragsverwaltung.GetFolgeauftragSFK(m_DataSource, dr)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Carries the text fields for an SFK measure. Either use the parameterless constructor and set
    ''' the properties, or pass all five values at once.
    ''' </summary>
    Public Class SFK_Massnahme_Params
        Public Sub New()

        End Sub

        Public Sub New(subject As String, auftraggeber As String, melder As String, standort As String, beschreibung As String)
            Me.Subject = subject
            Me.Auftraggeber = auftraggeber
            Me.Melder = melder
            Me.Standort = standort
            Me.Beschreibung = beschreibung
        End Sub

        Public Property Subject As String
        Public Property Auftraggeber As String
        Public Property Melder As String
        Public Property Standort As String
        Public Property Beschreibung As String

    End Class

    ''' <summary>
    ''' Holds derived order figures that are not stored with the order itself, currently only the
    ''' summed costs.
    ''' </summary>
    Public Class AdditionalAuftragData
        Public Sub New()

        End Sub

        Public Property SumKosten As Double

    End Class

    Public Delegate Sub ClosedEventHandler()
    ''' <summary>
    ''' DocPath is passed ByRef so a handler can return the document path to the code that raises
    ''' the event.
    ''' </summary>
    Public Delegate Sub GetATVDocPathEventHandler(ByRef DocPath As String)
    Public Delegate Sub SavingErrorEventHandler(ID As Integer)
    Public Delegate Sub SavingEventHandler(ID As Integer)
End Class
