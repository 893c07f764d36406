' Polls a WebBrowser page for a list of pending cancellations, then copies the rows of its result
' table into a DataTable whose 14 columns are all strings. The poll loop pumps messages with
' Application.DoEvents. It stops when a results panel or a no-results panel becomes visible, when
' a shared Windows Forms timer expires, or when a counter passes 100000. StartWait must run before
' the loop, because it resets the shared TimeOutExpired flag and starts the timer. The timer's
' Tick handler stops the timer and sets that flag, which the loop reads on its next pass. LOG
' writes timestamped progress lines to a daily text file in a LogWSC folder under the application
' base directory.
Imports CancelaNET.Forms
Imports System.IO
Imports System.Windows.Forms
Imports AuditaNET.Controls
Imports MinetraCORE

Namespace Global.CancelaNET.Classes
Public Class CLS_SATProcess

    Public generarlog As Boolean = True
    ''' <summary>
    ''' Built when the instance is created, so every LOG call on this instance writes into the same
    ''' folder.
    ''' </summary>
    Dim logPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LogWSC")



    ''' <summary>
    ''' Returns an empty table, with only its columns, when the timer expires, when the no-results
    ''' panel shows, or when the counter runs out.
    ''' </summary>
    Public Function GetCancelacionesPendientes(ByVal SATWebBrowser As WebBrowser, ByVal SATProgress As ctrlProgress) As DataTable

        Try

            LOG("crea el datatable")

            Dim oDt As DataTable = New DataTable
            oDt.Columns.Add(New DataColumn("FolioFiscal", Type.GetType("System.String")))
            oDt.Columns.Add(New DataColumn("RFCEmisor", Type.GetType("System.String")))
            oDt.Columns.Add(New DataColumn("RazonSocialdelEmisor", Type.GetType("System.String")))
            oDt.Columns.Add(New DataColumn("RFCReceptor", Type.GetType("System.String")))
            oDt.Columns.Add(New DataColumn("RazonSocialdelReceptor", Type.GetType("System.String")))
            oDt.Columns.Add(New DataColumn("FechadeEmision", Type.GetType("System.String")))
            oDt.Columns.Add(New DataColumn("FechadeCertificacion", Type.GetType("System.String")))
            oDt.Columns.Add(New DataColumn("FechaSolicitudAceptacionoRechazo", Type.GetType("System.String")))
            oDt.Columns.Add(New DataColumn("PACqueCertifico", Type.GetType("System.String")))
            oDt.Columns.Add(New DataColumn("Total", Type.GetType("System.String")))
            oDt.Columns.Add(New DataColumn("EfectodelComprobante", Type.GetType("System.String")))
            oDt.Columns.Add(New DataColumn("EstatusdeSolicitud", Type.GetType("System.String")))
            oDt.Columns.Add(New DataColumn("MotivoCancelacion", Type.GetType("System.String")))
            oDt.Columns.Add(New DataColumn("FolioSustitucion", Type.GetType("System.String")))

            LOG("despues de crear el datatable")

            Dim SATProcess As New AuditaNET.Classes.CLS_SATProcess
            Dim contador As Integer = 0
            Dim noResult As Boolean
            System.Threading.Thread.Sleep(1000)

            ' Without this reset, an expiry left over from an earlier call would end the loop on
            ' its first pass.
            StartWait()
            While (1 = 1)

                ' A Windows Forms timer ticks through the message loop, so pumping messages here
                ' is what lets WaitTimer_Tick run and the page keep loading.
                Application.DoEvents()

                ' Becomes True 60 or 180 seconds after StartWait, depending on IsSelectingByDate.
                If TimeOutExpired Then
                    noResult = True
                    Exit While
                End If

                LOG("despues de obtener el elemento PnlResultados")

                LOG("despues de validar si no es vacio CtrlProgress")

                Dim noResultsShow As HtmlElement = SATWebBrowser.Document.GetElementById("ctl00_MainContent_PnlNoResultados")

                LOG("despues de obtener el elemento PnlNoResultados")

                ' The counter only advances while the no-results element exists but is hidden and
                ' the results panel is not shown. If the element is missing, only the timer can
                ' end the loop.
                If noResultsShow IsNot Nothing Then

                    LOG("despues de validar si no es vacio noResultsShow")

                    ' The style must match the exact text, spacing and order included, for the
                    ' no-results case to be taken.
                    If (noResultsShow IsNot Nothing AndAlso String.Equals(noResultsShow.Style, "text-align: center; display: inline;")) Then

                        LOG("despues de validar si no es vacio noResultsShow y si tiene el estilo")

                        noResult = True
                        noResultsShow = Nothing
                        Exit While
                    Else

                        Dim showTable As HtmlElement = SATWebBrowser.Document.GetElementById("ctl00_MainContent_PnlResultados")

                        ' Leaves the loop with noResult still False, so the table is read below.
                        If (showTable IsNot Nothing AndAlso String.Equals(showTable.Style, "display: inline;")) Then

                            showTable = Nothing
                            Exit While
                        Else

                            LOG("en el else")
                            ' The loop ends once contador reaches 100001, which takes that many
                            ' passes through this branch.
                            If contador > 100000 Then
                                noResultsShow = Nothing
                                noResult = True
                                Exit While
                            Else
                                contador = contador + 1
                            End If

                        End If
                    End If
                End If
                noResultsShow = Nothing
            End While
            ' If Tick already fired, the timer is already stopped and this second Stop has no
            ' further effect.
            EndWait()
            LOG("despues del while")

            With SATWebBrowser

                If Not noResult Then

                    ' Takes the direct children of the result table, for example a tbody, and
                    ' searches each one for tr rows.
                    Dim rowsCollection As HtmlElementCollection = .Document.GetElementById("ctl00_MainContent_tblResult").Children

                    LOG("obtiene el contenido de la tabla y lo recorre para llenar el datatable")

                    If rowsCollection IsNot Nothing Then
                        If rowsCollection.Count > 0 Then

                            For Each row As HtmlElement In rowsCollection

                                ' GetElementsByTagName returns every tr inside this child at any
                                ' depth, not only its direct rows.
                                Dim cellsCollection As HtmlElementCollection = row.GetElementsByTagName("tr")
                                Dim contCells As Integer = 0

                                For Each cell As HtmlElement In cellsCollection

                                    ' contCells starts at 0 again for each child, so the first tr
                                    ' of each child is skipped as a header row.
                                    If contCells = 0 Then
                                        contCells = contCells + 1
                                    Else
                                        Dim CellCollection As HtmlElementCollection = cell.GetElementsByTagName("td")
                                        ' Rows that do not have exactly 17 cells are dropped
                                        ' without notice. Cells 0–2 are not copied.
                                        If CellCollection IsNot Nothing AndAlso CellCollection.Count = 17 Then

                                            Dim drRow As DataRow = oDt.NewRow()
                                            ' Cells 3 to 16 fill the 14 columns in order, and a
                                            ' cell whose InnerText is Nothing is stored as "".
                                            drRow("FolioFiscal") = If(CellCollection(3).InnerText Is Nothing, "", CellCollection(3).InnerText.ToString)
                                            drRow("RFCEmisor") = If(CellCollection(4).InnerText Is Nothing, "", CellCollection(4).InnerText.ToString)
                                            drRow("RazonSocialdelEmisor") = If(CellCollection(5).InnerText Is Nothing, "", CellCollection(5).InnerText.ToString)
                                            drRow("RFCReceptor") = If(CellCollection(6).InnerText Is Nothing, "", CellCollection(6).InnerText.ToString)
                                            drRow("RazonSocialdelReceptor") = If(CellCollection(7).InnerText Is Nothing, "", CellCollection(7).InnerText.ToString)
                                            drRow("FechadeEmision") = If(CellCollection(8).InnerText Is Nothing, "", CellCollection(8).InnerText.ToString)
                                            drRow("FechadeCertificacion") = If(CellCollection(9).InnerText Is Nothing, "", CellCollection(9).InnerText.ToString)
                                            drRow("FechaSolicitudAceptacionoRechazo") = If(CellCollection(10).InnerText Is Nothing, "", CellCollection(10).InnerText.ToString)
                                            drRow("PACqueCertifico") = If(CellCollection(11).InnerText Is Nothing, "", CellCollection(11).InnerText.ToString)
                                            drRow("Total") = If(CellCollection(12).InnerText Is Nothing, "", CellCollection(12).InnerText.ToString)
                                            drRow("EfectodelComprobante") = If(CellCollection(13).InnerText Is Nothing, "", CellCollection(13).InnerText.ToString)
                                            drRow("EstatusdeSolicitud") = If(CellCollection(14).InnerText Is Nothing, "", CellCollection(14).InnerText.ToString)

                                            ' Both counts were already checked to be 17, so these
                                            ' two guards always pass.
                                            If CellCollection.Count > 14 Then drRow("MotivoCancelacion") = If(CellCollection(15).InnerText Is Nothing, "", CellCollection(15).InnerText.ToString)
                                            If CellCollection.Count > 15 Then drRow("FolioSustitucion") = If(CellCollection(16).InnerText Is Nothing, "", CellCollection(16).InnerText.ToString)

                                            oDt.Rows.Add(drRow)

                                        End If
                                    End If

                                Next
                            Next
                        End If
                    End If

                    LOG("despues de llenar el datatable")

                End If
            End With

            Return oDt

        Catch ex As Exception
            ' Only the message is carried over, prefixed with the method name; the original
            ' exception object is not kept.
            Throw New Exception("GetCancelacionesPendientes: " + ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Each entry is the current date and time immediately followed by the text, with no separator
    ''' between them.
    ''' </summary>
    Sub LOG(ByVal text As String)

        Dim fileName As String = "{0}\{1}.TXT"
        ' With a base folder of C:\App this gives C:\App\LogWSC\<yyyy-MM-dd>.TXT, so each day gets
        ' its own file.
        Dim filePath As String = String.Format(fileName, logPath, DateTime.Now.Date.ToString("yyyy-MM-dd"))

        If Not Directory.Exists(logPath) Then
            Directory.CreateDirectory(logPath)
        End If

        ' The first entry of the day creates the file with no leading newline. Later entries put
        ' the newline before their text, so every entry sits on its own line.
        If Not File.Exists(filePath) Then
            Using oCreateTXT As StreamWriter = File.CreateText(filePath)
                oCreateTXT.WriteLine(Now() + text)
            End Using
        Else
            System.IO.File.AppendAllText(filePath, vbNewLine + Now() + text)
        End If



    End Sub


    ''' <summary>
    ''' Shared by all instances, so concurrent calls would restart and stop the same timer.
    ''' </summary>
    Private Shared WaitTimer As System.Windows.Forms.Timer
    Private Shared Property TimeOutExpired As Boolean
    Public Shared Property IsSelectingByDate As Boolean
    ''' <summary>
    ''' Stops the timer first, so the timeout fires at most once for each StartWait.
    ''' </summary>
    Private Shared Sub WaitTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        EndWait()
        TimeOutExpired = True
    End Sub
    Private Shared Sub StartWait()
        ' Creates the timer and attaches the handler once; later calls reuse it, so the handler is
        ' not attached twice.
        If WaitTimer Is Nothing Then
            WaitTimer = New System.Windows.Forms.Timer()
            AddHandler WaitTimer.Tick, AddressOf WaitTimer_Tick
        End If
        ' 60000 ms is one minute and 180000 ms is three minutes, and the value is set before each
        ' start.
        WaitTimer.Interval = If(IsSelectingByDate, 60000, 180000)
        WaitTimer.Start()
        TimeOutExpired = False
    End Sub

    Private Shared Sub EndWait()
        ' Needs StartWait to have created the timer already.
        WaitTimer.Stop()
    End Sub

End Class
End Namespace
