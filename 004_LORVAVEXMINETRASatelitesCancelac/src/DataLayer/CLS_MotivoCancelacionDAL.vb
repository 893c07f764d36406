' Loads a table of cancellation reasons into MotivoCancelacionCFDIv4 and reads their keys back.
' VerifyData sends one T-SQL batch that inserts each reason whose Clave is not stored yet, fills
' any missing NUM_DOC from CVE_ENC, and sets the DBCONF_BLOQ folio for this table one past the
' highest NUM_DOC. GetCatalogo lists the Clave of each row with a positive NUM_DOC. Both methods
' use ConnectionString, which the constructor takes from the global config.
Imports System.Text
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.Core.EntityObjects

Namespace DataLayer
    Public Class CLS_MotivoCancelacionDAL
        ''' <summary>
        ''' Used both as the target table and as the DES_BLOQ key of this table's row in
        ''' DBCONF_BLOQ.
        ''' </summary>
        Private m_BookName As String = "MotivoCancelacionCFDIv4"
        Public Property ConnectionString As String

        Public Sub New()
            ' If the config is missing or its string is empty, ConnectionString stays Nothing and
            ' must be set before either query runs.
            If LORVAVEX.PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            End If
        End Sub

        Public Function VerifyData(ByVal TablaMotivoCancelacion As DataTable) As Boolean
            Dim Tsql As New StringBuilder
            ' A Nothing or empty table skips the inserts, but the renumbering and folio update
            ' below still run.
            If TablaMotivoCancelacion IsNot Nothing AndAlso TablaMotivoCancelacion.Rows.Count > 0 Then
                For Each Rmotivo As DataRow In TablaMotivoCancelacion.Rows
                    Tsql.AppendLine(String.Format("IF NOT EXISTS(SELECT NUM_DOC FROM {2} WHERE {0} = '{1}') ", CLS_MotivoCancelacionInfo.FieldName.Clave, SqlText(Rmotivo(CLS_MotivoCancelacionInfo.FieldName.Clave)), m_BookName))
                    Tsql.AppendLine(String.Format("INSERT INTO {0}(USUARIO, {1}, {2}) ", m_BookName, CLS_MotivoCancelacionInfo.FieldName.Clave, CLS_MotivoCancelacionInfo.FieldName.Descripcion))
                    Tsql.AppendLine(String.Format("VALUES ('{0}', '{1}', '{2}') ", SqlText(LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales), SqlText(Rmotivo(CLS_MotivoCancelacionInfo.FieldName.Clave)), SqlText(Rmotivo(CLS_MotivoCancelacionInfo.FieldName.Descripcion))))
                Next
            End If
            Tsql.AppendLine(String.Format("UPDATE {0} SET NUM_DOC = CVE_ENC WHERE NUM_DOC IS NULL ", m_BookName))
            Tsql.AppendLine(String.Format("DECLARE @NEXTFOLIO INT "))
            ' Example: if the largest NUM_DOC is 7, FOL_ACT becomes 8.
            Tsql.AppendLine(String.Format("SELECT @NEXTFOLIO = MAX(NUM_DOC) FROM {0} ", m_BookName))
            Tsql.AppendLine(String.Format("UPDATE DBCONF_BLOQ SET FOL_ACT =  @NEXTFOLIO + 1 WHERE DES_BLOQ = '{0}'", m_BookName))
            SqlHelper.ExecuteNonQuery(Tsql.ToString, ConnectionString)
            Return True
        End Function

        Public Function GetCatalogo() As DataTable
            Dim Tsql As String = String.Format("SELECT {1} FROM {0} WHERE NUM_DOC > 0 ", m_BookName, CLS_MotivoCancelacionInfo.FieldName.Clave)
            Return SqlHelper.ExecuteDatatable(Tsql, ConnectionString)
        End Function

        ''' <summary>
        ''' Doubles each single quote so the value fits inside a quoted T-SQL literal, for example
        ''' d'a becomes d''a. Nothing becomes an empty string.
        ''' </summary>
        Private Shared Function SqlText(ByVal Value As Object) As String
            Return Convert.ToString(Value).Replace("'", "''")
        End Function
    End Class
End Namespace
