' Stand-in for the host's DOX framework: view model base, dialog part contract and SQL preparation
' (DOX.Framework.Core), and the winter-service layer (DOX.Framework.Core.ModuleLayers.WI).
Imports System.ComponentModel

Namespace DOX.Framework.Core

    Public Class ViewModelBase
        Implements INotifyPropertyChanged

        Protected m_ds As Global.ISH.XMLStructure.ISHDataSource

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub OnPropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

    End Class

    Public Interface IDialogUIPart
        Sub DialogClosing(sender As Object, e As CancelEventArgs)
        Property CloseOnOK As Boolean
        Property DialogResult As Nullable(Of Boolean)
        Property ViewModel As Object
        Event CloseDialog As EventHandler
    End Interface

    Public Class Data
        ''' <summary>The host adapts SQL to its database; the stand-in hands it on unchanged.</summary>
        Public Shared Function PrepareSql(sql As String) As String
            Return sql
        End Function
    End Class

    Public Class TypeEdit
    End Class

End Namespace

Namespace DOX.Framework.Core.ModuleLayers.WI
    Public Class DBLayerWI
        Public Shared Function SelectWinterdienstByHID(ds As Global.ISH.XMLStructure.ISHDataSource, hid As String) As DataTable
            Return Global.ISH.BLL.Tables.Create("HID", "NUTZUNG_NAME", "NUTZUNG_DISPLAYNAME", "State:Int32")
        End Function
    End Class
End Namespace
