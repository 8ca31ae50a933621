' Code-behind for a text block that switches into an inline edit mode, commits or rolls back the
' edit, and reports each commit. IsInEditMode is the hub: entering it copies Text into OldText,
' and leaving it raises TextChanged unless CancelEdit has set the cancel flag first. The TextBox
' handlers drive those transitions from focus and keys, while FormattedText combines Text with
' TextFormat for display.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Class EditableTextBlock
    Implements INotifyPropertyChanged

#Region "Construct / Dispose / Properties"
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' The control can take keyboard focus without drawing the default focus rectangle.
        Focusable = True
        FocusVisualStyle = Nothing
    End Sub
#End Region

#Region "Dependency Properties"
    Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String),
        GetType(EditableTextBlock), New PropertyMetadata(""))
    Public Property Text As String
        Get
            Return CStr(GetValue(TextProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TextProperty, value)
        End Set
    End Property


    Public Shared ReadOnly IsEditableProperty As DependencyProperty = DependencyProperty.Register("IsEditable", GetType(Boolean),
        GetType(EditableTextBlock), New PropertyMetadata(True))
    Public Property IsEditable As Boolean
        Get
            Return GetValue(IsEditableProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsEditableProperty, value)
        End Set
    End Property


    Public Shared ReadOnly IsInEditModeProperty As DependencyProperty = DependencyProperty.Register("IsInEditMode", GetType(Boolean),
      GetType(EditableTextBlock), New PropertyMetadata(False))
    Public Property IsInEditMode As Boolean
        Get
            Return GetValue(IsInEditModeProperty)
        End Get
        Set(ByVal value As Boolean)
            ' When IsEditable is False the value is ignored in both directions. The control then
            ' can neither enter nor leave edit mode, and no TextChanged is raised.
            If Not IsEditable Then Exit Property

            If value Then
                mOldText = Text
            Else
                ' TextChanged fires on every commit, even when the text is unchanged. Only a
                ' change from True to False counts, so setting False twice raises it once.
                If IsInEditMode And Not value Then
                    If Not mCanceled Then RaiseEvent TextChanged()
                End If
            End If
            SetValue(IsInEditModeProperty, value)
        End Set
    End Property


    Public Shared ReadOnly TextFormatProperty As DependencyProperty = DependencyProperty.Register("TextFormat", GetType(String),
      GetType(EditableTextBlock), New PropertyMetadata("{0}"))
    Public Property TextFormat As String
        Get
            Return GetValue(TextFormatProperty).ToString
        End Get
        Set(ByVal value As String)
            ' An empty format falls back to the default, so FormattedText still shows Text.
            If value = "" Then value = "{0}"
            SetValue(TextFormatProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' With TextFormat "Item {0}" and Text "abc", this returns "Item abc".
    ''' </summary>
    Public ReadOnly Property FormattedText As String
        Get
            Return String.Format(TextFormat, Text)
        End Get
    End Property
#End Region

#Region "Events"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The display template binds FormattedText, which follows Text and TextFormat.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        If e.Property Is TextProperty OrElse e.Property Is TextFormatProperty Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FormattedText"))
    End Sub
    Public Event TextChanged()

    ''' <summary>
    ''' true if the user had pressed Escape
    ''' </summary>
    Private mCanceled As Boolean = False

    ''' <summary>
    ''' Text right after it enters EditMode
    ''' </summary>
    Private mOldText As String
    Public ReadOnly Property OldText As String
        Get
            Return mOldText
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' The flag is held only while edit mode is left, so the IsInEditMode setter skips TextChanged
    ''' for this single transition.
    ''' </summary>
    Public Sub CancelEdit()
        mCanceled = True
        IsInEditMode = False
        mCanceled = False
    End Sub

    Private Sub TextBox_Loaded(sender As Object, e As RoutedEventArgs)
        ' Focusing the edit box and selecting all its text lets typing replace the old value at
        ' once.
        With TryCast(sender, TextBox)
            .Focus()
            .SelectAll()
        End With
    End Sub

    Private Sub TextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        ' Losing focus commits the edit and raises TextChanged.
        If IsInEditMode Then IsInEditMode = False
    End Sub

    Private Sub TextBox_KeyDown(sender As Object, e As KeyEventArgs)
        ' Return commits the edit. Escape leaves edit mode without reporting and then restores the
        ' text saved on entry. Marking the keys handled keeps them from reaching parent controls
        ' such as the tree.
        If e.Key = Key.Return Then
            IsInEditMode = False
            e.Handled = True
        ElseIf e.Key = Key.Escape Then
            CancelEdit()
            Text = mOldText
            e.Handled = True
        End If
    End Sub
#End Region

End Class
