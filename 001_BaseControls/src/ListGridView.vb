' Shows a list of items in a grid with bindable columns, and lets the user sort, group and show or
' hide columns. Columns come from the table's columns or from the item type's properties when
' AutoGenerateColumns is set. When ItemsSource changes, the source's default collection view is
' kept in mStockView, and the stored Sorting comparer and Filter are pushed into it again.
' Sorting, grouping and refresh then act on that view if there is one, and on Items if not. Header
' clicks and the shared header context menu change each column's SortDirection, IsActive or
' grouping. SetSorting turns those changes into plain SortDescriptions, or into the comparer's
' PropertySortDescription list when a comparer is set.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

Public Class ListGridView
    Inherits DragDropListView
    ''' <summary>
    ''' The one grid view this control owns. ShowGrid swaps it in and out of View. Changes to its
    ''' Columns collection decide which headers get the shared context menu.
    ''' </summary>
    Private mGridView As BindedGridView
    ''' <summary>
    ''' Declared WithEvents so that a PropertyChanged from the filter reaches
    ''' Options_PropertyChanged, which refreshes the view.
    ''' </summary>
    Private WithEvents mFilter As IFilterBase = Nothing
    ''' <summary>
    ''' When this is set, SetSorting edits this comparer's SortDescriptions instead of the view's
    ''' own SortDescriptions. Its PropertyChanged also triggers a refresh.
    ''' </summary>
    Private WithEvents mSorting As PropertyComparer = Nothing
    ''' <summary>
    ''' The default view of the current ItemsSource. It is reset to Nothing on every source change.
    ''' It stays Nothing for a null source, for a DataView, and when the default view is not a
    ''' ListCollectionView and the source is not a BindingList(Of Object).
    ''' </summary>
    Private mStockView As CollectionView = Nothing
    ''' <summary>
    ''' Keyed by column PropertyName. It is read only when a group is added from the header menu, so
    ''' a converter must be registered before the user groups by that column.
    ''' </summary>
    Private mGroupingConverters As New Dictionary(Of String, IValueConverter)
    ''' <summary>
    ''' One menu shared by every header. Its items are rebuilt on each Opened event and emptied on
    ''' each Closed event.
    ''' </summary>
    Private mHeaderContextMenu As ContextMenu

    Public ReadOnly Property AvailableBindedColumns As BindedGridViewColumnList
        Get
            Return mGridView.AvailableBindedColumns
        End Get
    End Property

    Public ReadOnly Property GroupingConverters As Dictionary(Of String, IValueConverter)
        Get
            Return mGroupingConverters
        End Get
    End Property

    ''' <summary>
    ''' Both the Group menu and its click handler read and edit this collection, so they always act
    ''' on the same view that displays the groups.
    ''' </summary>
    Public ReadOnly Property GroupDescriptions As ObservableCollection(Of GroupDescription)
        Get
            If Not mStockView Is Nothing Then
                Return mStockView.GroupDescriptions
            Else
                Return Me.Items.GroupDescriptions
            End If
        End Get
    End Property

    Public Overridable Property Filter As IFilterBase
        Get
            Return mFilter
        End Get
        Set(value As IFilterBase)
            ' Nothing is ignored, so a filter cannot be cleared through this property. With no
            ' stock view, or one that cannot filter such as a BindingListCollectionView, the
            ' filter is only stored, and it is applied when the next ItemsSource gets a view.
            If Not value Is Nothing Then
                mFilter = value
                If Not mStockView Is Nothing AndAlso mStockView.CanFilter Then
                    ' The current filter's Filter method becomes the view's predicate. Setting a
                    ' new filter object rebinds the predicate to that object.
                    mStockView.Filter = AddressOf Me.Filter.Filter
                End If
            End If
        End Set
    End Property

    Public Overridable Property Sorting As PropertyComparer
        Get
            Return mSorting
        End Get
        Set(value As PropertyComparer)
            ' Nothing is ignored here as well. A ListCollectionView receives the comparer as
            ' CustomSort. Any other view only stores it, and it is used again on the next source
            ' change.
            If Not value Is Nothing Then
                mSorting = value
                If Not mStockView Is Nothing Then
                    If TypeOf mStockView Is ListCollectionView Then
                        DirectCast(mStockView, ListCollectionView).CustomSort = mSorting
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read only in OnPreviewKeyDown, where it gates removing the selected items with the Delete
    ''' key.
    ''' </summary>
    Public Property CanDeleteItemsWithDelKey As Boolean = False

    ''' <summary>
    ''' Checked only inside OnItemsSourceChanged. Changing it after ItemsSource is set has no effect
    ''' until the source is replaced.
    ''' </summary>
    Public Property AutoGenerateColumns As Boolean = False

    Public Property ShowGrid As Boolean
        Get
            ' True only while the owned grid view is the active View. Any other view, or none,
            ' reads as False.
            Return Me.View Is Me.mGridView
        End Get
        Set(value As Boolean)
            If value Then
                Me.View = mGridView
            Else
                Me.View = Nothing
            End If
        End Set
    End Property

    Public Sub New()
        ' Click events bubble up from every ButtonBase inside the list, not only from headers.
        ' ColumnHeader_Click keeps only the clicks whose original source is a
        ' GridViewColumnHeader.
        Me.AddHandler(System.Windows.Controls.Primitives.ButtonBase.ClickEvent, New RoutedEventHandler(AddressOf ColumnHeader_Click))
        mGridView = New BindedGridView(False)
        Dim cm As New ContextMenu
        ' The menu has no fixed items. Opened fills it for the header under the mouse, and Closed
        ' empties it.
        AddHandler cm.Opened, AddressOf mColumnsCtx_Opening
        AddHandler cm.Closed, AddressOf mColumnsCtx_Closing
        mHeaderContextMenu = cm


        ' Headers of columns added later get the menu here, because Loaded only covers the headers
        ' that already exist.
        AddHandler mGridView.Columns.CollectionChanged, AddressOf AvailableColumnsChanged
        Me.View = Me.mGridView

        ' The merged dictionary must be added before the next line, because the ListViewGroupStyle
        ' resource is looked up through it.
        Me.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("BaseControls;component/CommonStyles.xaml", UriKind.RelativeOrAbsolute)})

        Me.GroupStyle.Add(Me.Resources("ListViewGroupStyle"))
    End Sub

    Public Overridable Sub RefreshView()
        If Not mStockView Is Nothing Then
            ' A refresh re-runs the filter, the sort and the grouping on the view.
            ' Options_PropertyChanged calls this whenever the filter or the comparer changes.
            mStockView.Refresh()
        Else
            Me.Items.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Column headers exist only after the template is applied, so the menu is attached at Loaded
    ''' instead of in the constructor.
    ''' </summary>
    Private Sub MyBase_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        For Each gch As GridViewColumnHeader In GetVisualChildCollection(Of GridViewColumnHeader)(Me)
            gch.ContextMenu = mHeaderContextMenu
        Next
    End Sub

    Private Sub AvailableColumnsChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
            ' On an add, every header found gets the menu again, including the ones that already
            ' had it. Repeating the assignment does no harm.
            For Each gch As GridViewColumnHeader In GetVisualChildCollection(Of GridViewColumnHeader)(Me)
                gch.ContextMenu = mHeaderContextMenu
            Next
        ElseIf e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
            For Each gch As GridViewColumnHeader In GetVisualChildCollection(Of GridViewColumnHeader)(Me)
                ' Only the headers whose column is among the removed columns lose the menu.
                If e.OldItems.Cast(Of GridViewColumn).Contains(gch.Column) Then
                    gch.ContextMenu = Nothing
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Searches the visual tree depth first. It does not descend into a match, so a T nested inside
    ''' another T is not collected. It returns an empty list when the parent has no children.
    ''' </summary>
    Private Function GetVisualChildCollection(Of T As Visual)(parent As DependencyObject) As List(Of T)
      Dim visualCollection As New List(Of T)()
      Dim count As Integer = VisualTreeHelper.GetChildrenCount(parent)
      For i As Integer = 0 To count - 1
          Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)
          If TypeOf child Is T Then
              visualCollection.Add(TryCast(child, T))
          ElseIf child IsNot Nothing Then
              visualCollection.AddRange(GetVisualChildCollection(Of T)(child))
          End If
      Next

      Return visualCollection
    End Function

    ''' <summary>
    ''' Returns the first T found depth first, testing each child before its descendants. It returns
    ''' Nothing when the subtree holds none.
    ''' </summary>
    Private Function GetVisualChild(Of T As Visual)(parent As DependencyObject) As T
        Dim child As T = Nothing
        ' Call the helper method with stop condition: 
        ' the number of children of the specified parent.
        Dim numVisuals As Integer = VisualTreeHelper.GetChildrenCount(parent)
        For i As Integer = 0 To numVisuals - 1
            Dim v As Visual = DirectCast(VisualTreeHelper.GetChild(parent, i), Visual)
            child = TryCast(v, T)
            If child Is Nothing Then
                child = GetVisualChild(Of T)(v)
            End If
            If child IsNot Nothing Then
                Exit For
            End If
        Next

        Return child
    End Function

    Private Sub mColumnsCtx_Opening(sender As Object, e As RoutedEventArgs)
        Dim cm As ContextMenu = DirectCast(sender, ContextMenu)
        cm.Items.Clear()

        ' The menu opened on some header, so a hit test at the mouse position finds which one. If
        ' no header is under the pointer, the menu shows no sort entries, only the column toggles
        ' and the Group submenu.
        Dim hit = VisualTreeHelper.HitTest(Me, Mouse.GetPosition(Me))
        If hit IsNot Nothing Then
            Dim clickedColHead = FindAnchestor(Of GridViewColumnHeader)(hit.VisualHit)
            If clickedColHead IsNot Nothing Then
                If TypeOf clickedColHead.Column Is BindedGridViewColumn Then
                    Dim column As BindedGridViewColumn = clickedColHead.Column
                    ' The first header seen for a column is cached on it. ColumnHeader_Click
                    ' caches it the same way.
                    If column.ColHeader Is Nothing Then
                        column.ColHeader = clickedColHead
                    End If
                    Dim sortAsc As New MenuItem()
                    sortAsc.Header = "Sort " & column.Header.ToString() & " ascending"
                    sortAsc.Tag = column
                    sortAsc.IsCheckable = True
                    ' SortDirection can be Nothing, so it is checked before the comparison. A
                    ' column with no sort leaves both items unchecked.
                    sortAsc.IsChecked = (column.SortDirection IsNot Nothing AndAlso column.SortDirection = ListSortDirection.Ascending)
                    AddHandler sortAsc.Click, AddressOf mColumnsCtxSortAsc_Click
                    cm.Items.Add(sortAsc)
                    Dim sortDesc As New MenuItem()
                    sortDesc.Header = "Sort " & column.Header.ToString() & " descending"
                    sortDesc.Tag = column
                    sortDesc.IsCheckable = True
                    sortDesc.IsChecked = (column.SortDirection IsNot Nothing AndAlso column.SortDirection = ListSortDirection.Descending)
                    AddHandler sortDesc.Click, AddressOf mColumnsCtxSortDesc_Click
                    cm.Items.Add(sortDesc)

                    cm.Items.Add(New Separator)
                End If
            End If
        End If

        ' One checkable entry per available column. A click toggles IsActive, which decides
        ' whether the column is shown.
        For Each column As BindedGridViewColumn In mGridView.AvailableBindedColumns
            Dim menuItem As New MenuItem()
            menuItem.Header = column.Header
            menuItem.Tag = column
            menuItem.IsCheckable = True
            menuItem.IsChecked = column.IsActive
            AddHandler menuItem.Click, AddressOf mColumnsCtxItem_Click
            cm.Items.Add(menuItem)
        Next

        cm.Items.Add(New Separator)
        Dim groupItem As New MenuItem
        groupItem.Header = "Group for ..."

        For Each column As BindedGridViewColumn In mGridView.AvailableBindedColumns
            Dim groupDesc As New MenuItem
            groupDesc.Header = column.Header
            groupDesc.Tag = column
            groupDesc.IsCheckable = True
            ' Checked when any existing PropertyGroupDescription groups by this column's
            ' PropertyName.
            If GroupDescriptions.Where(Function(gd) (TypeOf gd Is PropertyGroupDescription AndAlso DirectCast(gd, PropertyGroupDescription).PropertyName = column.PropertyName)).Count > 0 Then
                groupDesc.IsChecked = True
            End If
            AddHandler groupDesc.Click, AddressOf mColumnsCtxGroupItem_Click
            groupItem.Items.Add(groupDesc)
        Next

        cm.Items.Add(groupItem)

    End Sub

    Private Sub mColumnsCtx_Closing(sender As Object, e As RoutedEventArgs)
        Dim cm As ContextMenu = DirectCast(sender, ContextMenu)
        ' Only MenuItem entries are handled here; the Separator entries are skipped.
        For Each item As MenuItem In cm.Items.Cast(Of Object).Where(Function(m) TypeOf m Is MenuItem)
            If item.Name = "groupItem" Then
                For Each submenu As MenuItem In item.Items
                    RemoveHandler item.Click, AddressOf mColumnsCtxGroupItem_Click
                Next
                item.Items.Clear()
            Else
                RemoveHandler item.Click, AddressOf mColumnsCtxItem_Click
                RemoveHandler item.Click, AddressOf mColumnsCtxSortAsc_Click
                RemoveHandler item.Click, AddressOf mColumnsCtxSortDesc_Click
            End If
        Next
        cm.Items.Clear()
    End Sub

    Private Sub mColumnsCtxItem_Click(sender As Object, e As RoutedEventArgs)
        Dim menuItem As MenuItem = sender
        Dim column As BindedGridViewColumn = menuItem.Tag
        ' Flips IsActive each time. The check mark on the item comes from IsCheckable, and the
        ' menu is rebuilt the next time it opens.
        column.IsActive = Not column.IsActive
    End Sub

    Private Sub mColumnsCtxSortAsc_Click(sender As Object, e As RoutedEventArgs)
        Dim menuItem As MenuItem = sender
        Dim column As BindedGridViewColumn = menuItem.Tag
        ' Picking the direction that is already active clears the sort. For example, Ascending
        ' becomes Nothing, while Nothing or Descending becomes Ascending.
        If column.SortDirection IsNot Nothing AndAlso column.SortDirection = ListSortDirection.Ascending Then
            column.SortDirection = Nothing
        Else
            column.SortDirection = ListSortDirection.Ascending
        End If
        SetSorting(column)
    End Sub

    Private Sub mColumnsCtxSortDesc_Click(sender As Object, e As RoutedEventArgs)
        Dim menuItem As MenuItem = sender
        Dim column As BindedGridViewColumn = menuItem.Tag
        ' Same toggle as the ascending entry, for Descending.
        If column.SortDirection IsNot Nothing AndAlso column.SortDirection = ListSortDirection.Descending Then
            column.SortDirection = Nothing
        Else
            column.SortDirection = ListSortDirection.Descending
        End If
        SetSorting(column)
    End Sub

    Private Sub mColumnsCtxGroupItem_Click(sender As Object, e As RoutedEventArgs)
        Dim menuItem As MenuItem = sender
        Dim column As BindedGridViewColumn = menuItem.Tag
        ' Grouping has a single level. Clicking the grouped column removes all grouping. Clicking
        ' another column replaces it: grouped by Name, a click on Age clears Name and adds Age.
        Dim contains As Boolean = GroupDescriptions.Where(Function(gd) (TypeOf gd Is PropertyGroupDescription AndAlso DirectCast(gd, PropertyGroupDescription).PropertyName = column.PropertyName)).Count > 0
        GroupDescriptions.Clear()
        If Not contains Then
            ' If the user has registered a converter for this property, it turns each value into
            ' its group key.
            If mGroupingConverters.ContainsKey(column.PropertyName) Then
                GroupDescriptions.Add(New PropertyGroupDescription(column.PropertyName, mGroupingConverters(column.PropertyName)))
            Else
                GroupDescriptions.Add(New PropertyGroupDescription(column.PropertyName))
            End If
        End If
    End Sub

    Private Sub MyBase_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If e.NewValue IsNot Nothing Then
            ' A DataTable context binds ItemsSource to the DataContext itself through a Binding
            ' with no path. Any other context leaves ItemsSource as it is.
            If TypeOf e.NewValue Is DataTable Then
                Me.SetBinding(ItemsControl.ItemsSourceProperty, New Binding())
            End If
        End If
    End Sub

    Protected Overrides Sub OnItemsSourceChanged(oldValue As System.Collections.IEnumerable, newValue As System.Collections.IEnumerable)
        ' The old view is dropped before anything else, so no step below sees the previous
        ' source's view.
        mStockView = Nothing
        If newValue IsNot Nothing Then
            ' For a DataView, mStockView stays Nothing, so sorting, grouping and refresh go
            ' through Items. Because the filter setter needs a view that can filter, a stored
            ' filter is not applied here.
            If TypeOf newValue Is DataView Then
                If AutoGenerateColumns Then
                    Dim dv As DataView = newValue
                    AvailableBindedColumns.Clear()
                    If Not dv.Table Is Nothing Then
                        If dv.Table.Columns.Count > 0 Then
                            For i As Integer = 0 To dv.Table.Columns.Count - 1
                                Dim dc As DataColumn = dv.Table.Columns(i)
                                ' Starting width is the header text plus 30, and the widest cell
                                ' text wins. Example: header 60 and widest cell 120 gives 120,
                                ' then 135 after the 15 below.
                                Dim maxrowwidth As Double = GetTextWidth(dc.ColumnName) + 30
                                Dim temprowwidth As Double = 0
                                For Each dr As DataRow In dv.Table.Rows
                                    Try
                                        temprowwidth = GetTextWidth(dr.Item(i).ToString)
                                        If (temprowwidth > maxrowwidth) Then
                                            maxrowwidth = temprowwidth
                                        End If
                                    Catch ex As Exception

                                    End Try
                                Next
                                ' The starting value is at least 30, so this adds 15 for every
                                ' generated table column.
                                If maxrowwidth <> 0 Then
                                    maxrowwidth += 15
                                End If
                                AvailableBindedColumns.Add(dc.ColumnName, dc.ColumnName, maxrowwidth)
                            Next
                        End If
                    End If
                End If
            Else
                If AutoGenerateColumns Then
                    AvailableBindedColumns.Clear()
                    ' The item type comes from the source's IEnumerable(Of T). If it is Nothing,
                    ' no columns are generated.
                    Dim itTypeInfo As Type = GetGenericItemType(newValue)
                    If Not itTypeInfo Is Nothing Then
                        Dim lst As New List(Of String)
                        ' Primitives and strings get one column with an empty property name,
                        ' headed by the type name, so each cell shows the item itself.
                        If itTypeInfo.IsPrimitive Or itTypeInfo Is GetType(String) Then
                            ' GetTextListWidth already adds 15 to a nonzero result, and 15 more is
                            ' added below. For example, widest text 100 gives 115, then 130.
                            Dim maxrowwidth As Double = GetTextListWidth(newValue.Cast(Of Object).Where(Function(i) i IsNot Nothing).Select(Function(i) i.ToString))
                            If maxrowwidth <> 0 Then
                                maxrowwidth += 15
                            End If
                            AvailableBindedColumns.Add("", itTypeInfo.Name, maxrowwidth)
                        Else
                            For Each prop As PropertyDescriptor In System.ComponentModel.TypeDescriptor.GetProperties(itTypeInfo)
                                ' Only items whose property value is not Nothing count toward the
                                ' width. Every item is read for every property.
                                Dim maxrowwidth As Double = GetTextListWidth(newValue.Cast(Of Object).Where(Function(i) prop.GetValue(i) IsNot Nothing).Select(Function(i) prop.GetValue(i).ToString))
                                If maxrowwidth <> 0 Then
                                    maxrowwidth += 15
                                End If
                                AvailableBindedColumns.Add(prop.Name, prop.Name, maxrowwidth)
                            Next
                        End If
                    End If
                End If
                ' Only a source of exactly BindingList(Of Object) takes this branch. For other
                ' sources the view is cast to ListCollectionView. If that cast fails, the
                ' exception is caught and mStockView stays Nothing.
                If TypeOf newValue Is BindingList(Of Object) Then
                    mStockView = CType(CollectionViewSource.GetDefaultView(newValue), BindingListCollectionView)
                Else
                    Try
                        mStockView = CType(CollectionViewSource.GetDefaultView(newValue), ListCollectionView)
                    Catch ex As Exception

                    End Try

                End If
            End If
            ' Running the setters again pushes the stored comparer and filter into the new view.
            ' Values that are Nothing are skipped, because both setters ignore Nothing.
            Sorting = mSorting
            Filter = mFilter
        End If
        ' The base call comes last, so mStockView is already set for the new source.
        MyBase.OnItemsSourceChanged(oldValue, newValue)
    End Sub

    Protected Overrides Sub OnPreviewKeyDown(e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Delete Then
            Try
                If CanDeleteItemsWithDelKey And Not Me.SelectedItem Is Nothing Then
                    ' ToList takes a snapshot first, because removing items changes SelectedItems
                    ' during the loop.
                    For Each itm In Me.SelectedItems.Cast(Of Object).ToList()
                        If Not Me.ItemsSource Is Nothing Then
                            ' With a bound source, items are removed through IList; a source that
                            ' is not an IList is left unchanged. Items is edited directly only
                            ' when there is no ItemsSource.
                            If TypeOf Me.ItemsSource Is IList Then
                                DirectCast(Me.ItemsSource, IList).Remove(itm)
                            End If
                        Else
                            Me.Items.Remove(itm)
                        End If
                    Next
                End If

            Catch ex As Exception
            End Try
        End If
        MyBase.OnPreviewKeyDown(e)
    End Sub

    Private Sub SetSorting(gci As BindedGridViewColumn)
        ' Holding Ctrl adds the column to the current multi-column sort or updates it there.
        ' Without Ctrl, this column's sort replaces all others.
        Dim addwithstanding As Boolean = (Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl))
        If mSorting Is Nothing Then
            Dim itms As Collections.ObjectModel.Collection(Of ComponentModel.SortDescription) = Me.Items.SortDescriptions
            If Not mStockView Is Nothing Then
                ' The view's SortDescriptions are used when there is a view, and Items'
                ' SortDescriptions otherwise, the same choice RefreshView makes.
                itms = mStockView.SortDescriptions
            End If
            If Not addwithstanding Then
                itms.Clear()
                ' In replace mode every other column's direction is reset, so their header states
                ' match the one remaining sort.
                For Each cgci As BindedGridViewColumn In mGridView.AvailableBindedColumns
                    If cgci IsNot gci Then
                        'setalfel pe none
                        cgci.SortDirection = Nothing
                    End If
                Next
                If gci.SortDirection IsNot Nothing Then
                    itms.Add(gci.GetSortDesc)
                End If
            Else
                Dim contains As Boolean = False
                If itms.Count > 0 Then
                    ' An existing entry is replaced at the same index to keep its priority. For
                    ' example, with [Name asc, Age asc], Ctrl plus Name descending gives [Name
                    ' desc, Age asc]. A column whose sort was cleared is removed.
                    For i As Integer = 0 To itms.Count - 1
                        If itms(i).PropertyName = gci.PropertyName Then
                            contains = True
                            If Not gci.SortDirection Is Nothing Then
                                itms.RemoveAt(i)
                                itms.Insert(i, gci.GetSortDesc)
                                Exit For
                            Else
                                itms.RemoveAt(i)
                                Exit For
                            End If
                        End If
                    Next i
                End If
                If Not contains Then
                    If gci.SortDirection IsNot Nothing Then
                        itms.Add(gci.GetSortDesc)
                    End If
                End If

            End If
        Else
            '' obtain the type of the elements from IEnumerable<_T> if exists
            Dim itemType As Type = Nothing
            ' The item type comes from the first IEnumerable(Of T) the source implements, and
            ' PropertySortDescription is built against it. Items without ItemsSource fall back
            ' to the first item's type.
            Dim type As Type = If(ItemsSource, Items).[GetType]()
            ' The type scan here works like GetGenericItemType, but it falls back to the first
            ' item in Items, or to Object when the list is empty.
            Dim interfaces As Type() = type.GetInterfaces()
            For Each intf As Type In interfaces
                If intf.IsGenericType AndAlso intf.GetGenericTypeDefinition() Is GetType(IEnumerable(Of )) Then
                    '' exactly one argument
                    Dim args As Type() = intf.GetGenericArguments()
                    If args.Length > 0 Then
                        itemType = args(0)
                        Exit For
                    End If
                End If
            Next
            '' if no type detected, then:
            If itemType Is Nothing Then
                '' if first item is not null, then try get the type from it
                If Items.Count > 0 Then
                    itemType = Items(0).[GetType]()
                    '' if all elements are null, then we can assume any type (e.g., "object") so it wouldn't matter for sorting
                Else
                    itemType = GetType(Object)
                End If
            End If


            ' Same replace or merge logic as the branch above, applied to the comparer's
            ' PropertySortDescription list built for itemType.
            If Not addwithstanding Then
                mSorting.SortDescriptions.Clear()
                For Each cgci As BindedGridViewColumn In mGridView.AvailableBindedColumns
                    If cgci IsNot gci Then
                        'setalfel pe none
                        cgci.SortDirection = Nothing
                    End If
                Next
                If gci.SortDirection IsNot Nothing Then
                    mSorting.SortDescriptions.Add(New PropertySortDescription(gci.GetSortDesc.PropertyName, itemType, gci.GetSortDesc.Direction))
                End If
            Else
                Dim contains As Boolean = False
                If mSorting.SortDescriptions.Count > 0 Then
                    For i As Integer = 0 To mSorting.SortDescriptions.Count - 1
                        ' Entries are matched by descriptor name, which is expected to equal the
                        ' column's PropertyName.
                        If mSorting.SortDescriptions(i).Descriptor.Name = gci.PropertyName Then
                            contains = True
                            If gci.SortDirection IsNot Nothing Then
                                mSorting.SortDescriptions.RemoveAt(i)
                                mSorting.SortDescriptions.Insert(i, New PropertySortDescription(gci.GetSortDesc.PropertyName, itemType, gci.GetSortDesc.Direction))
                                Exit For
                            Else
                                mSorting.SortDescriptions.RemoveAt(i)
                                Exit For
                            End If
                        End If
                    Next i
                End If
                If Not contains Then
                    If gci.SortDirection IsNot Nothing Then
                        mSorting.SortDescriptions.Add(New PropertySortDescription(gci.GetSortDesc.PropertyName, itemType, gci.GetSortDesc.Direction))
                    End If
                End If
            End If

            ' Without a view, Items cannot take the comparer, so its descriptions are copied to
            ' Items.SortDescriptions as plain SortDescriptions.
            If mStockView Is Nothing Then
                Me.Items.SortDescriptions.Clear()
                For Each sd As SortDescription In mSorting.SortDescriptions.Select(Function(s) New SortDescription(s.Descriptor.Name, s.Direction))
                    Me.Items.SortDescriptions.Add(sd)
                Next
            End If

        End If

    End Sub

    Private Sub ColumnHeader_Click(sender As Object, e As RoutedEventArgs)
        If e.OriginalSource IsNot Nothing Then
            If TypeOf e.OriginalSource Is GridViewColumnHeader Then
                Dim gridViewColumnHeader As GridViewColumnHeader = DirectCast(e.OriginalSource, GridViewColumnHeader)
                If gridViewColumnHeader.Column IsNot Nothing Then
                    If TypeOf gridViewColumnHeader.Column Is BindedGridViewColumn Then
                        Dim column As BindedGridViewColumn = gridViewColumnHeader.Column
                        If column.ColHeader Is Nothing Then
                            column.ColHeader = gridViewColumnHeader
                        End If
                        ' Each header click moves to the next state: Nothing, then Ascending, then
                        ' Descending, then Nothing again. The change always replaces other sorts
                        ' unless Ctrl is held.
                        If column.SortDirection Is Nothing Then
                            column.SortDirection = ListSortDirection.Ascending
                        Else
                            If column.SortDirection = ListSortDirection.Ascending Then
                                column.SortDirection = ListSortDirection.Descending
                            ElseIf column.SortDirection = ListSortDirection.Descending Then
                                column.SortDirection = Nothing
                            End If
                        End If
                        SetSorting(column)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub Options_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles mFilter.PropertyChanged, mSorting.PropertyChanged
        ' Any property change on the filter or the comparer, whatever the property, leads to a
        ' full refresh.
        RefreshView()
    End Sub

    Private Function GetTextWidth(ByVal text As String) As Double
        ' Measures the text with this control's own font settings and current UI culture, so
        ' widths match what the cells display.
        Dim ft As New FormattedText(text, System.Threading.Thread.CurrentThread.CurrentUICulture, Me.FlowDirection, New Typeface(Me.FontFamily, Me.FontStyle, Me.FontWeight, Me.FontStretch), Me.FontSize, Me.Foreground)
        Return ft.Width
    End Function

    Private Function GetTextListWidth(ByVal lst As IEnumerable(Of String)) As Double
        ' Returns 0 for an empty list, otherwise the widest text plus 15. For example, widths 40
        ' and 90 give 105.
        Dim maxWidth As Double = 0
        Dim textWidth As Double = 0
        For Each itm As String In lst
            textWidth = GetTextWidth(itm)
            If (textWidth > maxWidth) Then
                maxWidth = textWidth
            End If
        Next
        If maxWidth <> 0 Then
            maxWidth += 15
        End If
        Return maxWidth
    End Function

    Private Function GetGenericItemType(ByVal ienumOf As Object) As Type
        ' used to detect type for sorting
        ' get the type of the elements from IEnumerable<_T> if exists
        Dim itemType As Type = Nothing
        ' Takes the first IEnumerable(Of T) among the runtime type's interfaces. When none is
        ' found and Items is not empty, it falls back to the runtime type of the source's first
        ' element.
        Dim type As Type = ienumOf.[GetType]()
        Dim interfaces As Type() = type.GetInterfaces()
        For Each intf As Type In interfaces
            If intf.IsGenericType AndAlso intf.GetGenericTypeDefinition() Is GetType(IEnumerable(Of )) Then
                '' exactly one argument
                Dim args As Type() = intf.GetGenericArguments()
                If args.Length > 0 Then
                    itemType = args(0)
                    Exit For
                End If
            End If
        Next
        '' if no type detected, then:
        If itemType Is Nothing And TypeOf ienumOf Is IEnumerable AndAlso Me.Items.Count > 0 Then
            ''   if first item is not null, then try get the type from it
            itemType = DirectCast(ienumOf, IEnumerable).Cast(Of Object).ElementAtOrDefault(0).[GetType]()
        End If
        Return itemType
    End Function

    Private Function FindAnchestor(Of T As DependencyObject)(current As DependencyObject) As T
        ' Walks up the visual parents starting with the element itself, and returns the nearest T.
        ' It returns Nothing when the top of the tree is reached without a match.
        Do
            If TypeOf current Is T Then
                Return DirectCast(current, T)
            End If
            Try
                current = VisualTreeHelper.GetParent(current)
            Catch ex As Exception
                'probably it was something else than a visual element, it has no visual parent
            End Try
            '' This has no parent or a visual parent??? odd.
        Loop While current IsNot Nothing
        Return Nothing
    End Function

End Class
