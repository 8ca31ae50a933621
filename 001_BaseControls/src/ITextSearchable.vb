''' <summary>
''' A search string that can be read and set on implementing types.
''' </summary>
Public Interface ITextSearchable
    Property SearchText As String
End Interface
