' Tree item whose header is a grid holding an EditableTextBlock and, when IsCheckable is on, a
' check box. It adds slow-click renaming and check-state propagation. Checking an item pushes the
' value down to every descendant, and each ancestor recomputes its own state from its children,
' becoming indeterminate when they differ. mStopAutoCheck mutes the check box handler while values
' are written from code. Committed renames and check changes are raised as bubbling routed events,
' so an enclosing tree can handle them in one place.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ExtendedTreeItem
    Inherits TreeViewItem

#Region "Construct / Dispose / Properties"
    ''' <summary>
    ''' Starts three seconds in the past so the very first click already counts as slow.
    ''' </summary>
    Private mLastClick As DateTime = Now.AddSeconds(-3)
    Private mIsRemovable As Boolean = True
    ''' <summary>
    ''' Set while SetIsChecked writes check states, so the Checked/Unchecked handler ignores the
    ''' events caused by those writes.
    ''' </summary>
    Private mStopAutoCheck As Boolean = False

    Private WithEvents mCheckBox As CheckBox = New CheckBox With {.HorizontalAlignment = HorizontalAlignment.Left,
                                                                  .VerticalAlignment = VerticalAlignment.Center,
                                                                  .IsThreeState = False}

    Private WithEvents mInputText As EditableTextBlock = New EditableTextBlock With {.Text = Me.Name,
                                                                                     .IsEditable = True,
                                                                                     .HorizontalAlignment = HorizontalAlignment.Center,
                                                                                     .VerticalAlignment = VerticalAlignment.Center}

    Private mIsCheckable As Boolean = False
    Private mHeaderGrid As Grid = New Grid
    ''' <summary>
    ''' Because the field is WithEvents, each newly assigned timer is hooked to mTimer_Tick
    ''' automatically. A Windows Forms timer raises Tick through the UI thread's message loop.
    ''' </summary>
    Private WithEvents mTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' True while a slow-click timer is pending. Any further click in that window cancels it.
    ''' </summary>
    Private mTimerIsBusy As Boolean = False

    Public Sub New()
        MyBase.New()
        mHeaderGrid.Children.Add(mInputText)
        ' The base Header holds the grid, while the shadowed Header below exposes only the text.
        MyBase.Header = mHeaderGrid
        ' New items start non-editable, so neither the slow-click timer nor HeaderText opens edit
        ' mode until IsEditable is set.
        IsEditable = False
    End Sub

    Public Shadows Property Header As Object
        Get
            Return mInputText.Text
        End Get
        Set(value As Object)
            HeaderText = value.ToString
        End Set
    End Property

    Public Property HeaderText As String
        Get
            Return mInputText.Text
        End Get
        Set(value As String)
            ' Entering and at once accepting edit mode makes a change from code look like a
            ' committed edit: OldHeaderText becomes the previous text and TextChangedAccepted is
            ' raised. When IsEditable is False both mode changes are ignored, so only the text
            ' changes and no event fires.
            mInputText.IsInEditMode = True
            mInputText.Text = value
            AcceptEdit()
        End Set
    End Property

    Public ReadOnly Property OldHeaderText As String
        Get
            Return mInputText.OldText
        End Get
    End Property

    Public Property IsEditable As Boolean
        Get
            Return mInputText.IsEditable
        End Get
        Set(value As Boolean)
            mInputText.IsEditable = value
        End Set
    End Property

    Public Property IsInEdit As Boolean
        Get
            Return mInputText.IsInEditMode
        End Get
        Set(value As Boolean)
            mInputText.IsInEditMode = value
        End Set
    End Property

    Public Property IsCheckable As Boolean
        Get
            Return mIsCheckable
        End Get
        Set(value As Boolean)
            ' Only transitions act, so setting True twice adds the check box once. Both controls
            ' share one grid cell, and the 15-unit left margin keeps the text clear of the
            ' left-aligned check box.
            If Not mIsCheckable And value Then
                mInputText.Margin = New Thickness(15, 0, 0, 0)
                mHeaderGrid.Children.Add(mCheckBox)
                mIsCheckable = True
            ElseIf mIsCheckable And Not value Then
                mHeaderGrid.Children.Remove(mCheckBox)
                mInputText.Margin = New Thickness(0)
                mIsCheckable = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' A write here sets the check box directly, which fires its Checked or Unchecked handler and
    ''' propagates like a click. Nothing fires neither event, so it is not propagated.
    ''' </summary>
    Public Property IsChecked As Boolean?
        Get
            Return mCheckBox.IsChecked
        End Get
        Set(value As Boolean?)
            mCheckBox.IsChecked = value
        End Set
    End Property

    Public Property IsThreeState As Boolean
        Get
            Return mCheckBox.IsThreeState
        End Get
        Set(value As Boolean)
            mCheckBox.IsThreeState = value
        End Set
    End Property

    Public Property CheckBoxToolTip As ToolTip
        Get
            Return TryCast(mCheckBox.ToolTip, ToolTip)
        End Get
        Set(value As ToolTip)
            mCheckBox.ToolTip = value
        End Set
    End Property

    ''' <summary>
    ''' The menu is attached to the text, so only right-clicks on the text open it.
    ''' </summary>
    Public Shadows Property ContextMenu As ContextMenu
        Get
            Return mInputText.ContextMenu
        End Get
        Set(value As ContextMenu)
            mInputText.ContextMenu = value
        End Set
    End Property

    Public ReadOnly Property MyChildren As ExtendedTreeItem()
        Get
            ' Entries that are not ExtendedTreeItem are skipped. The array is a snapshot, so later
            ' changes to Items do not affect it.
            Dim children As New List(Of ExtendedTreeItem)
            Dim child As ExtendedTreeItem
            For Each obj As Object In Items
                child = TryCast(obj, ExtendedTreeItem)
                If child IsNot Nothing Then children.Add(child)
            Next
            Return children.ToArray
        End Get
    End Property

    Public ReadOnly Property MyParent As ExtendedTreeItem
        Get
            ' Uses the logical parent. A top-level item, whose parent is the tree view, returns
            ' Nothing, which ends upward check propagation.
            Return TryCast(Parent, ExtendedTreeItem)
        End Get
    End Property
#End Region

#Region "Events"
    ''' <summary>
    ''' Both routed events bubble from the item, so one handler on the tree view receives them from
    ''' items at any depth.
    ''' </summary>
    Public Shared ReadOnly TextChangedAcceptedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("TextChangedAccepted", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ExtendedTreeItem))

    Public Custom Event TextChangedAccepted As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            [AddHandler](TextChangedAcceptedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](TextChangedAcceptedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    Public Shared ReadOnly CheckedChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("CheckedChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ExtendedTreeItem))

    Public Custom Event CheckedChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            [AddHandler](CheckedChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](CheckedChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event
#End Region

#Region "Methods"
    Public Sub AcceptEdit()
        mInputText.IsInEditMode = False
    End Sub

    Public Sub CancelEdit()
        mInputText.CancelEdit()
    End Sub

    ''' <summary>
    ''' All children equal gives that value, and any difference gives Nothing. The HasValue tests
    ''' are needed because comparing with Nothing makes &lt;&gt; yield Nothing, which If treats as
    ''' false. For children True then Nothing, &lt;&gt; alone would keep True, but the HasValue test
    ''' turns the result into Nothing. For True, True, False the loop stops at the third child and
    ''' the state becomes Nothing. Items without children keep their state.
    ''' </summary>
    Private Sub VerifyCheckState()
        Dim children As ExtendedTreeItem()
        Dim state As Boolean? = Nothing
        children = MyChildren
        If children.Count > 0 Then
            For i As Integer = 0 To children.Count - 1
                Dim childState As Boolean? = children(i).IsChecked
                If i = 0 Then
                    state = childState
                Else
                    If state <> childState Or (state.HasValue And Not childState.HasValue) Or (Not state.HasValue And childState.HasValue) Then
                        state = Nothing
                        Exit For
                    End If
                End If
            Next
            ' Children are not rewritten, which would erase their mixed states. The parent is
            ' asked to re-verify, so the change climbs up to the top-level item.
            SetIsChecked(state, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Descendants get updateParent False, so ancestors are not re-verified once per child. The
    ''' single upward pass starts from the item where the change began.
    ''' </summary>
    Private Sub SetIsChecked(value As Boolean?, updateChildren As Boolean, updateParent As Boolean)
        mStopAutoCheck = True
        mCheckBox.IsChecked = value
        If updateChildren Then
            For Each child As ExtendedTreeItem In MyChildren
                child.SetIsChecked(value, True, False)
            Next
        End If
        If updateParent AndAlso MyParent IsNot Nothing Then
            MyParent.VerifyCheckState()
        End If
        mStopAutoCheck = False
    End Sub

    ''' <summary>
    ''' IsChecked is read again because the box already holds the new value. No event is raised
    ''' before the item is loaded, so states set while building the tree stay silent.
    ''' </summary>
    Private Sub mCheckBox_CheckChanged(sender As Object, e As RoutedEventArgs) Handles mCheckBox.Unchecked, mCheckBox.Checked
        If Not mStopAutoCheck Then
            SetIsChecked(IsChecked, True, True)
            IsSelected = True
            If IsLoaded Then RaiseEvent CheckedChanged(Me, New RoutedEventArgs(CheckedChangedEvent, Me))
        End If
    End Sub

    Private Sub mInputText_TextChanged() Handles mInputText.TextChanged
        RaiseEvent TextChangedAccepted(Me, New RoutedEventArgs(TextChangedAcceptedEvent, Me))
    End Sub

    ''' <summary>
    ''' A click on an already selected item starts a 500 ms timer whose tick enters edit mode. The
    ''' click must land inside the text bounds, excluding the bottom 5 units, outside edit mode and
    ''' at least 500 ms after the previous click. Any click while the timer is pending cancels it,
    ''' so a double-click never renames. With text 100 by 20, a click at (50,14) qualifies but one
    ''' at (50,16) does not.
    ''' </summary>
    Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As MouseButtonEventArgs)
        If Not mTimerIsBusy Then
            If IsSelected Then
                Dim pos As Point = e.GetPosition(mInputText)
                Dim isBelowMax As Boolean = pos.X <= mInputText.ActualWidth AndAlso pos.Y <= mInputText.ActualHeight - 5
                Dim isAboveMin As Boolean = pos.X >= 0 AndAlso pos.Y >= 0
                Dim isSlowClick As Boolean = (Now - mLastClick).TotalMilliseconds >= 500
                If isBelowMax Then
                    If isAboveMin AndAlso Not mInputText.IsInEditMode Then
                        If isSlowClick Then
                            mTimerIsBusy = True
                            mTimer = New System.Windows.Forms.Timer With {.Interval = 500}
                            mTimer.Start()
                        End If
                    End If
                End If
            End If
        Else
            mTimer.Stop()
            mTimer.Dispose()
            mTimerIsBusy = False
        End If
        ' Recorded on every click, including those that start or cancel the timer, so the 500 ms
        ' gap is measured from the latest press.
        mLastClick = Now
        MyBase.OnPreviewMouseLeftButtonDown(e)
    End Sub

    Protected Overrides Sub OnPreviewMouseRightButtonDown(e As MouseButtonEventArgs)
        ' Selecting on right-click makes the selected item the same one whose context menu opens.
        If (mInputText.IsMouseOver Or mCheckBox.IsMouseOver) AndAlso Not IsSelected Then
            IsSelected = True
        End If
        MyBase.OnPreviewMouseRightButtonDown(e)
    End Sub

    Protected Overrides Sub OnItemsChanged(e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        MyBase.OnItemsChanged(e)
        ' Adding or removing children can change the combined state, so it is recomputed after
        ' each collection change.
        VerifyCheckState()
    End Sub

    Private Sub mTimer_Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
        mTimer.Stop()
        mTimer.Dispose()
        mTimerIsBusy = False
        ' Has no effect while IsEditable is False.
        mInputText.IsInEditMode = True
    End Sub
#End Region

End Class
