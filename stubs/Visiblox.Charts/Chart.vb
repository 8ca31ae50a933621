' Stand-in for the Visiblox.Charts chart, a renderer: draws each line series as a polyline in its
' axes' ranges with the palette's brushes, and hands mouse moves and drags to its behaviours.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Chart
    Inherits Control

    Public Property XAxis As IAxis
    ''' <summary>
    ''' The value is stored but never read, so this stub draws no legend at any setting, whereas
    ''' Visiblox shows or hides the chart's legend by it.
    ''' </summary>
    Public Property YAxis As IAxis
    Public ReadOnly Property Series As New ObservableCollection(Of IChartSeries)
    Public Property Palette As New Palette From {Brushes.SteelBlue, Brushes.OrangeRed, Brushes.ForestGreen, Brushes.Purple, Brushes.Goldenrod, Brushes.Teal, Brushes.Crimson, Brushes.SaddleBrown}
    Public Property LegendVisibility As Visibility

    Private mBehaviour As BehaviourManager
    Public Property Behaviour As BehaviourManager
        Get
            Return mBehaviour
        End Get
        Set(value As BehaviourManager)
            mBehaviour = value
            AttachBehaviours()
        End Set
    End Property

    Friend ReadOnly Property XAxisBase As Axis
        Get
            Return TryCast(XAxis, Axis)
        End Get
    End Property

    Public Sub New()
        AddHandler Series.CollectionChanged, Sub() InvalidateVisual()
        ClipToBounds = True
    End Sub

    Private Sub AttachBehaviours()
        If mBehaviour IsNot Nothing Then
            For Each b In mBehaviour.Behaviours
                b.Chart = Me
            Next
        End If
    End Sub

    Private Function Enabled(Of T As Behaviour)() As IEnumerable(Of T)
        If mBehaviour Is Nothing Then Return Enumerable.Empty(Of T)
        Return mBehaviour.Behaviours.OfType(Of T).Where(Function(b) b.IsEnabled)
    End Function

    Public Overrides Sub EndInit()
        MyBase.EndInit()
        AttachBehaviours()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        For Each t In Enabled(Of TrackballBehaviour)()
            t.MouseMove(e.GetPosition(Me))
        Next
    End Sub

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        For Each z In Enabled(Of ZoomBehaviour)()
            z.BeginDrag(e.GetPosition(Me).X / ActualWidth)
        Next
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        If XAxisBase Is Nothing Then Exit Sub
        For Each z In Enabled(Of ZoomBehaviour)()
            z.EndDrag(e.GetPosition(Me).X / ActualWidth)
        Next
    End Sub

    Protected Overrides Sub OnRender(dc As DrawingContext)
        dc.DrawRectangle(Brushes.Transparent, Nothing, New Rect(RenderSize))
        Dim ax = TryCast(XAxis, Axis), ay = TryCast(YAxis, Axis)
        If ax Is Nothing OrElse ay Is Nothing OrElse Palette.Count = 0 Then Exit Sub
        Dim w = ActualWidth, h = ActualHeight
        For i As Integer = 0 To Series.Count - 1
            Dim points = DirectCast(Series(i), LineSeries).Points.OrderBy(Function(p) Axis.ToDouble(p.X)).
                Select(Function(p) New Point(ax.Fraction(p.X) * w, (1 - ay.Fraction(p.Y)) * h)).ToList
            If points.Count < 2 Then Continue For
            Dim geometry As New StreamGeometry
            Using ctx = geometry.Open()
                ctx.BeginFigure(points(0), False, False)
                ctx.PolyLineTo(points.Skip(1).ToList, True, False)
            End Using
            dc.DrawGeometry(Nothing, New Pen(Palette(i Mod Palette.Count), 1.5), geometry)
        Next
        DrawLabels(dc, ax, New Point(2, h - 2), New Point(w - 2, h - 2), 0, 1)
        DrawLabels(dc, ay, New Point(2, h - 2), New Point(2, 2), 0, 1)
    End Sub

    ''' <summary>The values at both ends of the visible part of an axis.</summary>
    Private Sub DrawLabels(dc As DrawingContext, axis As Axis, startAt As Point, endAt As Point, ParamArray fractions() As Double)
        If axis.Visibility <> Visibility.Visible Then Exit Sub
        Dim ends = {startAt, endAt}
        For i As Integer = 0 To 1
            Dim text As New FormattedText(axis.Label(axis.ValueAt(fractions(i))), CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
                                          New Typeface(axis.FontFamily.ToString), axis.FontSize, Brushes.Gray)
            Dim p = ends(i)
            If p.X > text.Width Then p.X -= text.Width
            If p.Y > text.Height Then p.Y -= text.Height
            dc.DrawText(text, p)
        Next
    End Sub

End Class
