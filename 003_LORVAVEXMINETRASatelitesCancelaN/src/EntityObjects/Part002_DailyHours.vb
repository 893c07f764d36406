Namespace EntityObjects
    ''' <summary>A time of day (hour 0 to 23) at which the automatic cancellations run, as the automatic configuration screen (xCNC100110) keeps it.</summary>
    Partial Public Class CancelacionConfigDailyHours
        <System.Xml.Serialization.XmlElement(DataType:="int")>
        Public Property Hour As Integer
    End Class
End Namespace
