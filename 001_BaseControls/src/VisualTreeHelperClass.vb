' Finds the nearest element of a requested type in the WPF visual tree, searching either upward
' through parents or downward through children.
Imports System.Windows
Imports System.Windows.Media

Public Class VisualTreeHelperClass
    ''' <summary>
    ''' Returns current itself when it matches already. Returns Nothing for a null start or when no
    ''' ancestor matches.
    ''' </summary>
    Shared Function FindAncestor(Of AT As DependencyObject)(ByVal current As DependencyObject) As AT
        If current IsNot Nothing Then
            Do
                If TypeOf current Is AT Then
                    Return CType(current, AT)
                End If
                current = VisualTreeHelper.GetParent(current)
            Loop While current IsNot Nothing
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches depth-first in child index order, including current itself. The first match wins,
    ''' so a deep match under child 0 beats a shallow one under child 1.
    ''' </summary>
    Shared Function FindChild(Of CT As DependencyObject)(ByVal current As DependencyObject) As CT
        If TypeOf current Is CT Then
            Return CType(current, CT)
        End If

        Dim lCount As Integer = VisualTreeHelper.GetChildrenCount(current)
        If lCount > 0 Then
            For i As Integer = 0 To lCount - 1
                Dim found = FindChild(Of CT)(VisualTreeHelper.GetChild(current, i))
                If found IsNot Nothing Then Return found
            Next
        End If

        Return Nothing
    End Function
End Class
