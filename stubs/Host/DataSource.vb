' Stand-in for the host's data source and project, its CAD documents XMLDocument and
' GraphDocument (ISH.XMLStructure, TORTERIO.XMLStructure), and the drawing's selection
' ISHHashArrayList (ISH.ISHCollections), object ISHGBase (ISH.ISH2DEngine.ISHGraphObjects) and
' point ISHPoint (ISH.ISHGeometrics). No database and no SQL run: RunQuery keeps the SQL and
' parameters it was given and answers with the table a caller handed over in QueryResult, else
' with an empty table.
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace ISH.XMLStructure

    Public Class ISHDataSource

        Private m_TransactionDepth As Integer

        ''' <summary>The table that RunQuery answers with; Nothing gives a new empty table.</summary>
        Public Property QueryResult As DataTable

        ''' <summary>The rules that GetConfiguredValidationRules answers with, by validator key.</summary>
        Public Property ValidationRules As New Dictionary(Of Integer, String)

        Public ReadOnly Property LastSql As String
        Public ReadOnly Property LastParameters As DbParameter() = {}

        Public ReadOnly Property Connection As DbConnection

        Public Function RunQuery(sql As String, ParamArray parameters As DbParameter()) As DataTable
            _LastSql = sql
            _LastParameters = parameters
            Return If(QueryResult, New DataTable)
        End Function

        Public Function GetNewParameter(name As String, value As Object) As DbParameter
            Return New SqlParameter(name, If(value, DBNull.Value))
        End Function

        Public Sub BeginTransaction()
            m_TransactionDepth += 1
        End Sub

        Public Sub CommitTransaction()
            m_TransactionDepth -= 1
        End Sub

        Public Sub RollbackTransaction()
            m_TransactionDepth = 0
        End Sub

        Public ReadOnly Property HasTransaction As Boolean
            Get
                Return m_TransactionDepth > 0
            End Get
        End Property

    End Class

    ''' <summary>The host's open project, which names its data sources.</summary>
    Public Class XMLProject

        Public Shared Property ActiveProject As XMLProject

        Public ReadOnly Property DataSources As New Dictionary(Of String, ISHDataSource)

        Public Function GetDataSource(name As String) As ISHDataSource
            Dim ds As ISHDataSource = Nothing
            DataSources.TryGetValue(name, ds)
            Return ds
        End Function

    End Class

    ''' <summary>The host's CAD documents; no drawing is open in the stand-in.</summary>
    Public Class XMLDocument

        Public Shared ReadOnly Property XMLDoc As New XMLDocument

        Public Property CurrentXMLDoc As XMLDocument

        Public Property GraphDoc As GraphDocument

    End Class

    Public Class GraphDocument
        Public Property SelectedObjects As ISH.ISHCollections.ISHHashArrayList
    End Class

End Namespace

Namespace TORTERIO.XMLStructure

    Public Class TORTERIODataSource
        Inherits ISH.XMLStructure.ISHDataSource
    End Class

    Public Class XMLDocument
        Inherits ISH.XMLStructure.XMLDocument
    End Class

End Namespace

Namespace ISH.ISHCollections
    Public Class ISHHashArrayList
        Inherits ArrayList
    End Class
End Namespace

Namespace ISH.ISH2DEngine.ISHGraphObjects
    Public Class ISHGBase
        Public Property GewerkID As Integer
        Public Property RKVId As String = ""
    End Class
End Namespace

Namespace ISH.ISHGeometrics
    ''' <summary>A point on the host's drawing; the stand-in draws nothing and keeps neither value.</summary>
    Public Class ISHPoint
        Public Sub New(x As Double, y As Double)
        End Sub
    End Class
End Namespace
