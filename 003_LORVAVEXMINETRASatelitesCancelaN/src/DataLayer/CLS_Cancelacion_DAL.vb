' Uses CLS_MAESTRA and the shared system connection string to find the header and detail table
' names of the "eFactCancelacion" book. It also installs or updates the
' SP_CancelaNet_CancelacionesPendientes stored procedure from an embedded resource script.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.PROCNASA

Namespace DataLayer
Public Class CLS_Cancelacion_DAL
    Public Const BookName As String = "eFactCancelacion"
    Public HeaderTableName As String
    Public DetailTableName As String
    Public MaestraDAL As CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
    Public Property ConnectionString As String
    ''' <summary>
    ''' When the system connection string is empty, the constructor returns early and leaves
    ''' ConnectionString, MaestraDAL and both table names Nothing.
    ''' </summary>
    Public Sub New()

        If String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
            Exit Sub
        End If

        Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        Me.MaestraDAL = New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}
        Me.HeaderTableName = Me.MaestraDAL.GetHeaderTableName(BookName)
        Me.DetailTableName = Me.MaestraDAL.GetDetailTableName(BookName)

    End Sub
    Public Function CreateStoredProcedureCancelacionesPendientes() As Integer
        Try
            Dim storeProcedure As String = My.Resources.SP_CancelaNet_CancelacionesPendientes.ToString()
            ' Rewriting CREATE to ALTER lets the same script run again on a database that already
            ' has the procedure. This requires the script to contain that exact text.
            If DataAccess.SqlHelper.StoreProcedureExists("SP_CancelaNet_CancelacionesPendientes") Then
                storeProcedure = storeProcedure.Replace("CREATE PROCEDURE", "ALTER PROCEDURE")
            End If
            Return DataAccess.SqlHelper.ExecuteNonQuery(storeProcedure, Me.ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("CreateStoredProcedureCancelacionesPendientes: {0}", ex.Message))
        End Try
    End Function
End Class
End Namespace
