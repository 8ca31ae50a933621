' Downloads option chains for the watchlist's IDs and shows each returned chain in the tbcResults
' tab control. Six expiration-date check boxes choose the request shape, and toggling any of them
' starts a new download at once. Download clears the old results and calls CancelAsyncAll before
' each request. The completion handler shows only responses that started later than the last one
' shown. It also fills the date boxes from the results of a request made with no date checked.
Imports System.Windows
Imports System.Windows.Controls
Imports MaasOne.YahooManaged
Imports MaasOne.YahooManaged.Finance.API
Imports MaasOne.YahooManaged.Finance.Support

Namespace FinanceCtrl
    ''' <summary>
    ''' Interaktionslogik für OptionsDownloadCtrl.xaml
    ''' </summary>
    Partial Public Class OptionsDownloadCtrl
        Inherits UserControl
        Implements IWatchlistedControl

        Public Event AddFinanceItem As IWatchlistedControl.AddFinanceItemEventHandler Implements IWatchlistedControl.AddFinanceItem

        Private WithEvents mDownloader As New QuoteOptionsDownload

        Private mWatchList() As FinanceItem
        ''' <summary>
        ''' Start time of the newest response shown; it begins at construction time, so responses
        ''' must start after that.
        ''' </summary>
        Private mLastStartDate As DateTime = DateTime.Now
        Private mExpirationDateChecks() As CheckBox = Nothing
        Private mIsActual As Boolean = False

        Public Property Watchlist() As FinanceItem()
            Get
                Return mWatchList
            End Get
            Set(ByVal value() As FinanceItem)
                mWatchList = value
                ' A new watchlist marks the shown data as out of date until the next download
                ' completes.
                mIsActual = False
            End Set
        End Property

        Public ReadOnly Property IsActual() As Boolean Implements IDownloadable.IsActual
            Get
                Return mIsActual
            End Get
        End Property

        Public Sub New()
            InitializeComponent()
            ' The array order fixes which check box receives which expiration date in the
            ' completion handler.
            mExpirationDateChecks = {Me.chkExpDate0, Me.chkExpDate1, Me.chkExpDate2, Me.chkExpDate3, Me.chkExpDate4, Me.chkExpDate5}
            For Each expCheck As CheckBox In mExpirationDateChecks
                ' Checking and unchecking both call Download, so every toggle sends a new request.
                AddHandler expCheck.Checked, AddressOf Me.chkExpDate_Checked
                AddHandler expCheck.Unchecked, AddressOf Me.chkExpDate_Checked
            Next
        End Sub

        Public Sub Download() Implements IDownloadable.Download
            If Me.tbcResults IsNot Nothing Then
                Me.tbcResults.ItemsSource = Nothing
            End If
            If mWatchList IsNot Nothing Then
                If mWatchList.Length > 0 Then
                    mDownloader.CancelAsyncAll()
                    ' The number of checked boxes picks the request. None asks for all IDs with no
                    ' date. One asks for all IDs with that date. More than one asks for only the
                    ' first ID with every checked date, so three IDs and two dates give the
                    ' warning and one request.
                    Dim checkedExpDates As Integer = (From expCheck As CheckBox In mExpirationDateChecks Where expCheck.IsChecked.GetValueOrDefault()).Count()
                    If checkedExpDates > 0 Then
                        If checkedExpDates > 1 Then
                            If mWatchList.Length > 1 Then
                                MessageBox.Show("Multiple IDs AND multiple Dates are not supported. The downloader will request selected dates for first ID.", "Not Supported")
                            End If
                            ' Each Tag holds the Date the completion handler stored for that box.
                            Dim expDates = From expCheck As CheckBox In mExpirationDateChecks Where expCheck.IsChecked.GetValueOrDefault() Select expDate = CDate(expCheck.Tag)
                            mDownloader.DownloadAsync(mWatchList.First.YID, expDates, Nothing)
                        Else
                            Dim ids As YID() = (From item As FinanceItem In mWatchList Select item.YID).ToArray
                            Dim expCheck As CheckBox = (From expCheck2 As CheckBox In mExpirationDateChecks Where expCheck2.IsChecked.GetValueOrDefault()).First
                            Dim expDate As Date = CDate(expCheck.Tag)
                            mDownloader.DownloadAsync(ids, expDate, Nothing)
                        End If
                    Else
                        Dim ids As YID() = (From item As FinanceItem In mWatchList Select item.YID).ToArray
                        mDownloader.DownloadAsync(ids, Nothing)
                    End If
                End If
            End If
        End Sub

        Private Sub mDownloader_Completed(ByVal sender As MaasOne.Base.Download,
                                          ByVal e As MaasOne.YahooManaged.Finance.API.QuoteOptionsDownloadCompletedEventArgs) Handles mDownloader.AsyncDownloadCompleted
            ' This is set on every completion, including errors and cancellations.
            mIsActual = True
            If e.Response.Connection.State = MaasOne.Base.ConnectionState.Success Then
                ' Older responses are dropped. If requests start at t1 and then t2, and t2
                ' finishes first, the t1 response arrives later and is ignored because t1 is not
                ' after t2.
                If e.Response.Connection.StartTime > mLastStartDate Then
                    mLastStartDate = e.Response.Connection.StartTime
                    Me.tbcResults.ItemsSource = e.Response.Result
                    ' A download made with no date checked labels the date boxes with the first
                    ' expiration dates it holds.
                    If Not mExpirationDateChecks.Any(Function(c) c.IsChecked.GetValueOrDefault()) Then
                        ' For chain dates d3, d1, d1, d2, this yields d1, d2, d3. Boxes 3 to 5
                        ' then get no Tag, empty text and are disabled.
                        Dim expDates = (From chain In e.Response.Result Select chain.ExpirationDate).Distinct.OrderBy(Function(d) d).Take(6).ToArray
                        For i As Integer = 0 To mExpirationDateChecks.Length - 1
                            ' The cast to Object gives both branches of If a common type, so
                            ' Nothing can clear the Tag.
                            mExpirationDateChecks(i).Tag = If(i < expDates.Length, CType(expDates(i), Object), Nothing)
                            mExpirationDateChecks(i).Content = If(i < expDates.Length, expDates(i).ToString("d"), "")
                            mExpirationDateChecks(i).IsEnabled = i < expDates.Length
                        Next
                    End If
                    If Me.tbcResults.Items.Count > 0 Then
                        Me.tbcResults.SelectedIndex = 0
                    End If
                End If
            ElseIf e.Response.Connection.State <> MaasOne.Base.ConnectionState.Canceled Then
                ' The message is the state name, followed by the exception text when an error
                ' state carries one.
                Dim msg As String = e.Response.Connection.State.ToString()
                If e.Response.Connection.State = MaasOne.Base.ConnectionState.ErrorOccured Then
                    If e.Response.Connection.Exception IsNot Nothing Then
                        msg += vbNewLine & e.Response.Connection.Exception.Message
                    End If
                End If
                MessageBox.Show(msg, "Error")
            End If
        End Sub

        Private Sub chkExpDate_Checked(sender As Object, e As RoutedEventArgs)
            Download()
        End Sub
    End Class
End Namespace
