''' <summary>
''' A point on the map with the popup that opens when it is clicked.
''' </summary>
Public Class Marker

    Public Property PopupHeader As String = ""
    Public Property PopupDescription As String = ""
    Public Property Latitude As Decimal
    Public Property Longitude As Decimal
    Public Property PopupTyp As PopupTypEnum = PopupTypEnum.Text
    Public Property ImageSource As String = ""
    Public Property ImageWidth As Integer
    Public Property ImageHeight As Integer
    Public Property YouTubeVideoID As String = ""
    Public Property Link As String = ""
    Public Property LinkDescription As String = ""

End Class
