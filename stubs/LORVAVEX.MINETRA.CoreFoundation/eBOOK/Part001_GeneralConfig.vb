' Stand-in for Facturak's general configuration as part 001 reads it: the PAC for status queries,
' the PAC login and the Guardata project that holds the CFDIs (columns of the same names).
Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak
    Partial Public Class CLS_GeneralConfigInfo
        Public Property PSECFDIconsultas As ePSECFDI
        Public Property UserName As String
        Public Property Password As String
        Public Property IdGuardataProject As Integer
    End Class
End Namespace
