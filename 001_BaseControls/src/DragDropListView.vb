Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Collections
Imports System.Windows.Media

''' <summary>
''' A ListView whose rows can be reordered by dragging and which accepts items dropped from outside.
''' While dragging, other rows slide by one row height to show where the item will land. Drops only
''' take effect when ItemsSource is an IList.
''' </summary>
Public Class DragDropListView
    Inherits ListView

    ''' <summary>
    ''' Left Nothing for sources that are not an IList, which turns off OnDragOver and OnDrop
    ''' handling.
    ''' </summary>
    Dim mMySource As IList = Nothing
    Dim mAllowDrag As Boolean = False
    Dim mStartPoint As Point

    ''' <summary>
    ''' Index of the row dragged out of this list, -1 until a drag starts. OnDragOver and OnDrop
    ''' compare row indexes against it.
    ''' </summary>
    Dim mOriginalIndex As Integer = -1
    ''' <summary>
    ''' One shared transform instance is assigned to every row shifted down; mUpTransform is the
    ''' same for rows shifted up.
    ''' </summary>
    Dim mDownTransform As TransformPair = Nothing
    Dim mUpTransform As TransformPair = Nothing
    ''' <summary>
    ''' Set only when the press lands on a row, and cleared as soon as a drag starts, so one press
    ''' starts at most one drag.
    ''' </summary>
    Dim mPressedItem As Boolean = False
    Dim mHitResult As ListViewItem = Nothing


    Public Property AllowDrag() As Boolean
        Get
            Return mAllowDrag
        End Get
        Set(ByVal value As Boolean)
            mAllowDrag = value
        End Set
    End Property

    Protected Overrides Sub OnItemsSourceChanged(oldValue As System.Collections.IEnumerable, newValue As System.Collections.IEnumerable)
        If newValue IsNot Nothing Then
            If TypeOf newValue Is IList Then
                mMySource = CType(newValue, IList)
            Else
                mMySource = Nothing
            End If
        Else
            mMySource = Nothing
        End If
        MyBase.OnItemsSourceChanged(oldValue, newValue)
    End Sub

    Protected Overrides Sub OnPreviewMouseLeftButtonDown(ByVal e As MouseButtonEventArgs)
        MyBase.OnPreviewMouseLeftButtonDown(e)
        If AllowDrag Then
            If GetLviMouseOverItem(e.GetPosition(Me)) IsNot Nothing Then
                mPressedItem = True
            End If
            mStartPoint = e.GetPosition(Me)
        End If
    End Sub

    ''' <summary>
    ''' Implements the juicy bit of the drag/drop sort of the list.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>

    Protected Overrides Sub OnPreviewMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnPreviewMouseMove(e)
        If AllowDrag Then
            Dim mousePos As Point = e.GetPosition(Me)
            Dim diff As Vector = mStartPoint - mousePos
            ' Half the system minimum drag distance is used, so dragging starts sooner than the
            ' usual threshold.
            If mPressedItem = True AndAlso e.LeftButton = MouseButtonState.Pressed AndAlso _
                (Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance / 2.0 Or _
                Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance / 2.0) Then
                mPressedItem = False
                Dim lvi As ListViewItem = GetLviMouseOverItem(mStartPoint)
                If lvi IsNot Nothing AndAlso lvi.DataContext IsNot Nothing Then
                    mOriginalIndex = Items.IndexOf(lvi.DataContext)
                    mDownTransform = New TransformPair(lvi.DataContext, New TranslateTransform(0, lvi.ActualHeight))
                    mUpTransform = New TransformPair(lvi.DataContext, New TranslateTransform(0, -lvi.ActualHeight))
                    ' Hit testing is turned off on the dragged row and its children so the row
                    ' underneath the pointer can be hit. NormalizeItems turns it back on once the
                    ' drag has ended, however it ended.
                    SetChildHitTestVisibility(lvi, False)
                    ' The row's DataContext is the drag data that GetDragData reads back on the
                    ' drop side.
                    OnDoingDragDrop(New DragDropStartEventArgs(lvi) With {.Data = lvi.DataContext, .Effects = DragDropEffects.All})
                    NormalizeItems()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Just provide a hook for any type of drag motion to follow.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>

    Protected Overridable Sub OnDoingDragDrop(ByVal e As DragDropStartEventArgs)
        ' An override can set Cancel to suppress the drag. DragDrop.DoDragDrop does not return
        ' until the drag ends.
        If e.Cancel = False Then
            DragDrop.DoDragDrop(e.DragSource, e.Data, e.Effects)
        End If
    End Sub

    ''' <summary>
    ''' Built in template to OnDragEnter - fill in once and forget.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>

    Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)
        ' Builds the shift transforms for the incoming item: its own row height for an item of
        ' this list, the smallest row height for a foreign one. They are rebuilt only when the
        ' item differs, so transforms made in OnPreviewMouseMove are kept.
        MyBase.OnDragEnter(e)
        If AllowDrop AndAlso Items.Count > 0 Then
            Dim dragItem As Object = GetDragData(e)
            If dragItem IsNot Nothing Then
                'If dragging item is null or different than the one already stored..
                If mDownTransform Is Nothing OrElse _
                    mDownTransform.Item IsNot dragItem Then
                    mDownTransform = New TransformPair(dragItem, New TranslateTransform(0, GetItemHeight(dragItem)))
                End If
                If mUpTransform Is Nothing OrElse _
                    mUpTransform.Item IsNot dragItem Then
                    mUpTransform = New TransformPair(dragItem, New TranslateTransform(0, -GetItemHeight(dragItem)))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes the data of the first listed format; Nothing when the data has no formats.
    ''' </summary>
    Private Function GetDragData(ByVal e As DragEventArgs) As Object
        Dim formats() As String = e.Data.GetFormats
        If formats.Length > 0 Then Return e.Data.GetData(formats(0))
        Return Nothing
    End Function

    ''' <summary>
    ''' Body of the drop procedure. Three checks are present here to see the settings and apply.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>

    Protected Overrides Sub OnDragOver(ByVal e As DragEventArgs)
        MyBase.OnDragOver(e)
        'We can only want to complete dragging if the list is not empty, and the item we are dragging over has to be on top of another in the list.
        If AllowDrop And mMySource IsNot Nothing Then
            Dim dragItem As Object = GetDragData(e)
            If dragItem IsNot Nothing And Items.Count > 0 Then
                ' Passing the dragged item excludes its own row, so the hit is the row beneath it.
                Dim hitItem As ListViewItem = GetLviMouseOverItem(e.GetPosition(Me), dragItem)
                Dim draggedTemplate As FrameworkElement = FindByDataContext(dragItem, Me)
                Dim hitContext As Object = Nothing
                Dim hitIndex As Integer = -1
                If hitItem IsNot Nothing AndAlso hitItem.DataContext IsNot Nothing Then
                    hitContext = hitItem.DataContext
                    hitIndex = mMySource.IndexOf(hitContext)
                End If
                If draggedTemplate IsNot Nothing Then
                    Dim newPos As Point = e.GetPosition(Me)
                    ' The dragged row follows the pointer vertically by its offset from the press
                    ' point.
                    draggedTemplate.RenderTransform = New TranslateTransform(0, newPos.Y - mStartPoint.Y)
                End If
                If hitItem IsNot Nothing And mMySource.Count > 0 Then
                    ' An item already in this list means reordering; anything else is treated as a
                    ' new item being inserted.
                    If Items.Contains(dragItem) And dragItem IsNot hitContext Then
                        'The following lines check the first setting - which way (up or down) is the dragged item being moved.
                        If hitIndex < mOriginalIndex Then
                            'Moving UP the list
                            'The following lines check the second setting - Is the item we are dropping on to and the one we are dropping under is empty
                            If EmptyTransform(hitItem.RenderTransform) Then
                                'Set every element to have the drag item slide down when it is above the original index.
                                For t As Integer = 0 To Items.Count - 1
                                    ' Rows from the hit row up to just above the original slot
                                    ' slide down into the gap; all others are reset. Dragging
                                    ' index 4 onto index 1 shifts rows 1, 2 and 3.
                                    If t <> mOriginalIndex Then
                                        Dim lvi As ListViewItem = CType(FindByDataContext(Items(t), Me), ListViewItem)
                                        If lvi IsNot Nothing Then
                                            If t >= hitIndex And t < mOriginalIndex Then
                                                If EmptyTransform(lvi.RenderTransform) Then
                                                    lvi.RenderTransform = mDownTransform.Transform
                                                End If
                                            ElseIf lvi.RenderTransform IsNot Nothing Then
                                                lvi.RenderTransform = Nothing
                                            End If
                                        End If
                                    End If
                                Next
                            Else
                                'Set every element to have the drag item slide down only when it is above the new index - not including the new index.
                                For t As Integer = 0 To Items.Count - 1
                                    If t <> mOriginalIndex Then
                                        Dim lvi As ListViewItem = CType(FindByDataContext(Items(t), Me), ListViewItem)
                                        If lvi IsNot Nothing Then
                                            ' The hit row is already shifted, so it is excluded
                                            ' here and returns to place. With the original at 4
                                            ' and the hit at 1, rows 2 and 3 stay down.
                                            If t > hitIndex And t < mOriginalIndex Then
                                                If EmptyTransform(lvi.RenderTransform) Then
                                                    lvi.RenderTransform = mDownTransform.Transform
                                                End If
                                            ElseIf lvi.RenderTransform IsNot Nothing Then
                                                lvi.RenderTransform = Nothing
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        ElseIf hitIndex > mOriginalIndex Then
                            'Moving DOWN the list
                            'The following lines check the second setting - Is the item we are dropping on to and the one we are dropping under is empty
                            If EmptyTransform(hitItem.RenderTransform) Then
                                'Set every element to have the drag item slide up when it is below the original index.
                                For t As Integer = 0 To Items.Count - 1
                                    If t <> mOriginalIndex Then
                                        Dim lvi As ListViewItem = CType(FindByDataContext(Items(t), Me), ListViewItem)
                                        If lvi IsNot Nothing Then
                                            ' Rows after the original slot up to and including the
                                            ' hit row slide up. Dragging index 1 onto index 3
                                            ' shifts rows 2 and 3.
                                            If t > mOriginalIndex And t <= hitIndex Then
                                                If EmptyTransform(lvi.RenderTransform) Then
                                                    lvi.RenderTransform = mUpTransform.Transform
                                                End If
                                            ElseIf lvi.RenderTransform IsNot Nothing Then
                                                lvi.RenderTransform = Nothing
                                            End If
                                        End If
                                    End If
                                Next
                            Else
                                'Set every element to have the drag item slide up only when it is below the new index - not including the new index.
                                For t As Integer = 0 To Items.Count - 1
                                    If t <> mOriginalIndex Then
                                        Dim lvi As ListViewItem = CType(FindByDataContext(Items(t), Me), ListViewItem)
                                        If lvi IsNot Nothing Then
                                            ' The hit row is already shifted up, so it is excluded
                                            ' here and returns to place.
                                            If t > mOriginalIndex And t < hitIndex Then
                                                If EmptyTransform(lvi.RenderTransform) Then
                                                    lvi.RenderTransform = mUpTransform.Transform
                                                End If
                                            ElseIf lvi.RenderTransform IsNot Nothing Then
                                                lvi.RenderTransform = Nothing
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Else
                        'This is an entirely new object being pulled in, not a reordering - it should only slide down
                        If EmptyTransform(hitItem.RenderTransform) Then
                            'This hasn't a dragged item, we should just push everything down
                            For t As Integer = 0 To Items.Count - 1
                                ' For a foreign item, the hit row and every row below it slide
                                ' down, opening a slot above the hit row. A hit on row 2 of 5
                                ' shifts rows 2, 3 and 4.
                                Dim lvi As ListViewItem = CType(FindByDataContext(Items(t), Me), ListViewItem)
                                If lvi Is Nothing Then Continue For
                                If t >= hitIndex Then
                                    If EmptyTransform(lvi.RenderTransform) Then
                                        lvi.RenderTransform = mDownTransform.Transform
                                    End If
                                Else
                                    If lvi.RenderTransform IsNot Nothing Then
                                        lvi.RenderTransform = Nothing
                                    End If
                                End If
                            Next
                        Else
                            For t As Integer = 0 To Items.Count - 1
                                Dim lvi As ListViewItem = CType(FindByDataContext(Items(t), Me), ListViewItem)
                                ' The hit row is already down, so it returns to place and the slot
                                ' opens below it instead.
                                If lvi Is Nothing Then Continue For
                                If t > hitIndex Then
                                    If EmptyTransform(lvi.RenderTransform) Then
                                        lvi.RenderTransform = mDownTransform.Transform
                                    End If
                                Else
                                    If lvi.RenderTransform IsNot Nothing Then
                                        lvi.RenderTransform = Nothing
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' DragLeave also bubbles up from child elements. Rows are reset only when the pointer is on or
    ''' beyond an edge of the list.
    ''' </summary>
    Protected Overrides Sub OnDragLeave(ByVal e As DragEventArgs)
        MyBase.OnDragLeave(e)
        If AllowDrop Then
            Dim mousePos As Point = e.GetPosition(Me)
            Dim left As Double = mousePos.X
            Dim top As Double = mousePos.Y
            Dim right As Double = Me.ActualWidth - mousePos.X
            Dim bottom As Double = Me.ActualHeight - mousePos.Y
            If left <= 0 Or top <= 0 Or right <= 0 Or bottom <= 0 Then
                NormalizeItems()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The drop position is taken from which rows are currently shifted, not from the pointer.
    ''' </summary>
    Protected Overrides Sub OnDrop(ByVal e As DragEventArgs)
        MyBase.OnDrop(e)
        'The same test is required as above, and we have to have a real items list.
        If AllowDrop And mMySource IsNot Nothing Then
            Dim draggedItem As Object = GetDragData(e)
            If draggedItem IsNot Nothing Then
                Dim draggedTemplate As FrameworkElement = FindByDataContext(draggedItem, Me)
                If Items.Count = 0 Then
                    mMySource.Add(draggedItem)
                    If Items.Contains(draggedItem) Then
                        Me.SelectedItems.Clear()
                        SelectedItems.Add(draggedItem)
                    End If
                Else
                    If Items.Contains(draggedItem) Then
                        Dim done As Boolean = False
                        'Move the dragged item to the place of the first non translated item
                        'Non translated items are those which are hidden under the dragged item, so their index is unchanged.
                        For t As Integer = 0 To Items.Count - 1
                            Dim lvi As ListViewItem = CType(FindByDataContext(Items(t), Me), ListViewItem)
                            ' Moving up, the first shifted row before the original marks the new
                            ' slot. Moving down, the first unshifted row after the original sits
                            ' just below the slot, and removing the item first lowers indexes by
                            ' one, hence t - 1. Original 1 with rows 2 and 3 shifted up and row 4
                            ' not gives index 3. A row that is not realized was never shifted.
                            Dim rowTransform As Transform = If(lvi IsNot Nothing, lvi.RenderTransform, Nothing)
                            If t < mOriginalIndex And Not EmptyTransform(rowTransform) Then
                                MoveItem(mMySource, draggedItem, t)
                                done = True
                                Exit For
                            ElseIf t > mOriginalIndex And EmptyTransform(rowTransform) Then
                                MoveItem(mMySource, draggedItem, t - 1)
                                done = True
                                Exit For
                            End If
                        Next
                        ' No such row means every row after the original is shifted up, so the
                        ' item goes to the end.
                        If done = False Then
                            'If all other items are above or below the dragged item only move it to the end.
                            MoveItem(mMySource, draggedItem, mMySource.Count - 1)
                        End If
                    Else
                        Dim inserted As Boolean = False
                        ' A foreign item is inserted at the first shifted row, which is the opened
                        ' slot; it is appended when no row is shifted.
                        For t As Integer = 0 To Items.Count - 1
                            Dim lvi As ListViewItem = CType(FindByDataContext(Items(t), Me), ListViewItem)
                            If lvi IsNot Nothing AndAlso Not EmptyTransform(lvi.RenderTransform) Then
                                'We have to add it in the position of the first translated item
                                mMySource.Insert(t, draggedItem)
                                inserted = True
                                Exit For
                            End If
                        Next
                        If inserted = False Then
                            mMySource.Add(draggedItem)
                        End If
                        If Items.Contains(draggedItem) Then
                            Me.SelectedItems.Clear()
                            SelectedItems.Add(draggedItem)
                        End If
                    End If
                End If
            End If
        End If
        ' Runs for every drop, including ignored ones, so no row stays shifted or unhittable. The
        ' next drag builds fresh transforms.
        NormalizeItems()
        mUpTransform = Nothing
        mDownTransform = Nothing
    End Sub

    ''' <summary>
    ''' Remove runs before Insert, so newIndex counts positions after the item is taken out.
    ''' </summary>
    Private Sub MoveItem(ByVal lst As IList, ByVal item As Object, ByVal newIndex As Integer)
        lst.Remove(item)
        lst.Insert(newIndex, item)
    End Sub

    Private Sub NormalizeItems()
        If Me.Items.Count > 0 Then
            For i As Integer = 0 To Items.Count - 1
                ' Items whose row element is not found are skipped.
                Dim itm As ListViewItem = TryCast(FindByDataContext(Items(i), Me), ListViewItem)
                If Not itm Is Nothing Then
                    itm.RenderTransform = Nothing
                    SetChildHitTestVisibility(itm, True)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only a TranslateTransform counts as a shift; Nothing or any other transform type counts as
    ''' empty.
    ''' </summary>
    Private Function EmptyTransform(ByVal t As Transform) As Boolean
        If t IsNot Nothing AndAlso TypeOf t Is TranslateTransform Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns 0 when the item is foreign and the list is empty or has no realized row.
    ''' </summary>
    Private Function GetItemHeight(ByVal draggedItem As Object) As Double
        Dim h As Double = 0
        If Items.Contains(draggedItem) Then
            Dim lvi As ListViewItem = CType(FindByDataContext(draggedItem, Me), ListViewItem)
            h = lvi.ActualHeight
        ElseIf Items.Count > 0 Then
            ' Only realized rows are measured; rows scrolled out of a virtualized list have none.
            h = Double.MaxValue
            For Each li As Object In Items
                Dim lvi As ListViewItem = CType(FindByDataContext(li, Me), ListViewItem)
                If lvi IsNot Nothing Then h = Math.Min(lvi.ActualHeight, h)
            Next
            If h = Double.MaxValue Then h = 0
        End If
        Return h
    End Function

    ''' <summary>
    ''' Hit-test callbacks take no extra arguments, so the excluded DataContext is passed through
    ''' this field.
    ''' </summary>
    Private mForbiddenContext As Object = Nothing
    Private Function GetLviMouseOverItem(ByVal position As Point, Optional ByVal forbiddenContext As Object = Nothing) As ListViewItem
        mForbiddenContext = forbiddenContext
        mHitResult = Nothing
        VisualTreeHelper.HitTest(Me, AddressOf MyHitTestFilter, AddressOf MyHitTestResult, New PointHitTestParameters(position))
        Return mHitResult
    End Function

    ''' <summary>
    ''' Returning Stop ends the whole hit test, so a row found here is returned without the result
    ''' callback running.
    ''' </summary>
    Public Function MyHitTestFilter(ByVal o As DependencyObject) As HitTestFilterBehavior
        If TypeOf o Is ListViewItem Then
            Dim s As ListViewItem = CType(o, ListViewItem)
            If s.DataContext IsNot mForbiddenContext Then
                mHitResult = CType(o, ListViewItem)
                Return HitTestFilterBehavior.Stop
            Else
                Return HitTestFilterBehavior.Continue
            End If
        End If
        Return HitTestFilterBehavior.Continue
    End Function

    ''' <summary>
    ''' Fallback for hits whose visual is itself a ListViewItem.
    ''' </summary>
    Public Function MyHitTestResult(ByVal result As HitTestResult) As HitTestResultBehavior
        If TypeOf result.VisualHit Is ListViewItem Then
            mHitResult = CType(result.VisualHit, ListViewItem)
            Return HitTestResultBehavior.Stop
        Else
            Return HitTestResultBehavior.Continue
        End If
    End Function

    ''' <summary>
    ''' Recurses through the whole visual subtree below current.
    ''' </summary>
    Private Sub SetChildHitTestVisibility(ByVal current As UIElement, ByVal isHitTestVisible As Boolean)
        If TypeOf current Is FrameworkElement Then
            CType(current, FrameworkElement).IsHitTestVisible = isHitTestVisible
        End If
        Dim childCount As Integer = VisualTreeHelper.GetChildrenCount(current)
        If childCount > 0 Then
            For x As Integer = 0 To childCount - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(current, x)
                If TypeOf child Is UIElement Then
                    SetChildHitTestVisibility(CType(child, UIElement), isHitTestVisible)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search with an explicit stack. A parent is popped before its children, which
    ''' inherit its DataContext. Matching is by reference, and the result is Nothing when no element
    ''' matches.
    ''' </summary>
    Private Function FindByDataContext(ByVal context As Object, ByVal root As FrameworkElement) As FrameworkElement
        Dim s As New Stack(Of FrameworkElement)
        s.Push(root)
        While s.Count > 0
            Dim element As FrameworkElement = s.Pop
            If element.DataContext Is context Then
                Return element
            Else
                Dim count As Integer = VisualTreeHelper.GetChildrenCount(element)
                For t As Integer = 0 To count - 1
                    Dim child As DependencyObject = VisualTreeHelper.GetChild(element, t)
                    If TypeOf child Is FrameworkElement Then
                        s.Push(CType(child, FrameworkElement))
                    End If
                Next
            End If
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Ties a shift transform to the dragged item it was sized for, so OnDragEnter can tell when to
    ''' rebuild it.
    ''' </summary>
    Private Class TransformPair
        Private _Item As Object

        Public Property Item() As Object
            Get
                Return _Item
            End Get
            Set(ByVal value As Object)
                _Item = value
            End Set
        End Property

        Private _Transform As TranslateTransform

        Public Property Transform() As TranslateTransform
            Get
                Return _Transform
            End Get
            Set(ByVal value As TranslateTransform)
                _Transform = value
            End Set
        End Property

        Public Sub New(ByVal i As Object, ByVal t As TranslateTransform)
            Item = i
            Transform = t
        End Sub
    End Class
End Class
