' Lets the user tick quote properties and downloads those values for every watchlist item, then
' shows them in a table built from the response. Ticking or unticking a box raises
' QuotePropertyItem.PropertyChanged. The BindingList turns that into a ListChanged event, and its
' handler calls Download, so the data is fetched again at once. Download starts an asynchronous
' request. The completion handler builds a DataTable with one column for each property that came
' back with a value, and binds it to the list view. Setting Watchlist marks the data stale, so the
' host can decide to call Download again.
Imports System.ComponentModel
Imports System.Windows
Imports MaasOne.YahooManaged
Imports MaasOne.YahooManaged.Finance
Imports MaasOne.YahooManaged.Finance.API
Imports MaasOne.YahooManaged.Finance.Support

Namespace FinanceCtrl
Public Class QuotesDownloadCtrl
Implements IWatchlistedControl

#Region " Declarations "

    Public Event AddFinanceItem As IWatchlistedControl.AddFinanceItemEventHandler Implements IWatchlistedControl.AddFinanceItem

    Private WithEvents mDownloader As New QuotesDownload()
    Private mWatchList As FinanceItem()
    Private mGridView As New BaseControls.BindedGridView()
    ''' <summary>
    ''' Start time of the newest response shown so far. A response whose connection started no later
    ''' than this is dropped, so a slow earlier request cannot overwrite newer results.
    ''' </summary>
    Private mLastStartDate As Date = Date.Now
    ''' <summary>
    ''' False until a download completes, whatever the outcome; it is reset whenever Watchlist is
    ''' assigned.
    ''' </summary>
    Private mIsActual As Boolean = False

#End Region

#Region " Methods "

    Public Property Watchlist As FinanceItem()
        Get
            Return mWatchList
        End Get
        Set(value As FinanceItem())
            mWatchList = value
            mIsActual = False
        End Set
    End Property

    Public ReadOnly Property IsActual As Boolean Implements IWatchlistedControl.IsActual
        Get
            Return mIsActual
        End Get
    End Property

#End Region

