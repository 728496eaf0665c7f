''' <summary>
''' Holds a XAML string together with a framework element, both set by the constructor and
''' replaceable afterwards.
''' </summary>
Public Class EditControl

    Public Property Xaml As String

    Public Property Control As FrameworkElement

    Public Sub New(Xaml As String, Control As FrameworkElement)
        Me.Xaml = Xaml
        Me.Control = Control
    End Sub

End Class
