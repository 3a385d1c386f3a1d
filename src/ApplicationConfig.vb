Namespace AppConfig.OneClickHelp
    ''' <summary>The application's settings: the language of its messages.</summary>
    Public Class ApplicationConfig
        Public Language As String = "En"

        Public Sub New(ByVal configFile As String)
        End Sub
    End Class
End Namespace
