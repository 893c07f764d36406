' Defines two XML-serializable settings classes, a general configuration block and an e-mail
' server block. Each value sits in a private field with an initializer and is exposed through a
' plain get/set property. XmlSerializer therefore creates each object with these defaults and then
' overwrites only the elements it finds in the input. No property validates or converts its value,
' so ranges and units are left to the code that reads them.
Namespace EntityObjects
''' <summary>
''' Marked as an anonymous XML type, so it is written as the inline content of its parent element;
''' element names come from the property names, not the field names.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Public Class CancelacionConfigGeneralConfig

    ''' <summary>
    ''' The field initializers are the defaults: input that lacks TimeAttemp, Attemps or
    ''' TimeInterval leaves 15, 3 and 5 in place.
    ''' </summary>
    Private timeAttempField As Integer = 15

    Private attempsField As Integer = 3

    Private timeIntervalField As Integer = 5

    Private automaticEnabledField As Boolean = False

    ''' <summary>
    ''' AfterHour defaults to 24 and, like the other Integer settings, accepts any Int32, including
    ''' negative values.
    ''' </summary>
    Private afterHourField As Integer = 24

    ''' <summary>
    ''' RejectPrevious and RejectAfterHours default to 0; TypeRejectPrevious defaults to "Meses"
    ''' and, being a String, accepts any text without checking it.
    ''' </summary>
    Private rejectPreviousField As Integer = 0

    Private typeRejectPreviousField As String = "Meses"

    Private rejectAfterHoursField As Integer = 0

    ''' <summary>
    ''' Both search flags default to False; Boolean properties carry no DataType attribute and are
    ''' read as xs:boolean by default.
    ''' </summary>
    Private searchForSupplierCancellationField As Boolean = False

    Private searchForClientCancellationField As Boolean = False

    Private adminEmailField As String = String.Empty

    ''' <summary>
    ''' Backs DataSource; the XML element is named DataSource because serialization follows the
    ''' public property, not this field name.
    ''' </summary>
    Private dataSourceToFill As String = String.Empty

    ''' <summary>
    ''' DataType "int" makes the serializer write and expect xs:int text; every Integer property in
    ''' this file carries the same attribute.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="int")> _
    Public Property TimeAttemp() As Integer
        Get
            Return Me.timeAttempField
        End Get
        Set(value As Integer)
            Me.timeAttempField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="int")> _
    Public Property Attemps() As Integer
        Get
            Return Me.attempsField
        End Get
        Set(value As Integer)
            Me.attempsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="int")> _
    Public Property TimeInterval() As Integer
        Get
            Return Me.timeIntervalField
        End Get
        Set(value As Integer)
            Me.timeIntervalField = value
        End Set
    End Property

    Public Property AutomaticEnabled As Boolean
        Get
            Return Me.automaticEnabledField
        End Get
        Set(value As Boolean)
            automaticEnabledField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="int")> _
    Public Property AfterHour() As Integer
        Get
            Return Me.afterHourField
        End Get
        Set(value As Integer)
            Me.afterHourField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="int")> _
    Public Property RejectPrevious() As Integer
        Get
            Return Me.rejectPreviousField
        End Get
        Set(value As Integer)
            Me.rejectPreviousField = value
        End Set
    End Property

    Public Property TypeRejectPrevious() As String
        Get
            Return Me.typeRejectPreviousField
        End Get
        Set(value As String)
            Me.typeRejectPreviousField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="int")> _
    Public Property RejectAfterHours() As Integer
        Get
            Return Me.rejectAfterHoursField
        End Get
        Set(value As Integer)
            Me.rejectAfterHoursField = value
        End Set
    End Property

    Public Property SearchForSupplierCancellation() As Boolean
        Get
            Return Me.searchForSupplierCancellationField
        End Get
        Set(value As Boolean)
            Me.searchForSupplierCancellationField = value
        End Set
    End Property

    Public Property SearchForClientCancellation() As Boolean
        Get
            Return Me.searchForClientCancellationField
        End Get
        Set(value As Boolean)
            Me.searchForClientCancellationField = value
        End Set
    End Property

    Public Property AdminEmail() As String
        Get
            Return Me.adminEmailField
        End Get
        Set(value As String)
            Me.adminEmailField = value
        End Set
    End Property

    Public Property DataSource() As String
        Get
            Return Me.dataSourceToFill
        End Get
        Set(value As String)
            Me.dataSourceToFill = value
        End Set
    End Property
End Class

''' <summary>
''' Follows the same rules as the general block: anonymous inline type, field initializers as
''' defaults, and elements named after properties.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Public Class CancelacionConfigEmailConfig

    Private serverField As String = String.Empty

    ''' <summary>
    ''' Port defaults to 0 and EnableSSL to False when their elements are missing; no setter here
    ''' limits Port to a valid range.
    ''' </summary>
    Private portField As Integer = 0

    Private enableSSLField As Boolean = False

    Private loginField As String = String.Empty

    Private passwordField As String = String.Empty

    Public Property Server() As String
        Get
            Return Me.serverField
        End Get
        Set(value As String)
            Me.serverField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="int")> _
    Public Property Port() As Integer
        Get
            Return Me.portField
        End Get
        Set(value As Integer)
            Me.portField = value
        End Set
    End Property

    Public Property EnableSSL() As Boolean
        Get
            Return Me.enableSSLField
        End Get
        Set(value As Boolean)
            Me.enableSSLField = value
        End Set
    End Property

    Public Property Login() As String
        Get
            Return Me.loginField
        End Get
        Set(value As String)
            Me.loginField = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return Me.passwordField
        End Get
        Set(value As String)
            Me.passwordField = value
        End Set
    End Property
End Class

End Namespace
