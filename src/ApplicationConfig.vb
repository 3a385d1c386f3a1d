Namespace AppConfig.OneClickHelp
    ''' <summary>The application's settings: its configuration file and the language of its messages.</summary>
    Public Class ApplicationConfig
        Private ReadOnly m_configFile As String
        Public Language As String = "En"

        Public Sub New(ByVal configFile As String)
            m_configFile = configFile
        End Sub
    End Class
End Namespace
