Imports System.ComponentModel
Imports System.Windows.Controls
Imports DOX.Framework.Core

Partial Public Class DataHistory
    Inherits UserControl
    Implements IDialogUIPart

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' This handler is empty, so this part never cancels a closing dialog.
    ''' </summary>
    Public Sub DialogClosing(sender As Object, e As CancelEventArgs) Implements IDialogUIPart.DialogClosing

    End Sub

    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK
    Public Property DialogResult As Nullable(Of Boolean) Implements IDialogUIPart.DialogResult
    Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
        Get
            Return Me.DataContext
        End Get
        Set(value As Object)
            Me.DataContext = value
        End Set
    End Property
    Public Event CloseDialog As EventHandler Implements IDialogUIPart.CloseDialog

    Private Sub DataGrid_AutoGeneratingColumn(sender As Object, e As ISH.Wpf.Controls.DataGridAutoGeneratingColumnEventArgs)
        If e.Column.Header.ToString.ToLower = "updatedate" Then
            e.Cancel = True
        End If
    End Sub
End Class
