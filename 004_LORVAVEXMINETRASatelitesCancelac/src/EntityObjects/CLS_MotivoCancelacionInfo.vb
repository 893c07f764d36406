' Holds a cancellation reason's key and description, with the column names
' CLS_MotivoCancelacionDAL uses for them.
Namespace EntityObjects
	Public Class CLS_MotivoCancelacionInfo
		Public Property Clave As String
		Public Property Descripcion As String

		Public Class FieldName
			Public Const Clave As String = "Clave"
            Public Const Descripcion As String = "Descripcion"
        End Class
    End Class
End Namespace
