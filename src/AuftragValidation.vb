' Checks order rows and their position rows, recording failures as column or row errors on the
' DataRows themselves, and supplies WPF validation rules for grid editing. ValidateAuftrag runs
' non-empty checks on the order through CheckNotEmpty, then compares the begin and end dates.
' ValidatePositions and ValidatePosition rebuild each position's RowError from PosCheckNotEmpty
' messages, one per line. ValidateCustomRules passes the order and a copy of its non-deleted
' positions to externally configured validators. The ValidationRule classes check either single
' cell values or whole rows.
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class AuftragValidation


    Public Shared Sub ValidateAuftrag(ByRef Auftrag As DataRow, ByVal validateColumns As IEnumerable(Of ISH.BLL.FMAuftragsverwaltung.ValidateableColumn))
        ValidateAuftrag(Auftrag, New AuftragEditViewModel.AdditionalAuftragData, validateColumns)
    End Sub

    ''' <summary>
    ''' When no columns are given (Nothing or empty), Kurztitel, Beginndatum and Kategorie are
    ''' checked, and only an empty trimmed value counts as missing; otherwise the given columns are
    ''' checked with their own NullValues. The date check runs last, so when both dates are Date
    ''' values, the errors it sets or clears on Beginndatum and Endedatum replace any left by the
    ''' empty checks.
    ''' </summary>
    Public Shared Sub ValidateAuftrag(ByRef Auftrag As DataRow, ByVal additionalData As AuftragEditViewModel.AdditionalAuftragData, ByVal validateColumns As IEnumerable(Of ISH.BLL.FMAuftragsverwaltung.ValidateableColumn))
        If Auftrag IsNot Nothing Then
            If validateColumns Is Nothing OrElse validateColumns.Count() = 0 Then

                For Each vc As ISH.BLL.FMAuftragsverwaltung.ValidateableColumn In (New String() {"Kurztitel", "Beginndatum", "Kategorie"}).
                Select(Function(colname)
                           Dim column As New ISH.BLL.FMAuftragsverwaltung.ValidateableColumn
                           column.Name = colname
                           column.NullValues = {""}.ToList
                           Return column
                       End Function)
                    ' Prüfung 1-KOmma 1 nicht leer
                    CheckNotEmpty(Auftrag, vc)
                Next

            Else
                For Each vc As ISH.BLL.FMAuftragsverwaltung.ValidateableColumn In validateColumns
                    CheckNotEmpty(Auftrag, vc)
                Next
            End If

            ' Prüfung 2-Beginndatum nicht nach Endedatum 
            If TypeOf (Auftrag.Item("Beginndatum")) Is Date AndAlso TypeOf (Auftrag.Item("Endedatum")) Is Date Then
                ' Comparing yyyyMMdd strings compares calendar days only, and their string order
                ' follows date order for four-digit years, so the same day with different times
                ' passes.
                If CDate(Auftrag.Item("Beginndatum")).ToString("yyyyMMdd") > CDate(Auftrag.Item("Endedatum")).ToString("yyyyMMdd") Then
                    Auftrag.SetColumnError("Beginndatum", "Das Beginndatum darf nicht nach dem Endedatum sein!")
                    Auftrag.SetColumnError("Endedatum", "Das Endedatum darf nicht vor dem Beginndatum sein!")
                Else
                    Auftrag.SetColumnError("Beginndatum", Nothing)
                    Auftrag.SetColumnError("Endedatum", Nothing)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Clears the old error first, so a corrected value loses its message on the next run. DBNull
    ''' turns into an empty string and the value is trimmed, so with the default NullValues a null,
    ''' blank or whitespace-only field fails. No caller passes DisplayName, so messages name the
    ''' column itself.
    ''' </summary>
    Private Shared Sub CheckNotEmpty(ByVal Auftrag As DataRow, ByVal Column As ISH.BLL.FMAuftragsverwaltung.ValidateableColumn, Optional ByVal DisplayName As String = "")
        Auftrag.SetColumnError(Column.Name, Nothing)
        If DisplayName = "" Then
            DisplayName = Column.Name
        End If
        Dim value As String = Auftrag.Item(Column.Name).ToString.Trim
        If Column.NullValues.Any(Function(nullValue) nullValue = value) Then
            Auftrag.SetColumnError(Column.Name, String.Format("Das Feld ""{0}"" darf nicht leer sein!", DisplayName))
        End If
    End Sub

    ''' <summary>
    ''' Each configured key is cast to a CustomValidationRules.Validator to pick the validator, and
    ''' the configured value becomes its parameter. Validators run in rule order on a new table
    ''' built from the positions, so row errors they set there do not reach the original table.
    ''' </summary>
    Public Shared Sub ValidateCustomRules(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer, auftrag As DataRow, positions As DataTable)
        Dim rules = ISH.BLL.FMAuftragsverwaltung.GetConfiguredValidationRules(ds, bereich)

        Dim rulesToCall = rules.Select(Function(configured) New With {.Validator = CustomValidationRules.Validators(CType(configured.Key, CustomValidationRules.Validator)), .Param = configured.Value})

        ' Only rows marked Deleted are dropped; added, modified and unchanged rows stay.
        Dim cleanArray = From row In positions Where row.RowState <> DataRowState.Deleted
        Dim pos As DataTable
        ' CopyToDataTable throws on an empty sequence, so with no remaining rows an empty copy of
        ' the table is passed instead.
        If cleanArray.Any Then
            pos = cleanArray.CopyToDataTable()
        Else
            pos = positions.Clone()
        End If

        For Each rule In rulesToCall
            rule.Validator.Invoke(ds, auftrag, pos, rule.Param)
        Next

    End Sub

    ''' <summary>
    ''' recentAddedRow is checked on its own and may be Nothing, which ValidatePosition ignores. A
    ''' row checked twice gets no duplicate messages, because each check clears its errors first.
    ''' </summary>
    Public Shared Sub ValidatePositions(ByRef Positions As DataTable, recentAddedRow As DataRow, validateColumns As List(Of String))
        For Each p As DataRow In Positions.Rows
            ValidatePosition(p, validateColumns)
        Next
        ValidatePosition(recentAddedRow, validateColumns)
    End Sub

    ''' <summary>
    ''' Each failed check appends a message plus CRLF to RowError, and the trim then drops the last
    ''' break. A row missing both title and number therefore ends with the Titel message, one CRLF,
    ''' then the Pos. message. Columns passed in by the caller are reported under their raw names.
    ''' </summary>
    Public Shared Sub ValidatePosition(ByRef Position As DataRow, validateColumns As List(Of String))
        If Position IsNot Nothing Then
            If Position.HasErrors Then
                Position.ClearErrors()
            End If

            If validateColumns Is Nothing OrElse validateColumns.Count = 0 Then
                ' Prüfung 1-KOmma 1 nicht leer
                PosCheckNotEmpty(Position, "Kurztitel", "Titel")
                PosCheckNotEmpty(Position, "Auftragsnummer", "Pos.")
            Else
                For Each c As String In validateColumns

                    PosCheckNotEmpty(Position, c)
                Next
            End If

            If Position.RowError <> String.Empty Then
                Position.RowError = Position.RowError.TrimEnd(vbCrLf.ToCharArray)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Only rows in an edit, which have a Proposed version, are checked; other rows and Deleted
    ''' rows add nothing. Unlike CheckNotEmpty, the value is not trimmed, so whitespace counts as
    ''' filled.
    ''' </summary>
    Public Shared Sub PosCheckNotEmpty(ByVal Position As DataRow, ByVal Column As String, Optional ByVal DisplayName As String = "")
        If DisplayName = "" Then
            DisplayName = Column
        End If
        If (Position.RowState <> DataRowState.Deleted) Then
            ' es gibt Spalten / Tabellen wo ein Wert vorhanden sein muss
            If Position.HasVersion(DataRowVersion.Proposed) Then
                If IsDBNull(Position.Item(Column)) OrElse Position.Item(Column).ToString = String.Empty Then
                    Position.RowError += String.Format("Das Feld ""{0}"" darf nicht leer sein!", DisplayName) + vbCrLf
                End If
            End If
        End If

    End Sub

    Public Shared Sub PosCheckIsNum(ByVal Position As DataRow, ByVal Column As String, Optional ByVal DisplayName As String = "")
        If DisplayName = "" Then
            DisplayName = Column
        End If
        If (Position.RowState <> DataRowState.Detached AndAlso Position.RowState <> DataRowState.Deleted) Then
            ' Wert muss enthalten sein
            If IsDBNull(Position.Item(Column)) OrElse Not IsNumeric(Position.Item(Column)) Then
                Position.RowError += String.Format("Das Feld ""{0}"" muss eine Zahl sein!", DisplayName) + vbCrLf
            End If
        End If

    End Sub

