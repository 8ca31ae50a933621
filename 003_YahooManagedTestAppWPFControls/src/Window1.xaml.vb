Imports System.Windows.Controls
Imports YahooManaged_TestApp_WPF_Controls.FinanceCtrl

''' <summary>
''' The main window: hosts the controls in tabs and keeps the watchlist. An item added in the ID
''' search is handed to the watchlisted controls, and a control whose tab is shown downloads when
''' its data is not actual.
''' </summary>
Public Class Window1

    Private mWatchlist As New List(Of FinanceItem)

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    Private Sub IDSearchCtrl1_AddItem(sender As IDownloadable, e As AddFinanceItemEventArgs) Handles IDSearchCtrl1.AddItem
        If Not mWatchlist.Any(Function(i) i.YID.ID = e.Item.YID.ID) Then mWatchlist.Add(e.Item)
        Dim items As FinanceItem() = mWatchlist.ToArray
        QuotesDownloadCtrl1.Watchlist = items
        ChartDownloadCtrl1.Watchlist = items
        OptionsDownloadCtrl1.Watchlist = items
        RssDownloadCtrl1.Watchlist = items
    End Sub

    Private Sub tbcMain_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tbcMain.SelectionChanged
        If e.OriginalSource Is tbcMain AndAlso tbcMain.SelectedItem IsNot Nothing Then
            Dim ctrl As IWatchlistedControl = TryCast(DirectCast(tbcMain.SelectedItem, TabItem).Content, IWatchlistedControl)
            If ctrl IsNot Nothing AndAlso Not ctrl.IsActual Then ctrl.Download()
        End If
    End Sub

End Class
