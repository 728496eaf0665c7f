' Hosts an edit form whose layout is XAML text fetched from the business layer, parsed at runtime
' and placed in LayoutRoot. The constructors choose that XAML in one of four ways: from the data
' source alone, from a Bereich resolved from assignment keys, from a BereichID with an edit type,
' or from an edit ID. All but the first go through a shared cache of parsed elements keyed by ID
' and instance Guid, so one element can pass from one AuftragEdit to the next. Each constructor
' then looks up the grid "dgPos", which may be either of two DataGrid types, and hooks its key and
' row-edit events; Loaded and Unloaded hook and unhook them again. When DataContext is set,
' RunVisualTree walks the form and binds IsEnabled or IsReadOnly of its controls to the view
' model's "Auftrag2Edit" through the two converters.
Imports ISH.XMLStructure
Imports System.Data
Imports System.Runtime.Serialization.Formatters.Binary
Imports ISH.BLL.FMHelper
Imports Microsoft.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports ISH.Wpf.Controls

Public Partial Class AuftragEdit
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Only SubAuftrag changes which XAML GetEditControl loads; Auftrag and SubPosition both use
    ''' the Bereich XAML.
    ''' </summary>
    Public Enum AuftragEditType
        Auftrag
        SubAuftrag
        SubPosition
    End Enum

