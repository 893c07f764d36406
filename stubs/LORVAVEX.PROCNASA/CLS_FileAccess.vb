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
        ''' <summary>The file the user picks, or an empty string when the dialog is cancelled.</summary>
        Public Shared Function PerformOpenFileDialog(title As String, filter As String, defaultExt As String) As String
            Using dialog As New System.Windows.Forms.OpenFileDialog With {.Title = title, .Filter = filter, .DefaultExt = defaultExt.TrimStart("*"c, "."c), .CheckFileExists = True}
                Return If(dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK, dialog.FileName, String.Empty)
            End Using
        End Function
    End Class
End Namespace
