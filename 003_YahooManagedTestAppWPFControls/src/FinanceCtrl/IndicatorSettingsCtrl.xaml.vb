' A WPF control for assembling a list of stock screener criteria. Its constructor uses reflection
' to fill a tree with concrete criteria types grouped by StockScreenerCriteriaGroup.
' Double-clicking a type, or dropping a criteria object, adds an instance to an observable
' collection that the list shows and callers read. Each selected criterion is expanded by
' TypeToInterfacesConverter into (type, object) pairs, and TypeItemTemplateSelector picks an
' editing template for each pair by its type key. The remove and industry handlers carry no
' Handles clause and act only on the sender they receive.
Imports System.Collections.ObjectModel

Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.IO.IsolatedStorage

Imports BaseControls

Imports MaasOne.YahooManaged.Finance.Screener
Imports MaasOne.YahooManaged.Finance.Screener.StockCriterias

Namespace FinanceCtrl

    Public Class IndicatorSettingsCtrl

        ''' <summary>
        ''' Gets the selected criterias
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property SelectedCriterias As ObservableCollection(Of MaasOne.YahooManaged.Finance.Screener.StockCriterias.StockCriteriaDefinition)

        ''' <summary>
        ''' Initialize a new Instance of IndicatorSettingsCtrl
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' Field initializers run right after MyBase.New, so mSelectedCriterias already exists
            ' here; the property and the list then share one instance, and callers see every add
            ' and remove.
            MyBase.New()
            'Set the collection
            Me.SelectedCriterias = Me.mSelectedCriterias
            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()

#Region "Populate Treeview with Criterias"
            ' Each group value becomes a top-level node whose DataContext is the enum value, so
            ' the double-click handler ignores these nodes.
            For Each group As StockScreenerCriteriaGroup In [Enum].GetValues(GetType(StockScreenerCriteriaGroup))
                Dim item As New TreeViewItem
                item.Header = group.ToString
                item.DataContext = group
                'Add all types, which are subtypes of the text CriteriaDefinition
                Dim asmbl As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(GetType(CriteriaDefinition))
                ' The whole assembly is scanned once per group, so every candidate type is
                ' instantiated once for each group value.
                For Each t As Type In asmbl.GetTypes
                    ' Candidates are concrete classes in the StockCriterias namespace, minus the
                    ' three shared base definitions.
                    If t.IsClass And Not (t.IsAbstract) And t.Namespace = "MaasOne.YahooManaged.Finance.Screener.StockCriterias" AndAlso ( _
                            Not t Is GetType(StockCriteriaDefinition) And _
                            Not t Is GetType(StockDigitCriteriaDefinition) And _
                            Not t Is GetType(StockStringCriteriaDefinition)) Then
                        ' The instance exists only to read its CriteriaGroup; this needs a public
                        ' parameterless constructor, and any exception here escapes the control's
                        ' constructor.
                        Dim obj As StockCriteriaDefinition = Activator.CreateInstance(t)
                        If obj.CriteriaGroup = group Then
                            Dim v As New TreeViewItem
                            v.Header = t.Name
                            ' Leaf nodes hold the Type itself, not an instance, so each later
                            ' double-click can create a fresh object.
                            v.DataContext = t
                            item.Items.Add(v)
                        End If
                    End If
                Next
                Me.trvCriterias.Items.Add(item)
            Next
