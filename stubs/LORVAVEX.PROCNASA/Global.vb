' Stand-in for the maker's PROCNASA globals: the settings in force and the user logged in.
Namespace LORVAVEX.PROCNASA
    Public Class [GLOBAL]
        Public Shared Property CONFIG As BusinessLayer.CLS_Config99
        Public Shared Property gUsuario As Classes.CLS_USUARIO
    End Class
End Namespace
