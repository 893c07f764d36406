' Passes a catalog table and its book name to CLS_CatalogoSAT_DAL.SaveCatalog, returning its
' result and prefixing any error message with "SaveCatalog".
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.DataLayer

Namespace BusinessLayer
Public Class CLS_CatalogoSAT_BAL

    Dim CatalogoDAL As New CLS_CatalogoSAT_DAL


    Public Function SaveCatalog(ByVal BookName As String, ByVal tb As DataTable) As Integer
        Try
            Return CatalogoDAL.SaveCatalog(BookName, tb)
        Catch ex As Exception
            Throw New Exception(String.Format("SaveCatalog: {0}", ex.Message))
        End Try
    End Function

End Class
End Namespace
