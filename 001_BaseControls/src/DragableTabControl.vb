' A TabControl whose tabs the user can drag along the tab strip to reorder them. A press on a tab
' only records the tab and the start point. Once the pointer has moved past the system drag
' distance on the strip's axis, the first move starts the drag: it gives every tab a fresh
' TranslateTransform, lifts the dragged tab and captures the mouse. Later moves slide the dragged
' tab with the pointer and shift the tabs it passes. Button up moves the tab to its final index in
' Items and clears the shared drag fields.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class DragableTabControl
    Inherits TabControl

#Region "Class Attributes"
    ''' <summary>
    ''' True from the move that passes the drag threshold until button up; it decides whether a move
    ''' starts a drag or continues one.
    ''' </summary>
    Private mIsMoving As Boolean = False
    Private mMovingTabItem As TabItem
    ''' <summary>
    ''' Last tab found under the pointer during the drag; it is the reference tab for working out
    ''' the insertion index on every move and on drop.
    ''' </summary>
    Private mLastTab As TabItem
    Private mStartPoint As Point
    ''' <summary>
    ''' Insertion index from the previous move, so neighbour shifts are recomputed only when it
    ''' changes; -1 means no index has been computed yet.
    ''' </summary>
    Private mOldIndex As Integer = -1
    Private mIsDragDropEnabled As Boolean = True
#End Region

#Region "Properties"
    Public ReadOnly Property HorizontalOrientation As Boolean
        Get
            ' Top or Bottom lays the tabs out left to right, so drag distances and shifts use X;
            ' Left or Right uses Y.
            Return TabStripPlacement = Dock.Top Or TabStripPlacement = Dock.Bottom
        End Get
    End Property

    ''' <summary>
    ''' Read on every press and move; RemovableTabControl turns it off while a press on a remove
    ''' button lasts.
    ''' </summary>
    Public Property IsDragDropEnabled As Boolean
        Get
            Return Me.mIsDragDropEnabled
        End Get
        Set(value As Boolean)
            Me.mIsDragDropEnabled = value
        End Set
    End Property
#End Region

