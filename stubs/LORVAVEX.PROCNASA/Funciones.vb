' Stand-in for the maker's PROCNASA text helpers.
Imports System.Globalization
Imports System.Text

Namespace LORVAVEX.PROCNASA
    Public Module Funciones
        ''' <summary>Cuts a text to max characters, the last ones being the suffix.</summary>
        Public Function StringLimit(text As String, max As Integer, suffix As String) As String
            If text Is Nothing OrElse text.Length <= max Then Return text
            Return text.Substring(0, Math.Max(0, max - suffix.Length)) & suffix
        End Function

        ''' <summary>Drops accents and every character that is not a letter, a digit, a space or an underscore.</summary>
        Public Function RemoveSpecialCharacters(text As String) As String
            Dim result As New StringBuilder()
            For Each c In If(text, "").Normalize(NormalizationForm.FormD)
                If Char.IsLetterOrDigit(c) OrElse c = " "c OrElse c = "_"c Then result.Append(c)
            Next
            Return result.ToString()
        End Function
    End Module
End Namespace
