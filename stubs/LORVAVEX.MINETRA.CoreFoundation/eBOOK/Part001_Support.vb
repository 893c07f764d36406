' Stand-in for the maker's eBook services part 001 calls: attached files (table FileAttach), the
' log (table Bitacora), the user's AuditaNET permissions (table AuditaNETPermisos: permission 0 is
' "Clientes") and the help catalogue (table dbAYUDAS: a help's description, query and key column).
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
    Public Class CLS_FileAttachInfo
        Public Property Id As Integer
        Public Property FileName As String
        Public Property FileData As Byte()
    End Class

    ''' <summary>One help of the catalogue: its description (key), the query that lists the choices and the column returned.</summary>
    Public Class CLS_TabEstInfo
        Public Property Id As Integer
        Public Property Description As String
        Public Property Query As String
        Public Property KeyField As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
    Public Class CLS_FileAttach
        ''' <summary>The attached file with that Id (its data only when asked), or Nothing.</summary>
        Public Function GetFileAttach(Id As Integer, WithData As Boolean) As EntityObjects.CLS_FileAttachInfo
            Dim table = SqlHelper.ExecuteDatatable("SELECT ID, NOMBRE, DATOS FROM FileAttach WHERE ID = @Id", [GLOBAL].CONFIG.SystemConnectionString, New Dictionary(Of String, Object) From {{"@Id", Id}})
            If table.Rows.Count = 0 Then Return Nothing
            Dim row = table.Rows(0)
            Return New EntityObjects.CLS_FileAttachInfo With {.Id = Convert.ToInt32(row(0)), .FileName = row(1).ToString(), .FileData = If(WithData AndAlso Not IsDBNull(row(2)), CType(row(2), Byte()), Nothing)}
        End Function
    End Class

    Public Class CLS_BitacoraBAL
        Public Shared Sub PushBitacora(Titulo As String, Archivo As String, Detalle As String, IdDocumento As Integer, Resultado As String, Origen As String, Observaciones As String)
            SqlHelper.ExecuteNonQuery("INSERT INTO Bitacora (Fecha, Usuario, Modulo, Titulo, Archivo, Detalle, IdDocumento, Resultado, Origen, Observaciones) VALUES (@Fecha, @Usuario, 'eBook', @Titulo, @Archivo, @Detalle, @IdDocumento, @Resultado, @Origen, @Observaciones)",
                [GLOBAL].CONFIG.CONN_STRING_BOOK, New Dictionary(Of String, Object) From {{"@Fecha", Now}, {"@Usuario", If([GLOBAL].gUsuario Is Nothing, Nothing, [GLOBAL].gUsuario.Login)}, {"@Titulo", Titulo}, {"@Archivo", Archivo},
                {"@Detalle", Detalle}, {"@IdDocumento", IdDocumento}, {"@Resultado", Resultado}, {"@Origen", Origen}, {"@Observaciones", Observaciones}})
        End Sub
    End Class

    ''' <summary>A user's permissions, by number.</summary>
    Public Class CLS_PERMISOS
        Private ReadOnly m_Granted As HashSet(Of Integer)
        Public Sub New(granted As IEnumerable(Of Integer))
            m_Granted = New HashSet(Of Integer)(granted)
        End Sub
        Default Public ReadOnly Property Item(Permiso As Integer) As Boolean
            Get
                Return m_Granted.Contains(Permiso)
            End Get
        End Property
    End Class

    Public Class CLS_PermissionBAL
        ''' <summary>The AuditaNET permissions granted to the user logged in.</summary>
        Public Function GetUserPermissionsOverAuditaNet() As CLS_PERMISOS
            Dim table = SqlHelper.ExecuteDatatable("SELECT PERMISO FROM AuditaNETPermisos WHERE LOGIN = @Login AND PERMITIDO <> 0", [GLOBAL].CONFIG.CONN_STRING_BOOK,
                                                   New Dictionary(Of String, Object) From {{"@Login", If([GLOBAL].gUsuario Is Nothing, "", [GLOBAL].gUsuario.Login)}})
            Return New CLS_PERMISOS(table.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToInt32(r(0))))
        End Function
    End Class

    Public Class CLS_HELP
        ''' <summary>The helps whose description equals the filter's.</summary>
        Public Function FindBy(Filter As EntityObjects.CLS_TabEstInfo) As List(Of EntityObjects.CLS_TabEstInfo)
            Dim table = SqlHelper.ExecuteDatatable("SELECT ID, DESCRIPCION, CONSULTA, CAMPO_CLAVE FROM dbAYUDAS WHERE DESCRIPCION = @Descripcion", [GLOBAL].CONFIG.CONN_STRING_BOOK,
                                                   New Dictionary(Of String, Object) From {{"@Descripcion", Filter.Description}})
            Return table.Rows.Cast(Of DataRow)().Select(Function(r) New EntityObjects.CLS_TabEstInfo With {.Id = Convert.ToInt32(r(0)), .Description = r(1).ToString(), .Query = r(2).ToString(), .KeyField = r(3).ToString()}).ToList()
        End Function

        ''' <summary>The choices a help lists: its query run on the book database.</summary>
        Public Function GetChoices(Help As EntityObjects.CLS_TabEstInfo) As DataTable
            Return SqlHelper.ExecuteDatatable(Help.Query, [GLOBAL].CONFIG.CONN_STRING_BOOK)
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
    Partial Public Class CLS_Book
        ''' <summary>True when the book is in the catalogue (dbCONF_BLOQ) of the database in force.</summary>
        Public Function ChkifBookExists(name As String) As Boolean
            Return GetBook(name) IsNot Nothing
        End Function
    End Class
End Namespace
