' Stand-in for the maker's Estuder client configuration: the mail login of the company (table
' EstuderConfig of the book database), or Nothing when none is saved.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
    Public Class CLS_EstuderConfigurationInfo
        Public Property SmtpLogin As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
    Public Class CLS_ClientConfiguration
        Public Function GetConfig() As EntityObjects.CLS_EstuderConfigurationInfo
            Dim table = SqlHelper.ExecuteDatatable("SELECT SmtpLogin FROM EstuderConfig", [GLOBAL].CONFIG.CONN_STRING_BOOK)
            If table.Rows.Count = 0 Then Return Nothing
            Return New EntityObjects.CLS_EstuderConfigurationInfo With {.SmtpLogin = If(IsDBNull(table.Rows(0)(0)), Nothing, table.Rows(0)(0).ToString())}
        End Function
    End Class
End Namespace
