' A draggable tab control with per-tab remove buttons and an optional trailing "new tab" item.
' Bubbling Remove events from RemovableTabItem become TabRemoved followed by removal from Items.
' NewTab events from the NewTabItem become this control's own NewTab. OnItemsChanged pushes the
' control's RemoveButtonTemplate into each added RemovableTabItem and keeps added tabs in front of
' the new-tab item. A press on a remove button switches drag and drop off until the button is
' released.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class RemovableTabControl
    Inherits DragableTabControl

#Region "Class Attributes"
    Public Shared Shadows ReadOnly NewTabEvent As RoutedEvent = EventManager.RegisterRoutedEvent("NewTab", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(RemovableTabControl))
    Public Shared ReadOnly TabRemovedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("TabRemoved", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(RemovableTabControl))
    ''' <summary>
    ''' One new-tab item per control; whether it sits in Items is the only record of
    ''' NewTabButtonActive.
    ''' </summary>
    Private mNewTabButton As NewTabItem = New NewTabItem() With {.Name = "tiNewTab"}
    ''' <summary>
    ''' Saves IsDragDropEnabled across a press on a remove button so release can restore it.
    ''' </summary>
    Private mRealDragDropEnabled As Boolean = True
#End Region

#Region "Events"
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
    Public Custom Event TabRemoved As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            Me.AddHandler(TabRemovedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            Me.RemoveHandler(TabRemovedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event
#End Region

#Region "Properties"
    Public Shared ReadOnly RemoveButtonTemplateProperty As DependencyProperty = DependencyProperty.Register("RemoveButtonTemplate", GetType(ControlTemplate), GetType(RemovableTabControl))

    Public Shadows Property RemoveButtonTemplate As ControlTemplate
        Get
            Return Me.GetValue(RemoveButtonTemplateProperty)
        End Get
        Set(value As ControlTemplate)
            Me.SetValue(RemoveButtonTemplateProperty, value)
            ' Pushes the template into tabs already present; tabs added later get it in
            ' OnItemsChanged.
            UpdateItemTemplates()
        End Set
    End Property
    Public ReadOnly Property CountWithoutNewTabItem As Integer
        Get
            If Me.Items.Count = -1 Then
                Return (-1)
            ElseIf NewTabButtonActive Then
                ' The new-tab item is not a real tab, so it is left out of the count when present.
                Return (Me.Items.Count - 1)
            Else
                Return (Me.Items.Count)
            End If
        End Get
    End Property
    Public Property NewTabButtonActive As Boolean
        Get
            Return Me.Items.Contains(mNewTabButton)
        End Get
        Set(value As Boolean)
            ' Adding appends the item at the end of Items. Setting the state it already has does
            ' nothing.
            If Not NewTabButtonActive And value Then
                Me.Items.Add(mNewTabButton)
            ElseIf NewTabButtonActive And Not value Then
                Me.Items.Remove(mNewTabButton)
            End If
        End Set
    End Property
    Public Property NewTabButtonSelectable As Boolean
        Get
            Return mNewTabButton.IsSelectable
        End Get
        Set(value As Boolean)
            mNewTabButton.IsSelectable = value
        End Set
    End Property
#End Region

#Region "Constructor"
    Public Sub New()
        ' Both handlers sit on this control, so events raised by any descendant tab or new-tab
        ' item reach them as they bubble.
        Me.AddHandler(RemovableTabItem.RemoveEvent, New RoutedEventHandler(AddressOf CloseTab))
        Me.AddHandler(NewTabItem.NewTabEvent, New RoutedEventHandler(AddressOf RaiseNewTab))
    End Sub
#End Region

#Region "EventHandler"
    Private Sub MyBase_Loaded() Handles Me.Loaded
        ' A new-tab item that is not last at load is taken out of Items, after which
        ' NewTabButtonActive reads False.
        If NewTabButtonActive AndAlso Me.Items.IndexOf(mNewTabButton) <> Me.Items.Count - 1 Then
            Me.Items.Remove(mNewTabButton)
        End If

        UpdateItemTemplates()
    End Sub

    Private Sub UpdateItemTemplates()
        Dim mItems = From i In Me.Items.Cast(Of Object)() Where TypeOf i Is RemovableTabItem Select CType(i, RemovableTabItem)

        For Each item As RemovableTabItem In mItems
            ' Non-RemovableTabItem entries are skipped. The item's setter ignores a null or
            ' non-Button template, so an unset control template leaves tabs as they are.
            item.RemoveButtonTemplate = RemoveButtonTemplate
        Next
    End Sub
#End Region

#Region "Overriden Window Methods"
    Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
        ' Only the exact NewTabItem type is checked.
        If Me.SelectedItem IsNot Nothing AndAlso Me.SelectedItem.GetType() Is GetType(NewTabItem) Then
            If mNewTabButton.IsSelectable Then
                MyBase.OnSelectionChanged(e)
            ElseIf Me.Items.Count > 1 Then
                ' The base handling is skipped and the selection moves to the entry before the
                ' new-tab item. For example, with three tabs plus the new-tab item (Count 4) that
                ' is index 2. With only the new-tab item, the selection is cleared.
                Me.SelectedIndex = Me.Items.Count - 2
            Else
                Me.SelectedIndex = -1
            End If
        Else
            MyBase.OnSelectionChanged(e)
        End If
    End Sub

    Protected Overrides Sub OnItemsChanged(e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        MyBase.OnItemsChanged(e)

        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each item In e.NewItems
                    If item IsNot Nothing Then
                        If TypeOf item Is RemovableTabItem Then
                            Dim r = CType(item, RemovableTabItem)
                            r.RemoveButtonTemplate = RemoveButtonTemplate
                        End If

                        ' An item added after the new-tab item is moved to just before it. For
                        ' example, [A, B, New] plus C becomes [A, B, New, C], then [A, B, C, New].
                        ' The nested Remove and Insert run through here again, and C is then ahead
                        ' of New, so nothing more moves. A drop past the new-tab item ends the
                        ' same way.
                        If NewTabButtonActive Then
                            If Not item Is mNewTabButton AndAlso Me.Items.IndexOf(item) > Me.Items.IndexOf(mNewTabButton) Then
                                Me.Items.Remove(item)
                                Me.Items.Insert(Me.Items.IndexOf(mNewTabButton), item)
                            End If
                        End If
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                If NewTabButtonActive Then
                    For Each i In e.OldItems
                        If i Is mNewTabButton Then
                            Me.Items.Add(mNewTabButton)
                        End If
                    Next
                End If
        End Select
    End Sub

    Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As System.Windows.Input.MouseButtonEventArgs)
        ' The press point is hit-tested and the tree is walked up to the enclosing
        ' RemovableTabItem.
        Dim hitResult As HitTestResult = VisualTreeHelper.HitTest(Me, e.GetPosition(Me))
        Dim currentElement As FrameworkElement = TryCast(hitResult.VisualHit, FrameworkElement)

        While currentElement IsNot Nothing AndAlso Not TypeOf currentElement Is RemovableTabItem
            currentElement = TryCast(VisualTreeHelper.GetParent(currentElement), FrameworkElement)
        End While

        Dim actualTab As RemovableTabItem = currentElement

        If actualTab IsNot Nothing AndAlso actualTab.IsMouseOverRemoveButton Then
            mRealDragDropEnabled = Me.IsDragDropEnabled
            ' This must happen before the base call so DragableTabControl sees drag disabled and
            ' attaches no move handlers for this press.
            Me.IsDragDropEnabled = False
            AddHandler Me.PreviewMouseLeftButtonUp, AddressOf MyBase_PreviewMouseLeftButtonUp
        End If

        MyBase.OnPreviewMouseLeftButtonDown(e)
    End Sub
#End Region

#Region "Other Methods"
    Private Sub MyBase_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Detaches itself so the restore runs once per press on a remove button.
        RemoveHandler Me.PreviewMouseLeftButtonUp, AddressOf MyBase_PreviewMouseLeftButtonUp
        Me.IsDragDropEnabled = mRealDragDropEnabled
    End Sub

    Private Sub CloseTab(sender As Object, e As RoutedEventArgs)
        ' TabRemoved is raised before removal, so handlers still find the tab in Items.
        ' OriginalSource is the item that raised Remove, and it is TabRemoved's OriginalSource too.
        RaiseEvent TabRemoved(e.OriginalSource, New RoutedEventArgs(RemovableTabControl.TabRemovedEvent, e.OriginalSource))
        Me.Items.Remove(e.OriginalSource)
    End Sub

    ''' <summary>
    ''' The NewTabItem's event is not marked handled, so it keeps bubbling as well; the control's
    ''' NewTab carries the control as its source.
    ''' </summary>
    Private Sub RaiseNewTab(sender As Object, e As RoutedEventArgs)
        RaiseEvent NewTab(Me, New RoutedEventArgs(RemovableTabControl.NewTabEvent, Me))
    End Sub
#End Region

End Class
