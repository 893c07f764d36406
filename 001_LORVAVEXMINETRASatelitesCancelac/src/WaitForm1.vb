Namespace Global.LORVAVEX.MINETRA.Satelites.Cancelaciones.WinForms
    ''' <summary>The invoice screen's wait form: the maker's.</summary>
    Public Class WaitForm1
        Inherits LORVAVEX.MINETRA.WinForms.WaitForm1
    End Class
End Namespace
