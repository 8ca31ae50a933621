' Downloads RSS feeds for the watchlist items, either news feeds for the selected culture or
' financial blog feeds, and shows each returned feed in its own tab. Changing the culture or the
' news/blog choice calls Download, which starts an asynchronous request. The completion handler
' binds the feeds only if the response is newer than the last one shown. Setting Watchlist marks
' the data stale.
Imports System.Windows
Imports MaasOne.Base
Imports MaasOne.YahooManaged
Imports MaasOne.YahooManaged.RSS
Imports MaasOne.YahooManaged.Finance.Support

Namespace FinanceCtrl
Public Class RssDownloadCtrl
Implements IWatchlistedControl

#Region " Declarations "

    Public Event AddFinanceItem As IWatchlistedControl.AddFinanceItemEventHandler Implements IWatchlistedControl.AddFinanceItem

    Private WithEvents mDownloader As New FeedDownload()
    ''' <summary>
    ''' A response whose connection started no later than this is dropped, so a late reply from an
    ''' older request cannot replace newer feeds.
    ''' </summary>
    Private mLastStartDate As Date = Date.Now
    Private mWatchList As FinanceItem() = Nothing
    Private mIsActual As Boolean = False

#End Region

#Region "Methods"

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

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        cmbCulture.ItemsSource = {Culture.DefaultCultures.Canada_English, Culture.DefaultCultures.UnitedKingdom, Culture.DefaultCultures.UnitedStates_English, Culture.DefaultCultures.France, Culture.DefaultCultures.Germany, Culture.DefaultCultures.UnitedStates_Spanish}
        ' Setting the selection raises SelectionChanged and so calls Download. The watchlist is
        ' still Nothing at this point, so Download only clears the tabs.
        cmbCulture.SelectedItem = Culture.DefaultCultures.UnitedStates_English

    End Sub

    Private Sub cmbCulture_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbCulture.SelectionChanged
        Download()
    End Sub

    Private Sub rbtNews_Checked(sender As Object, e As RoutedEventArgs) Handles rbtBlog.Checked, rbtNews.Checked
        Download()
    End Sub


    Public Sub Download() Implements IWatchlistedControl.Download

        tbcFeeds.ItemsSource = Nothing

        If mWatchList IsNot Nothing AndAlso mWatchList.Length > 0 Then
            If rbtNews.IsChecked Then
                mDownloader.DownloadAsync((From item In mWatchList Select item.YID.RssNewsURL(CType(cmbCulture.SelectedItem, Culture))), Nothing)
            Else
                ' Blog URLs take no culture, so changing the culture downloads the same blog feeds
                ' again.
                mDownloader.DownloadAsync((From item In mWatchList Select item.YID.RssFinancialBlogsURL()), Nothing)
            End If

        End If

    End Sub

    Private Sub mDownloader_Completed(sender As MaasOne.Base.Download, e As FeedDownloadCompletedEventArgs) Handles mDownloader.AsyncDownloadCompleted

        ' This is set before the outcome is checked, so a failed download also counts as actual.
        mIsActual = True

        If e.Response.Connection.State = MaasOne.Base.ConnectionState.Success Then
            'Recieved new List?
            If e.Response.Connection.StartTime > mLastStartDate Then
                mLastStartDate = e.Response.Connection.StartTime
                tbcFeeds.ItemsSource = e.Response.Result
                ' Selects the first feed's tab so its content is visible without a click; this is
                ' skipped when no feeds came back.
                If tbcFeeds.Items.Count > 0 Then
                    tbcFeeds.SelectedIndex = 0
                End If
            End If
        Else
            Dim msg As String = ""
            If e.Response.Connection.Exception IsNot Nothing Then
                msg = vbNewLine & e.Response.Connection.Exception.Message
            End If
            MessageBox.Show("No results received." & msg)
        End If

    End Sub

#End Region

End Class
End Namespace
