' Loads the change history of an order (and optionally its sub-orders) and shows it as a
' newest-first DataView. DataHistoryViewModel calls DBLayerHistory.QueryATVDataHistory when it is
' built and again each time SubElements is set. It reformats numeric "wert" values before wrapping
' the table, and raises PropertyChanged so bound views reload. DBLayerHistory builds parameterized
' SQL over the change-tracking table, and also offers a separate status-history query for a
' comma-separated ID list.
Imports System.Data.SqlClient
Imports DOX.Framework.Core

Public Class DataHistoryViewModel
	Inherits ViewModelBase

	Private m_DataHistory As DataView
	Private m_AuftragID As Integer
	Private m_SubElements As Boolean

	Public ReadOnly Property DataHistory() As DataView
		Get
			Return m_DataHistory
		End Get
	End Property

	Public Property SubElements() As Boolean
		Get
			Return m_SubElements
		End Get
		Set(ByVal value As Boolean)
			m_SubElements = value
			Me.OnPropertyChanged("SubElements")
			Me.QueryDataHistory()
		End Set
	End Property

	''' <summary>
	''' Stores the data source and order ID, then queries right away, so DataHistory is filled
	''' before any binding reads it.
	''' </summary>
	Public Sub New(ds As ISH.XMLStructure.ISHDataSource, auftragID As Integer)
		m_ds = ds
		m_AuftragID = auftragID
		Me.m_SubElements = False

		QueryDataHistory()
	End Sub

	''' <summary>
	''' If the query returns Nothing, the previous view is kept, but DataHistory change is still
	''' announced.
	''' </summary>
	Public Sub QueryDataHistory()

		Dim dt As DataTable
		dt = Auftrag.Core.DBLayerHistory.QueryATVDataHistory(m_ds, CStr(m_AuftragID), Me.m_SubElements)
		If (Not dt Is Nothing) Then
			' Parsing uses "." as the decimal separator whatever the current culture.
			' AllowLeadingSign is not set, so "-3.5" does not parse and stays unchanged.
			Dim customnumberformatinfo As New System.Globalization.NumberFormatInfo()
			customnumberformatinfo.NumberDecimalSeparator = "."
			Dim fmt = System.Globalization.NumberStyles.AllowExponent Or System.Globalization.NumberStyles.AllowDecimalPoint
			For Each row In dt.Rows
				' Only rows whose field name is "wert", in any letter case, are reformatted.
				If row("feldname").ToString().ToLower() = "wert" Then
					' The cell is converted implicitly to String, which throws for DBNull. The
					' empty Catch leaves such cells as they were.
					Try
						Dim dbl As Double = 0
						If Double.TryParse(row("Neuer Wert"), fmt, customnumberformatinfo, dbl) Then
							' "1234.5" or "1.2345e3" becomes the culture's N2 text, e.g.
							' "1,234.50" under en-US.
							row("Neuer Wert") = Format(dbl, "N2")
						End If
					Catch ex As Exception
					End Try
					Try
						Dim dbl As Double = 0
						If Double.TryParse(row("Alter Wert"), fmt, customnumberformatinfo, dbl) Then
							row("Alter Wert") = Format(dbl, "N2")
						End If
					Catch ex As Exception
					End Try
				End If
			Next

			' An empty filter keeps all current rows, sorted by the raw UpdateDate rather than the
			' formatted Zeitpunkt text.
			m_DataHistory = New DataView(dt, String.Empty, "UpdateDate desc", DataViewRowState.CurrentRows)
		End If
		Me.OnPropertyChanged("DataHistory")

	End Sub

End Class


