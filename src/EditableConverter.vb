' Decides whether a control bound to an order row may be edited, and returns a Boolean. The row
' arrives as the value and the control as ConverterParameter. Any other input falls through to the
' shared CanWrite, so CanWrite and GroupLevel must be set before bindings evaluate. Checks run in
' this fixed order: button command exceptions, element-assignment lock, the creator-only rule at
' level 700, the print checkbox, then the closed and printed locks read from the control's
' LockStates value.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' Steuerung des ReadOnlyStatus in Abhängigkeit vom Status
''' </summary>
Public Class EditableConverter
    Inherits ISH.BLL.DataConverterBase
    Implements IValueConverter

#Region "Properties"

    Shared Property CanWrite As Boolean
    Shared Property GroupLevel As Integer

#End Region

    ''' <summary>
    ''' Caches the closed flag per status number, shared by all instances and never cleared. Each
    ''' status is therefore looked up only once per process.
    ''' </summary>
    Shared m_ATVStates As New Dictionary(Of Integer, Boolean)

    Public Overridable Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If TypeOf parameter Is FrameworkElement AndAlso TypeOf value Is DataRowView Then
            Dim ctl As FrameworkElement = parameter
            Dim dr As DataRowView = value
            ' m_ds comes from DataConverterBase and is loaded lazily on the first conversion.
            If m_ds Is Nothing Then m_ds = ISH.XMLStructure.XMLProject.ActiveProject.GetDataSource(My.Settings.DataSource)
            Dim AuftragsID As Integer
            Dim StatusNum As Integer?
            Dim IsPrinted As Boolean
            Dim CRUID As Integer
            Dim IsClosed As Boolean?
            ' A row without an ID is always editable, even when CanWrite is False.
            If IsDBNull(dr.Item("ID")) Then Return True
            AuftragsID = dr.Item("ID")
            ' A DBNull status becomes 0, so StatusNum is never Nothing and the cache lookup always
            ' runs.
            StatusNum = New Integer?(If(IsDBNull(dr.Item("StatusNum")), 0, CType(dr.Item("StatusNum"), Integer)))
            IsClosed = Nothing
            IsPrinted = If(IsDBNull(dr.Item("IsPrinted")), False, CType(dr.Item("IsPrinted"), Boolean))
            CRUID = If(IsDBNull(dr.Item("CRUID")), 0, CType(dr.Item("CRUID"), Integer))

            'Status? ClosedStates ermitteln (Caching)
            If StatusNum IsNot Nothing Then
                If Not m_ATVStates.ContainsKey(StatusNum) Then
                    m_ATVStates.Add(StatusNum, ISH.BLL.FMAuftragsverwaltung.IsClosedState(m_ds, StatusNum))
                End If
                IsClosed = m_ATVStates(StatusNum)
            End If


            If TypeOf ctl Is System.Windows.Controls.Button Then
                Dim be As BindingExpression = ctl.GetBindingExpression(System.Windows.Controls.Button.CommandProperty)
                If be IsNot Nothing AndAlso be.ParentBinding IsNot Nothing AndAlso be.ParentBinding.Path IsNot Nothing Then
                    Dim bindingtext As String = be.ParentBinding.Path.Path.ToLower
                    ' Save commands are allowed only at GroupLevel 200 or lower. Cancel, print and
                    ' documents commands stay enabled whatever the order state or CanWrite. At
                    ' level 300, a save binding falls through to the later checks.
                    If (bindingtext Like "commandsave*" AndAlso GroupLevel <= 200) OrElse bindingtext = "commandcancel" OrElse bindingtext Like "*commandprint*" OrElse bindingtext Like "*commanddocuments*" Then
                        Return True
                    End If
                End If
                ' The select and clear element buttons are disabled once the order has an
                ' assignment whose KEY is "MTID".
                If ctl.Name.ToLower = "cmdselectelement" OrElse ctl.Name.ToLower = "cmdclearelement" Then
                    Dim tbl As DataTable = ISH.BLL.FMAuftragsverwaltung.GetAssigns(m_ds, dr.Item("ID"))
                    If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
                        For Each tr As DataRow In tbl.Rows
                            If tr.Item("KEY").ToString = "MTID" Then
                                Return False
                            End If
                        Next
                    End If
                End If
            End If
            ' At level 700, only the row's creator may edit individual controls. UserControl and
            ' Panel are exempt so that containers stay enabled and their children decide for
            ' themselves.
            If GroupLevel = 700 AndAlso CRUID <> ISHPlugIn.LROOESecurityProvider.CurrentUser.ID AndAlso Not TypeOf ctl Is UserControl AndAlso Not TypeOf ctl Is Panel Then Return False
            If TypeOf ctl Is System.Windows.Controls.CheckBox Then
                Dim be As BindingExpression = ctl.GetBindingExpression(System.Windows.Controls.CheckBox.IsCheckedProperty)
                If be IsNot Nothing AndAlso be.ParentBinding.Path.Path.ToLower Like "*isprinted*" Then
                    ' The IsPrinted checkbox is editable only at level 100 or lower with write
                    ' rights, and this applies regardless of the closed or printed state.
                    Return GroupLevel <= 100 And CanWrite
                End If
            End If
            ' The control's LockStates text is searched for "Closed" and "Printed" below.
            Dim LockState As String = ctl.GetValue(AuftragEdit.LockStatesProperty)

            ' The closed lock takes precedence over the printed one.
            If IsClosed Then
                If TypeOf ctl Is ComboBox Then
                    Dim binding As BindingExpression = ctl.GetBindingExpression(System.Windows.Controls.ComboBox.SelectedValueProperty)
                    If binding Is Nothing Then binding = ctl.GetBindingExpression(System.Windows.Controls.ComboBox.TextProperty)
                    If binding IsNot Nothing Then
                        ' A status combobox stays editable at level 200 or lower, so a closed
                        ' order's status can still be changed. Every other bound combobox is
                        ' locked.
                        If binding.ParentBinding.Path.Path.ToLower Like "*status*" Then
                            Return GroupLevel <= 200 And CanWrite
                        Else
                            Return False
                        End If
                    End If
                End If
                Return Not LockState.Contains("Closed") And CanWrite
            ElseIf IsPrinted Then
                Return Not LockState.Contains("Printed") And CanWrite
            End If
        End If
        ' This is reached for values that are not rows, parameters that are not controls, and
        ' open, unprinted orders.
        Return CanWrite
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
