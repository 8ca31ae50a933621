' Stand-in for the web services behind the download library: reads the sample data files in
' the data folder beside the assembly.
Imports System.Globalization
Imports System.IO

Friend Module SampleData

    Friend ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture

    Friend ReadOnly Property Folder As String
        Get
            Return Path.Combine(Path.GetDirectoryName(GetType(SampleData).Assembly.Location), "data")
        End Get
    End Property

    ''' <summary>The rows of a ';' separated file, each a dictionary from column name to text.</summary>
    Friend Function ReadTable(fileName As String) As List(Of Dictionary(Of String, String))
        Dim lines() As String = File.ReadAllLines(Path.Combine(Folder, fileName))
        Dim header() As String = lines(0).Split(";"c)
        Dim rows As New List(Of Dictionary(Of String, String))
        For Each line In lines.Skip(1).Where(Function(l) l.Trim <> "")
            Dim cells() As String = line.Split(";"c)
            Dim row As New Dictionary(Of String, String)
            For i As Integer = 0 To header.Length - 1
                row(header(i)) = If(i < cells.Length, cells(i), "")
            Next
            rows.Add(row)
        Next
        Return rows
    End Function

    Friend Function Num(text As String) As Double
        Return Double.Parse(text, Invariant)
    End Function

    Friend Function Day(text As String) As Date
        Return Date.Parse(text, Invariant)
    End Function

    Friend Function Securities() As List(Of Dictionary(Of String, String))
        Return ReadTable("securities.csv")
    End Function

    ''' <summary>The daily quotes of every ID, each newest first, read in one pass.</summary>
    Friend Function DailyQuotes() As ILookup(Of String, YahooManaged.Finance.HistQuotesData)
        Return (From r In ReadTable("quotes.csv")
                Select ID = r("ID"), Quote = New YahooManaged.Finance.HistQuotesData With {.TradingDate = Day(r("Date")), .Open = Num(r("Open")), .High = Num(r("High")),
                                                        .Low = Num(r("Low")), .Close = Num(r("Close")), .Volume = CLng(r("Volume"))}).
                OrderByDescending(Function(x) x.Quote.TradingDate).ToLookup(Function(x) x.ID, Function(x) x.Quote)
    End Function

    ''' <summary>The daily quotes of one ID, newest first.</summary>
    Friend Function DailyQuotes(id As String) As List(Of YahooManaged.Finance.HistQuotesData)
        Return DailyQuotes()(id).ToList
    End Function

End Module
