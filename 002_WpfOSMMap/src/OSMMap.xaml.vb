Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows

Partial Public Class OSMMap

    ''' <summary>
    ''' Raised once for each StatusTextChanged from wb; handlers then read StatusText for the
    ''' current value, since the event arguments carry none.
    ''' </summary>
    Public Event StatusChanged(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

#Region " Private Vars "

    ''' <summary>
    ''' WithEvents lets LayerList_CollectionChanged keep m_MarkerObservableCollection in step;
    ''' Layers hands out this same instance, so callers add and remove layers on it directly.
    ''' </summary>
    Private WithEvents LayerList As New ObservableCollection(Of Layer)

    ''' <summary>
    ''' Holds the PopupHeader of every marker, rebuilt from scratch in LayerList_CollectionChanged;
    ''' MarkerObservableCollection exposes this instance.
    ''' </summary>
    Private m_MarkerObservableCollection As New ObservableCollection(Of String)

#End Region

#Region " Depedency Properties "

    ''' <summary>
    ''' Latitude, Longitude and Zoom are read only by Refresh; CenterMap draws at its own arguments
    ''' and leaves these three values unchanged.
    ''' </summary>
    Public Shared ReadOnly latitudeProperty As DependencyProperty = DependencyProperty.Register("Latitude",
           GetType(Decimal),
           GetType(OSMMap),
           New FrameworkPropertyMetadata(50.81686D))

    Public Shared ReadOnly longitudeProperty As DependencyProperty = DependencyProperty.Register("Longitude",
           GetType(Decimal),
           GetType(OSMMap),
           New FrameworkPropertyMetadata(6.06194D))

    Public Shared ReadOnly zoomProperty As DependencyProperty = DependencyProperty.Register("Zoom",
           GetType(Integer),
           GetType(OSMMap),
           New FrameworkPropertyMetadata(5))

    Public Shared ReadOnly ShowPositionProperty As DependencyProperty = DependencyProperty.Register("ShowPosition",
       GetType(Boolean),
       GetType(OSMMap),
       New FrameworkPropertyMetadata(True))

    Public Shared ReadOnly ShowScaleLineProperty As DependencyProperty = DependencyProperty.Register("ShowScaleLine",
     GetType(Boolean),
     GetType(OSMMap),
     New FrameworkPropertyMetadata(True))

    Public Shared ReadOnly ShowOverviewMapProperty As DependencyProperty = DependencyProperty.Register("ShowOverviewMap",
 GetType(Boolean),
 GetType(OSMMap),
 New FrameworkPropertyMetadata(True))

    Public Shared ReadOnly ShowLayerSwitcherProperty As DependencyProperty = DependencyProperty.Register("ShowLayerSwitcher",
GetType(Boolean),
GetType(OSMMap),
New FrameworkPropertyMetadata(True))

    Public Shared ReadOnly DefaultMapProperty As DependencyProperty = DependencyProperty.Register("DefaultMap",
GetType(OSMMapTypeEnum),
GetType(OSMMap),
New FrameworkPropertyMetadata(OSMMapTypeEnum.Osmarender))

    Public Shared ReadOnly ShowPanZoomBarProperty As DependencyProperty = DependencyProperty.Register("ShowPanZoomBar",
GetType(Boolean),
GetType(OSMMap),
New FrameworkPropertyMetadata(True))

#End Region

#Region " Dependency Properties Hillshading "

    ''' <summary>
    ''' The three hill shading values are written as text into the page template each time
    ''' GetBaseString runs, so changing one has no visible effect until the next Refresh or
    ''' CenterMap.
    ''' </summary>
    Public Shared ReadOnly HillShadingVisibleProperty As DependencyProperty = DependencyProperty.Register("HillShadingVisible",
GetType(Boolean),
GetType(OSMMap),
New FrameworkPropertyMetadata(False))

    Public Shared ReadOnly HillShadingOpacityProperty As DependencyProperty = DependencyProperty.Register("HillShadingOpacity",
GetType(Decimal),
GetType(OSMMap),
New FrameworkPropertyMetadata(0.9D))

    Public Shared ReadOnly HillShadingDescriptionProperty As DependencyProperty = DependencyProperty.Register("HillShadingDescription",
GetType(String),
GetType(OSMMap),
New FrameworkPropertyMetadata("Höhenschattierung"))

#End Region

#Region " Properties Designer "

    <Category("OSM")> Public Property Latitude As Decimal
        Get
            Return CType(GetValue(latitudeProperty), Decimal)
        End Get
        Set(ByVal value As Decimal)
            SetValue(latitudeProperty, value)
        End Set

    End Property

    <Category("OSM")> Public Property Longitude As Decimal
        Get
            Return CType(GetValue(longitudeProperty), Decimal)
        End Get
        Set(ByVal value As Decimal)
            SetValue(longitudeProperty, value)
        End Set
    End Property

    <Category("OSM")> Public Property Zoom As Integer
        Get
            Return CType(GetValue(zoomProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(zoomProperty, value)
        End Set
    End Property

    <Category("OSM")> Public Property ShowPosition() As Boolean
        Get
            Return CType(GetValue(ShowPositionProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowPositionProperty, value)
        End Set
    End Property

    <Category("OSM")> Public Property ShowScaleLine() As Boolean
        Get
            Return CType(GetValue(ShowScaleLineProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowScaleLineProperty, value)
        End Set
    End Property

    <Category("OSM")> Public Property ShowOverviewMap() As Boolean
        Get
            Return CType(GetValue(ShowOverviewMapProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowOverviewMapProperty, value)
        End Set
    End Property

    <Category("OSM")> Public Property ShowLayerSwitcher() As Boolean
        Get
            Return CType(GetValue(ShowLayerSwitcherProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowLayerSwitcherProperty, value)
        End Set
    End Property

    <Category("OSM")> Public Property DefaultMap() As OSMMapTypeEnum
        Get
            Return CType(GetValue(DefaultMapProperty), OSMMapTypeEnum)
        End Get
        Set(ByVal value As OSMMapTypeEnum)
            SetValue(DefaultMapProperty, value)
        End Set
    End Property

    <Category("OSM")> Public Property ShowPanZoomBar() As Boolean
        Get
            Return CType(GetValue(ShowPanZoomBarProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowPanZoomBarProperty, value)
        End Set
    End Property

#End Region

#Region " Properties Designer Hillshading "

    ''' <summary>
    ''' Returns LayerList itself, not a copy; its contents decide whether GetBaseString adds any
    ''' marker script at all.
    ''' </summary>
    <Category("OSM")> ReadOnly Property Layers() As ObservableCollection(Of Layer)
        Get
            Return LayerList
        End Get
    End Property
    <Category("OSM")> Public Property HillShadingVisible As Boolean
        Get
            Return CType(GetValue(HillShadingVisibleProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(HillShadingVisibleProperty, value)
        End Set
    End Property

    <Category("OSM")> Public Property HillShadingOpacity As Decimal
        Get
            Return CType(GetValue(HillShadingOpacityProperty), Decimal)
        End Get
        Set(ByVal value As Decimal)
            SetValue(HillShadingOpacityProperty, value)
        End Set
    End Property

    <Category("OSM")> Public Property HillShadingDescription As String
        Get
            Return CType(GetValue(HillShadingDescriptionProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(HillShadingDescriptionProperty, value)
        End Set
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' Builds a new list on every read, so adding to or removing from the returned list has no
    ''' effect on the control.
    ''' </summary>
    <Browsable(False)> ReadOnly Property MarkerList() As List(Of String)
        Get
            Return GetMarkerList()
        End Get
    End Property

    <Browsable(False)> ReadOnly Property MarkerObservableCollection() As ObservableCollection(Of String)
        Get
            Return m_MarkerObservableCollection
        End Get
    End Property

    <Browsable(False)> ReadOnly Property StatusText As String
        Get
            Return wb.StatusText
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Opens frmInfo as a modal dialog, so the call returns only after that window is closed.
    ''' </summary>
    Public Sub ShowInfo()

        Dim fInfo As New frmInfo
        fInfo.ShowDialog()

    End Sub

    ''' <summary>
    ''' Walks the layers in order and each layer's markers in order, so the headers come out in the
    ''' same sequence as the marker numbers that CreateLayerMarker assigns.
    ''' </summary>
    Public Function GetMarkerList() As List(Of String)
        Dim l As New List(Of String)
        For Each lyr As Layer In Layers
            For Each mrk As Marker In lyr.Markers
                l.Add(mrk.PopupHeader)
            Next
        Next

        Return l

    End Function

    ''' <summary>
    ''' Returns the first marker, across layers in order, whose PopupHeader equals name by ordinal,
    ''' case-sensitive comparison; later markers with the same header are never reached, and Nothing
    ''' means no match.
    ''' </summary>
    Public Function GetMarkerByName(name As String) As Marker
        For Each lyr As Layer In Layers
            For Each mrk As Marker In lyr.Markers
                If mrk.PopupHeader.Equals(name) Then Return mrk
            Next
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns False both when no marker has that header and when anything inside throws, so a
    ''' caller cannot tell the two cases apart.
    ''' </summary>
    Public Function CenterMarker(name As String, zoom As Integer) As Boolean

        Try

            Dim mrk As Marker = GetMarkerByName(name)

            If mrk IsNot Nothing Then
                CenterMap(mrk.Longitude, mrk.Latitude, zoom)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the whole page text from the template and the current properties and assigns it to
    ''' wb.DocumentText; the Decimal arguments widen to Double for GetBaseString.
    ''' </summary>
    Public Sub CenterMap(lon As Decimal, lat As Decimal, zoom As Integer)

        wb.DocumentText = GetBaseString(lon,
                                        lat,
                                        zoom)
        wb.Focus()

    End Sub

    ''' <summary>
    ''' Same as CenterMap but at the stored Longitude, Latitude and Zoom, so it also picks up any
    ''' changed Show, DefaultMap, hill shading or layer settings.
    ''' </summary>
    Public Sub Refresh()

        wb.DocumentText = GetBaseString(Longitude,
                                        Latitude,
                                        Zoom)
        wb.Focus()

    End Sub

    ''' <summary>
    ''' Fills the osm resource template by plain text replacement: each @@ placeholder is replaced
    ''' everywhere it occurs, and one absent from the template is simply passed over.
    ''' </summary>
    Private Function GetBaseString(dLon As Double, dLat As Double, iZoom As Integer) As String

        Dim s As String = My.Resources.osm

        ' ToString follows the current culture, so a comma separator is swapped for a dot to give
        ' a script number: 6,06194 becomes 6.06194.
        s = s.Replace("@@lon", dLon.ToString.Replace(",", "."))
        s = s.Replace("@@lat", dLat.ToString.Replace(",", "."))
        s = s.Replace("@@zoom", iZoom.ToString())

        ' Boolean.ToString gives True or False; lowering it yields the script literals true and
        ' false.
        s = s.Replace("@@HillShadingVisible", HillShadingVisible.ToString.ToLower)
        s = s.Replace("@@HillShadingOpacity", HillShadingOpacity.ToString.Replace(",", "."))
        s = s.Replace("@@HillShadingDescription", HillShadingDescription)

        ' Each enabled control is written as a constructor call with a trailing comma, and a
        ' disabled one leaves an empty string where its placeholder was.
        If ShowLayerSwitcher Then
            s = s.Replace("@@ShowLayerSwitcher", "new OpenLayers.Control.LayerSwitcher(),")
        Else
            s = s.Replace("@@ShowLayerSwitcher", "")
        End If

        If ShowPosition Then
            s = s.Replace("@@ShowPosition", "new OpenLayers.Control.MousePosition(),")
        Else
            s = s.Replace("@@ShowPosition", "")
        End If

        If ShowOverviewMap Then
            s = s.Replace("@@ShowOverviewMap", "new OpenLayers.Control.OverviewMap(),")
        Else
            s = s.Replace("@@ShowOverviewMap", "")
        End If

        If ShowScaleLine Then
            s = s.Replace("@@ShowScaleLine", "new OpenLayers.Control.ScaleLine({maxWidth:200}),")
        Else
            s = s.Replace("@@ShowScaleLine", "")
        End If

        If ShowPanZoomBar Then
            s = s.Replace("@@ShowPanZoomBar", "new OpenLayers.Control.PanZoomBar(),")
        Else
            s = s.Replace("@@ShowPanZoomBar", "")
        End If

        ' Puts the chosen map's layer first in the addLayers call and keeps the others after it;
        ' GermanStyle, for example, gives l_ger, l_osmarender, l_mapnik, l_cyclemap,
        ' l_hillshading, and any unlisted value falls back to the Mapnik order.
        Select Case DefaultMap
            Case OSMMapTypeEnum.Osmarender
                s = s.Replace("@@DefaultMap", "map.addLayers([l_osmarender, l_mapnik, l_ger, l_cyclemap, l_hillshading]);")
            Case OSMMapTypeEnum.Mapnik
                s = s.Replace("@@DefaultMap", "map.addLayers([l_mapnik, l_osmarender, l_ger, l_cyclemap, l_hillshading]);")
            Case OSMMapTypeEnum.GermanStyle
                s = s.Replace("@@DefaultMap", "map.addLayers([l_ger, l_osmarender, l_mapnik, l_cyclemap, l_hillshading]);")
            Case OSMMapTypeEnum.CycleMap
                s = s.Replace("@@DefaultMap", "map.addLayers([l_cyclemap, l_osmarender, l_mapnik, l_ger, l_hillshading]);")
            Case Else
                s = s.Replace("@@DefaultMap", "map.addLayers([l_mapnik, l_osmarender, l_ger, l_cyclemap, l_hillshading]);")
        End Select

        ' With no layers, the //@@LayerVars, //@@Layers and //@@Markers placeholders stay in the
        ' text unchanged.
        If Layers.Count > 0 Then s = CreateLayerMarker(s)

        Return s

    End Function

    ''' <summary>
    ''' Emits three script blocks: one variable declaration per layer, the code that creates and
    ''' adds each marker layer, and the code for every marker. Layers are numbered from 1 in the
    ''' script while the collection index is i - 1.
    ''' </summary>
    Private Function CreateLayerMarker(s As String) As String

        Dim Vars As New Text.StringBuilder
        For i As Integer = 1 To Layers.Count
            Vars.AppendLine("var layer" & i.ToString & ";")
        Next

        s = s.Replace("//@@LayerVars", Vars.ToString)

        Dim LayerText As New Text.StringBuilder
        For i As Integer = 1 To Layers.Count
            ' The description becomes a double-quoted script string: & "" turns Nothing into an
            ' empty string, and backslashes are doubled before quotes are escaped, because the
            ' reverse order would double the backslash just added; a"b\c becomes a\"b\\c.
            LayerText.AppendFormat("var nameLayer{0} = {1}{2}{1};{3}", i.ToString, ControlChars.Quote, (Layers(i - 1).Description & "").Replace("\", "\\").Replace(ControlChars.Quote, "\" & ControlChars.Quote), ControlChars.NewLine)
            ' The lower-cased text of Visibility is written as the visibility option inside the
            ' braces passed to OpenLayers.Layer.Markers.
            LayerText.AppendFormat("layer{0} = new OpenLayers.Layer.Markers(nameLayer{0}, {1} visibility: {2} {3});{4}", i.ToString, "{", Layers(i - 1).Visibility.ToString.ToLower, "}", ControlChars.NewLine)
            LayerText.AppendFormat("map.addLayer(layer{0});{1}", i.ToString, ControlChars.NewLine)
        Next

        s = s.Replace("//@@Layers", LayerText.ToString)

        Dim MarkerText As New Text.StringBuilder
        ' count runs on across all layers so that every lonN, latN and boxTextHtmlN name is
        ' unique. With two layers holding 2 and 3 markers, count goes from 1 to 5, and markers 3
        ' to 5 are added to layer2.
        Dim count As Integer = 0
        For layer As Integer = 1 To Layers.Count
            If Layers(layer - 1).Markers.Count > 0 Then
                Dim clayer As Layer = Layers(layer - 1)
                For mrk As Integer = 1 To clayer.Markers.Count

                    count += 1
                    With clayer.Markers(mrk - 1)

                        MarkerText.AppendFormat("var lon{0} = {1};{2}", count, .Longitude.ToString.Replace(",", "."), ControlChars.NewLine)
                        MarkerText.AppendFormat("var lat{0} = {1};{2}", count, .Latitude.ToString.Replace(",", "."), ControlChars.NewLine)

                        Dim sPopup As String = String.Empty

                        ' Only YouTube selects the video template; Text and any other value use
                        ' the plain popup template.
                        Select Case .PopupTyp
                            Case PopupTypEnum.Text
                                sPopup = My.Resources.osmpopup
                            Case PopupTypEnum.YouTube
                                sPopup = My.Resources.osmpopupyoutube
                            Case Else
                                sPopup = My.Resources.osmpopup
                        End Select

                        sPopup = sPopup.Replace("@@PopupHeader", .PopupHeader)
                        sPopup = sPopup.Replace("@@PopupDescription", .PopupDescription)
                        sPopup = sPopup.Replace("@@ImageSource", .ImageSource)
                        sPopup = sPopup.Replace("@@ImageWidth", CStr(.ImageWidth))
                        sPopup = sPopup.Replace("@@ImageHeight", CStr(.ImageHeight))
                        sPopup = sPopup.Replace("@@YouTubeVideoID", .YouTubeVideoID)
                        sPopup = sPopup.Replace("@@LinkDescription", .LinkDescription)
                        ' @@Link must be replaced after @@LinkDescription because it is a prefix
                        ' of it; the other order would turn @@LinkDescription into the link text
                        ' followed by "Description".
                        sPopup = sPopup.Replace("@@Link", .Link)

                        ' When an image is set, every HTML comment marker in the popup is removed
                        ' so the commented-out parts of the template take effect; without an image
                        ' those parts stay commented out.
                        If Not String.IsNullOrWhiteSpace(.ImageSource) Then
                            sPopup = sPopup.Replace("<!--", "")
                            sPopup = sPopup.Replace("-->", "")
                        End If

                        ' Line breaks are dropped because the popup is written on one line as a
                        ' single script string.
                        sPopup = sPopup.Replace(ControlChars.NewLine, "")
                        ' The popup goes into a single-quoted script string.
                        sPopup = sPopup.Replace("\", "\\").Replace("'", "\'")

                        MarkerText.AppendFormat("var boxTextHtml{0} = '{1}';{2}", count, sPopup, ControlChars.NewLine)

                        ' Icon source and size come from the layer, not the marker, so all markers
                        ' in one layer share the same icon; layer is the 1-based number of the
                        ' layerN variable declared above.
                        MarkerText.AppendFormat("addMarker(map, layer{0}, '{1}', {2}, {3}, lon{4}, lat{4}, boxTextHtml{4});{5}", _
                                            layer.ToString, clayer.IconSource, clayer.IconWidth, clayer.IconHeight, count.ToString, ControlChars.NewLine)

                    End With
                Next
            End If
        Next

        s = s.Replace("//@@Markers", MarkerText.ToString)

        Return s

    End Function

#End Region

#Region " Events "

    ''' <summary>
    ''' Rebuilds the header list on any change to the layer collection itself; markers added to a
    ''' layer that is already in the collection show up only after the collection changes again.
    ''' </summary>
    Private Sub LayerList_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles LayerList.CollectionChanged

        m_MarkerObservableCollection.Clear()
        For Each lyr As Layer In Layers
            For Each mrk As Marker In lyr.Markers
                m_MarkerObservableCollection.Add(mrk.PopupHeader)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Passes the control's focus on to wb whenever the user control receives it.
    ''' </summary>
    Private Sub UserControl_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.GotFocus

        wb.Focus()

    End Sub

    ''' <summary>
    ''' Passes focus to wb again after each navigation, including the one caused by assigning
    ''' DocumentText.
    ''' </summary>
    Private Sub wb_Navigated(sender As Object, e As System.Windows.Forms.WebBrowserNavigatedEventArgs) Handles wb.Navigated

        wb.Focus()

    End Sub

    ''' <summary>
    ''' Every new-window request is cancelled in Finally. When wb's status text parses as an
    ''' absolute http or https URI it is opened with Process.Start instead; any other text, or any
    ''' exception, leaves nothing opened.
    ''' </summary>
    Private Sub wb_NewWindow(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles wb.NewWindow

        Try
            Dim target As Uri = Nothing
            If Uri.TryCreate(wb.StatusText, UriKind.Absolute, target) AndAlso
               (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps) Then
                System.Diagnostics.Process.Start(target.AbsoluteUri)
            End If

        Catch ex As Exception

        Finally
            e.Cancel = True

        End Try

    End Sub

    Private Sub wb_StatusTextChanged(sender As Object, e As EventArgs) Handles wb.StatusTextChanged

        RaiseEvent StatusChanged(Me, New EventArgs)

    End Sub

#End Region


    Private Sub OSMMap_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub
End Class
