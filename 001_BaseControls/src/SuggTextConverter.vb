' Rebuilds an InlineCollection so that the parts of a text matching any word of a search string
' are shown in bold. The three bound values are the text, the search string and the collection to
' fill. The collection is changed in place, and Convert itself returns Nothing. Matching ignores
' case, each search word is looked for at every position, and overlapping hits merge into one bold
' run.
Imports System.Globalization.CultureInfo
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Collections.Generic

Public Class SuggTextConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' Guards against re-entry: a Convert call that arrives while another is running changes
    ''' nothing.
    ''' </summary>
    Private mIsConverting As Boolean = False
    ''' <summary>
    ''' Characters that split the search string into words; empty pieces are dropped, so a search
    ''' made only of separators gives no words.
    ''' </summary>
    Private mSplitChars() As Char = New Char() {" "c, "."c, ","c, ";"c, ":"c, "-"c, "_"c, "/"c, "\"c, "+"c, "*"c, "'"c, "@"c}

    Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        If mIsConverting = False Then
            mIsConverting = True
            If values(0) IsNot Nothing And values(1) IsNot Nothing And values(2) IsNot Nothing Then
                If TypeOf values(2) Is InlineCollection Then
                    Dim suggStr As String = values(1).ToString.ToLower
                    Dim searchWords() As String = suggStr.Split(mSplitChars, StringSplitOptions.RemoveEmptyEntries)

                    Dim setText As String = values(0).ToString
                    Dim setTextL As String = setText.ToLower
                    Dim inlines As InlineCollection = CType(values(2), InlineCollection)

                    If setTextL.Length > 0 And searchWords.Count > 0 Then
                        ' Maps a start position in the lowered text to the longest search word
                        ' found there.
                        Dim findIndexLen As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)
                        Dim match As Boolean = True
                        Dim colorIndexes(setTextL.Length - 1) As Boolean
                        For Each s As String In searchWords
                            For k As Integer = 0 To setTextL.Length - 1
                                ' A word is compared only where its first letter matches and it
                                ' fits before the end of the text, so every recorded span stays
                                ' inside colorIndexes.
                                If setTextL(k) = s(0) AndAlso setTextL.Length - k >= s.Length Then
                                    match = True
                                    For l As Integer = k To k + s.Length - 1
                                        If setTextL(l) <> s(l - k) Then
                                            match = False
                                            Exit For
                                        End If
                                    Next
                                    If match Then
                                        If findIndexLen.ContainsKey(k) Then
                                            If findIndexLen.Item(k) < s.Length Then findIndexLen.Item(k) = s.Length
                                        Else
                                            findIndexLen.Add(k, s.Length)
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        'fill the indexes wich have to be colored
                        For Each kvp As KeyValuePair(Of Integer, Integer) In findIndexLen
                            ' Spans from different words may overlap; setting flags merges them.
                            For i As Integer = kvp.Key To kvp.Key + kvp.Value - 1
                                colorIndexes(i) = True
                            Next
                        Next

                        'fill the array or inlines
                        inlines.Clear()
                        Dim colored As Boolean = False
                        Dim startIndex As Integer = 0
                        ' Walks the flags and opens a new Run at each switch between plain and
                        ' bold, first writing the finished text into the previous Run. For "Red
                        ' Apple" with search "app", positions 4 to 6 are flagged. A plain Run
                        ' starts at 0; at 4 it gets "Red " and a bold Run starts; at 7 that Run
                        ' gets "App" and a plain Run starts, which the tail step fills with "le".
                        For i As Integer = 0 To colorIndexes.Length - 1
                            If colorIndexes(i) Then
                                If colored = False Then
                                    ' When the text starts bold there is no earlier Run to close,
                                    ' so the bold Run is simply the first.
                                    If inlines.Count > 0 Then CType(inlines.ElementAtOrDefault(inlines.Count - 1), Run).Text = setText.Substring(startIndex, i - startIndex)
                                    inlines.Add(New Run() With {.FontWeight = FontWeights.Bold})
                                    startIndex = i
                                End If
                                colored = True
                            Else
                                If colored Then
                                    If inlines.Count > 0 Then CType(inlines.Last, Run).Text = setText.Substring(startIndex, i - startIndex)
                                    inlines.Add(New Run)
                                    startIndex = i
                                Else
                                    If inlines.Count = 0 Then
                                        inlines.Add(New Run)
                                        startIndex = i
                                    End If
                                End If
                                colored = False
                            End If
                        Next
                        ' The last open Run is never closed inside the loop, so it takes the rest
                        ' of the text from startIndex.
                        If startIndex <= setTextL.Length - 1 Then
                            If inlines.Count > 0 Then
                                CType(inlines.Last, Run).Text = setText.Substring(startIndex)
                            Else
                                inlines.Add(New Run() With {.Text = setText.Substring(startIndex)})
                                End If
                            End If
                        Else
                            ' No search word: the text is shown plain.
                            inlines.Clear()
                            ' Also reached for empty text, which leaves a single empty Run.
                            inlines.Add(New Run(setText))
                        End If
                End If
            End If
            mIsConverting = False
            End If
        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotSupportedException("ConvertBack is not supported.")
    End Function
End Class
