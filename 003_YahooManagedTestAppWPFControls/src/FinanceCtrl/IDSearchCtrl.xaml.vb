' Searches securities by keyword through a paged, asynchronous ID search download and runs a stock
' screener, showing each result set in its own list. Keyword entry, the search button, the option
' combo boxes and the paging buttons all go through Download and SearchFor. SearchFor starts a
' request only when none is running and cancels running ones otherwise. Progress events append
' results and fill the range label, and completion marks the results current through IsActual.
' Screener results arrive separately and are rebuilt into a DataTable whose columns come from the
' chosen criteria. Double-clicking a search result raises AddItem.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports MaasOne.YahooManaged
Imports MaasOne.YahooManaged.Finance
Imports MaasOne.YahooManaged.Finance.NonAPI
Imports MaasOne.YahooManaged.Finance.Support


Namespace FinanceCtrl
    Partial Public Class IDSearchCtrl
        Implements IDownloadable

        ''' <summary>
        ''' Raised on double-click with the selected search result wrapped in a FinanceItem and
        ''' flagged to be selected.
        ''' </summary>
        Public Event AddItem(ByVal sender As IDownloadable, ByVal e As AddFinanceItemEventArgs)

        ''' <summary>
        ''' One download object serves every search trigger; its Options hold the paging window
        ''' (Start, Count), and the same object is edited through grpDownload.
        ''' </summary>
        Private WithEvents mIDSearch As New IDSearchDownload
        ''' <summary>
        ''' True only after a search has completed and before the keyword text is edited again.
        ''' </summary>
        Public ReadOnly Property IsActual As Boolean Implements IDownloadable.IsActual
            Get
                Return mIsActual
            End Get
        End Property
        Private mIsActual As Boolean = False


        Public Sub New()
            InitializeComponent()

            ' Page size: each request asks for 20 results, and the forward and backward buttons
            ' move Start by this amount.
            mIDSearch.Options.Count = 20

            ' Changing any of these combo boxes starts a new search through
            ' cmbType_SelectionChanged.
            cmbServer.ItemsSource = {Server.GoogleFinance,
                                          Server.OtherServer, Server.OtherServer_ISO,
                                          Server.Morningstar, Server.Morningstar_ISO, Server.MorningstarLike}

            cmbType.ItemsSource = {SecurityType.All, SecurityType.Fund, SecurityType.Index, SecurityType.Stock, SecurityType.ETF, SecurityType.ForeignExchange, SecurityType.Future, SecurityType.Commodity}
            cmbMarkets.ItemsSource = {FinancialMarket.All, FinancialMarket.America, FinancialMarket.London, FinancialMarket.Paris, FinancialMarket.Amsterdam, FinancialMarket.Germany}
            cmbRankedBy.ItemsSource = {SecurityRankProperty.Name, SecurityRankProperty.Symbol, SecurityRankProperty.Type, SecurityRankProperty.Exchange, SecurityRankProperty.ExchangeDisplay}
            cmbRankDirection.ItemsSource = {ListSortDirection.Ascending, ListSortDirection.Descending}

            ' Controls inside grpDownload work on the live search options, so edits there shape
            ' the next request, while grpView works on the result list's filter.
            grpDownload.DataContext = mIDSearch.Options
            grpView.DataContext = lstSearchResults.Filter
        End Sub


        Private Sub btnSearch_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSearch2.Click
            ' A search started from the button always restarts at the first result.
            mIDSearch.Options.Start = 0
            Download()
        End Sub

        Private Sub txtKeyword_PreviewKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtKeyword.PreviewKeyDown
            ' Enter in the keyword box behaves like the search button, restarting at the first
            ' result.
            If e.Key = Key.Enter Then
                mIDSearch.Options.Start = 0
                Download()
            End If
        End Sub


        Private Sub txtKeyword_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtKeyword.TextChanged
            ' Edited text makes the shown results stale and feeds the list filter and search text
            ' at once.
            mIsActual = False
            SetFilter()
        End Sub

        Private Sub chkViewSettings_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkEnableFilter.Unchecked, chkEnableFilter.Checked, chkEnableBold.Unchecked, chkEnableBold.Checked
            SetFilter()
        End Sub

        ''' <summary>
        ''' The Nothing checks let this run while either checkbox is not yet assigned; writing
        ''' String.Empty when a box is unchecked switches that effect off instead of keeping an old
        ''' keyword.
        ''' </summary>
        Private Sub SetFilter()
            If chkEnableFilter IsNot Nothing Then
                If chkEnableFilter.IsChecked.GetValueOrDefault Then
                    lstSearchResults.Filter.Keyword = txtKeyword.Text
                Else
                    lstSearchResults.Filter.Keyword = String.Empty
                End If
            End If
            If chkEnableBold IsNot Nothing Then
                If chkEnableBold.IsChecked.GetValueOrDefault Then
                    lstSearchResults.SearchText = txtKeyword.Text
                Else
                    lstSearchResults.SearchText = String.Empty
                End If
            End If
        End Sub


        Public Sub Download() Implements IDownloadable.Download
            SearchFor()
        End Sub

        ''' <summary>
        ''' An empty txt keeps the current keyword. Because a running download is cancelled rather
        ''' than restarted, a second call while busy acts as stop, with btnSearch2 checked for the
        ''' duration of the request.
        ''' </summary>
        Public Sub SearchFor(Optional ByVal txt As String = "")
            If txt <> "" Then
                txtKeyword.Text = txt
            End If

            With mIDSearch.Options
                ' The total is not known yet, so "X" holds its place; with Start 0 and Count 20
                ' the label reads "1 - 20 / X". Tag False tells Download_Changed to fill in the
                ' real total.
                lblResultsRange.Content = (.Start + 1).ToString & " - " & (.Start + .Count).ToString & " / X"
                lblResultsRange.Tag = False
            End With
            If mIDSearch.AsyncDownloadsCount = 0 Then
                If txtKeyword.Text <> String.Empty Then
                    ' Progress events only append, so the previous page must be cleared first.
                    lstSearchResults.YItems.Clear()
                    txtKeyword.SelectAll()
                    btnSearch2.IsChecked = True

                    ' Returns at once; results arrive through Download_Changed and
                    ' Download_Completed.
                    mIDSearch.DownloadAsync(txtKeyword.Text, Nothing)
                End If
            Else
                mIDSearch.CancelAsyncAll()
            End If
            If tbcMain.SelectedItem IsNot tbiKeyword Then
                tbcMain.SelectedItem = tbiKeyword
            End If
        End Sub

        ''' <summary>
        ''' Each progress event carries only the results new since the last one, so they are
        ''' appended; index results become YIndexID, all others YID.
        ''' </summary>
        Private Sub Download_Changed(ByVal sender As MaasOne.Base.Download, ByVal e As MaasOne.YahooManaged.Finance.NonAPI.IDSearchDownloadChangedEventArgs) Handles mIDSearch.AsyncDownloadChanged
            For Each sr In e.NewResults
                If sr.Type = MaasOne.YahooManaged.Finance.SecurityType.Index Then
                    lstSearchResults.YItems.Add(New YIndexID(sr))
                Else
                    lstSearchResults.YItems.Add(New YID(sr))
                End If
            Next

            ' Download_Completed sets the bar to 100 at the end, so it runs on a 0 to 100 scale.
            prgIDSearchProgress.Value = e.Percentage * 100
            lblProgress.Content = e.ReceivedResultsCount.ToString & " of " & (e.MaximumResultsCount.ToString)

            ' Tag makes the total get written once per search: with Start 20, Count 20 and 153
            ' available the label becomes "21 - 40 / 153".
            If Not CBool(lblResultsRange.Tag) Then
                With e.Options
                    lblResultsRange.Content = (.Start + 1).ToString & " - " & (.Start + .Count).ToString & " / " & (e.MaximumresultsAvailable)
                End With
                lblResultsRange.Tag = True
            End If
        End Sub

        Private Sub Download_Completed(ByVal sender As MaasOne.Base.Download, ByVal e As MaasOne.YahooManaged.Finance.NonAPI.IDSearchDownloadCompletedEventArgs) Handles mIDSearch.AsyncDownloadCompleted
            ' Unchecking the button ends the busy state set in SearchFor.
            btnSearch2.IsChecked = False
            prgIDSearchProgress.Value = 100
            mIsActual = True
        End Sub

#Region "Screening"

        ''' <summary>
        ''' Independent of the ID search; its results go to lstScreenerResults only.
        ''' </summary>
        Private WithEvents mStockScreener As New MaasOne.YahooManaged.Finance.Screener.API.StockScreenerDownload


        Private Sub btnUpdate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnUpdate.Click
            Try
                ' Errors thrown while starting the request are shown to the user; results arrive
                ' in mStockScreener_Completed.
                mStockScreener.DownloadAsync(Me.StockScreenerSettings1.SelectedCriterias, Nothing)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End Sub


        ''' <summary>
        ''' A failed connection or an empty result clears the list. Otherwise the columns are the
        ''' properties provided by all criteria, each added once in first-seen order, so two
        ''' criteria sharing a property yield one column.
        ''' </summary>
        Private Sub SetResults(ByVal resp As MaasOne.YahooManaged.Finance.Screener.API.StockScreenerResponse,
                               criterias As IEnumerable(Of Screener.StockCriterias.StockCriteriaDefinition))

            If resp.Connection.State = MaasOne.Base.ConnectionState.Success And resp.Result.Length > 0 Then
                'Liste der anzuzeigenden Spalten schon mal holen, dann die Werte durchlaufen...
                Dim newResultTable As New DataTable
                Dim includedQuoteProperties As New List(Of QuoteProperty)
                Dim includedStockScreenerProperties As New List(Of MaasOne.YahooManaged.Finance.Screener.StockScreenerProperty)

                For Each c In criterias
                    For Each qp In c.ProvidedQuoteProperties
                        If Not includedQuoteProperties.Contains(qp) Then includedQuoteProperties.Add(qp)
                    Next
                    For Each ssp In c.ProvidedScreenerProperties
                        If Not includedStockScreenerProperties.Contains(ssp) Then includedStockScreenerProperties.Add(ssp)
                    Next
                Next

                ' Each column takes its type from its first value in the results, and is a text
                ' column when no row has a value.
                For Each ip In includedQuoteProperties
                    newResultTable.Columns.Add(ip.ToString,
                                               IIf(resp.Result.Length > 0,
                                                   If(resp.Result.Select(Function(r) r.Values(ip)).FirstOrDefault(Function(v) v IsNot Nothing)?.GetType, GetType(String)),
                                                   GetType(String))
                                               )
                Next
                For Each ip In includedStockScreenerProperties
                    newResultTable.Columns.Add(ip.ToString,
                                               IIf(resp.Result.Length > 0,
                                                   If(resp.Result.Select(Function(r) r.AdditionalValues(ip)).FirstOrDefault(Function(v) v.HasValue)?.GetType, GetType(String)),
                                                   GetType(String))
                                               )
                Next

                ' Each column is matched by name against every member of both property enums to
                ' find which value fills it; absent values are stored as DBNull.Value, the DataRow
                ' form of a null.
                For Each val As MaasOne.YahooManaged.Finance.Screener.API.StockScreenerData In resp.Result
                    Dim dr = newResultTable.NewRow
                    For Each col As DataColumn In newResultTable.Columns
                        For Each ip As QuoteProperty In [Enum].GetValues(GetType(QuoteProperty))
                            If ip.ToString = col.ColumnName Then
                                If val.Values(ip) IsNot Nothing Then
                                    dr(ip.ToString) = val.Values(ip)
                                Else
                                    dr(ip.ToString) = DBNull.Value
                                End If
                            End If
                        Next

                        For Each ip As Screener.StockScreenerProperty In [Enum].GetValues(GetType(Screener.StockScreenerProperty))
                            If ip.ToString = col.ColumnName Then
                                If val.AdditionalValues(ip).HasValue Then
                                    dr(ip.ToString) = val.AdditionalValues(ip)
                                Else
                                    dr(ip.ToString) = DBNull.Value
                                End If
                            End If
                        Next
                    Next
                    newResultTable.Rows.Add(dr)
                Next
                ' The whole table is replaced on each response, so columns follow the criteria of
                ' that request.
                lstScreenerResults.DataContext = newResultTable
            Else
                lstScreenerResults.DataContext = Nothing
            End If
        End Sub

        Private Sub mStockScreener_Completed(sender As MaasOne.Base.Download, e As MaasOne.YahooManaged.Finance.Screener.API.StockScreenerDownloadCompletedEventArgs) Handles mStockScreener.AsyncDownloadCompleted
            ' Uses the criteria carried by the event, those of the finished request, not the
            ' current selection.
            SetResults(e.Response, e.Criterias)
        End Sub
#End Region


        Private Sub cmbType_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbType.SelectionChanged, cmbRankDirection.SelectionChanged, cmbMarkets.SelectionChanged, cmbRankedBy.SelectionChanged, cmbServer.SelectionChanged
            ' Start is not reset, so the current page is kept; if a search is running, this
            ' cancels it instead.
            Me.Download()
        End Sub

        Private Sub btnForward_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
            ' Moves one page ahead, e.g. Start 0 with Count 20 becomes 20.
            mIDSearch.Options.Start += mIDSearch.Options.Count
            Me.Download()
        End Sub

        Private Sub btnBackward_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
            ' Clamps at the first result: Start 10 with Count 20 goes to 0 rather than -10.
            If mIDSearch.Options.Start - mIDSearch.Options.Count >= 0 Then
                mIDSearch.Options.Start -= mIDSearch.Options.Count
            Else
                mIDSearch.Options.Start = 0
            End If
            Download()
        End Sub

        Private Sub txtViewFilter_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs)
            Dim txt = DirectCast(sender, TextBox)
            ' Writes the same filter keyword as SetFilter, so whichever ran last decides the
            ' filter.
            lstSearchResults.Filter.Keyword = txt.Text
        End Sub

        Private Sub cmbGrouping_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
            Dim cmb = DirectCast(sender, ComboBox)
            ' Clearing first keeps at most one grouping level.
            lstSearchResults.GroupDescriptions.Clear()
            ' Any selection that is not a PropertyDescriptor removes grouping entirely.
            If TypeOf cmb.SelectedItem Is PropertyDescriptor Then
                Dim PropDes = DirectCast(cmb.SelectedItem, PropertyDescriptor)
                lstSearchResults.GroupDescriptions.Add(New PropertyGroupDescription(PropDes.Name))
            End If
            ' The view must be refreshed for the grouping change to show.
            lstSearchResults.RefreshView()
        End Sub


        Private Sub tbcMain_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles tbcMain.SelectionChanged
        End Sub


        Private Sub lstSearchResults_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lstSearchResults.MouseDoubleClick
            ' With nothing selected no event is raised.
            If lstSearchResults.SelectedItem IsNot Nothing Then
                RaiseEvent AddItem(Me, New AddFinanceItemEventArgs(New FinanceItem(CType(lstSearchResults.SelectedItem, YID))) With {.SelectItem = True})
            End If
        End Sub

        Private Sub Expander_Expanded(sender As System.Object, e As System.Windows.RoutedEventArgs)
            Dim expNew = DirectCast(sender, Expander)
            ' Keeps expDownload and expView exclusive: expanding one collapses the other, and a
            ' collapse triggers nothing.
            If expNew.IsExpanded Then
                Dim expOld As Expander = IIf(expNew Is expDownload, expView, expDownload)
                If expOld IsNot Nothing Then
                    If expOld.IsExpanded Then expOld.IsExpanded = False
                End If
            End If
        End Sub

    End Class
End Namespace
