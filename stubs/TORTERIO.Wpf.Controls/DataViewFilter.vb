' Stand-in for the "TORTERIO.Wpf.Controls" assembly (namespace TORTERIO.Wpf.Controls): the
' DataViewFilter control that the Auftrag.Core filter window uses.
Option Strict On

Imports System.Data
Imports System.Linq
Imports System.Windows.Controls

Namespace TORTERIO.Wpf.Controls

    ''' <summary>
    ''' A text box that filters a DataView: only rows in which some string column contains the
    ''' typed text are kept. Empty text brings back the view's own filter.
    ''' </summary>
    Public Class DataViewFilter
        Inherits UserControl

        Private ReadOnly m_TextBox As New TextBox
        Private m_DataView As DataView
        Private m_BaseFilter As String = ""

        Public Sub New()
            Content = m_TextBox
            AddHandler m_TextBox.TextChanged, Sub(s, e) ApplyFilter()
        End Sub

        ''' <summary>The view to filter. Its RowFilter when set here is kept and combined with the text.</summary>
        Public Property DataView As DataView
            Get
                Return m_DataView
            End Get
            Set(value As DataView)
                m_DataView = value
                m_BaseFilter = If(value Is Nothing, "", value.RowFilter)
                ApplyFilter()
            End Set
        End Property

        Private Sub ApplyFilter()
            If m_DataView Is Nothing OrElse m_DataView.Table Is Nothing Then Return
            Dim text = If(m_TextBox.Text, "").Trim()
            Dim textFilter As String = Nothing
            If text.Length > 0 Then
                Dim pattern = "'%" & EscapeLike(text) & "%'"
                Dim parts = m_DataView.Table.Columns.Cast(Of DataColumn)().
                    Where(Function(c) c.DataType Is GetType(String)).
                    Select(Function(c) "[" & c.ColumnName.Replace("\", "\\").Replace("]", "\]") & "] LIKE " & pattern).
                    ToList()
                textFilter = If(parts.Count = 0, "1 = 0", String.Join(" OR ", parts))
            End If
            If textFilter Is Nothing Then
                m_DataView.RowFilter = m_BaseFilter
            ElseIf String.IsNullOrEmpty(m_BaseFilter) Then
                m_DataView.RowFilter = textFilter
            Else
                m_DataView.RowFilter = "(" & m_BaseFilter & ") AND (" & textFilter & ")"
            End If
        End Sub

        ''' <summary>Escapes quotes and the LIKE wildcards (* % [ ]) of a DataColumn expression.</summary>
        Private Shared Function EscapeLike(value As String) As String
            Dim sb As New System.Text.StringBuilder(value.Length)
            For Each ch In value
                Select Case ch
                    Case "'"c : sb.Append("''")
                    Case "*"c, "%"c, "["c, "]"c : sb.Append("["c).Append(ch).Append("]"c)
                    Case Else : sb.Append(ch)
                End Select
            Next
            Return sb.ToString()
        End Function

    End Class

End Namespace
