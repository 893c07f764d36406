' Stand-in for the maker's PROCNASA image helper.
Imports System.Drawing.Imaging
Imports System.IO

Namespace LORVAVEX.PROCNASA.BusinessLayer
    Public Class CLS_Image
        Public Shared Function ConvertImageToByteArray(image As Image, format As ImageFormat) As Byte()
            If image Is Nothing Then Return Nothing
            Using stream As New MemoryStream()
                image.Save(stream, format)
                Return stream.ToArray()
            End Using
        End Function
    End Class
End Namespace
