' Tree view for ExtendedTreeItem nodes that commits an open rename when the tree is clicked and
' deletes the selected item on the Delete key. Deletion searches the item hierarchy depth-first
' and removes the item from whichever Items collection holds it. It then raises the bubbling
' ItemDeleted event carrying that item.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ExtendedTreeView
    Inherits TreeView

#Region "Construc / Dispose / Properties"
    Public Sub New()
        MyBase.New()
    End Sub


    Public ReadOnly Property MySelectedItem As ExtendedTreeItem
        Get
            Return TryCast(SelectedItem, ExtendedTreeItem)
        End Get
    End Property

    ''' <summary>
    ''' When False, Delete no longer removes the item, but ItemDeleted is still raised, so handlers
    ''' cannot assume the removal happened.
    ''' </summary>
    Private mAllowKeyInputControl As Boolean = True
    Public Property AllowKeyInputControl As Boolean
        Get
            Return mAllowKeyInputControl
        End Get
        Set(value As Boolean)
            mAllowKeyInputControl = value
        End Set
    End Property

#End Region

#Region "events"
    Public Custom Event ItemDeleted As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            [AddHandler](ItemDeletedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](ItemDeletedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    Public Shared ReadOnly ItemDeletedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ItemDeleted", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ExtendedTreeView))

    ''' <summary>
    ''' Clicking elsewhere in the tree ends a rename. It commits rather than cancels, so
    ''' TextChangedAccepted is raised.
    ''' </summary>
    Private Sub MyBase_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        Dim item As ExtendedTreeItem = MySelectedItem
        If item Is Nothing Then Exit Sub
        If Not item.IsInEdit Then Exit Sub
        item.AcceptEdit()
    End Sub

    Private Sub MyBase_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Dim item As ExtendedTreeItem = MySelectedItem
        If item Is Nothing Then Exit Sub

        If mAllowKeyInputControl Then
            If e.Key = Key.Delete Then
                ' Each top-level entry is cast to ExtendedTreeItem, so the tree must hold only
                ' that type. The loop exits right after a removal because the collection it
                ' enumerates has changed.
                For Each subItem As ExtendedTreeItem In Items
                    If subItem Is item Then
                        Items.Remove(subItem)
                        Exit For
                    Else
                        If DeleteItem(subItem, item) Then Exit For
                    End If
                Next
            End If
        End If

        If e.Key = Key.Delete Then RaiseEvent ItemDeleted(Me, New ItemDeletedEventArgs(item, ItemDeletedEvent, item))
    End Sub

    ''' <summary>
    ''' Returns True once searchItem has been removed from its direct parent's Items, which ends
    ''' every enclosing loop.
    ''' </summary>
    Private Function DeleteItem(item As ExtendedTreeItem, searchItem As ExtendedTreeItem) As Boolean
        For Each subItem As ExtendedTreeItem In item.Items
            If subItem Is searchItem Then
                item.Items.Remove(subItem)
                Return True
            Else
                If DeleteItem(subItem, searchItem) Then Return True
            End If
        Next
        Return False
    End Function
#End Region

End Class
