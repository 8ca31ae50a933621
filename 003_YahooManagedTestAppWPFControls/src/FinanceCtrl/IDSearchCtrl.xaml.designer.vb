Namespace FinanceCtrl
    
    Partial Public Class IDSearchCtrl
        Inherits System.Windows.Controls.UserControl
        Implements System.Windows.Markup.IComponentConnector
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",13)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents tbcMain As System.Windows.Controls.TabControl
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",16)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents tbiKeyword As System.Windows.Controls.TabItem
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",29)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents txtKeyword As System.Windows.Controls.TextBox
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",32)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents btnSearch2 As BaseControls.ImageToggleButton
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",38)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents lstSearchResults As YahooManaged_TestApp_WPF_Controls.YIDListView
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",41)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents prgIDSearchProgress As System.Windows.Controls.ProgressBar
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",42)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents lblProgress As System.Windows.Controls.Label
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",43)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents lstScreenerResults As YahooManaged_TestApp_WPF_Controls.StockScreenerListView
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",47)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents btnUpdate As System.Windows.Controls.Button
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",58)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents IDIndicesCtrl1 As YahooManaged_TestApp_WPF_Controls.FinanceCtrl.IDIndicesCtrl
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",59)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents stkKeywordSettings As System.Windows.Controls.StackPanel
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",60)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents expDownload As System.Windows.Controls.Expander
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",61)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents grpDownload As System.Windows.Controls.Grid
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",69)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents cmbServer As System.Windows.Controls.ComboBox
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",72)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents TextBlock5 As System.Windows.Controls.TextBlock
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",73)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents cmbType As System.Windows.Controls.ComboBox
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",74)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents TextBlock1 As System.Windows.Controls.TextBlock
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",75)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents TextBlock2 As System.Windows.Controls.TextBlock
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",76)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents cmbMarkets As System.Windows.Controls.ComboBox
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",77)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents cmbRankedBy As System.Windows.Controls.ComboBox
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",84)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents TextBlock3 As System.Windows.Controls.TextBlock
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",85)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents TextBlock4 As System.Windows.Controls.TextBlock
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",86)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents cmbRankDirection As System.Windows.Controls.ComboBox
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",120)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents lblResultsRange As System.Windows.Controls.Label
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",121)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents txtResultCount As System.Windows.Controls.TextBox
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",122)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents TextBlock6 As System.Windows.Controls.TextBlock
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",146)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents expView As System.Windows.Controls.Expander
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",147)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents grpView As System.Windows.Controls.Grid
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",171)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents TextBlock9 As System.Windows.Controls.TextBlock
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",173)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents TextBlock11 As System.Windows.Controls.TextBlock
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",174)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents TextBlock12 As System.Windows.Controls.TextBlock
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",175)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents TextBlock13 As System.Windows.Controls.TextBlock
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",177)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents chkEnableFilter As System.Windows.Controls.CheckBox
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",179)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents chkEnableBold As System.Windows.Controls.CheckBox
        
        #End ExternalSource
        
        
        #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",185)
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
        Friend WithEvents StockScreenerSettings1 As YahooManaged_TestApp_WPF_Controls.IndicatorSettingsCtrl
        
        #End ExternalSource
        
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
            Dim resourceLocater As System.Uri = New System.Uri("/YahooManaged_TestApp_WPF_Controls;component/finance/idsearchctrl.xaml", System.UriKind.Relative)
            
            #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",1)
            System.Windows.Application.LoadComponent(Me, resourceLocater)
            
            #End ExternalSource
        End Sub
        
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
         System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
         System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
        <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
        Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
            If (connectionId = 1) Then
                Me.tbcMain = CType(target,System.Windows.Controls.TabControl)
                Return
            End If
            If (connectionId = 2) Then
                Me.tbiKeyword = CType(target,System.Windows.Controls.TabItem)
                Return
            End If
            If (connectionId = 3) Then
                Me.txtKeyword = CType(target,System.Windows.Controls.TextBox)
                Return
            End If
            If (connectionId = 4) Then
                Me.btnSearch2 = CType(target,BaseControls.ImageToggleButton)
                Return
            End If
            If (connectionId = 5) Then
                Me.lstSearchResults = CType(target,YahooManaged_TestApp_WPF_Controls.YIDListView)
                Return
            End If
            If (connectionId = 6) Then
                Me.prgIDSearchProgress = CType(target,System.Windows.Controls.ProgressBar)
                Return
            End If
            If (connectionId = 7) Then
                Me.lblProgress = CType(target,System.Windows.Controls.Label)
                Return
            End If
            If (connectionId = 8) Then
                Me.lstScreenerResults = CType(target,YahooManaged_TestApp_WPF_Controls.StockScreenerListView)
                Return
            End If
            If (connectionId = 9) Then
                Me.btnUpdate = CType(target,System.Windows.Controls.Button)
                Return
            End If
            If (connectionId = 10) Then
                Me.IDIndicesCtrl1 = CType(target,YahooManaged_TestApp_WPF_Controls.FinanceCtrl.IDIndicesCtrl)
                Return
            End If
            If (connectionId = 11) Then
                Me.stkKeywordSettings = CType(target,System.Windows.Controls.StackPanel)
                Return
            End If
            If (connectionId = 12) Then
                Me.expDownload = CType(target,System.Windows.Controls.Expander)
                
                #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",60)
                AddHandler Me.expDownload.Expanded, New System.Windows.RoutedEventHandler(AddressOf Me.Expander_Expanded)
                
                #End ExternalSource
                Return
            End If
            If (connectionId = 13) Then
                Me.grpDownload = CType(target,System.Windows.Controls.Grid)
                Return
            End If
            If (connectionId = 14) Then
                Me.cmbServer = CType(target,System.Windows.Controls.ComboBox)
                Return
            End If
            If (connectionId = 15) Then
                Me.TextBlock5 = CType(target,System.Windows.Controls.TextBlock)
                Return
            End If
            If (connectionId = 16) Then
                Me.cmbType = CType(target,System.Windows.Controls.ComboBox)
                Return
            End If
            If (connectionId = 17) Then
                Me.TextBlock1 = CType(target,System.Windows.Controls.TextBlock)
                Return
            End If
            If (connectionId = 18) Then
                Me.TextBlock2 = CType(target,System.Windows.Controls.TextBlock)
                Return
            End If
            If (connectionId = 19) Then
                Me.cmbMarkets = CType(target,System.Windows.Controls.ComboBox)
                Return
            End If
            If (connectionId = 20) Then
                Me.cmbRankedBy = CType(target,System.Windows.Controls.ComboBox)
                Return
            End If
            If (connectionId = 21) Then
                Me.TextBlock3 = CType(target,System.Windows.Controls.TextBlock)
                Return
            End If
            If (connectionId = 22) Then
                Me.TextBlock4 = CType(target,System.Windows.Controls.TextBlock)
                Return
            End If
            If (connectionId = 23) Then
                Me.cmbRankDirection = CType(target,System.Windows.Controls.ComboBox)
                Return
            End If
            If (connectionId = 24) Then
                
                #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",114)
                AddHandler CType(target,BaseControls.ImageButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnForward_Click)
                
                #End ExternalSource
                Return
            End If
            If (connectionId = 25) Then
                
                #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",115)
                AddHandler CType(target,BaseControls.ImageButton).Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnBackward_Click)
                
                #End ExternalSource
                Return
            End If
            If (connectionId = 26) Then
                Me.lblResultsRange = CType(target,System.Windows.Controls.Label)
                Return
            End If
            If (connectionId = 27) Then
                Me.txtResultCount = CType(target,System.Windows.Controls.TextBox)
                Return
            End If
            If (connectionId = 28) Then
                Me.TextBlock6 = CType(target,System.Windows.Controls.TextBlock)
                Return
            End If
            If (connectionId = 29) Then
                Me.expView = CType(target,System.Windows.Controls.Expander)
                
                #ExternalSource("..\..\..\Finance\IDSearchCtrl.xaml",146)
                AddHandler Me.expView.Expanded, New System.Windows.RoutedEventHandler(AddressOf Me.Expander_Expanded)
                
                #End ExternalSource
                Return
            End If
            If (connectionId = 30) Then
                Me.grpView = CType(target,System.Windows.Controls.Grid)
                Return
            End If
            If (connectionId = 31) Then
                Me.TextBlock9 = CType(target,System.Windows.Controls.TextBlock)
                Return
            End If
            If (connectionId = 32) Then
                Me.TextBlock11 = CType(target,System.Windows.Controls.TextBlock)
                Return
            End If
            If (connectionId = 33) Then
                Me.TextBlock12 = CType(target,System.Windows.Controls.TextBlock)
                Return
            End If
            If (connectionId = 34) Then
                Me.TextBlock13 = CType(target,System.Windows.Controls.TextBlock)
                Return
            End If
            If (connectionId = 35) Then
                Me.chkEnableFilter = CType(target,System.Windows.Controls.CheckBox)
                Return
            End If
            If (connectionId = 36) Then
                Me.chkEnableBold = CType(target,System.Windows.Controls.CheckBox)
                Return
            End If
            If (connectionId = 37) Then
                Me.StockScreenerSettings1 = CType(target,YahooManaged_TestApp_WPF_Controls.IndicatorSettingsCtrl)
                Return
            End If
            Me._contentLoaded = true
        End Sub
    End Class
End Namespace
