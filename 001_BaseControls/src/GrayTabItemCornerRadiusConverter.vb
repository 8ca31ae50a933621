' Gives a TabItem top corner radii from its place in the owning TabControl, so only the outer top
' corners of the tab strip are rounded. A lone tab rounds both, the first tab rounds its top-left,
' the last its top-right, and middle tabs none. Non-TabItem input, or a tab with no TabControl
' above it, yields Nothing.
Imports System.Globalization.CultureInfo
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class GrayTabItemCornerRadiusConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value IsNot Nothing AndAlso TypeOf value Is TabItem Then
            Dim lts As TabItem = CType(value, TabItem)
            Dim lctl As TabControl = VisualTreeHelperClass.FindAncestor(Of TabControl)(lts)
            If lctl IsNot Nothing Then
                Dim lIndex As Integer = -1
                ' Bound tabs are looked up by DataContext because Items then holds data objects;
                ' unbound tabs are the items themselves.
                If lctl.ItemsSource IsNot Nothing AndAlso lts.DataContext IsNot Nothing Then
                    lIndex = lctl.Items.IndexOf(lts.DataContext)
                Else
                    lIndex = lctl.Items.IndexOf(lts)
                End If

                ' The count test comes first, so a single tab gets both corners even though index
                ' 0 would also match the next case. CornerRadius runs top-left, top-right,
                ' bottom-right, bottom-left.
                If lctl.Items.Count = 1 Then
                    Return New System.Windows.CornerRadius(3, 3, 0, 0)
                ElseIf lIndex = 0 Then
                    Return New System.Windows.CornerRadius(3, 0, 0, 0)
                ElseIf lIndex = lctl.Items.Count - 1 Then
                    Return New System.Windows.CornerRadius(0, 3, 0, 0)
                Else
                    Return New System.Windows.CornerRadius(0, 0, 0, 0)
                End If
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException("ConvertBack is not supported.")
    End Function
End Class
