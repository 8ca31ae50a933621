Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports MaasOne.YahooManaged.Finance.Support

''' <summary>
''' The list of search results: the YIDs with their name, type and exchange, filtered by a
''' keyword and with the parts of ID and name that match SearchText in bold.
''' </summary>
Public Class YIDListView
    Inherits BaseControls.ListGridView
    Implements BaseControls.ITextSearchable

    Public Shared ReadOnly SearchTextProperty As DependencyProperty = DependencyProperty.Register("SearchText", GetType(String), GetType(YIDListView))

    Private Shared ReadOnly mBoldConverter As New BaseControls.SuggTextConverter

    Public ReadOnly Property YItems As New ObservableCollection(Of YID)

    Public Shadows ReadOnly Property Filter As YIDFilter
        Get
            Return MyBase.Filter
        End Get
    End Property

    Public Property SearchText As String Implements BaseControls.ITextSearchable.SearchText
        Get
            Return GetValue(SearchTextProperty)
        End Get
        Set(value As String)
            SetValue(SearchTextProperty, value)
        End Set
    End Property

    Public Sub New()
        MyBase.Filter = New YIDFilter
        Me.ItemsSource = YItems
        AvailableBindedColumns.Add(BoldTemplate("ID"), "ID", "ID", 100)
        AvailableBindedColumns.Add(BoldTemplate("Name"), "Name", "Name", 250)
        AvailableBindedColumns.Add("Type", "Type", 80)
        AvailableBindedColumns.Add("Exchange", "Exchange", 80)
    End Sub

    ''' <summary>A cell showing the property, rebuilt in plain and bold runs by SuggTextConverter.</summary>
    Private Function BoldTemplate(propertyName As String) As DataTemplate
        Dim text As New FrameworkElementFactory(GetType(TextBlock))
        text.SetBinding(TextBlock.TextProperty, New Binding(propertyName))
        Dim bold As New MultiBinding With {.Converter = mBoldConverter}
        bold.Bindings.Add(New Binding(propertyName))
        bold.Bindings.Add(New Binding("SearchText") With {.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(YIDListView), 1)})
        bold.Bindings.Add(New Binding("Inlines") With {.RelativeSource = RelativeSource.Self})
        text.SetBinding(TextBlock.TagProperty, bold)
        Return New DataTemplate With {.VisualTree = text}
    End Function

End Class

''' <summary>
''' Hides the items whose ID and name don't contain Keyword, ignoring case.
''' </summary>
Public Class YIDFilter
    Implements BaseControls.IFilterBase

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private mKeyword As String = String.Empty
    Public Property Keyword As String
        Get
            Return mKeyword
        End Get
        Set(value As String)
            mKeyword = If(value, String.Empty)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Keyword"))
        End Set
    End Property

    Public Function Filter(item As Object) As Boolean Implements BaseControls.IFilterBase.Filter
        Dim id As YID = TryCast(item, YID)
        Return mKeyword = String.Empty OrElse (id IsNot Nothing AndAlso
            (id.ID.IndexOf(mKeyword, StringComparison.OrdinalIgnoreCase) >= 0 OrElse (id.Name IsNot Nothing AndAlso id.Name.IndexOf(mKeyword, StringComparison.OrdinalIgnoreCase) >= 0)))
    End Function

End Class

''' <summary>
''' The stock screener's result table, with a column for each of its columns.
''' </summary>
Public Class StockScreenerListView
    Inherits BaseControls.ListGridView

    Public Sub New()
        AutoGenerateColumns = True
    End Sub

End Class
