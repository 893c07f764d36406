' Stand-in for the maker's eBook book entity as part 002 reads it: a book's actual folio (the next
' document number, FOL_ACT of dbCONF_BLOQ).
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
    Partial Public Class CLS_BookInfo
        Private m_ActualFolio As Integer?

        ''' <summary>The number the book gives its next document; read from the catalogue when not set.</summary>
        Public Property ActualFolio As Integer
            Get
                If Not m_ActualFolio.HasValue Then
                    Dim value = SqlHelper.ExecuteScalar("SELECT FOL_ACT FROM dbCONF_BLOQ WHERE CVE_BLOQ = @id", New DataLayer.CLS_MAESTRA().ConnectionString, New Dictionary(Of String, Object) From {{"@id", Id}})
                    m_ActualFolio = If(value Is Nothing OrElse IsDBNull(value), 1, Convert.ToInt32(value))
                End If
                Return m_ActualFolio.Value
            End Get
            Set(value As Integer)
                m_ActualFolio = value
            End Set
        End Property
    End Class
End Namespace
