' Draws a small dark-gray triangle near the right edge of a column header to show the sort
' direction. The direction is fixed when the adorner is constructed, because the Direction setter
' is private and only the constructor assigns the field.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

' Helper class which is used for rendering the SortAdorner which is shown in the column
' header when sorting is performed
Class SortAdorner
    Inherits Adorner
    ''' <summary>
    ''' Each triangle is 10 wide and 5 tall; the ascending one has its flat edge on top.
    ''' </summary>
    Private Shared ReadOnly mAscGeometry As Geometry = Geometry.Parse("M 0,0 L 10,0 L 5,5 Z")
    Private Shared ReadOnly mDescGeometry As Geometry = Geometry.Parse("M 0,5 L 10,5 L 5,0 Z")

    Private mDirection As ListSortDirection = ListSortDirection.Ascending
    Public Property Direction() As ListSortDirection
        Get
            Return mDirection
        End Get
        Private Set(ByVal value As ListSortDirection)
            mDirection = value
        End Set
    End Property

    Public Sub New(ByVal element As UIElement, ByVal dir As ListSortDirection)
        MyBase.New(element)
        mDirection = dir
    End Sub

    Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)

        ' The arrow sits 20 units from the right edge, so narrower elements draw nothing.
        If AdornedElement.RenderSize.Width < 20 Then
            Return
        End If

        ' Example: for a 100 by 25 header, 25 - 5 = 20 and 20 \ 2 = 10, so the triangle is drawn
        ' at (80, 10), centred vertically.
        drawingContext.PushTransform(New TranslateTransform(AdornedElement.RenderSize.Width - 20, CLng(AdornedElement.RenderSize.Height - 5) \ 2))
        drawingContext.DrawGeometry(Brushes.DarkGray, Nothing, If(mDirection = ListSortDirection.Ascending, mAscGeometry, mDescGeometry))
        drawingContext.Pop()
    End Sub
End Class
