' Shows the template-position list view model in a window. Each constructor stores the data source
' and a mode flag, builds the view model from them and makes it the DataContext of ucTemplates. It
' then subscribes to the view model's OK event so the window closes with the view model's dialog
' result.
Imports TORTERIO.XMLStructure

Public Class FSelectTemplatePos

    Private m_ds As TORTERIODataSource
    Private m_EditMode As Boolean

    Property ViewModel() As ucTemplatePosListTreeViewModel
        Get
            ' The getter returns whatever DataContext ucTemplates currently holds, not a
            ' separately stored view model.
            Return ucTemplates.DataContext
        End Get
        Set(ByVal value As ucTemplatePosListTreeViewModel)
            ucTemplates.DataContext = value
        End Set
    End Property


    Public Sub New(ByVal ds As TORTERIODataSource)
        InitializeComponent()
        m_ds = ds
        m_EditMode = False
        ViewModel = New ucTemplatePosListTreeViewModel(m_ds, m_EditMode)
        AddHandler ViewModel.OnOKEvent, AddressOf OnOK
    End Sub

    ''' <summary>
    ''' The single-argument constructor is equivalent to passing False here.
    ''' </summary>
    Public Sub New(ByVal ds As TORTERIODataSource, ByVal EditMode As Boolean)
        InitializeComponent()
        m_ds = ds
        m_EditMode = EditMode
        ViewModel = New ucTemplatePosListTreeViewModel(m_ds, m_EditMode)
        AddHandler ViewModel.OnOKEvent, AddressOf OnOK
    End Sub

    Private Sub OnOK(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The result is copied before closing so that the caller of ShowDialog receives the view
        ' model's answer.
        Me.DialogResult = ViewModel.DialogResult
        Me.Close()
    End Sub
End Class
