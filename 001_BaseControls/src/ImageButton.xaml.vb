Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' The XAML binds to Image and Text through a Button ancestor lookup and draws the image at 24x24
''' to the left of the text.
''' </summary>
Public Class ImageButton

    ''' <summary>
    ''' Registered without metadata, so the default value is Nothing and changes run no callback;
    ''' Text and SubImage below are registered the same way.
    ''' </summary>
    Public Shared ReadOnly ImageProperty As DependencyProperty =
        DependencyProperty.Register("Image", GetType(ImageSource), GetType(ImageButton))

    Public Shared ReadOnly TextProperty As DependencyProperty =
        DependencyProperty.Register("Text", GetType(String), GetType(ImageButton))

    Public Shared ReadOnly SubImageProperty As DependencyProperty =
        DependencyProperty.Register("SubImage", GetType(ImageSource), GetType(ImageButton))

    Public Sub New()
        ' Loads the XAML content, so the child elements and their ancestor bindings only exist
        ' after this call.
        Me.InitializeComponent()

    End Sub

    ''' <summary>
    ''' WPF bindings and styles write through ImageProperty directly and skip this wrapper, so logic
    ''' added to these accessors will not run for them.
    ''' </summary>
    Public Property Image() As ImageSource
        Get
            ' Returns Nothing until a value is set, because the registration gives no default.
            Return CType(GetValue(ImageProperty), ImageSource)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(ImageProperty, value)
        End Set
    End Property

    Public Property SubImage() As ImageSource
        Get
            Return CType(GetValue(SubImageProperty), ImageSource)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(SubImageProperty, value)
        End Set
    End Property

    Public Property Text() As String
        Get
            Return CType(GetValue(TextProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(TextProperty, value)
        End Set
    End Property

End Class
