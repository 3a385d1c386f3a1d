''' <summary>The engine's messages in English.</summary>
Public Class StringsEn
    ''' <summary>
    ''' Starts with a space, so it can follow a number directly.
    ''' </summary>
    Public secounds As String = " s."
    ''' <summary>
    ''' The limit appears only in this text.
    ''' </summary>
    Public WordOpened1 As String = "The document is larger than 512 KB, the most that an unlicensed copy converts."
    Public WordOpened2 As String = "The HTML file is larger than an unlicensed copy converts."
    Public isKillWord As String = "Close the document in Word and start again."
    ''' <summary>
    ''' Starts with a space, so it can follow a document name directly.
    ''' </summary>
    Public WordOpened As String = " is open in Word"
End Class

''' <summary>The engine's error texts in English.</summary>
Public Class ErrorsEn
    Public Word2Html_1 As String = "The project folder could not be made."
    Public Word2Html_2 As String = "Word could not be started."
End Class
