' Stand-in for the Visiblox.Charts behaviours: the trackball that finds the points under the
' mouse and the zoom that a drag on the chart sets.
Imports System.ComponentModel
Imports System.Windows

Public Class BehaviourManager
    Public Property AllowMultipleEnabled As Boolean
    Public ReadOnly Property Behaviours As New List(Of Behaviour)
End Class

Public MustInherit Class Behaviour
    Public Property IsEnabled As Boolean = True
    Friend Property Chart As Chart
End Class

Public Class TrackballBehaviour
    Inherits Behaviour
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Property CurrentPoints As New List(Of IDataPoint)

    ''' <summary>For each series in order, the point nearest to the x position.</summary>
    Public Sub MouseMove(position As Point)
        If Chart Is Nothing OrElse Chart.ActualWidth = 0 OrElse Chart.XAxisBase Is Nothing Then Exit Sub
        Dim x = Chart.XAxisBase.ValueAt(position.X / Chart.ActualWidth)
        CurrentPoints = (From s In Chart.Series.OfType(Of LineSeries)()
                         Select s.Points.OrderBy(Function(p) Math.Abs(Axis.ToDouble(p.X) - x)).FirstOrDefault).ToList
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentPoints"))
    End Sub
End Class

Public Class ZoomBehaviour
    Inherits Behaviour

    Public Event ZoomStarted As EventHandler
    Public Event ZoomEnded As EventHandler
    Private mStart As Double

    Friend Sub BeginDrag(x As Double)
        mStart = x
        RaiseEvent ZoomStarted(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Shows the dragged part of the x axis; a click without a drag shows it whole again.</summary>
    Friend Sub EndDrag(x As Double)
        Dim axis = Chart.XAxisBase
        Dim zoom As Zoom
        If Math.Abs(x - mStart) < 0.01 Then
            zoom = New Zoom
        Else
            Dim oldZoom = axis.Zoom
            zoom = New Zoom With {.Offset = oldZoom.Offset + Math.Min(x, mStart) * oldZoom.Scale, .Scale = Math.Abs(x - mStart) * oldZoom.Scale}
        End If
        ZoomTo(New Dictionary(Of IAxis, Zoom) From {{axis, zoom}}, New Dictionary(Of IAxis, Zoom))
        RaiseEvent ZoomEnded(Me, EventArgs.Empty)
    End Sub

    Public Sub ZoomTo(xZooms As Dictionary(Of IAxis, Zoom), yZooms As Dictionary(Of IAxis, Zoom))
        For Each z In xZooms.Concat(yZooms)
            z.Key.Zoom = z.Value
        Next
        If Chart IsNot Nothing Then Chart.InvalidateVisual()
    End Sub
End Class
