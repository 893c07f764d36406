Imports Fk = LORVAVEX.MINETRA.Satelites.Facturak

Namespace Global.CancelaNET
    ''' <summary>
    ''' The program's shared functions, called unqualified by the menu options and the screens: open
    ''' a screen once, switch the connection to a project, and show a CFDI's format, XML or
    ''' cancellation receipt from the module that keeps it. It sits in namespace CancelaNET so that
    ''' both CancelaNET.Classes and CancelaNET.Forms find it before Facturak's MOD_Funciones.
    ''' </summary>
    Public Module MOD_Funciones
        ''' <summary>The modules that keep CFDIs; the numbers are those of the "m,p|m,p" parameter.</summary>
        Public Enum eCFDModules
            Facturak = CInt(Fk.MOD_Funciones.eCFDModules.Facturak)
            ValidaNet = CInt(Fk.MOD_Funciones.eCFDModules.ValidaNet)
            Guardata = CInt(Fk.MOD_Funciones.eCFDModules.Guardata)
            AuditaNet = CInt(Fk.MOD_Funciones.eCFDModules.AuditaNet)
            Facturak_Cancelaciones = CInt(Fk.MOD_Funciones.eCFDModules.Facturak_Cancelaciones)
        End Enum

        ''' <summary>
        ''' Opens a non-modal screen once: when one of its type is already open, that one is brought
        ''' forward and the new one is discarded. With no message loop running (the program's own
        ''' start), the screen runs its own until it closes.
        ''' </summary>
        Public Sub ExecuteUniqueForm(frm As Form)
            Dim opened = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot frm AndAlso f.GetType() Is frm.GetType())
            If opened IsNot Nothing Then
                frm.Dispose()
                If opened.WindowState = FormWindowState.Minimized Then opened.WindowState = FormWindowState.Normal
                opened.Activate()
            ElseIf Application.MessageLoop Then
                frm.Show()
            Else
                Application.Run(frm)
            End If
        End Sub

        ''' <summary>Points the global configuration at a project of Projects.sys, as the monitor screen does; False when it can't.</summary>
        Public Function ChangeConfig99Connection(ProjectId As Integer) As Boolean
            Using monitor As New Forms.CancelacionMonitorForm
                Return monitor.ChangeConfig99Connection(ProjectId)
            End Using
        End Function

        Private Function Projects(modules As Dictionary(Of eCFDModules, Integer)) As Dictionary(Of Fk.MOD_Funciones.eCFDModules, Integer)
            If modules Is Nothing Then Return Nothing
            Return modules.ToDictionary(Function(m) CType(m.Key, Fk.MOD_Funciones.eCFDModules), Function(m) m.Value)
        End Function

        ''' <summary>The CFDI's XML from the module given (and the others when FindOnAllModules); empty when none holds it.</summary>
        Public Function GetXml(modules As Dictionary(Of eCFDModules, Integer), UUID As String, BookId As Integer, Modulo As eCFDModules, FindOnAllModules As Boolean) As String
            Return Fk.MOD_Funciones.GetXml(Projects(modules), UUID, BookId, CType(Modulo, Fk.MOD_Funciones.eCFDModules), FindOnAllModules)
        End Function

        ''' <summary>Prints the CFDI's format.</summary>
        Public Sub VerFormato(modules As Dictionary(Of eCFDModules, Integer), UUID As String, BookId As Integer, Modulo As eCFDModules, FindOnAllModules As Boolean)
            Fk.MOD_Funciones.VerFormato(Projects(modules), UUID, BookId, CType(Modulo, Fk.MOD_Funciones.eCFDModules), FindOnAllModules)
        End Sub

        ''' <summary>Shows the CFDI's XML in the XML viewer.</summary>
        Public Sub VerXml(modules As Dictionary(Of eCFDModules, Integer), UUID As String, BookId As Integer, Modulo As eCFDModules, FindOnAllModules As Boolean)
            ShowXml(GetXml(modules, UUID, BookId, Modulo, FindOnAllModules), String.Format("No se encontró el XML del comprobante {0}.", UUID))
        End Sub

        ''' <summary>Shows the CFDI's cancellation receipt (acuse) in the XML viewer.</summary>
        Public Sub VerAcuseCancelado(modules As Dictionary(Of eCFDModules, Integer), UUID As String, BookId As Integer, Modulo As eCFDModules, FindOnAllModules As Boolean)
            Dim acuse = Fk.MOD_Funciones.GetAcuseCancelado(Projects(modules), UUID, BookId, CType(Modulo, Fk.MOD_Funciones.eCFDModules), FindOnAllModules)
            ShowXml(acuse, String.Format("No se encontró el acuse de cancelación del comprobante {0}.", UUID))
        End Sub

        Private Sub ShowXml(xml As String, notFound As String)
            If String.IsNullOrWhiteSpace(xml) Then Throw New Exception(notFound)
            Using viewer As New Fk.eFacturasWinForms.xFEC750010(New Fk.CLS_ComprobanteInfo With {.CFDXML = xml})
                viewer.ShowDialog()
            End Using
        End Sub
    End Module
End Namespace
