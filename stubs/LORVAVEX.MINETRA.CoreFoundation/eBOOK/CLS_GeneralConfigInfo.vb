' Stand-in for Facturak's general configuration entity, kept by CoreFoundation's eBook: whether CFDIs
' go to production, the CFDI version and the PAC in use (book "GeneralConfig", read by Facturak's
' CLS_GeneralConfigBAL).
Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak
    Public Class CLS_GeneralConfigInfo
        Public Enum eCFDVersion
            CFDI_v32_0 = 32
            CFDI_v33_0 = 33
            VERSION_CFDI33 = 33
            CFDI_v40_0 = 40
        End Enum

        Public Enum ePSECFDI
            NO_DEFINIDO = 0
            INVOICEONE
            EDICOM
            EDICOM_NOMINA
            COMERCIODIGITAL
            KONESH
            KRFI
            PACBOOK_NOMINA
        End Enum

        Public Property CFDIEnProduccion As Boolean
        Public Property CFDVersion As eCFDVersion = eCFDVersion.CFDI_v40_0
        Public Property PSECFDI As ePSECFDI
    End Class
End Namespace
