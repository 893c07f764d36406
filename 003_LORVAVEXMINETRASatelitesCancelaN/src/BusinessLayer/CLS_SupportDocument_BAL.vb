Imports System.IO
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' Supporting documents of a CFDI (book SupportDocument): each record holds the UUID, the
    ''' document's file name and a description; the file itself is attached to the Document field.
    ''' </summary>
    Public Class CLS_SupportDocument_BAL
        Public Const BookName As String = "SupportDocument"
        Private ReadOnly m_Maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA

        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Return Make(AssemblyName, BookName, "Documentos soporte de los comprobantes", "1.0.0.0", {"UUID", "CLAVE"}, {"Document", "ARCHIVO"}, {"Description", "TEXTO"})
        End Function

        ''' <summary>The records of the filter's Id and UUID (those given).</summary>
        Public Function FindBy(filter As CLS_SupportDocument_Info) As List(Of CLS_SupportDocument_Info)
            Dim sql = String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0 AND (@id = 0 OR NUM_DOC = @id) AND (@uuid IS NULL OR UUID = @uuid) ORDER BY NUM_DOC", m_Maestra.GetHeaderTableName(BookName))
            Dim table = SqlHelper.ExecuteDatatable(sql, m_Maestra.ConnectionString, New Dictionary(Of String, Object) From {{"@id", filter.Id}, {"@uuid", If(String.IsNullOrEmpty(filter.UUID), Nothing, filter.UUID)}})
            Return table.Rows.Cast(Of DataRow).Select(Function(r) New CLS_SupportDocument_Info With {.Id = CInt(r("NUM_DOC")), .UUID = r("UUID").ToString(), .Document = r("Document").ToString(), .Description = r("Description").ToString()}).ToList()
        End Function

        ''' <summary>Inserts (Id 0) or updates the record; returns its Id.</summary>
        Public Function Save(info As CLS_SupportDocument_Info) As Integer
            Dim values = New Dictionary(Of String, Object) From {{"@UUID", info.UUID}, {"@Document", info.Document}, {"@Description", info.Description}, {"@NUM_DOC", info.Id}}
            Dim table = m_Maestra.GetHeaderTableName(BookName)
            If info.Id = 0 Then
                Dim book = New Dictionary(Of String, Object) From {{"@book", BookName}}
                info.Id = Convert.ToInt32(SqlHelper.ExecuteScalar("SELECT FOL_ACT FROM dbCONF_BLOQ WHERE DES_BLOQ = @book", m_Maestra.ConnectionString, book))
                SqlHelper.ExecuteNonQuery("UPDATE dbCONF_BLOQ SET FOL_ACT = FOL_ACT + 1 WHERE DES_BLOQ = @book", m_Maestra.ConnectionString, book)
                values("@NUM_DOC") = info.Id
                values("@USUARIO") = If([GLOBAL].gUsuario Is Nothing, Nothing, [GLOBAL].gUsuario.Login)
                SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO {0} (NUM_DOC, CVE_ENC, USUARIO, UUID, Document, Description) VALUES (@NUM_DOC, @NUM_DOC, @USUARIO, @UUID, @Document, @Description)", table), m_Maestra.ConnectionString, values)
            Else
                SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET UUID = @UUID, Document = @Document, Description = @Description WHERE NUM_DOC = @NUM_DOC", table), m_Maestra.ConnectionString, values)
            End If
            Return info.Id
        End Function

        ''' <summary>Deletes the record and its file.</summary>
        Public Sub Delete(Id As Integer)
            Attachments().DeleteFile(BookId(), "E", Id, "Document")
            SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE NUM_DOC = @id", m_Maestra.GetHeaderTableName(BookName)), m_Maestra.ConnectionString, New Dictionary(Of String, Object) From {{"@id", Id}})
        End Sub

        ''' <summary>Keeps the file with the record, whose Document becomes the file's name; the document already attached to the record stays as it is.</summary>
        Public Sub UploadFile(Id As Integer, filePath As String)
            If filePath = Attachments().GetFileName(BookId(), "E", Id, "Document") Then Exit Sub
            Dim name = GetFileName(filePath)
            Attachments().SaveFile(BookId(), "E", Id, "Document", name, File.ReadAllBytes(filePath))
            SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET Document = @name WHERE NUM_DOC = @id", m_Maestra.GetHeaderTableName(BookName)), m_Maestra.ConnectionString, New Dictionary(Of String, Object) From {{"@name", name}, {"@id", Id}})
        End Sub

        ''' <summary>Writes the record's file to the target path.</summary>
        Public Sub DownloadFile(Id As Integer, targetPath As String)
            Dim data = Attachments().GetFileData(BookId(), "E", Id, "Document")
            If data Is Nothing Then Throw New Exception("El registro no contiene un documento cargado")
            PROCNASA.BusinessLayer.CLS_FileAccess.WriteFile(targetPath, data)
        End Sub

        Public Function GetFileName(document As String) As String
            Return Path.GetFileName(document)
        End Function

        Private Function BookId() As Integer
            Return New CLS_Book().GetBook(BookName).Id
        End Function

        Private Shared Function Attachments() As CLS_FileFieldAttachmentBAL
            Return New CLS_FileFieldAttachmentBAL
        End Function
    End Class
End Namespace
