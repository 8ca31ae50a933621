' Holds one process-wide list of absolute URI strings that LinkButton instances mark as visited.
Imports System.Collections.Generic

Class LinkButtonMng
    Public Shared Property LstAlreadyClicked As New List(Of String)
End Class