Public Class DBLayerHistory

	''' <summary>
	''' Returns changes to the order rows and their ATV_Aufwand rows in one table. Both halves of
	''' the union have the same columns, so the caller can format and sort them together.
	''' </summary>
	Public Shared Function QueryATVDataHistory(ByVal ds As ISH.XMLStructure.ISHDataSource, ID As String, Optional ByVal subAuftraege As Boolean = False) As DataTable
		Dim strSQL As String = ""

		strSQL += "declare @tabAufIds table (id nvarchar(100))" & vbNewLine
		strSQL += "declare @tabAufwandIds table (id nvarchar(100))" & vbNewLine
		strSQL += "" & vbNewLine
		strSQL += "insert into @tabAufIds" & vbNewLine
		' With @subAuftraege = 1, every child ID under @Parent is collected. Otherwise the CASE
		' reduces the test to ID = @Parent, so only the order itself is kept.
		strSQL += "select lower(ID) from [dbo].[Q_Auftrag_Childs] " & vbNewLine
		strSQL += "where GrandParentId=@Parent and ID = (case when @subAuftraege = 1 then ID else @Parent end)" & vbNewLine
		strSQL += "" & vbNewLine
		strSQL += "insert into @tabAufwandIds" & vbNewLine
		strSQL += "select id from ATV_Aufwand where AuftragID in (" & vbNewLine
		strSQL += "select ID from @tabAufIds" & vbNewLine
		strSQL += ")" & vbNewLine
		strSQL += "" & vbNewLine
		strSQL += "select " & vbNewLine
		' Uses the area-specific display name when one is assigned, otherwise the raw column name,
		' and strips square brackets in both cases.
		strSQL += "auf.Auftragsnummer, auf.IsPos,  REPLACE(REPLACE((case when aas.Displayname is null then c.FieldName else aas.Displayname end),'[',''),']','') as Feldname,c.OldValue as [Alter Wert],c.NewValue as [Neuer Wert]" & vbNewLine
		' Styles 104 and 108 give "dd.mm.yyyy hh:mi:ss". UpdateDate is also returned raw for
		' sorting.
		strSQL += ",convert(nvarchar,c.UpdateDate, 104) + ' ' + convert(nvarchar,c.UpdateDate,108) as Zeitpunkt,c.UserName as Benutzer, c.UpdateDate" & vbNewLine
		strSQL += "from T_FM_CHANGETRACKING c" & vbNewLine
		strSQL += "inner join ATV_Auftrag auf on convert(int,c.PrimaryKeyValue)=auf.id" & vbNewLine
		strSQL += "left join ATV_Columns as col on c.FieldName = col.ColumnName" & vbNewLine
		strSQL += "left join ATV_Bereich_Assign as aas on auf.Bereich = aas.BereichId and aas.TypeName = 'Column' and aas.AssignedKey = col.ID" & vbNewLine
		strSQL += "where c.PrimaryKeyValue in ( select id from @tabAufIds) " & vbNewLine
		strSQL += "and c.TableName = 'ATV_Auftrag' " & vbNewLine
		' The audit columns are excluded in both bracketed and plain spellings.
		strSQL += "and c.FieldName not in ('chdat','chuid','[chdat]','[chuid]')" & vbNewLine
		strSQL += "" & vbNewLine
		strSQL += "union all" & vbNewLine
		strSQL += "" & vbNewLine
		strSQL += "select " & vbNewLine
		' Expense rows show "parent number - order number". ISNULL drops the parent prefix when
		' there is no parent.
		strSQL += "isnull(aufpar.Auftragsnummer + ' - ','') + isnull(auf.Auftragsnummer,'') Auftragsnummer, auf.IsPos,  REPLACE(REPLACE((case when aas.Displayname is null then c.FieldName else aas.Displayname end),'[',''),']','') as Feldname,c.OldValue as [Alter Wert],c.NewValue as [Neuer Wert]" & vbNewLine
		strSQL += ",convert(nvarchar,c.UpdateDate, 104) + ' ' + convert(nvarchar,c.UpdateDate,108) as Zeitpunkt,c.UserName as Benutzer, c.UpdateDate" & vbNewLine
		strSQL += "from T_FM_CHANGETRACKING c" & vbNewLine
		strSQL += "inner join atv_aufwand aw on convert(int,c.PrimaryKeyValue)=aw.id" & vbNewLine
		strSQL += "inner join ATV_Auftrag auf on aw.AuftragID=auf.id" & vbNewLine
		strSQL += "left join ATV_Auftrag aufpar on auf.ParentID=aufpar.id" & vbNewLine
		strSQL += "left join ATV_Columns as col on c.FieldName = col.ColumnName" & vbNewLine
		strSQL += "left join ATV_Bereich_Assign as aas on auf.Bereich = aas.BereichId and aas.TypeName = 'Column' and aas.AssignedKey = col.ID" & vbNewLine
		strSQL += "where c.PrimaryKeyValue in ( select id from @tabAufwandIds) " & vbNewLine
		strSQL += "and c.TableName = 'ATV_Aufwand'" & vbNewLine
		strSQL += "and c.FieldName not in ('chdat','chuid','[chdat]','[chuid]')" & vbNewLine

		' The ID and the flag are bound as parameters, and the SQL is passed through PrepareSql
		' first.
		Return ds.RunQuery(DOX.Framework.Core.Data.PrepareSql(strSQL), ds.GetNewParameter("@Parent", ID), ds.GetNewParameter("@subAuftraege", subAuftraege))
	End Function

	Public Shared Function GetATVStautsHistory(ByVal ds As ISH.XMLStructure.ISHDataSource, auftragIDs As String) As DataTable
		Dim idParams As New List(Of System.Data.Common.DbParameter)
		Dim idNames As New List(Of String)
		For Each idPart As String In If(auftragIDs, "").Split(","c)
			Dim paramName As String = "@id" & idNames.Count
			idNames.Add(paramName)
			idParams.Add(ds.GetNewParameter(paramName, idPart.Trim().Trim("'"c)))
		Next

		Dim strSQL As String = ""
		' A status value of 999 is shown as "Auftragsreservierung" instead of the status table
		' text.
		strSQL &= "select auf.Auftragsnummer,ch.*,(case when ch.OldValue = '999' then 'Auftragsreservierung' else stold.StatusText end) as StautsOld,(case when ch.NewValue = '999' then 'Auftragsreservierung' else stnew.StatusText end) as StatusNew,ticket.ID as TicketID, ticket.CRDAT as TicketCRDAT," & vbNewLine
		' CRDAT comes from the insert record of the same row, where CRDAT was set with no old
		' value.
		strSQL += "(select ch1.UpdateDate from T_FM_CHANGETRACKING as ch1 where ch1.TableName = ch.TableName and ch1.PrimaryKeyValue = ch.PrimaryKeyValue" & vbNewLine
		strSQL += "and (ch1.FieldName = 'CRDAT') and ch1.[TYPE] = 'I' and OldValue is null)as CRDAT" & vbNewLine
		strSQL += "from T_FM_CHANGETRACKING as ch" & vbNewLine
		strSQL += "left join ATV_Auftrag as auf on ch.PrimaryKeyValue = auf.ID" & vbNewLine
		strSQL += "left join ATV_Status as stold on ch.OldValue = stold.StatusNum" & vbNewLine
		strSQL += "left join ATV_Status as stnew on ch.NewValue = stnew.StatusNum" & vbNewLine
		' TOP 1 has no ORDER BY, so if an order has several tickets, which one is joined is not
		' fixed.
		strSQL += "left join ISH_DOX.OT_TICKETS as ticket on ticket.ID = (select top 1 Id from ISH_DOX.OT_TICKETS where AT_ID=PrimaryKeyValue)" & vbNewLine
		strSQL += "where TableName = 'ATV_Auftrag' and PrimaryKeyValue in (" & String.Join(",", idNames) & ")" & vbNewLine
		strSQL += "and (FieldName = 'StatusNum')" & vbNewLine
		strSQL += "order by auf.Auftragsnummer,UpdateDate" & vbNewLine

		Return ds.RunQuery(strSQL, idParams.ToArray())
	End Function

End Class
