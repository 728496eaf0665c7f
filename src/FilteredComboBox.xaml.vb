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

End Class
