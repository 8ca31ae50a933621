' Stand-in for the download library's finance downloads (MaasOne.YahooManaged.Finance.API and
' .NonAPI): every answer is computed from the request and the sample data files.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports MaasOne.Base
Imports MaasOne.YahooManaged.Finance.Support

Namespace YahooManaged.Finance.API

    Public Class QuotesData
        Private ReadOnly mValues As New Dictionary(Of QuoteProperty, Object)
        ''' <summary>The value of a property, or an empty string where the data has none.</summary>
        Public ReadOnly Property Values(prp As QuoteProperty) As Object
            Get
                Return If(mValues.ContainsKey(prp), mValues(prp), "")
            End Get
        End Property

        Friend Sub New(security As Dictionary(Of String, String), quotes As List(Of HistQuotesData))
            Dim v = mValues
            v(QuoteProperty.Symbol) = security("ID")
            v(QuoteProperty.Name) = security("Name")
            v(QuoteProperty.StockExchange) = security("Exchange")
            Dim div = SampleData.Num(security("DividendPerShare")), shares = SampleData.Num(security("SharesOutstanding")), target = SampleData.Num(security("OneYearTargetPrice"))
            If target > 0 Then v(QuoteProperty.OneYearTargetPrice) = target
            If div > 0 Then v(QuoteProperty.DividendShare) = div
            If quotes.Count = 0 Then Exit Sub
            Dim last = quotes(0)
            v(QuoteProperty.LastTradeDate) = last.TradingDate
            v(QuoteProperty.LastTradePriceOnly) = last.Close
            v(QuoteProperty.Open) = last.Open
            v(QuoteProperty.DaysHigh) = last.High
            v(QuoteProperty.DaysLow) = last.Low
            v(QuoteProperty.Volume) = last.Volume
            If quotes.Count > 1 Then
                v(QuoteProperty.Change) = Math.Round(last.Close - quotes(1).Close, 4)
                v(QuoteProperty.ChangeInPercent) = Math.Round((last.Close / quotes(1).Close - 1) * 100, 2)
            End If
            If shares > 0 Then v(QuoteProperty.MarketCapitalization) = shares * last.Close
            If div > 0 Then v(QuoteProperty.DividendYield) = Math.Round(div / last.Close * 100, 2)
            v(QuoteProperty.FiftyDayMovingAverage) = Math.Round(quotes.Take(50).Average(Function(q) q.Close), 4)
            v(QuoteProperty.TwoHundredDayMovingAverage) = Math.Round(quotes.Take(200).Average(Function(q) q.Close), 4)
            Dim year = quotes.Where(Function(q) q.TradingDate > last.TradingDate.AddYears(-1)).ToList
            v(QuoteProperty.YearHigh) = year.Max(Function(q) q.High)
            v(QuoteProperty.YearLow) = year.Min(Function(q) q.Low)
            v(QuoteProperty.YearRange) = String.Format(SampleData.Invariant, "{0} - {1}", v(QuoteProperty.YearLow), v(QuoteProperty.YearHigh))
        End Sub
    End Class

    Public Class QuotesDownloadCompletedEventArgs
        Inherits DownloadCompletedEventArgs(Of Response(Of QuotesData()))
        Public Property Properties As QuoteProperty()
    End Class

    Public Class QuotesDownload
        Inherits Download
        Public Event AsyncDownloadCompleted(sender As Download, e As QuotesDownloadCompletedEventArgs)

        ''' <summary>One row per ID that the data holds.</summary>
        Public Sub DownloadAsync(ids As IEnumerable(Of IID), properties As QuoteProperty(), userArgs As Object)
            Dim wanted = ids.Select(Function(i) i.ID).ToList
            ' In this stub the properties argument only travels on to the completed event, and
            ' every value the sample data allows is filled. The library asks the server for the
            ' listed properties only.
            RunAsync(Of QuotesData(), Response(Of QuotesData()))(
                Function(post)
                    Dim quotes = SampleData.DailyQuotes()
                    Return (From s In SampleData.Securities() Where wanted.Contains(s("ID")) Select New QuotesData(s, quotes(s("ID")).ToList)).ToArray
                End Function,
                Sub(r) RaiseEvent AsyncDownloadCompleted(Me, New QuotesDownloadCompletedEventArgs With {.Response = r, .Properties = properties, .UserArgs = userArgs}))
        End Sub
    End Class

    Public Class HistQuotesDownloadCompletedEventArgs
        Inherits DownloadCompletedEventArgs(Of Response(Of HistQuotesDataChain()))
    End Class

    Public Class HistQuotesDownload
        Inherits Download
        Public Event AsyncDownloadCompleted(sender As Download, e As HistQuotesDownloadCompletedEventArgs)

        ''' <summary>The days from fromDate to toDate, newest first; the data holds daily quotes only.</summary>
        Public Sub DownloadAsync(id As IID, fromDate As Date, toDate As Date, interval As HistQuotesInterval, userArgs As Object)
            RunAsync(Of HistQuotesDataChain(), Response(Of HistQuotesDataChain()))(
                Function(post)
                    ' This stub ignores interval and always returns daily rows, where the library
                    ' fetches the quotes at the interval asked for.
                    Dim days = SampleData.DailyQuotes(id.ID).Where(Function(q) q.TradingDate >= fromDate.Date And q.TradingDate <= toDate).ToList
                    If days.Count = 0 Then Return New HistQuotesDataChain() {}
                    Return {New HistQuotesDataChain(id.ID, days)}
                End Function,
                Sub(r) RaiseEvent AsyncDownloadCompleted(Me, New HistQuotesDownloadCompletedEventArgs With {.Response = r, .UserArgs = userArgs}))
        End Sub
    End Class

    Public Enum ChartImageSize
        Small
        Middle
        Big
    End Enum

    Public Enum ChartType
        Line
        Bar
        Candle
    End Enum

    Public Enum ChartTimeSpan
        c5D
        c3M
        c6M
        c1Y
        cMax
    End Enum

    Public Enum ChartScale
        Linear
        Logarithmic
    End Enum

    Public Class ChartDownloadSettings
        Public Property Culture As Culture = Culture.DefaultCultures.UnitedStates_English
        Public Property ComparingIDs As New List(Of String)
        Public Property MovingAverages As New List(Of MovingAverageInterval)
        Public Property TechnicalIndicators As New List(Of TechnicalIndicator)
        Public Property SimplifiedImage As Boolean
        Public Property ImageWidth As Integer = 512
        Public Property ImageHeight As Integer = 288
        Public Property ImageSize As ChartImageSize = ChartImageSize.Middle
        Public Property Type As ChartType = ChartType.Line
        Public Property Span As ChartTimeSpan = ChartTimeSpan.c3M
        Public Property Scale As ChartScale = ChartScale.Linear
    End Class

    Public Class ChartDownloadCompletedEventArgs
        Inherits DownloadCompletedEventArgs(Of Response(Of Stream))
    End Class

    ''' <summary>A chart server is a renderer: this one draws the closing prices of the span as one line in a PNG.</summary>
    Public Class ChartDownload
        Inherits Download
        Public Event AsyncDownloadCompleted(sender As Download, e As ChartDownloadCompletedEventArgs)
        Public Property Options As New ChartDownloadSettings

        Public Sub DownloadAsync(id As IID, userArgs As Object)
            Dim o = Options
            Dim width = If(o.ImageWidth > 0, o.ImageWidth, {300, 512, 800}(o.ImageSize))
            Dim height = If(o.ImageHeight > 0, o.ImageHeight, {180, 288, 355}(o.ImageSize))
            Dim days = {5, 91, 182, 365, Integer.MaxValue}(o.Span)
            ' This stub ignores Culture, ComparingIDs, MovingAverages, TechnicalIndicators, Type,
            ' Scale and SimplifiedImage and always draws one plain line. The library passes these
            ' options on to the chart request.
            RunAsync(Of Stream, Response(Of Stream))(
                Function(post)
                    Dim quotes = SampleData.DailyQuotes(id.ID)
                    ' The span counts calendar days back from the latest quote.
                    Dim latest = quotes.Select(Function(q) q.TradingDate).FirstOrDefault
                    Dim closes = quotes.TakeWhile(Function(q) (latest - q.TradingDate).TotalDays < days).Reverse.Select(Function(q) q.Close).ToList
                    Dim png As New MemoryStream
                    Using bmp As New Bitmap(width, height), g = Graphics.FromImage(bmp)
                        g.Clear(Color.White)
                        If closes.Count > 1 Then
                            Dim min = closes.Min, range = Math.Max(closes.Max - min, 0.0001)
                            Dim points = closes.Select(Function(c, i) New PointF(CSng(i * (width - 1) / (closes.Count - 1)), CSng((height - 1) * (1 - (c - min) / range)))).ToArray
                            g.DrawLines(Pens.Blue, points)
                        End If
                        bmp.Save(png, Imaging.ImageFormat.Png)
                    End Using
                    png.Position = 0
                    Return png
                End Function,
                Sub(r) RaiseEvent AsyncDownloadCompleted(Me, New ChartDownloadCompletedEventArgs With {.Response = r, .UserArgs = userArgs}))
        End Sub
    End Class

    ''' <summary>The options of one ID and expiration date.</summary>
    Public Class QuoteOptionsDataChain
        Inherits List(Of QuoteOptionData)
        Public Property ID As String
        Public Property ExpirationDate As Date
        Public Overrides Function ToString() As String
            Return ID & " " & ExpirationDate.ToString("d")
        End Function
    End Class

    Public Class QuoteOptionsDownloadCompletedEventArgs
        Inherits DownloadCompletedEventArgs(Of Response(Of QuoteOptionsDataChain()))
    End Class

    Public Class QuoteOptionsDownload
        Inherits Download
        Public Event AsyncDownloadCompleted(sender As Download, e As QuoteOptionsDownloadCompletedEventArgs)

        ''' <summary>Every expiration date that the data holds for each ID.</summary>
        Public Sub DownloadAsync(ids As IEnumerable(Of IID), userArgs As Object)
            Start(ids, Nothing, userArgs)
        End Sub

        Public Sub DownloadAsync(ids As IEnumerable(Of IID), expirationDate As Date, userArgs As Object)
            Start(ids, {expirationDate}, userArgs)
        End Sub

        Public Sub DownloadAsync(id As IID, expirationDates As IEnumerable(Of Date), userArgs As Object)
            Start({id}, expirationDates.ToList, userArgs)
        End Sub

        Private Sub Start(ids As IEnumerable(Of IID), dates As IEnumerable(Of Date), userArgs As Object)
            Dim wanted = ids.Select(Function(i) i.ID).ToList
            RunAsync(Of QuoteOptionsDataChain(), Response(Of QuoteOptionsDataChain()))(
                Function(post)
                    Dim chains As New List(Of QuoteOptionsDataChain)
                    For Each g In From r In SampleData.ReadTable("options.csv") Where wanted.Contains(r("ID"))
                                  Group By id = r("ID"), exp = SampleData.Day(r("ExpirationDate")) Into rows = Group
                                  Where dates Is Nothing OrElse dates.Contains(exp)
                        Dim chain As New QuoteOptionsDataChain With {.ID = g.id, .ExpirationDate = g.exp}
                        chain.AddRange(From r In g.rows Select New QuoteOptionData With {
                            .Symbol = r("Symbol"), .Type = [Enum].Parse(GetType(QuoteOptionType), r("Type")), .StrikePrice = SampleData.Num(r("StrikePrice")),
                            .LastPrice = SampleData.Num(r("LastPrice")), .Change = SampleData.Num(r("Change")), .Bid = SampleData.Num(r("Bid")), .Ask = SampleData.Num(r("Ask")),
                            .Volume = SampleData.Num(r("Volume")), .OpenInterest = SampleData.Num(r("OpenInterest"))})
                        chains.Add(chain)
                    Next
                    Return chains.ToArray
                End Function,
                Sub(r) RaiseEvent AsyncDownloadCompleted(Me, New QuoteOptionsDownloadCompletedEventArgs With {.Response = r, .UserArgs = userArgs}))
        End Sub
    End Class

End Namespace

Namespace YahooManaged.Finance.NonAPI

    Public Enum Server
        GoogleFinance
        OtherServer
        OtherServer_ISO
        Morningstar
        Morningstar_ISO
        MorningstarLike
    End Enum

    Public Class IDSearchData
        Public Property ID As String
        Public Property Name As String
        Public Property Type As SecurityType
        Public Property Exchange As String
        Public Property Market As FinancialMarket
    End Class

    ''' <summary>All servers answer from the same sample data.</summary>
    Public Class IDSearchOptions
        Public Property Start As Integer
        Public Property Count As Integer = 20
        Public Property Server As Server = Server.GoogleFinance
        Public Property Type As SecurityType = SecurityType.All
        Public Property Markets As FinancialMarket = FinancialMarket.All
        Public Property RankedBy As SecurityRankProperty = SecurityRankProperty.Name
        Public Property RankDirection As ListSortDirection = ListSortDirection.Ascending
    End Class

    Public Class IDSearchDownloadChangedEventArgs
        Inherits EventArgs
        Public Property NewResults As IDSearchData()
        Public Property Percentage As Double
        Public Property ReceivedResultsCount As Integer
        Public Property MaximumResultsCount As Integer
        Public Property MaximumresultsAvailable As Integer
        Public Property Options As IDSearchOptions
    End Class

    Public Class IDSearchDownloadCompletedEventArgs
        Inherits DownloadCompletedEventArgs(Of Response(Of IDSearchData()))
    End Class

    Public Class IDSearchDownload
        Inherits Download
        Public Event AsyncDownloadChanged(sender As Download, e As IDSearchDownloadChangedEventArgs)
        Public Event AsyncDownloadCompleted(sender As Download, e As IDSearchDownloadCompletedEventArgs)
        Public Property Options As New IDSearchOptions

        ''' <summary>The page Start..Start+Count of the securities whose ID or name holds the keyword, reported in batches of five.</summary>
        Public Sub DownloadAsync(keyword As String, userArgs As Object)
            Dim o As New IDSearchOptions With {.Start = Options.Start, .Count = Options.Count, .Server = Options.Server, .Type = Options.Type,
                                               .Markets = Options.Markets, .RankedBy = Options.RankedBy, .RankDirection = Options.RankDirection}
            RunAsync(Of IDSearchData(), Response(Of IDSearchData()))(
                Function(post)
                    Dim found = (From s In SampleData.Securities()
                                 Let d = New IDSearchData With {.ID = s("ID"), .Name = s("Name"), .Type = [Enum].Parse(GetType(SecurityType), s("Type")),
                                                                .Exchange = s("Exchange"), .Market = [Enum].Parse(GetType(FinancialMarket), s("Market"))}
                                 Where (d.ID.IndexOf(keyword, StringComparison.OrdinalIgnoreCase) >= 0 OrElse d.Name.IndexOf(keyword, StringComparison.OrdinalIgnoreCase) >= 0) AndAlso
                                       (o.Type = SecurityType.All OrElse d.Type = o.Type) AndAlso (o.Markets = FinancialMarket.All OrElse d.Market = o.Markets)
                                 Select d).ToList
                    Dim key As Func(Of IDSearchData, String) = Function(d) Choose(o.RankedBy + 1, d.Name, d.ID, d.Type.ToString, d.Exchange, d.Exchange)
                    found = If(o.RankDirection = ListSortDirection.Ascending, found.OrderBy(key), found.OrderByDescending(key)).ToList
                    Dim page = found.Skip(o.Start).Take(o.Count).ToArray
                    ' A search with no hits still reports its one empty batch.
                    For i As Integer = 0 To Math.Max(page.Length - 1, 0) Step 5
                        Dim args As New IDSearchDownloadChangedEventArgs With {.NewResults = page.Skip(i).Take(5).ToArray, .ReceivedResultsCount = Math.Min(i + 5, page.Length),
                            .MaximumResultsCount = page.Length, .MaximumresultsAvailable = found.Count, .Options = o}
                        args.Percentage = If(page.Length = 0, 1, args.ReceivedResultsCount / page.Length)
                        post(Sub() RaiseEvent AsyncDownloadChanged(Me, args))
                    Next
                    Return page
                End Function,
                Sub(r) RaiseEvent AsyncDownloadCompleted(Me, New IDSearchDownloadCompletedEventArgs With {.Response = r, .UserArgs = userArgs}))
        End Sub
    End Class

End Namespace
