Namespace EntityObjects
    ''' <summary>An e.firma (FIEL): Id is NUM_DOC of book Aud_FielTemporal; the .cer and .key are the files attached to RutaCertificado and RutaKey.</summary>
    Public Class CLS_FielTemporalInfo
        Public Property Id As Integer
        Public Property RFC As String
        ''' <summary>The password of the private key.</summary>
        Public Property ClavePrivada As String
        Public Property RutaCertificado As String
        Public Property RutaKey As String
    End Class
End Namespace
