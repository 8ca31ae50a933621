Imports System.Windows

Imports MaasOne.YahooManaged

Namespace GeoWeatherCtrl

  Partial Public Class WeatherCtrl

#Region "init"

    Public Sub New()

      InitializeComponent()

    End Sub

  ''' <summary>
  ''' Rebuilds the control's visibility and weather image each time a new data context is assigned.
  ''' </summary>
  Private Sub UserControl_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

    Dim lVisibility As Visibility = Visibility.Collapsed

    ' Anything other than a WeatherFeed, including Nothing, leaves the visibility Collapsed. A
    ' feed whose title contains "error" in any letter case also stays Collapsed.
    If e.NewValue IsNot Nothing AndAlso TypeOf e.NewValue Is Weather.WeatherFeed Then
      Dim lWeatherFeed As Weather.WeatherFeed = DirectCast(e.NewValue, Weather.WeatherFeed)

      If Not lWeatherFeed.Title.ToLower().Contains("error") Then
        lVisibility = Visibility.Visible
      End If

        ' This image update runs even when the title check above left the control Collapsed, and
        ' without astronomy data or items the previous image is kept.
        If lWeatherFeed.Astronomy IsNot Nothing And lWeatherFeed.Items.Count > 0 Then
          Dim lItem As Weather.WeatherFeedItem = lWeatherFeed.Items(0)
          ' Only the first item's current condition counts, and a forecast time exactly at sunrise
          ' or sunset fails the strict comparisons, so the image is cleared.
          If lItem.ActualCondition.ImageDayUri IsNot Nothing AndAlso (lItem.ActualCondition.ForecastDate > lWeatherFeed.Astronomy.Sunrise And lItem.ActualCondition.ForecastDate < lWeatherFeed.Astronomy.Sunset) Then
            imgWeather.Source = New System.Windows.Media.Imaging.BitmapImage(lItem.ActualCondition.ImageDayUri)
          Else
            imgWeather.Source = Nothing
          End If
        End If
    End If
    ' Visibility is applied once, after the image work.
    Me.Visibility = lVisibility
  End Sub

#End Region

  End Class

End Namespace
