''' <summary>
''' Builds its XAML-defined content on construction and adds no behavior of its own.
''' </summary>
Class Main

    Public Sub New()

        Me.InitializeComponent()

    End Sub

    Private Sub Main_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged


    End Sub

End Class
