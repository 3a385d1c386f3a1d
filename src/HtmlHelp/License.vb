Namespace HelpSoft.HtmlHelp
    ''' <summary>
    ''' Stand-in for the maker's licence service, which can't be had: it always refuses, and no key,
    ''' setting or date makes it pass.
    ''' </summary>
    Public Class License
        Public Property IsShowReqLicense As Boolean = True
        Public ReadOnly Property licenseInfo As String = "The licence service can't be reached: this copy is not licensed."

        Public Function IsLicenseValid() As Boolean
            Return False
        End Function
    End Class
End Namespace
