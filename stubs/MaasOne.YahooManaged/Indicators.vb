' Stand-in for the download library's chart indicators (MaasOne.YahooManaged.Finance.Indicators):
' each computes its usual formula from the values it is given. Results are series by date, oldest first.
Namespace YahooManaged.Finance.Indicators

    Public Interface IIndicator
        ReadOnly Property Name As String
        Property Period As Integer
        ''' <summary>False where the values lie on the price scale and are drawn over the price.</summary>
        ReadOnly Property IsRealative As Boolean
    End Interface

    Public Interface ISingleValueIndicator
        Inherits IIndicator
        Function Calculate(values As Dictionary(Of Date, Double)) As Dictionary(Of Date, Double)()
    End Interface

    Public Interface IHistQuoteIndicator
        Inherits IIndicator
        Function Calculate(quotes As IEnumerable(Of HistQuotesData)) As Dictionary(Of Date, Double)()
    End Interface

    Public MustInherit Class SingleValueIndicator
        Implements ISingleValueIndicator

        Public MustOverride ReadOnly Property Name As String Implements IIndicator.Name
        Public Property Period As Integer = 20 Implements IIndicator.Period
        Public Overridable ReadOnly Property IsRealative As Boolean = True Implements IIndicator.IsRealative

        Public Function Calculate(values As Dictionary(Of Date, Double)) As Dictionary(Of Date, Double)() Implements ISingleValueIndicator.Calculate
            Dim ordered = values.OrderBy(Function(v) v.Key).ToList
            Return Calculate(ordered.Select(Function(v) v.Key).ToArray, ordered.Select(Function(v) v.Value).ToArray)
        End Function

        ''' <summary>The series for the values at the given dates, both oldest first.</summary>
        Protected MustOverride Function Calculate(dates() As Date, values() As Double) As Dictionary(Of Date, Double)()

        ''' <summary>The series of f(i) for every index from first on.</summary>
        Protected Shared Function Series(dates() As Date, first As Integer, f As Func(Of Integer, Double)) As Dictionary(Of Date, Double)
            Dim result As New Dictionary(Of Date, Double)
            For i As Integer = first To dates.Length - 1
                result.Add(dates(i), f(i))
            Next
            Return result
        End Function

        Protected Shared Function Average(values() As Double, last As Integer, count As Integer) As Double
            Return values.Skip(last - count + 1).Take(count).Average
        End Function

        Protected Shared Function Deviation(values() As Double, last As Integer, count As Integer) As Double
            Dim mean = Average(values, last, count)
            Return Math.Sqrt(values.Skip(last - count + 1).Take(count).Sum(Function(v) (v - mean) ^ 2) / count)
        End Function

        ''' <summary>Exponential moving average seeded with the simple average of the first period values.</summary>
        Protected Shared Function Exponential(values() As Double, period As Integer) As Double()
            Dim result(values.Length - 1) As Double
            If values.Length < period Then Return result
            Dim k = 2 / (period + 1)
            result(period - 1) = Average(values, period - 1, period)
            For i As Integer = period To values.Length - 1
                result(i) = values(i) * k + result(i - 1) * (1 - k)
            Next
            Return result
        End Function

        Public Overrides Function ToString() As String
            Return Name & " " & Period
        End Function
    End Class

    ''' <summary>Simple moving average.</summary>
    Public Class MA
        Inherits SingleValueIndicator
        Public Overrides ReadOnly Property Name As String = "MA"
        Public Overrides ReadOnly Property IsRealative As Boolean = False
        Protected Overrides Function Calculate(dates() As Date, values() As Double) As Dictionary(Of Date, Double)()
            Return {Series(dates, Period - 1, Function(i) Average(values, i, Period))}
        End Function
    End Class

    ''' <summary>Exponential moving average.</summary>
    Public Class EMA
        Inherits SingleValueIndicator
        Public Overrides ReadOnly Property Name As String = "EMA"
        Public Overrides ReadOnly Property IsRealative As Boolean = False
        Protected Overrides Function Calculate(dates() As Date, values() As Double) As Dictionary(Of Date, Double)()
            Dim ema = Exponential(values, Period)
            Return {Series(dates, Period - 1, Function(i) ema(i))}
        End Function
    End Class

    ''' <summary>Bollinger bands: upper and lower band Deviation standard deviations from the moving average, then the average.</summary>
    Public Class BB
        Inherits SingleValueIndicator
        Public Property Deviation As Double = 2
        Public Overrides ReadOnly Property Name As String = "BB"
        Public Overrides ReadOnly Property IsRealative As Boolean = False
        Protected Overrides Function Calculate(dates() As Date, values() As Double) As Dictionary(Of Date, Double)()
            Return {Series(dates, Period - 1, Function(i) Average(values, i, Period) + Deviation * SingleValueIndicator.Deviation(values, i, Period)),
                    Series(dates, Period - 1, Function(i) Average(values, i, Period) - Deviation * SingleValueIndicator.Deviation(values, i, Period)),
                    Series(dates, Period - 1, Function(i) Average(values, i, Period))}
        End Function
    End Class

    ''' <summary>Envelope: the moving average moved up and down by Deviation percent.</summary>
    Public Class Env
        Inherits SingleValueIndicator
        Public Property Deviation As Double = 2.5
        Public Overrides ReadOnly Property Name As String = "Env"
        Public Overrides ReadOnly Property IsRealative As Boolean = False
        Protected Overrides Function Calculate(dates() As Date, values() As Double) As Dictionary(Of Date, Double)()
            Return {Series(dates, Period - 1, Function(i) Average(values, i, Period) * (1 + Deviation / 100)),
                    Series(dates, Period - 1, Function(i) Average(values, i, Period) * (1 - Deviation / 100))}
        End Function
    End Class

    ''' <summary>Moving average convergence/divergence: the short EMA less the long (Period) EMA, and its Signal-day EMA.</summary>
    Public Class MACD
        Inherits SingleValueIndicator
        Public Property [Short] As Integer = 12
        Public Property Signal As Integer = 9
        Public Overrides ReadOnly Property Name As String = "MACD"
        Public Sub New()
            Period = 26
        End Sub
        Protected Overrides Function Calculate(dates() As Date, values() As Double) As Dictionary(Of Date, Double)()
            Dim shortEma = Exponential(values, [Short]), longEma = Exponential(values, Period)
            Dim first = Math.Max([Short], Period) - 1
            Dim macdLine = values.Select(Function(v, i) If(i >= first, shortEma(i) - longEma(i), 0)).ToArray
            Dim signalLine = Exponential(macdLine.Skip(first).ToArray, Signal)
            Return {Series(dates, first, Function(i) macdLine(i)),
                    Series(dates, first + Signal - 1, Function(i) signalLine(i - first))}
        End Function
    End Class

    ''' <summary>The value less the value Period days before.</summary>
    Public Class Momentum
        Inherits SingleValueIndicator
        Public Overrides ReadOnly Property Name As String = "Momentum"
        Public Sub New()
            Period = 10
        End Sub
        Protected Overrides Function Calculate(dates() As Date, values() As Double) As Dictionary(Of Date, Double)()
            Return {Series(dates, Period, Function(i) values(i) - values(i - Period))}
        End Function
    End Class

    ''' <summary>Rate of change in percent against the value Period days before.</summary>
    Public Class ROC
        Inherits SingleValueIndicator
        Public Overrides ReadOnly Property Name As String = "ROC"
        Public Sub New()
            Period = 10
        End Sub
        Protected Overrides Function Calculate(dates() As Date, values() As Double) As Dictionary(Of Date, Double)()
            Return {Series(dates, Period, Function(i) (values(i) / values(i - Period) - 1) * 100)}
        End Function
    End Class

    ''' <summary>Relative strength index with Wilder's smoothing.</summary>
    Public Class RSI
        Inherits SingleValueIndicator
        Public Overrides ReadOnly Property Name As String = "RSI"
        Public Sub New()
            Period = 14
        End Sub
        Protected Overrides Function Calculate(dates() As Date, values() As Double) As Dictionary(Of Date, Double)()
            Dim result As New Dictionary(Of Date, Double)
            Dim gain, loss As Double
            For i As Integer = 1 To values.Length - 1
                Dim change = values(i) - values(i - 1)
                If i <= Period Then
                    gain += Math.Max(change, 0) / Period
                    loss += Math.Max(-change, 0) / Period
                Else
                    gain = (gain * (Period - 1) + Math.Max(change, 0)) / Period
                    loss = (loss * (Period - 1) + Math.Max(-change, 0)) / Period
                End If
                If i >= Period Then result.Add(dates(i), If(loss = 0, 100, 100 - 100 / (1 + gain / loss)))
            Next
            Return {result}
        End Function
    End Class

    ''' <summary>Standard deviation of the last Period values.</summary>
    Public Class StD
        Inherits SingleValueIndicator
        Public Overrides ReadOnly Property Name As String = "StD"
        Protected Overrides Function Calculate(dates() As Date, values() As Double) As Dictionary(Of Date, Double)()
            Return {Series(dates, Period - 1, Function(i) Deviation(values, i, Period))}
        End Function
    End Class

    ''' <summary>Williams %R: where the close lies in the high-low range of the last Period days, from 0 to -100.</summary>
    Public Class WPR
        Implements IHistQuoteIndicator
        Public ReadOnly Property Name As String = "WPR" Implements IIndicator.Name
        Public Property Period As Integer = 14 Implements IIndicator.Period
        Public ReadOnly Property IsRealative As Boolean = True Implements IIndicator.IsRealative

        Public Function Calculate(quotes As IEnumerable(Of HistQuotesData)) As Dictionary(Of Date, Double)() Implements IHistQuoteIndicator.Calculate
            Dim q = quotes.OrderBy(Function(d) d.TradingDate).ToArray
            Dim result As New Dictionary(Of Date, Double)
            For i As Integer = Period - 1 To q.Length - 1
                Dim window = q.Skip(i - Period + 1).Take(Period)
                Dim high = window.Max(Function(d) d.High), low = window.Min(Function(d) d.Low)
                result.Add(q(i).TradingDate, If(high = low, 0, (high - q(i).Close) / (high - low) * -100))
            Next
            Return {result}
        End Function

        Public Overrides Function ToString() As String
            Return Name & " " & Period
        End Function
    End Class

End Namespace