#Region "QuoteProperties"

    ''' <summary>
    ''' Holds one item per QuoteProperty value, in enum order. SetCheckState depends on this order,
    ''' because it indexes the list by the enum's integer value.
    ''' </summary>
    Private WithEvents mProperties As New BindingList(Of QuotePropertyItem)

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        For Each prp As QuoteProperty In [Enum].GetValues(GetType(QuoteProperty))
            mProperties.Add(New QuotePropertyItem(prp))
        Next
        lstProperties.ItemsSource = mProperties

        ' Each call reaches Properties_Changed and so calls Download. During construction the
        ' watchlist is still Nothing, so Download only clears the results.
        SetCheckState(QuoteProperty.Symbol, True)
        SetCheckState(QuoteProperty.Name, True)
        SetCheckState(QuoteProperty.LastTradeTime, True)
        SetCheckState(QuoteProperty.Bid, True)
        SetCheckState(QuoteProperty.MarketCapitalization, True)
        SetCheckState(QuoteProperty.OneYearTargetPrice, True)
        SetCheckState(QuoteProperty.TwoHundredDayMovingAverage, True)
        SetCheckState(QuoteProperty.TwoHundredDayMovingAverage, True)
        SetCheckState(QuoteProperty.YearRange, True)
        SetCheckState(QuoteProperty.DividendYield, True)


    End Sub

    Private Sub Properties_Changed(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles mProperties.ListChanged
        ' Only changes to an item's check state trigger a new download; adds, resets and changes
        ' to other properties are ignored.
        If (e.ListChangedType = ListChangedType.ItemChanged) AndAlso (e.PropertyDescriptor IsNot Nothing) AndAlso (e.PropertyDescriptor.Name = "IsChecked") Then
            Download()
        End If

    End Sub

#End Region

    Public Sub Download() Implements IWatchlistedControl.Download

        If lvResults IsNot Nothing Then
            lvResults.DataContext = Nothing
        End If

        If mWatchList IsNot Nothing AndAlso mWatchList.Length > 0 Then
            ' Properties are requested in list order. For example, with only Symbol and Bid
            ' ticked, the request asks for exactly those two.
            Dim props As QuoteProperty() = (From item As QuotePropertyItem In mProperties Where item.IsChecked Select item.QuoteProperty).ToArray()
            mDownloader.DownloadAsync((From item As FinanceItem In mWatchList Select item.YID).ToArray, props, Nothing)
        End If

    End Sub
    Private Sub mDownloader_Completed(sender As MaasOne.Base.Download, e As QuotesDownloadCompletedEventArgs) Handles mDownloader.AsyncDownloadCompleted

        ' This is set even when the download fails or the response is stale, so switching tabs
        ' does not retry automatically.
        mIsActual = True

        'Check Start Time
        If e.Response.Connection.State = MaasOne.Base.ConnectionState.Success Then
            If e.Response.Connection.StartTime > mLastStartDate Then
                mLastStartDate = e.Response.Connection.StartTime

                Dim results As DataTable = Nothing

                If e.Response.Result.Length > 0 Then
                    'Create Table
                    results = New DataTable
                    Dim valProps As New List(Of QuoteProperty)

                    ' A column is created only for a property that has a non-empty value in at
                    ' least one result item. The column type is the runtime type of the first such
                    ' value. Example: if Bid is empty for every symbol but one item has a Name,
                    ' only a Name column appears.
                    For Each prp In e.Properties
                        Dim val As Object = Nothing
                        For Each item In e.Response.Result
                            If item.Values(prp).ToString <> String.Empty Then
                                val = item.Values(prp)
                                valProps.Add(prp)
                                Exit For
                            End If
                        Next
                        If val IsNot Nothing Then
                            'Add column
                            results.Columns.Add(prp.ToString, val.GetType)

                        End If
                    Next

                    If valProps.Count > 0 Then

                        For Each item In e.Response.Result
                            Dim nr As DataRow = results.NewRow
                            ' A cell whose value is empty is left unset, so it stays DBNull in the
                            ' table.
                            For Each prp In valProps
                                If item.Values(prp).ToString <> String.Empty Then
                                    nr.Item(prp.ToString) = item.Values(prp)
                                End If
                            Next
                            results.Rows.Add(nr)
                        Next
                    Else
                        results = Nothing
                        MessageBox.Show("No values received", "Data Error")
                    End If
                Else
                    'No Results
                    MessageBox.Show("No results received", "Data Error")
                End If

                'Show Listview
                lvResults.DataContext = results

            End If
        Else
            'Error -> Print results to console
            Dim msg As String = e.Response.Connection.State.ToString
            ' The exception text is added only in the error state; other failure states show just
            ' the state name.
            If e.Response.Connection.State = MaasOne.Base.ConnectionState.ErrorOccured AndAlso e.Response.Connection.Exception IsNot Nothing Then
                msg &= vbNewLine & e.Response.Connection.Exception.Message
            End If
            MessageBox.Show(msg, "Error")
        End If

    End Sub

#Region "QuoteProperty"

    Private Sub SetCheckState(prp As QuoteProperty, state As Boolean)
        ' This assumes the enum values start at zero and have no gaps, so that each value matches
        ' its item's position in lstProperties.Items.
        DirectCast(lstProperties.Items(CInt(prp)), QuotePropertyItem).IsChecked = state
    End Sub

#End Region

End Class
Public Class QuotePropertyItem
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private mIsChecked As Boolean = False
    Public Property IsChecked As Boolean
        Get
            Return mIsChecked
        End Get
        Set(value As Boolean)
            mIsChecked = value
            ' The event is raised on every set, even when the value has not changed, so setting a
            ' box to its current state still triggers a download.
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("IsChecked"))
        End Set
    End Property

    Private mProperty As QuoteProperty
    Public ReadOnly Property QuoteProperty As QuoteProperty
        Get
            Return mProperty
        End Get
    End Property

    Public Sub New(prp As QuoteProperty)
        mProperty = prp
    End Sub


End Class
End Namespace
