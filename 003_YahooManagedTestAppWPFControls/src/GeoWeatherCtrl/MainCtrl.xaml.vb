' Lets the user pick a place and shows it as one marker on an OSM map or as a weather feed,
' depending on which tab is active. Places come from two sources: a GeoPlanet hierarchy loaded
' lazily into the tree view, and PlaceFinder free-text results shown in the list. Selection in the
' tree and the list is kept mutually exclusive, and AddNewMarker and UpdateWeather read whichever
' one holds the current place. Tree children are fetched through one shared PlacesDownload, with
' the expanding item passed as user args so the completion handler knows where to add them.
' osmMap.Tag remembers the place last drawn.
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Imports MaasOne
Imports MaasOne.YahooManaged

Namespace GeoWeatherCtrl

  Partial Public Class MainCtrl

#Region "Geo"

    ''' <summary>
    ''' The continent download passes Nothing as user args, so mGeoPlanet_Completed adds its results
    ''' at the root of trvWorld.
    ''' </summary>
    Public Sub New()

      InitializeComponent()

      'disable layer switcher
      Me.osmMap.ShowLayerSwitcher = False

      'set application id
      Me.mGeoPlanetDownload.Options.ApplicationID = Parameters.ApplicationID
      'set count property (max values = 99)
      Me.mGeoPlanetDownload.Options.Count = 99
      'start download
      Me.mGeoPlanetDownload.DownloadContinentsAsync(Nothing)

      'fill culture combobox
      Me.cmbCulture.ItemsSource = Culture.DefaultCultures.Items

    End Sub

#End Region

#Region "Map"

    ''' <summary>
    ''' Loaded can fire more than once for a control, so mIsAlreadyLoaded keeps the default map and
    ''' starting view from being reset on later loads.
    ''' </summary>
    Private Sub UserControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
      'init map
      If Not mIsAlreadyLoaded Then
        mIsAlreadyLoaded = True 'flag init map
        osmMap.DefaultMap = WpfOSMMap.OSMMapTypeEnum.GoogleMaps
        ' The other CenterMap calls pass longitude, latitude and zoom, so this starts at longitude
        ' 13, latitude 52 and zoom level 4.
        osmMap.CenterMap(13, 52, 4)
      End If
    End Sub

#End Region

