' Shows a list of suggestions taken from its DataContext and reports which one is highlighted or
' clicked. Selection follows the mouse: hovering over an item selects it, and leaving the control
' clears the selection. Code can also move the selection through SelectedIndex. Every selection
' change raises SelectionChanged with a ByClick flag that is False only for changes made through
' SelectedIndex. Clicking an item raises ItemClicked separately.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

''' <summary>
''' Interaction logic for SuggestionControl.xaml
''' </summary>
Partial Public Class SuggestionControl
    Inherits UserControl
    Implements ITextSearchable

    Public Shared ReadOnly ItemsTemplateProperty As System.Windows.DependencyProperty = _
        System.Windows.DependencyProperty.Register("ItemsTemplate", GetType(System.Windows.Controls.ControlTemplate), GetType(BaseControls.SuggestionControl))

    Public Shared ReadOnly SearchStringProperty As System.Windows.DependencyProperty = _
        System.Windows.DependencyProperty.Register("SearchString", GetType(String), GetType(BaseControls.SuggestionControl))

    Public Event SelectionChanged(sender As Object, e As SuggestionSelectionChangedEventArgs)
    Public Event ItemClicked(sender As Object, e As SuggestionSelectionChangedEventArgs)

    ''' <summary>
    ''' True except while a SelectedIndex assignment runs. It is read when lstResults raises
    ''' SelectionChanged, to tell code-driven changes from mouse-driven ones.
    ''' </summary>
    Private mIsClickSelection As Boolean = True

    Public Sub New()

        ' This call is required by the InitializeComponent method.
        InitializeComponent()

    End Sub

    Public Property ItemsTemplate As System.Windows.Controls.ControlTemplate
        Get
            Return DirectCast(GetValue(ItemsTemplateProperty), System.Windows.Controls.ControlTemplate)
        End Get
        Set(value As System.Windows.Controls.ControlTemplate)
            SetValue(ItemsTemplateProperty, value)
        End Set
    End Property

    Public Property SearchText As String Implements ITextSearchable.SearchText
        Get
            Dim ret As Object = GetValue(SearchStringProperty)
            ' An unset value reads back as an empty string rather than Nothing.
            If ret Is Nothing Then
                Return ""
            Else
                Return ret
            End If
        End Get
        Set(value As String)
            SetValue(SearchStringProperty, value)
        End Set
    End Property

    Public Property SelectedIndex As Integer
        Get
            Return lstResults.SelectedIndex
        End Get
        Set(value As Integer)
            ' Values outside -1..Count-1 are ignored silently, and -1 clears the selection. The
            ' flag is lowered around the assignment so the SelectionChanged it triggers reports
            ' ByClick False.
            If Not lstResults.Items Is Nothing AndAlso value >= -1 And value <= lstResults.Items.Count - 1 Then
                mIsClickSelection = False
                lstResults.SelectedIndex = value
                mIsClickSelection = True
            End If
        End Set
    End Property

    Public ReadOnly Property SelectedItem As Object
        Get
            Return lstResults.SelectedItem
        End Get
    End Property

    Public ReadOnly Property Items As IEnumerable
        Get
            ' Nothing when the DataContext is not enumerable.
            Return TryCast(DataContext, IEnumerable)
        End Get
    End Property

    Public Sub Hide()
        ' Hidden keeps the control's layout space, unlike Collapsed.
        Visibility = Windows.Visibility.Hidden
    End Sub

    Public Sub Show()
        Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub SuggestionControl_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

    End Sub

    Private Sub lstResults_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstResults.SelectionChanged
        RaiseEvent SelectionChanged(Me, New SuggestionSelectionChangedEventArgs(lstResults.SelectedItem, mIsClickSelection))
    End Sub

    Private Sub lbi_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim lbi As ListBoxItem = CType(sender, ListBoxItem)
        ' Takes the item container's DataContext as the clicked item. ByClick is always True here.
        RaiseEvent ItemClicked(Me, New SuggestionSelectionChangedEventArgs(lbi.DataContext, True))
    End Sub

    Private Sub lstResults_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lstResults.MouseMove
        ' Hit-tests at the cursor and takes the DataContext of the element found. Selection
        ' changes only when that value is one of the list's items, so hovering over other parts
        ' keeps the current selection. Selections made this way report ByClick True.
        Dim hit As HitTestResult = VisualTreeHelper.HitTest(Me, e.GetPosition(Me))
        If Not hit.VisualHit Is Nothing AndAlso TypeOf hit.VisualHit Is System.Windows.FrameworkElement Then
            Dim el As FrameworkElement = DirectCast(hit.VisualHit, FrameworkElement)
            Dim itm As Object = el.DataContext
            If Not itm Is Nothing AndAlso lstResults.Items.Contains(itm) Then lstResults.SelectedItem = itm
        End If
    End Sub

    Private Sub SuggestionControl_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        ' Clearing the selection raises SelectionChanged with a Nothing item.
        lstResults.SelectedItem = Nothing
    End Sub

    Private Sub btnClose_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Hide()
    End Sub

End Class

''' <summary>
''' Carries the affected item and whether the change came from the mouse. Both values are fixed at
''' construction.
''' </summary>
Public Class SuggestionSelectionChangedEventArgs
    Inherits EventArgs

    Private mItem As Object
    Private mByClick As Boolean = False

    Public ReadOnly Property ByClick As Boolean
        Get
            Return mByClick
        End Get
    End Property

    Public ReadOnly Property Item As Object
        Get
            Return mItem
        End Get
    End Property

    Public Sub New(item As Object, byClick As Boolean)
        mItem = item
        mByClick = byClick
    End Sub

End Class
