Imports System.Windows
Imports System.Windows.Controls

Namespace FinanceCtrl
''' <summary>
'''    This Control returns the Valuetemplate if the Itemvalue is Not nothing. Oterwise it
'''    returns the nothingtemplate. It Is useful to e.g. omitt empty rows.
''' </summary>
''' <remarks></remarks>
Public Class ValueOrNullTemplateSelector
    Inherits DataTemplateSelector

    Public Property ValueTemplate As DataTemplate
    Public Property NothingTemplate As DataTemplate

    ''' <summary>
    ''' Only Nothing selects NothingTemplate. Empty strings or zero still get ValueTemplate. Either
    ''' property returns Nothing when left unset.
    ''' </summary>
    Public Overrides Function SelectTemplate(item As Object, container As System.Windows.DependencyObject) As DataTemplate
        If item IsNot Nothing Then
            Return Me.ValueTemplate
        Else
            Return Me.NothingTemplate
        End If
    End Function
End Class
End Namespace
