' Stand-in for the maker's grid and Excel helpers: LORVAVEX.MINETRA.WinForms.Common.Classes
' CLS_xtraGridControl (saves and restores a grid view's columns per form name and key, in a file
' of the data folder), CLS_Excel (exports a grid to an .xlsx file and opens it, through ClosedXML)
' and LORVAVEX.MINETRA.Tools.CLS_Excel (reads an .xls or .xlsx file into a DataSet, through
' ExcelDataReader). Written from this project's callers.
Imports System.IO
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid

Namespace LORVAVEX.MINETRA.WinForms.Common.Classes

    Friend Module DataFolders
        ''' <summary>A folder under the data folder (CANCELANET_DATA, or the working folder), created if missing.</summary>
        Public Function GetFolder(name As String) As String
            Dim root = Environment.GetEnvironmentVariable("CANCELANET_DATA")
            If String.IsNullOrEmpty(root) Then root = Environment.CurrentDirectory
            Dim path = IO.Path.Combine(root, name)
            Directory.CreateDirectory(path)
            Return path
        End Function

        Public Function SafeName(text As String) As String
            Dim s = If(text, "")
            For Each c In IO.Path.GetInvalidFileNameChars() : s = s.Replace(c, "_"c) : Next
            Return s
        End Function
    End Module

    ''' <summary>Keeps each grid view's column layout in Layouts/&lt;form&gt;_&lt;key&gt;_&lt;view&gt;.xml.</summary>
    Public Class CLS_xtraGridControl

        Public Shared Function GetLayoutPath(formName As String, key As String, view As GridView) As String
            Return Path.Combine(GetFolder("Layouts"), SafeName(String.Format("{0}_{1}_{2}.xml", formName, key, view.Name)))
        End Function

        Public Sub SaveDevexpressLayout(formName As String, key As String, view As GridView)
            If view Is Nothing Then Return
            view.SaveLayoutToXml(GetLayoutPath(formName, key, view))
        End Sub

        ''' <summary>Restores the layout saved for the form and key; False when none was saved.</summary>
        Public Function RestoreDevexpressLayout(formName As String, key As String, view As GridView) As Boolean
            If view Is Nothing Then Return False
            Dim path = GetLayoutPath(formName, key, view)
            If Not File.Exists(path) Then Return False
            view.RestoreLayoutFromXml(path)
            Return True
        End Function
    End Class

    Public Class CLS_Excel

        ''' <summary>
        ''' Writes the grid's main view (visible columns, rows as shown) to Exports/&lt;grid&gt;_&lt;time&gt;.xlsx
        ''' and opens it with the program the system associates; returns the file's path.
        ''' </summary>
        Public Shared Function ExportAndOpenExcelFile(grid As GridControl) As String
            Dim view = TryCast(grid?.MainView, GridView)
            If view Is Nothing Then Throw New ArgumentException("El control no tiene una vista de cuadrícula.")
            Dim path = IO.Path.Combine(GetFolder("Exports"), SafeName(String.Format("{0}_{1:yyyyMMdd_HHmmss}.xlsx", If(grid.Name = "", "Grid", grid.Name), Date.Now)))
            ExportToXlsx(view, path)
            Try
                Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
            Catch ex As Exception
                MessageBox.Show(String.Format("El archivo se guardó en: {0}", path), "Exportar a Excel", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
            Return path
        End Function

        ''' <summary>Writes a header row of captions and one row per data row; numbers and dates keep their type.</summary>
        Public Shared Sub ExportToXlsx(view As GridView, path As String)
            Dim columns = view.VisibleColumns
            Using wb As New ClosedXML.Excel.XLWorkbook()
                Dim ws = wb.Worksheets.Add(If(String.IsNullOrEmpty(view.ViewCaption), "Hoja1", Left(SafeName(view.ViewCaption), 31)))
                For c = 0 To columns.Count - 1
                    ws.Cell(1, c + 1).Value = columns(c).GetCaption()
                    ws.Cell(1, c + 1).Style.Font.Bold = True
                Next
                For r = 0 To view.DataRowCount - 1
                    For c = 0 To columns.Count - 1
                        Dim v = view.GetRowCellValue(r, columns(c))
                        Dim cell = ws.Cell(r + 2, c + 1)
                        If TypeOf v Is Date OrElse TypeOf v Is Boolean OrElse (v IsNot Nothing AndAlso TypeOf v IsNot String AndAlso IsNumeric(v) AndAlso columns(c).ColumnEdit Is Nothing) Then
                            cell.Value = v
                        Else
                            cell.Value = view.GetRowCellDisplayText(r, columns(c))
                            cell.DataType = ClosedXML.Excel.XLDataType.Text
                        End If
                    Next
                Next
                ws.Columns().AdjustToContents()
                wb.SaveAs(path)
            End Using
        End Sub
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.Tools

    Public Class CLS_Excel

        ''' <summary>
        ''' Reads every sheet of an .xls or .xlsx file into a table named after the sheet: the first
        ''' row gives the column names, the other rows the values as text.
        ''' </summary>
        Public Shared Function GetExcelDataSet(path As String) As DataSet
            Dim ds As New DataSet()
            Using stream = File.Open(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using reader = ExcelDataReader.ExcelReaderFactory.CreateReader(stream)
                    Do
                        Dim table As New DataTable(reader.Name)
                        Dim header = True
                        While reader.Read()
                            If header Then
                                For i = 0 To reader.FieldCount - 1
                                    Dim name = Convert.ToString(reader.GetValue(i)).Trim()
                                    If name = "" Then name = "Column" & (i + 1)
                                    Dim unique = name, n = 1
                                    While table.Columns.Contains(unique)
                                        n += 1
                                        unique = name & n
                                    End While
                                    table.Columns.Add(unique, GetType(String))
                                Next
                                header = False
                                Continue While
                            End If
                            Dim values(table.Columns.Count - 1) As Object
                            Dim empty = True
                            For i = 0 To Math.Min(reader.FieldCount, table.Columns.Count) - 1
                                Dim v = reader.GetValue(i)
                                If v Is Nothing Then
                                    values(i) = ""
                                Else
                                    values(i) = If(TypeOf v Is Date, DirectCast(v, Date).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                                    empty = False
                                End If
                            Next
                            If Not empty Then table.Rows.Add(values)
                        End While
                        ds.Tables.Add(table)
                    Loop While reader.NextResult()
                End Using
            End Using
            Return ds
        End Function
    End Class

End Namespace
