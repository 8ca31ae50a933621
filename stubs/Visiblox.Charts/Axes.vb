' Stand-in for the Visiblox.Charts axes: a range, the part of it that the zoom shows, and the
' font and visibility of its labels.
Imports System.Windows.Controls

''' <summary>The visible part of an axis: from Offset, Scale long, both as fractions of its range.</summary>
Public Class Zoom
    Public Property Offset As Double
    Public Property Scale As Double = 1
End Class

Public Interface IAxis
    Property Zoom As Zoom
End Interface

Public MustInherit Class Axis
    Inherits Control
    Implements IAxis

    Public Property Zoom As New Zoom Implements IAxis.Zoom
    Public Property ShowGridlines As Boolean = True

    Friend MustOverride ReadOnly Property Minimum As Double
    Friend MustOverride ReadOnly Property Maximum As Double
    Friend MustOverride Function Label(value As Double) As String

    Friend Shared Function ToDouble(value As Object) As Double
        Return If(TypeOf value Is DateTime, CDate(value).Ticks, CDbl(value))
    End Function

    ''' <summary>Where a value lies on the visible part, 0 at its start and 1 at its end.</summary>
    Friend Function Fraction(value As Object) As Double
        Dim f = If(Maximum = Minimum, 0.5, (ToDouble(value) - Minimum) / (Maximum - Minimum))
        Return (f - Zoom.Offset) / Zoom.Scale
    End Function

    ''' <summary>The value at a fraction of the visible part.</summary>
    Friend Function ValueAt(fraction As Double) As Double
        Return Minimum + (Zoom.Offset + fraction * Zoom.Scale) * (Maximum - Minimum)
    End Function
End Class

Public MustInherit Class Axis(Of T)
    Inherits Axis

    Public Property Range As IRange(Of T)

    Friend Overrides ReadOnly Property Minimum As Double
        Get
            Return ToDouble(Range.Minimum)
        End Get
    End Property

    Friend Overrides ReadOnly Property Maximum As Double
        Get
            Return ToDouble(Range.Maximum)
        End Get
    End Property
End Class

Public Class DateTimeAxis
    Inherits Axis(Of DateTime)
    Public Sub New()
        Range = New DateTimeRange
    End Sub
    Friend Overrides Function Label(value As Double) As String
        Return New DateTime(CLng(value)).ToString("d")
    End Function
End Class

Public Class LinearAxis
    Inherits Axis(Of Double)
    Public Property ShowMinorTicks As Boolean
    Public Sub New()
        Range = New DoubleRange
    End Sub
    Friend Overrides Function Label(value As Double) As String
        Return value.ToString("G5")
    End Function
End Class
