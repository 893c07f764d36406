' Stand-in for the maker's eBook side of Facturak's general configuration: the row of book
' "GeneralConfig" read into CLS_GeneralConfigInfo by column name (a blank configuration when the
' book has none), on the database given or the one in force.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.Facturak
    Public Class CLS_GeneralConfigBAL
        Public Property ConnectionString As String

        Public Function LoadGeneralConfiguracion() As CLS_GeneralConfigInfo
            Dim book As New CLS_MAESTRA
            If Not String.IsNullOrEmpty(ConnectionString) Then book.ConnectionString = ConnectionString
            Dim info As New CLS_GeneralConfigInfo
            Dim table = book.GetHeaderTableName("GeneralConfig")
            If String.IsNullOrEmpty(table) Then Return info
            Dim rows = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0 ORDER BY NUM_DOC", table), book.ConnectionString)
            If rows.Rows.Count = 0 Then Return info
            For Each p In GetType(CLS_GeneralConfigInfo).GetProperties()
                If Not rows.Columns.Contains(p.Name) OrElse IsDBNull(rows.Rows(0)(p.Name)) Then Continue For
                Dim value = rows.Rows(0)(p.Name)
                p.SetValue(info, If(p.PropertyType.IsEnum, [Enum].ToObject(p.PropertyType, Convert.ToInt32(value)), If(p.PropertyType Is GetType(Boolean), Convert.ToInt64(value) <> 0, Convert.ChangeType(value, p.PropertyType))))
            Next
            Return info
        End Function
    End Class
End Namespace