End Class

Public Class PosValidationRule
    Inherits System.Windows.Controls.ValidationRule

    ''' <summary>
    ''' Values other than a BindingGroup pass. Each DataRowView item is revalidated with the default
    ''' columns, and the first row left with errors fails the group with its RowError and stops the
    ''' loop. A row outside an edit passes, because PosCheckNotEmpty skips it.
    ''' </summary>
    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult
        If value IsNot Nothing AndAlso TypeOf (value) Is BindingGroup Then
            ' für alle Umgebundenen Items die Zeile Prüfen ob sie dem Validator entspricht...
            For Each item As Object In CType(value, BindingGroup).Items
                If item IsNot Nothing AndAlso TypeOf (item) Is DataRowView Then
                    Dim rowView As DataRowView = CType(item, DataRowView)
                    rowView.Row.ClearErrors()
                    AuftragValidation.ValidatePosition(rowView.Row, Nothing)
                    If rowView.Row.HasErrors Then
                        Return New System.Windows.Controls.ValidationResult(False, rowView.Row.RowError)
                    End If
                End If
            Next
        End If
        Return New System.Windows.Controls.ValidationResult(True, Nothing)
    End Function

End Class

Public Class PosNrValidationRule
    Inherits System.Windows.Controls.ValidationRule

    ''' <summary>
    ''' An empty value fails first; otherwise IsNumeric decides, without using cultureInfo.
    ''' </summary>
    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult

        If value.ToString <> String.Empty Then
            If Not IsNumeric(value.ToString) Then
                Return New System.Windows.Controls.ValidationResult(False, "Die Position muss eine Zahl sein.")
            End If
        Else
            Return New System.Windows.Controls.ValidationResult(False, "Die Postion darf nicht leer sein.")
        End If

        Return New System.Windows.Controls.ValidationResult(True, Nothing)
    End Function