#Region "Treeview"

    ''' <summary>
    ''' A single FirstTreeItem child means the children are not loaded yet. Later expansions add a
    ''' marker instead. Expanded bubbles up to the ancestors' handlers, which leave it to the item
    ''' that expanded.
    ''' </summary>
    Private Sub TVI_Expanded(sender As Object, e As System.Windows.RoutedEventArgs)
      Dim tvi As TreeViewItem = DirectCast(sender, TreeViewItem)
      If e.OriginalSource Is tvi AndAlso tvi.DataContext IsNot Nothing AndAlso TypeOf tvi.DataContext Is Geo.IPlace Then
        'child download?
        If tvi.Items.Count = 1 AndAlso TypeOf tvi.Items(0) Is FinanceCtrl.FirstTreeItem Then
          ' The placeholder is removed before downloading so only real children remain;
          ' mGeoPlanet_Completed puts it back if the download is cancelled.
          tvi.Items.Clear()
          DownloadChildren(tvi)
        Else
          ' The children are already loaded, so expanding only shows this place on the map.
          AddNewMarker(DirectCast(tvi.DataContext, Geo.IPlace))
        End If
      End If
    End Sub

    Private Sub DownloadChildren(ByVal item As TreeViewItem)
      If item IsNot Nothing AndAlso item.DataContext IsNot Nothing AndAlso TypeOf item.DataContext Is Geo.IPlace Then

        Dim lPlace As Geo.IPlace = DirectCast(item.DataContext, Geo.IPlace)

        'cancel all running downloads
        Me.mGeoPlanetDownload.CancelAsyncAll()
        ' The item goes along as user args and becomes the parent of the downloaded places.
        ' Cancelling every running download stops any expansion still pending, and that cancelled
        ' download's completion restores its placeholder.
        Me.mGeoPlanetDownload.DownloadChildrenAsync(lPlace.WOEID, item)
      End If
    End Sub

    Private Sub mGeoPlanet_Completed(ByVal sender As Base.Download, ByVal e As Geo.GeoPlanet.API.PlacesDownloadCompletedEventArgs) Handles mGeoPlanetDownload.AsyncDownloadCompleted
      Dim tvi As TreeViewItem = Nothing
      ' Tvi stays Nothing for the continent download started in the constructor.
      If e.UserArgs IsNot Nothing AndAlso TypeOf e.UserArgs Is TreeViewItem Then
        tvi = DirectCast(e.UserArgs, TreeViewItem)
      End If

      ' A later expansion cancelled this item's download: the placeholder comes back and the item
      ' closes, so expanding it again downloads its children.
      If e.Response.Connection.State = Base.ConnectionState.Canceled AndAlso tvi IsNot Nothing Then
        tvi.Items.Add(New FinanceCtrl.FirstTreeItem)
        tvi.IsExpanded = False
        Exit Sub
      End If

      ' The results are copied into a list so they can be sorted before the items are built.
      Dim lRes As New System.Collections.Generic.List(Of Geo.GeoPlanet.GeoPlaceData)(e.Response.Result) 'geoplaces
      lRes.Sort(New IPlaceComparer) 'sort geo items

      For Each lGeoPlace As Geo.GeoPlanet.GeoPlaceData In lRes

        Dim lItem As New TreeViewItem
        ' Each new item gets the handler, so it can download its own children on first expansion.
        AddHandler lItem.Expanded, AddressOf TVI_Expanded
        lItem.DataContext = lGeoPlace
        lItem.Header = lGeoPlace.Name

        ' The placeholder gives the item an expander and marks its children as not loaded yet.
        lItem.Items.Add(New FinanceCtrl.FirstTreeItem)

        If tvi IsNot Nothing Then
          tvi.Items.Add(lItem)
        Else
          Me.trvWorld.Items.Add(lItem)
        End If

      Next

    End Sub

    ''' <summary>
    ''' Clearing the list selection raises lstPlaces_SelectionChanged, but that handler returns
    ''' early because SelectedItem is then Nothing, so the two handlers do not loop.
    ''' </summary>
    Private Sub trvWorld_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles trvWorld.SelectedItemChanged
      If Me.trvWorld.SelectedItem IsNot Nothing Then
        'edit mutually exclusive
        If Me.lstPlaces.SelectedItem IsNot Nothing Then Me.lstPlaces.SelectedItem = Nothing
        'add new marker
        AddNewMarker(DirectCast(DirectCast(Me.trvWorld.SelectedItem, TreeViewItem).DataContext, Geo.IPlace))
        'update weather
        UpdateWeather()
        'focus treeview
        Me.trvWorld.Focus()
      End If
    End Sub

    ''' <summary>
    ''' Puts addresses that begin with a nonzero integer first, in numeric order, and sorts the rest
    ''' by plain string comparison. Example: "2 Baker", then "10 Downing", then "Berlin". A leading
    ''' "0" or a token that won't parse yields 0 and counts as non-numeric.
    ''' </summary>
    Private Class IPlaceComparer
      Implements System.Collections.Generic.IComparer(Of Geo.IPlace)
      Private mComparer As New Comparer(CultureInfo.CurrentUICulture)
      Public Function Compare(ByVal x As Geo.IPlace, ByVal y As Geo.IPlace) As Integer Implements System.Collections.Generic.IComparer(Of Geo.IPlace).Compare
        'compare numeric address
        Dim lXAddress As String = x.Address
        Dim lYAddress As String = y.Address
        Dim lXNumeric As Integer, lYNumeric As Integer
        Integer.TryParse(lXAddress.Split(New Char() {" "c})(0), lXNumeric)
        Integer.TryParse(lYAddress.Split(New Char() {" "c})(0), lYNumeric)
        If lXNumeric <> 0 And lYNumeric = 0 Then
          Return -1
        ElseIf lXNumeric = 0 And lYNumeric <> 0 Then
          Return 1
        ElseIf lXNumeric <> 0 And lYNumeric <> 0 Then
          Return lXNumeric.CompareTo(lYNumeric)
        Else
          Return String.Compare(lXAddress, lYAddress)
        End If
      End Function
    End Class

