' Turns a TreeView into a drag source for the data behind its items once AllowAutoDrag is set. A
' left-button press records the pointer position. A later move with the button held past the
' system drag threshold finds the TreeViewItem under the pointer. Its DataContext is then handed
' to OnDoingDragDrop, which starts the WPF drag operation unless the arguments were cancelled.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class DragableTreeView
    Inherits TreeView

#Region "Construc / Dispose"
    Public Sub New()
        AllowAutoDrag = False
    End Sub
#End Region


#Region "Drag and Drop"

    Private _AllowAutoDrag As Boolean
    Public Property AllowAutoDrag As Boolean
        Get
            Return _AllowAutoDrag
        End Get
        Set(value As Boolean)
            _AllowAutoDrag = value
        End Set
    End Property

    Private startPoint As Point
    ''' <summary>
    ''' The recorded point is the reference for the threshold test in OnPreviewMouseMove, and the
    ''' base call still runs so normal selection is kept.
    ''' </summary>
    Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As MouseButtonEventArgs)
        If AllowAutoDrag Then
            'get start position
            startPoint = e.GetPosition(Me)
        End If
        MyBase.OnPreviewMouseLeftButtonDown(e)
    End Sub

    Protected Overrides Sub OnPreviewMouseMove(e As MouseEventArgs)
        If AllowAutoDrag Then
            'get current position of mouse
            Dim mousePos As Point = e.GetPosition(Me)
            'compare current mouse position with starting mouse position 
            Dim diff As Vector = Me.startPoint - mousePos
            'if mouse is moved with a LeftButton then begin Drag and Drop
            If e.LeftButton = MouseButtonState.Pressed AndAlso (Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance Or
                                                               Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance) Then

                Dim treeViewItem As TreeViewItem = VisualTreeHelperClass.FindAncestor(Of TreeViewItem)(DirectCast(e.OriginalSource, DependencyObject))
                If treeViewItem IsNot Nothing Then
                    ' Items without a DataContext are never dragged.
                    If treeViewItem.DataContext IsNot Nothing Then OnDoingDragDrop(New DragDropStartEventArgs(treeViewItem) With {.Data = treeViewItem.DataContext, .Effects = DragDropEffects.All})
                End If
            End If
        End If
        MyBase.OnPreviewMouseMove(e)
    End Sub

    ''' <summary>
    ''' An override can change Data, Effects or Cancel before calling this. AllowAutoDrag is checked
    ''' again here, so a subclass calling it directly still respects the switch.
    ''' </summary>
    Protected Overridable Sub OnDoingDragDrop(e As DragDropStartEventArgs)
        If AllowAutoDrag And Not e.Cancel Then
            DragDrop.DoDragDrop(e.DragSource, e.Data, e.Effects)
        End If
    End Sub

#End Region
End Class
