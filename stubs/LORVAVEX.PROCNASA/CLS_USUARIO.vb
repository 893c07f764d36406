' Stand-in for the maker's PROCNASA user class: users are the rows of table dbUSUARIOS
' (LOGIN, PASSWORD, INICIALES, NOMBRE, EMAIL) in the password database (CONFIG.PassConnectionString).
Namespace LORVAVEX.PROCNASA.Classes
    Public Class CLS_USUARIO
        Public Property Login As String
        Public Property Iniciales As String
        Public Property Nombre As String
        Public Property Email As String
        Public Property Password As String

        Public Shared Function ExistUsuario_(login As String, password As String) As Boolean
            Dim found = DataAccess.SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM dbUSUARIOS WHERE LOGIN = @login AND PASSWORD = @password",
                [GLOBAL].CONFIG.PassConnectionString, New Dictionary(Of String, Object) From {{"@login", login}, {"@password", password}})
            Return Convert.ToInt32(found) > 0
        End Function

        Public Shared Function GetUsuaurioByLogin_(login As String) As CLS_USUARIO
            Dim table = DataAccess.SqlHelper.ExecuteDatatable("SELECT LOGIN, PASSWORD, INICIALES, NOMBRE, EMAIL FROM dbUSUARIOS WHERE LOGIN = @login",
                [GLOBAL].CONFIG.PassConnectionString, New Dictionary(Of String, Object) From {{"@login", login}})
            If table.Rows.Count = 0 Then Return Nothing
            Dim row = table.Rows(0)
            Return New CLS_USUARIO With {.Login = row("LOGIN").ToString(), .Password = row("PASSWORD").ToString(), .Iniciales = row("INICIALES").ToString(), .Nombre = row("NOMBRE").ToString(), .Email = row("EMAIL").ToString()}
        End Function
    End Class
End Namespace
