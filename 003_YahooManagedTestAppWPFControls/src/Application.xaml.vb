''' <summary>
''' The program's start: opens Window1.
''' </summary>
Class Application

End Class
