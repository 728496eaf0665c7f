Imports Auftrag.Core
Imports ISH.BLL

''' <summary>
''' Tests reading back AuftragValidation's messages as column errors on an order row or row errors
''' on positions; GetColumnError gives "" when there is none.
''' </summary>
Public Class AuftragValidationTests

    ''' <summary>
    ''' The row is already in its table; both Date columns stay DBNull until a test sets them.
    ''' </summary>
    Private Shared Function NewAuftrag() As DataRow
        Dim dt As New DataTable
        dt.Columns.Add("Kurztitel")
        dt.Columns.Add("Kategorie")
        dt.Columns.Add("Standort")
        dt.Columns.Add("Beginndatum", GetType(Date))
        dt.Columns.Add("Endedatum", GetType(Date))
        Dim row = dt.NewRow
        dt.Rows.Add(row)
        Return row
    End Function

    ''' <summary>
    ''' No rows; each test adds its own, in the column order Kurztitel, Auftragsnummer, Wert.
    ''' </summary>
    Private Shared Function NewPositions() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Kurztitel")
        dt.Columns.Add("Auftragsnummer")
        dt.Columns.Add("Wert")
        Return dt
    End Function

    <Fact>
    Public Sub WithoutConfiguredColumnsTitleStartAndCategoryAreRequired()
        Dim auftrag = NewAuftrag()
        ' A title of blanks counts as empty; Standort is not required unless configured.
        auftrag("Kurztitel") = "   "
        auftrag("Standort") = ""

        AuftragValidation.ValidateAuftrag(auftrag, Nothing)

        Assert.Equal("Das Feld ""Kurztitel"" darf nicht leer sein!", auftrag.GetColumnError("Kurztitel"))
        Assert.Equal("Das Feld ""Beginndatum"" darf nicht leer sein!", auftrag.GetColumnError("Beginndatum"))
        Assert.Equal("Das Feld ""Kategorie"" darf nicht leer sein!", auftrag.GetColumnError("Kategorie"))
        Assert.Equal("", auftrag.GetColumnError("Standort"))

        auftrag("Kurztitel") = "Heizung"
        ' An empty list acts like Nothing: Kategorie is still required, and the filled title loses
        ' its earlier error.
        AuftragValidation.ValidateAuftrag(auftrag, New List(Of FMAuftragsverwaltung.ValidateableColumn))

        Assert.Equal("", auftrag.GetColumnError("Kurztitel"))
        Assert.NotEqual("", auftrag.GetColumnError("Kategorie"))
    End Sub

    <Fact>
    Public Sub ConfiguredColumnsUseTheirOwnNullValues()
        Dim auftrag = NewAuftrag()
        auftrag("Standort") = "0"
        auftrag("Kategorie") = "7"
        ' The lists replace the defaults: "0" is a null value for Standort, "7" is none for
        ' Kategorie, and the unlisted Kurztitel gets no error.
        Dim columns As New List(Of FMAuftragsverwaltung.ValidateableColumn) From {
            New FMAuftragsverwaltung.ValidateableColumn With {.Name = "Standort", .NullValues = {"", "0"}.ToList},
            New FMAuftragsverwaltung.ValidateableColumn With {.Name = "Kategorie", .NullValues = {"0"}.ToList}}

        AuftragValidation.ValidateAuftrag(auftrag, New AuftragEditViewModel.AdditionalAuftragData, columns)

        Assert.Equal("Das Feld ""Standort"" darf nicht leer sein!", auftrag.GetColumnError("Standort"))
        Assert.Equal("", auftrag.GetColumnError("Kategorie"))
        Assert.Equal("", auftrag.GetColumnError("Kurztitel"))
    End Sub

    <Fact>
    Public Sub StartAfterEndIsAnErrorButALaterHourOnTheSameDayIsNot()
        Dim auftrag = NewAuftrag()
        ' Start 2 March 00:00 is 1 hour after end 1 March 23:00, so both get a message.
        auftrag("Beginndatum") = #3/2/2024#
        auftrag("Endedatum") = #3/1/2024 11:00:00 PM#

        AuftragValidation.ValidateAuftrag(auftrag, Nothing)

        Assert.Equal("Das Beginndatum darf nicht nach dem Endedatum sein!", auftrag.GetColumnError("Beginndatum"))
        Assert.Equal("Das Endedatum darf nicht vor dem Beginndatum sein!", auftrag.GetColumnError("Endedatum"))

        ' Start 23:30 is 30 minutes after end 23:00 but on the same day, so no message is
        ' expected.
        auftrag("Beginndatum") = #3/1/2024 11:30:00 PM#
        AuftragValidation.ValidateAuftrag(auftrag, Nothing)

        Assert.Equal("", auftrag.GetColumnError("Beginndatum"))
        Assert.Equal("", auftrag.GetColumnError("Endedatum"))
    End Sub

    <Fact>
    Public Sub OnlyPositionsBeingEditedGetMessagesWithoutTrailingLineBreak()
        Dim positions = NewPositions()
        ' stored is never edited, so its empty fields stay unflagged; edited lacks only its
        ' number; added is detached and passed as the row being added.
        Dim stored = positions.Rows.Add("", "")
        Dim edited = positions.Rows.Add("Pumpe", "")
        edited.BeginEdit()
        Dim added = positions.NewRow
        added("Auftragsnummer") = "3"

        AuftragValidation.ValidatePositions(positions, added, Nothing)

        Assert.False(stored.HasErrors)
        ' The messages use the labels "Titel" and "Pos." for Kurztitel and Auftragsnummer.
        Assert.Equal("Das Feld ""Pos."" darf nicht leer sein!", edited.RowError)
        Assert.Equal("Das Feld ""Titel"" darf nicht leer sein!", added.RowError)

        edited("Kurztitel") = ""
        AuftragValidation.ValidatePosition(edited, Nothing)

        ' Both messages, title first, are joined by vbCrLf with nothing after the last.
        Assert.Equal("Das Feld ""Titel"" darf nicht leer sein!" & vbCrLf & "Das Feld ""Pos."" darf nicht leer sein!", edited.RowError)
    End Sub

    <Fact>
    Public Sub ConfiguredPositionColumnsReplaceTheDefaults()
        Dim positions = NewPositions()
        Dim edited = positions.Rows.Add("", "1")
        edited.BeginEdit()

        ' Configuring only Wert drops the defaults: the empty Kurztitel passes and the message
        ' names the column.
        AuftragValidation.ValidatePosition(edited, New List(Of String) From {"Wert"})

        Assert.Equal("Das Feld ""Wert"" darf nicht leer sein!", edited.RowError)
    End Sub

    <Fact>
    Public Sub PosCheckIsNumFlagsTextButSkipsDetachedRows()
        Dim positions = NewPositions()
        Dim stored = positions.Rows.Add("Pumpe", "1", "zwei")
        Dim numeric = positions.Rows.Add("Pumpe", "2", "25")
        Dim detached = positions.NewRow
        detached("Wert") = "zwei"

        ' The third argument is the name in the message.
        AuftragValidation.PosCheckIsNum(stored, "Wert", "Menge")
        AuftragValidation.PosCheckIsNum(numeric, "Wert")
        AuftragValidation.PosCheckIsNum(detached, "Wert")

        ' This message ends with vbCrLf; "25" passes, and the detached row is skipped although
        ' "zwei" is not a number.
        Assert.Equal("Das Feld ""Menge"" muss eine Zahl sein!" & vbCrLf, stored.RowError)
        Assert.False(numeric.HasErrors)
        Assert.False(detached.HasErrors)
    End Sub

End Class
