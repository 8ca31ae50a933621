Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Text box that takes numbers only: digits, one decimal separator, a leading minus sign and
''' the group separator that a formatted value shows.
''' </summary>
Public Class FormattedDigitBox
    Inherits TextBox

    Protected Overrides Sub OnPreviewTextInput(e As TextCompositionEventArgs)
        Dim newText As String = Me.Text.Remove(Me.SelectionStart, Me.SelectionLength).Insert(Me.SelectionStart, e.Text)
        Dim value As Double
        If Not (newText = "-" OrElse Double.TryParse(newText, Globalization.NumberStyles.Number, Globalization.CultureInfo.GetCultureInfo("en-US"), value)) Then
            e.Handled = True
        End If
        MyBase.OnPreviewTextInput(e)
    End Sub

End Class
