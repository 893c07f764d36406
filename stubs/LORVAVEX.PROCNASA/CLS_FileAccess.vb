' Stand-in for the maker's PROCNASA file helpers.
Imports System.IO

Namespace LORVAVEX.PROCNASA.BusinessLayer
    Public Class CLS_FileAccess
        Public Shared Sub WriteFile(path As String, data As Byte())
            Dim folder = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(path))
            Directory.CreateDirectory(folder)
            File.WriteAllBytes(path, data)
        End Sub

        Public Shared Sub WriteTextFile(path As String, text As String)
            File.WriteAllText(path, text)
        End Sub

        ''' <summary>Moves a file into a folder, replacing a file of the same name there.</summary>
        Public Shared Sub MoveToDirectory(path As String, folder As String)
            Dim target = System.IO.Path.Combine(folder, System.IO.Path.GetFileName(path))
            If File.Exists(target) Then File.Delete(target)
            File.Move(path, target)
        End Sub
    End Class
End Namespace
