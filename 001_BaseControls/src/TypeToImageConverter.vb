Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Enum ImageSize
    x8 = 8
    x16 = 16
End Enum

''' <summary>
''' Gives the image of a type (or of an object's type) in the size that the ConverterParameter
''' asks for. No art exists for any type, so every type gets a blank placeholder of that size.
''' </summary>
Public Class TypeToImageConverter
    Implements IValueConverter

    Public Shared ReadOnly Instance As New TypeToImageConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim size As Integer = ImageSize.x16
        If TypeOf parameter Is ImageSize Then size = CType(parameter, ImageSize)
        Dim stride As Integer = size * 4
        Return BitmapSource.Create(size, size, 96, 96, PixelFormats.Bgra32, Nothing, New Byte(stride * size - 1) {}, stride)
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
