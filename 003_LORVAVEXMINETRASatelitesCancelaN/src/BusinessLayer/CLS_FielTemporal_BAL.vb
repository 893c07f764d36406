Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects

Namespace BusinessLayer
    ''' <summary>The e.firma (FIEL) kept in book Aud_FielTemporal: RFC, key password and, attached, its .cer and .key.</summary>
    Public Class CLS_FielTemporal_BAL
        Private Const BookName As String = "Aud_FielTemporal"
        Private ReadOnly m_Maestra As CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA

        Public Sub New(ConnectionString As String)
            m_Maestra = New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}
        End Sub

        ''' <summary>The FIEL configured, or Nothing when there is none.</summary>
        Public ReadOnly Property GetFielInfo As CLS_FielTemporalInfo
            Get
                Dim table = m_Maestra.GetHeaderTableName(BookName)
                If String.IsNullOrEmpty(table) Then Return Nothing
                Dim rows = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0 ORDER BY NUM_DOC DESC", table), m_Maestra.ConnectionString)
                If rows.Rows.Count = 0 Then Return Nothing
                Dim r = rows.Rows(0)
                Return New CLS_FielTemporalInfo With {.Id = CInt(r("NUM_DOC")), .RFC = r("RFC").ToString(), .ClavePrivada = r("ClavePrivada").ToString(), .RutaCertificado = r("RutaCertificado").ToString(), .RutaKey = r("RutaKey").ToString()}
            End Get
        End Property
    End Class
End Namespace
