' Shows one of two images depending on the toggle state by copying ImageChecked or ImageUnchecked
' into the ActualImage dependency property. SetImage does the choosing and is called from three
' places: the constructor, the checked and unchecked overrides, and OnPropertyChanged whenever
' either source image changes. This keeps ActualImage current however the images or the state
' arrive, including images assigned from markup after construction.
Imports System.Windows
Imports System.Windows.Media

Public Class ImageToggleButton
    Public Shared ReadOnly ActualImageProperty As DependencyProperty =
       DependencyProperty.Register("ActualImage", GetType(ImageSource), GetType(ImageToggleButton))

    Public Shared ReadOnly ImageCheckedProperty As DependencyProperty =
       DependencyProperty.Register("ImageChecked", GetType(ImageSource), GetType(ImageToggleButton))

    Public Shared ReadOnly ImageUncheckedProperty As DependencyProperty =
       DependencyProperty.Register("ImageUnchecked", GetType(ImageSource), GetType(ImageToggleButton))
    
    Public Property ActualImage() As ImageSource
        Get
            Return CType(GetValue(ActualImageProperty), ImageSource)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(ActualImageProperty, value)
        End Set
    End Property

    Public Property ImageChecked() As ImageSource
        Get
            Return CType(GetValue(ImageCheckedProperty), ImageSource)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(ImageCheckedProperty, value)
        End Set
    End Property

    Public Property ImageUnchecked() As ImageSource
        Get
            Return CType(GetValue(ImageUncheckedProperty), ImageSource)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(ImageUncheckedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' ActualImageProperty is left out of the test on purpose, so the SetValue inside SetImage does
    ''' not call SetImage again.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        If e.Property Is ImageCheckedProperty Or e.Property Is ImageUncheckedProperty Then
            ' Recomputing here makes a swapped image show at once, without waiting for the next
            ' toggle.
            SetImage()
        End If
        MyBase.OnPropertyChanged(e)
    End Sub

    Sub SetImage()
        ' IIf evaluates both images and returns Object. Only a True IsChecked selects
        ' ImageChecked; False and indeterminate select ImageUnchecked.
        ActualImage = IIf(IsChecked.GetValueOrDefault, ImageChecked, ImageUnchecked)
    End Sub

    ''' <summary>
    ''' The image is updated before the base raises Checked, so handlers already see the new
    ''' ActualImage.
    ''' </summary>
    Protected Overrides Sub OnChecked(e As System.Windows.RoutedEventArgs)
        SetImage()
        MyBase.OnChecked(e)
    End Sub
    Protected Overrides Sub OnUnchecked(e As System.Windows.RoutedEventArgs)
        SetImage()
        MyBase.OnUnchecked(e)
    End Sub


    ''' <summary>
    ''' At this point both images are usually still unset, so ActualImage starts as Nothing; later
    ''' image assignments refresh it through OnPropertyChanged.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetImage()

    End Sub

   
End Class
