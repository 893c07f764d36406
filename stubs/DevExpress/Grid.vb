' Stand-in for DevExpress XtraGrid (GridControl, columns, summary items, level tree) and
' XtraGrid.Views.Base: the grid control hosts its main view and, for a DataSet with relations
' named by its level tree, a detail area showing the focused row's child rows through the
' level's view. Written from the project's callers on top of System.Windows.Forms.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraGrid

    Public Class GridSummaryItem
        Public Property SummaryType As Data.SummaryItemType = Data.SummaryItemType.None
        Public Property FieldName As String = ""
        Public Property DisplayFormat As String = ""
        Public Property Tag As Object

        ''' <summary>The summary's text for the rows given, from the view's values.</summary>
        Friend Function GetText(view As GridView, rowHandles As IEnumerable(Of Integer)) As String
            Dim value As Object = Nothing
            Dim nums As New List(Of Decimal)
            Dim count As Integer = 0
            For Each h In rowHandles
                count += 1
                Dim v = view.GetRowCellValue(h, FieldName)
                If v IsNot Nothing AndAlso Not TypeOf v Is DBNull Then
                    Dim d As Decimal
                    If TypeOf v Is IConvertible AndAlso Decimal.TryParse(Convert.ToString(v), d) Then nums.Add(d)
                End If
            Next
            Select Case SummaryType
                Case Data.SummaryItemType.Count : value = count
                Case Data.SummaryItemType.Sum : value = nums.Sum()
                Case Data.SummaryItemType.Min : value = If(nums.Count > 0, CObj(nums.Min()), Nothing)
                Case Data.SummaryItemType.Max : value = If(nums.Count > 0, CObj(nums.Max()), Nothing)
                Case Data.SummaryItemType.Average : value = If(nums.Count > 0, CObj(nums.Average()), Nothing)
                Case Else : Return ""
            End Select
            If value Is Nothing Then Return ""
            Try
                If String.IsNullOrEmpty(DisplayFormat) Then Return Convert.ToString(value)
                Return String.Format(DisplayFormat, value)
            Catch ex As FormatException
                Return Convert.ToString(value)
            End Try
        End Function
    End Class

    Public Class GridColumnSummaryItem
        Inherits GridSummaryItem
        Public Sub New()
        End Sub
        Public Sub New(summaryType As Data.SummaryItemType, fieldName As String, displayFormat As String)
            Me.SummaryType = summaryType
            Me.FieldName = fieldName
            Me.DisplayFormat = displayFormat
        End Sub
    End Class

    Public Class GridGroupSummaryItem
        Inherits GridSummaryItem
        Public Property ShowInGroupColumnFooter As GridColumn
        Public Sub New()
        End Sub
        Public Sub New(summaryType As Data.SummaryItemType, fieldName As String, showInColumn As GridColumn, displayFormat As String)
            Me.SummaryType = summaryType
            Me.FieldName = fieldName
            Me.ShowInGroupColumnFooter = showInColumn
            Me.DisplayFormat = displayFormat
        End Sub
    End Class

    Public Class GridColumnSummaryItemCollection
        Inherits Collection(Of GridColumnSummaryItem)
        Friend Changed As Action
        Public Sub AddRange(items As GridSummaryItem())
            For Each it In items
                Dim c = TryCast(it, GridColumnSummaryItem)
                If c Is Nothing Then c = New GridColumnSummaryItem(it.SummaryType, it.FieldName, it.DisplayFormat)
                Add(c)
            Next
            If Changed IsNot Nothing Then Changed()
        End Sub
    End Class

    Public Class GridGroupSummaryItemCollection
        Inherits Collection(Of GridSummaryItem)
        Public Sub AddRange(items As GridSummaryItem())
            For Each it In items : Add(it) : Next
        End Sub
    End Class

    Public Class GridLevelNode
        Public Property LevelTemplate As BaseView
        Public Property RelationName As String = ""
        Public ReadOnly Property Nodes As New Collection(Of GridLevelNode)
    End Class

    Public Class GridLevelNodeCollection
        Inherits Collection(Of GridLevelNode)
        Public Sub AddRange(nodes As GridLevelNode())
            For Each n In nodes : Add(n) : Next
        End Sub
    End Class

    Public Class GridLevelTree
        Public ReadOnly Property Nodes As New GridLevelNodeCollection()
    End Class

    ''' <summary>
    ''' The grid control: shows its DataSource through MainView. When the level tree names
    ''' relations of the data, the focused row's child rows show below, one tab per level.
    ''' </summary>
    Public Class GridControl
        Inherits UserControl
        Implements ISupportInitialize

        ''' <summary>The handle of the row that AddNewRow added last.</summary>
        Public Const NewItemRowHandle As Integer = Integer.MinValue + 1
        Public Const InvalidRowHandle As Integer = Integer.MinValue

        Public ReadOnly Property ViewCollection As New Global.DevExpress.XtraBars.Ribbon.NotifyList(Of BaseView)
        Public ReadOnly Property RepositoryItems As New Global.DevExpress.XtraBars.Ribbon.NotifyList(Of RepositoryItem)
        Public ReadOnly Property LevelTree As New GridLevelTree()
        Public Property MenuManager As Object
        Public Property ToolTipController As ToolTipController
        Public Property DataMember As String = ""
        Private _mainView As BaseView
        Private _dataSource As Object
        Private ReadOnly mainArea As New Panel With {.Dock = DockStyle.Fill}
        Private ReadOnly detailTabs As New TabControl With {.Dock = DockStyle.Bottom, .Height = 160, .Visible = False}
        Private ReadOnly splitter As New Splitter With {.Dock = DockStyle.Bottom, .Visible = False}

        Public Sub New()
            Size = New Size(400, 200)
            Controls.Add(mainArea)
            Controls.Add(splitter)
            Controls.Add(detailTabs)
        End Sub

        Public Property MainView As BaseView
            Get
                Return _mainView
            End Get
            Set(value As BaseView)
                If _mainView IsNot Nothing Then mainArea.Controls.Remove(_mainView.Host)
                _mainView = value
                If value IsNot Nothing Then
                    value.GridControl = Me
                    mainArea.Controls.Add(value.Host)
                    If _dataSource IsNot Nothing Then value.SetDataSource(_dataSource, DataMember)
                End If
            End Set
        End Property

        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                If IsHandleCreated AndAlso InvokeRequired Then
                    Invoke(Sub() DataSource = value)
                    Return
                End If
                _dataSource = value
                If _mainView IsNot Nothing Then _mainView.SetDataSource(value, DataMember)
                UpdateDetail()
            End Set
        End Property

        Public Sub RefreshDataSource()
            If _mainView IsNot Nothing Then _mainView.SetDataSource(_dataSource, DataMember, keepState:=True)
            UpdateDetail()
        End Sub

        ''' <summary>The view under a point of this control: a detail level's view or the main view.</summary>
        Public Function GetViewAt(pt As Point) As BaseView
            If detailTabs.Visible AndAlso detailTabs.Bounds.Contains(pt) AndAlso detailTabs.SelectedTab IsNot Nothing Then
                Return TryCast(detailTabs.SelectedTab.Tag, BaseView)
            End If
            Return _mainView
        End Function

        ''' <summary>Shows the child rows of the main view's focused row for each level.</summary>
        Friend Sub UpdateDetail()
            If IsHandleCreated AndAlso InvokeRequired Then
                BeginInvoke(New MethodInvoker(AddressOf UpdateDetail))
                Return
            End If
            Dim drv As DataRowView = Nothing
            Dim main = TryCast(_mainView, GridView)
            If main IsNot Nothing AndAlso LevelTree.Nodes.Count > 0 Then drv = TryCast(main.GetFocusedRow(), DataRowView)
            Dim shown = 0
            For Each node In LevelTree.Nodes
                Dim view = TryCast(node.LevelTemplate, GridView)
                If view Is Nothing Then Continue For
                Dim page = detailTabs.TabPages.Cast(Of TabPage).FirstOrDefault(Function(p) p.Tag Is view)
                Dim rel As DataRelation = Nothing
                If drv IsNot Nothing AndAlso drv.Row.Table.ChildRelations.Contains(node.RelationName) Then rel = drv.Row.Table.ChildRelations(node.RelationName)
                If rel Is Nothing Then
                    If page IsNot Nothing Then detailTabs.TabPages.Remove(page)
                    Continue For
                End If
                If page Is Nothing Then
                    page = New TabPage(node.RelationName) With {.Tag = view}
                    view.GridControl = Me
                    page.Controls.Add(view.Host)
                    detailTabs.TabPages.Add(page)
                End If
                view.SetDataSource(drv.CreateChildView(rel), "")
                shown += 1
            Next
            detailTabs.Visible = shown > 0
            splitter.Visible = shown > 0
            If shown > 0 Then detailTabs.Height = Math.Max(100, Height \ 3)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Columns

    Public Enum AutoFilterCondition
        [Default] = 0
        [Like] = 1
        Equals = 2
        Contains = 3
        BeginsWith = 4
    End Enum

    Public Class OptionsColumn
        Public Property [ReadOnly] As Boolean
        Public Property AllowEdit As Boolean = True
        Public Property AllowFocus As Boolean = True
        Public Property AllowSort As DefaultBoolean = DefaultBoolean.Default
    End Class

    Public Class OptionsColumnFilter
        Public Property AutoFilterCondition As AutoFilterCondition = AutoFilterCondition.Default
    End Class

    Public Class OptionsColumnEditForm
        Public Property Visible As DefaultBoolean = DefaultBoolean.Default
    End Class

    ''' <summary>
    ''' A column bound by FieldName. Visible with VisibleIndex give the order of shown columns;
    ''' GroupIndex 0 and up groups the view's rows by the column.
    ''' </summary>
    Public Class GridColumn
        Inherits Component

        Public Property Name As String = ""
        Public Property MinWidth As Integer
        Public ReadOnly Property DisplayFormat As New FormatInfo()
        Public ReadOnly Property Summary As New GridColumnSummaryItemCollection()
        Public ReadOnly Property OptionsColumn As New OptionsColumn()
        Public ReadOnly Property OptionsFilter As New OptionsColumnFilter()
        Public ReadOnly Property OptionsEditForm As New OptionsColumnEditForm()
        Public ReadOnly Property AppearanceHeader As New AppearanceObject()
        Public ReadOnly Property AppearanceCell As New AppearanceObject()
        Public Property UnboundType As Data.UnboundColumnType = Data.UnboundColumnType.Bound
        Public Property Tag As Object
        Friend View As GridView
        Private _caption As String = ""
        Private _fieldName As String = ""
        Private _visibleIndex As Integer = -1
        Private _groupIndex As Integer = -1
        Private _width As Integer = 75
        Private _columnEdit As RepositoryItem

        Public Sub New()
            Summary.Changed = AddressOf Changed
        End Sub

        Private Sub Changed()
            If View IsNot Nothing Then View.OnColumnsChanged()
        End Sub

        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = value
                Changed()
            End Set
        End Property

        Public Property FieldName As String
            Get
                Return _fieldName
            End Get
            Set(value As String)
                _fieldName = If(value, "")
                Changed()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visibleIndex >= 0
            End Get
            Set(value As Boolean)
                If value = Visible Then Return
                If value Then
                    Dim max = -1
                    If View IsNot Nothing Then max = View.Columns.Max(Function(c) c._visibleIndex)
                    _visibleIndex = max + 1
                Else
                    _visibleIndex = -1
                End If
                Changed()
            End Set
        End Property

        Public Property VisibleIndex As Integer
            Get
                Return _visibleIndex
            End Get
            Set(value As Integer)
                _visibleIndex = Math.Max(-1, value)
                Changed()
            End Set
        End Property

        Public Property GroupIndex As Integer
            Get
                Return _groupIndex
            End Get
            Set(value As Integer)
                _groupIndex = Math.Max(-1, value)
                Changed()
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return _width
            End Get
            Set(value As Integer)
                _width = value
                Changed()
            End Set
        End Property

        Public Property ColumnEdit As RepositoryItem
            Get
                Return _columnEdit
            End Get
            Set(value As RepositoryItem)
                _columnEdit = value
                Changed()
            End Set
        End Property

        ''' <summary>Groups by this column after the groupings already set.</summary>
        Public Sub Group()
            If _groupIndex >= 0 Then Return
            Dim max = -1
            If View IsNot Nothing Then max = View.Columns.Max(Function(c) c._groupIndex)
            GroupIndex = max + 1
        End Sub

        Public Sub UnGroup()
            GroupIndex = -1
        End Sub

        Public Function GetCaption() As String
            Return If(String.IsNullOrEmpty(_caption), _fieldName, _caption)
        End Function

        Public Overrides Function ToString() As String
            Return GetCaption()
        End Function
    End Class

    ''' <summary>The columns of a view; Item(String) and ColumnByFieldName look a column up by FieldName.</summary>
    Public Class GridColumnCollection
        Inherits Collection(Of GridColumn)
        Private ReadOnly owner As GridView

        Public Sub New(owner As GridView)
            Me.owner = owner
        End Sub

        Default Public Overloads ReadOnly Property Item(fieldName As String) As GridColumn
            Get
                Return ColumnByFieldName(fieldName)
            End Get
        End Property

        Public Function ColumnByFieldName(fieldName As String) As GridColumn
            Dim exact = Me.FirstOrDefault(Function(c) c.FieldName = fieldName)
            Return If(exact, Me.FirstOrDefault(Function(c) String.Equals(c.FieldName, fieldName, StringComparison.OrdinalIgnoreCase)))
        End Function

        Public Function ColumnByName(name As String) As GridColumn
            Return Me.FirstOrDefault(Function(c) c.Name = name)
        End Function

        Public Sub AddRange(columns As GridColumn())
            For Each c In columns : Add(c) : Next
        End Sub

        Public Function AddField(fieldName As String) As GridColumn
            Dim c As New GridColumn With {.FieldName = fieldName}
            Add(c)
            Return c
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As GridColumn)
            MyBase.InsertItem(index, item)
            item.View = owner
            owner.OnColumnsChanged()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).View = Nothing
            MyBase.RemoveItem(index)
            owner.OnColumnsChanged()
        End Sub

        Protected Overrides Sub ClearItems()
            For Each c In Me : c.View = Nothing : Next
            MyBase.ClearItems()
            owner.OnColumnsChanged()
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Base

    ''' <summary>A view of a grid control; GridView is the one the project uses.</summary>
    Public MustInherit Class BaseView
        Inherits Component
        Implements ISupportInitialize

        Public Property Name As String = ""
        Friend ReadOnly Host As New Panel With {.Dock = DockStyle.Fill}
        Protected InitCount As Integer
        Private _grid As GridControl

        Public Property GridControl As GridControl
            Get
                Return _grid
            End Get
            Set(value As GridControl)
                _grid = value
            End Set
        End Property

        Friend MustOverride Sub SetDataSource(source As Object, member As String, Optional keepState As Boolean = False)

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            InitCount += 1
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            InitCount = Math.Max(0, InitCount - 1)
            If InitCount = 0 Then OnEndInit()
        End Sub

        Protected Overridable Sub OnEndInit()
        End Sub
    End Class

    Public Class CustomColumnDisplayTextEventArgs
        Inherits EventArgs
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Value As Object
        Public ReadOnly Property ListSourceRowIndex As Integer
        Public Property DisplayText As String
        Public Sub New(column As GridColumn, value As Object, displayText As String, listSourceRowIndex As Integer)
            Me.Column = column
            Me.Value = value
            Me.DisplayText = displayText
            Me.ListSourceRowIndex = listSourceRowIndex
        End Sub
    End Class

    Public Delegate Sub CustomColumnDisplayTextEventHandler(sender As Object, e As CustomColumnDisplayTextEventArgs)

    Public Class CustomColumnDataEventArgs
        Inherits EventArgs
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property ListSourceRowIndex As Integer
        Public ReadOnly Property Row As Object
        Public ReadOnly Property IsGetData As Boolean
        Public ReadOnly Property IsSetData As Boolean
        Public Property Value As Object
        Public Sub New(column As GridColumn, listSourceRowIndex As Integer, row As Object, value As Object, isGetData As Boolean)
            Me.Column = column
            Me.ListSourceRowIndex = listSourceRowIndex
            Me.Row = row
            Me.Value = value
            Me.IsGetData = isGetData
            Me.IsSetData = Not isGetData
        End Sub
    End Class

    Public Delegate Sub CustomColumnDataEventHandler(sender As Object, e As CustomColumnDataEventArgs)

End Namespace