#End Region

            ' The list is bound to the same collection exposed through SelectedCriterias.
            Me.lstSelectedCriterias.ItemsSource = Me.mSelectedCriterias

        End Sub

        ''' <summary>
        ''' Backing store for SelectedCriterias and the list; declared WithEvents so its
        ''' CollectionChanged can be handled below.
        ''' </summary>
        Private WithEvents mSelectedCriterias As New ObservableCollection(Of MaasOne.YahooManaged.Finance.Screener.StockCriterias.StockCriteriaDefinition)

        ''' <summary>
        ''' Walks up the inheritance chain and tests each level's base type and interfaces. For
        ''' example, with t deriving from C and C deriving from StockDigitCriteriaDefinition, base
        ''' is StockDigitCriteriaDefinition: C fails the test, so it recurses on C, whose base
        ''' matches and returns True. A type is not counted as its own base, and Object ends the
        ''' walk with False.
        ''' </summary>
        Public Shared Function HasBaseType(ByVal t As Type, ByVal base As Type) As Boolean
            If t.BaseType Is base Or t.GetInterfaces.Contains(base) Then Return True
            If Not (t.BaseType Is Nothing) Then Return HasBaseType(t.BaseType, base)
            Return False
        End Function

        Private Sub mSelectedCriterias_Changed(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles mSelectedCriterias.CollectionChanged


        End Sub

        ''' <summary>
        ''' Only leaf nodes carry a Type, so this adds a new default instance of the chosen criteria
        ''' class. Repeated double-clicks add separate instances of the same class.
        ''' </summary>
        Private Sub trvCriterias_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles trvCriterias.MouseDoubleClick
            If Me.trvCriterias.SelectedItem IsNot Nothing Then
                Dim tag As Object = DirectCast(Me.trvCriterias.SelectedItem, TreeViewItem).DataContext
                If Not tag Is Nothing AndAlso TypeOf tag Is Type Then
                    Dim t As Type = tag
                    If t.IsClass Then
                        Dim o As Object = Activator.CreateInstance(t)
                        If Not o Is Nothing AndAlso TypeOf o Is MaasOne.YahooManaged.Finance.Screener.StockCriterias.StockCriteriaDefinition Then
                            Me.mSelectedCriterias.Add(o)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' The button's DataContext is the criteria item of the list row it sits in. Remove deletes
        ''' the first element equal to it and leaves the list unchanged if none matches.
        ''' </summary>
        Private Sub btnRemoveCriteria_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
            Dim btn As BaseControls.ImageButton = sender
            Dim s As StockCriteriaDefinition = btn.DataContext
            Me.mSelectedCriterias.Remove(s)
        End Sub

        ''' <summary>
        ''' Fills the combo box with every Industry value on its first load only. A later Loaded
        ''' event, such as when the row is re-attached, keeps the existing source and any selection.
        ''' </summary>
        Private Sub cmbIndustries_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
            Dim cmb As ComboBox = sender
            If cmb.ItemsSource Is Nothing Then
                cmb.ItemsSource = From ind As Object In [Enum].GetValues(GetType(MaasOne.YahooManaged.Finance.Industry)) Select CType(ind, MaasOne.YahooManaged.Finance.Industry)
            End If
        End Sub

        ''' <summary>
        ''' Tries each format the drag data offers and adds the first object that derives from or
        ''' implements StockCriteriaDefinition. At most one item is added per drop, and it is the
        ''' dropped object itself rather than a new instance.
        ''' </summary>
        Private Sub lstSelectedCriterias_Drop(sender As System.Object, e As System.Windows.DragEventArgs) Handles lstSelectedCriterias.Drop
            Dim FormatString As String
            Dim obj As Object
            For Each FormatString In e.Data.GetFormats
                obj = e.Data.GetData(FormatString)
                If obj IsNot Nothing AndAlso HasBaseType(obj.GetType, GetType(StockCriteriaDefinition)) Then
                    Me.mSelectedCriterias.Add(CType(obj, StockCriteriaDefinition))
                    Exit For
                End If
            Next
        End Sub

    End Class


    ''' <summary>
    ''' One-way converter that shows the runtime class name of a value, or an empty string for
    ''' Nothing.
    ''' </summary>
    Public Class TypeNameConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            If value IsNot Nothing Then Return value.GetType.Name
            Return String.Empty
        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New System.NotSupportedException()
        End Function

    End Class

    Public Class TypeToInterfacesConverter
        Implements IValueConverter

        ''' <summary>
        ''' Serves both as the filter for which interfaces get a template and as the display order
        ''' used by CriteriaInterfaceComparer. StockDigitCriteriaDefinition is a class, so the
        ''' interface loop never matches it; it is added through HasBaseType instead.
        ''' </summary>
        Public Shared ReadOnly InterfacesAndBaseTypes() As Type = New Type() {GetType(MaasOne.YahooManaged.Finance.Screener.StockCriterias.IGainLoss), _
                                                                              GetType(MaasOne.YahooManaged.Finance.Screener.StockCriterias.IUpDown), _
                                                                              GetType(MaasOne.YahooManaged.Finance.Screener.StockCriterias.ILessGreater), _
                                                                              GetType(MaasOne.YahooManaged.Finance.Screener.StockCriterias.IExtremeParameter), _
                                                                              GetType(MaasOne.YahooManaged.Finance.Screener.StockCriterias.IMovingAverage),
                                                                              GetType(MaasOne.YahooManaged.Finance.Screener.StockCriterias.IRelativeTimeSpan),
                                                                              GetType(MaasOne.YahooManaged.Finance.Screener.StockCriterias.IRelativeTimePoint),
                                                                              GetType(MaasOne.YahooManaged.Finance.Screener.StockCriterias.IAbsoluteTimePoint),
                                                                              GetType(MaasOne.YahooManaged.Finance.Screener.StockCriterias.StockDigitCriteriaDefinition),
                                                                              GetType(MaasOne.YahooManaged.Finance.Screener.StockCriterias.IPercentageAvailability)}

        ''' <summary>
        ''' Exchange, sector and industry criteria each get a single pair keyed by their own type.
        ''' Other criteria get one pair per listed interface, plus one for
        ''' StockDigitCriteriaDefinition. For example, a class implementing IUpDown and IGainLoss
        ''' and deriving from StockDigitCriteriaDefinition yields keys in the order IGainLoss,
        ''' IUpDown, StockDigitCriteriaDefinition. Nothing yields Nothing.
        ''' </summary>
        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            If value IsNot Nothing Then
                Dim ret As New List(Of KeyValuePair(Of Type, Object))
                Dim t As Type = value.GetType
                Dim intf As Type
                Select Case t
                    Case GetType(ExchangeCriteria)
                        ret.Add(New KeyValuePair(Of Type, Object)(GetType(ExchangeCriteria), value))
                    Case GetType(SectorCriteria)
                        ret.Add(New KeyValuePair(Of Type, Object)(GetType(SectorCriteria), value))
                    Case GetType(IndustryCriteria)
                        ret.Add(New KeyValuePair(Of Type, Object)(GetType(IndustryCriteria), value))
                    Case Else
                        For Each intf In t.GetInterfaces
                            ' GetInterfaces returns interfaces in no fixed order, which is why the
                            ' pairs are sorted afterwards.
                            If InterfacesAndBaseTypes.Contains(intf) Then ret.Add(New KeyValuePair(Of Type, Object)(intf, value))
                        Next
                        If IndicatorSettingsCtrl.HasBaseType(t, GetType(StockDigitCriteriaDefinition)) Then
                            ret.Add(New KeyValuePair(Of Type, Object)(GetType(StockDigitCriteriaDefinition), value))
                        End If

                        'Sort items
                        ret.Sort(New CriteriaInterfaceComparer)
                End Select
                Return ret.ToArray
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Orders pairs by whichever key appears first in InterfacesAndBaseTypes. For example, with
        ''' x = StockDigitCriteriaDefinition and y = IUpDown, the scan reaches IUpDown first and
        ''' returns 1, so x goes after y. The keys within one result are distinct, so Sort's
        ''' instability does not matter.
        ''' </summary>
        Private Class CriteriaInterfaceComparer : Implements IComparer(Of KeyValuePair(Of Type, Object))
            Public Function Compare(x As System.Collections.Generic.KeyValuePair(Of System.Type, Object), y As System.Collections.Generic.KeyValuePair(Of System.Type, Object)) As Integer Implements System.Collections.Generic.IComparer(Of System.Collections.Generic.KeyValuePair(Of System.Type, Object)).Compare
                If x.Key Is y.Key Then Return 0

                Dim t As Type

                For Each t In InterfacesAndBaseTypes
                    If x.Key Is t Then Return -1
                    If y.Key Is t Then Return 1
                Next

                Return 0
            End Function
        End Class

        ''' <summary>
        ''' Editing happens on the paired object itself, so no conversion back is supported.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New System.NotSupportedException()
        End Function

    End Class

    ''' <summary>
    ''' Expects the KeyValuePair items produced by TypeToInterfacesConverter and chooses a template
    ''' from the pair's type key.
    ''' </summary>
    Public Class TypeItemTemplateSelector : Inherits DataTemplateSelector

        Public Property SectorTemplate As DataTemplate
        Public Property IndustryTemplate As DataTemplate
        Public Property ExchangeTemplate As DataTemplate
        Public Property PercentageAvailabilityTemplate As DataTemplate
        Public Property GainLossTemplate As DataTemplate
        Public Property ExtremeParameterTemplate As DataTemplate
        Public Property LessGreaterTemplate As DataTemplate
        Public Property UpDownTemplate As DataTemplate
        Public Property MovingAverageTemplate As DataTemplate
        Public Property RelativeTimeSpanTemplate As DataTemplate
        Public Property RelativeTimePointTemplate As DataTemplate
        Public Property AbsoluteTimePointTemplate As DataTemplate
        Public Property StockDigitCriteriaDefinitionTemplate As DataTemplate
        Public Property DefaultTemplate As DataTemplate

        Public Overrides Function SelectTemplate(item As Object, container As System.Windows.DependencyObject) As System.Windows.DataTemplate
            Dim tp As KeyValuePair(Of Type, Object) = item
            Select Case tp.Key
                Case GetType(IGainLoss)
                    Return GainLossTemplate
                Case GetType(IPercentageAvailability)
                    Return PercentageAvailabilityTemplate
                Case GetType(IExtremeParameter)
                    Return ExtremeParameterTemplate
                Case GetType(ILessGreater)
                    Return LessGreaterTemplate
                Case GetType(IUpDown)
                    Return UpDownTemplate
                Case GetType(IMovingAverage)
                    Return MovingAverageTemplate
                Case GetType(IRelativeTimeSpan)
                    Return RelativeTimeSpanTemplate
                Case GetType(IRelativeTimePoint)
                    Return RelativeTimePointTemplate
                Case GetType(IAbsoluteTimePoint)
                    Return AbsoluteTimePointTemplate
                Case GetType(StockDigitCriteriaDefinition)
                    Return StockDigitCriteriaDefinitionTemplate
                Case GetType(ExchangeCriteria)
                    Return ExchangeTemplate
                Case GetType(SectorCriteria)
                    Return SectorTemplate
                Case GetType(IndustryCriteria)
                    Return IndustryTemplate
            End Select
            ' Any key not listed above, including a pair with no key, falls through to
            ' DefaultTemplate.
            Return DefaultTemplate
        End Function

    End Class


End Namespace
