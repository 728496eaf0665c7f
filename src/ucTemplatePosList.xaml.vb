Imports System.Data
Imports System.Windows

Public Class ucTemplatePosList
    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' Sets IsSelected on highlighted rows only. Other rows keep their value.
    ''' </summary>
    Private Sub MnuSetSelected_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        For Each dr As DataRowView In Me.dgTemplate.SelectedItems
            dr("IsSelected") = True
        Next

    End Sub

    ''' <summary>
    ''' Clears IsSelected on highlighted rows only.
    ''' </summary>
    Private Sub MnuResetSelected_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        For Each dr As DataRowView In Me.dgTemplate.SelectedItems
            dr("IsSelected") = False
        Next

    End Sub

End Class
