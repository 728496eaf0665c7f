Imports Auftrag.Core
Imports ISH.XMLStructure

''' <summary>
''' Tests run against an ISHDataSource whose QueryResult is the table the view model loads.
''' </summary>
Public Class DataHistoryTests

    ''' <summary>
    ''' Three changes with dates out of order; the Feldname values Wert and WERT differ only in
    ''' case.
    ''' </summary>
    Private Shared Function History() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Feldname")
        dt.Columns.Add("Alter Wert")
        dt.Columns.Add("Neuer Wert")
        dt.Columns.Add("UpdateDate", GetType(Date))
        dt.Rows.Add("Wert", "1234.5", "abc", #1/1/2024#)
        dt.Rows.Add("Kurztitel", "1234.5", "2", #3/1/2024#)
        dt.Rows.Add("WERT", "", "7", #2/1/2024#)
        Return dt
    End Function

    <Fact>
    Public Sub HistoryFormatsValuesAndShowsNewestFirst()
        Dim ds As New ISHDataSource With {.QueryResult = History()}

        Dim vm As New DataHistoryViewModel(ds, 42)

        Dim rows = vm.DataHistory.Cast(Of DataRowView).ToList
        ' Newest first: Kurztitel (1 March), WERT (1 February), Wert (1 January).
        Assert.Equal({"Kurztitel", "WERT", "Wert"}, rows.Select(Function(r) CStr(r("Feldname"))))
        ' Only Wert fields, in either case, are formatted N2 when numeric: 1234.5 and 7 are, while
        ' "abc", "" and the Kurztitel values are not.
        Assert.Equal("1234.5", rows(0)("Alter Wert"))
        Assert.Equal("2", rows(0)("Neuer Wert"))
        Assert.Equal("", rows(1)("Alter Wert"))
        Assert.Equal(Format(7.0, "N2"), rows(1)("Neuer Wert"))
        Assert.Equal(Format(1234.5, "N2"), rows(2)("Alter Wert"))
        Assert.Equal("abc", rows(2)("Neuer Wert"))
        ' Parameters are the order id and False for sub-orders.
        Assert.Equal({"42", "False"}, ds.LastParameters.Select(Function(p) CStr(p.Value)))
    End Sub

    <Fact>
    Public Sub SubElementsQueriesAgainWithSubOrders()
        Dim ds As New ISHDataSource With {.QueryResult = History()}
        Dim vm As New DataHistoryViewModel(ds, 42)
        ' A fresh result with one row fewer shows that setting SubElements queries again.
        ds.QueryResult = History()
        ds.QueryResult.Rows.RemoveAt(0)

        vm.SubElements = True

        Assert.Equal(2, vm.DataHistory.Count)
        Assert.Equal({"@Parent", "@subAuftraege"}, ds.LastParameters.Select(Function(p) p.ParameterName))
        Assert.Equal({"42", "True"}, ds.LastParameters.Select(Function(p) CStr(p.Value)))
    End Sub

End Class
