' Stand-in for the maker's LORVAVEX.MINETRA.WinForms.BaseMenuOptions (a menu option: its key, its
' parameters, and the form that owns what it opens) and xFrmProgress (a window that shows a
' progress table while the work that fills it runs). Written from this project's callers.
Imports System.Collections.Generic

Namespace LORVAVEX.MINETRA.WinForms

    Public MustInherit Class BaseMenuOptions
        ''' <summary>The option key the menu passed, e.g. "PCAN".</summary>
        Public Property OptionKeys As String
        ''' <summary>The option's parameters, in the order the menu passed them.</summary>
        Public Property ParameterList As New List(Of String)
        ''' <summary>The form that owns the windows the option opens; may be Nothing.</summary>
        Public Property ParentForm As Form

        Public Sub New(menuOptionKeys As String)
            OptionKeys = If(menuOptionKeys, "")
        End Sub

        ''' <summary>Runs the option.</summary>
        Public MustOverride Sub PerformOption()
    End Class

    ''' <summary>
    ''' Shows a table of progress rows. The table may be filled on the window's thread (the window
    ''' repaints after each change) or on another thread (changes are carried to the window).
    ''' </summary>
    Public Class xFrmProgress
        Inherits Form

        Private ReadOnly table As DataTable
        Private ReadOnly view As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
                                                        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells, .BackgroundColor = SystemColors.Window}
        Private ReadOnly status As New Label With {.Dock = DockStyle.Bottom, .Height = 22, .TextAlign = ContentAlignment.MiddleLeft}
        Private refreshPending As Boolean

        Public Sub New(progressTable As DataTable)
            table = progressTable
            Text = "Progreso"
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New Size(640, 360)
            Controls.Add(view)
            Controls.Add(status)
            If table IsNot Nothing Then
                AddHandler table.RowChanged, AddressOf Table_Changed
                AddHandler table.TableNewRow, AddressOf Table_Changed
                AddHandler table.RowDeleted, AddressOf Table_Changed
            End If
            ShowSnapshot()
        End Sub

        Private Sub Table_Changed(sender As Object, e As EventArgs)
            If IsDisposed Then Return
            If IsHandleCreated AndAlso InvokeRequired Then
                If refreshPending Then Return
                refreshPending = True
                BeginInvoke(New MethodInvoker(AddressOf ShowSnapshot))
            Else
                ShowSnapshot()
                If Visible Then Refresh()
            End If
        End Sub

        ''' <summary>Shows a copy of the table, scrolled to its last row.</summary>
        Private Sub ShowSnapshot()
            refreshPending = False
            If table Is Nothing OrElse IsDisposed Then Return
            Dim copy As DataTable
            SyncLock table
                copy = table.Copy()
            End SyncLock
            view.DataSource = copy
            Try
                If copy.Rows.Count > 0 AndAlso view.IsHandleCreated Then view.FirstDisplayedScrollingRowIndex = copy.Rows.Count - 1
            Catch ex As InvalidOperationException
            End Try
            status.Text = String.Format("{0} registros", copy.Rows.Count)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso table IsNot Nothing Then
                RemoveHandler table.RowChanged, AddressOf Table_Changed
                RemoveHandler table.TableNewRow, AddressOf Table_Changed
                RemoveHandler table.RowDeleted, AddressOf Table_Changed
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
