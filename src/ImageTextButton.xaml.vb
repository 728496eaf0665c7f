''' <summary>
''' A button whose image path, text, orientation and text visibility are dependency properties, so
''' styles, templates and bindings can read and set them. ShowButtonText is a convenience flag whose
''' CLR setter also writes TextVisibility, collapsing the text when it is False. XAML and bindings
''' assign dependency properties through SetValue without calling the CLR setter. The Loaded handler
''' therefore reassigns ShowButtonText to itself, so the setter runs once and TextVisibility matches
''' whatever value markup supplied.
''' </summary>
Class ImageTextButton

    Inherits Button


    Public Shared ImageProperty As DependencyProperty =
            DependencyProperty.Register("Image", GetType(String), GetType(ImageTextButton))


    Public Shared TextProperty As DependencyProperty =
           DependencyProperty.Register("Text", GetType(String), GetType(ImageTextButton))

    ''' <summary>
    ''' Defaults to Vertical whenever nothing else assigns an orientation.
    ''' </summary>
    Public Shared OrientationProperty As DependencyProperty =
          DependencyProperty.Register("Orientation", GetType(Orientation), GetType(ImageTextButton), New PropertyMetadata(Orientation.Vertical))

    ''' <summary>
    ''' Defaults to True, which agrees with the Visible default of TextVisibility, so both are
    ''' consistent before any setter runs.
    ''' </summary>
    Public Shared ShowButtonTextProperty As DependencyProperty =
          DependencyProperty.Register("ShowButtonText", GetType(Boolean), GetType(ImageTextButton), New PropertyMetadata(True))

    Public Shared TextVisibilityProperty As DependencyProperty =
      DependencyProperty.Register("TextVisibility", GetType(Visibility), GetType(ImageTextButton), New PropertyMetadata(Visibility.Visible))

    Public Property Image() As String
        Get
            Return CStr(GetValue(ImageProperty))
        End Get
        Set(value As String)
            SetValue(ImageProperty, value)
        End Set
    End Property

    Public Property Text() As String
        Get
            Return CStr(GetValue(TextProperty))
        End Get
        Set(value As String)
            SetValue(TextProperty, value)
        End Set
    End Property

    Public Property Orientation() As Orientation
        Get
            Return CType(GetValue(OrientationProperty), Orientation)
        End Get
        Set(value As Orientation)
            SetValue(OrientationProperty, value)
        End Set
    End Property

    Public Property ShowButtonText() As Boolean
        Get
            Return GetValue(ShowButtonTextProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowButtonTextProperty, value)
            ' TextVisibility follows ShowButtonText only through this setter. A binding or a
            ' direct SetValue on ShowButtonTextProperty leaves TextVisibility unchanged until the
            ' Loaded handler runs.
            If value = True Then
                TextVisibility = Visibility.Visible
            Else
                TextVisibility = Visibility.Collapsed
            End If
        End Set
    End Property

    Public Property TextVisibility() As Visibility
        Get
            Return GetValue(TextVisibilityProperty)
        End Get
        Set(value As Visibility)
            SetValue(TextVisibilityProperty, value)
        End Set
    End Property

    Public Sub New()

        InitializeComponent()

    End Sub

    Private Sub ImageTextButton_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Self-assignment pushes the current value through the CLR setter. For example,
        ' ShowButtonText set to False in markup makes TextVisibility Collapsed at load.
        ShowButtonText = ShowButtonText
    End Sub
End Class
