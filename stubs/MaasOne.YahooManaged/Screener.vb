' Stand-in for the download library's stock screener (MaasOne.YahooManaged.Finance.Screener): the
' securities of the sample data that meet every criterion.
Imports MaasOne.Base
Imports MaasOne.YahooManaged.Finance.API
Imports MaasOne.YahooManaged.Finance.Screener.StockCriterias

Namespace YahooManaged.Finance.Screener

    Public Enum StockScreenerProperty
        SharesOutstanding
    End Enum

    Public Enum StockScreenerCriteriaGroup
        Exchange
        Classification
    End Enum

End Namespace

Namespace YahooManaged.Finance.Screener.StockCriterias

    Public MustInherit Class CriteriaDefinition
    End Class

    Public MustInherit Class StockCriteriaDefinition
        Inherits CriteriaDefinition
        Public MustOverride ReadOnly Property CriteriaGroup As StockScreenerCriteriaGroup
        Public Overridable ReadOnly Property ProvidedQuoteProperties As QuoteProperty() = {QuoteProperty.Symbol, QuoteProperty.Name, QuoteProperty.StockExchange, QuoteProperty.LastTradePriceOnly}
        Public Overridable ReadOnly Property ProvidedScreenerProperties As StockScreenerProperty() = {StockScreenerProperty.SharesOutstanding}
        Friend MustOverride Function Matches(security As Dictionary(Of String, String)) As Boolean
    End Class

    Public MustInherit Class StockDigitCriteriaDefinition
        Inherits StockCriteriaDefinition
    End Class

    ''' <summary>Matches a text field of the security against the criterion's value, ignoring case.</summary>
    Public MustInherit Class StockStringCriteriaDefinition
        Inherits StockCriteriaDefinition
        Protected MustOverride ReadOnly Property Field As String
        Protected MustOverride ReadOnly Property Value As String
        Friend Overrides Function Matches(security As Dictionary(Of String, String)) As Boolean
            Return String.Equals(security(Field), Value, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Public Class ExchangeCriteria
        Inherits StockStringCriteriaDefinition
        Public Property Exchange As String = "NYSE"
        Public Overrides ReadOnly Property CriteriaGroup As StockScreenerCriteriaGroup = StockScreenerCriteriaGroup.Exchange
        Protected Overrides ReadOnly Property Field As String = "Exchange"
        Protected Overrides ReadOnly Property Value As String
            Get
                Return Exchange
            End Get
        End Property
    End Class

    Public Class SectorCriteria
        Inherits StockStringCriteriaDefinition
        Public Property Sector As Sector = Sector.Technology
        Public Overrides ReadOnly Property CriteriaGroup As StockScreenerCriteriaGroup = StockScreenerCriteriaGroup.Classification
        Protected Overrides ReadOnly Property Field As String = "Sector"
        Protected Overrides ReadOnly Property Value As String
            Get
                Return Sector.ToString
            End Get
        End Property
    End Class

    Public Class IndustryCriteria
        Inherits StockStringCriteriaDefinition
        Public Property Industry As Industry = Industry.Software
        Public Overrides ReadOnly Property CriteriaGroup As StockScreenerCriteriaGroup = StockScreenerCriteriaGroup.Classification
        Protected Overrides ReadOnly Property Field As String = "Industry"
        Protected Overrides ReadOnly Property Value As String
            Get
                Return Industry.ToString
            End Get
        End Property
    End Class

    Public Interface IGainLoss
        Property Max As Double
        Property Min As Double
        ReadOnly Property PercentToString As String
    End Interface

    Public Interface IUpDown
    End Interface

    Public Interface ILessGreater
    End Interface

    Public Interface IExtremeParameter
    End Interface

    Public Interface IMovingAverage
    End Interface

    Public Interface IRelativeTimeSpan
    End Interface

    Public Interface IRelativeTimePoint
        Property Days As Integer
    End Interface

    Public Interface IAbsoluteTimePoint
    End Interface

    Public Interface IPercentageAvailability
    End Interface

End Namespace

Namespace YahooManaged.Finance.Screener.API

    Public Class StockScreenerData
        Private ReadOnly mQuotes As QuotesData
        Private ReadOnly mSecurity As Dictionary(Of String, String)
        Friend Sub New(security As Dictionary(Of String, String), quotes As List(Of HistQuotesData))
            mSecurity = security
            mQuotes = New QuotesData(security, quotes)
        End Sub
        ''' <summary>The value of a property, or Nothing where the data has none.</summary>
        Public ReadOnly Property Values(prp As QuoteProperty) As Object
            Get
                Dim v = mQuotes.Values(prp)
                Return If(v.Equals(""), Nothing, v)
            End Get
        End Property
        Public ReadOnly Property AdditionalValues(prp As StockScreenerProperty) As Double?
            Get
                Dim text = mSecurity(prp.ToString)
                Return If(text = "", New Double?, SampleData.Num(text))
            End Get
        End Property
    End Class

    Public Class StockScreenerResponse
        Inherits Response(Of StockScreenerData())
    End Class

    Public Class StockScreenerDownloadCompletedEventArgs
        Inherits DownloadCompletedEventArgs(Of StockScreenerResponse)
        Public Property Criterias As StockCriteriaDefinition()
    End Class

    Public Class StockScreenerDownload
        Inherits Download
        Public Event AsyncDownloadCompleted(sender As Download, e As StockScreenerDownloadCompletedEventArgs)

        Public Sub DownloadAsync(criterias As IEnumerable(Of StockCriteriaDefinition), userArgs As Object)
            Dim crit = criterias.ToArray
            RunAsync(Of StockScreenerData(), StockScreenerResponse)(
                Function(post)
                    Dim quotes = SampleData.DailyQuotes()
                    Return (From s In SampleData.Securities() Where crit.All(Function(c) c.Matches(s)) Select New StockScreenerData(s, quotes(s("ID")).ToList)).ToArray
                End Function,
                Sub(r) RaiseEvent AsyncDownloadCompleted(Me, New StockScreenerDownloadCompletedEventArgs With {.Response = r, .Criterias = crit, .UserArgs = userArgs}))
        End Sub
    End Class

End Namespace
