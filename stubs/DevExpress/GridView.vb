' Stand-in for DevExpress XtraGrid.Views.Grid (GridView, its options, RowStyle) and
' XtraGrid.Views.Grid.ViewInfo (GridHitInfo): a grid view drawn by a virtual-mode
' System.Windows.Forms.DataGridView. Rows have handles (data rows 0 and up in display order,
' group rows -1 and down); the view filters (find panel, auto-filter row), groups, sorts,
' sums, selects rows with check boxes and saves and restores its column layout as XML.
' Written from the project's callers.
Imports System.ComponentModel
Imports System.Xml.Linq
Imports DevExpress.Utils
Imports DevExpress.Data
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraGrid.Views.Grid

    Public Enum GridMultiSelectMode
        RowSelect = 0
        CellSelect = 1
        CheckBoxRowSelect = 2
    End Enum

    Public Enum GridBestFitMode
        [Default] = 0
        Fast = 1
        Full = 2
    End Enum

    Public Enum DrawFocusRectStyle
        None = 0
        CellFocus = 1
        RowFocus = 2
        RowFullFocus = 3
    End Enum

    Public Enum DetailExpandButtonMode
        [Default] = 0
        AlwaysEnabled = 1
        CheckDefaultDetail = 2
        CheckAllDetails = 3
    End Enum

    ''' <summary>Options whose change the view shows at once.</summary>
    Public Class ViewOptions
        Friend Owner As GridView
        Protected Sub Notify()
            If Owner IsNot Nothing Then Owner.OnOptionsChanged()
        End Sub
    End Class

    Public Class GridOptionsBehavior
        Inherits ViewOptions
        Private _editable As Boolean = True
        Private _readOnly As Boolean
        Public Property AllowAddRows As DefaultBoolean = DefaultBoolean.Default
        Public Property Editable As Boolean
            Get
                Return _editable
            End Get
            Set(value As Boolean)
                _editable = value
                Notify()
            End Set
        End Property
        Public Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
            Set(value As Boolean)
                _readOnly = value
                Notify()
            End Set
        End Property
    End Class

    Public Class GridOptionsSelection
        Inherits ViewOptions
        Private _multi As Boolean
        Private _mode As GridMultiSelectMode
        Public Property CheckBoxSelectorColumnWidth As Integer = 30
        Public Property ShowCheckBoxSelectorInGroupRow As DefaultBoolean = DefaultBoolean.Default
        Public Property ShowCheckBoxSelectorInColumnHeader As DefaultBoolean = DefaultBoolean.Default
        Public Property EnableAppearanceFocusedRow As Boolean = True
        Public Property EnableAppearanceFocusedCell As Boolean = True
        Public Property MultiSelect As Boolean
            Get
                Return _multi
            End Get
            Set(value As Boolean)
                _multi = value
                Notify()
            End Set
        End Property
        Public Property MultiSelectMode As GridMultiSelectMode
            Get
                Return _mode
            End Get
            Set(value As GridMultiSelectMode)
                _mode = value
                Notify()
            End Set
        End Property
    End Class

    Public Class GridOptionsView
        Inherits ViewOptions
        Private _footer, _autoFilter, _caption, _preview As Boolean
        Public Property ShowGroupPanel As Boolean = True
        Public Property ColumnAutoWidth As Boolean = True
        Public Property AutoCalcPreviewLineCount As Boolean
        Public Property BestFitMode As GridBestFitMode
        Public Property ShowPreviewRowLines As DefaultBoolean = DefaultBoolean.Default
        Public Property ShowFooter As Boolean
            Get
                Return _footer
            End Get
            Set(value As Boolean)
                _footer = value
                Notify()
            End Set
        End Property
        Public Property ShowAutoFilterRow As Boolean
            Get
                Return _autoFilter
            End Get
            Set(value As Boolean)
                _autoFilter = value
                Notify()
            End Set
        End Property
        Public Property ShowViewCaption As Boolean
            Get
                Return _caption
            End Get
            Set(value As Boolean)
                _caption = value
                Notify()
            End Set
        End Property
        Public Property ShowPreview As Boolean
            Get
                Return _preview
            End Get
            Set(value As Boolean)
                _preview = value
                Notify()
            End Set
        End Property
    End Class

    Public Class GridOptionsMenu
        Public Property ShowFooterItem As Boolean
        Public Property ShowGroupSummaryEditorItem As Boolean
    End Class

    Public Class GridOptionsDetail
        Public Property SmartDetailExpandButtonMode As DetailExpandButtonMode
    End Class

    Public Class GridViewAppearances
        Public ReadOnly Property Preview As New AppearanceObject()
        Public ReadOnly Property Row As New AppearanceObject()
    End Class

    Public Class RowStyleEventArgs
        Inherits EventArgs
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Appearance As AppearanceObject
        Public Property HighPriority As Boolean
        Public Sub New(rowHandle As Integer, appearance As AppearanceObject)
            Me.RowHandle = rowHandle
            Me.Appearance = appearance
        End Sub
    End Class

    Public Delegate Sub RowStyleEventHandler(sender As Object, e As RowStyleEventArgs)

    ''' <summary>
    ''' The grid view. Data rows have handles 0 and up in the order shown; group rows -1 and down.
    ''' </summary>
    Public Class GridView
        Inherits BaseView

        Public Event RowStyle As RowStyleEventHandler
        Public Event SelectionChanged As SelectionChangedEventHandler
        Public Event CustomColumnDisplayText As CustomColumnDisplayTextEventHandler
        Public Event CustomUnboundColumnData As CustomColumnDataEventHandler
        Public Event FocusedRowChanged As EventHandler

        Public ReadOnly Property Columns As GridColumnCollection
        Public ReadOnly Property GroupSummary As New GridGroupSummaryItemCollection()
        Public ReadOnly Property OptionsBehavior As New GridOptionsBehavior()
        Public ReadOnly Property OptionsSelection As New GridOptionsSelection()
        Public ReadOnly Property OptionsView As New GridOptionsView()
        Public ReadOnly Property OptionsMenu As New GridOptionsMenu()
        Public ReadOnly Property OptionsDetail As New GridOptionsDetail()
        Public ReadOnly Property Appearance As New GridViewAppearances()
        Public Property ChildGridLevelName As String = ""
        Public Property CustomizationFormBounds As Rectangle
        Public Property FocusRectStyle As DrawFocusRectStyle
        Public Property PreviewFieldName As String = ""
        Private _viewCaption As String = ""

        ' --- what is shown
        Private ReadOnly grid As New DataGridView()
        Private ReadOnly captionLabel As New Label With {.Dock = DockStyle.Top, .Height = 22, .TextAlign = ContentAlignment.MiddleCenter, .Visible = False, .BackColor = SystemColors.ControlLight}
        Private ReadOnly findPanel As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 30, .Visible = False}
        Private ReadOnly findBox As New TextBox With {.Width = 260}
        Private ReadOnly filterRow As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .Visible = False}
        Private ReadOnly footer As New Label With {.Dock = DockStyle.Bottom, .Height = 22, .TextAlign = ContentAlignment.MiddleLeft, .Visible = False, .BackColor = SystemColors.ControlLight}
        Private ReadOnly cellTip As New ToolTip()
        Private Const SelectorTag As String = "selector"

        ' --- data and state
        Private list As IList
        Private ReadOnly autoFilters As New Dictionary(Of GridColumn, String)
        Private ReadOnly selectedKeys As New HashSet(Of Object)
        Private ReadOnly unbound As New Dictionary(Of Object, Dictionary(Of String, Object))
        Private ReadOnly rowAppearances As New Dictionary(Of Integer, AppearanceObject)
        Private display As New List(Of RowEntry)
        Private dataRows As New List(Of Integer)
        Private groupRows As New List(Of RowEntry)
        Private findText As String = ""
        Private newItemIndex As Integer = -1
        Private focusedHandle As Integer = GridControl.InvalidRowHandle
        Private sortColumn As GridColumn
        Private sortDescending As Boolean
        Private dataDirty, columnsDirty, syncPending, syncing As Boolean

        ''' <summary>A shown row: a data row (its list index) or a group row (its rows).</summary>
        Private Class RowEntry
            Public IsGroup As Boolean
            Public Handle As Integer
            Public ListIndex As Integer
            Public Level As Integer
            Public Column As GridColumn
            Public Value As Object
            Public ReadOnly Children As New List(Of Integer)
        End Class

        Public Sub New()
            Columns = New GridColumnCollection(Me)
            For Each o As ViewOptions In {OptionsBehavior, OptionsSelection, OptionsView}
                o.Owner = Me
            Next
            With grid
                .Dock = DockStyle.Fill
                .VirtualMode = True
                .AllowUserToAddRows = False
                .AllowUserToDeleteRows = False
                .AllowUserToResizeRows = False
                .AutoGenerateColumns = False
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
                .RowHeadersWidth = 24
                .BackgroundColor = SystemColors.Window
                .ShowCellToolTips = True
            End With
            findPanel.Controls.Add(New Label With {.Text = "Buscar:", .AutoSize = True, .Margin = New Padding(4, 7, 2, 0)})
            findPanel.Controls.Add(findBox)
            Dim closeFind As New Button With {.Text = "Cerrar", .AutoSize = True}
            AddHandler closeFind.Click, Sub() HideFindPanel()
            findPanel.Controls.Add(closeFind)
            AddHandler findBox.TextChanged, Sub()
                                                findText = findBox.Text.Trim()
                                                MarkDataDirty()
                                            End Sub
            Host.Controls.Add(grid)
            Host.Controls.Add(footer)
            Host.Controls.Add(filterRow)
            Host.Controls.Add(findPanel)
            Host.Controls.Add(captionLabel)
            AddHandler Host.HandleCreated, Sub() SyncNow()
            AddHandler grid.CellValueNeeded, AddressOf Grid_CellValueNeeded
            AddHandler grid.CellValuePushed, AddressOf Grid_CellValuePushed
            AddHandler grid.CellMouseClick, AddressOf Grid_CellMouseClick
            AddHandler grid.CellContentClick, AddressOf Grid_CellContentClick
            AddHandler grid.CurrentCellDirtyStateChanged, Sub()
                                                              If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                          End Sub
            AddHandler grid.RowPrePaint, AddressOf Grid_RowPrePaint
            AddHandler grid.CellFormatting, AddressOf Grid_CellFormatting
            AddHandler grid.CellPainting, AddressOf Grid_CellPainting
            AddHandler grid.RowPostPaint, AddressOf Grid_RowPostPaint
            AddHandler grid.CellToolTipTextNeeded, AddressOf Grid_CellToolTipTextNeeded
            AddHandler grid.CurrentCellChanged, AddressOf Grid_CurrentCellChanged
            AddHandler grid.SelectionChanged, AddressOf Grid_SelectionChanged
            AddHandler grid.MouseMove, AddressOf Grid_MouseMove
            AddHandler grid.DataError, Sub(s, e) e.ThrowException = False
        End Sub

        Public Property ViewCaption As String
            Get
                Return _viewCaption
            End Get
            Set(value As String)
                _viewCaption = value
                OnOptionsChanged()
            End Set
        End Property

#Region "Data source and rows"

        ''' <summary>The list a data source shows: a DataTable's or DataSet table's view, or the list itself.</summary>
        Public Shared Function ResolveList(source As Object, Optional member As String = "") As IList
            If source Is Nothing Then Return Nothing
            Dim ds = TryCast(source, DataSet)
            If ds IsNot Nothing Then
                If Not String.IsNullOrEmpty(member) AndAlso ds.Tables.Contains(member) Then Return ds.Tables(member).DefaultView
                Return If(ds.Tables.Count > 0, ds.Tables(0).DefaultView, Nothing)
            End If
            If TypeOf source Is DataTable Then Return DirectCast(source, DataTable).DefaultView
            If TypeOf source Is IListSource Then Return DirectCast(source, IListSource).GetList()
            If TypeOf source Is IList Then Return DirectCast(source, IList)
            If TypeOf source Is IEnumerable Then Return New ArrayList(DirectCast(source, IEnumerable).Cast(Of Object).ToArray())
            Return Nothing
        End Function

        Private Shared ReadOnly NotFound As New Object()

        ''' <summary>The value of a field of a list item (DataRowView, DataRow or object), case-insensitive.</summary>
        Public Shared Function GetItemValue(item As Object, field As String) As Object
            Dim v = GetItemValueOrNotFound(item, field)
            Return If(v Is NotFound, Nothing, v)
        End Function

        Private Shared Function GetItemValueOrNotFound(item As Object, field As String) As Object
            If item Is Nothing OrElse String.IsNullOrEmpty(field) Then Return NotFound
            Dim row As DataRow = If(TryCast(item, DataRowView)?.Row, TryCast(item, DataRow))
            If row IsNot Nothing Then
                If Not row.Table.Columns.Contains(field) OrElse row.RowState = DataRowState.Deleted OrElse row.RowState = DataRowState.Detached Then Return NotFound
                Return row(field)
            End If
            Dim pd = TypeDescriptor.GetProperties(item).Find(field, True)
            If pd Is Nothing Then Return NotFound
            Return pd.GetValue(item)
        End Function

        Private Shared Function RowKey(item As Object) As Object
            Dim drv = TryCast(item, DataRowView)
            Return If(drv IsNot Nothing, CObj(drv.Row), item)
        End Function

        Friend Overrides Sub SetDataSource(source As Object, member As String, Optional keepState As Boolean = False)
            Dim bl = TryCast(list, IBindingList)
            If bl IsNot Nothing Then RemoveHandler bl.ListChanged, AddressOf List_ListChanged
            list = ResolveList(source, member)
            bl = TryCast(list, IBindingList)
            If bl IsNot Nothing Then AddHandler bl.ListChanged, AddressOf List_ListChanged
            If Not keepState Then
                selectedKeys.Clear()
                unbound.Clear()
                newItemIndex = -1
                focusedHandle = 0
            End If
            If Columns.Count = 0 AndAlso list IsNot Nothing Then PopulateColumns()
            columnsDirty = True
            MarkDataDirty()
        End Sub

        ''' <summary>Adds a visible column for each field of the data (a view without columns shows all).</summary>
        Public Sub PopulateColumns()
            Dim props As PropertyDescriptorCollection = Nothing
            If TypeOf list Is ITypedList Then
                props = DirectCast(list, ITypedList).GetItemProperties(Nothing)
            ElseIf list IsNot Nothing AndAlso list.Count > 0 Then
                props = TypeDescriptor.GetProperties(list(0))
            ElseIf list IsNot Nothing Then
                Dim itemType = list.GetType().GetGenericArguments().FirstOrDefault()
                If itemType IsNot Nothing Then props = TypeDescriptor.GetProperties(itemType)
            End If
            If props Is Nothing Then Return
            For Each pd As PropertyDescriptor In props
                If GetType(IList).IsAssignableFrom(pd.PropertyType) Then Continue For
                Columns.Add(New GridColumn With {.FieldName = pd.Name, .Caption = pd.DisplayName, .Visible = True})
            Next
        End Sub

        Private Sub List_ListChanged(sender As Object, e As ListChangedEventArgs)
            If e.ListChangedType = ListChangedType.ItemChanged Then
                ScheduleSync()
            Else
                MarkDataDirty()
            End If
        End Sub

        Friend Sub OnColumnsChanged()
            columnsDirty = True
            MarkDataDirty()
        End Sub

        Friend Sub OnOptionsChanged()
            columnsDirty = True
            ScheduleSync()
        End Sub

        Private Sub MarkDataDirty()
            dataDirty = True
            ScheduleSync()
        End Sub

        Protected Overrides Sub OnEndInit()
            columnsDirty = True
            MarkDataDirty()
        End Sub

        Private Function GroupColumns() As List(Of GridColumn)
            Return Columns.Where(Function(c) c.GroupIndex >= 0).OrderBy(Function(c) c.GroupIndex).ToList()
        End Function

        ''' <summary>Rebuilds the shown rows: filters, sorts by grouping and sort column, makes group rows.</summary>
        Private Sub EnsureData()
            If Not dataDirty Then Return
            dataDirty = False
            Dim newDisplay As New List(Of RowEntry)
            Dim newData As New List(Of Integer)
            Dim newGroups As New List(Of RowEntry)
            Dim src = list
            If src IsNot Nothing Then
                Dim groupCols = GroupColumns()
                Dim keys As New List(Of GridColumn)(groupCols)
                If sortColumn IsNot Nothing Then keys.Add(sortColumn)
                Dim indexes = Enumerable.Range(0, src.Count).Where(Function(i) PassesFilter(src, i)).ToList()
                Dim ordered As IEnumerable(Of Integer) = indexes
                If keys.Count > 0 Then
                    ordered = indexes.OrderBy(Function(i) i, New RowComparer(Me, src, keys, If(sortColumn Is Nothing, -1, keys.Count - 1), sortDescending))
                End If
                Dim open As New List(Of RowEntry)
                For Each i In ordered
                    For level = 0 To groupCols.Count - 1
                        Dim v = GetValue(src, i, groupCols(level))
                        If open.Count > level AndAlso Object.Equals(NormalizeKey(open(level).Value), NormalizeKey(v)) Then Continue For
                        If open.Count > level Then open.RemoveRange(level, open.Count - level)
                        Dim g As New RowEntry With {.IsGroup = True, .Handle = -(newGroups.Count + 1), .Level = level, .Column = groupCols(level), .Value = v}
                        newGroups.Add(g)
                        newDisplay.Add(g)
                        open.Add(g)
                    Next
                    Dim h = newData.Count
                    newData.Add(i)
                    newDisplay.Add(New RowEntry With {.Handle = h, .ListIndex = i, .Level = groupCols.Count})
                    For Each g In open : g.Children.Add(h) : Next
                Next
            End If
            display = newDisplay
            dataRows = newData
            groupRows = newGroups
        End Sub

        Private Shared Function NormalizeKey(v As Object) As Object
            Return If(v Is Nothing OrElse TypeOf v Is DBNull, Nothing, v)
        End Function

        Private Class RowComparer
            Implements IComparer(Of Integer)
            Private ReadOnly view As GridView, src As IList, keys As List(Of GridColumn), sortKey As Integer, desc As Boolean
            Public Sub New(view As GridView, src As IList, keys As List(Of GridColumn), sortKey As Integer, desc As Boolean)
                Me.view = view : Me.src = src : Me.keys = keys : Me.sortKey = sortKey : Me.desc = desc
            End Sub
            Public Function Compare(x As Integer, y As Integer) As Integer Implements IComparer(Of Integer).Compare
                For k = 0 To keys.Count - 1
                    Dim a = NormalizeKey(view.GetValue(src, x, keys(k))), b = NormalizeKey(view.GetValue(src, y, keys(k)))
                    Dim c As Integer
                    If a Is Nothing OrElse b Is Nothing Then
                        c = If(a Is Nothing, If(b Is Nothing, 0, -1), 1)
                    ElseIf TypeOf a Is IComparable AndAlso a.GetType() Is b.GetType() Then
                        c = DirectCast(a, IComparable).CompareTo(b)
                    Else
                        c = String.Compare(Convert.ToString(a), Convert.ToString(b), StringComparison.CurrentCultureIgnoreCase)
                    End If
                    If k = sortKey AndAlso desc Then c = -c
                    If c <> 0 Then Return c
                Next
                Return 0
            End Function
        End Class

        Private Function PassesFilter(src As IList, i As Integer) As Boolean
            For Each kv In autoFilters
                If kv.Value = "" Then Continue For
                Dim text = GetDisplayText(src, i, kv.Key)
                Dim pattern = kv.Value.Replace("%", "")
                If kv.Key.OptionsFilter.AutoFilterCondition = AutoFilterCondition.Default OrElse kv.Key.OptionsFilter.AutoFilterCondition = AutoFilterCondition.BeginsWith Then
                    If Not kv.Value.StartsWith("%") AndAlso Not text.StartsWith(pattern, StringComparison.CurrentCultureIgnoreCase) Then Return False
                    If kv.Value.StartsWith("%") AndAlso text.IndexOf(pattern, StringComparison.CurrentCultureIgnoreCase) < 0 Then Return False
                ElseIf kv.Key.OptionsFilter.AutoFilterCondition = AutoFilterCondition.Equals Then
                    If Not text.Equals(pattern, StringComparison.CurrentCultureIgnoreCase) Then Return False
                ElseIf text.IndexOf(pattern, StringComparison.CurrentCultureIgnoreCase) < 0 Then
                    Return False
                End If
            Next
            If findText = "" Then Return True
            For Each c In Columns
                If c.Visible AndAlso GetDisplayText(src, i, c).IndexOf(findText, StringComparison.CurrentCultureIgnoreCase) >= 0 Then Return True
            Next
            Return False
        End Function

        Private Function GetValue(src As IList, index As Integer, col As GridColumn) As Object
            Return GetValueByField(src, index, col.FieldName, col)
        End Function

        Private Function GetValueByField(src As IList, index As Integer, field As String, col As GridColumn) As Object
            If src Is Nothing OrElse index < 0 OrElse index >= src.Count Then Return Nothing
            Dim item = src(index)
            Dim v = GetItemValueOrNotFound(item, field)
            If v IsNot NotFound Then Return v
            If col Is Nothing Then col = Columns.ColumnByFieldName(field)
            If col IsNot Nothing AndAlso CustomUnboundColumnDataEvent IsNot Nothing Then
                Dim e As New CustomColumnDataEventArgs(col, index, item, Nothing, True)
                RaiseEvent CustomUnboundColumnData(Me, e)
                Return e.Value
            End If
            Dim values As Dictionary(Of String, Object) = Nothing
            If unbound.TryGetValue(RowKey(item), values) AndAlso values.ContainsKey(field.ToUpperInvariant()) Then Return values(field.ToUpperInvariant())
            Return Nothing
        End Function

        Private Function GetDisplayText(src As IList, index As Integer, col As GridColumn) As String
            Dim v = GetValue(src, index, col)
            Dim text As String
            If col.ColumnEdit IsNot Nothing AndAlso Not TypeOf col.ColumnEdit Is RepositoryItemCheckEdit Then
                text = col.ColumnEdit.GetDisplayText(v)
            Else
                text = col.DisplayFormat.GetDisplayText(v)
            End If
            If CustomColumnDisplayTextEvent IsNot Nothing Then
                Dim e As New CustomColumnDisplayTextEventArgs(col, v, text, index)
                RaiseEvent CustomColumnDisplayText(Me, e)
                text = e.DisplayText
            End If
            Return If(text, "")
        End Function

        ''' <summary>The list index of a data row handle, or -1.</summary>
        Private Function ListIndexOf(rowHandle As Integer) As Integer
            EnsureData()
            If rowHandle = GridControl.NewItemRowHandle Then Return newItemIndex
            If rowHandle >= 0 AndAlso rowHandle < dataRows.Count Then Return dataRows(rowHandle)
            Return -1
        End Function

        Private Function GroupOf(rowHandle As Integer) As RowEntry
            EnsureData()
            Dim k = -CLng(rowHandle) - 1
            If rowHandle < 0 AndAlso rowHandle <> GridControl.NewItemRowHandle AndAlso k < groupRows.Count Then Return groupRows(k)
            Return Nothing
        End Function

        Public Function IsGroupRow(rowHandle As Integer) As Boolean
            Return GroupOf(rowHandle) IsNot Nothing
        End Function

        Public Function IsDataRow(rowHandle As Integer) As Boolean
            Return ListIndexOf(rowHandle) >= 0
        End Function

        Public Function GetRowCellValue(rowHandle As Integer, fieldName As String) As Object
            Dim idx = ListIndexOf(rowHandle)
            If idx >= 0 Then Return GetValueByField(list, idx, fieldName, Nothing)
            Dim g = GroupOf(rowHandle)
            If g IsNot Nothing AndAlso String.Equals(g.Column.FieldName, fieldName, StringComparison.OrdinalIgnoreCase) Then Return g.Value
            Return Nothing
        End Function

        Public Function GetRowCellValue(rowHandle As Integer, column As GridColumn) As Object
            If column Is Nothing Then Return Nothing
            Return GetRowCellValue(rowHandle, column.FieldName)
        End Function

        Public Function GetRowCellDisplayText(rowHandle As Integer, column As GridColumn) As String
            Dim idx = ListIndexOf(rowHandle)
            Return If(idx >= 0, GetDisplayText(list, idx, column), "")
        End Function

        Public Sub SetRowCellValue(rowHandle As Integer, fieldName As String, value As Object)
            Dim idx = ListIndexOf(rowHandle)
            If idx < 0 Then Return
            Dim item = list(idx)
            Dim row As DataRow = If(TryCast(item, DataRowView)?.Row, TryCast(item, DataRow))
            If row IsNot Nothing AndAlso row.Table.Columns.Contains(fieldName) Then
                Dim newValue = If(value, DBNull.Value)
                If Not Object.Equals(row(fieldName), newValue) Then row(fieldName) = newValue
                Return
            End If
            Dim pd = If(row Is Nothing, TypeDescriptor.GetProperties(item).Find(fieldName, True), Nothing)
            If pd IsNot Nothing AndAlso Not pd.IsReadOnly Then
                Dim t = If(Nullable.GetUnderlyingType(pd.PropertyType), pd.PropertyType)
                Dim converted = If(value Is Nothing OrElse TypeOf value Is DBNull OrElse t.IsInstanceOfType(value), If(TypeOf value Is DBNull, Nothing, value), Convert.ChangeType(value, t))
                If Not Object.Equals(pd.GetValue(item), converted) Then
                    pd.SetValue(item, converted)
                    ScheduleSync()
                End If
                Return
            End If
            Dim values As Dictionary(Of String, Object) = Nothing
            If Not unbound.TryGetValue(RowKey(item), values) Then
                values = New Dictionary(Of String, Object)
                unbound(RowKey(item)) = values
            End If
            values(fieldName.ToUpperInvariant()) = value
            ScheduleSync()
        End Sub

        Public Sub SetRowCellValue(rowHandle As Integer, column As GridColumn, value As Object)
            If column IsNot Nothing Then SetRowCellValue(rowHandle, column.FieldName, value)
        End Sub

        ''' <summary>The list item of a data row (a DataRowView for a DataTable source).</summary>
        Public Function GetRow(rowHandle As Integer) As Object
            Dim idx = ListIndexOf(rowHandle)
            Return If(idx >= 0, list(idx), Nothing)
        End Function

        Public Function GetDataRow(rowHandle As Integer) As DataRow
            Return TryCast(GetRow(rowHandle), DataRowView)?.Row
        End Function

        Public Function GetFocusedRow() As Object
            Return GetRow(FocusedRowHandle)
        End Function

        ''' <summary>The shown rows, group rows included.</summary>
        Public ReadOnly Property RowCount As Integer
            Get
                EnsureData()
                Return display.Count
            End Get
        End Property

        Public ReadOnly Property DataRowCount As Integer
            Get
                EnsureData()
                Return dataRows.Count
            End Get
        End Property

        Public Property FocusedRowHandle As Integer
            Get
                EnsureData()
                If focusedHandle = GridControl.NewItemRowHandle AndAlso newItemIndex >= 0 Then Return focusedHandle
                If focusedHandle >= 0 AndAlso focusedHandle < dataRows.Count Then Return focusedHandle
                If GroupOf(focusedHandle) IsNot Nothing Then Return focusedHandle
                Return If(display.Count > 0, display(0).Handle, GridControl.InvalidRowHandle)
            End Get
            Set(value As Integer)
                focusedHandle = value
                If grid.IsHandleCreated AndAlso Not grid.InvokeRequired Then FocusGridRow()
                If GridControl IsNot Nothing AndAlso GridControl.MainView Is Me Then GridControl.UpdateDetail()
            End Set
        End Property

        ''' <summary>Adds an item to a list that allows it; its handle is GridControl.NewItemRowHandle.</summary>
        Public Sub AddNewRow()
            Dim bl = TryCast(list, IBindingList)
            If bl Is Nothing OrElse Not bl.AllowNew Then Return
            Dim item = bl.AddNew()
            Dim idx = list.IndexOf(item)
            If TypeOf list Is ICancelAddNew Then DirectCast(list, ICancelAddNew).EndNew(idx)
            Dim drv = TryCast(item, DataRowView)
            If drv IsNot Nothing Then drv.EndEdit()
            newItemIndex = list.IndexOf(item)
            focusedHandle = GridControl.NewItemRowHandle
            MarkDataDirty()
        End Sub

        Public ReadOnly Property VisibleColumns As List(Of GridColumn)
            Get
                Return Columns.Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex).ToList()
            End Get
        End Property

#End Region

#Region "Selection"

        Private ReadOnly Property CheckBoxMode As Boolean
            Get
                Return OptionsSelection.MultiSelect AndAlso OptionsSelection.MultiSelectMode = GridMultiSelectMode.CheckBoxRowSelect
            End Get
        End Property

        Private Function IsSelectedData(handle As Integer) As Boolean
            Dim idx = ListIndexOf(handle)
            Return idx >= 0 AndAlso selectedKeys.Contains(RowKey(list(idx)))
        End Function

        Public Function IsRowSelected(rowHandle As Integer) As Boolean
            If Not CheckBoxMode Then Return GetSelectedRows().Contains(rowHandle)
            Dim g = GroupOf(rowHandle)
            If g IsNot Nothing Then Return g.Children.Count > 0 AndAlso g.Children.All(AddressOf IsSelectedData)
            Return IsSelectedData(rowHandle)
        End Function

        ''' <summary>The selected rows in the order shown; a group row counts when all its rows are selected.</summary>
        Public Function GetSelectedRows() As Integer()
            EnsureData()
            If CheckBoxMode Then
                Return display.Where(Function(r) If(r.IsGroup, r.Children.Count > 0 AndAlso r.Children.All(AddressOf IsSelectedData), IsSelectedData(r.Handle))).Select(Function(r) r.Handle).ToArray()
            End If
            If grid.IsHandleCreated AndAlso Not grid.InvokeRequired AndAlso grid.SelectedRows.Count > 0 Then
                Return grid.SelectedRows.Cast(Of DataGridViewRow).Where(Function(r) r.Index < display.Count).OrderBy(Function(r) r.Index).Select(Function(r) display(r.Index).Handle).ToArray()
            End If
            Dim f = FocusedRowHandle
            Return If(f = GridControl.InvalidRowHandle, New Integer() {}, New Integer() {f})
        End Function

        Public ReadOnly Property SelectedRowsCount As Integer
            Get
                Return GetSelectedRows().Length
            End Get
        End Property

        Public Sub SelectRow(rowHandle As Integer)
            SetSelected(rowHandle, True, True)
        End Sub

        Public Sub UnselectRow(rowHandle As Integer)
            SetSelected(rowHandle, False, True)
        End Sub

        Private Sub SetSelected(rowHandle As Integer, value As Boolean, raise As Boolean)
            Dim g = GroupOf(rowHandle)
            If g IsNot Nothing Then
                For Each h In g.Children.ToArray() : SetSelected(h, value, raise) : Next
                Return
            End If
            Dim idx = ListIndexOf(rowHandle)
            If idx < 0 Then Return
            Dim key = RowKey(list(idx))
            Dim changed = If(value, selectedKeys.Add(key), selectedKeys.Remove(key))
            InvalidateGrid()
            If changed AndAlso raise Then RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs(If(value, CollectionChangeAction.Add, CollectionChangeAction.Remove), rowHandle))
        End Sub

        Public Sub SelectAll()
            EnsureData()
            For Each h In dataRows.Select(Function(x, i) i).ToArray() : SetSelected(h, True, False) : Next
            If Not CheckBoxMode AndAlso grid.IsHandleCreated AndAlso Not grid.InvokeRequired AndAlso grid.MultiSelect Then grid.SelectAll()
            RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs(CollectionChangeAction.Refresh, GridControl.InvalidRowHandle))
        End Sub

        Public Sub ClearSelection()
            selectedKeys.Clear()
            If Not CheckBoxMode AndAlso grid.IsHandleCreated AndAlso Not grid.InvokeRequired Then grid.ClearSelection()
            InvalidateGrid()
            RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs(CollectionChangeAction.Refresh, GridControl.InvalidRowHandle))
        End Sub

