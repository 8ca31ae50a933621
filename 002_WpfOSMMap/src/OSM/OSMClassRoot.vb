Imports System.Globalization

Namespace OSM

    ''' <summary>
    ''' Holds a rectangle as four separate edges; ToString writes them in Left, Bottom, Right, Top
    ''' order rather than the order they are declared in.
    ''' </summary>
    Public Class OSMRect
        Property Left As Double
        Property Right As Double
        Property Top As Double
        Property Bottom As Double

        ''' <summary>
        ''' Uses the invariant culture with four decimals, so a dot is the separator on every
        ''' system: Left 6, Bottom 50.7, Right 6.2, Top 50.9 gives "6.0000,50.7000,6.2000,50.9000".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "{0:f4},{1:f4},{2:f4},{3:f4}", Left, Bottom, Right, Top)
        End Function
    End Class

    ''' <summary>
    ''' Plain data holder for one place record; nothing in it fills, checks or links its values.
    ''' </summary>
    Public Class OSMItem
        Property Index As Integer
        Property OSMID As Long
        Property OSMRank As Integer

        Property ClassType As String
        Property Type As String
        Property DisplayName As String
        Property Latitude As Double
        Property Longitude As Double

        Property BoundingBox As OSMRect

        Property Road As String
        Property HouseNumber As String
        Property City As String
        Property PostCode As String
        Property State As String
        Property CountryCode As String
        Property Village As String
        Property Attraction As String
        Property Monument As String

        Property Icon As String

    End Class

End Namespace
