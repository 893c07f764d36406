Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.Classes

Namespace Global.CancelaNET
    ''' <summary>
    ''' The start the ERP's menu runs: CancelaNET.exe user password OPTION [parameters...]. It reads
    ''' the settings of the working folder, logs the user in and performs the option.
    ''' </summary>
    Public Module Program
        Public Sub Main(args As String())
            Application.EnableVisualStyles()
            Try
                If args.Length < 3 Then Throw New Exception("Uso: CancelaNET.exe <usuario> <contraseña> <opción> [parámetros]")
                [GLOBAL].CONFIG = New CLS_Config99("Lorvavex", Environment.CurrentDirectory)
                [GLOBAL].CONFIG.Read()
                [GLOBAL].CONFIG.CONN_STRING_SIST = [GLOBAL].CONFIG.EstuderConnectionString
                [GLOBAL].CONFIG.CONN_STRING_PASS = [GLOBAL].CONFIG.PassConnectionString
                [GLOBAL].CONFIG.CONN_STRING_BOOK = [GLOBAL].CONFIG.SystemConnectionString
                [GLOBAL].CONFIG.CLAVE_SISTEMA = "CancelaNET"
                If Not CLS_USUARIO.ExistUsuario_(args(0), args(1)) Then Throw New Exception("El usuario especificado no existe, favor de verificar los datos.")
                [GLOBAL].gUsuario = CLS_USUARIO.GetUsuaurioByLogin_(args(0))
            Catch ex As Exception
                MessageBox.Show(ex.Message, "CancelaNET", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            Dim menuOption As New Classes.CLS_MenuOption(args(2)) With {.ParameterList = args.Skip(3).ToList()}
            menuOption.PerformOption()
        End Sub
    End Module
End Namespace
