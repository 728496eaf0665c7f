Imports Auftrag.Core
Imports ISH.XMLStructure

Public Class ExcelExporterTests

    ''' <summary>
    ''' Row i gets ID i, title "Auftrag i" and Beginndatum 1 January 2024 plus i days, except row 2,
    ''' which has none.
    ''' </summary>
    Private Shared Function Export(rows As Integer, Optional ds As ISHDataSource = Nothing, Optional showHistorie As Boolean = False) As Excel.Workbook
        Dim data As New DataTable
        data.Columns.Add("ID", GetType(Integer))
        data.Columns.Add("Kurztitel")
        data.Columns.Add("Beginndatum", GetType(Date))
        For i = 1 To rows
            data.Rows.Add(i, "Auftrag " & i, If(i = 2, DBNull.Value, CObj(#1/1/2024#.AddDays(i))))
        Next
        Dim columns As New Dictionary(Of String, String) From {{"Kurztitel", "Titel"}, {"Beginndatum", "Beginn"}}

        ExcelExporter.ExportToExcel(data, columns, If(ds, New ISHDataSource), showHistorie)
        Return Excel.Application.Current.Workbooks(1)
    End Function

    <Fact>
    Public Sub ExportWritesHeaderAndRowsInOrderAcrossBlocks()
        ' 3005 rows, so the checks span data rows 2999 to 3001 and the last one.
        Dim sheet = Export(3005).Worksheets(1)

        Assert.Equal("Auftraege", sheet.Name)
        Assert.Equal("Titel", sheet.Cells(1, 1).Value)
        Assert.Equal("Beginn", sheet.Cells(1, 2).Value)
        Assert.Equal("Auftrag 1", sheet.Cells(2, 1).Value)
        ' Data row i is sheet row i + 1; row 1 is dated 2 January, written as dd.MM.yyyy.
        Assert.Equal("02.01.2024", sheet.Cells(2, 2).Value)
        Assert.Null(sheet.Cells(3, 2).Value)
        Assert.Equal("Auftrag 2999", sheet.Cells(3000, 1).Value)
        Assert.Equal("Auftrag 3000", sheet.Cells(3001, 1).Value)
        Assert.Equal("Auftrag 3005", sheet.Cells(3006, 1).Value)
        ' 1 January 2024 plus 3005 days: 2922 days reach 1 January 2032, and 83 more give 24 March
        ' in that leap year.
        Assert.Equal("24.03.2032", sheet.Cells(3006, 2).Value)
        Assert.Null(sheet.Cells(3007, 1).Value)
        ' Column 3 stays empty, so the unmapped ID is not written.
        Assert.Null(sheet.Cells(2, 3).Value)
    End Sub

    <Fact>
    Public Sub HistorySheetListsStatusChangesOfTheExportedOrders()
        Dim history As New DataTable
        For Each c In {"PrimaryKeyValue", "Auftragsnummer", "CRDAT", "StautsOld", "StatusNew", "UpdateDate", "UserName", "TicketID", "TicketCRDAT", "Type"}
            history.Columns.Add(c)
        Next
        history.Rows.Add("1", "2024000001", "", "Offen", "Erledigt", "", "Anna", "", "", "U")
        Dim ds As New ISHDataSource With {.QueryResult = history}

        Dim book = Export(2, ds, True)

        ' One parameter per exported ID, named @id0, @id1 and so on, in the order of the rows.
        Assert.Contains("PrimaryKeyValue in (@id0,@id1)", ds.LastSql)
        Assert.Equal({"@id0", "@id1"}, ds.LastParameters.Select(Function(p) p.ParameterName))
        Assert.Equal({"1", "2"}, ds.LastParameters.Select(Function(p) CStr(p.Value)))
        Dim sheet = book.Worksheets(2)
        Assert.Equal("Historie", sheet.Name)
        Assert.Equal("AuftragsID", sheet.Cells(1, 1).Value)
        ' Headers are renamed (AuftragsID, Typ), but the column order is the history table's:
        ' column 5 holds StatusNew.
        Assert.Equal("Typ", sheet.Cells(1, 10).Value)
        Assert.Equal("Erledigt", sheet.Cells(2, 5).Value)
        ' The single history row leaves sheet row 3 empty.
        Assert.Null(sheet.Cells(3, 1).Value)
    End Sub

End Class
