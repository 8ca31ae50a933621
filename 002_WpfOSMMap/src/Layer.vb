Imports System.Collections.ObjectModel

''' <summary>
''' A marker layer of the map page: its markers, the name the layer switcher shows, whether it
''' starts visible, and the icon drawn for each of its markers.
''' </summary>
Public Class Layer

    Public Property Markers As New ObservableCollection(Of Marker)
    Public Property Description As String = "Markers"
    Public Property Visibility As Boolean = True
    Public Property IconSource As String = "http://www.openlayers.org/api/img/marker.png"
    Public Property IconWidth As Integer = 21
    Public Property IconHeight As Integer = 25

End Class
