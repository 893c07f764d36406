' Stand-in for the maker's eBook module check: a module lists its books (GetDefaultBookStruct) and
' ExecuteAssemblyBookStructure creates or completes each one, noting it in ProgressTable and raising
' ProgressPercent.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
    Public MustInherit Class CLS_AssemblyStructure
        Public Event ProgressPercent(percent As Short)
        Public ReadOnly Property ProgressTable As New DataTable("Progress")

        Public Sub New()
            ProgressTable.Columns.Add("Libro")
            ProgressTable.Columns.Add("Estatus")
        End Sub

        Public MustOverride Function GetAssemblyDescription() As String
        Public MustOverride Function GetAssemblyIcon() As Image
        Public MustOverride Function GetAssemblyName() As String
        Public MustOverride Function GetAssemblyUrl() As String
        Public MustOverride Function GetDefaultBookStruct() As List(Of CLS_BookStructure)

        ''' <summary>Returns the number of books checked.</summary>
        Public Overridable Function ExecuteAssemblyBookStructure() As Integer
            Dim books = GetDefaultBookStruct()
            Dim bookBAL As New CLS_Book
            For i = 0 To books.Count - 1
                bookBAL.CreateBook(books(i))
                ProgressTable.Rows.Add(books(i).Book.Name, "Verificado")
                RaiseEvent ProgressPercent(CShort((i + 1) * 100 \ books.Count))
            Next
            Return books.Count
        End Function
    End Class
End Namespace
