' Stand-in for the maker's PROCNASA server client: the answer an option gives to the outside server.
Namespace LORVAVEX.PROCNASA.BusinessLayer
    Public Class CLS_ServerZeroClient
        Public Class Response
            Public Property OK As Boolean
            Public Property Description As String
            Public Property Data As String
        End Class
    End Class
End Namespace
