Imports System.Windows.Controls
Imports TORTERIO.BLL

Public Class FilteredComboBox
    Inherits BaseFilteredComboBox

    ''' <summary>
    ''' Forwards the inner combo box's SelectionChanged through RaiseSelectionChanged, so the base
    ''' class sees changes made in the internal list.
    ''' </summary>
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        AddHandler Me.cmbInternal.SelectionChanged, Sub(s As Object, e As SelectionChangedEventArgs) RaiseSelectionChanged(s, e)
    End Sub

    Public Overrides ReadOnly Property InternalComboBox() As ComboBox
        Get
            Return Me.cmbInternal
        End Get
    End Property

    Private Sub btnSearch_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Search_Click()
    End Sub

    ''' <summary>
    ''' Lists the items in a filter window; the row chosen there is selected in this box.
    ''' </summary>
    Protected Overrides Sub Search_Click()
        Dim items As DataView = TryCast(cmbInternal.ItemsSource, DataView)
        If items IsNot Nothing Then
            Dim filter As New FilterWindow(items, cmbInternal)
            filter.ShowDialog()
        End If
    End Sub

End Class
