' Stand-in for the host's other business-layer classes (ISH.BLL, with the TORTERIO.BLL names
' inheriting them): common helpers, companies, cost centres, sites, documents and plans. Data calls
' answer with empty tables or neutral values.
Imports System.Drawing

Namespace ISH.BLL

    Public Class FMCommon

        Public Class CheckDataChangedResult
            Public Property chDAT As Date
            Public Property UserName As String
        End Class

        Public Shared Function CheckDBNull(Of T)(value As Object, defaultValue As T) As T
            If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
            Return CType(value, T)
        End Function

        ''' <summary>True for a value that is set: not Nothing, not DBNull and not blank text.</summary>
        Public Shared Function IsSomething(value As Object) As Boolean
            Return value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso value.ToString.Trim <> String.Empty
        End Function

        ''' <summary>Nothing: no one else changed the row since it was loaded.</summary>
        Public Shared Function CheckDataChanged(ds As ISH.XMLStructure.ISHDataSource, table As String, keyColumn As String, key As Object, chdat As Object, chuid As Object) As CheckDataChangedResult
            Return Nothing
        End Function

        Public Shared Sub GetFirmaFromStandortUndGewerk(ds As ISH.XMLStructure.ISHDataSource, standort As String, gewerk As String, ByRef firma As Integer, ByRef ansprechpartner As Integer)
        End Sub

        Public Shared Function GetAssignedLiegsFromCurrentUser(ds As ISH.XMLStructure.ISHDataSource, sp As ISH.Security.SecurityProvider, moduleName As String) As DataTable
            Return Tables.Create("RKV_KEY")
        End Function

        Public Shared Function GetAuftragsnummernbyIDs(ds As ISH.XMLStructure.ISHDataSource, sp As ISH.Security.SecurityProvider, ids As String) As String
            Return ""
        End Function

    End Class

    Public Class FMFirmen

        Public Shared Function GetFirmenListSimple(ds As ISH.XMLStructure.ISHDataSource) As DataTable
            Return Tables.Create("ID:Int32", "Name")
        End Function

        ''' <summary>The company mailbox; the stand-in knows none of its settings.</summary>
        Public Shared Function GetAnsprechpartnerByAnsprechpartnerID(ds As ISH.XMLStructure.ISHDataSource, id As Integer) As DataRow
            Return Tables.Create("ID:Int32", "KennzMailversand:Int32", "Email").NewRow
        End Function

    End Class

    Public Class FMKostenLayer
        Public Shared Function SelectKostenstellenList(ds As ISH.XMLStructure.ISHDataSource, sp As ISH.Security.SecurityProvider, organisation As String, withInactive As Boolean, filter As String) As DataTable
            Return Tables.Create("ID", "NAME")
        End Function
    End Class

    Public Class FMLiegenschaftsLayer

        Public Shared Function GetLiegDatenByLIEGID(ds As ISH.XMLStructure.ISHDataSource, liegId As String) As DataTable
            Return Tables.Create("liegid", "Objekttyp")
        End Function

        Public Shared Function SelectLiegList(ds As ISH.XMLStructure.ISHDataSource, onlyActive As Boolean, sp As ISH.Security.SecurityProvider) As DataTable
            Return Tables.Create("RKV_KEY", "NAME")
        End Function

    End Class

    Public Class FMObjektLayer
        Public Shared Function SelectObjektList(ds As ISH.XMLStructure.ISHDataSource, onlyActive As Boolean, withLieg As Boolean, liegId As Object, sp As ISH.Security.SecurityProvider) As DataTable
            Return Tables.Create("RKV_KEY", "NAME")
        End Function
    End Class

    Public Class FMRKVLayer
        Public Shared Function GetRoomList(ds As ISH.XMLStructure.ISHDataSource, objektId As Object, sp As ISH.Security.SecurityProvider) As DataTable
            Return Tables.Create("RKV_KEY", "NAME")
        End Function
    End Class

    Public Class FMDocuments

        Public Shared Sub CreateCategory(ds As ISH.XMLStructure.ISHDataSource, id As String, name As String, description As String, moduleName As String)
        End Sub

        Public Shared Sub CreateWord(ds As ISH.XMLStructure.ISHDataSource, categoryId As Integer, wordId As Integer, word As String)
        End Sub

        Public Shared Function CorrectPictureOrientationAndResize(image As Byte(), size As Size) As Byte()
            Return image
        End Function

    End Class

    Public Class FMBauDoku

        Public Shared Property DataSource As ISH.XMLStructure.ISHDataSource

        Public Shared Function GetDocumentImageCorrected(ds As ISH.XMLStructure.ISHDataSource, docId As Object, size As Size) As Byte()
            Return Nothing
        End Function

    End Class

    Public Class ViewInfo
    End Class

    Public Class FMWebPlan

        Public Shared Function SelectWebPlanLayerByPlanId(ds As ISH.XMLStructure.ISHDataSource, planId As Guid) As DataTable
            Return Tables.Create("layer_id:Guid")
        End Function

        Public Shared Function GetViewInfo(ds As ISH.XMLStructure.ISHDataSource, planId As Guid) As ViewInfo
            Return New ViewInfo
        End Function

        Public Shared Function GetPlanImageFromPoint(ds As ISH.XMLStructure.ISHDataSource, planId As Guid, layer As Object, point As ISH.ISHGeometrics.ISHPoint, scale As Double, scaleStart As Double, width As Integer, height As Integer, hideScale As Boolean, layerId As Guid, view As ViewInfo) As Byte()
            Return Nothing
        End Function

    End Class

    ''' <summary>The host's barcode drawing; the stand-in draws a blank image.</summary>
    Public Class Code39
        Public Shared Function GetImage(text As String) As Bitmap
            Return New Bitmap(1, 1)
        End Function
    End Class

End Namespace

Namespace TORTERIO.BLL

    Public Class FMCommon
        Inherits Global.ISH.BLL.FMCommon
    End Class

    Public Class FMFirmen
        Inherits Global.ISH.BLL.FMFirmen
    End Class

    Public Class FMDocuments
        Inherits Global.ISH.BLL.FMDocuments
    End Class

End Namespace
