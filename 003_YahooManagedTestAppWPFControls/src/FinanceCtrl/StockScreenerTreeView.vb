Imports BaseControls

Namespace FinanceCtrl

    ''' <summary>
    ''' A tree view whose drags start automatically and carry only StockCriteriaDefinition objects,
    ''' each built fresh from a dragged criteria Type.
    ''' </summary>
    Public Class StockScreenerTreeView : Inherits DragableTreeView

        ''' <summary>
        ''' Registered without property metadata, so SubItemTemplate defaults to Nothing and has no
        ''' change callback.
        ''' </summary>
        Public Shared ReadOnly SubItemTemplateProperty As System.Windows.DependencyProperty =
            System.Windows.DependencyProperty.Register("SubItemTemplate", GetType(System.Windows.DataTemplate), GetType(StockScreenerTreeView))

        Public Property SubItemTemplate As System.Windows.DataTemplate
            Get
                ' The wrapper only forwards to the dependency property; bindings and styles set
                ' the value without going through these accessors.
                Return GetValue(SubItemTemplateProperty)
            End Get
            Set(value As System.Windows.DataTemplate)
                SetValue(SubItemTemplateProperty, value)
            End Set
        End Property

        Public Sub New()
            MyBase.New()
            ' Set in the constructor so each instance starts with automatic dragging on.
            Me.AllowAutoDrag = True
        End Sub

        ''' <summary>
        ''' Replaces the dragged Type with a new instance so drop targets receive a
        ''' StockCriteriaDefinition. Any other payload cancels the drag. The base handler runs in
        ''' every case, cancelled or not.
        ''' </summary>
        Protected Overrides Sub OnDoingDragDrop(e As BaseControls.DragDropStartEventArgs)
            ' The non-short-circuit And still evaluates TypeOf on Nothing, which gives False, so a
            ' Nothing payload falls to the outer Else.
            If Not e.Data Is Nothing And TypeOf e.Data Is Type Then
                Dim t As Type = e.Data
                If t.IsClass Then
                    ' A matching class type is instantiated on each drag; any other class type is
                    ' built and then dropped.
                    Dim obj As Object = Activator.CreateInstance(t)
                    If Not obj Is Nothing AndAlso TypeOf obj Is MaasOne.YahooManaged.Finance.Screener.StockCriterias.StockCriteriaDefinition Then
                        e.Data = obj
                    Else
                        e.Cancel = True
                    End If
                Else
                    e.Cancel = True
                End If
            Else
                e.Cancel = True
            End If
            MyBase.OnDoingDragDrop(e)
        End Sub

    End Class

End Namespace
