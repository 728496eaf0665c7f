' A dialog whose save click sets DialogResult to True and closes it, after which the caller reads
' the typed text from Text.
Imports System.Windows

''' <summary>
''' Interaction logic for NewKatWindow.xaml
''' </summary>
Partial Public Class NewKatWindow

    Public Sub New()

        InitializeComponent()

    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs)

        DialogResult = True
        Me.Close()

    End Sub

    Public ReadOnly Property Text As String
        Get
            Return txtKat.Text
        End Get
    End Property

End Class
