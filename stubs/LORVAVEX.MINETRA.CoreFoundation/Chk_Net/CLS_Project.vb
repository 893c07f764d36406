' Stand-in for the maker's Chk_Net projects: the projects of an installation are read from the file
' Projects.sys in the working folder (a data-set XML, one <Project> element per project).
Imports System.IO
Imports LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects

Namespace LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects
    Public Class CLS_ProjectInfo
        Public Property Id As Integer
        Public Property ConfigurationName As String
        Public Property PasswordServer As String
        Public Property PasswordUser As String
        Public Property PasswordPassword As String
        Public Property EstuderDatabase As String
        Public Property PasswordDatabase As String
        Public Property EbookDatabase As String
        Public Property IdSerial As Integer
        Public Property LicenseObjectId As String
        Public Property LicenseSerial As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer
    Public Class CLS_Project
        ''' <summary>The project with that Id, or Nothing.</summary>
        Public Function GetProjectFromSys(id As Integer) As CLS_ProjectInfo
            Dim file = Path.Combine(Environment.CurrentDirectory, "Projects.sys")
            If Not System.IO.File.Exists(file) Then Return Nothing
            Dim data As New DataSet()
            data.ReadXml(file)
            For Each row As DataRow In data.Tables("Project").Rows
                If CInt(row("Id")) <> id Then Continue For
                Dim info As New CLS_ProjectInfo
                For Each p In GetType(CLS_ProjectInfo).GetProperties()
                    If row.Table.Columns.Contains(p.Name) AndAlso Not IsDBNull(row(p.Name)) Then p.SetValue(info, Convert.ChangeType(row(p.Name), p.PropertyType))
                Next
                Return info
            Next
            Return Nothing
        End Function
    End Class
End Namespace
