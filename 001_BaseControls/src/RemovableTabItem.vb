' A tab item that can show a remove button in its header. Its header template comes from a
' RemoveButtonTemplateSelector, which loads a default template and a remove-button template from
' the BaseControls CommonStyles.xaml resource dictionary and returns one of them by IsRemoveable
' alone. A click on the button named btnRemove is raised as the bubbling Remove event with the tab
' as source; RemovableTabControl handles it to close the tab. Presses on that button skip the
' tab's base mouse-down handling.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class RemovableTabItem
    Inherits TabItem

    Private Const RemoveButtonName As String = "btnRemove"
    ''' <summary>
    ''' Each tab owns its own selector, and so its own loaded copy of the dictionary.
    ''' </summary>
    Private mTemplateSelector As RemoveButtonTemplateSelector = New RemoveButtonTemplateSelector()
    Public Shared ReadOnly RemoveEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Remove", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(RemovableTabItem))
    Public Shared ReadOnly RemoveButtonTemplateProperty As DependencyProperty = DependencyProperty.Register("RemoveButtonTemplate", GetType(ControlTemplate), GetType(RemovableTabItem))
    Public Custom Event Remove As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            Me.AddHandler(RemoveEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            Me.RemoveHandler(RemoveEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Property RemoveButtonTemplate As ControlTemplate
        Get
            Return Me.GetValue(RemoveButtonTemplateProperty)
        End Get
        Set(value As ControlTemplate)
            ' Null values and templates whose TargetType is not Button are dropped without any
            ' change; an accepted value triggers a new header template choice.
            If value IsNot Nothing AndAlso value.TargetType Is GetType(Button) Then
                Me.SetValue(RemoveButtonTemplateProperty, value)
                SelectHeaderTemplate()
            End If
        End Set
    End Property
    Public Property IsRemoveable As Boolean
        Get
            Return mTemplateSelector.IsRemoveable
        End Get
        Set(value As Boolean)
            mTemplateSelector.IsRemoveable = value
            ' Switching the flag swaps the header between the remove-button template and the
            ' default template.
            SelectHeaderTemplate()
        End Set
    End Property
    Public ReadOnly Property IsMouseOverRemoveButton As Boolean
        Get
            If mTemplateSelector IsNot Nothing Then
                ' The hit test is at the current mouse position relative to this tab, then walks
                ' up the visual tree until it reaches a Button named btnRemove or runs out of
                ' parents.
                Dim hitResult As FrameworkElement = TryCast(Me.InputHitTest(Mouse.GetPosition(Me)), FrameworkElement)

                While hitResult IsNot Nothing AndAlso (Not TypeOf hitResult Is Button OrElse Not hitResult.Name = RemoveButtonName)
                    hitResult = TryCast(VisualTreeHelper.GetParent(hitResult), FrameworkElement)
                End While

                If hitResult IsNot Nothing AndAlso TypeOf hitResult Is Button AndAlso hitResult.Name = RemoveButtonName Then
                    Return (True)
                Else
                    Return (False)
                End If
            Else
                Return (False)
            End If
        End Get
    End Property

    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        SelectHeaderTemplate()
        ' The Click handler sits on the tab itself, so clicks from any inner button land here with
        ' this tab as sender.
        Me.AddHandler(Primitives.ButtonBase.ClickEvent, New RoutedEventHandler(AddressOf Button_Click))
    End Sub

    Private Sub SelectHeaderTemplate()
        ' The selector ignores both arguments; the result depends on IsRemoveable alone.
        Me.HeaderTemplate = mTemplateSelector.SelectTemplate(Me, Me.Parent)
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Dim clickedButton As Button = TryCast(e.OriginalSource, Button)
        If clickedButton IsNot Nothing AndAlso clickedButton.Name = RemoveButtonName Then
            ' Because sender is this tab, the event's Source and OriginalSource are the tab, which
            ' is what CloseTab removes from Items.
            Me.RaiseEvent(New RoutedEventArgs(RemoveEvent, sender))
        End If
    End Sub

    Protected Overrides Sub OnHeaderTemplateChanged(oldHeaderTemplate As DataTemplate, newHeaderTemplate As DataTemplate)
        ' Base processing runs only for the selector's two templates; any other header template
        ' skips it.
        If newHeaderTemplate IsNot Nothing AndAlso (newHeaderTemplate Is mTemplateSelector.DefaultTemplate Or newHeaderTemplate Is mTemplateSelector.RemoveButtonTemplate) Then
            MyBase.OnHeaderTemplateChanged(oldHeaderTemplate, newHeaderTemplate)
        End If
    End Sub

    Protected Overrides Sub OnPreviewMouseDown(e As System.Windows.Input.MouseButtonEventArgs)
        ' Keeps a press on the remove button from reaching the tab's own mouse-down handling.
        If Not Me.IsMouseOverRemoveButton Then
            MyBase.OnPreviewMouseDown(e)
        End If
    End Sub

End Class

Class RemoveButtonTemplateSelector
    Inherits DataTemplateSelector

    Private mIsRemoveable As Boolean = True

    Private mRemoveButtonTemplate As DataTemplate
    Private mDefaultTemplate As DataTemplate
    Public Property IsRemoveable As Boolean
        Get
            Return mIsRemoveable
        End Get
        Set(value As Boolean)
            mIsRemoveable = value
        End Set
    End Property
    Public ReadOnly Property DefaultTemplate As DataTemplate
        Get
            Return mDefaultTemplate
        End Get
    End Property
    Public ReadOnly Property RemoveButtonTemplate As DataTemplate
        Get
            Return mRemoveButtonTemplate
        End Get
    End Property
    Public Sub New()
        ' The pack URI loads CommonStyles.xaml from the BaseControls assembly. A key that is
        ' missing or not a DataTemplate leaves its field Nothing.
        Dim mResourceDictionary As ResourceDictionary = New ResourceDictionary() With {.Source = New Uri("pack://application:,,,/BaseControls;component/CommonStyles.xaml", UriKind.Absolute)}
        mDefaultTemplate = TryCast(mResourceDictionary("DefaultTemplate"), DataTemplate)
        mRemoveButtonTemplate = TryCast(mResourceDictionary("RemoveButtonTemplate"), DataTemplate)
    End Sub

    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        ' IIf evaluates both templates and returns one as Object, which is narrowed to
        ' DataTemplate on return.
        Return IIf(mIsRemoveable, mRemoveButtonTemplate, mDefaultTemplate)
    End Function
End Class
