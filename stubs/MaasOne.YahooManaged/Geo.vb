' Stand-in for the download library's place services (MaasOne.YahooManaged.Geo): the place tree
' and the free-form search answer from the sample place data.
Imports System.Globalization
Imports MaasOne.Base

Namespace YahooManaged.Geo

    Public Class Coordinates
        Public Property Latitude As Double
        Public Property Longitude As Double
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "{0:0.0000}° {1}, {2:0.0000}° {3}", Math.Abs(Latitude), If(Latitude < 0, "S", "N"), Math.Abs(Longitude), If(Longitude < 0, "W", "E"))
        End Function
    End Class

    Public Interface IPlace
        ReadOnly Property WOEID As Long
        ReadOnly Property Name As String
        ReadOnly Property Address As String
        ReadOnly Property Position As Coordinates
        ''' <summary>In metres.</summary>
        ReadOnly Property Radius As Double
    End Interface

End Namespace

Namespace YahooManaged.Geo.GeoPlanet

    Public Class GeoPlaceData
        Implements IPlace
        Public Property WOEID As Long Implements IPlace.WOEID
        Public Property Name As String Implements IPlace.Name
        Public Property Address As String Implements IPlace.Address
        Public Property Position As Coordinates Implements IPlace.Position
        Public Property Radius As Double Implements IPlace.Radius
        Friend Property Parent As Long

        Friend Shared Function All() As List(Of GeoPlaceData)
            Return (From r In SampleData.ReadTable("places.csv")
                    Select New GeoPlaceData With {.WOEID = CLng(r("WOEID")), .Parent = CLng(r("Parent")), .Name = r("Name"), .Address = r("Address").Replace("|", ControlChars.NewLine),
                                                  .Position = New Coordinates With {.Latitude = SampleData.Num(r("Latitude")), .Longitude = SampleData.Num(r("Longitude"))},
                                                  .Radius = SampleData.Num(r("Radius"))}).ToList
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

End Namespace

Namespace YahooManaged.Geo.GeoPlanet.API

    ''' <summary>The stand-in needs no application ID and checks none.</summary>
    Public Class PlacesDownloadSettings
        Public Property ApplicationID As String = ""
        Public Property Count As Integer = 10
    End Class

    Public Class PlacesDownloadCompletedEventArgs
        Inherits DownloadCompletedEventArgs(Of Response(Of GeoPlaceData()))
    End Class

    Public Class PlacesDownload
        Inherits Download
        Public Event AsyncDownloadCompleted(sender As Download, e As PlacesDownloadCompletedEventArgs)
        Public Property Options As New PlacesDownloadSettings

        Public Sub DownloadContinentsAsync(userArgs As Object)
            DownloadChildrenAsync(0, userArgs)
        End Sub

        ''' <summary>At most Count places whose parent is the given place.</summary>
        Public Sub DownloadChildrenAsync(woeid As Long, userArgs As Object)
            Dim count = Options.Count
            RunAsync(Of GeoPlaceData(), Response(Of GeoPlaceData()))(
                Function(post) GeoPlaceData.All().Where(Function(p) p.Parent = woeid).Take(count).ToArray,
                Sub(r) RaiseEvent AsyncDownloadCompleted(Me, New PlacesDownloadCompletedEventArgs With {.Response = r, .UserArgs = userArgs}))
        End Sub
    End Class

End Namespace

Namespace YahooManaged.Geo.PlaceFinder.API

    Public Class FreeFormQuery
        Public Property Location As String = ""
    End Class

    Public Class PlaceFinderDownloadCompletedEventArgs
        Inherits DownloadCompletedEventArgs(Of Response(Of GeoPlanet.GeoPlaceData()))
    End Class

    Public Class PlaceFinderDownload
        Inherits Download
        Public Event AsyncDownloadCompleted(sender As Download, e As PlaceFinderDownloadCompletedEventArgs)

        ''' <summary>The places whose name or address contains the text, ignoring case.</summary>
        Public Sub DownloadAsync(query As FreeFormQuery, userArgs As Object)
            Dim text = query.Location.Trim
            ' The places are picked by a plain case-insensitive search for the text in name and
            ' address, whereas the PlaceFinder web service geocodes the text into places.
            RunAsync(Of GeoPlanet.GeoPlaceData(), Response(Of GeoPlanet.GeoPlaceData()))(
                Function(post) GeoPlanet.GeoPlaceData.All().Where(Function(p) text <> "" AndAlso (p.Name & " " & p.Address).IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0).ToArray,
                Sub(r) RaiseEvent AsyncDownloadCompleted(Me, New PlaceFinderDownloadCompletedEventArgs With {.Response = r, .UserArgs = userArgs}))
        End Sub
    End Class

End Namespace
