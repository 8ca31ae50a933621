' Stand-in for the download library's Culture: a language and country pair that the services
' answer in.
Namespace YahooManaged

    Public Class Culture

        Public ReadOnly Property Language As String
        Public ReadOnly Property Country As String
        Private ReadOnly mName As String

        Private Sub New(language As String, country As String, name As String)
            Me.Language = language
            Me.Country = country
            mName = name
        End Sub

        Public Overrides Function ToString() As String
            Return mName
        End Function

        Public Class DefaultCultures
            Public Shared ReadOnly Property Australia As New Culture("en", "AU", "Australia")
            Public Shared ReadOnly Property NewZealand As New Culture("en", "NZ", "New Zealand")
            Public Shared ReadOnly Property Germany As New Culture("de", "DE", "Germany")
            Public Shared ReadOnly Property France As New Culture("fr", "FR", "France")
            Public Shared ReadOnly Property Italy As New Culture("it", "IT", "Italy")
            Public Shared ReadOnly Property Spain As New Culture("es", "ES", "Spain")
            Public Shared ReadOnly Property Korea As New Culture("ko", "KR", "Korea")
            Public Shared ReadOnly Property UnitedKingdom As New Culture("en", "GB", "United Kingdom")
            Public Shared ReadOnly Property UnitedStates_English As New Culture("en", "US", "United States (English)")
            Public Shared ReadOnly Property UnitedStates_Spanish As New Culture("es", "US", "United States (Spanish)")
            Public Shared ReadOnly Property Canada_English As New Culture("en", "CA", "Canada (English)")

            ''' <summary>
            ''' This stub lists only eleven cultures; the library's list of default cultures is
            ''' longer.
            ''' </summary>
            Public Shared ReadOnly Property Items As Culture() = {Australia, NewZealand, Germany, France, Italy, Spain, Korea, UnitedKingdom, UnitedStates_English, UnitedStates_Spanish, Canada_English}
        End Class

    End Class

    ''' <summary>An ID that the finance downloads take.</summary>
    Public Interface IID
        ReadOnly Property ID As String
    End Interface

End Namespace
