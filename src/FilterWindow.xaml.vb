' Provides a concrete filter window over a DataView for a combo box. BaseFilterWindow receives the
' data and the combo box, and it reaches this window's grid, OK button and filter control only
' through the overridden properties. The XAML click handlers and the grid's SelectionChanged
' handler just forward to the base class's handlers.
Imports TORTERIO.BLL

Public Class FilterWindow
    Inherits BaseFilterWindow

    Public Sub New(ByVal itemsSource As System.Data.DataView, ByVal cmb As System.Windows.Controls.ComboBox)
        ' The base constructor runs before InitializeComponent. If it reads dgSource, bOK or
        ' dgSourceFilter, it gets Nothing.
        MyBase.New(itemsSource, cmb)
        InitializeComponent()
    End Sub

    Public Sub New(ByVal ItemsSource As System.Data.DataView, ByVal Cmb As System.Windows.Controls.ComboBox, ByVal hiddenColumns As String)
        ' hiddenColumns goes to the base class unchanged as a single string.
        MyBase.New(ItemsSource, Cmb, hiddenColumns)
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Each override returns a control named in this window's XAML, so the base class never depends
    ''' on the layout directly.
    ''' </summary>
    Public Overrides ReadOnly Property dgSource As Microsoft.Windows.Controls.DataGrid
        Get
            Return dgItems
        End Get
    End Property

    Public Overrides ReadOnly Property bOK As System.Windows.Controls.Button
        Get
            Return btnOK
        End Get
    End Property

    Public Overrides ReadOnly Property dgSourceFilter As TORTERIO.Wpf.Controls.DataViewFilter
        Get
            Return dgFilter
        End Get
    End Property

    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        OK_Click(sender, e)
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Cancel_Click(sender, e)
    End Sub

    Private Sub dgItems_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgItems.SelectionChanged
        dgSource_SelectionChanged(sender, e)
    End Sub


End Class
