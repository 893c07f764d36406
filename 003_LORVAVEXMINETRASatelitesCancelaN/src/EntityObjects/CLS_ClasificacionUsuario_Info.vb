' Holds a classification record with its key and label, plus detail rows of users, and the string
' names that match each property.
Namespace EntityObjects

    Public Class CLS_ClasificacionUsuario_Info
        Public Property Id As Integer
        Public Property Clave As String
        Public Property Clasificacion As String
        Public Property Usuarios As List(Of DetailsInfo)

        ''' <summary>
        ''' Id's name is "NUM_DOC", not "Id"; the nested Details names pair with DetailsInfo in the
        ''' same way.
        ''' </summary>
        Public Class FieldName
            Public Const Id As String = "NUM_DOC"
            Public Const Clave As String = "Clave"
            Public Const Clasificacion As String = "Clasificacion"
            Public Class Details
                Public Const Id As String = "idDet"
                Public Const Usuario_ As String = "Usuario_"
            End Class
        End Class

        Public Class DetailsInfo
            Public Property Id As Integer
            Public Property Usuario_ As String
        End Class
    End Class

End Namespace
