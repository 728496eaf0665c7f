' Lets the user pick a catalogue and then a template position from it, and inserts the chosen one
' by executing the bound InsertTemplateCommand. The data source comes from an AuftragEditViewModel
' set as DataContext. Loaded fills the catalogue box only if that source is already known, and a
' catalogue change reloads the template list. Typing in the template box clears its selection,
' opens the drop-down and narrows the list through a DataView row filter. Enter or the insert
' button executes the command with the selected row.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL

Public Class ucTemplatePosSelector
    ''' <summary>
    ''' While no command is bound (the default is Nothing), inserting does nothing.
    ''' </summary>
    Public Shared ReadOnly InsertTemplateCommandProperty As DependencyProperty = DependencyProperty.Register("InsertTemplateCommand", GetType(System.Windows.Input.ICommand), GetType(ucTemplatePosSelector), New PropertyMetadata(Nothing))
    Private m_ViewModel As AuftragEditViewModel
    Private m_ds As TORTERIODataSource

    Public Property InsertTemplateCommand() As System.Windows.Input.ICommand
        Get
            Return CType(Me.GetValue(InsertTemplateCommandProperty), System.Windows.Input.ICommand)
        End Get
        Set(ByVal value As System.Windows.Input.ICommand)
            Me.SetValue(InsertTemplateCommandProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This value is read only when the catalogues load on Loaded, and no change callback is
    ''' registered, so later changes have no effect.
    ''' </summary>
    Public Shared KatalogFilterProperty As DependencyProperty = DependencyProperty.Register("KatalogFilter", GetType(String), GetType(ucTemplatePosSelector), New PropertyMetadata(Nothing))

    Public Property KatalogFilter() As String
        Get
            Return CType(Me.GetValue(KatalogFilterProperty), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(KatalogFilterProperty, value)
        End Set
    End Property


    Sub New()
        InitializeComponent()

    End Sub

    Private Sub LoadKataloge()
        Dim dtK As DataTable = FMAuftragsverwaltung.SelectTemplatePosKatalog(m_ds, KatalogFilter)
        ' If the query returns no rows, the box keeps its earlier items. Otherwise selecting index
        ' 0 raises a catalogue selection change, which loads the templates of the first catalogue.
        If dtK.Rows.Count > 0 Then
            Me.cmbKatalog.ItemsSource = dtK.DefaultView
            Me.cmbKatalog.SelectedIndex = 0
        End If
    End Sub

    Private Sub LoadTemplates()
        Dim dt As DataTable = FMAuftragsverwaltung.SelectTemplatePosLastAtTop(m_ds, Me.cmbKatalog.SelectedValue, 15, TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.ID)
        If dt.Rows.Count > 0 Then
            ' A first row with a DBNull TEMPLATE_POS_UID is removed, so only rows with a UID
            ' remain at the top.
            If IsDBNull(dt.Rows(0).Item("TEMPLATE_POS_UID")) Then
                dt.Rows.Remove(dt.Rows(0))
            End If

            ' Shown through DisplayMemberPath and searched by the RowFilter in KeyUp, so the
            ' column name must match. An empty table clears the previous catalogue's templates.
            dt.Columns.Add("DisplayName", GetType(String), "POS_NR_GES + ' ' + TEXT1")

            Me.cmbTemplate.ItemsSource = dt.DefaultView
        Else
            Me.cmbTemplate.ItemsSource = Nothing
        End If
    End Sub

    Private Sub ucTemplatePosSelector_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' A DataContext of any other type is ignored, and the earlier view model and data source
        ' are kept.
        If TypeOf e.NewValue Is AuftragEditViewModel Then
            m_ViewModel = CType(e.NewValue, AuftragEditViewModel)
            m_ds = m_ViewModel.DataSource
        End If
    End Sub

    Private Sub CmbKatalog_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If Me.cmbKatalog.SelectedValue IsNot Nothing Then
            LoadTemplates()
        Else
            Me.cmbTemplate.ItemsSource = Nothing
        End If
    End Sub

    Private Sub ucTemplatePosSelector_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Without a data source nothing loads, and a DataContext that arrives after Loaded does
        ' not trigger a later load.
        If m_ds IsNot Nothing Then
            LoadKataloge()
        End If
    End Sub

    Private Sub CmbTemplate_GotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        ' Opening the list on focus shows the templates as soon as the user tabs or clicks into
        ' the box.
        If Not cmbTemplate.IsDropDownOpen Then
            cmbTemplate.IsDropDownOpen = True
        End If
    End Sub

    Private Sub CmdInsert_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If cmbTemplate.SelectedItem IsNot Nothing Then
            If InsertTemplateCommand IsNot Nothing Then
                InsertTemplateCommand.Execute(cmbTemplate.SelectedItem)
            End If
        End If
    End Sub

    Private Sub CmbTemplate_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' Arrow keys and Enter are left for navigation and confirming. Any other key clears the
        ' selection, so Enter inserts nothing until a row is chosen again, and it opens the list.
        If Not e.Key = Key.Down AndAlso Not e.Key = Key.Up AndAlso Not e.Key = Key.Left AndAlso Not e.Key = Key.Right AndAlso Not e.Key = Key.Enter Then
            If cmbTemplate.SelectedItem IsNot Nothing Then
                cmbTemplate.SelectedItem = Nothing
            End If
            cmbTemplate.IsDropDownOpen = True
        End If
    End Sub

    Private Sub CmbTemplate_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If Not e.Key = Key.Down AndAlso Not e.Key = Key.Up AndAlso Not e.Key = Key.Left AndAlso Not e.Key = Key.Right AndAlso Not e.Key = Key.Enter Then
            Dim dtv As DataView = TryCast(cmbTemplate.ItemsSource, DataView)
            If dtv IsNot Nothing Then
                ' The filter runs on KeyUp, so Text already includes the typed key. Brackets, %
                ' and * are wrapped in brackets and quotes are doubled. For example, typing 50%
                ' O'Neil gives DisplayName like '%50[%] O''Neil%' OR TEMPLATE_POS_UID is NULL.
                ' Rows without a UID always stay visible.
                dtv.RowFilter = cmbTemplate.DisplayMemberPath & " like '%" & System.Text.RegularExpressions.Regex.Replace(cmbTemplate.Text, "[\[\]%*]", "[$0]").Replace("'", "''") & "%' OR TEMPLATE_POS_UID is NULL"
            End If
        End If

        If e.Key = Key.Enter Then
            'direkt einfügen
            If cmbTemplate.SelectedItem IsNot Nothing Then
                ' As with the insert button, a missing command or selection is skipped without
                ' notice.
                If InsertTemplateCommand IsNot Nothing Then
                    InsertTemplateCommand.Execute(cmbTemplate.SelectedItem)
                End If
            End If
        End If

    End Sub

    Private Sub CmbTemplate_DropDownOpened(ByVal sender As Object, ByVal e As System.EventArgs)
        ' PART_EditableTextBox is the ComboBox template's text box. Putting the caret at the end
        ' with nothing selected makes further typing append rather than replace the text.
        Dim txtEdit As TextBox = DirectCast(cmbTemplate.Template.FindName("PART_EditableTextBox", cmbTemplate), TextBox)
        If txtEdit IsNot Nothing Then
            txtEdit.[Select](txtEdit.Text.Length, 0)
        End If
    End Sub

End Class
