' Stand-in for the maker's Chk_Net projects and licence service as part 001 calls them: a project's
' servers and users (read from Projects.sys like its other fields) and the licence service, which
' here is never active and knows no project.
Namespace LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects
    Partial Public Class CLS_ProjectInfo
        Public Property EbookServer As String
        Public Property EbookUser As String
        Public Property EbookPassword As String
        Public Property EstuderServer As String
        Public Property EstuderUser As String
        Public Property EstuderPassword As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer
    ''' <summary>The licence service: it can't be reached here, so it is inactive and refuses every request (it knows no project).</summary>
    Partial Public Class CLS_LicenseServiceProxy
        Public Function LicenseServiceActive() As Boolean
            Return False
        End Function

        Public Function GetProject(id As Integer) As CHK_NET.EntityObjects.CLS_ProjectInfo
            Return Nothing
        End Function
    End Class
End Namespace