#End Region

#Region "ListView"

    ''' <summary>
    ''' Deselecting the tree item raises trvWorld_SelectedItemChanged with SelectedItem Nothing,
    ''' which does nothing, so the handlers do not loop.
    ''' </summary>
    Private Sub lstPlaces_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstPlaces.SelectionChanged
      If Me.lstPlaces.SelectedItem IsNot Nothing Then
        'edit mutually exclusive
        If Me.trvWorld.SelectedItem IsNot Nothing Then DirectCast(Me.trvWorld.SelectedItem, TreeViewItem).IsSelected = False
        'add new marker
        AddNewMarker(DirectCast(Me.lstPlaces.SelectedItem, Geo.IPlace))
        'update weather
        UpdateWeather()
        'focus listview
        Me.lstPlaces.Focus()
      End If
    End Sub

#End Region

#Region "Tabcontrol"

    ''' <summary>
    ''' Each call checks which tab is active, so a tab switch refreshes only the view that became
    ''' visible.
    ''' </summary>
    Private Sub tbcMain_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles tbcMain.SelectionChanged
      'update weather
      UpdateWeather()
      'add new marker
      AddNewMarker()
    End Sub

#End Region

#Region "Freeform"

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSearch.Click
      'start download
      DownloadFreeForm()
    End Sub

    Private Sub txtSearch_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtSearch.PreviewKeyDown
      'start download when pressing enter key
      If e.Key = System.Windows.Input.Key.Return Then
        DownloadFreeForm()
      End If
    End Sub

    ''' <summary>
    ''' Each search uses a new download object, so several searches can run at once, and whichever
    ''' completes last fills the list.
    ''' </summary>
    Public Sub DownloadFreeForm()

      Dim lFreeFormDownload As New Geo.PlaceFinder.API.PlaceFinderDownload
      AddHandler lFreeFormDownload.AsyncDownloadCompleted, AddressOf Download_Completed

      With lFreeFormDownload

        'create a new query
        Dim lQ As New Geo.PlaceFinder.API.FreeFormQuery
        'free from text is set here
        lQ.Location = Me.txtSearch.Text

        'start download
        .DownloadAsync(lQ, Nothing)

      End With

    End Sub

    'download complete
    Private Sub Download_Completed(ByVal sender As Base.Download, ByVal e As Geo.PlaceFinder.API.PlaceFinderDownloadCompletedEventArgs)
      ' The handler is detached so the finished download object is no longer referenced through
      ' this control.
      RemoveHandler DirectCast(sender, Geo.PlaceFinder.API.PlaceFinderDownload).AsyncDownloadCompleted, AddressOf Download_Completed
      ' Only a successful, non-empty result replaces the list; otherwise the previous results
      ' stay.
      If e.Response.Connection.State = Base.ConnectionState.Success And e.Response.Result.Length > 0 Then
        Me.lstPlaces.ItemsSource = e.Response.Result
        ' Selecting the first result raises lstPlaces_SelectionChanged, which draws its marker and
        ' updates the weather.
        If Me.lstPlaces.Items.Count > 0 Then Me.lstPlaces.SelectedIndex = 0
      End If
      Me.txtSearch.Focus()
    End Sub

#End Region

