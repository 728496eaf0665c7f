' Stand-in for the filtered combo box base class of the "RKVView.BLL" assembly (namespace
' TORTERIO.BLL): the members that the Auftrag.Core FilteredComboBox and its users need.
Option Strict On

Imports System.Collections
Imports System.Windows.Controls

Namespace TORTERIO.BLL

    ''' <summary>
    ''' A user control around a combo box that a derived control supplies through
    ''' InternalComboBox. The list properties hand on to that combo box; while it is missing, reads
    ''' give Nothing or -1 and writes are ignored.
    ''' </summary>
    Public Class BaseFilteredComboBox
        Inherits UserControl

        ''' <summary>Raised (with this control as sender) when the derived control calls RaiseSelectionChanged.</summary>
        Public Event SelectionChanged As SelectionChangedEventHandler

        Public Overridable ReadOnly Property InternalComboBox As ComboBox
            Get
                Return Nothing
            End Get
        End Property

        Protected Sub RaiseSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            RaiseEvent SelectionChanged(Me, e)
        End Sub

        ''' <summary>The derived control's search; the base does nothing.</summary>
        Protected Overridable Sub Search_Click()
        End Sub

        Public Property ItemsSource As IEnumerable
            Get
                Return If(InternalComboBox Is Nothing, Nothing, InternalComboBox.ItemsSource)
            End Get
            Set(value As IEnumerable)
                If InternalComboBox IsNot Nothing Then InternalComboBox.ItemsSource = value
            End Set
        End Property

        Public Property SelectedValue As Object
            Get
                Return If(InternalComboBox Is Nothing, Nothing, InternalComboBox.SelectedValue)
            End Get
            Set(value As Object)
                If InternalComboBox IsNot Nothing Then InternalComboBox.SelectedValue = value
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return If(InternalComboBox Is Nothing, -1, InternalComboBox.SelectedIndex)
            End Get
            Set(value As Integer)
                If InternalComboBox IsNot Nothing Then InternalComboBox.SelectedIndex = value
            End Set
        End Property

        Public Property SelectedValuePath As String
            Get
                Return If(InternalComboBox Is Nothing, Nothing, InternalComboBox.SelectedValuePath)
            End Get
            Set(value As String)
                If InternalComboBox IsNot Nothing Then InternalComboBox.SelectedValuePath = value
            End Set
        End Property

        Public Property DisplayMemberPath As String
            Get
                Return If(InternalComboBox Is Nothing, Nothing, InternalComboBox.DisplayMemberPath)
            End Get
            Set(value As String)
                If InternalComboBox IsNot Nothing Then InternalComboBox.DisplayMemberPath = value
            End Set
        End Property

    End Class

End Namespace
