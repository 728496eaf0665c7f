' Stand-in for the Excel application that ExcelExporter drives late-bound through
' CreateObject("Excel.Application"); keeps workbooks, sheets and cells in memory so a test
' can read back what was written. Formatting is taken and not kept.
Imports System.Runtime.InteropServices

Namespace Excel

	''' <summary>
	''' Workbooks, sheets and ranges nest as in Excel's object model. Each Range holds only its
	''' sheet and its corner coordinates, so a write through any Range lands in the owning
	''' Worksheet's Values dictionary, and each read is built from that dictionary. The newest
	''' Application stays reachable through Current.
	''' </summary>
	<ComVisible(True), ProgId("Excel.Application")>
	Public Class Application
		Private Shared _current As Application

		Public Sub New()
			Workbooks = New Workbooks()
			_current = Me
		End Sub

		' The most recently created application, as a program would reach a running instance.
		Public Shared ReadOnly Property Current As Application
			Get
				Return _current
			End Get
		End Property

		Public Property Visible As Boolean
		Public ReadOnly Property Workbooks As Workbooks
	End Class

	Public Class Workbooks
		Private ReadOnly _books As New List(Of Workbook)

		Public Function Add() As Workbook
			Dim book As New Workbook()
			_books.Add(book)
			Return book
		End Function

		Default Public ReadOnly Property Item(index As Integer) As Workbook
			Get
				Return _books(index - 1)
			End Get
		End Property
	End Class

	Public Class Workbook
		Private ReadOnly _sheets As New Sheets()

		Public Sub New()
			_sheets.Add()
		End Sub

		Public ReadOnly Property Worksheets As Sheets
			Get
				Return _sheets
			End Get
		End Property

		Public ReadOnly Property Worksheets(index As Object) As Worksheet
			Get
				' Only a numeric position works here; Excel also takes a sheet name.
				Return _sheets(index)
			End Get
		End Property
	End Class

	Public Class Sheets
		Private ReadOnly _sheets As New List(Of Worksheet)

		' Places the new sheet after After, or at the end.
		Public Function Add(Optional After As Object = Nothing) As Worksheet
			Dim sheet As New Worksheet() With {.Name = "Sheet" & (_sheets.Count + 1)}
			If After IsNot Nothing Then
				_sheets.Insert(_sheets.IndexOf(DirectCast(After, Worksheet)) + 1, sheet)
			Else
				' Excel puts a sheet added with neither Before nor After in front of the active
				' sheet.
				_sheets.Add(sheet)
			End If
			Return sheet
		End Function

		' A 1-based position.
		Default Public ReadOnly Property Item(index As Integer) As Worksheet
			Get
				Return _sheets(index - 1)
			End Get
		End Property
	End Class

	Public Class Worksheet
		Friend Const MaxRows As Integer = 1048576
		Friend Const MaxColumns As Integer = 16384

		' Cell values keyed by (row, column); empty cells have no entry.
		Public ReadOnly Values As New Dictionary(Of (Integer, Integer), Object)

		Public Property Name As String

		Public Sub [Select]()
		End Sub

		' An address such as "A1" or "A1:BZ10", or two cells (or ranges) spanning the range.
		Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
			Dim a As Range = If(TypeOf Cell1 Is Range, DirectCast(Cell1, Range), Parse(CStr(Cell1)))
			If Cell2 Is Nothing Then Return a
			Dim b As Range = If(TypeOf Cell2 Is Range, DirectCast(Cell2, Range), Parse(CStr(Cell2)))
			Return New Range(Me, Math.Min(a.Row1, b.Row1), Math.Min(a.Col1, b.Col1), Math.Max(a.Row2, b.Row2), Math.Max(a.Col2, b.Col2))
		End Function

		Public ReadOnly Property Cells As Range
			Get
				Return New Range(Me, 1, 1, MaxRows, MaxColumns)
			End Get
		End Property

		Public ReadOnly Property Cells(row As Integer, column As Integer) As Range
			Get
				Return New Range(Me, row, column, row, column)
			End Get
		End Property

		Private Function Parse(address As String) As Range
			Dim parts = address.Replace("$", "").ToUpperInvariant().Split(":"c)
			Dim first = ParseCell(parts(0))
			Dim last = If(parts.Length > 1, ParseCell(parts(1)), first)
			Return New Range(Me, first.Row, first.Col, last.Row, last.Col)
		End Function

		Private Shared Function ParseCell(cell As String) As (Row As Integer, Col As Integer)
			Dim col As Integer = 0
			Dim i As Integer = 0
			While i < cell.Length AndAlso Char.IsLetter(cell(i))
				col = col * 26 + (AscW(cell(i)) - AscW("A"c) + 1)
				i += 1
			End While
			If i = 0 OrElse i = cell.Length Then Throw New ArgumentException("Invalid cell address: " & cell)
			Return (Integer.Parse(cell.Substring(i)), col)
		End Function
	End Class

	Public Class Range
		Private ReadOnly Sheet As Worksheet
		Friend ReadOnly Row1 As Integer, Col1 As Integer, Row2 As Integer, Col2 As Integer

		Public Sub New(sheet As Worksheet, row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer)
			Me.Sheet = sheet
			Me.Row1 = row1 : Me.Col1 = col1 : Me.Row2 = row2 : Me.Col2 = col2
		End Sub

		' One cell: its value. Several cells: a 1-based rows x columns array of their values.
		Public Property Value As Object
			Get
				If Row1 = Row2 AndAlso Col1 = Col2 Then Return GetCell(Row1, Col1)
				Dim rows = Row2 - Row1 + 1, cols = Col2 - Col1 + 1
				Dim arr = Array.CreateInstance(GetType(Object), {rows, cols}, {1, 1})
				For r = 1 To rows
					For c = 1 To cols
						arr.SetValue(GetCell(Row1 + r - 1, Col1 + c - 1), r, c)
					Next
				Next
				Return arr
			End Get
			Set(value As Object)
				Dim arr = TryCast(value, Array)
				If arr IsNot Nothing AndAlso arr.Rank = 2 Then
					' Cells beyond the array's size keep their old values here, whereas Excel
					' fills them with #N/A.
					Dim rows = Math.Min(Row2 - Row1 + 1, arr.GetLength(0))
					Dim cols = Math.Min(Col2 - Col1 + 1, arr.GetLength(1))
					For r = 0 To rows - 1
						For c = 0 To cols - 1
							SetCell(Row1 + r, Col1 + c, arr.GetValue(arr.GetLowerBound(0) + r, arr.GetLowerBound(1) + c))
						Next
					Next
				Else
					For r = Row1 To Row2
						For c = Col1 To Col2
							SetCell(r, c, value)
						Next
					Next
				End If
			End Set
		End Property

		' Writes the cell at (row, column) counted from this range's top-left corner, 1-based.
		Default Public WriteOnly Property Item(row As Integer, column As Integer) As Object
			Set(value As Object)
				SetCell(Row1 + row - 1, Col1 + column - 1, value)
			End Set
		End Property

		Private Function GetCell(row As Integer, column As Integer) As Object
			Dim v As Object = Nothing
			Sheet.Values.TryGetValue((row, column), v)
			Return v
		End Function

		Private Sub SetCell(row As Integer, column As Integer, v As Object)
			If v Is Nothing OrElse TypeOf v Is DBNull Then
				Sheet.Values.Remove((row, column))
			Else
				' The value is kept as given, while Excel turns a numeric or date string into a
				' number.
				Sheet.Values((row, column)) = v
			End If
		End Sub

		Public WriteOnly Property NumberFormat As Object
			Set(value As Object)
			End Set
		End Property

		Public WriteOnly Property HorizontalAlignment As Object
			Set(value As Object)
			End Set
		End Property

		Public WriteOnly Property WrapText As Object
			Set(value As Object)
			End Set
		End Property

		Public ReadOnly Property Font As New Font

		Public ReadOnly Property Interior As New Interior

		Public ReadOnly Property EntireColumn As Range
			Get
				Return New Range(Sheet, 1, Col1, Worksheet.MaxRows, Col2)
			End Get
		End Property

		Public ReadOnly Property EntireRow As Range
			Get
				Return New Range(Sheet, Row1, 1, Row2, Worksheet.MaxColumns)
			End Get
		End Property

		Public Sub AutoFilter()
		End Sub

		Public Sub AutoFit()
		End Sub
	End Class

	Public Class Font
		Public WriteOnly Property Bold As Object
			Set(value As Object)
			End Set
		End Property
	End Class

	Public Class Interior
		Public WriteOnly Property Pattern As Object
			Set(value As Object)
			End Set
		End Property

		Public WriteOnly Property PatternColorIndex As Object
			Set(value As Object)
			End Set
		End Property
	End Class

End Namespace
