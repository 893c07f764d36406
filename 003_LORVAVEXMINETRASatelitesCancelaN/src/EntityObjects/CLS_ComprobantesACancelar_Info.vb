' Holds one document's emission and stamping dates, series, folio, RFCs, UUID and total, alongside
' its cancellation state, acknowledgement and notes, with a FieldName constant naming each
' property.
Namespace EntityObjects

    Public Class CLS_ComprobantesACancelar_Info
        Public Property Id As Integer
        ''' <summary>
        ''' Unset Date properties hold Date.MinValue rather than Nothing, because Date is a value
        ''' type.
        ''' </summary>
        Public Property FechaEmision As Date
        Public Property FechaTimbrado As Date

        Public Property Serie As String
        Public Property Folio As String
        Public Property RFCEmisor As String
        Public Property RFCReceptor As String
        Public Property UUID As String
        ''' <summary>
        ''' Total is a Double, so it is 0 until it is assigned.
        ''' </summary>
        Public Property Total As Double
        ''' <summary>
        ''' Cancelado is a Boolean, while Estatus, EsCancelable and EstatusCancelacion are free
        ''' strings whose allowed values this type does not restrict.
        ''' </summary>
        Public Property Cancelado As Boolean
        Public Property Estatus As String
        Public Property EsCancelable As String
        Public Property EstatusCancelacion As String
        Public Property Acuse As String
        Public Property Observaciones As String
        Public Property MotivoSAT As String
        Public Property FolioSustitucion As String

        Public Class FieldName
            ''' <summary>
            ''' Id maps to "NUM_DOC"; every other constant here equals its property's name.
            ''' </summary>
            Public Const Id As String = "NUM_DOC"
            Public Const FechaEmision As String = "FechaEmision"
            Public Const FechaTimbrado As String = "FechaTimbrado"
            Public Const Serie As String = "Serie"
            Public Const Folio As String = "Folio"
            Public Const RFCEmisor As String = "RFCEmisor"
            Public Const RFCReceptor As String = "RFCReceptor"
            Public Const UUID As String = "UUID"
            Public Const Total As String = "Total"
            Public Const Cancelado As String = "Cancelado"
            Public Const Estatus As String = "Estatus"
            Public Const EsCancelable As String = "EsCancelable"
            Public Const EstatusCancelacion As String = "EstatusCancelacion"
            Public Const Acuse As String = "Acuse"
            Public Const Observaciones As String = "Observaciones"
            Public Const MotivoSAT As String = "MotivoSAT"
            Public Const FolioSustitucion As String = "FolioSustitucion"
        End Class
    End Class

End Namespace
