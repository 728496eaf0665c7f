' Stand-in for the host program's plug-in manager (ISH.PlugInLib, TORTERIO.PlugInLib), user and
' security provider (ISH.Security, ISHPlugIn, TORTERIOPlugIn), security policy
' LROOESecurityPolicy (ISH.BLL.LROOE), log and settings service (ISH, TORTERIO), progress window
' WProgress (TORTERIO), process-management client (TORTERIO.PM.Runtime.ClientInterface) and
' document server settings DocServer (DocServerLib). The host is not rebuilt: these answer plainly.
Imports System.Windows.Forms

Namespace ISH.Security

    Public Class User
        Public Property ID As Integer
        Public Property Name As String = ""
        Public Property Organisation As String = ""
    End Class

    Public Class SecurityProvider
        Public ReadOnly Property CurrentUser As User
            Get
                Return Global.ISHPlugIn.LROOESecurityProvider.CurrentUser
            End Get
        End Property
    End Class

End Namespace

Namespace ISHPlugIn
    Public Class LROOESecurityProvider
        Public Shared Property CurrentUser As New ISH.Security.User
    End Class
End Namespace

Namespace TORTERIOPlugIn
    Public Class DRARALIOSecurityProvider
        Inherits Global.ISHPlugIn.LROOESecurityProvider
    End Class
End Namespace

Namespace ISH.BLL.LROOE
    ''' <summary>The rights the host hands to the plug-in.</summary>
    Public Class LROOESecurityPolicy
        Public Property GroupLevel As Integer
        Public Property AllowWrite As Boolean
    End Class
End Namespace

Namespace ISH.PlugInLib

    Public Delegate Sub RequestApplicationExitEventHandler(sender As Object, ByRef e As FormClosingEventArgs)

    Public Class PlugInManager

        Public Shared Property Instance As New PlugInManager

        Public Shared Property ReportsPath As String = ""

        Public Shared ReadOnly Property PluginSwitch As New PluginSwitch

        Public Property SecurityProvider As New ISH.Security.SecurityProvider

        Public ReadOnly Property ElementsDataProviders As New ElementsDataProviders

        Public Event RequestApplicationExitEvent As RequestApplicationExitEventHandler

        ''' <summary>Raised by the host when the application is about to close.</summary>
        Public Sub RequestApplicationExit(e As FormClosingEventArgs)
            RaiseEvent RequestApplicationExitEvent(Me, e)
        End Sub

        Public Function QueryInformation(query As String, source As String, caller As String) As String
            Return ""
        End Function

        Public Sub OpenDrawingWaitForNew(drawing As Object)
        End Sub

        Public Sub ZoomOnElement(hid As Object, rkvId As String, gewerk As Object, layer As Object)
        End Sub

        Public Sub SelectElement(hid As String, rkvId As String, gewerk As String, layer As String, clearSelection As Boolean)
        End Sub

    End Class

    Public Class PluginSwitch
        Public Sub SwitchPluginBaudokumentationMangel(mangelUid As Integer)
        End Sub
        Public Sub SwitchPluginDOX(hid As String, uid As String)
        End Sub
    End Class

    Public Class ElementsDataProviders
        Default Public ReadOnly Property Item(name As String) As ElementsDataProvider
            Get
                Return New ElementsDataProvider
            End Get
        End Property
    End Class

    Public Class ElementsDataProvider
        Public Sub PublishAll(document As ISH.XMLStructure.XMLDocument)
        End Sub
    End Class

End Namespace

Namespace TORTERIO.PlugInLib
    Public Class PlugInManager
        Inherits Global.ISH.PlugInLib.PlugInManager
    End Class
End Namespace

Namespace ISH

    ''' <summary>The host's log; the stand-in writes to the trace listeners.</summary>
    Public Class LogHandler

        Public Shared Sub LogDebug(source As Type, message As String)
            Trace.WriteLine(source.Name & ": " & message)
        End Sub

        Public Shared Sub LogInfo(source As Type, message As String)
            Trace.TraceInformation(source.Name & ": " & message)
        End Sub

        Public Shared Sub LogError(source As Type, message As String, Optional ex As Exception = Nothing)
            Trace.TraceError(source.Name & ": " & message & If(ex Is Nothing, "", " " & ex.ToString))
        End Sub

        ''' <summary>The host shows the error to the user; the stand-in logs it.</summary>
        Public Shared Sub ShowError(source As Type, message As String, ex As Exception)
            LogError(source, message, ex)
        End Sub

    End Class

    ''' <summary>The host's settings service; the stand-in has no stored settings.</summary>
    Public Class PropertyService

        Public Shared Function [Get](Of T)(key As String, defaultValue As T) As T
            Return defaultValue
        End Function

        Public Shared Function [Get](key As String) As String
            Return ""
        End Function

    End Class

End Namespace

Namespace TORTERIO

    Public Class LogHandler
        Inherits Global.ISH.LogHandler
    End Class

    Public Class PropertyService
        Inherits Global.ISH.PropertyService
    End Class

    ''' <summary>The host's progress window.</summary>
    Public Class WProgress
        Inherits Form

        Public Shared Function ShowProgress(text As String) As WProgress
            Return New WProgress With {.Text = text}
        End Function

    End Class

End Namespace

Namespace TORTERIO.PM.Runtime.ClientInterface
    ''' <summary>The host's process-management client; no process engine runs here.</summary>
    Public Class PMClient
        Public Shared Sub CreateEventAbortExsisting(ds As Global.ISH.XMLStructure.ISHDataSource, moduleName As String, eventName As String, id As String, parameters As Object, userId As Integer)
        End Sub
    End Class
End Namespace

Namespace DocServerLib
    Public Class DocServer
        Public Shared Property SettingDocServerPath As String = ""
        Public Shared Property SettingDocServerVerifyPath As String = ""
        Public Shared Property SettingDocServerTimeOut As Integer
        Public Shared Property SettingUseDocServer As Boolean
    End Class
End Namespace
