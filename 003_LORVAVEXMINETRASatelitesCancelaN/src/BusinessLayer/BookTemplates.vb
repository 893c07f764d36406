Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Namespace BusinessLayer
    ''' <summary>Book structure of a book of this module from its header fields (name, type) and detail fields ("D:" before the name).</summary>
    Friend Module BookTemplates
        Public Function Make(assemblyName As String, bookName As String, description As String, version As String, ParamArray fields As String()()) As CLS_BookStructure
            Dim collection As New CLS_Template_Field_Collection
            For i = 0 To fields.Length - 1
                Dim detail = fields(i)(0).StartsWith("D:")
                Dim name = fields(i)(0).Replace("D:", "")
                collection.Add(New CLS_Template_Fields With {.Description = name, .FieldName = name, .FieldType = fields(i)(1), .SectionType = If(detail, "D"c, "E"c),
                               .Coord_X = 5, .Coord_Y = 5 + 21 * i, .Width = 112, .TabIndex = i, .Length = If(fields(i)(1) = "TEXTO", 500, 0)})
            Next
            Dim book As New CLS_BookInfo With {.Name = bookName, .Description = description, .Status = CLS_BookInfo.eStatus.NotSet}
            Return New CLS_BookStructure(assemblyName, book, String.Format("Book {0}", bookName), New CLS_Template With {.Version = version, .Description = bookName, .Fields = collection})
        End Function
    End Module

    ''' <summary>Book of the user classifications (CLS_ClasificacionUsuario_Info): a key, its name and its users.</summary>
    Public Class CLS_ClasificacionUsuario_BAL
        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Return Make(AssemblyName, "ClasificacionUsuario", "Clasificación de usuarios", "1.0.0.0", {"Clave", "CLAVE"}, {"Clasificacion", "TEXTO"}, {"D:Usuario_", "TEXTO"})
        End Function
    End Class

    ''' <summary>Book of the custom web services the module calls: a key and its address.</summary>
    Public Class CLS_WebServiceConfig_BAL
        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Return Make(AssemblyName, "WebServiceConfig", "Servicios web personalizados", "1.0.0.0", {"Clave", "CLAVE"}, {"Url", "TEXTO"})
        End Function
    End Class
End Namespace
