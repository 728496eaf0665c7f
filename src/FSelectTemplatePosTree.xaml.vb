' Shows the template-position list view model in a window and closes it when that view model
' raises its OK event, passing back the view model's dialog result.
Imports TORTERIO.XMLStructure

Public Class FSelectTemplatePosTree

    Private m_ds As TORTERIODataSource
    Private m_ReadOnly As Boolean

    Property ViewModel() As ucTemplatePosListTreeViewModel
        Get
            Return ucTemplates.DataContext
        End Get
        Set(ByVal value As ucTemplatePosListTreeViewModel)
            ucTemplates.DataContext = value
        End Set
    End Property


    Public Sub New(ByVal ds As TORTERIODataSource, ByVal isreadonly As Boolean)
        InitializeComponent()
        m_ds = ds
        m_ReadOnly = isreadonly
        ' The read-only flag becomes the view model's second constructor argument.
        ViewModel = New ucTemplatePosListTreeViewModel(m_ds, m_ReadOnly)
        AddHandler ViewModel.OnOKEvent, AddressOf OnOK
    End Sub

    Private Sub OnOK(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The result is copied before Close so that ShowDialog returns it to the caller.
        Me.DialogResult = ViewModel.DialogResult
        Me.Close()

    End Sub
End Class
