''' <summary>
''' Names the two kinds of popup content, text or YouTube, valued 0 and 1.
''' </summary>
Public Enum PopupTypEnum
    Text = 0
    YouTube = 1
End Enum
