''' <summary>
''' Represents a control which can download data from the internet. 
''' </summary>
Public Interface IDownloadable

    ''' <summary>
    ''' Gets whether the download process is actual.
    ''' </summary>
    ReadOnly Property IsActual As Boolean

    ''' <summary>
    ''' Downloads data from the internet.
    ''' </summary>
    Sub Download()

End Interface
