' Queries the Nominatim search service for a text pattern and publishes the matches as OSMItem
' objects. Search fills the shared WebClient's query string and starts an asynchronous download,
' so it returns before any result exists. OnDownloadStringCompleted later parses the XML reply,
' sorts and numbers the places, stores them in ResultSet and raises PropertyChanged for that
' property. AddBoundingBox and GetDoubleValue turn the reply's text fields into numbers, and
' Dispose releases the WebClient.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Linq
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

Namespace OSM
Public Class OSMSearch
  Implements IDisposable, INotifyPropertyChanged

  Private Const SearchPath As String = "http://nominatim.openstreetmap.org/search"
  Private disposedValue As Boolean
  ''' <summary>
  ''' One client is reused for every search, and its query string and handler are reset on each
  ''' call.
  ''' </summary>
  Private mWebClient As New WebClient

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Public Property ResultSet As IEnumerable(Of OSMItem)

  Public Sub Search(ByVal SearchPattern As String)
    ' Spans longitudes -180 to 180 and latitudes 85 and -85, passed on as the viewbox parameter.
    Dim BoundingBox As New OSMRect With {.Left = -180, .Bottom = 85, .Right = 180, .Top = -85}
    Search(SearchPattern, BoundingBox)
  End Sub

  Public Sub Search(ByVal SearchPattern As String, ByVal BoundingBox As OSMRect)

    With mWebClient
      ' Cleared first so parameters from a previous search do not carry over into this request.
      .QueryString.Clear()
      .QueryString.Add("q", Uri.EscapeDataString(SearchPattern))
      .QueryString.Add("addressdetails", "1")
      .QueryString.Add("polygon", "0")
      .QueryString.Add("viewbox", Uri.EscapeDataString(BoundingBox.ToString))
      .QueryString.Add("format", "xml")

      .Encoding = Encoding.UTF8
      .Proxy = WebRequest.GetSystemWebProxy
      .Proxy.Credentials = CredentialCache.DefaultCredentials
      .CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)

      ' Removing before adding keeps exactly one subscription; otherwise each call would add
      ' another and the handler would run once per earlier search.
      RemoveHandler .DownloadStringCompleted, AddressOf OnDownloadStringCompleted
      AddHandler .DownloadStringCompleted, AddressOf OnDownloadStringCompleted

      Try
        ' Returns at once; the reply is handled in OnDownloadStringCompleted.
        .DownloadStringAsync(New Uri(SearchPath))
      Catch ex As WebException
        Throw ex
      End Try
    End With
  End Sub

  Private Sub OnDownloadStringCompleted(ByVal sender As Object, ByVal e As DownloadStringCompletedEventArgs)
    Try
      ' Transport errors and timeouts are rethrown into the catch below, which swallows them, so
      ' ResultSet keeps its previous value and no event is raised.
      If e.Error IsNot Nothing Then
        ' Internal Exception
        Throw New Exception(e.Error.Message)
      End If

      If e.Result IsNot Nothing Then
        Dim xDoc As XDocument = XDocument.Parse(e.Result)

        ' Places are sorted by ascending place_rank before mapping; a malformed number here throws
        ' and the catch discards the whole reply.
        Dim items As List(Of OSMItem) = xDoc.<searchresults>.<place>.OrderBy(Function(x) CInt(x.@place_rank)).Select(Function(x) New OSMItem With {.OSMID = CLng(x.@osm_id), .OSMRank = CInt(x.@place_rank),
                                                                                                                                           .BoundingBox = AddBoundingBox(x.@boundingbox), .Latitude = GetDoubleValue(x.@lat), .Longitude = GetDoubleValue(x.@lon),
                                                                                                                                           .DisplayName = x.@display_name, .Icon = x.@icon, .Type = x.@type, .ClassType = x.@<class>,
                                                                                                                                           .City = x.<city>.Value, .Road = x.<road>.Value, .HouseNumber = x.<house_number>.Value,
                                                                                                                                           .Attraction = x.<attraction>.Value, .PostCode = x.<postcode>.Value, .State = x.<state>.Value, .Village = x.<village>.Value, .CountryCode = x.<country_code>.Value?.ToUpper, .Monument = x.<monument>.Value}).ToList

        ' Indices follow the sorted order from 1: places ranked 30, 16, 26 come out as 16, 26, 30
        ' with indices 1, 2, 3.
        Dim i As Integer = 1
        For Each item As OSMItem In items
          item.Index = i
          i += 1
        Next

        ResultSet = items.AsEnumerable
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ResultSet"))
      End If
    Catch ex As Exception
      ' Empty, Timeout
    End Try
  End Sub

  ''' <summary>
  ''' Fields are read in the service's order bottom, top, left, right. A missing attribute yields a default
  ''' OSMRect.
  ''' </summary>
  Private Function AddBoundingBox(ByVal value As String) As OSMRect
    Dim rect As New OSMRect
    If value IsNot Nothing Then
      With rect
        ' The service writes the box as south, north, west, east.
        .Bottom = GetDoubleValue(value.Split(New Char() {","c})(0))
        .Top = GetDoubleValue(value.Split(New Char() {","c})(1))
        .Left = GetDoubleValue(value.Split(New Char() {","c})(2))
        .Right = GetDoubleValue(value.Split(New Char() {","c})(3))
      End With
    End If
    Return rect
  End Function

  Private Function GetDoubleValue(ByVal value As String) As Double
    If value IsNot Nothing Then
      ' en-US rules read the service's dot decimals the same on any machine, so "48.13" stays
      ' 48.13 even under a comma-decimal culture.
      Dim usCI As New CultureInfo("en-US")
      Return Double.Parse(value, usCI.NumberFormat)
    End If
    ' A missing value becomes 0, while malformed text throws FormatException to the caller.
    Return 0
  End Function

  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        Me.mWebClient.Dispose()
      End If
    End If
    ' Set in every case, so later Dispose calls do nothing.
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

End Class
End Namespace