#Region "Marker"

    ''' <summary>
    ''' An explicit place takes precedence. Without one, the list selection wins over the tree
    ''' selection, and a weather download is also started for a place with a positive WOEID.
    ''' </summary>
    Private Sub AddNewMarker(Optional ByVal place As Geo.IPlace = Nothing)
      Dim lIPlace As Geo.IPlace = Nothing
      Dim lIPlaceCtrl As Control = Nothing

      If place IsNot Nothing Then
        lIPlace = place
      Else
        If lstPlaces.SelectedItem IsNot Nothing AndAlso TypeOf Me.lstPlaces.SelectedItem Is Geo.IPlace Then
          lIPlace = DirectCast(lstPlaces.SelectedItem, Geo.IPlace)
          lIPlaceCtrl = lstPlaces

          'Weather
          If lIPlace.WOEID > 0 Then Me.mWeatherDownloader.DownloadAsync(New Long() {lIPlace.WOEID}, True, Nothing)
        ElseIf trvWorld.SelectedItem IsNot Nothing AndAlso DirectCast(trvWorld.SelectedItem, TreeViewItem).DataContext IsNot Nothing AndAlso TypeOf DirectCast(trvWorld.SelectedItem, TreeViewItem).DataContext Is Geo.IPlace Then
          lIPlace = DirectCast(DirectCast(trvWorld.SelectedItem, TreeViewItem).DataContext, Geo.IPlace)
          lIPlaceCtrl = trvWorld

          'Weather
          If lIPlace.WOEID > 0 Then Me.mWeatherDownloader.DownloadAsync(New Long() {lIPlace.WOEID}, True, Nothing)
        End If
      End If

      ' The place is drawn only when the map tab is active and it differs from the one stored in
      ' osmMap.Tag, so repeated calls for the same place do nothing.
      If lIPlace IsNot Nothing AndAlso tbcMain.SelectedItem Is tbiMap AndAlso osmMap.Tag IsNot lIPlace Then

        osmMap.Tag = lIPlace

        With lIPlace

          'clear map
          Me.osmMap.Layers.Clear()

          'create layer and marker
          Dim lLayer As New WpfOSMMap.Layer
          Dim lMarker As New WpfOSMMap.Marker

          'set marker values
          lMarker.PopupHeader = .Position.ToString()
          ' The popup description takes HTML line breaks, so the address's newlines are converted.
          lMarker.PopupDescription = .Address.Replace(ControlChars.NewLine, "<br/>")
          lMarker.Latitude = .Position.Latitude
          lMarker.Longitude = .Position.Longitude

          'add marker to layer
          lLayer.Markers.Add(lMarker)

          'add layer to map
          osmMap.Layers.Add(lLayer)

          'center and zoom map
          Dim lZoomFound As Boolean = False
          ' Scans from the closest zoom (17) outward and takes the first level whose value times
          ' 7000 reaches the radius. Example: radius 50000 gives 875, 1750, 3500, 7000, 14000,
          ' 28000, then 56000 at zoom 11, which is chosen.
          For i As Integer = mZoomLevels.Length - 1 To 0 Step -1
            If mZoomLevels(i).Value * 7000 >= .Radius Then
              osmMap.CenterMap(.Position.Longitude, .Position.Latitude, mZoomLevels(i).Key)
              lZoomFound = True
              Exit For
            End If
          Next
          ' A radius above 7,000,000 matches no level, so the widest zoom, 4, is used.
          If Not lZoomFound Then
            osmMap.CenterMap(.Position.Longitude, .Position.Latitude, mZoomLevels(0).Key)
          End If

        End With

      End If

      'focus place ctrl
      If lIPlaceCtrl IsNot Nothing Then lIPlaceCtrl.Focus()
    End Sub

    Private Sub txtSearch_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtSearch.GotFocus
      'select whole text
      Me.txtSearch.SelectAll()
    End Sub

#End Region

