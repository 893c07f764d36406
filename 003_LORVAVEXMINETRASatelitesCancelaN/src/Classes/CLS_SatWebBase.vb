Imports System.IO
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessLayer

Namespace Classes
    ''' <summary>
    ''' Base class for portal sessions. It carries the connection string used to fetch the
    ''' certificate files, and the signing configuration.
    ''' </summary>
    Public MustInherit Class CLS_SatWebBase
        Inherits CLS_WebBrowser
        Property ConnectionString As String
        Property OnlySearch As Boolean
        Property TimeOut As Integer
        Protected FielConfig As LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects.CLS_FielTemporalInfo

        Sub New()
            Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        End Sub

        Sub New(ByVal webBrowser As WebBrowser)
            MyBase.New(webBrowser)

            Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        End Sub

        Protected MustOverride Overrides Sub SATWebBrowser_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs)

        Public MustOverride Sub StartProcess()

        ''' <summary>
        ''' Cookies are cleared before every run so the portal starts without a previous session.
        ''' </summary>
        Sub Start()
            Classes.CLS_WebUtils.DeleteCookies()
            Me.StartProcess()
        End Sub
        ''' <summary>
        ''' Reads the whole file into memory. Files over Int32.MaxValue bytes throw
        ''' OverflowException in the conversion.
        ''' </summary>
        Public Shared Function ReadFile(ByVal fileName As String) As Byte()
            Dim f = New FileStream(fileName, FileMode.Open, FileAccess.Read)
            Dim size As Integer = Convert.ToInt32(f.Length)

            Dim data = New Byte((size) - 1) {}

            size = f.Read(data, 0, size)
            f.Close()

            Return data

        End Function
        ''' <summary>
        ''' Must run while the loaded page holds the tokenuuid, fert, token and certform elements.
        ''' Any failure is rethrown with its message only.
        ''' </summary>
        Protected Sub EFirmaLogin()
            Try

                '1. Leemos el archivo de la Firma

                If Not File.Exists(FielConfig.RutaCertificado) Then
                    Throw New Exception(String.Format("No existe el certificado en la ruta: {0}", FielConfig.RutaCertificado))
                End If

                If Not File.Exists(FielConfig.RutaKey) Then
                    Throw New Exception(String.Format("No existe la clave privada en la ruta: {0}", FielConfig.RutaKey))
                End If

                If String.IsNullOrEmpty(FielConfig.ClavePrivada.Trim) Then
                    Throw New Exception("No se ha especificado la contraseña de clave privada")
                End If

                If String.IsNullOrEmpty(FielConfig.RFC.Trim) Then
                    Throw New Exception("No se ha especificado el RFC")
                End If

                ' The extension check ignores case, so ".cer" and ".CER" both pass.
                If Not Path.GetExtension(FielConfig.RutaCertificado).ToString.ToUpper = ".CER" Then
                    Throw New Exception("El certificado no es válido, se requiere un archivo *.cer")
                End If

                If Not Path.GetExtension(FielConfig.RutaKey).ToString.ToUpper = ".KEY" Then
                    Throw New Exception("El certificado no es válido, se requiere un archivo *.key")
                End If

                '2. Obtenemos informaciond el certificado
                Dim certificado As New Security.Cryptography.X509Certificates.X509Certificate2
                Dim data() As Byte
                data = ReadFile(FielConfig.RutaCertificado)
                certificado.Import(data)

                Dim serialString As String = certificado.SerialNumber
                ' The serial bytes are read as ASCII characters. GetSerialNumber returns them
                ' least significant byte first, so the loop below reverses the order.
                Dim serialNumberStr = System.Text.ASCIIEncoding.ASCII.GetString(certificado.GetSerialNumber)
                Dim serialNumber As String = String.Empty

                For Each valor As Char In serialNumberStr.ToString()
                    serialNumber = String.Format("{0}{1}", valor, serialNumber)
                Next

                Dim uuid As String = HideWebBrowser.Document.GetElementById("tokenuuid").GetAttribute("value")
                ' String that gets signed. With tokenuuid "u1", RFC "R" and serial "S" it is
                ' "u1|R|S".
                Dim cadenaOriginal As String = String.Format("{0}|{1}|{2}", uuid, FielConfig.RFC, serialNumber)
                Dim cliente As New CLS_Opensslkey

                Dim Firma As String = cliente.SignString(FielConfig.RutaKey, FielConfig.ClavePrivada, cadenaOriginal)
                Dim js As String = String.Empty

                'Hay que generar una funcion en javascript, asignar el valor del certificado e invocarla funcion
                js += "function FirmaGenerica() {"
                ' Values are placed inside JavaScript double quotes as they are. A double quote in
                ' either value would end the literal.
                js += String.Format("    var co = ""{0}"";", cadenaOriginal)
                js += String.Format("    var laFirma = Base64.encode(""{0}"");", Firma)
                js += String.Format("    var token = Base64.encode(Base64.encode(co) + ""#"" + laFirma);")
                js += String.Format("    document.getElementById(""token"").value = token;")
                js += String.Format("    document.getElementById(""certform"").submit();")
                js += "}"

                'Add the Script
                Dim head As HtmlElement = Me.HideWebBrowser.Document.GetElementsByTagName("head")(0)
                ' The script is attached to head before it is invoked. InvokeScript can only call
                ' a function that already exists in the page.
                Dim scriptEl As HtmlElement = Me.HideWebBrowser.Document.CreateElement("script")
                Dim element As mshtml.IHTMLScriptElement = scriptEl.DomElement
                element.type = "text/javascript"
                element.text = js
                head.AppendChild(scriptEl)

                'Hay que validar la fecha de expiración
                Dim fechaVencimiento As DateTime = Convert.ToDateTime(certificado.GetExpirationDateString)

                Dim strFlVendegistro As String = fechaVencimiento.ToString("U")
                Dim FlVendegistro As DateTime = Convert.ToDateTime(strFlVendegistro)

                'Set the file bencimiento
                Dim strVencimiento = String.Format("{0}Z", FlVendegistro.ToString("yyMMddHHmmss"))

                ' Expiry is checked before the form is submitted, so an expired certificate never
                ' reaches the portal.
                If FlVendegistro < DateTime.Now Then
                    Throw New Exception("No se puede iniciar sesión: E.FIRMA Vencida")
                End If

                'Set Vencimiento
                HideWebBrowser.Document.GetElementById("fert").SetAttribute("value", strVencimiento)
                ' fert must be set before this call, because FirmaGenerica submits certform and
                ' the value travels with it.
                HideWebBrowser.Document.InvokeScript("FirmaGenerica")

                'Esperamos la respuesta
                ' Pumps messages for 5 s so the portal response can load before divError is read.
                Dim limiteEspera As DateTime = DateTime.Now.AddSeconds(5)
                Do While DateTime.Now < limiteEspera
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)
                Loop

                Dim divError = HideWebBrowser.Document.GetElementById("divError")

                If divError IsNot Nothing Then
                    ' The revoked case is recognised only by this exact text in divError.
                    If divError.OuterHtml.Contains("E.FIRMA está revocada") Then
                        Throw New Exception("No se puede acceder al aplicativo porque su E.FIRMA está revocada.")
                    End If
                End If

                Console.WriteLine("Sesión iniciada correctamente")
            Catch ex As Exception
                ' The original exception is not kept as inner exception. Callers see only the
                ' message with this prefix.
                Throw New Exception(String.Format("Login_eFirmaSAT: {0}", ex.Message))
            End Try
        End Sub
        ''' <summary>
        ''' FielConfig must already be set, because it receives the paths. Any failure returns False
        ''' with no detail.
        ''' </summary>
        Protected Function DownloadCerKey(Fiel As LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects.CLS_FielTemporalInfo) As Boolean
            Try

                'Descargamos el certificado y la clave privada temporalmente
                Dim Path As String = IO.Path.Combine(Environment.CurrentDirectory, "Temp")

                If Not IO.Directory.Exists(Path) Then
                    IO.Directory.CreateDirectory(Path)
                End If

                Dim BAL_Book = New CoreFoundation.eBOOK.BusinessLayer.CLS_Book() With {.ConnectionString = Me.ConnectionString}
                Dim Book As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
                Book = BAL_Book.GetBook("Aud_FielTemporal")
                Dim BalFld As CoreFoundation.eBook.BusinessLayer.CLS_FileFieldAttachmentBAL = New CoreFoundation.eBook.BusinessLayer.CLS_FileFieldAttachmentBAL With {.ConnectionString = Me.ConnectionString}

                '1. Certificado
                Dim FileNameCert = BalFld.GetFileName(Book.Id, "E", Fiel.Id, "RutaCertificado")
                Dim FileDataCert = BalFld.GetFileData(Book.Id, "E", Fiel.Id, "RutaCertificado")
                ' Files are written under Temp in the current directory with their stored names.
                ' An existing file of that name is replaced by the write.
                FielConfig.RutaCertificado = IO.Path.Combine(Path, FileNameCert)
                Call PROCNASA.BusinessLayer.CLS_FileAccess.WriteFile(FielConfig.RutaCertificado, FileDataCert)

                '2. Key
                Dim FileNameKey = BalFld.GetFileName(Book.Id, "E", Fiel.Id, "RutaKey")
                Dim FileDataKey = BalFld.GetFileData(Book.Id, "E", Fiel.Id, "RutaKey")
                FielConfig.RutaKey = IO.Path.Combine(Path, FileNameKey)
                Call PROCNASA.BusinessLayer.CLS_FileAccess.WriteFile(FielConfig.RutaKey, FileDataKey)

                Return True

            Catch
                Return False
            End Try
        End Function
    End Class
End Namespace
