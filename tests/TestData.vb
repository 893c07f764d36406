' Test helper: a fresh stand-in database in a temporary folder, built from the schema in stubs/data,
' with the settings of stubs/data/Lorvavex.config in force as the program's start maps them.
Imports System.IO
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestData
    Public Function SampleFolder() As String
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While dir IsNot Nothing AndAlso Not Directory.Exists(Path.Combine(dir.FullName, "stubs", "data"))
            dir = dir.Parent
        End While
        Return Path.Combine(dir.FullName, "stubs", "data")
    End Function

    ''' <summary>Makes a new data folder, points CANCELANET_DATA at it and reads the settings.</summary>
    Public Function NewDataFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "cancelanet-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each file In Directory.GetFiles(SampleFolder())
            If Not file.EndsWith(".sqlite") Then System.IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)))
        Next
        Environment.SetEnvironmentVariable("CANCELANET_DATA", folder)
        [GLOBAL].CONFIG = New BusinessLayer.CLS_Config99("Lorvavex", folder)
        [GLOBAL].CONFIG.Read()
        [GLOBAL].CONFIG.CONN_STRING_SIST = [GLOBAL].CONFIG.EstuderConnectionString
        [GLOBAL].CONFIG.CONN_STRING_PASS = [GLOBAL].CONFIG.PassConnectionString
        [GLOBAL].CONFIG.CONN_STRING_BOOK = [GLOBAL].CONFIG.SystemConnectionString
        [GLOBAL].gUsuario = LORVAVEX.PROCNASA.Classes.CLS_USUARIO.GetUsuaurioByLogin_("admin")
        Return folder
    End Function

    Public Sub Exec(sql As String)
        SqlHelper.ExecuteNonQuery(sql, [GLOBAL].CONFIG.CONN_STRING_BOOK)
    End Sub

    Public Function Query(sql As String) As DataTable
        Return SqlHelper.ExecuteDatatable(sql, [GLOBAL].CONFIG.CONN_STRING_BOOK)
    End Function
End Module
