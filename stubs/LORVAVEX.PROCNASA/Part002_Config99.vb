' Stand-in for the maker's PROCNASA settings (CLS_Config99) as part 002 uses them: the server, user
' and password of the Estuder and password databases, which the screens set when they switch project.
Namespace LORVAVEX.PROCNASA.BusinessLayer
    Partial Public Class CLS_Config99
        Public Property ServerEstuder As String
        Public Property UsernameEstuder As String
        Public Property PasswordEstuder As String
        Public Property ServerPassword As String
        Public Property UsernamePassword As String
        Public Property PasswordPassword As String
    End Class
End Namespace
