Imports MaasOne.YahooManaged.Finance.Support

Namespace FinanceCtrl
    ''' <summary>
    ''' An entry of the watchlist.
    ''' </summary>
    Public Class FinanceItem

        Public ReadOnly Property YID As YID

        Public Sub New(id As YID)
            Me.YID = id
        End Sub

        Public Overrides Function ToString() As String
            Return YID.ToString
        End Function

    End Class

    ''' <summary>
    ''' Carries a new watchlist entry and whether the receiver should select it.
    ''' </summary>
    Public Class AddFinanceItemEventArgs
        Inherits EventArgs

        Public ReadOnly Property Item As FinanceItem
        Public Property SelectItem As Boolean

        Public Sub New(item As FinanceItem)
            Me.Item = item
        End Sub

    End Class

    ''' <summary>
    ''' The placeholder child of a place whose children are not downloaded yet.
    ''' </summary>
    Public Class FirstTreeItem
    End Class

    ''' <summary>
    ''' Holds the quotes that IndicatorCtrl charts.
    ''' </summary>
    Public Class IndicatorSeriesConverter
        Public Property HistQuotes As MaasOne.YahooManaged.Finance.HistQuotesDataChain
    End Class

    ''' <summary>
    ''' The list of indicator types; a drag hands on a new instance of the dragged type.
    ''' </summary>
    Public Class IndicatorListVew
        Inherits BaseControls.DragDropListView

        Public Sub New()
            Me.AllowDrag = True
            Me.DisplayMemberPath = "Name"
        End Sub

        Protected Overrides Sub OnDoingDragDrop(e As BaseControls.DragDropStartEventArgs)
            If TypeOf e.Data Is Type AndAlso GetType(MaasOne.YahooManaged.Finance.Indicators.IIndicator).IsAssignableFrom(e.Data) Then
                e.Data = Activator.CreateInstance(e.Data)
            Else
                e.Cancel = True
            End If
            MyBase.OnDoingDragDrop(e)
        End Sub

    End Class
End Namespace