End Class

Public Class PosTitelValidationRule
    Inherits System.Windows.Controls.ValidationRule

    ''' <summary>
    ''' Only an empty string fails; a single space passes.
    ''' </summary>
    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult

        If value.ToString = String.Empty Then
            Return New System.Windows.Controls.ValidationResult(False, "Der Titel darf nicht leer sein.")
        End If

        Return New System.Windows.Controls.ValidationResult(True, Nothing)
    End Function

End Class

Public Class PosTarifKostenValidationRule
    Inherits System.Windows.Controls.ValidationRule

    ''' <summary>
    ''' Ignores cultureInfo and parses with a comma as the decimal separator and a dot as the group
    ''' separator, so 1.234,50 passes as 1234.50. An empty string passes, and any value that is not
    ''' a String fails.
    ''' </summary>
    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult

        Dim nfi As NumberFormatInfo = New NumberFormatInfo()

        nfi.NumberDecimalSeparator = ","

        nfi.NumberGroupSeparator = "."

        Dim style As System.Globalization.NumberStyles = NumberStyles.Number
        Dim test As Decimal

        If (TypeOf (value) Is String) Then

            If (value = String.Empty OrElse Decimal.TryParse(value, style, nfi, test)) Then

                Return New System.Windows.Controls.ValidationResult(True, Nothing)

            End If
        End If

        Return New System.Windows.Controls.ValidationResult(False, "Eingabe ist kein gültiger Numerischer Wert.")

    End Function

End Class
