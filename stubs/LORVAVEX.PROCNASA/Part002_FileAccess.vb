' Stand-in for the maker's PROCNASA file helpers as part 002 calls them: the open-file dialog that
' returns the chosen path.
Namespace LORVAVEX.PROCNASA.BusinessLayer
    Partial Public Class CLS_FileAccess
        ''' <summary>The file the user picks, or an empty string when the dialog is cancelled.</summary>
        Public Shared Function PerformOpenFileDialog(title As String, filter As String, defaultExt As String) As String
            Using dialog As New System.Windows.Forms.OpenFileDialog With {.Title = title, .Filter = filter, .DefaultExt = defaultExt.TrimStart("*"c, "."c), .CheckFileExists = True}
                Return If(dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK, dialog.FileName, String.Empty)
            End Using
        End Function
    End Class
End Namespace
