Imports Auftrag.Core
Imports ISH.XMLStructure

''' <summary>
''' Each test registers one rule and reads failures back as column errors on the order row.
''' </summary>
Public Class CustomValidationRulesTests

    Private Const SumMessage As String = "Die Summe der Positionskosten muss größer 0 sein."

    ''' <summary>
    ''' The order row holds 12611 as okategorie, the only 12611 in it, and an empty Dienststelle.
    ''' </summary>
    Private Shared Function NewAuftrag() As DataRow
        Dim dt As New DataTable
        dt.Columns.Add("StatusNum", GetType(Integer))
        dt.Columns.Add("okategorie")
        dt.Columns.Add("Dienststelle")
        Return dt.Rows.Add(10, "12611", DBNull.Value)
    End Function

    Private Shared Function NewPositions(ParamArray kosten As Object()) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Kosten")
        For Each k In kosten
            dt.Rows.Add(k)
        Next
        ' AcceptChanges makes the rows Unchanged, so Delete marks them Deleted rather than
        ' removing them.
        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>
    ''' A data source with exactly one rule; param is that rule's parameter.
    ''' </summary>
    Private Shared Function DataSourceWith(validator As CustomValidationRules.Validator, param As String) As ISHDataSource
        Dim ds As New ISHDataSource
        ds.ValidationRules.Add(validator, param)
        Return ds
    End Function

    <Fact>
    Public Sub PosSumGreaterThanZeroPassesAPositiveSumAndFlagsStatusOtherwise()
        Dim ds = DataSourceWith(CustomValidationRules.Validator.PosSumGreaterThanZero, "")
        Dim auftrag = NewAuftrag()

        ' 12 plus a DBNull and the text "x" gives a sum of 12, which passes without error.
        AuftragValidation.ValidateCustomRules(ds, 1, auftrag, NewPositions("12", DBNull.Value, "x"))
        Assert.False(auftrag.HasErrors)

        ' "0" plus DBNull sums to 0, so the message lands on StatusNum.
        AuftragValidation.ValidateCustomRules(ds, 1, auftrag, NewPositions("0", DBNull.Value))
        Assert.Equal(SumMessage, auftrag.GetColumnError("StatusNum"))

        ' ClearErrors ensures the next message comes from this call and not the previous one.
        auftrag.ClearErrors()
        AuftragValidation.ValidateCustomRules(ds, 1, auftrag, NewPositions())
        Assert.Equal(SumMessage, auftrag.GetColumnError("StatusNum"))
    End Sub

    <Fact>
    Public Sub DeletedPositionsDoNotCount()
        Dim ds = DataSourceWith(CustomValidationRules.Validator.PosSumGreaterThanZero, "")
        Dim auftrag = NewAuftrag()
        Dim positions = NewPositions("0", "50")
        ' Deleting the 50 leaves a sum of 0; after the 0 is deleted too, no rows count and the sum
        ' is still 0.
        positions.Rows(1).Delete()

        AuftragValidation.ValidateCustomRules(ds, 1, auftrag, positions)
        Assert.Equal(SumMessage, auftrag.GetColumnError("StatusNum"))

        auftrag.ClearErrors()
        positions.Rows(0).Delete()
        AuftragValidation.ValidateCustomRules(ds, 1, auftrag, positions)
        Assert.Equal(SumMessage, auftrag.GetColumnError("StatusNum"))
    End Sub

    <Fact>
    Public Sub KostentraegerIsRequiredOnlyForTheConfiguredZustaendigkeit()
        Dim auftrag = NewAuftrag()

        ' The parameter 12612 does not match, so the empty Dienststelle is no error.
        AuftragValidation.ValidateCustomRules(DataSourceWith(CustomValidationRules.Validator.KostentraegerDependsOnZustaendigkeit, "12612"), 1, auftrag, NewPositions())
        Assert.False(auftrag.HasErrors)

        Dim ds = DataSourceWith(CustomValidationRules.Validator.KostentraegerDependsOnZustaendigkeit, "12611")
        AuftragValidation.ValidateCustomRules(ds, 1, auftrag, NewPositions())
        Assert.Equal("Das Feld Kostenträger muss ausgefüllt sein, falls als Zuständigkeit 12611 eingetragen ist.", auftrag.GetColumnError("Dienststelle"))

        auftrag.ClearErrors()
        ' With a Kostenträger filled in, the matching rule passes.
        auftrag("Dienststelle") = "4711"
        AuftragValidation.ValidateCustomRules(ds, 1, auftrag, NewPositions())
        Assert.False(auftrag.HasErrors)
    End Sub

End Class
