' Gives a TabItem its border thickness from its place in the owning TabControl. The first tab gets
' a 2-wide border on the left, top and right, while every other tab gets one only on the top and
' right, and the bottom is always open. Anything that is not a TabItem, or a tab with no
' TabControl found above it, yields Nothing.
Imports System.Globalization.CultureInfo
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class GrayTabItemBorderThicknessConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value IsNot Nothing AndAlso TypeOf value Is TabItem Then
            Dim lts As TabItem = CType(value, TabItem)
            Dim lctl As TabControl = VisualTreeHelperClass.FindAncestor(Of TabControl)(lts)
            If lctl IsNot Nothing Then
                Dim lIndex As Integer = -1
                ' With ItemsSource bound, Items holds the data objects, so the tab is found
                ' through its DataContext; otherwise the TabItem itself is the item. A tab that is
                ' not found gets -1 and is styled like a later tab.
                If lctl.ItemsSource IsNot Nothing AndAlso lts.DataContext IsNot Nothing Then
                    lIndex = lctl.Items.IndexOf(lts.DataContext)
                Else
                    lIndex = lctl.Items.IndexOf(lts)
                End If

                If lIndex = 0 Then
                    Return New System.Windows.Thickness(2, 2, 2, 0)
                Else

                    Return New System.Windows.Thickness(0, 2, 2, 0)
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
