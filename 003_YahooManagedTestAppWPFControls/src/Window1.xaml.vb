''' <summary>
''' Empty window. It holds no controls and no logic of its own.
''' </summary>
Public Class Window1


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub
End Class
