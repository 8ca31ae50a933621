Namespace GeoWeatherCtrl
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
    Partial Public Class WeatherCtrl
        Inherits System.Windows.Controls.UserControl
        Implements System.Windows.Markup.IComponentConnector
        
        Friend WithEvents imgWeather As System.Windows.Controls.Image
        
        Private _contentLoaded As Boolean
        
        '''<summary>
        '''InitializeComponent
        '''</summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
            If _contentLoaded Then
                Return
            End If
            _contentLoaded = true
            Dim resourceLocater As System.Uri = New System.Uri("/YahooManaged_TestApp_WPF_Controls;component/geo+weather/weatherctrl.xaml", System.UriKind.Relative)
            
            #ExternalSource("..\..\Geo+Weather\WeatherCtrl.xaml",6)
            System.Windows.Application.LoadComponent(Me, resourceLocater)
            
            #End ExternalSource
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
        Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
            If (connectionId = 1) Then
                Me.imgWeather = CType(target,System.Windows.Controls.Image)
                Return
            End If
            Me._contentLoaded = true
        End Sub
    End Class
End Namespace
