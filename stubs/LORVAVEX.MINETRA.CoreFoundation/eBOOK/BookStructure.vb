' Stand-in for the maker's eBook book descriptions: a book, its template and its fields, and the
' structure a module hands to the structure check.
Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
    Public Class CLS_BookInfo
        Public Enum eStatus
            NotSet
        End Enum
        Public Property Id As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property Status As eStatus
    End Class

    Public Class CLS_Template_Fields
        Public Property Description As String
        ''' <summary>E for the header, D for the detail.</summary>
        Public Property SectionType As Char = "E"c
        ''' <summary>FECHA, TEXTO, CLAVE, NUMERO, SINO or ARCHIVO.</summary>
        Public Property FieldType As String
        Public Property FieldName As String
        Public Property Coord_X As Integer
        Public Property Coord_Y As Integer
        Public Property Width As Integer
        Public Property TabIndex As Integer
        Public Property Length As Integer
        Public Property Letter As String
        Public Property DefaultValue As String
    End Class

    Public Class CLS_Template_Field_Collection
        Inherits List(Of CLS_Template_Fields)
    End Class

    Public Class CLS_Template
        Public Property Version As String
        Public Property Description As String
        Public Property Fields As CLS_Template_Field_Collection
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
    Public Class CLS_BookStructure
        Public ReadOnly Property AssemblyName As String
        Public ReadOnly Property Book As EntityObjects.CLS_BookInfo
        Public ReadOnly Property ModuleName As String
        Public ReadOnly Property Template As EntityObjects.CLS_Template

        Public Sub New(assemblyName As String, book As EntityObjects.CLS_BookInfo, moduleName As String, template As EntityObjects.CLS_Template)
            _AssemblyName = assemblyName
            _Book = book
            _ModuleName = moduleName
            _Template = template
        End Sub
    End Class
End Namespace
