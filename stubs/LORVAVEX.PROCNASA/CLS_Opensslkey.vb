' Stand-in for the maker's PROCNASA key helper: opens a SAT private key (.key, PKCS#8 encrypted with
' its password) and signs text with SHA-256/RSA, through the Portable.BouncyCastle package. The
' signature is returned in Base64.
Imports System.IO
Imports System.Text
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security

Namespace LORVAVEX.PROCNASA.BusinessLayer
    Public Class CLS_Opensslkey
        Public Function SignString(keyFile As String, password As String, text As String) As String
            Dim key = PrivateKeyFactory.DecryptKey(password.ToCharArray(), File.ReadAllBytes(keyFile))
            Dim signer = SignerUtilities.GetSigner("SHA256withRSA")
            signer.Init(True, key)
            Dim data = Encoding.UTF8.GetBytes(text)
            signer.BlockUpdate(data, 0, data.Length)
            Return Convert.ToBase64String(signer.GenerateSignature())
        End Function
    End Class
End Namespace
