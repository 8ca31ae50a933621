Namespace GeoWeatherCtrl
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
    Partial Public Class MainCtrl
        Inherits System.Windows.Controls.UserControl
        Implements System.Windows.Markup.IComponentConnector
        
        Friend WithEvents TextBox1 As System.Windows.Controls.TextBox
        
        Friend WithEvents Button1 As System.Windows.Controls.Button
        
        Friend WithEvents cmbCulture As System.Windows.Controls.ComboBox
        
        Friend WithEvents lstPlaces As System.Windows.Controls.ListView
        
        Friend WithEvents trvWorld As System.Windows.Controls.TreeView
        
        Friend WithEvents tbcMain As System.Windows.Controls.TabControl
        
        Friend WithEvents tbiMap As System.Windows.Controls.TabItem
        
        Friend WithEvents osmMap As WpfOSMMap.OSMMap
        
        Friend WithEvents tbiWeather As System.Windows.Controls.TabItem
        
        Friend WithEvents WeatherCtrl1 As WeatherCtrl
        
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
            Dim resourceLocater As System.Uri = New System.Uri("/YahooManaged_TestApp_WPF_Controls;component/geo+weather/mainctrl.xaml", System.UriKind.Relative)
            
            #ExternalSource("..\..\Geo+Weather\MainCtrl.xaml",14)
            System.Windows.Application.LoadComponent(Me, resourceLocater)
            
            #End ExternalSource
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
        Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
            If (connectionId = 1) Then
                Me.TextBox1 = CType(target,System.Windows.Controls.TextBox)
                Return
            End If
            If (connectionId = 2) Then
                Me.Button1 = CType(target,System.Windows.Controls.Button)
                Return
            End If
            If (connectionId = 3) Then
                Me.cmbCulture = CType(target,System.Windows.Controls.ComboBox)
                Return
            End If
            If (connectionId = 4) Then
                Me.lstPlaces = CType(target,System.Windows.Controls.ListView)
                Return
            End If
            If (connectionId = 5) Then
                Me.trvWorld = CType(target,System.Windows.Controls.TreeView)
                Return
            End If
            If (connectionId = 6) Then
                Me.tbcMain = CType(target,System.Windows.Controls.TabControl)
                Return
            End If
            If (connectionId = 7) Then
                Me.tbiMap = CType(target,System.Windows.Controls.TabItem)
                Return
            End If
            If (connectionId = 8) Then
                Me.osmMap = CType(target,WpfOSMMap.OSMMap)
                Return
            End If
            If (connectionId = 9) Then
                Me.tbiWeather = CType(target,System.Windows.Controls.TabItem)
                Return
            End If
            If (connectionId = 10) Then
                Me.WeatherCtrl1 = CType(target,WeatherCtrl)
                Return
            End If
            Me._contentLoaded = true
        End Sub
    End Class
End Namespace
