' Routed event arguments that carry the ExtendedTreeItem named in an ItemDeleted event. The three
' constructors follow the RoutedEventArgs constructors, and TreeItem returns the item given at
' construction.
Imports System.Windows

Public Class ItemDeletedEventArgs
    Inherits RoutedEventArgs
#Region "Construct / Dispose / Properties"
    Public Sub New(item As ExtendedTreeItem)
        mTreeItem = item
    End Sub

    Public Sub New(item As ExtendedTreeItem, routedEvent As RoutedEvent)
        MyBase.New(routedEvent)
        mTreeItem = item
    End Sub

    Public Sub New(item As ExtendedTreeItem, routedEvent As RoutedEvent, source As Object)
        MyBase.New(routedEvent, source)
        mTreeItem = item
    End Sub

    Private mTreeItem As ExtendedTreeItem
    Public ReadOnly Property TreeItem As ExtendedTreeItem
        Get
            Return mTreeItem
        End Get
    End Property
#End Region
End Class
