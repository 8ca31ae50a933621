' Provides a hyperlink-style button that turns to a clicked colour once used and remembers visited
' links across instances. The links are remembered as absolute URI strings in the shared
' LinkButtonMng list. The AlreadyClicked setter is the only place that writes to that list and
' changes Foreground. Three places read the list and mark the button as clicked on a match: the
' Hyperlink setter, the Loaded handler and a click. All list access is skipped when
' GlobalLinkManagement is False.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Media

Public Class LinkButton

    ''' <summary>
    ''' The same brush instance is reused, so the reference check in the AlreadyClicked setter can
    ''' tell whether it is already applied.
    ''' </summary>
    Private mClickedBrush As Brush = CType((New BrushConverter).ConvertFromString("#FF5127B4"), SolidColorBrush)

    ' LINK RELATED ############################################
    Public Shared ReadOnly HyperlinkProperty As DependencyProperty =
      DependencyProperty.Register("Hyperlink", GetType(Uri), GetType(LinkButton))
    Public Shared ReadOnly DisplayTextProperty As DependencyProperty =
      DependencyProperty.Register("DisplayText", GetType(String), GetType(LinkButton))
    Public Property Hyperlink() As Uri
        Get
            Return CType(GetValue(HyperlinkProperty), Uri)
        End Get
        Set(ByVal value As Uri)
            SetValue(HyperlinkProperty, value)
            ' This only ever sets AlreadyClicked to True; pointing the button at an unvisited URI
            ' leaves the current flag as it is.
            If GlobalLinkManagement AndAlso Hyperlink IsNot Nothing AndAlso LinkButtonMng.LstAlreadyClicked.Contains(Hyperlink.AbsoluteUri) Then AlreadyClicked = True
        End Set
    End Property
    Public Property DisplayText() As String
        Get
            Return CType(GetValue(DisplayTextProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(DisplayTextProperty, value)
        End Set
    End Property

    Private mCanChangeColor As Boolean = True
    Public Property CanChangeColor() As Boolean
        Get
            Return mCanChangeColor
        End Get
        Set(ByVal value As Boolean)
            mCanChangeColor = value
        End Set
    End Property
    Private mAlreadyClicked As Boolean = False
    Public Property AlreadyClicked() As Boolean
        Get
            Return mAlreadyClicked
        End Get
        Set(ByVal value As Boolean)
            ' When CanChangeColor is False the whole setter is a no-op, so the flag, the shared
            ' list and the colour all stay frozen; an unchanged value also skips the work.
            If mCanChangeColor And mAlreadyClicked <> value Then
                mAlreadyClicked = value
                If mAlreadyClicked Then
                    ' The Contains check keeps each URI in the list at most once.
                    If GlobalLinkManagement AndAlso Hyperlink IsNot Nothing AndAlso Not LinkButtonMng.LstAlreadyClicked.Contains(Hyperlink.AbsoluteUri) Then LinkButtonMng.LstAlreadyClicked.Add(Hyperlink.AbsoluteUri)
                    If Foreground IsNot mClickedBrush Then Foreground = mClickedBrush
                Else
                    If GlobalLinkManagement AndAlso Hyperlink IsNot Nothing AndAlso LinkButtonMng.LstAlreadyClicked.Contains(Hyperlink.AbsoluteUri) Then LinkButtonMng.LstAlreadyClicked.Remove(Hyperlink.AbsoluteUri)
                    If Foreground IsNot Brushes.Blue Then Foreground = Brushes.Blue
                End If
            End If
        End Set
    End Property

    Protected Overrides Sub OnClick()
        ' Marks the link as visited before the base raises Click.
        If Not mAlreadyClicked Then AlreadyClicked = True
        MyBase.OnClick()
    End Sub

    ''' <summary>
    ''' This defaults to False until the constructor sets it to True; setting it False later cuts
    ''' this button off from the shared list in both directions.
    ''' </summary>
    Public Property GlobalLinkManagement As Boolean

    ' CONSTRUCTOR #############################################
    Public Sub New()
        ' This call is required by the designer.
        Me.InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        GlobalLinkManagement = True
    End Sub

    Private Sub LinkButton_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Checking again on load picks up URIs that other buttons added to the list after this
        ' Hyperlink was assigned.
        If GlobalLinkManagement AndAlso Hyperlink IsNot Nothing AndAlso LinkButtonMng.LstAlreadyClicked.Contains(Hyperlink.AbsoluteUri) Then AlreadyClicked = True
    End Sub
End Class
