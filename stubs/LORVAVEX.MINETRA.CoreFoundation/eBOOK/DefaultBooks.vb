' Stand-in for the maker's eBook default books: the company's data (book "Compania", one row).
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks
    Public Class CLS_CompaniaInfo
        Public Property Rfc As String
        Public Property RazonSocial As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks
    Public Class CLS_CompaniaBAL
        Private Const BookName As String = "Compania"

        ''' <summary>The company's data, or Nothing while the book holds no row.</summary>
        Public Function GetCompaniaInfo() As CLS_CompaniaInfo
            Dim maestra As New DataLayer.CLS_MAESTRA
            Dim t = SqlHelper.ExecuteDatatable(String.Format("SELECT Rfc, RazonSocial FROM {0} WHERE NUM_DOC > 0 ORDER BY NUM_DOC", maestra.GetHeaderTableName(BookName)), maestra.ConnectionString)
            If t.Rows.Count = 0 Then Return Nothing
            Return New CLS_CompaniaInfo With {.Rfc = t.Rows(0)("Rfc").ToString(), .RazonSocial = t.Rows(0)("RazonSocial").ToString()}
        End Function

        Public Function GetCompanyInfoBookStructure(assemblyName As String) As CLS_BookStructure
            Return BookStructures.Make(assemblyName, BookName, "Datos de la empresa", {"Rfc", "TEXTO"}, {"RazonSocial", "TEXTO"})
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
    ''' <summary>A book structure from pairs of field name and type (E fields; "D:" before a name for detail).</summary>
    Public Module BookStructures
        Public Function Make(assemblyName As String, bookName As String, description As String, ParamArray fields As String()()) As CLS_BookStructure
            Dim collection As New CLS_Template_Field_Collection
            For Each f In fields
                Dim detail = f(0).StartsWith("D:")
                collection.Add(New CLS_Template_Fields With {.FieldName = f(0).Replace("D:", ""), .Description = f(0).Replace("D:", ""), .FieldType = f(1), .SectionType = If(detail, "D"c, "E"c)})
            Next
            Return New CLS_BookStructure(assemblyName, New CLS_BookInfo With {.Name = bookName, .Description = description}, "Book " & bookName, New CLS_Template With {.Version = "1.0.0.0", .Description = bookName, .Fields = collection})
        End Function
    End Module
End Namespace
