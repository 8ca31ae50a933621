Imports System.Windows.Controls
Imports MaasOne.YahooManaged.Finance
Imports MaasOne.YahooManaged.Finance.NonAPI
Imports MaasOne.YahooManaged.Finance.Support

Namespace FinanceCtrl
    ''' <summary>
    ''' Lists the indices that the ID search knows.
    ''' </summary>
    Public Class IDIndicesCtrl
        Inherits UserControl

        Private WithEvents mIDSearch As New IDSearchDownload
        Private mList As New YIDListView

        Public Sub New()
            Me.Content = mList
            ' The search asks for indices only, at most 100 results per page.
            mIDSearch.Options.Type = SecurityType.Index
            mIDSearch.Options.Count = 100
        End Sub

        Private Sub IDIndicesCtrl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
            ' Loaded can fire again each time the control re-enters the visual tree. Starting the
            ' search only when the list is empty and no search is running keeps the results from
            ' being fetched and added twice.
            If mList.YItems.Count = 0 AndAlso mIDSearch.AsyncDownloadsCount = 0 Then mIDSearch.DownloadAsync(String.Empty, Nothing)
        End Sub

        Private Sub mIDSearch_Changed(sender As MaasOne.Base.Download, e As IDSearchDownloadChangedEventArgs) Handles mIDSearch.AsyncDownloadChanged
            ' Each Changed event carries one batch of new results, so the list fills while the
            ' search runs; the control handles no completed event.
            For Each sr In e.NewResults
                mList.YItems.Add(New YIndexID(sr))
            Next
        End Sub

    End Class
End Namespace
