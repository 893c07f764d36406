Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Namespace EntityObjects

    ''' <summary>
    ''' Generated from an XML schema. Every public read-write property is written to and read from
    ''' the config XML, so renaming one changes the file format.
    ''' </summary>
    <Serializable()>
    <System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
    <DebuggerStepThrough()>
    <System.ComponentModel.DesignerCategory("code")>
    <XmlType(AnonymousType:=True)>
    <XmlRoot([Namespace]:="", IsNullable:=False)>
    Public Class CLS_CancelacionConfig_Info

        Private generalConfigField As CancelacionConfigGeneralConfig

        Private dailyHoursField As List(Of CancelacionConfigDailyHours)

        Private emailConfigField As CancelacionConfigEmailConfig

        Private projectsConfigField As List(Of CancelacionConfigProjectsConfig)

        ''' <summary>
        ''' Starts with non-null sections and empty lists. A new instance therefore serializes
        ''' straight away, and a file without DailyHours or ProjectsConfig elements loads with empty
        ''' lists.
        ''' </summary>
        Public Sub New()
            GeneralConfig = New CancelacionConfigGeneralConfig()
            DailyHours = New List(Of CancelacionConfigDailyHours)()
            EmailConfig = New CancelacionConfigEmailConfig()
            ProjectsConfig = New List(Of CancelacionConfigProjectsConfig)()
        End Sub

        Public Property GeneralConfig() As CancelacionConfigGeneralConfig
            Get
                Return Me.generalConfigField
            End Get
            Set(value As CancelacionConfigGeneralConfig)
                Me.generalConfigField = value
            End Set
        End Property

        ''' <summary>
        ''' Repeated DailyHours elements sit directly under the root with no wrapper element. An
        ''' empty list writes nothing.
        ''' </summary>
        <XmlElement("DailyHours")>
        Public Property DailyHours() As List(Of CancelacionConfigDailyHours)
            Get
                Return Me.dailyHoursField
            End Get
            Set(value As List(Of CancelacionConfigDailyHours))
                Me.dailyHoursField = value
            End Set
        End Property

        Public Property EmailConfig() As CancelacionConfigEmailConfig
            Get
                Return Me.emailConfigField
            End Get
            Set(value As CancelacionConfigEmailConfig)
                Me.emailConfigField = value
            End Set
        End Property

        <XmlElement("ProjectsConfig")>
        Public Property ProjectsConfig() As List(Of CancelacionConfigProjectsConfig)
            Get
                Return Me.projectsConfigField
            End Get
            Set(value As List(Of CancelacionConfigProjectsConfig))
                Me.projectsConfigField = value
            End Set
        End Property

#Region "XML Serialization"

        ''' <summary>
        ''' Built on first use and reused by every call, so the serializer is created once per
        ''' process.
        ''' </summary>
        Private Shared sSerializer As XmlSerializer

        Private Shared ReadOnly Property Serializer() As XmlSerializer
            Get
                If sSerializer Is Nothing Then

                    sSerializer = New XmlSerializer(GetType(CLS_CancelacionConfig_Info))
                End If
                Return sSerializer
            End Get
        End Property

        ''' <summary>
        ''' The encoding sets the XML declaration and the bytes in the memory stream. The returned
        ''' string is decoded text.
        ''' </summary>
        Public Overridable Function Serialize(encoding As Encoding) As String
            Dim reader As StreamReader = Nothing
            Dim stream As MemoryStream = Nothing

            Try
                stream = New MemoryStream()
                Dim xmlSettings As New XmlWriterSettings
                xmlSettings.Encoding = encoding
                Dim Xml As XmlWriter = XmlWriter.Create(stream, xmlSettings)
                Serializer.Serialize(Xml, Me)
                ' Rewinds after writing; reading from the end position would return an empty
                ' string.
                stream.Seek(0, SeekOrigin.Begin)
                ' StreamReader detects the byte order mark the encoding may write and drops it
                ' from the returned text.
                reader = New StreamReader(stream)
                Return reader.ReadToEnd()
            Finally
                If Not reader Is Nothing Then reader.Dispose()
                If Not stream Is Nothing Then stream.Dispose()
            End Try
        End Function

        Public Overridable Function Serialize() As String
            Return Serialize(Encoding.UTF8)
        End Function

        ''' <summary>
        ''' Never throws. On failure obj is Nothing, the cause is in exception, and the result is
        ''' False.
        ''' </summary>
        Public Shared Function Deserialize(ByVal xml As String, ByRef obj As CLS_CancelacionConfig_Info, ByRef exception As Exception) As Boolean
            exception = Nothing
            obj = Nothing
            Try
                obj = Deserialize(xml)
                Return True
            Catch ex As Exception
                exception = ex
                Return False
            End Try
        End Function

        Public Shared Function Deserialize(ByVal xml As String, ByRef obj As CLS_CancelacionConfig_Info) As Boolean
            Dim exception As Exception = Nothing
            Return Deserialize(xml, obj, exception)
        End Function

        ''' <summary>
        ''' Throws on malformed XML or a root element that does not match this type.
        ''' </summary>
        Public Shared Function Deserialize(ByVal xml As String) As CLS_CancelacionConfig_Info
            Dim stream As StringReader = Nothing
            Try
                stream = New StringReader(xml)
                Return CType(Serializer.Deserialize(XmlReader.Create(stream)), CLS_CancelacionConfig_Info)
            Finally
                If Not stream Is Nothing Then stream.Dispose()
            End Try
        End Function

        Public Overridable Function SaveToFile(fileName As String, encoding As Encoding, ByRef exception As Exception) As Boolean
            exception = Nothing
            Try
                SaveToFile(fileName, encoding)
                Return True
            Catch ex As Exception
                exception = ex
                Return False
            End Try
        End Function

        Public Overridable Function SaveToFile(fileName As String, ByRef exception As Exception) As Boolean
            Return SaveToFile(fileName, Encoding.UTF8, exception)
        End Function

        Public Overridable Sub SaveToFile(fileName As String)
            SaveToFile(fileName, Encoding.UTF8)
        End Sub

        ''' <summary>
        ''' Every file lives in the ConfigCancelaNet folder under the current directory. That folder
        ''' is created on demand.
        ''' </summary>
        Public Overridable Sub SaveToFile(fileName As String, encoding As Encoding)
            Dim writer As StreamWriter = Nothing
            Try

                If Not Directory.Exists("ConfigCancelaNet") Then
                    Directory.CreateDirectory("ConfigCancelaNet")
                End If

                Dim xml = Serialize(encoding)
                ' Overwrites any existing file. The file is always written as UTF-8.
                writer = New StreamWriter("ConfigCancelaNet\\" + fileName, False, Encoding.UTF8)
                writer.WriteLine(xml)
                writer.Close()
            Finally
                If Not writer Is Nothing Then writer.Dispose()
            End Try
        End Sub

        Public Shared Function LoadFromFile(fileName As String, encoding As Encoding, ByRef obj As CLS_CancelacionConfig_Info, ByRef exception As Exception) As Boolean
            exception = Nothing
            obj = Nothing
            Try
                obj = LoadFromFile(fileName, encoding)
                Return True
            Catch ex As Exception
                exception = ex
                Return False
            End Try
        End Function

        Public Shared Function LoadFromFile(fileName As String, ByRef obj As CLS_CancelacionConfig_Info, ByRef exception As Exception) As Boolean
            Return LoadFromFile(fileName, Encoding.UTF8, obj, exception)
        End Function

        Public Shared Function LoadFromFile(fileName As String, ByRef obj As CLS_CancelacionConfig_Info) As Boolean
            Dim exception As Exception = Nothing
            Return LoadFromFile(fileName, obj, exception)
        End Function

        Public Shared Function LoadFromFile(fileName As String) As CLS_CancelacionConfig_Info
            Return LoadFromFile(fileName, Encoding.UTF8)
        End Function

        ''' <summary>
        ''' If the file is missing, this instance is saved first. The result is always a new
        ''' instance read back from disk, not Me.
        ''' </summary>
        Public Function LoadOrSaveFromFile(fileName As String) As CLS_CancelacionConfig_Info
            If Not File.Exists("ConfigCancelaNet\\" + fileName) Then
                SaveToFile(fileName)
            End If
            Return LoadFromFile(fileName, Encoding.UTF8)
        End Function


        ''' <summary>
        ''' A missing file throws from the FileStream constructor. The try-style overloads turn that
        ''' into False.
        ''' </summary>
        Public Shared Function LoadFromFile(fileName As String, encoding As Encoding) As CLS_CancelacionConfig_Info
            Dim file As FileStream = Nothing
            Dim sr As StreamReader = Nothing
            Try
                If Not Directory.Exists("ConfigCancelaNet") Then
                    Directory.CreateDirectory("ConfigCancelaNet")
                End If

                file = New FileStream("ConfigCancelaNet\\" + fileName, FileMode.Open, FileAccess.Read)
                sr = New StreamReader(file, encoding)
                Dim xmlContent = sr.ReadToEnd()
                sr.Close()
                file.Close()

                Return Deserialize(xmlContent)
            Finally
                If Not file Is Nothing Then file.Dispose()
                If Not sr Is Nothing Then sr.Dispose()
            End Try
        End Function

#End Region

    End Class

End Namespace
