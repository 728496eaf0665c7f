''' <summary>
''' Registers row-level checks for an order row and its position table. Callers look up a check in
''' Validators by its Validator value and call it with the data source, the order row, the positions
''' and a text parameter. A check reports failure by setting a column error on the order row, not by
''' returning a value. Neither check reads the data source.
''' </summary>
Public Module CustomValidationRules

    Public Enum Validator
        PosSumGreaterThanZero = 1
        KostentraegerDependsOnZustaendigkeit = 2
    End Enum

    Public Property Validators As New Dictionary(Of Validator, Action(Of ISH.XMLStructure.ISHDataSource, DataRow, DataTable, String)) From {{Validator.PosSumGreaterThanZero, AddressOf PosSumGreaterThanZero}, {Validator.KostentraegerDependsOnZustaendigkeit, AddressOf KostentraegerDependsOnZustaendigkeit}}

    Private Sub PosSumGreaterThanZero(ds As ISH.XMLStructure.ISHDataSource, auftrag As DataRow, positions As DataTable, param As String)

        Dim bigEnough = positions.AsEnumerable.Sum(Function(row As DataRow)
                                                       Dim kosten As Double = 0
                                                       ' Costs that are empty or cannot be parsed count as
                                                       ' 0. For example, "abc" and "5" sum to 5 and pass,
                                                       ' while an empty table sums to 0 and fails.
                                                       Double.TryParse(row.Item("kosten").ToString, kosten)
                                                       Return kosten
                                                   End Function) > 0
        If Not bigEnough Then
            auftrag.SetColumnError("StatusNum", "Die Summe der Positionskosten muss größer 0 sein.")
        End If

    End Sub

    Private Sub KostentraegerDependsOnZustaendigkeit(ds As ISH.XMLStructure.ISHDataSource, auftrag As DataRow, positions As DataTable, param As String)

        ' This is a text comparison, so param must match okategorie's string form exactly, e.g.
        ' "12611".
        If auftrag.Item("okategorie").ToString = param.ToString AndAlso Not ISH.BLL.FMCommon.IsSomething(auftrag.Item("Dienststelle")) Then
            auftrag.SetColumnError("Dienststelle", String.Format("Das Feld Kostenträger muss ausgefüllt sein, falls als Zuständigkeit {0} eingetragen ist.", param))
        End If

    End Sub

End Module
