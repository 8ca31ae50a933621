' Carries the element a drag starts from, fixed at construction, along with settable Data, Effects
' and Cancel values that default to Nothing, None and False.
Imports System.Windows

Public Class DragDropStartEventArgs
    Inherits EventArgs

    Private mDragSource As DependencyObject = Nothing
    Public ReadOnly Property DragSource As DependencyObject
        Get
            Return mDragSource
        End Get
    End Property

    Public Property Data As Object = Nothing
    Public Property Effects As DragDropEffects = DragDropEffects.None
    Public Property Cancel As Boolean = False

    Public Sub New(ByVal source As DependencyObject)
        mDragSource = source
    End Sub
End Class