#Region "Map"

    ''' <summary>
    ''' Pairs of map zoom level and scale value, ordered from zoom 4 to 17 with falling values. The
    ''' backward scan in AddNewMarker depends on this order.
    ''' </summary>
    Private mZoomLevels() As KeyValuePair(Of Integer, Double) = {New KeyValuePair(Of Integer, Double)(4, 1000), _
                                                                 New KeyValuePair(Of Integer, Double)(5, 500), _
                                                                 New KeyValuePair(Of Integer, Double)(6, 200), _
                                                                 New KeyValuePair(Of Integer, Double)(7, 100), _
                                                                 New KeyValuePair(Of Integer, Double)(8, 70), _
                                                                 New KeyValuePair(Of Integer, Double)(9, 30), _
                                                                 New KeyValuePair(Of Integer, Double)(10, 16), _
                                                                 New KeyValuePair(Of Integer, Double)(11, 8), _
                                                                 New KeyValuePair(Of Integer, Double)(12, 4), _
                                                                 New KeyValuePair(Of Integer, Double)(13, 2), _
                                                                 New KeyValuePair(Of Integer, Double)(14, 1), _
                                                                 New KeyValuePair(Of Integer, Double)(15, 0.5), _
                                                                 New KeyValuePair(Of Integer, Double)(16, 0.25), _
                                                                 New KeyValuePair(Of Integer, Double)(17, 0.125)}

#End Region

#Region "Weather"

    ''' <summary>
    ''' Only fetches while the weather tab is shown, and like AddNewMarker it prefers the list
    ''' selection over the tree selection.
    ''' </summary>
    Public Sub UpdateWeather()
      If tbcMain.SelectedItem Is tbiWeather Then
        If Me.lstPlaces.SelectedItem IsNot Nothing AndAlso TypeOf Me.lstPlaces.SelectedItem Is Geo.IPlace Then
          Dim lPlace As Geo.IPlace = DirectCast(Me.lstPlaces.SelectedItem, Geo.IPlace)
          If lPlace.WOEID > 0 Then Me.mWeatherDownloader.DownloadAsync(New Long() {lPlace.WOEID}, False, Nothing)
        ElseIf Me.trvWorld.SelectedItem IsNot Nothing AndAlso DirectCast(Me.trvWorld.SelectedItem, TreeViewItem).DataContext IsNot Nothing AndAlso TypeOf DirectCast(Me.trvWorld.SelectedItem, TreeViewItem).DataContext Is Geo.IPlace Then
          Dim lPlace As Geo.IPlace = DirectCast(DirectCast(Me.trvWorld.SelectedItem, TreeViewItem).DataContext, Geo.IPlace)
          If lPlace.WOEID > 0 Then Me.mWeatherDownloader.DownloadAsync(New Long() {lPlace.WOEID}, False, Nothing)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Downloads started here and in AddNewMarker both end up here. Only the first feed is shown,
    ''' and an empty result leaves the previous weather in place.
    ''' </summary>
    Private Sub mWeather_Completed(ByVal sender As Base.Download, ByVal e As Weather.API.WeatherFeedDownloadCompletedEventArgs) Handles mWeatherDownloader.AsyncDownloadCompleted
      If e.Response.Result.Length > 0 Then
        Me.WeatherCtrl1.DataContext = e.Response.Result(0)
      End If
    End Sub

#End Region

#Region "Members"

    ''' <summary>
    ''' One downloader serves continents and children, so CancelAsyncAll in DownloadChildren cancels
    ''' any of its pending downloads.
    ''' </summary>
    Private WithEvents mGeoPlanetDownload As New MaasOne.YahooManaged.Geo.GeoPlanet.API.PlacesDownload

    Private mIsAlreadyLoaded As Boolean = False

    Private WithEvents mWeatherDownloader As New Weather.API.WeatherFeedDownload

#End Region


  End Class

End Namespace
