' Stand-in for the host's dialogs and report viewer: person picker (ISH.BLL.Persons,
' TORTERIO.BLL.Persons), reports (ISH.BLL.LROOE, TORTERIO.BLL.DRARALIO), documents, invoices and
' keywords (TORTERIO.BLL), and the report output helpers (ISH.BLL.Report). They are plain forms
' with the members the plug-in calls; no report engine, document server or office program runs here.
Imports System.Windows.Forms

Namespace ISH.BLL.Persons

    Public Class PersonSelector
        Inherits Form

        Public Enum FormContent
            UserList
            MultipleSelection
        End Enum

        Public Enum FormInitialState
            Normal
            [Default]
        End Enum

        Public Enum ExternalActions
            Hidden
            NotProjectRelated
        End Enum

        ''' <summary>The chosen persons, PNRs separated by ";".</summary>
        Public Property PNRs As String

        Public Sub New(pnrs As String, maxNames As Integer, ds As ISH.XMLStructure.ISHDataSource, content As FormContent, initialState As FormInitialState, actions As ExternalActions, filter As Object)
            Me.PNRs = pnrs
            Text = "Personen"
        End Sub

        Public Function ShowSelector(owner As IWin32Window) As DialogResult
            Return ShowDialog(owner)
        End Function

    End Class

End Namespace

Namespace ISH.BLL.LROOE

    Public Class UpdateReportDataSetEventArgs
        Inherits EventArgs

        Public Enum ReportTypes
            Standard
            ATV
            ATVExcel
        End Enum

        Public Property ReportType As ReportTypes
        Public Property ReportName As String = ""
        Public Property ReportPath As String = ""
        Public Property DataSetName As String = ""
        Public Property Data As DataTable
        Public Property UpdatedData As DataTable

    End Class

    Public Delegate Sub UpdateReportDataSetEventHandler(sender As Object, e As UpdateReportDataSetEventArgs)

    ''' <summary>The host's report viewer. It asks the plug-in for the report's data and shows nothing else.</summary>
    Public Class FReports
        Inherits Form

        Public Enum FilterScope
            Standard
            ProtokollService
        End Enum

        Public ReadOnly Property ID As Guid = Guid.NewGuid
        Public Property Filter As FilterScope
        Public ReadOnly Property SQLParameters As New Dictionary(Of String, String)
        Public Property ZusatzinfoForEmail As String
        Public Property SelectedReport As String = ""
        Public Property SelectedObjects As String
        Public Property ObjectList As String()

        Public Event ArrangeReportWindows As EventHandler
        Public Event MinimizeReportWindows As EventHandler
        Public Event RestoreReportWindows As EventHandler
        Public Event UpdateReportDataSetEvent As UpdateReportDataSetEventHandler

        Protected Sub New(objectList As String())
            Me.ObjectList = objectList
        End Sub

        Public Sub RunReport()
            RaiseEvent UpdateReportDataSetEvent(Me, New UpdateReportDataSetEventArgs With {.ReportName = SelectedReport, .Data = New DataTable})
        End Sub

    End Class

End Namespace

Namespace TORTERIO.BLL.DRARALIO

    Public Enum ReportWindowStyle
        NormalWindow
    End Enum

    Public Enum EnumReportAusgabe
        Standard
    End Enum

    Public Class FReports
        Inherits Global.ISH.BLL.LROOE.FReports

        Public Sub New(reportsPath As String, moduleName As String, objectIds As String(), connection As Object, abgleich As String, userName As String, style As ReportWindowStyle, ausgabe As EnumReportAusgabe)
            MyBase.New(objectIds)
            Text = moduleName
        End Sub

    End Class

End Namespace

Namespace ISH.BLL.Report

    Public Class ExcelReportConfig
        Public Property OutPutPath As String = ""
        Public Sub New(name As String, templatePath As String)
        End Sub
    End Class

    Public Class Word
        Public Shared Sub NewWordFromTemplate(ds As ISH.XMLStructure.ISHDataSource, templatePath As String, outputPath As String, data As DataTable)
        End Sub
        Public Shared Function GetColumnDisplayNames(ds As ISH.XMLStructure.ISHDataSource, bereich As Integer, dataSetName As String) As Dictionary(Of String, String)
            Return New Dictionary(Of String, String)
        End Function
    End Class

    Public Class Excel
        Public Shared Function GetWorksheetNames(path As String) As List(Of String)
            Return New List(Of String)
        End Function
        Public Shared Sub WriteExcel(ds As ISH.XMLStructure.ISHDataSource, universe As DataSet, config As ExcelReportConfig, open As Boolean)
        End Sub
    End Class

    Public Class UniversHelper
        Public Shared Sub RemoveTabColumnsFromTable(universe As DataSet)
        End Sub
    End Class

End Namespace

Namespace TORTERIO.BLL

    Public Enum enumSchlagwort
        ATV
    End Enum

    Public Class FDoc
        Inherits Form

        Public Property DocServerPath As String
        Public Property DocServerVerifyPath As String
        Public Property DocServerTimeOut As Integer
        Public Property DocServerUse As Boolean
        Public Property DefaultSchlagwort As String

        Public Sub New(ds As TORTERIO.XMLStructure.TORTERIODataSource, pm As Global.ISH.PlugInLib.PlugInManager, categoryId As Integer, wordId As Integer, id As String, modifyable As Boolean, path As String, extraAttributeIds As IEnumerable(Of String), extraCatIds As IEnumerable(Of Integer), extraWordIds As IEnumerable(Of Integer))
            Text = "Dokumente " & id
        End Sub

    End Class

    Public Class FRechnungsauswahl
        Inherits Form
        Public Sub New(ds As Global.ISH.XMLStructure.ISHDataSource, auftragId As Integer, pm As Global.ISH.PlugInLib.PlugInManager)
            Text = "Rechnungen"
        End Sub
    End Class

    Public Class FDocAddSchlagwort
        Inherits Form

        Public Property Schlagwort As String

        Public Sub New(ds As Global.ISH.XMLStructure.ISHDataSource, kind As enumSchlagwort, schlagwort As String, moduleName As String)
            Me.Schlagwort = schlagwort
            Text = "Schlagwörter"
        End Sub

    End Class

    Namespace Persons
        Public Class PersonSelector
            Inherits Global.ISH.BLL.Persons.PersonSelector
            Public Sub New(pnrs As String, maxNames As Integer, ds As Global.ISH.XMLStructure.ISHDataSource, content As FormContent, initialState As FormInitialState, actions As ExternalActions, filter As Object)
                MyBase.New(pnrs, maxNames, ds, content, initialState, actions, filter)
            End Sub
        End Class
    End Namespace

End Namespace
