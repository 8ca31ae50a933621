' Downloads a chart image for the first item of the watchlist and shows it, while an indicator
' chart control is handed the same item. Extra entries collected in a list are copied into the
' downloader options on every Download call: comparison IDs dropped in as finance items, and
' moving averages or technical indicators picked from a combo box. Almost every option change
' re-runs Download, so downloads overlap often. Completions are filtered by connection start time,
' so a response that started earlier than the image already shown is dropped. Date pickers and
' indicator lists drive the indicator control directly, without a new image download.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports MaasOne
Imports MaasOne.YahooManaged
Imports MaasOne.YahooManaged.Finance.API
Imports MaasOne.YahooManaged.Finance
Imports MaasOne.YahooManaged.Finance.Indicators

Namespace FinanceCtrl
Public Class ChartDownloadCtrl
    Implements IWatchlistedControl

    Public Event AddFinanceItem As IWatchlistedControl.AddFinanceItemEventHandler Implements IWatchlistedControl.AddFinanceItem

    ''' <summary>
    ''' Its Options object is also the binding source of the image option expander, so bound
    ''' controls edit the same settings Download reads.
    ''' </summary>
    Private WithEvents mDownloader As ChartDownload = New ChartDownload
    Private mWatchList As FinanceItem()
    ''' <summary>
    ''' Holds a mix of YID, MovingAverageInterval and TechnicalIndicator objects; any add or remove
    ''' raises ListChanged, which calls Download.
    ''' </summary>
    Private WithEvents mExtraItems As BindingList(Of Object) = New BindingList(Of Object)
    ''' <summary>
    ''' Start time of the image currently shown; it begins at construction time, so only downloads
    ''' started after that can be displayed.
    ''' </summary>
    Private mLastStartDate As Date = Date.Now

    ''' <summary>
    ''' False after a new watchlist is set and true after any completion, including failed ones.
    ''' </summary>
    Private mIsActual As Boolean = False
    Public Property Watchlist() As FinanceItem()
        Get
            Return mWatchList
        End Get
        Set(ByVal value As FinanceItem())
            mWatchList = value
            ' Setting the watchlist marks the data stale but does not download by itself.
            mIsActual = False
            If mWatchList Is Nothing OrElse mWatchList.Length = 0 Then
                imgResult.Source = Nothing
                IndicatorCtrl1.DataContext = Nothing
            Else
                ' Only the first watchlist item is charted, here and in Download.
                IndicatorCtrl1.DataContext = mWatchList.First
            End If
        End Set
    End Property

    Public Property SelectedCulture As MaasOne.YahooManaged.Culture
        Get
            Return mDownloader.Options.Culture
        End Get
        Set(ByVal value As MaasOne.YahooManaged.Culture)
            mDownloader.Options.Culture = value
        End Set
    End Property

    Public ReadOnly Property IsActual() As Boolean Implements IDownloadable.IsActual
        Get
            Return mIsActual
        End Get
    End Property

    Public Sub New()
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        expImgDlOpt.DataContext = mDownloader.Options
        cmbCulture.ItemsSource = New Culture() {Culture.DefaultCultures.Australia, Culture.DefaultCultures.NewZealand, Culture.DefaultCultures.Germany, _
                                       Culture.DefaultCultures.France, Culture.DefaultCultures.Italy, Culture.DefaultCultures.Spain, Culture.DefaultCultures.Korea, Culture.DefaultCultures.UnitedKingdom, Culture.DefaultCultures.UnitedStates_English}
        ' Wired by hand because SelectedIndicators is not a WithEvents field; any change redraws
        ' the indicator chart.
        AddHandler IndicatorCtrl1.SelectedIndicators.ListChanged, AddressOf SelectedIndicators_Changed
        lstAllIndicators.ItemsSource = IndicatorCtrl1.AllIndicators
        lstSelectedIndicators.ItemsSource = IndicatorCtrl1.SelectedIndicators

        dpEndDate.SelectedDate = Date.Today
        lstExtraItems.ItemsSource = mExtraItems
    End Sub

    Public Sub Download() Implements IDownloadable.Download
        ' The old image is cleared before the empty-watchlist check, so an empty watchlist leaves
        ' the image blank.
        imgResult.Source = Nothing
        If mWatchList Is Nothing OrElse mWatchList.Length = 0 Then Exit Sub
        With mDownloader.Options
            ' The three option lists are rebuilt from scratch each call, so items removed from the
            ' extra list drop out of the next request.
            .ComparingIDs.Clear()
            .MovingAverages.Clear()
            .TechnicalIndicators.Clear()
            ' Items of any other type are skipped silently.
            For Each Item In lstExtraItems.Items
                If TypeOf Item Is IID Then
                    .ComparingIDs.Add(DirectCast(Item, IID).ID)
                ElseIf TypeOf Item Is MovingAverageInterval Then
                    .MovingAverages.Add(CType(Item, MovingAverageInterval))
                ElseIf TypeOf Item Is TechnicalIndicator Then
                    .TechnicalIndicators.Add(CType(Item, TechnicalIndicator))
                End If
            Next
        End With
        mDownloader.DownloadAsync(mWatchList.First.YID, Nothing)
        IndicatorCtrl1.Download()
    End Sub

    Private Sub mDownloader_Completed(ByVal sender As Base.Download, ByVal e As ChartDownloadCompletedEventArgs) Handles mDownloader.AsyncDownloadCompleted
        ' Set on every completion, even when the connection failed.
        mIsActual = True
        If e.Response.Connection.State = Base.ConnectionState.Success Then
            ' Example: downloads start at 10:00:01 and 10:00:02; if the second finishes first,
            ' mLastStartDate becomes 10:00:02 and the first's later result is ignored.
            If e.Response.Connection.StartTime > mLastStartDate Then
                mLastStartDate = e.Response.Connection.StartTime
                Dim tmpImage As BitmapImage = New BitmapImage
                ' StreamSource must be set between BeginInit and EndInit for the stream to be
                ' decoded.
                tmpImage.BeginInit()
                tmpImage.StreamSource = e.Response.Result
                tmpImage.EndInit()
                imgResult.Source = tmpImage
            End If
        Else
            Dim Msg = e.Response.Connection.State.ToString()
            ' The exception text is appended only for the ErrorOccured state; other failure states
            ' show just the state name.
            If e.Response.Connection.State = Base.ConnectionState.ErrorOccured AndAlso e.Response.Connection.Exception IsNot Nothing Then
                Msg &= ControlChars.CrLf & e.Response.Connection.Exception.Message
            End If
            MessageBox.Show(Msg, "Error")
        End If
    End Sub

    Private Sub lstExtraItems_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles lstExtraItems.Drop
        If e.Data.GetDataPresent(GetType(FinanceItem)) Then
            Dim tmpID As Support.YID = TryCast(e.Data.GetData(GetType(FinanceItem)), FinanceItem).YID
            ' Contains keeps the same ID from being added twice, which would also trigger a second
            ' Download.
            If tmpID IsNot Nothing AndAlso Not mExtraItems.Contains(tmpID) Then mExtraItems.Add(tmpID)
        End If
    End Sub

    Private Sub lstExtraItems_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lstExtraItems.PreviewKeyDown
        If lstExtraItems.SelectedItems.Count > 0 And e.Key = Input.Key.Delete Then
            ' The selection is copied first, because removing from mExtraItems changes
            ' SelectedItems while it is being enumerated.
            For Each Item In New System.Collections.Generic.List(Of Object)(lstExtraItems.SelectedItems.Cast(Of Object))
                mExtraItems.Remove(Item)
            Next
        End If
    End Sub

    Private Sub cmbMA_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbMA.SelectionChanged
        If cmbMA.SelectedItem IsNot Nothing AndAlso (TypeOf cmbMA.SelectedItem Is MovingAverageInterval Or TypeOf cmbMA.SelectedItem Is TechnicalIndicator) Then
            If Not mExtraItems.Contains(cmbMA.SelectedItem) Then mExtraItems.Add(cmbMA.SelectedItem)
            ' Resetting to the placeholder raises SelectionChanged again, which this handler
            ' ignores, and lets the same entry be picked again later.
            cmbMA.SelectedItem = cbiChoose
        End If
    End Sub

    Private Sub cmbCulture_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbCulture.SelectionChanged
        If cmbCulture.SelectedItem IsNot Nothing AndAlso TypeOf cmbCulture.SelectedItem Is Culture Then
            mDownloader.Options.Culture = DirectCast(cmbCulture.SelectedItem, Culture)
        Else
            ' A selection that is not a Culture clears the culture option before downloading.
            mDownloader.Options.Culture = Nothing
        End If
        Download()
    End Sub

    ''' <summary>
    ''' One handler for all image option controls, so each change reloads the image.
    ''' </summary>
    Private Sub ImageOptions_Changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkSimplifiedImage.Checked, chkSimplifiedImage.Unchecked, cmbImageSize.SelectionChanged, cmbType.SelectionChanged, cmbSpan.SelectionChanged, cmbScale.SelectionChanged
        Download()
    End Sub

    Private Sub mExtraItems_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles mExtraItems.ListChanged
        Download()
    End Sub

    Private Sub txtImageSize_SourceUpdated(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtImageHeight.SourceUpdated, txtImageWidth.SourceUpdated
        Download()
    End Sub

    Private Sub tbcMain_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles tbcMain.SelectionChanged
        ' The null check covers SelectionChanged firing before expImgDlOpt has been assigned; the
        ' expander is visible only while the Yahoo image tab is selected.
        If expImgDlOpt IsNot Nothing Then expImgDlOpt.Visibility = IIf(tbcMain.SelectedItem Is tbiYahooImage, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnUpdate.Click
        IndicatorCtrl1.UpdateChart()
    End Sub

    ''' <summary>
    ''' Serves both date pickers, telling them apart by sender, then reloads the indicator data for
    ''' the new range.
    ''' </summary>
    Private Sub dpStartDate_SelectedDateChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim tmpDatePicker As Microsoft.Windows.Controls.DatePicker = DirectCast(sender, Microsoft.Windows.Controls.DatePicker)
        If tmpDatePicker Is dpStartDate Then IndicatorCtrl1.StartDate = tmpDatePicker.SelectedDate
        If tmpDatePicker Is dpEndDate Then IndicatorCtrl1.EndDate = tmpDatePicker.SelectedDate
        IndicatorCtrl1.Download()
    End Sub

    ''' <summary>
    ''' Indicator selection changes only redraw the chart, without a new download.
    ''' </summary>
    Private Sub SelectedIndicators_Changed(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        IndicatorCtrl1.UpdateChart()
    End Sub

    Private Sub btnRemoveCriteria_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim tmpBtn As Button = DirectCast(sender, Button)
        ' The button's DataContext is the indicator row it sits in; removing it raises
        ' ListChanged, which redraws the chart through SelectedIndicators_Changed.
        If tmpBtn.DataContext IsNot Nothing AndAlso TypeOf tmpBtn.DataContext Is IIndicator Then
            IndicatorCtrl1.SelectedIndicators.Remove(DirectCast(tmpBtn.DataContext, IIndicator))
        End If
    End Sub

    ''' <summary>
    ''' Indicator parameter edits redraw the chart with data already loaded.
    ''' </summary>
    Private Sub Control_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        IndicatorCtrl1.UpdateChart()
    End Sub
End Class
End Namespace
