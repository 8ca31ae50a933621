' Shows a price chart for the YID taken from the data context, with selected indicators drawn over
' the price or in their own small charts below it. Download starts an asynchronous daily history
' fetch, and its completion stores the first result chain, hands it to the series converter
' resource and calls UpdateChart. UpdateChart rebuilds the main chart, then builds one chart per
' relative indicator through AddRelativeIndicator. AddIndicatorToChart computes indicator values
' and returns their value range so callers can size y-axes. Trackball moves are mirrored across
' all charts, and a finished zoom on the main chart is copied to the relative charts.
Imports MaasOne
Imports MaasOne.YahooManaged.Finance.Indicators
Imports MaasOne.YahooManaged.Finance
Imports MaasOne.YahooManaged.Finance.Support

Imports Visiblox.Charts

Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace FinanceCtrl

Partial Public Class IndicatorCtrl
    Inherits UserControl

    Private mID As YID = Nothing
    Private mDataPointStyle As Style = Nothing

    ''' <summary>
    ''' Indicator types offered for selection; only the types are kept, not instances.
    ''' </summary>
    Private mAllIndicators As New List(Of Type)
    ''' <summary>
    ''' A BindingList, so bound views see additions and removals; UpdateChart reads it to decide
    ''' what to draw.
    ''' </summary>
    Private mSelectedIndicators As New ComponentModel.BindingList(Of IIndicator)
    ''' <summary>
    ''' One chart per relative indicator, in the same order as the items added to itmsCharts;
    ''' cleared and refilled by UpdateChart.
    ''' </summary>
    Private mRelativeCharts As New List(Of Chart)

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()


        Me.mAllIndicators.Add(GetType(BB))
        Me.mAllIndicators.Add(GetType(EMA))
        Me.mAllIndicators.Add(GetType(Env))
        Me.mAllIndicators.Add(GetType(MA))
        Me.mAllIndicators.Add(GetType(MACD))
        Me.mAllIndicators.Add(GetType(Momentum))
        Me.mAllIndicators.Add(GetType(ROC))
        Me.mAllIndicators.Add(GetType(RSI))
        Me.mAllIndicators.Add(GetType(StD))
        Me.mAllIndicators.Add(GetType(WPR))

        ' MA and EMA start out selected, so a first UpdateChart already draws two overlays.
        Me.mSelectedIndicators.Add(New MA())
        Me.mSelectedIndicators.Add(New EMA())

        ' The main trackball is hooked once here; UpdateChart keeps this handler while unhooking
        ' the trackballs of discarded charts.
        AddHandler Me.track1.PropertyChanged, AddressOf track_PropertyChanged

    End Sub

    Public ReadOnly Property SelectedIndicators As ComponentModel.BindingList(Of IIndicator)
        Get
            Return Me.mSelectedIndicators
        End Get
    End Property

    Public ReadOnly Property AllIndicators As List(Of Type)
        Get
            Return Me.mAllIndicators
        End Get
    End Property

    Public Property StartDate As Date
    Public Property EndDate As Date

    Private WithEvents mDownloader As New API.HistQuotesDownload

    Private Sub UserControl_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Any data context other than a FinanceItem clears the ID, which stops Download from doing
        ' anything.
        If (e.NewValue IsNot Nothing AndAlso TypeOf e.NewValue Is FinanceItem) Then
            Me.mID = DirectCast(e.NewValue, FinanceItem).YID
        Else
            Me.mID = Nothing
        End If
    End Sub

    Public Sub Download()
        ' Nothing as a Date is its default value, so both dates must be set above that default
        ' before a download starts.
        If Me.mID IsNot Nothing And StartDate > Nothing And EndDate > Nothing Then
            Me.mDownloader.DownloadAsync(Me.mID, StartDate, EndDate, HistQuotesInterval.Daily, Nothing)
        End If
    End Sub


    Private mHistQuotes As HistQuotesDataChain = Nothing
    Private Sub HistQuotesDownload_Completed(sender As Base.Download, e As API.HistQuotesDownloadCompletedEventArgs) Handles mDownloader.AsyncDownloadCompleted
        ' Only a successful response with at least one chain is used, and only its first chain is
        ' charted.
        If e.Response.Connection.State = Base.ConnectionState.Success AndAlso _
            e.Response.Result.Length > 0 Then
            Me.mHistQuotes = e.Response.Result(0)

            ' The converter in the control's resources gets the same chain so its conversions work
            ' on the data just charted.
            DirectCast(Me.Resources("IndSerConv"), FinanceCtrl.IndicatorSeriesConverter).HistQuotes = Me.mHistQuotes
            Me.UpdateChart()

        End If

    End Sub

    ''' <summary>
    ''' Does nothing until a download has completed; each call clears and redraws all series,
    ''' relative charts and trackball links.
    ''' </summary>
    Public Sub UpdateChart()

        If Me.mHistQuotes IsNot Nothing Then
            Dim id As String = Me.mHistQuotes.ID

            Me.Chart1.BeginInit()

            Dim conv As New QuotesConverter
            Dim data = conv.ConvertHistQuotesToSingleValues(Me.mHistQuotes, False)

            'Set x-axis min and max
            Dim ax1 As DateTimeAxis = Me.Chart1.XAxis
            ' Minimum takes the last key and Maximum the first, which matches values ordered
            ' newest first.
            ax1.Range.Minimum = data.Last.Key
            ax1.Range.Maximum = data.First.Key

            'Set y-axis min and max
            Dim ay1 As LinearAxis = Me.Chart1.YAxis
            ' Sorting a copy of the values gives the lowest at the front and the highest at the
            ' end, e.g. 12, 15, 20 sets the range to 12..20.
            Dim list = (From v In data Select v.Value).ToList
            list.Sort()
            ay1.Range.Maximum = list.Last
            ay1.Range.Minimum = list.First

            'Add Price
            Me.Chart1.Series.Clear()

            Dim line As New LineSeries
            Dim ds As New DataSeries(Of DateTime, Double)(id)
            For Each dp In data
                ds.Add(New DataPoint(Of DateTime, Double)(dp.Key, dp.Value))
            Next
            line.DataSeries = ds
            Me.Chart1.Series.Add(line)


            'Add indicators

            For Each i In (From ii In Me.mSelectedIndicators Where ii.IsRealative = False)

                If TypeOf i Is ISingleValueIndicator Then
                    ' Only non-relative single-value indicators go on the main chart, and each
                    ' returned range can only widen the y-axis.
                    Dim r = Me.AddIndicatorToChart(DirectCast(i, ISingleValueIndicator), Me.Chart1, Me.mHistQuotes)
                    If r.Maximum > ay1.Range.Maximum Then ay1.Range.Maximum = r.Maximum
                    If r.Minimum < ay1.Range.Minimum Then ay1.Range.Minimum = r.Minimum

                End If

            Next


            'Leave some space
            ay1.Range.Minimum -= Math.Abs(ay1.Range.Minimum * 0.1)
            ' Padding is relative to the bounds: a range of 50..100 becomes 45..105.
            ay1.Range.Maximum += Math.Abs(ay1.Range.Maximum * 0.05)

            Me.Chart1.EndInit()


            'Add relative indicators
            Me.itmsCharts.Items.Clear()
            Me.mRelativeCharts.Clear()

            'setup trackballbehaviour
            For Each track In Me.mActualTracks
                ' track1 belongs to Chart1, which is reused, so only trackballs of the relative
                ' charts being discarded lose the handler.
                If track IsNot Me.track1 Then
                    RemoveHandler track.PropertyChanged, AddressOf track_PropertyChanged
                End If
            Next
            Me.mActualTracks.Clear()

            ' track1 is listed first again so the synchronisation loop covers the main chart too.
            Me.mActualTracks.Add(Me.track1)

            For Each i In (From ii In Me.mSelectedIndicators Where ii.IsRealative = True)

                Me.AddRelativeIndicator(i, Me.mHistQuotes)

            Next

        End If
    End Sub

    ''' <summary>
    ''' Builds a separate chart for one relative indicator, wires a trackball and a zoom behaviour
    ''' into it, and adds it to itmsCharts and mRelativeCharts.
    ''' </summary>
    Private Sub AddRelativeIndicator(ByVal ind As IIndicator, ByVal quotes As HistQuotesDataChain)

        Dim ch As New Chart()
        ch.BeginInit()

        Dim pal As New Palette
        ' A new palette is filled from Chart1's entries so removing entries below leaves Chart1's
        ' palette untouched.
        pal.AddRange(Me.Chart1.Palette)
        ch.Palette = pal
        ch.LegendVisibility = Windows.Visibility.Collapsed
        ch.Height = 170
        ch.VerticalAlignment = Windows.VerticalAlignment.Stretch

        ' Counts the relative charts built so far, the overlay indicators and the price series;
        ' e.g. with two overlays, the first relative chart removes three entries and its line
        ' takes the fourth colour.
        Dim ser = mRelativeCharts.Count + (From il In Me.mSelectedIndicators Where il.IsRealative = False).Count + 1
        If ser > 0 And ch.Palette.Count > ser Then
            For i As Integer = ser - 1 To 0 Step -1
                ch.Palette.RemoveAt(i)
            Next
        End If

        Dim b As New BehaviourManager With {
            .AllowMultipleEnabled = True
        }

        ' This trackball is added to the manager before the zoom, so the other handlers find it at
        ' index 0 and the zoom at index 1.
        Dim curTrack As New TrackballBehaviour With {
            .IsEnabled = True
        }
        mActualTracks.Add(curTrack)
        AddHandler curTrack.PropertyChanged, AddressOf track_PropertyChanged
        b.Behaviours.Add(curTrack)

        Dim z As New ZoomBehaviour()
        b.Behaviours.Add(z)

        ch.Behaviour = b

        Dim axx As New DateTimeAxis With {
            .ShowGridlines = False,
            .FontFamily = New FontFamily("Calibri"),
            .FontSize = 14
        }

        axx.Range = New DateTimeRange
        ' Same newest-first reading as the main x-axis, so all charts share one time span; the
        ' axis is hidden to save space.
        axx.Range.Minimum = (From v In Me.mHistQuotes Select v.TradingDate).Last
        axx.Range.Maximum = (From v In Me.mHistQuotes Select v.TradingDate).First

        ch.XAxis = axx
        axx.Visibility = Windows.Visibility.Hidden

        ' The y-range comes from the indicator's own values, not from prices.
        Dim range = AddIndicatorToChart(ind, ch, quotes)

        Dim ayy As New LinearAxis With {
            .Range = range,
            .FontFamily = New FontFamily("Calibri"),
            .FontSize = 14,
            .ShowMinorTicks = True
        }
        ch.YAxis = ayy

        'Leave some space
        ayy.Range.Minimum -= Math.Abs(ayy.Range.Minimum) * 0.1
        ' The upper bound grows by a tenth of itself, so 80 becomes 88.
        ayy.Range.Maximum *= 1.1

        ch.Margin = New Thickness(0, 0, 0, -15)
        ch.EndInit()

        Me.mRelativeCharts.Add(ch)

        Me.itmsCharts.Items.Add(ch)

    End Sub


    ''' <summary>
    ''' Calculates the indicator from the quotes, adds one line per output series to the chart and
    ''' returns the lowest and highest value plotted.
    ''' </summary>
    Private Function AddIndicatorToChart(ByVal indicator As IIndicator, ByVal chart As Chart, ByVal quotes As HistQuotesDataChain) As IRange(Of Double)

        Dim serie As LineSeries
        Dim ds As DataSeries(Of DateTime, Double)
        Dim allValues As Dictionary(Of DateTime, Double)()

        If TypeOf indicator Is ISingleValueIndicator Then
            Dim conv = New QuotesConverter
            Dim data = conv.ConvertHistQuotesToSingleValues(quotes, False)
            ' Single-value indicators are fed the chain converted to date/value pairs; quote
            ' indicators get the full chain.
            allValues = DirectCast(indicator, ISingleValueIndicator).Calculate(data)
        ElseIf TypeOf indicator Is IHistQuoteIndicator Then
            allValues = DirectCast(indicator, IHistQuoteIndicator).Calculate(quotes)
        End If

        ' BB, Env and MACD draw their first two result series; every other indicator draws only
        ' the first.
        Dim countSeries As Integer = 1
        If TypeOf indicator Is BB Then
            countSeries = 2
        ElseIf TypeOf indicator Is Env Then
            countSeries = 2
        ElseIf TypeOf indicator Is MACD Then
            countSeries = 2
        End If


        Dim min As Double = 0
        Dim max As Double = 0
        ' The minimum starts at the first value, but the maximum starts at 0, so the returned
        ' maximum is never below 0.
        If allValues.Length > 0 AndAlso allValues(0).Count > 0 Then min = (From v In allValues(0) Select v.Value).First

        For i As Integer = 0 To countSeries - 1
            serie = New LineSeries
            ds = New DataSeries(Of DateTime, Double)
            For Each val As KeyValuePair(Of DateTime, Double) In allValues(i)
                If val.Value > max Then max = val.Value
                If val.Value < min Then min = val.Value

                ds.Add(New DataPoint(Of DateTime, Double)(val.Key, val.Value))

                ds.Title = indicator.Name
                ' The title is the indicator name followed by its period, e.g. a name and period
                ' of 20 give the name plus " 20".
                ds.Title = ds.Title.ToString & " " & indicator.Period.ToString

            Next
            serie.DataSeries = ds
            chart.Series.Add(serie)
        Next


        Return New DoubleRange(min, max)
    End Function

    Private mActualTracks As New List(Of TrackballBehaviour)
    ''' <summary>
    ''' Guards against re-entry: moving other trackballs from inside this handler raises their
    ''' PropertyChanged, which is ignored while the flag is False.
    ''' </summary>
    Private mManualTrackChange As Boolean = True
    ''' <summary>
    ''' Reacts when any trackball picks a point: finds its chart, moves every other trackball to the
    ''' same x position, then lists the current point of each series in itmsPoints.
    ''' </summary>
    Private Sub track_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

        If e.PropertyName = "CurrentPoints" And Me.mManualTrackChange = True Then
            'Es wurde ein Punkt gewählt, alle anderne Trackballs verschieben

            Me.mManualTrackChange = False

            Dim track As TrackballBehaviour = DirectCast(sender, TrackballBehaviour)

            'Get parent chart
            Dim senderChart As Chart = Nothing
            If track Is Me.track1 Then
                senderChart = Me.Chart1
            Else
                For Each ch In mRelativeCharts
                    For Each b In DirectCast(ch.Behaviour, BehaviourManager).Behaviours
                        If b Is track Then
                            senderChart = ch
                            Exit For
                        End If
                    Next
                Next
            End If

            'Move other track
            If Not senderChart Is Nothing Then
                If senderChart IsNot Me.Chart1 Then
                    ' Trackballs are moved with the mouse x position inside the sending chart,
                    ' shifted left by a fixed 33 and at y 0.
                    Me.track1.MouseMove(New Point(Mouse.GetPosition(senderChart).X - 33, 0))
                End If

                For Each rel In Me.mRelativeCharts
                    If rel IsNot senderChart Then
                        Dim t = DirectCast(DirectCast(rel.Behaviour, BehaviourManager).Behaviours(0), TrackballBehaviour)
                        t.MouseMove(New Point(Mouse.GetPosition(senderChart).X - 33, 0))
                    End If
                Next
            End If


            'Show points in readonly window
            Dim dic As New Dictionary(Of IChartSeries, IDataPoint)
            ' Each series is paired with the trackball point at the same index, so CurrentPoints
            ' is expected to follow the order of Chart1.Series. As for the relative charts, the
            ' main chart is listed only when its trackball has a point for every series.
            If Me.track1.CurrentPoints.Count >= Me.Chart1.Series.Count Then
                For i As Integer = 0 To Me.Chart1.Series.Count - 1
                    dic.Add(Me.Chart1.Series(i), Me.track1.CurrentPoints(i))
                Next
            End If

            For Each ch In Me.mRelativeCharts
                Dim t = DirectCast(DirectCast(ch.Behaviour, BehaviourManager).Behaviours(0), TrackballBehaviour)
                If t.CurrentPoints.Count >= ch.Series.Count Then
                    For i As Integer = 0 To ch.Series.Count - 1
                        dic.Add(ch.Series(i), t.CurrentPoints(i))
                    Next
                End If
            Next

            ' Binding the dictionary shows each series next to its current point.
            Me.itmsPoints.ItemsSource = dic

            Me.mManualTrackChange = True

        End If

    End Sub

    Private Sub zoom1_ZoomStarted(sender As Object, e As EventArgs)
    End Sub

    Private Sub zoom1_ZoomEnded(sender As Object, e As EventArgs)
        'Sync zoom with other charts
        For Each ch In Me.mRelativeCharts
            Dim relBeh = DirectCast(ch.Behaviour, BehaviourManager)
            ' Each relative chart's zoom behaviour receives the main chart's x-axis zoom; the
            ' empty dictionary leaves y-axes unzoomed.
            DirectCast(relBeh.Behaviours(1), ZoomBehaviour).ZoomTo(
                New Dictionary(Of Visiblox.Charts.IAxis, Visiblox.Charts.Zoom)() From {{ch.XAxis, DirectCast(Me.Chart1.XAxis, DateTimeAxis).Zoom}}, _
                New Dictionary(Of Visiblox.Charts.IAxis, Visiblox.Charts.Zoom)())

        Next

    End Sub



End Class

End Namespace
