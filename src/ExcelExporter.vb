' Exports a DataTable to a new Excel workbook through late-bound COM automation, and can add a
' second sheet with status history for the exported rows. ExportToExcel writes a header row, then
' writes the data in blocks through 2D arrays taken from Range.Value, and collects ID values as it
' goes. ExportExcelHistorie takes that ID list, queries the history and writes it the same way.
' Excel stays hidden while the sheets are filled and becomes visible at the end. Errors in either
' method are reported through ShowError instead of being thrown.
Imports ISH.XMLStructure
Imports ISH.LogHandler
Imports System.Runtime.InteropServices

Public Class ExcelExporter
	''' <summary>
	''' Columns maps DataTable column names (keys) to header captions (values). Headers and cells
	''' follow the dictionary's order, and the fixed BZ bound caps the output at 78 columns.
	''' </summary>
	Public Shared Sub ExportToExcel(ByVal Data As DataTable, ByVal Columns As Dictionary(Of String, String), ByVal ds As ISHDataSource, Optional ByVal showHistorie As Boolean = False)
		Try
			Dim xlApp = CreateObject("Excel.Application")
			xlApp.Visible = False
			Dim xlBook = xlApp.Workbooks.Add
			Dim xlSheet = xlBook.Worksheets(1)
			xlSheet.Select()
			xlSheet.Name = "Auftraege"
			LogInfo(GetType(ExcelExporter), "Selecting Range")
			' Formats the whole target area as text before any values arrive, so written values
			' are stored as text instead of being reinterpreted by Excel.
			xlSheet.Range("A1:BZ" & (Data.Rows.Count + 1)).NumberFormat = "@"
			' Reading Range.Value yields a 1-based 2D array already sized to the range, which is
			' filled and then written back in a single call instead of cell by cell.
			Dim arr(,) As Object = xlSheet.Range("A1:BZ1").Value
			For i As Integer = 0 To Columns.Count - 1 Step 1
				arr(1, i + 1) = Columns.Values(i)
			Next
			xlSheet.Range("A1:BZ1").Value = arr
			Dim sheetRow As Integer = 2
			Dim blockStart As Integer = 2
			' Rows go to the sheet in blocks of up to 3000, and blockEnd is the last sheet row of
			' the current block. Row 1 is the header, so 7000 rows fill sheet rows 2–3000,
			' 3001–6000 and 6001–7001.
			Dim blockEnd As Integer = Math.Min(3000, Data.Rows.Count + 1)
			Dim cntDataRow As Integer = 1
			Dim ids As String = ""

			For Each dataRow As DataRow In Data.Rows
				If Data.Columns.Contains("ID") Then
					' Builds a quoted, comma-separated ID list for the history query; it stays
					' empty when Data has no ID column.
					ids += "'" & dataRow("ID").ToString & "',"
				End If
				If sheetRow = blockStart Then
					cntDataRow = 1
					' At each block start, an array sized to the block is loaded and cntDataRow
					' restarts at 1 to index into it.
					arr = xlSheet.Range("A" & blockStart & ":BZ" & blockEnd).Value
				End If
				For i As Integer = 0 To Columns.Count - 1 Step 1
					If Data.Columns(Columns.Keys(i)).DataType Is GetType(System.DateTime) Then
						Dim d As Date
						Try
							' Dates are written as dd.MM.yyyy text; values that do not parse, such
							' as DBNull, leave the cell's existing empty value.
							If Date.TryParse(dataRow(Columns.Keys(i)).ToString, d) Then
								arr(cntDataRow, i + 1) = d.ToString("dd.MM.yyyy")
							End If
						Catch ex As Exception
						End Try
					Else
						arr(cntDataRow, i + 1) = dataRow(Columns.Keys(i))
					End If
				Next
				' A block is written only when its last row is reached; because blockEnd never
				' exceeds Data.Rows.Count + 1, the final partial block is flushed too.
				If sheetRow = blockEnd Then
					xlSheet.Range("A" & blockStart & ":BZ" & blockEnd).Value = arr
					blockStart = blockEnd + 1
					blockEnd = Math.Min(blockEnd + 3000, Data.Rows.Count + 1)
				End If
				sheetRow += 1
				cntDataRow += 1
			Next
			' Drops the trailing comma, e.g. "'4','7'," becomes "'4','7'".
			ids = ids.TrimEnd(","c)
			Dim headerRange As Object = xlSheet.Range(xlSheet.Cells(1, 1), xlSheet.Cells(1, Columns.Count))
			With headerRange
				.Font.Bold = True
				.HorizontalAlignment = -4108
				.AutoFilter()
				.Interior.Pattern = 1
				.Interior.PatternColorIndex = -4105
			End With
			xlSheet.Cells.WrapText = False
			xlSheet.Cells.EntireColumn.AutoFit()
			xlSheet.Cells.EntireRow.AutoFit()

			If showHistorie Then
				ExportExcelHistorie(ds, ids, xlApp, xlBook)
			End If
			' Reselects the data sheet, since adding the history sheet selected that one.
			xlSheet.Select()
			xlApp.Visible = True
		Catch ex As Exception
			ShowError(GetType(ExcelExporter), "Fehler beim Exportieren in Excel!", ex)
		End Try
	End Sub

	Public Shared Sub ExportExcelHistorie(ByVal ds As ISHDataSource, ByVal ids As String, ByVal xlApp As Object, ByVal xlBook As Object)
		Try
			Dim historieSheet = xlBook.Worksheets.Add(After:=xlBook.Worksheets(1))
			historieSheet.Select()
			historieSheet.Name = "Historie"

			Dim cols As Dictionary(Of String, String) = New Dictionary(Of String, String)
			' Keys must match the column names returned by GetATVStautsHistory, or the row lookup
			' below throws into the outer handler.
			cols.Add("PrimaryKeyValue", "AuftragsID")
			cols.Add("Auftragsnummer", "Auftragsnummer")
			cols.Add("CRDAT", "Erstellt am")
			cols.Add("StautsOld", "Status Alt")
			cols.Add("StatusNew", "Status Neu")
			cols.Add("UpdateDate", "Geändert am")
			cols.Add("UserName", "Geändert von")
			cols.Add("TicketID", "TicketID")
			cols.Add("TicketCRDAT", "Ticket am")
			cols.Add("Type", "Typ")

			Dim range = historieSheet.Range("A1:BZ1")
			For i As Integer = 0 To cols.Count - 1
				range(1, i + 1) = cols.Values(i)
			Next

			Dim arr2(,) As Object
			Dim historieTable As DataTable = DBLayerHistory.GetATVStautsHistory(ds, ids)
			' With no history table, only the header row is written.
			If Not historieTable Is Nothing Then
				Dim cntDataRow = 1
				Dim cntDataRowStart = 2
				' The range extends ten rows past the data; e.g. 5 history rows give A2:BZ15, a
				' 14-row array whose unfilled rows keep their empty values.
				Dim cntDataRowEnd = historieTable.Rows.Count + 10

				historieSheet.Range("A1:BZ" & cntDataRowEnd).NumberFormat = "@"
				range = historieSheet.Range("A" & cntDataRowStart & ":BZ" & cntDataRowEnd)

				arr2 = range.Value
				For Each dataRow As DataRow In historieTable.Rows
					For i As Integer = 0 To cols.Count - 1
						arr2(cntDataRow, i + 1) = dataRow(cols.Keys(i))
					Next
					cntDataRow = cntDataRow + 1
				Next
				range.Value = arr2
			End If

			Dim headerRange As Object = historieSheet.Range(historieSheet.Cells(1, 1), historieSheet.Cells(1, cols.Count))
			With headerRange
				.Font.Bold = True
				.HorizontalAlignment = -4108
				.AutoFilter()
				.Interior.Pattern = 1
				.Interior.PatternColorIndex = -4105
			End With
			historieSheet.Cells.WrapText = False
			historieSheet.Cells.EntireColumn.AutoFit()
			historieSheet.Cells.EntireRow.AutoFit()
			xlApp.Visible = True

		Catch ex As Exception
			ShowError(GetType(ExcelExporter), "Fehler beim Exportieren in Excel!", ex)
		End Try

	End Sub
End Class
