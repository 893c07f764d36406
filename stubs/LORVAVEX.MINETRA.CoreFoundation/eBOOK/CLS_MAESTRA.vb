' Stand-in for the maker's eBook book catalogue: each book is a row of dbCONF_BLOQ in the book
' database (DES_BLOQ = book name, TABLA_ENC / TABLA_DET = its header and detail tables, FOL_ACT =
' next document number).
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
    Public Class CLS_MAESTRA
        Private m_ConnectionString As String

        ''' <summary>The book database of the settings in force unless one is given.</summary>
        Public Property ConnectionString As String
            Get
                If String.IsNullOrEmpty(m_ConnectionString) AndAlso [GLOBAL].CONFIG IsNot Nothing Then Return [GLOBAL].CONFIG.CONN_STRING_BOOK
                Return m_ConnectionString
            End Get
            Set(value As String)
                m_ConnectionString = value
            End Set
        End Property

        ''' <summary>The header table of a book, or an empty string when the book doesn't exist.</summary>
        Public Function GetHeaderTableName(bookName As String) As String
            Return TableName(bookName, "TABLA_ENC")
        End Function

        Public Function GetDetailTableName(bookName As String) As String
            Return TableName(bookName, "TABLA_DET")
        End Function

        Private Function TableName(bookName As String, column As String) As String
            Dim value = SqlHelper.ExecuteScalar(String.Format("SELECT {0} FROM dbCONF_BLOQ WHERE DES_BLOQ = @book", column), ConnectionString,
                                                New Dictionary(Of String, Object) From {{"@book", bookName}})
            Return If(value Is Nothing OrElse IsDBNull(value), String.Empty, value.ToString())
        End Function
    End Class
End Namespace
