Namespace EntityObjects
    ''' <summary>One company of a multi-company run: its RFC and the project that holds its data.</summary>
    <Serializable()>
    <System.Xml.Serialization.XmlType(AnonymousType:=True)>
    Public Class CancelacionConfigProjectsConfig
        Public Property RFC As String
        Public Property ProjectId As Integer
    End Class

    ''' <summary>A repeated DailyHours element of the configuration file.</summary>
    <Serializable()>
    <System.Xml.Serialization.XmlType(AnonymousType:=True)>
    Public Class CancelacionConfigDailyHours
    End Class
End Namespace
