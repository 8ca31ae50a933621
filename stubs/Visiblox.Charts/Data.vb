' Stand-in for the Visiblox.Charts data types: ranges, points, series and the palette.
Imports System.Windows.Media

Public Interface IRange(Of T)
    Property Minimum As T
    Property Maximum As T
End Interface

Public Class DoubleRange
    Implements IRange(Of Double)
    Public Property Minimum As Double Implements IRange(Of Double).Minimum
    Public Property Maximum As Double Implements IRange(Of Double).Maximum
    Public Sub New()
    End Sub
    Public Sub New(minimum As Double, maximum As Double)
        Me.Minimum = minimum
        Me.Maximum = maximum
    End Sub
End Class

Public Class DateTimeRange
    Implements IRange(Of DateTime)
    Public Property Minimum As DateTime Implements IRange(Of DateTime).Minimum
    Public Property Maximum As DateTime Implements IRange(Of DateTime).Maximum
End Class

Public Interface IDataPoint
    ReadOnly Property X As Object
    ReadOnly Property Y As Object
End Interface

Public Class DataPoint(Of TX, TY)
    Implements IDataPoint
    Public ReadOnly Property X As Object Implements IDataPoint.X
    Public ReadOnly Property Y As Object Implements IDataPoint.Y
    Public Sub New(x As TX, y As TY)
        Me.X = x
        Me.Y = y
    End Sub
End Class

Public Class DataSeries(Of TX, TY)
    Inherits List(Of IDataPoint)
    Public Property Title As String
    Public Sub New()
    End Sub
    Public Sub New(title As String)
        Me.Title = title
    End Sub
End Class

Public Interface IChartSeries
    ReadOnly Property DataSeries As Object
End Interface

Public Class LineSeries
    Implements IChartSeries
    Public Property DataSeries As Object Implements IChartSeries.DataSeries

    Friend ReadOnly Property Points As IEnumerable(Of IDataPoint)
        Get
            Return If(TryCast(DataSeries, IEnumerable(Of IDataPoint)), Enumerable.Empty(Of IDataPoint))
        End Get
    End Property
End Class

''' <summary>The brushes the chart gives its series in turn.</summary>
Public Class Palette
    Inherits List(Of Brush)
End Class
