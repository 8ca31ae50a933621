' Turns a sequence of option quotes set as DataContext into a DataTable and binds it to
' lstResults. The Call and Put radio buttons then filter the rows by option type through SetView.
' SetView runs after each rebuild and on each radio change.
Imports MaasOne.YahooManaged.Finance

Namespace FinanceCtrl
    Public Class OptionsTemplateCtrl
        Public Sub New()
            InitializeComponent()
        End Sub

        Private Sub OptionsTemplateCtrl_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            If e.NewValue IsNot Nothing Then
                ' A DataContext of any other type is ignored, and the list keeps its previous
                ' table.
                If TypeOf e.NewValue Is IEnumerable(Of QuoteOptionData) Then
                    Dim userData As IEnumerable(Of QuoteOptionData) = TryCast(e.NewValue, IEnumerable(Of QuoteOptionData))
                    Dim table As New Data.DataTable
                    table.Columns.Add("Symbol", GetType(String))
                    table.Columns.Add("LastPrice", GetType(Double))
                    table.Columns.Add("Change", GetType(Double))
                    table.Columns.Add("Bid", GetType(Double))
                    table.Columns.Add("Ask", GetType(Double))
                    table.Columns.Add("Volume", GetType(Double))
                    table.Columns.Add("OpenInterest", GetType(Double))
                    table.Columns.Add("StrikePrice", GetType(Double))
                    table.Columns.Add("Type", GetType(QuoteOptionType))
                    ' The row indexes 0 to 8 must follow the order in which the columns were added
                    ' above.
                    For Each [option] As QuoteOptionData In userData
                        Dim row As Data.DataRow = table.NewRow
                        row(0) = [option].Symbol
                        row(1) = [option].LastPrice
                        row(2) = [option].Change
                        row(3) = [option].Bid
                        row(4) = [option].Ask
                        row(5) = [option].Volume
                        row(6) = [option].OpenInterest
                        row(7) = [option].StrikePrice
                        row(8) = [option].Type
                        table.Rows.Add(row)
                    Next
                    Me.lstResults.DataContext = table
                    ' Removes entry 8, the same position as the Type column, which exists only for
                    ' filtering.
                    Me.lstResults.AvailableBindedColumns.RemoveAt(8)
                    SetView()
                End If
            End If
        End Sub

        Private Sub rbtCall_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbtCall.Checked, rbtPut.Checked
            SetView()
        End Sub

        Private Sub SetView()
            ' SetView does nothing unless the list's ItemsSource is a DataView.
            Dim view As Data.DataView = TryCast(Me.lstResults.ItemsSource, Data.DataView)
            If view IsNot Nothing Then
                ' IIf returns Object, so CInt turns the enum into the integer that the RowFilter
                ' compares with the Type column.
                view.RowFilter = "Type = " & CInt(IIf(Me.rbtCall.IsChecked.Value, QuoteOptionType.[Call], QuoteOptionType.Put)).ToString
            End If
        End Sub
    End Class
End Namespace
