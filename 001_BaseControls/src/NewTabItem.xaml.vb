' A tab-strip item that holds an add button. A click on the button named btnNewTab, caught as a
' bubbling ButtonBase.Click, is raised again as the item's own bubbling NewTab routed event. The
' item itself is the source. RemovableTabControl listens for that event and raises its own NewTab,
' and it reads IsSelectable to decide whether the item may stay selected.
Imports System.Windows
Imports System.Windows.Controls

Partial Friend Class NewTabItem
    Inherits TabItem

    Public Shared Shadows ReadOnly NewTabEvent As RoutedEvent = EventManager.RegisterRoutedEvent("NewTab", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(NewTabItem))
    Private mIsSelectable As Boolean = True

    ''' <summary>
    ''' The template for the add button, held as a dependency property.
    ''' </summary>
    Public Shared ReadOnly AddButtonTemplateProperty As DependencyProperty = DependencyProperty.Register("AddButtonTemplate", GetType(ControlTemplate), GetType(NewTabItem))

    Public Custom Event NewTab As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            Me.AddHandler(NewTabEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            Me.RemoveHandler(NewTabEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event
    Public Property AddButtonTemplate As ControlTemplate
        Get
            Return Me.GetValue(AddButtonTemplateProperty)
        End Get
        Set(value As ControlTemplate)
            Me.SetValue(AddButtonTemplateProperty, value)
            ' Only assignments through this CLR setter copy the template onto btnNewTab.
            btnNewTab.Template = Me.AddButtonTemplate
        End Set
    End Property
    ''' <summary>
    ''' Plain field, not a dependency property; RemovableTabControl reads it when the selection
    ''' lands on this item.
    ''' </summary>
    Public Property IsSelectable As Boolean
        Get
            Return mIsSelectable
        End Get
        Set(value As Boolean)
            mIsSelectable = value
        End Set
    End Property
    Public Sub New()
        InitializeComponent()
        ' The handler is attached on the item itself, so clicks from any button inside it arrive
        ' here and the handler's sender is this item.
        Me.AddHandler(Primitives.ButtonBase.ClickEvent, New RoutedEventHandler(AddressOf Button_Click))
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Dim clickedButton As Button = TryCast(e.OriginalSource, Button)
        If clickedButton IsNot Nothing Then
            ' Other buttons inside the item are ignored; only the name btnNewTab raises NewTab.
            Select Case clickedButton.Name
                Case "btnNewTab"
                    Me.RaiseEvent(New RoutedEventArgs(NewTabEvent, sender))
            End Select
        End If
    End Sub

End Class