#Region ">>> DepProps"
    ''' <summary>
    ''' Attached string property with default "Closed"; in this file it is only reached through the
    ''' two accessors below.
    ''' </summary>
    Public Shared ReadOnly LockStatesProperty As _
       DependencyProperty = DependencyProperty.RegisterAttached("LockStates", _
                                                               GetType(String), _
                                                               GetType(AuftragEdit), _
                                                               New FrameworkPropertyMetadata("Closed"))

    ''' <summary>
    ''' GetValue returns Object, which is converted implicitly to the String result.
    ''' </summary>
    Public Shared Function GetLockStates(ByVal element As DependencyObject) As String
        If element Is Nothing Then Throw New ArgumentNullException("element")
        Return element.GetValue(LockStatesProperty)
    End Function

    Public Shared Sub SetLockStates(ByVal element As DependencyObject, ByVal value As String)
        If element Is Nothing Then Throw New ArgumentNullException("element")
        element.SetValue(LockStatesProperty, value)
    End Sub
#End Region
#Region ">>> private/public"
    ''' <summary>
    ''' Shared by every AuftragEdit. Keys look like "12__&lt;guid&gt;",
    ''' "12__&lt;guid&gt;__SubAuftragEdit" or "EditID__7__&lt;guid&gt;". Each entry keeps the
    ''' rewritten XAML next to the element parsed from it, so an unchanged form is reused instead of
    ''' parsed again.
    ''' </summary>
    Private Shared m_Controls As New Dictionary(Of String, EditControl)
    Public ReadOnly Property Edit As FrameworkElement
        Get
            Return m_Edit
        End Get
    End Property
    ''' <summary>
    ''' WithEvents so that m_Edit_DataContextChanged is attached as soon as a constructor assigns
    ''' the element.
    ''' </summary>
    Private WithEvents m_Edit As FrameworkElement
    Private m_DataSource As ISHDataSource
    ''' <summary>
    ''' Typed as FrameworkElement because the form may hold either DataGrid type; WithEvents
    ''' attaches the Handles dgPos handlers on assignment.
    ''' </summary>
    Private WithEvents dgPos As FrameworkElement
    ''' <summary>
    ''' One converter instance serves every IsEnabled binding built by RunVisualTree; the bound
    ''' element travels as ConverterParameter.
    ''' </summary>
    Private m_EditableConverter As New EditableConverter
    Private m_ReadOnlyConverter As New ReadOnlyConverter
    ''' <summary>
    ''' True while the Escape confirmation box is open. The RowEditEnding handlers cancel any row
    ''' commit raised during that time, so the row is still in edit mode when CancelEdit runs.
    ''' </summary>
    Private m_OpeningMsgBox As Boolean
#End Region

#Region ">>> New/Unload"

    ''' <summary>
    ''' Parses the XAML from GetEditXaml directly, for the current user. It skips the cache and the
    ''' namespace rewriting in GetEditControl(key, xaml), so each call builds a fresh element.
    ''' </summary>
    Public Sub New(ds As ISHDataSource)
        InitializeComponent()

        m_DataSource = ds

        m_Edit = System.Windows.Markup.XamlReader.Parse(ISH.BLL.FMAuftragsverwaltung.GetEditXaml(m_DataSource, ISHPlugIn.LROOESecurityProvider.CurrentUser.ID))
        ' "dgSub" is optional in the XAML; when present its text is forced to black.
        Dim subGrid As System.Windows.Controls.Control = m_Edit.FindName("dgSub")
        If subGrid IsNot Nothing Then
            subGrid.Foreground = Brushes.Black
        End If

        ' This assignment also attaches the WithEvents handlers declared with Handles dgPos.
        dgPos = CType(m_Edit.FindName("dgPos"), FrameworkElement)

        If dgPos IsNot Nothing Then
            ' Each grid type needs its own cast, because their events use different argument
            ' types; AddressOf picks the matching dgPos_RowEditEnding overload.
            If TypeOf dgPos Is Microsoft.Windows.Controls.DataGrid Then
                CType(dgPos, Microsoft.Windows.Controls.DataGrid).Foreground = Brushes.Black
                AddHandler CType(dgPos, Microsoft.Windows.Controls.DataGrid).PreviewKeyDown, AddressOf dgPos_PreviewKeyDown
                AddHandler CType(dgPos, Microsoft.Windows.Controls.DataGrid).RowEditEnding, AddressOf dgPos_RowEditEnding
            ElseIf TypeOf dgPos Is ISH.Wpf.Controls.DataGrid Then
                CType(dgPos, ISH.Wpf.Controls.DataGrid).Foreground = Brushes.Black
                AddHandler CType(dgPos, ISH.Wpf.Controls.DataGrid).PreviewKeyDown, AddressOf dgPos_PreviewKeyDown
                AddHandler CType(dgPos, ISH.Wpf.Controls.DataGrid).RowEditEnding, AddressOf dgPos_RowEditEnding
            End If
        End If

        ' For a cached element, GetEditControl has already detached it from its previous parent,
        ' which lets it be added here.
        LayoutRoot.Children.Add(m_Edit)

    End Sub

    ''' <summary>
    ''' Resolves the BereichID from the type name, the assignment key and its type, RKVId, HID,
    ''' group and app space, logs key and result at debug level, and always loads the Auftrag form
    ''' for that Bereich.
    ''' </summary>
    Public Sub New(ds As ISHDataSource, TypeName$, AssignedKeyType$, AssignedKey$, RKVId$, HID$, GroupId%, AppSpaceId%, InstanceID As System.Guid)
        InitializeComponent()

        m_DataSource = ds

        ISH.LogHandler.LogDebug(GetType(AuftragEdit), "AssignedKey: " & AssignedKey)
        Dim BereichID As Integer = ISH.BLL.FMAuftragsverwaltung.GetBereich(m_DataSource, TypeName, AssignedKeyType, AssignedKey, RKVId, HID, GroupId, AppSpaceId)
        ISH.LogHandler.LogDebug(GetType(AuftragEdit), "BereichID: " & BereichID)
        m_Edit = GetEditControl(BereichID, InstanceID, AuftragEditType.Auftrag)
        Dim subGrid As System.Windows.Controls.Control = m_Edit.FindName("dgSub")
        If subGrid IsNot Nothing Then
            subGrid.Foreground = Brushes.Black
        End If

        dgPos = CType(m_Edit.FindName("dgPos"), FrameworkElement)

        If dgPos IsNot Nothing Then
            If TypeOf dgPos Is Microsoft.Windows.Controls.DataGrid Then
                CType(dgPos, Microsoft.Windows.Controls.DataGrid).Foreground = Brushes.Black
                AddHandler CType(dgPos, Microsoft.Windows.Controls.DataGrid).PreviewKeyDown, AddressOf dgPos_PreviewKeyDown
                AddHandler CType(dgPos, Microsoft.Windows.Controls.DataGrid).RowEditEnding, AddressOf dgPos_RowEditEnding
            ElseIf TypeOf dgPos Is ISH.Wpf.Controls.DataGrid Then
                CType(dgPos, ISH.Wpf.Controls.DataGrid).Foreground = Brushes.Black
                AddHandler CType(dgPos, ISH.Wpf.Controls.DataGrid).PreviewKeyDown, AddressOf dgPos_PreviewKeyDown
                AddHandler CType(dgPos, ISH.Wpf.Controls.DataGrid).RowEditEnding, AddressOf dgPos_RowEditEnding
            End If
        End If

        LayoutRoot.Children.Add(m_Edit)
    End Sub

    ''' <summary>
    ''' The caller supplies the BereichID and the edit type directly, so a SubAuftrag form can be
    ''' requested.
    ''' </summary>
    Public Sub New(ds As ISHDataSource, BereichID%, InstanceID As System.Guid, EditType As AuftragEditType)
        InitializeComponent()

        m_DataSource = ds

        m_Edit = GetEditControl(BereichID, InstanceID, EditType)
        Dim subGrid As System.Windows.Controls.Control = m_Edit.FindName("dgSub")
        If subGrid IsNot Nothing Then
            subGrid.Foreground = Brushes.Black
        End If

        dgPos = CType(m_Edit.FindName("dgPos"), FrameworkElement)

        If dgPos IsNot Nothing Then
            If TypeOf dgPos Is Microsoft.Windows.Controls.DataGrid Then
                CType(dgPos, Microsoft.Windows.Controls.DataGrid).Foreground = Brushes.Black
                AddHandler CType(dgPos, Microsoft.Windows.Controls.DataGrid).PreviewKeyDown, AddressOf dgPos_PreviewKeyDown
                AddHandler CType(dgPos, Microsoft.Windows.Controls.DataGrid).RowEditEnding, AddressOf dgPos_RowEditEnding
            ElseIf TypeOf dgPos Is ISH.Wpf.Controls.DataGrid Then
                CType(dgPos, ISH.Wpf.Controls.DataGrid).Foreground = Brushes.Black
                AddHandler CType(dgPos, ISH.Wpf.Controls.DataGrid).PreviewKeyDown, AddressOf dgPos_PreviewKeyDown
                AddHandler CType(dgPos, ISH.Wpf.Controls.DataGrid).RowEditEnding, AddressOf dgPos_RowEditEnding
            End If
        End If

        LayoutRoot.Children.Add(m_Edit)
    End Sub

    ''' <summary>
    ''' Loads a form by its edit ID, ignoring any Bereich.
    ''' </summary>
    Public Sub New(ds As ISHDataSource, EditID%, InstanceID As System.Guid)
        InitializeComponent()

        m_DataSource = ds

        m_Edit = GetEditControlByID(EditID, InstanceID)
        Dim subGrid As System.Windows.Controls.Control = m_Edit.FindName("dgSub")
        If subGrid IsNot Nothing Then
            subGrid.Foreground = Brushes.Black
        End If

        dgPos = CType(m_Edit.FindName("dgPos"), FrameworkElement)

        If dgPos IsNot Nothing Then
            If TypeOf dgPos Is Microsoft.Windows.Controls.DataGrid Then
                CType(dgPos, Microsoft.Windows.Controls.DataGrid).Foreground = Brushes.Black
                AddHandler CType(dgPos, Microsoft.Windows.Controls.DataGrid).PreviewKeyDown, AddressOf dgPos_PreviewKeyDown
                AddHandler CType(dgPos, Microsoft.Windows.Controls.DataGrid).RowEditEnding, AddressOf dgPos_RowEditEnding
            ElseIf TypeOf dgPos Is ISH.Wpf.Controls.DataGrid Then
                CType(dgPos, ISH.Wpf.Controls.DataGrid).Foreground = Brushes.Black
                AddHandler CType(dgPos, ISH.Wpf.Controls.DataGrid).PreviewKeyDown, AddressOf dgPos_PreviewKeyDown
                AddHandler CType(dgPos, ISH.Wpf.Controls.DataGrid).RowEditEnding, AddressOf dgPos_RowEditEnding
            End If
        End If

        LayoutRoot.Children.Add(m_Edit)
    End Sub

    ''' <summary>
    ''' The "EditID__" prefix keeps these keys apart from Bereich keys; EditID 7 with Guid g gives
    ''' "EditID__7__g". This path, unlike the Bereich one, leaves line breaks in the XAML.
    ''' </summary>
    Private Function GetEditControlByID(EditID%, InstanceID As System.Guid) As FrameworkElement
        Dim key$ = "EditID__" & EditID & "__" & InstanceID.ToString
        Dim xaml$ = ISH.BLL.FMAuftragsverwaltung.GetEditXamlByID(m_DataSource, EditID)
        Return GetEditControl(key, xaml)
    End Function

    ''' <summary>
    ''' Example: BereichID 12, SubAuftrag, Guid g. If the Bereich's "SubAuftragEdit" ID is positive
    ''' and its XAML is not empty, the key is "12__g__SubAuftragEdit". Otherwise the Bereich XAML is
    ''' used under "12__g". The suffix keeps the two forms of one Bereich from sharing a cache slot.
    ''' </summary>
    Private Function GetEditControl(BereichID%, InstanceID As System.Guid, Optional EditType As AuftragEditType = AuftragEditType.Auftrag) As FrameworkElement
        Dim key$ = BereichID & "__" & InstanceID.ToString
        Dim xaml$ = ""
        Select Case EditType
            Case AuftragEditType.SubAuftrag
                Dim EditID As Integer = ISH.BLL.FMAuftragsverwaltung.GetBereichAssignedKey(m_DataSource, "SubAuftragEdit", "ID", BereichID)
                If EditID > 0 Then
                    xaml = ISH.BLL.FMAuftragsverwaltung.GetEditXamlByID(m_DataSource, EditID)
                    If xaml <> String.Empty Then
                        key &= "__SubAuftragEdit"
                    End If
                End If
        End Select
        If xaml = String.Empty Then
            ' Only CR-LF pairs become spaces; lone CR or LF characters stay.
            xaml = ISH.BLL.FMAuftragsverwaltung.GetEditXamlFromBereich(m_DataSource, BereichID).Replace(vbCrLf, " ")
        End If

        Return GetEditControl(key, xaml)
    End Function

    ''' <summary>
    ''' Normalises the XAML and then returns the cached element for the key, parsing a new one when
    ''' none is cached or the text has changed.
    ''' </summary>
    Private Function GetEditControl(key$, xaml$) As FrameworkElement
        ' Replace hits every "xmlns=" in the text, so each element declaring a default namespace
        ' also gets the ishwpf prefix. This runs only when that exact declaration is not already
        ' present.
        If Not xaml.Contains("xmlns:ishwpf=""clr-namespace:ISH.Wpf.Controls;assembly=ISH.Wpf.Controls""") Then
            xaml = xaml.Replace("xmlns=", "xmlns:ishwpf=""clr-namespace:ISH.Wpf.Controls;assembly=ISH.Wpf.Controls"" xmlns=")
        End If
        If Not xaml.Contains("xmlns:ishwpfprim=""clr-namespace:ISH.Wpf.Controls.Primitives;assembly=ISH.Wpf.Controls""") Then
            xaml = xaml.Replace("xmlns=", "xmlns:ishwpfprim=""clr-namespace:ISH.Wpf.Controls.Primitives;assembly=ISH.Wpf.Controls"" xmlns=")
        End If
        ' Moves the wpftk grid and three column types to the ishwpf controls. These are substring
        ' replacements, so any other tag beginning with "wpftk:DataGrid" is renamed too; this is
        ' why dgPos may be the ISH grid.
        xaml = xaml.Replace("wpftk:DataGrid", "ishwpf:DataGrid")
        xaml = xaml.Replace("wpftk:ExtendedTextBoxColumn", "ishwpf:ExtendedTextBoxColumn")
        xaml = xaml.Replace("wpftk:FixedComboBoxColumn", "ishwpf:FixedComboBoxColumn")
        xaml = xaml.Replace("wpftk:DateColumn", "ishwpf:DateColumn")

        ' Changed XAML replaces the entry with a freshly parsed element, and the old element stays
        ' wherever it was. Unchanged XAML reuses the element and detaches it from its parent,
        ' which the cast expects to be a Panel.
        If m_Controls.ContainsKey(key) Then
            If m_Controls.Item(key).Xaml <> xaml Then
                m_Controls.Item(key) = New EditControl(xaml, System.Windows.Markup.XamlReader.Parse(xaml))
            Else
                If m_Controls.Item(key).Control.Parent IsNot Nothing Then
                    CType(m_Controls.Item(key).Control.Parent, Panel).Children.Remove(m_Controls.Item(key).Control)
                End If
            End If
        Else
            m_Controls.Add(key, New EditControl(xaml, System.Windows.Markup.XamlReader.Parse(xaml)))
        End If

        Return m_Controls.Item(key).Control
    End Function

    ''' <summary>
    ''' Recursive walk from m_Edit. An element is visited only if it is enabled or already has an
    ''' IsEnabled binding, so a disabled, unbound element and everything under it is skipped. Both
    ''' bindings read "Auftrag2Edit" from the DataContext current at the time of the call.
    ''' </summary>
    Private Sub RunVisualTree(element As FrameworkElement)
        If element.GetBindingExpression(IsEnabledProperty) IsNot Nothing OrElse element.IsEnabled Then

            Dim bEnabled As New Binding("Auftrag2Edit")
            bEnabled.Converter = m_EditableConverter
            bEnabled.ConverterParameter = element
            bEnabled.Source = Me.DataContext

            Dim bReadOnly As New Binding("Auftrag2Edit")
            bReadOnly.Converter = m_ReadOnlyConverter
            bReadOnly.ConverterParameter = element
            bReadOnly.Source = Me.DataContext

            ' A MultiPersonSelector gets only the IsEnabled binding, and its content is not
            ' walked.
            If TypeOf element Is MultiPersonSelector Then
                CType(element, MultiPersonSelector).SetBinding(IsEnabledProperty, bEnabled)
                Exit Sub
            End If

            ' Splitters are left unbound so they stay usable.
            If TypeOf element Is System.Windows.Controls.GridSplitter Then Exit Sub
            ' The user control is handled through its named parts: both grids get the read-only
            ' binding, both buttons the enabled binding, and its tree is not walked further.
            If TypeOf element Is ucPositionsSubAuftraege Then
                Dim c As ucPositionsSubAuftraege = element
                c.dgPos.SetBinding(ISH.Wpf.Controls.DataGrid.IsReadOnlyProperty, bReadOnly)
                c.dgSub.SetBinding(ISH.Wpf.Controls.DataGrid.IsReadOnlyProperty, bReadOnly)
                c.btnRechn.SetBinding(IsEnabledProperty, bEnabled)
                c.btnNewSub.SetBinding(IsEnabledProperty, bEnabled)
                Exit Sub
            End If
            ' Panels bind nothing themselves; only their children are visited.
            If TypeOf element Is Panel Then
                If CType(element, Panel).Children.Count > 0 Then
                    For Each child As FrameworkElement In CType(element, Panel).Children
                        RunVisualTree(child)
                    Next
                End If
            ElseIf (TypeOf element Is ContentControl) AndAlso (TypeOf element Is Button = False) AndAlso (TypeOf element Is CheckBox = False) Then
                ' Buttons and check boxes skip this branch and fall through to the Else, where
                ' they get the IsEnabled binding. Other content controls are only descended into
                ' when their content is a FrameworkElement; text content ends the walk here.
                If CType(element, ContentControl).Content Is Nothing Then Return

                If (TypeOf CType(element, ContentControl).Content Is FrameworkElement) Then
                    RunVisualTree(CType(CType(element, ContentControl).Content, FrameworkElement))
                End If
            Else
                Dim prop As DependencyProperty = Nothing
                Dim b As Binding = Nothing

                Dim elementType As Type = element.GetType
                ' Matches the exact runtime type, so a subclass of TextBox or of either DataGrid
                ' goes to Case Else and is bound on IsEnabled. Grids are switched on and made
                ' read-only rather than disabled.
                Select Case elementType
                    Case GetType(Microsoft.Windows.Controls.DataGrid), GetType(ISH.Wpf.Controls.DataGrid)
                        prop = If(TypeOf element Is Microsoft.Windows.Controls.DataGrid, Microsoft.Windows.Controls.DataGrid.IsReadOnlyProperty, ISH.Wpf.Controls.DataGrid.IsReadOnlyProperty)
                        b = bReadOnly
                        element.IsEnabled = True
                    Case GetType(System.Windows.Controls.TextBox)
                        prop = System.Windows.Controls.Primitives.TextBoxBase.IsReadOnlyProperty
                        b = bReadOnly
                    Case Else
                        prop = UIElement.IsEnabledProperty
                        b = bEnabled
                End Select
                ' The binding is set unless all three hold: it is a read-only binding, the
                ' property is already True, and an existing binding uses the current DataContext
                ' as its source. Example: a TextBox already read-only through a binding to the
                ' same view model is left alone; after DataContext changes, o.Source differs and
                ' it is bound again. IsEnabled bindings are always reapplied.
                Dim o As Binding = BindingOperations.GetBinding(element, prop)
                If b IsNot bReadOnly OrElse element.GetValue(prop) <> True OrElse (o Is Nothing OrElse o.Source IsNot Me.DataContext) Then
                    element.SetBinding(prop, b)
                End If
            End If
        End If
    End Sub
#End Region

#Region ">>> Set StartUpFocus"
    ''' <summary>
    ''' Gives focus to "txtTitelKurz" when the form defines it; otherwise nothing happens.
    ''' </summary>
    Public Sub SetStartupFocus()
        Dim txt As TextBox = m_Edit.FindName("txtTitelKurz")
        If txt IsNot Nothing Then txt.Focus()
    End Sub
