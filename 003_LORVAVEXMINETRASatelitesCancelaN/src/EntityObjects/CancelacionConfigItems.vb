Namespace EntityObjects
    ''' <summary>One company of a multi-company run: its RFC and the project that holds its data.</summary>
    <Serializable()>
    <System.Xml.Serialization.XmlType(AnonymousType:=True)>
    Public Class CancelacionConfigProjectsConfig
        Public Property RFC As String
        Public Property ProjectId As Integer
    End Class

    ''' <summary>A repeated DailyHours element of the configuration file: a time of day (hour 0 to 23) at which the automatic cancellations run.</summary>
    <Serializable()>
    <System.Xml.Serialization.XmlType(AnonymousType:=True)>
    Public Class CancelacionConfigDailyHours
        Public Property Hour As Integer
    End Class
End Namespace