#End Region

#Region "Grouping, find panel, layout"

        Public Sub ClearGrouping()
            For Each c In Columns.Where(Function(x) x.GroupIndex >= 0).ToArray() : c.GroupIndex = -1 : Next
        End Sub

        Public Sub ShowFindPanel()
            findPanel.Visible = True
            If findBox.IsHandleCreated Then findBox.Focus()
        End Sub

        Public Sub HideFindPanel()
            findPanel.Visible = False
            findBox.Text = ""
        End Sub

        Public ReadOnly Property IsFindPanelVisible As Boolean
            Get
                Return findPanel.Visible
            End Get
        End Property

        Public Sub BestFitColumns()
            SyncNow()
            If Not grid.IsHandleCreated Then Return
            For Each dc As DataGridViewColumn In grid.Columns
                Dim c = TryCast(dc.Tag, GridColumn)
                If c Is Nothing Then Continue For
                dc.Width = Math.Max(dc.GetPreferredWidth(DataGridViewAutoSizeColumnMode.DisplayedCells, True), 40)
                c.Width = dc.Width
            Next
        End Sub

        ''' <summary>Writes the columns' caption, visibility, order, width and grouping to an XML file.</summary>
        Public Sub SaveLayoutToXml(path As String)
            Dim root As New XElement("GridViewLayout", New XAttribute("Name", Name))
            For Each c In Columns
                root.Add(New XElement("Column", New XAttribute("Name", c.Name), New XAttribute("FieldName", c.FieldName),
                                      New XAttribute("Caption", c.Caption), New XAttribute("VisibleIndex", c.VisibleIndex),
                                      New XAttribute("Width", c.Width), New XAttribute("GroupIndex", c.GroupIndex)))
            Next
            If sortColumn IsNot Nothing Then root.Add(New XAttribute("SortField", sortColumn.FieldName), New XAttribute("SortDescending", sortDescending))
            root.Save(path)
        End Sub

        ''' <summary>Applies a layout written by SaveLayoutToXml; columns are matched by Name, then FieldName.</summary>
        Public Sub RestoreLayoutFromXml(path As String)
            Dim root = XElement.Load(path)
            For Each el In root.Elements("Column")
                Dim col = Columns.ColumnByName(CStr(el.Attribute("Name")))
                If col Is Nothing OrElse String.IsNullOrEmpty(col.Name) Then col = Columns.ColumnByFieldName(CStr(el.Attribute("FieldName")))
                If col Is Nothing Then Continue For
                If el.Attribute("Caption") IsNot Nothing Then col.Caption = CStr(el.Attribute("Caption"))
                If el.Attribute("VisibleIndex") IsNot Nothing Then col.VisibleIndex = CInt(el.Attribute("VisibleIndex"))
                If el.Attribute("Width") IsNot Nothing Then col.Width = CInt(el.Attribute("Width"))
                If el.Attribute("GroupIndex") IsNot Nothing Then col.GroupIndex = CInt(el.Attribute("GroupIndex"))
            Next
            sortColumn = If(root.Attribute("SortField") Is Nothing, Nothing, Columns.ColumnByFieldName(CStr(root.Attribute("SortField"))))
            sortDescending = root.Attribute("SortDescending") IsNot Nothing AndAlso CBool(root.Attribute("SortDescending"))
            OnColumnsChanged()
        End Sub

        ''' <summary>The row, column and part of the view under a point of the grid control.</summary>
        Public Function CalcHitInfo(pt As Point) As GridHitInfo
            Dim info As New GridHitInfo()
            If Not grid.IsHandleCreated OrElse GridControl Is Nothing OrElse Not GridControl.IsHandleCreated Then Return info
            Dim p = grid.PointToClient(GridControl.PointToScreen(pt))
            Dim ht = grid.HitTest(p.X, p.Y)
            If ht.ColumnIndex >= 0 Then info.Column = TryCast(grid.Columns(ht.ColumnIndex).Tag, GridColumn)
            If ht.RowIndex >= 0 AndAlso ht.RowIndex < display.Count Then info.RowHandle = display(ht.RowIndex).Handle
            Select Case ht.Type
                Case DataGridViewHitTestType.Cell
                    info.HitTest = If(display(ht.RowIndex).IsGroup, GridHitTest.RowGroupCell, GridHitTest.RowCell)
                Case DataGridViewHitTestType.RowHeader : info.HitTest = GridHitTest.RowIndicator
                Case DataGridViewHitTestType.ColumnHeader : info.HitTest = GridHitTest.Column
                Case Else : info.HitTest = GridHitTest.None
            End Select
            Return info
        End Function

#End Region

#Region "Showing the rows"

        Private Sub ScheduleSync()
            If InitCount > 0 OrElse Not Host.IsHandleCreated OrElse syncPending Then Return
            syncPending = True
            Try
                Host.BeginInvoke(New MethodInvoker(AddressOf SyncNow))
            Catch ex As InvalidOperationException
                syncPending = False
            End Try
        End Sub

        ''' <summary>Brings the DataGridView up to date with the columns, rows and options.</summary>
        Private Sub SyncNow()
            syncPending = False
            If syncing OrElse InitCount > 0 OrElse (Host.IsHandleCreated AndAlso Host.InvokeRequired) Then Return
            syncing = True
            Try
                EnsureData()
                If columnsDirty Then BuildGridColumns()
                captionLabel.Text = ViewCaption
                captionLabel.Visible = OptionsView.ShowViewCaption AndAlso ViewCaption <> ""
                filterRow.Visible = OptionsView.ShowAutoFilterRow
                grid.MultiSelect = OptionsSelection.MultiSelect AndAlso Not CheckBoxMode
                If grid.RowCount <> display.Count Then
                    grid.RowCount = 0
                    grid.RowCount = display.Count
                End If
                FocusGridRow()
                UpdateFooter()
                grid.Invalidate()
            Finally
                syncing = False
            End Try
            If GridControl IsNot Nothing AndAlso GridControl.MainView Is Me Then GridControl.UpdateDetail()
        End Sub

        Private Sub InvalidateGrid()
            If grid.IsHandleCreated AndAlso Not grid.InvokeRequired Then grid.Invalidate() Else ScheduleSync()
        End Sub

        Private Sub FocusGridRow()
            Dim i = display.FindIndex(Function(r) r.Handle = If(focusedHandle = GridControl.NewItemRowHandle, dataRows.IndexOf(newItemIndex), focusedHandle))
            If i < 0 OrElse grid.Columns.Count = 0 Then Return
            Dim col = grid.Columns.Cast(Of DataGridViewColumn).FirstOrDefault(Function(c) c.Visible)
            If col Is Nothing Then Return
            Try
                If grid.CurrentCell Is Nothing OrElse grid.CurrentCell.RowIndex <> i Then grid.CurrentCell = grid(col.Index, i)
            Catch ex As Exception
            End Try
        End Sub

        Private Sub BuildGridColumns()
            columnsDirty = False
            grid.Columns.Clear()
            filterRow.Controls.Clear()
            grid.RowHeadersVisible = True
            If CheckBoxMode Then
                grid.Columns.Add(New DataGridViewCheckBoxColumn With {.Tag = SelectorTag, .HeaderText = "", .ReadOnly = True, .Width = Math.Max(24, OptionsSelection.CheckBoxSelectorColumnWidth), .Frozen = True, .SortMode = DataGridViewColumnSortMode.NotSortable})
            End If
            Dim editableView = OptionsBehavior.Editable AndAlso Not OptionsBehavior.ReadOnly
            For Each c In VisibleColumns.Where(Function(x) x.GroupIndex < 0)
                Dim dc As DataGridViewColumn
                If TypeOf c.ColumnEdit Is RepositoryItemCheckEdit Then
                    dc = New DataGridViewCheckBoxColumn()
                ElseIf TypeOf c.ColumnEdit Is RepositoryItemButtonEdit AndAlso Not TypeOf c.ColumnEdit Is RepositoryItemLookUpEdit Then
                    dc = New DataGridViewButtonColumn()
                Else
                    dc = New DataGridViewTextBoxColumn()
                End If
                dc.HeaderText = c.GetCaption()
                dc.Name = If(c.Name <> "", c.Name, c.FieldName)
                dc.Width = If(c.Width > 0, c.Width, 75)
                dc.Tag = c
                dc.SortMode = DataGridViewColumnSortMode.Programmatic
                dc.ReadOnly = Not (editableView AndAlso c.OptionsColumn.AllowEdit AndAlso Not c.OptionsColumn.ReadOnly AndAlso (c.ColumnEdit Is Nothing OrElse Not c.ColumnEdit.ReadOnly))
                If c Is sortColumn Then dc.HeaderCell.SortGlyphDirection = If(sortDescending, SortOrder.Descending, SortOrder.Ascending)
                grid.Columns.Add(dc)
                Dim filterBox As New TextBox With {.Width = Math.Max(60, Math.Min(dc.Width, 140))}
                Dim existing As String = Nothing
                If autoFilters.TryGetValue(c, existing) Then filterBox.Text = existing
                Dim col = c
                AddHandler filterBox.TextChanged, Sub()
                                                      autoFilters(col) = filterBox.Text.Trim()
                                                      MarkDataDirty()
                                                  End Sub
                filterRow.Controls.Add(New Label With {.Text = dc.HeaderText & ":", .AutoSize = True, .Margin = New Padding(6, 6, 0, 0)})
                filterRow.Controls.Add(filterBox)
            Next
        End Sub

        Private Function GroupText(g As RowEntry) As String
            Dim text = g.Column.GetCaption() & ": " & If(g.Column.ColumnEdit IsNot Nothing, g.Column.ColumnEdit.GetDisplayText(g.Value), g.Column.DisplayFormat.GetDisplayText(g.Value))
            For Each s In GroupSummary
                Dim t = s.GetText(Me, g.Children)
                If t <> "" Then text &= "  " & t
            Next
            Return text
        End Function

        Private Sub UpdateFooter()
            footer.Visible = OptionsView.ShowFooter
            If Not footer.Visible Then Return
            Dim parts As New List(Of String)
            Dim all = Enumerable.Range(0, dataRows.Count).ToList()
            For Each c In VisibleColumns
                For Each s In c.Summary
                    Dim t = s.GetText(Me, all)
                    If t <> "" Then parts.Add(c.GetCaption() & ": " & t)
                Next
            Next
            footer.Text = String.Join("     ", parts)
        End Sub

        Private Function EntryAt(rowIndex As Integer) As RowEntry
            Dim d = display
            Return If(rowIndex >= 0 AndAlso rowIndex < d.Count, d(rowIndex), Nothing)
        End Function

        Private Sub Grid_CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs)
            Dim r = EntryAt(e.RowIndex)
            If r Is Nothing OrElse e.ColumnIndex < 0 Then Return
            Dim tag = grid.Columns(e.ColumnIndex).Tag
            If SelectorTag.Equals(tag) Then
                e.Value = IsRowSelected(r.Handle)
                Return
            End If
            Dim c = TryCast(tag, GridColumn)
            If c Is Nothing OrElse r.IsGroup Then Return
            If TypeOf c.ColumnEdit Is RepositoryItemCheckEdit Then
                e.Value = RepositoryItemCheckEdit.IsChecked(GetValue(list, r.ListIndex, c))
            Else
                e.Value = GetDisplayText(list, r.ListIndex, c)
            End If
        End Sub

        Private Sub Grid_CellValuePushed(sender As Object, e As DataGridViewCellValueEventArgs)
            Dim r = EntryAt(e.RowIndex)
            Dim c = TryCast(grid.Columns(e.ColumnIndex).Tag, GridColumn)
            If r Is Nothing OrElse r.IsGroup OrElse c Is Nothing Then Return
            SetRowCellValue(r.Handle, c, e.Value)
        End Sub

        Private Sub Grid_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs)
            If e.ColumnIndex < 0 OrElse Not SelectorTag.Equals(grid.Columns(e.ColumnIndex).Tag) Then
                If e.RowIndex = -1 AndAlso e.ColumnIndex >= 0 AndAlso TypeOf grid.Columns(e.ColumnIndex).Tag Is GridColumn Then
                    Dim c = DirectCast(grid.Columns(e.ColumnIndex).Tag, GridColumn)
                    sortDescending = (c Is sortColumn) AndAlso Not sortDescending
                    sortColumn = c
                    OnColumnsChanged()
                End If
                Return
            End If
            If e.RowIndex = -1 Then
                Dim selectAll = Not display.Where(Function(x) Not x.IsGroup).All(Function(x) IsSelectedData(x.Handle))
                For Each h In Enumerable.Range(0, dataRows.Count).ToArray()
                    SetSelected(h, selectAll, True)
                Next
                Return
            End If
            Dim r = EntryAt(e.RowIndex)
            If r Is Nothing Then Return
            If r.IsGroup AndAlso OptionsSelection.ShowCheckBoxSelectorInGroupRow = DefaultBoolean.False Then Return
            SetSelected(r.Handle, Not IsRowSelected(r.Handle), True)
        End Sub

        Private Sub Grid_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
            Dim c = TryCast(grid.Columns(e.ColumnIndex).Tag, GridColumn)
            Dim be = TryCast(c?.ColumnEdit, RepositoryItemButtonEdit)
            If be Is Nothing OrElse Not TypeOf grid.Columns(e.ColumnIndex) Is DataGridViewButtonColumn Then Return
            Dim r = EntryAt(e.RowIndex)
            If r Is Nothing OrElse r.IsGroup Then Return
            focusedHandle = r.Handle
            be.RaiseButtonClick(be, be.Buttons.FirstOrDefault())
        End Sub

        Private Sub Grid_RowPrePaint(sender As Object, e As DataGridViewRowPrePaintEventArgs)
            Dim r = EntryAt(e.RowIndex)
            rowAppearances.Remove(e.RowIndex)
            If r Is Nothing OrElse r.IsGroup OrElse RowStyleEvent Is Nothing Then Return
            Dim app As New AppearanceObject()
            Try
                RaiseEvent RowStyle(Me, New RowStyleEventArgs(r.Handle, app))
            Catch ex As Exception
            End Try
            rowAppearances(e.RowIndex) = app
        End Sub

        Private Sub Grid_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
            Dim app As AppearanceObject = Nothing
            If rowAppearances.TryGetValue(e.RowIndex, app) Then
                If app.BackColor <> Color.Empty Then e.CellStyle.BackColor = app.BackColor
                If app.ForeColor <> Color.Empty Then e.CellStyle.ForeColor = app.ForeColor
                If app.Font IsNot Nothing Then e.CellStyle.Font = app.Font
            End If
        End Sub

        Private Sub Grid_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
            Dim r = EntryAt(e.RowIndex)
            If r Is Nothing OrElse Not r.IsGroup OrElse e.ColumnIndex < 0 Then Return
            If SelectorTag.Equals(grid.Columns(e.ColumnIndex).Tag) Then Return
            Using b As New SolidBrush(SystemColors.ControlLight)
                e.Graphics.FillRectangle(b, e.CellBounds)
            End Using
            e.Handled = True
        End Sub

        Private Sub Grid_RowPostPaint(sender As Object, e As DataGridViewRowPostPaintEventArgs)
            Dim r = EntryAt(e.RowIndex)
            If r Is Nothing OrElse Not r.IsGroup Then Return
            Dim x = e.RowBounds.Left + If(grid.RowHeadersVisible, grid.RowHeadersWidth, 0) + 4 + r.Level * 16
            If CheckBoxMode AndAlso grid.Columns.Count > 0 Then x += grid.Columns(0).Width
            Using f As New Font(grid.Font, FontStyle.Bold)
                TextRenderer.DrawText(e.Graphics, GroupText(r), f, New Rectangle(x, e.RowBounds.Top, e.RowBounds.Width - x, e.RowBounds.Height), SystemColors.ControlText, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
            End Using
        End Sub

        Private Sub Grid_CellToolTipTextNeeded(sender As Object, e As DataGridViewCellToolTipTextNeededEventArgs)
            If Not OptionsView.ShowPreview OrElse PreviewFieldName = "" Then Return
            Dim r = EntryAt(e.RowIndex)
            If r IsNot Nothing AndAlso Not r.IsGroup Then e.ToolTipText = Convert.ToString(GetValueByField(list, r.ListIndex, PreviewFieldName, Nothing))
        End Sub

        Private Sub Grid_CurrentCellChanged(sender As Object, e As EventArgs)
            If syncing OrElse grid.CurrentCell Is Nothing Then Return
            Dim r = EntryAt(grid.CurrentCell.RowIndex)
            If r Is Nothing OrElse r.Handle = focusedHandle Then Return
            focusedHandle = r.Handle
            RaiseEvent FocusedRowChanged(Me, EventArgs.Empty)
            If GridControl IsNot Nothing AndAlso GridControl.MainView Is Me Then GridControl.UpdateDetail()
        End Sub

        Private Sub Grid_SelectionChanged(sender As Object, e As EventArgs)
            If syncing OrElse CheckBoxMode OrElse Not OptionsSelection.MultiSelect Then Return
            RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs(CollectionChangeAction.Refresh, FocusedRowHandle))
        End Sub

        Private Sub Grid_MouseMove(sender As Object, e As MouseEventArgs)
            If GridControl Is Nothing OrElse GridControl.ToolTipController Is Nothing Then Return
            Dim p = GridControl.PointToClient(grid.PointToScreen(e.Location))
            GridControl.ToolTipController.ProcessMouseMove(GridControl, p)
        End Sub

#End Region

    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid.ViewInfo

    Public Enum GridHitTest
        None = 0
        Column = 1
        ColumnEdge = 2
        RowIndicator = 3
        RowCell = 4
        RowGroupCell = 5
        TrimmedText = 6
        Footer = 7
        EmptyRow = 8
    End Enum

    Public Class GridHitInfo
        Public Property HitTest As GridHitTest = GridHitTest.None
        Public Property Column As Columns.GridColumn
        Public Property RowHandle As Integer = GridControl.InvalidRowHandle

        Public ReadOnly Property InRowCell As Boolean
            Get
                Return HitTest = GridHitTest.RowCell OrElse HitTest = GridHitTest.TrimmedText
            End Get
        End Property

        Public ReadOnly Property InRow As Boolean
            Get
                Return HitTest = GridHitTest.RowCell OrElse HitTest = GridHitTest.RowIndicator OrElse HitTest = GridHitTest.RowGroupCell OrElse HitTest = GridHitTest.TrimmedText
            End Get
        End Property
    End Class

End Namespace
