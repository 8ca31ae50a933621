' Stand-in for the download library's finance types (MaasOne.YahooManaged.Finance and .Support):
' the enums the controls list, the quote records and the IDs.
Namespace YahooManaged.Finance

    ''' <summary>Runs 0, 1, 2 ... in declaration order.</summary>
    Public Enum QuoteProperty
        Symbol
        Name
        StockExchange
        LastTradeDate
        LastTradeTime
        LastTradePriceOnly
        Open
        DaysHigh
        DaysLow
        Volume
        Change
        ChangeInPercent
        Bid
        MarketCapitalization
        OneYearTargetPrice
        FiftyDayMovingAverage
        TwoHundredDayMovingAverage
        YearHigh
        YearLow
        YearRange
        DividendShare
        DividendYield
    End Enum

    Public Enum QuoteOptionType
        [Call]
        Put
    End Enum

    ''' <summary>
    ''' Only Daily exists in this stub; the library's interval enum also offers weekly and monthly
    ''' quotes.
    ''' </summary>
    Public Enum HistQuotesInterval
        Daily
    End Enum

    Public Enum MovingAverageInterval
        m5
        m10
        m20
        m50
        m100
        m200
    End Enum

    Public Enum TechnicalIndicator
        Bollinger_Bands
        MACD
        Money_Flow_Index
        Rate_Of_Change
        RSI
        Stochastic_Slow
        Volume
        Williams_Percent_Range
    End Enum

    Public Enum SecurityType
        All
        Stock
        Fund
        Index
        ETF
        ForeignExchange
        Future
        Commodity
    End Enum

    Public Enum FinancialMarket
        All
        America
        London
        Paris
        Amsterdam
        Germany
    End Enum

    Public Enum SecurityRankProperty
        Name
        Symbol
        Type
        Exchange
        ExchangeDisplay
    End Enum

    Public Enum Sector
        Technology
        Energy
        Services
        ConsumerGoods
        Industrial
    End Enum

    Public Enum Industry
        Software
        Hardware
        Services
        Oil
        Telecommunication
        Automobiles
        Machinery
        PersonalProducts
    End Enum

    Public Class QuoteOptionData
        Public Property Symbol As String
        Public Property Type As QuoteOptionType
        Public Property StrikePrice As Double
        Public Property LastPrice As Double
        Public Property Change As Double
        Public Property Bid As Double
        Public Property Ask As Double
        Public Property Volume As Double
        Public Property OpenInterest As Double
    End Class

    Public Class HistQuotesData
        Public Property TradingDate As Date
        Public Property Open As Double
        Public Property High As Double
        Public Property Low As Double
        Public Property Close As Double
        Public Property Volume As Long
    End Class

    ''' <summary>The quotes of one ID, newest first.</summary>
    Public Class HistQuotesDataChain
        Inherits List(Of HistQuotesData)
        Public Property ID As String
        Public Sub New(id As String, items As IEnumerable(Of HistQuotesData))
            MyBase.New(items)
            Me.ID = id
        End Sub
    End Class

    Public Class QuotesConverter
        ''' <summary>The closing prices by trading date, newest first unless ascending.</summary>
        Public Function ConvertHistQuotesToSingleValues(quotes As IEnumerable(Of HistQuotesData), ascending As Boolean) As Dictionary(Of Date, Double)
            Dim ordered = If(ascending, quotes.OrderBy(Function(q) q.TradingDate), quotes.OrderByDescending(Function(q) q.TradingDate))
            Return ordered.ToDictionary(Function(q) q.TradingDate, Function(q) q.Close)
        End Function
    End Class

End Namespace

Namespace YahooManaged.Finance.Support

    Public Class YID
        Implements IID

        Public ReadOnly Property ID As String Implements IID.ID
        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As SecurityType
        Public ReadOnly Property Exchange As String

        Public Sub New(data As NonAPI.IDSearchData)
            ID = data.ID
            Name = data.Name
            Type = data.Type
            Exchange = data.Exchange
        End Sub

        ''' <summary>The ID's news feed in the culture's country.</summary>
        Public Function RssNewsURL(culture As Culture) As Uri
            ' This stub builds a file URI under the sample-data folder, where the library gives
            ' the web address of the news feed.
            Return New Uri(IO.Path.Combine(SampleData.Folder, "news_" & ID & "_" & culture.Country & ".xml"))
        End Function

        Public Function RssFinancialBlogsURL() As Uri
            Return New Uri(IO.Path.Combine(SampleData.Folder, "blog_" & ID & ".xml"))
        End Function

        Public Overrides Function ToString() As String
            Return ID
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is YID AndAlso DirectCast(obj, YID).ID = ID
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ID.GetHashCode
        End Function
    End Class

    Public Class YIndexID
        Inherits YID
        Public Sub New(data As NonAPI.IDSearchData)
            MyBase.New(data)
        End Sub
    End Class

End Namespace
