Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Partial Public Class CancelacionCfdiForm

    ''' <summary>
    ''' The search's arguments, filled on the form's thread and handed to LoadCFDIs on the loading
    ''' thread: each property is the LoadCFDIs parameter of the same position.
    ''' </summary>
    Private Class LoadCfdisState
        Public Property Owner As CancelacionCfdiForm
        Public Property Year As Integer
        Public Property Period As String
        Public Property PageIndex As Integer
        Public Property Filter As String
        Public Property IsActive As Boolean
        Public Property MaestraFields As CLS_gMaestraInfo.FieldNames
        Public Property PagoFields As CLS_Pago.FieldNames
        Public Property DoctoRelacionadoFields As CLS_DoctoRelacionado.FieldNames
        Public Property ComprobanteFields As CLS_gComprobanteInfo.FieldNames
        Public Property ReportInfo2 As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
        Public Property ReportBal2 As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
        Public Property MaestraBal As CLS_gMaestraBAL
        Public Property ComplementosBal As CLS_ComplementosPagosBAL
        Public Property Caption As String

        Public Sub InvokeLoadCfdis()
            Owner.LoadCFDIs(Year, Period, PageIndex, Filter, IsActive, MaestraFields, PagoFields, DoctoRelacionadoFields, ComprobanteFields, ReportInfo2, ReportBal2, MaestraBal, ComplementosBal, Caption)
        End Sub
    End Class
End Class