#Region "Drag and Drop"
    ''' <summary>
    ''' The move and up handlers are attached only when the press lands on a TabItem. They stay
    ''' attached until button up or the next press detaches them, and a drag starts only while
    ''' the button is held.
    ''' </summary>
    Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As System.Windows.Input.MouseButtonEventArgs)
        MyBase.OnPreviewMouseLeftButtonDown(e)

        If Me.mIsDragDropEnabled Then
            Dim originalTabItem As TabItem = TryCast(e.Source, TabItem)
            If originalTabItem IsNot Nothing AndAlso e.LeftButton = MouseButtonState.Pressed Then
                ' Handlers left by a press released outside the control are dropped first, so
                ' each is attached once.
                RemoveHandler MyBase.MouseMove, AddressOf MyBase_MouseMove
                RemoveHandler MyBase.MouseLeftButtonUp, AddressOf MyBase_MouseLeftButtonUp
                AddHandler MyBase.MouseMove, AddressOf MyBase_MouseMove
                AddHandler MyBase.MouseLeftButtonUp, AddressOf MyBase_MouseLeftButtonUp

                ' The start point is relative to the control, the same frame later moves use, so
                ' the drag offset is a plain difference.
                mStartPoint = e.GetPosition(Me)
                mMovingTabItem = originalTabItem
                mLastTab = mMovingTabItem
            End If
        End If
    End Sub

    Private Sub MyBase_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)
        If Me.mIsDragDropEnabled Then
            Dim mousePoint As Point = e.GetPosition(Me)

            If Not mIsMoving Then
                Dim diffCurrent As Double
                Dim diffStart As Double
                Dim diffMinimum As Double

                If HorizontalOrientation Then
                    diffCurrent = mousePoint.X
                    diffStart = mStartPoint.X
                    diffMinimum = SystemParameters.MinimumHorizontalDragDistance
                Else
                    diffCurrent = mousePoint.Y
                    diffStart = mStartPoint.Y
                    diffMinimum = SystemParameters.MinimumVerticalDragDistance
                End If

                ' The threshold is checked only along the strip's axis. For example, with a
                ' horizontal strip, a press at X=40 followed by a move to X=43 starts a drag only
                ' if 3 exceeds the system minimum horizontal drag distance.
                If Math.Abs(diffCurrent - diffStart) > diffMinimum AndAlso e.LeftButton = MouseButtonState.Pressed Then
                    Cursor = Cursors.Hand

                    ' Every item is cast to TabItem here, so Items must hold only TabItem
                    ' instances. The transforms created here are the ones later moves change
                    ' through TryCast.
                    For Each tab As TabItem In Items
                        tab.RenderTransformOrigin = New Point(0.5, 0.5)
                        tab.RenderTransform = New TranslateTransform(0, 0)
                    Next

                    ' Hidden from hit testing so the hit test on later moves finds the tab
                    ' underneath, not the dragged tab itself.
                    mMovingTabItem.IsHitTestVisible = False


                    ' Raised one level so it draws above the neighbours it slides over; button up
                    ' lowers it again by one.
                    System.Windows.Controls.Panel.SetZIndex(mMovingTabItem, System.Windows.Controls.Panel.GetZIndex(mMovingTabItem) + 1)

                    mIsMoving = True
                    ' Capture keeps move and up events coming when the pointer leaves the control
                    ' during the drag.
                    Me.CaptureMouse()
                End If

            Else
                Cursor = Cursors.Hand

                Dim testPoint As Point = Nothing

                ' The hit-test point takes the pointer coordinate only along the strip and the
                ' start coordinate across it, so drifting off the strip still finds a tab.
                If HorizontalOrientation Then
                    testPoint.X = mousePoint.X
                    testPoint.Y = mStartPoint.Y
                Else
                    testPoint.X = mStartPoint.X
                    testPoint.Y = mousePoint.Y
                End If

                Dim currentElement As FrameworkElement = TryCast(Me.InputHitTest(testPoint), FrameworkElement)

                While currentElement IsNot Nothing AndAlso Not TypeOf currentElement Is TabItem
                    currentElement = TryCast(VisualTreeHelper.GetParent(currentElement), FrameworkElement)
                End While

                Dim actualTab As TabItem = TryCast(currentElement, TabItem)

                Dim mousePosition As Point = e.GetPosition(mLastTab)
                Dim relation As Double

                If HorizontalOrientation Then
                    ' Position inside the reference tab as a fraction of its size. For example,
                    ' X=30 in a 100-wide tab gives 0.3, which means insert before that tab; X=70
                    ' gives 0.7, which means insert after it.
                    relation = mousePosition.X / mLastTab.ActualWidth
                Else
                    relation = mousePosition.Y / mLastTab.ActualHeight
                End If

                Dim newIndex As Integer

                If relation < 0.5 Then
                    newIndex = Items.IndexOf(mLastTab)
                Else
                    newIndex = Items.IndexOf(mLastTab) + 1
                End If

                mMovingTabItem.Opacity = 0.5
                Dim translate As TranslateTransform = TryCast(mMovingTabItem.RenderTransform, TranslateTransform)

                If translate IsNot Nothing Then
                    If HorizontalOrientation Then
                        ' The dragged tab follows the pointer along one axis only, offset from
                        ' where the press started.
                        translate.X = mousePoint.X - mStartPoint.X
                    Else
                        translate.Y = mousePoint.Y - mStartPoint.Y
                    End If
                End If

                ' When the hit test finds no tab, the last index, the shifts and the reference tab
                ' are all kept.
                If actualTab IsNot Nothing Then
                    If mOldIndex <> newIndex Then
                        mOldIndex = newIndex

                        Dim oldIndex As Integer = Items.IndexOf(mMovingTabItem)

                        For i As Integer = 0 To Items.Count - 1
                            Dim otherTab As TabItem = TryCast(Items(i), TabItem)

                            If otherTab IsNot Nothing AndAlso otherTab IsNot mMovingTabItem Then
                                Dim translateAnimation As TranslateTransform = TryCast(otherTab.RenderTransform, TranslateTransform)

                                If translateAnimation IsNot Nothing Then
                                    ' Moving left, for example from index 3 to newIndex 1, shifts
                                    ' tabs 1 and 2 right by one dragged-tab width to open a gap.
                                    ' Moving right, from 1 to 4, shifts tabs 2 and 3 left. Every
                                    ' other tab goes back to 0.
                                    If newIndex < oldIndex AndAlso i >= newIndex AndAlso i < oldIndex Then
                                        If HorizontalOrientation Then
                                            translateAnimation.X = mMovingTabItem.ActualWidth
                                        Else
                                            translateAnimation.Y = mMovingTabItem.ActualHeight
                                        End If
                                    ElseIf oldIndex < newIndex AndAlso i < newIndex AndAlso i > oldIndex Then
                                        If HorizontalOrientation Then
                                            translateAnimation.X = -mMovingTabItem.ActualWidth
                                        Else
                                            translateAnimation.Y = -mMovingTabItem.ActualHeight
                                        End If
                                    Else
                                        If HorizontalOrientation Then
                                            translateAnimation.X = 0
                                        Else
                                            translateAnimation.Y = 0
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                    mLastTab = actualTab
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs for a plain click as well as a drag, so the handlers and the capture are always
    ''' released. Only a real drag reorders Items.
    ''' </summary>
    Private Sub MyBase_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        RemoveHandler MyBase.MouseMove, AddressOf MyBase_MouseMove
        RemoveHandler MyBase.MouseLeftButtonUp, AddressOf MyBase_MouseLeftButtonUp

        ReleaseMouseCapture()

        If mIsMoving Then
            Dim relation As Double
            ' The drop index comes from the last reference tab, with the same half-size rule as
            ' the move handler.
            Dim mousePosition As Point = e.GetPosition(mLastTab)

            If HorizontalOrientation Then
                relation = mousePosition.X / mLastTab.ActualWidth
            Else
                relation = mousePosition.Y / mLastTab.ActualHeight
            End If

            Dim newIndex As Integer

            If relation < 0.5 Then
                newIndex = Items.IndexOf(mLastTab)
            Else
                newIndex = Items.IndexOf(mLastTab) + 1
            End If

            Dim oldPosition = Items.IndexOf(mMovingTabItem)
            Dim oldZIndex As Integer

            ' Removing the tab first moves every later index down by one. For example, a tab at 1
            ' dropped before the tab at 4 gives newIndex 4, which becomes 3 once the tab is out.
            If oldPosition < newIndex Then
                newIndex -= 1
            End If

            ' The Remove and Insert pass through OnItemsChanged, so a subclass can adjust the
            ' placement.
            Items.Remove(mMovingTabItem)
            Items.Insert(newIndex, mMovingTabItem)

            Cursor = Cursors.Arrow

            For Each tab As TabItem In Items
                ' Clearing every transform returns each tab to its layout position now that Items
                ' holds the real order.
                tab.RenderTransform = Nothing
            Next

            mMovingTabItem.IsHitTestVisible = True
            mMovingTabItem.Opacity = 1

            oldZIndex = System.Windows.Controls.Panel.GetZIndex(mMovingTabItem)
            System.Windows.Controls.Panel.SetZIndex(mMovingTabItem, oldZIndex - 1)
            mMovingTabItem.Focus()
        End If

        ' Reset after every up so the next press starts from a clean state.
        mIsMoving = False
        mOldIndex = -1
        mLastTab = Nothing
        mMovingTabItem = Nothing
    End Sub
#End Region

End Class
