' Stand-in for the maker's eBook books: a book is a row of dbCONF_BLOQ; creating it from its structure
' makes its header table (NUM_DOC, CVE_ENC, USUARIO, FHA_ALTA and the E fields) and, when the template
' has D fields, its detail table (idDet, NUM_DOC and the D fields); an existing table gets the
' fields it lacks.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
    Public Class CLS_Book
        Private ReadOnly m_Maestra As New DataLayer.CLS_MAESTRA

        Public Property ConnectionString As String
            Get
                Return m_Maestra.ConnectionString
            End Get
            Set(value As String)
                m_Maestra.ConnectionString = value
            End Set
        End Property

        ''' <summary>The book of that name, or Nothing.</summary>
        Public Function GetBook(name As String) As CLS_BookInfo
            Dim t = SqlHelper.ExecuteDatatable("SELECT CVE_BLOQ, DES_BLOQ FROM dbCONF_BLOQ WHERE DES_BLOQ = @book", ConnectionString, New Dictionary(Of String, Object) From {{"@book", name}})
            If t.Rows.Count = 0 Then Return Nothing
            Return New CLS_BookInfo With {.Id = CInt(t.Rows(0)(0)), .Name = CStr(t.Rows(0)(1))}
        End Function

        ''' <summary>Creates the book and its tables, or adds the fields its tables lack. Returns its Id.</summary>
        Public Function CreateBook(book As CLS_BookStructure) As Integer
            Dim name = book.Book.Name
            Dim fields = If(book.Template.Fields, New CLS_Template_Field_Collection)
            Dim detail = fields.Where(Function(f) f.SectionType = "D"c).ToList()
            If GetBook(name) Is Nothing Then
                SqlHelper.ExecuteNonQuery("INSERT INTO dbCONF_BLOQ (DES_BLOQ, TABLA_ENC, TABLA_DET, FOL_ACT) VALUES (@book, @enc, @det, 1)", ConnectionString,
                    New Dictionary(Of String, Object) From {{"@book", name}, {"@enc", name}, {"@det", If(detail.Count > 0, name & "_DET", Nothing)}})
            End If
            Table(m_Maestra.GetHeaderTableName(name), "NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO NVARCHAR(50), FHA_ALTA DATETIME", fields.Where(Function(f) f.SectionType <> "D"c))
            If detail.Count > 0 Then Table(m_Maestra.GetDetailTableName(name), "idDet INTEGER PRIMARY KEY, NUM_DOC INTEGER", detail)
            Return GetBook(name).Id
        End Function

        Private Sub Table(tableName As String, keys As String, fields As IEnumerable(Of CLS_Template_Fields))
            Dim existing As DataTable
            Try
                existing = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE 1 = 0", tableName), ConnectionString, Nothing)
            Catch ex As Exception
                SqlHelper.ExecuteNonQuery(String.Format("CREATE TABLE {0} ({1})", tableName, keys), ConnectionString)
                existing = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE 1 = 0", tableName), ConnectionString, Nothing)
            End Try
            For Each f In fields
                If existing.Columns.Contains(f.FieldName) Then Continue For
                SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD {1} {2}", tableName, f.FieldName, SqlType(f)), ConnectionString)
            Next
        End Sub

        Private Shared Function SqlType(f As CLS_Template_Fields) As String
            Select Case f.FieldType
                Case "FECHA" : Return "DATETIME"
                Case "NUMERO" : Return "FLOAT"
                Case "SINO" : Return "BIT"
                Case Else : Return String.Format("NVARCHAR({0})", If(f.Length > 0, f.Length, 250))
            End Select
        End Function
    End Class
End Namespace
