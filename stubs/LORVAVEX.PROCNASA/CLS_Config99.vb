' Stand-in for the maker's PROCNASA settings reader. Read() takes the file <appName>.config in the
' given folder, one "Key=Value" a line (Server, Username, Password, DbSystem, DbPass, DbEstuder,
' ProjectName, ProjectCode), and builds the connection strings from them.
Imports System.IO

Namespace LORVAVEX.PROCNASA.BusinessLayer
    Public Class CLS_Config99
        Private ReadOnly m_AppName As String
        Private ReadOnly m_Path As String

        Public Property Server As String
        Public Property Username As String
        Public Property Password As String
        Public Property ServerEstuder As String
        Public Property UsernameEstuder As String
        Public Property PasswordEstuder As String
        Public Property ServerPassword As String
        Public Property UsernamePassword As String
        Public Property PasswordPassword As String
        Public Property DbSystem As String
        Public Property DbPass As String
        Public Property DbEstuder As String
        Public Property ProjectName As String
        Public Property ProjectCode As String
        Public Property LicenseCode As String
        Public Property LicenseObjectId As String
        Public Property LicenseSerial As String
        Public Property SystemConnectionString As String
        Public Property PassConnectionString As String
        Public Property EstuderConnectionString As String
        Public Property CONN_STRING_SIST As String
        Public Property CONN_STRING_PASS As String
        Public Property CONN_STRING_BOOK As String
        Public Property CLAVE_SISTEMA As String

        Public Sub New(appName As String, path As String)
            m_AppName = appName
            m_Path = path
        End Sub

        Public Sub Read()
            Dim file = Path.Combine(m_Path, m_AppName & ".config")
            If Not System.IO.File.Exists(file) Then Throw New FileNotFoundException(String.Format("No se encontró la configuración {0}.", file))
            For Each line In System.IO.File.ReadAllLines(file)
                Dim i = line.IndexOf("="c)
                If i <= 0 Then Continue For
                Dim value = line.Substring(i + 1).Trim()
                Select Case line.Substring(0, i).Trim().ToUpperInvariant()
                    Case "SERVER" : Server = value
                    Case "USERNAME" : Username = value
                    Case "PASSWORD" : Password = value
                    Case "DBSYSTEM" : DbSystem = value
                    Case "DBPASS" : DbPass = value
                    Case "DBESTUDER" : DbEstuder = value
                    Case "PROJECTNAME" : ProjectName = value
                    Case "PROJECTCODE" : ProjectCode = value
                End Select
            Next
            SystemConnectionString = DataAccess.SqlHelper.BuildSQLConnectionString(Server, Username, Password, DbSystem)
            PassConnectionString = DataAccess.SqlHelper.BuildSQLConnectionString(Server, Username, Password, DbPass)
            EstuderConnectionString = DataAccess.SqlHelper.BuildSQLConnectionString(Server, Username, Password, DbEstuder)
        End Sub

    End Class
End Namespace
