' Stand-in for the download library's weather feed (MaasOne.YahooManaged.Weather): one feed per
' WOEID from the sample weather data; no condition art exists, so every condition has the one
' blank image of the data folder.
Imports System.Globalization
Imports MaasOne.Base

Namespace YahooManaged.Weather

    Public Class Astronomy
        Public Property Sunrise As Date
        Public Property Sunset As Date
    End Class

    Public Class WeatherCondition
        Public Property Description As String
        Public Property Temperature As Double
        Public Property TemperatureUnit As String
        Public Property ForecastDate As Date
        Public Property ImageDayUri As Uri
        Public Overrides Function ToString() As String
            Return String.Format("{0}, {1}°{2}", Description, Temperature, TemperatureUnit)
        End Function
    End Class

    Public Class WeatherFeedItem
        Public Property ActualCondition As WeatherCondition
    End Class

    Public Class WeatherFeed
        Public Property Title As String
        Public Property Astronomy As Astronomy
        Public Property Items As New List(Of WeatherFeedItem)
    End Class

End Namespace

Namespace YahooManaged.Weather.API

    Public Class WeatherFeedDownloadCompletedEventArgs
        Inherits DownloadCompletedEventArgs(Of Response(Of WeatherFeed()))
    End Class

    Public Class WeatherFeedDownload
        Inherits Download
        Public Event AsyncDownloadCompleted(sender As Download, e As WeatherFeedDownloadCompletedEventArgs)

        ''' <summary>One feed per WOEID, its temperature in Celsius or else Fahrenheit; a WOEID the data lacks gives a feed titled as an error.</summary>
        Public Sub DownloadAsync(woeids As IEnumerable(Of Long), inCelsius As Boolean, userArgs As Object)
            Dim ids = woeids.ToList
            RunAsync(Of WeatherFeed(), Response(Of WeatherFeed()))(
                Function(post)
                    ' Reads the feeds from the local weather.csv and place data, where the library
                    ' downloads them from the Yahoo weather service.
                    Dim rows = SampleData.ReadTable("weather.csv")
                    Dim places = Geo.GeoPlanet.GeoPlaceData.All()
                    Return ids.Select(Function(id) ReadFeed(rows.FirstOrDefault(Function(r) CLng(r("WOEID")) = id), places.FirstOrDefault(Function(p) p.WOEID = id), inCelsius)).ToArray
                End Function,
                Sub(r) RaiseEvent AsyncDownloadCompleted(Me, New WeatherFeedDownloadCompletedEventArgs With {.Response = r, .UserArgs = userArgs}))
        End Sub

        Private Shared Function ReadFeed(row As Dictionary(Of String, String), place As Geo.GeoPlanet.GeoPlaceData, inCelsius As Boolean) As WeatherFeed
            If row Is Nothing Then Return New WeatherFeed With {.Title = "Error: no weather for this place"}
            Dim celsius = SampleData.Num(row("TemperatureC"))
            Dim feed As New WeatherFeed With {
                .Title = "Weather for " & If(place IsNot Nothing, place.Name, row("WOEID")),
                .Astronomy = New Astronomy With {.Sunrise = SampleData.Day(row("Sunrise")), .Sunset = SampleData.Day(row("Sunset"))}}
            feed.Items.Add(New WeatherFeedItem With {.ActualCondition = New WeatherCondition With {
                .Description = row("Condition"), .Temperature = If(inCelsius, celsius, celsius * 9 / 5 + 32), .TemperatureUnit = If(inCelsius, "C", "F"),
                .ForecastDate = SampleData.Day(row("Date")), .ImageDayUri = New Uri(IO.Path.Combine(SampleData.Folder, "condition.png"))}})
            Return feed
        End Function
    End Class

End Namespace
