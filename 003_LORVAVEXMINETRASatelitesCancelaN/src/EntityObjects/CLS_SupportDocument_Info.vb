' Holds a document string and description tied to a UUID and an integer Id, whose FieldNames key
' is "NUM_DOC"; the other types name this class FieldName, singular.
Namespace EntityObjects
    Public Class CLS_SupportDocument_Info

        Public Property Id As Integer
        Public Property UUID As String
        Public Property Document As String
        Public Property Description As String

        Public Class FieldNames

            Public Const Id As String = "NUM_DOC"
            Public Const UUID As String = "UUID"
            Public Const Document As String = "Document"
            Public Const Description As String = "Description"
        End Class
    End Class

End Namespace
