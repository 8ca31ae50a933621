''' <summary>
''' Names the selectable map styles, with fixed integer values 0 through 4.
''' </summary>
Public Enum OSMMapTypeEnum
  Osmarender = 0
  Mapnik = 1
  GermanStyle = 2
  CycleMap = 3
  GoogleMaps = 4
End Enum
