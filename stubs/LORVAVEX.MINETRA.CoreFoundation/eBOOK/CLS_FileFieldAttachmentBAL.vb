' Stand-in for the maker's eBook file fields: a file attached to a field of a book's document is a
' row of dbFILEATTACH (book, section, document, field, file name, contents) in the book database.
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
    Public Class CLS_FileFieldAttachmentBAL
        Private ReadOnly m_Maestra As New DataLayer.CLS_MAESTRA

        Public Property ConnectionString As String
            Get
                Return m_Maestra.ConnectionString
            End Get
            Set(value As String)
                m_Maestra.ConnectionString = value
            End Set
        End Property

        Public Function GetFileName(bookId As Integer, section As String, documentId As Integer, field As String) As String
            Return CStr(Find(bookId, section, documentId, field)?("NOMBRE"))
        End Function

        Public Function GetFileData(bookId As Integer, section As String, documentId As Integer, field As String) As Byte()
            Return CType(Find(bookId, section, documentId, field)?("DATOS"), Byte())
        End Function

        ''' <summary>Attaches a file to the field, replacing the one it held.</summary>
        Public Sub SaveFile(bookId As Integer, section As String, documentId As Integer, field As String, fileName As String, data As Byte())
            DeleteFile(bookId, section, documentId, field)
            SqlHelper.ExecuteNonQuery("INSERT INTO dbFILEATTACH (CVE_BLOQ, SECCION, NUM_DOC, CAMPO, NOMBRE, DATOS) VALUES (@book, @section, @doc, @field, @name, @data)", ConnectionString,
                Key(bookId, section, documentId, field, New Dictionary(Of String, Object) From {{"@name", fileName}, {"@data", data}}))
        End Sub

        Public Sub DeleteFile(bookId As Integer, section As String, documentId As Integer, field As String)
            SqlHelper.ExecuteNonQuery("DELETE FROM dbFILEATTACH WHERE CVE_BLOQ = @book AND SECCION = @section AND NUM_DOC = @doc AND CAMPO = @field", ConnectionString, Key(bookId, section, documentId, field))
        End Sub

        Private Function Find(bookId As Integer, section As String, documentId As Integer, field As String) As DataRow
            Dim t = SqlHelper.ExecuteDatatable("SELECT NOMBRE, DATOS FROM dbFILEATTACH WHERE CVE_BLOQ = @book AND SECCION = @section AND NUM_DOC = @doc AND CAMPO = @field", ConnectionString, Key(bookId, section, documentId, field))
            Return If(t.Rows.Count = 0, Nothing, t.Rows(0))
        End Function

        Private Shared Function Key(bookId As Integer, section As String, documentId As Integer, field As String, Optional more As Dictionary(Of String, Object) = Nothing) As Dictionary(Of String, Object)
            Dim values = If(more, New Dictionary(Of String, Object))
            values("@book") = bookId : values("@section") = section : values("@doc") = documentId : values("@field") = field
            Return values
        End Function
    End Class
End Namespace