#End Region

    ''' <summary>
    ''' Reads the selected row from dgPos rather than from sender, and acts only when that row is a
    ''' DataRowView.
    ''' </summary>
    Private Sub dgPos_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim Entry As Object = Nothing
        If TypeOf dgPos Is Microsoft.Windows.Controls.DataGrid Then
            Entry = CType(dgPos, Microsoft.Windows.Controls.DataGrid).SelectedItem
        ElseIf TypeOf dgPos Is ISH.Wpf.Controls.DataGrid Then
            Entry = CType(dgPos, ISH.Wpf.Controls.DataGrid).SelectedItem
        End If

        Dim Rowview As DataRowView = TryCast(Entry, DataRowView)

        If Rowview IsNot Nothing Then
            ' Escape is always marked handled, so the grid's own Escape handling never runs. A row
            ' not in edit mode is left as it is; a row in edit mode is cancelled only after the
            ' user confirms.
            If e.Key = Key.Escape Then
                e.Handled = True
                If Rowview.IsEdit Then
                    ' The flag is set before MsgBox and cleared on both answers, before CancelEdit
                    ' runs.
                    m_OpeningMsgBox = True
                    If MsgBox("Wollen Sie die Bearbeitung dieser Position wirklich abbrechen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Auftrag...") = MsgBoxResult.No Then
                        m_OpeningMsgBox = False
                        Return
                    Else
                        m_OpeningMsgBox = False
                        If TypeOf dgPos Is ISH.Wpf.Controls.DataGrid Then
                            CType(dgPos, ISH.Wpf.Controls.DataGrid).CancelEdit(ISH.Wpf.Controls.DataGridEditingUnit.Row)
                        ElseIf TypeOf dgPos Is Microsoft.Windows.Controls.DataGrid Then
                            CType(dgPos, Microsoft.Windows.Controls.DataGrid).CancelEdit(Microsoft.Windows.Controls.DataGridEditingUnit.Row)
                        End If
                    End If
                End If
            ElseIf e.Key = Key.Delete Then

                ' Acts only when a cell itself has focus, not an editor inside it. Marking the key
                ' handled on "No" stops the grid from deleting the row; on "Yes" the grid's own
                ' Delete handling goes ahead.
                If TypeOf Keyboard.FocusedElement Is ISH.Wpf.Controls.DataGridCell OrElse TypeOf Keyboard.FocusedElement Is Microsoft.Windows.Controls.DataGridCell Then
                    ' Detached or Added rows were never saved, so they get the plain question;
                    ' other row states get the warning that the position is already saved.
                    If Rowview.Row.RowState = DataRowState.Detached OrElse Rowview.Row.RowState = DataRowState.Added Then
                        If MsgBox("Wollen Sie diese Position wirklich löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Auftrag...") = MsgBoxResult.No Then
                            e.Handled = True
                        End If
                    Else
                        If MsgBox("Diese Position wurde bereits gespeichert. Wollen Sie sie wirklich löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Auftrag...") = MsgBoxResult.No Then
                            e.Handled = True
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Overload for the Microsoft grid's argument type; the ISH grid uses the one below.
    ''' </summary>
    Private Sub dgPos_RowEditEnding(sender As Object, e As Microsoft.Windows.Controls.DataGridRowEditEndingEventArgs)
        If m_OpeningMsgBox Then
            e.Cancel = True
        End If
    End Sub

    Private Sub dgPos_RowEditEnding(sender As Object, e As ISH.Wpf.Controls.DataGridRowEditEndingEventArgs)
        If m_OpeningMsgBox Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' A null DataContext does nothing, and earlier bindings stay in place. The view model must be
    ''' an AuftragEditViewModel; only an ISH grid is passed to it, and the walk then rebinds every
    ''' control to the new DataContext.
    ''' </summary>
    Private Sub AuftragEdit_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If Me.DataContext IsNot Nothing Then
            If TypeOf dgPos Is ISH.Wpf.Controls.DataGrid Then
                Dim vmodel As AuftragEditViewModel = Me.DataContext
                vmodel.SubPosDataGrid = TryCast(dgPos, ISH.Wpf.Controls.DataGrid)
            End If
            RunVisualTree(m_Edit)

        End If
    End Sub

    Private Sub m_Edit_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles m_Edit.DataContextChanged
    End Sub

    Private Sub dgPos_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles dgPos.DataContextChanged

    End Sub

    Private Sub dgPos_Loaded(sender As Object, e As RoutedEventArgs) Handles dgPos.Loaded

    End Sub

    Private Sub dgPos_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles dgPos.MouseDown

    End Sub

    ''' <summary>
    ''' Attaches the grid handlers again after Unloaded removed them. They are removed first, so
    ''' the first load does not attach them twice.
    ''' </summary>
    Private Sub AuftragEdit_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' TypeOf Nothing is False, so without a grid nothing happens; removing a handler that is
        ' not attached has no effect.
        If TypeOf dgPos Is Microsoft.Windows.Controls.DataGrid Then
            RemoveHandler CType(dgPos, Microsoft.Windows.Controls.DataGrid).PreviewKeyDown, AddressOf dgPos_PreviewKeyDown
            RemoveHandler CType(dgPos, Microsoft.Windows.Controls.DataGrid).RowEditEnding, AddressOf dgPos_RowEditEnding
            AddHandler CType(dgPos, Microsoft.Windows.Controls.DataGrid).PreviewKeyDown, AddressOf dgPos_PreviewKeyDown
            AddHandler CType(dgPos, Microsoft.Windows.Controls.DataGrid).RowEditEnding, AddressOf dgPos_RowEditEnding
        ElseIf TypeOf dgPos Is ISH.Wpf.Controls.DataGrid Then
            RemoveHandler CType(dgPos, ISH.Wpf.Controls.DataGrid).PreviewKeyDown, AddressOf dgPos_PreviewKeyDown
            RemoveHandler CType(dgPos, ISH.Wpf.Controls.DataGrid).RowEditEnding, AddressOf dgPos_RowEditEnding
            AddHandler CType(dgPos, ISH.Wpf.Controls.DataGrid).PreviewKeyDown, AddressOf dgPos_PreviewKeyDown
            AddHandler CType(dgPos, ISH.Wpf.Controls.DataGrid).RowEditEnding, AddressOf dgPos_RowEditEnding
        End If
    End Sub

    ''' <summary>
    ''' The form element comes from the shared cache and can outlive this control. Removing the
    ''' handlers stops a reused grid from calling back into this instance; Loaded attaches them
    ''' again.
    ''' </summary>
    Private Sub AuftragEdit_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Besides unhooking, the grid's text is set back to black before the element can be reused
        ' by another instance.
        If dgPos IsNot Nothing Then
            If TypeOf dgPos Is Microsoft.Windows.Controls.DataGrid Then
                CType(dgPos, Microsoft.Windows.Controls.DataGrid).Foreground = Brushes.Black
                RemoveHandler CType(dgPos, Microsoft.Windows.Controls.DataGrid).PreviewKeyDown, AddressOf dgPos_PreviewKeyDown
                RemoveHandler CType(dgPos, Microsoft.Windows.Controls.DataGrid).RowEditEnding, AddressOf dgPos_RowEditEnding
            ElseIf TypeOf dgPos Is ISH.Wpf.Controls.DataGrid Then
                CType(dgPos, ISH.Wpf.Controls.DataGrid).Foreground = Brushes.Black
                RemoveHandler CType(dgPos, ISH.Wpf.Controls.DataGrid).PreviewKeyDown, AddressOf dgPos_PreviewKeyDown
                RemoveHandler CType(dgPos, ISH.Wpf.Controls.DataGrid).RowEditEnding, AddressOf dgPos_RowEditEnding
            End If
        End If
    End Sub

End Class
