''' <summary>
''' Settings of the program, read from its configuration file.
''' </summary>
Public Module Parameters

    Public ReadOnly Property ApplicationID As String
        Get
            Return If(Configuration.ConfigurationManager.AppSettings("ApplicationID"), "")
        End Get
    End Property

End Module
