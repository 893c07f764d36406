' Stand-in for DevExpress XtraBars and XtraBars.Ribbon: bar items that raise ItemClick, a ribbon
' whose pages show as tabs, groups as captioned boxes and item links as buttons, sub-menus, a
' status bar, the popup menu and the ribbon form. Written from the project's callers on top of
' System.Windows.Forms.
Imports System.ComponentModel
Imports DevExpress.Utils

Namespace DevExpress.XtraBars

    Public Enum BarItemVisibility
        Always = 0
        Never = 1
        OnlyInCustomizing = 2
        OnlyInRuntime = 3
    End Enum

    Public Enum BarItemLinkAlignment
        [Default] = 0
        Left = 1
        Right = 2
        Far = 3
    End Enum

    Public Class ItemClickEventArgs
        Inherits EventArgs
        Public ReadOnly Property Item As BarItem
        Public ReadOnly Property Link As Object
        Public Sub New(item As BarItem, link As Object)
            Me.Item = item
            Me.Link = link
        End Sub
    End Class

    Public Delegate Sub ItemClickEventHandler(sender As Object, e As ItemClickEventArgs)

    Public Class BarItemImageOptions
        Public Property Image As Image
        Public Property LargeImage As Image
        Public Property ImageIndex As Integer = -1
        Public Property LargeImageIndex As Integer = -1
        Public Property AllowGlyphSkinning As DefaultBoolean = DefaultBoolean.Default
    End Class

    ''' <summary>
    ''' A command of a ribbon or bar. Its links (the buttons or menu entries that show it) follow
    ''' its Caption, Enabled and Visibility; clicking one raises ItemClick.
    ''' </summary>
    Public Class BarItem
        Inherits Component

        Public Event ItemClick As ItemClickEventHandler
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property SuperTip As SuperToolTip
        Public Property RibbonStyle As Global.DevExpress.XtraBars.Ribbon.RibbonItemStyles = Global.DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        Public Property Alignment As BarItemLinkAlignment
        Public ReadOnly Property ImageOptions As New BarItemImageOptions()
        Public Property Tag As Object
        ''' <summary>Set by the ribbon; used to find LargeImageIndex images.</summary>
        Public Property Ribbon As Global.DevExpress.XtraBars.Ribbon.RibbonControl
        Friend ReadOnly Links As New List(Of Object)
        Private _caption As String = ""
        Private _enabled As Boolean = True
        Private _visibility As BarItemVisibility = BarItemVisibility.Always

        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = value
                UpdateLinks()
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
                UpdateLinks()
            End Set
        End Property

        Public Property Visibility As BarItemVisibility
            Get
                Return _visibility
            End Get
            Set(value As BarItemVisibility)
                _visibility = value
                UpdateLinks()
            End Set
        End Property

        Public Property LargeImageIndex As Integer
            Get
                Return ImageOptions.LargeImageIndex
            End Get
            Set(value As Integer)
                ImageOptions.LargeImageIndex = value
                UpdateLinks()
            End Set
        End Property

        Public Sub PerformClick()
            OnClick(Nothing)
        End Sub

        Protected Friend Overridable Sub OnClick(link As Object)
            If Enabled Then RaiseEvent ItemClick(Me, New ItemClickEventArgs(Me, link))
        End Sub

        ''' <summary>The large image: LargeImage, else LargeImages(LargeImageIndex), else Image.</summary>
        Friend Function GetDisplayImage() As Image
            If ImageOptions.LargeImage IsNot Nothing Then Return ImageOptions.LargeImage
            If Ribbon IsNot Nothing AndAlso ImageOptions.LargeImageIndex >= 0 Then
                Dim col = TryCast(Ribbon.LargeImages, ImageCollection)
                If col IsNot Nothing AndAlso col.GetImage(ImageOptions.LargeImageIndex) IsNot Nothing Then Return col.GetImage(ImageOptions.LargeImageIndex)
            End If
            Return ImageOptions.Image
        End Function

        Friend Sub UpdateLinks()
            For Each l In Links.ToArray()
                Dim b = TryCast(l, Control)
                If b IsNot Nothing Then
                    b.Text = Caption
                    b.Enabled = Enabled
                    b.Visible = Visibility <> BarItemVisibility.Never
                End If
                Dim t = TryCast(l, ToolStripItem)
                If t IsNot Nothing Then
                    t.Text = Caption
                    t.Enabled = Enabled
                    t.Visible = Visibility <> BarItemVisibility.Never
                End If
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    Public Class BarButtonItem
        Inherits BarItem
    End Class

    ''' <summary>A status-bar text item.</summary>
    Public Class BarStaticItem
        Inherits BarItem
    End Class

    Public Class LinkPersistInfo
        Public ReadOnly Property Item As BarItem
        Public Property BeginGroup As Boolean
        Public Sub New(item As BarItem)
            Me.Item = item
        End Sub
        Public Sub New(item As BarItem, beginGroup As Boolean)
            Me.Item = item
            Me.BeginGroup = beginGroup
        End Sub
    End Class

    ''' <summary>An item that opens a menu of other items (its LinksPersistInfo).</summary>
    Public Class BarSubItem
        Inherits BarItem
        Public ReadOnly Property LinksPersistInfo As New List(Of LinkPersistInfo)

        Friend Function BuildMenu() As ContextMenuStrip
            Dim menu As New ContextMenuStrip()
            For Each info In LinksPersistInfo
                Dim sub1 = info.Item
                Dim mi As New ToolStripMenuItem(sub1.Caption, sub1.ImageOptions.Image)
                mi.Enabled = sub1.Enabled
                mi.Visible = sub1.Visibility <> BarItemVisibility.Never
                AddHandler mi.Click, Sub() sub1.OnClick(mi)
                menu.Items.Add(mi)
            Next
            Return menu
        End Function
    End Class

    Public Class PopupMenu
        Inherits Component
        Implements ISupportInitialize
        Public Property Name As String = ""
        Public Property Ribbon As Global.DevExpress.XtraBars.Ribbon.RibbonControl
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraBars.Ribbon

    <Flags>
    Public Enum RibbonItemStyles
        [Default] = 0
        Large = 1
        SmallWithText = 2
        SmallWithoutText = 4
        All = 7
    End Enum

    ''' <summary>A list that tells its owner when it changes.</summary>
    Public Class NotifyList(Of T)
        Inherits System.Collections.ObjectModel.Collection(Of T)
        Friend Changed As Action

        Public Sub AddRange(items As T())
            For Each it In items : MyBase.Add(it) : Next
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            If Changed IsNot Nothing Then Changed()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            If Changed IsNot Nothing Then Changed()
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            If Changed IsNot Nothing Then Changed()
        End Sub
    End Class

    Public Class RibbonPageGroup
        Inherits Component
        Public Property Name As String = ""
        Public ReadOnly Property ItemLinks As New NotifyList(Of BarItem)
        Friend Box As Control
        Private _text As String = ""
        Private _visible As Boolean = True

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                If Box IsNot Nothing Then Box.Visible = value
            End Set
        End Property
    End Class

    Public Class RibbonPage
        Inherits Component
        Public Property Name As String = ""
        Public Property Text As String = ""
        Public Property Visible As Boolean = True
        Public ReadOnly Property Groups As New NotifyList(Of RibbonPageGroup)
    End Class

    Public Class RibbonSearchEditItem
        Public Property Alignment As BarItemLinkAlignment
        Public Property EditWidth As Integer
        Public Property Id As Integer
        Public ReadOnly Property ImageOptions As New BarItemImageOptions()
    End Class

    Public Class RibbonQuickAccessToolbar
        Public Property ShowCustomizeItem As Boolean = True
    End Class

    Public Class RibbonApplicationButtonImageOptions
        Public Property Image As Image
    End Class

    ''' <summary>
    ''' The ribbon: each page is a tab, each group a captioned box of buttons, one per item link.
    ''' A BarSubItem's button opens a menu of its links. Buttons follow their items' Caption,
    ''' Enabled and Visibility, and clicking one raises the item's ItemClick.
    ''' </summary>
    Public Class RibbonControl
        Inherits UserControl
        Implements ISupportInitialize

        Public ReadOnly Property Items As New NotifyList(Of BarItem)
        Public ReadOnly Property Pages As New NotifyList(Of RibbonPage)
        Public ReadOnly Property ExpandCollapseItem As New BarButtonItem()
        Public ReadOnly Property SearchEditItem As New RibbonSearchEditItem()
        Public ReadOnly Property Toolbar As New RibbonQuickAccessToolbar()
        Public ReadOnly Property ApplicationButtonImageOptions As New RibbonApplicationButtonImageOptions()
        Public Property MaxItemId As Integer
        Public Property LargeImages As Object
        Public Property Images As Object
        Private ReadOnly tabs As New TabControl()
        Private ReadOnly tip As New ToolTip()
        Private initCount As Integer
        Private built As Boolean

        Public Sub New()
            Dock = DockStyle.Top
            Height = 130
            tabs.Dock = DockStyle.Fill
            Controls.Add(tabs)
            Items.Changed = AddressOf OnStructureChanged
            Pages.Changed = AddressOf OnStructureChanged
        End Sub

        Private Sub OnStructureChanged()
            For Each it In Items : it.Ribbon = Me : Next
            If initCount = 0 AndAlso built Then Rebuild()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            initCount += 1
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            initCount = Math.Max(0, initCount - 1)
            If initCount = 0 Then Rebuild()
        End Sub

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            If Not built Then Rebuild()
        End Sub

        ''' <summary>Builds the tabs, group boxes and buttons from the pages.</summary>
        Public Sub Rebuild()
            built = True
            For Each it In Items : it.Ribbon = Me : it.Links.Clear() : Next
            tabs.TabPages.Clear()
            For Each page In Pages
                Dim tp As New TabPage(page.Text) With {.Tag = page}
                Dim flow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False, .AutoScroll = True}
                For Each grp In page.Groups
                    flow.Controls.Add(BuildGroup(grp))
                Next
                tp.Controls.Add(flow)
                tp.Visible = page.Visible
                tabs.TabPages.Add(tp)
            Next
        End Sub

        Private Function BuildGroup(grp As RibbonPageGroup) As Control
            Dim box As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Margin = New Padding(2, 0, 8, 0), .BorderStyle = BorderStyle.FixedSingle}
            Dim buttons As New FlowLayoutPanel With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .WrapContents = False, .Margin = New Padding(0)}
            For Each item In grp.ItemLinks
                buttons.Controls.Add(BuildButton(item))
            Next
            Dim caption As New Label With {.Text = grp.Text, .AutoSize = False, .Height = 16, .Anchor = AnchorStyles.Left Or AnchorStyles.Right, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = SystemColors.GrayText, .Margin = New Padding(0)}
            box.Controls.Add(buttons)
            box.Controls.Add(caption)
            box.Visible = grp.Visible
            grp.Box = box
            Return box
        End Function

        Private Function BuildButton(item As BarItem) As Button
            item.Ribbon = Me
            Dim b As New Button With {.Text = item.Caption, .AutoSize = True, .MinimumSize = New Size(60, 62), .Tag = item}
            Dim img = item.GetDisplayImage()
            If img IsNot Nothing Then
                b.Image = New Bitmap(img, New Size(32, 32))
                b.TextImageRelation = TextImageRelation.ImageAboveText
            End If
            b.Enabled = item.Enabled
            b.Visible = item.Visibility <> BarItemVisibility.Never
            If item.SuperTip IsNot Nothing Then tip.SetToolTip(b, item.SuperTip.ToString())
            If TypeOf item Is BarSubItem Then
                b.Text &= " ▾"
                AddHandler b.Click, Sub() DirectCast(item, BarSubItem).BuildMenu().Show(b, New Point(0, b.Height))
            Else
                AddHandler b.Click, Sub() item.OnClick(b)
            End If
            item.Links.Add(b)
            Return b
        End Function
    End Class

    ''' <summary>The status bar of a ribbon form: one label per item link.</summary>
    Public Class RibbonStatusBar
        Inherits StatusStrip
        Public ReadOnly Property ItemLinks As New NotifyList(Of BarItem)
        Public Property Ribbon As RibbonControl

        Public Sub New()
            Dock = DockStyle.Bottom
            ItemLinks.Changed = AddressOf Rebuild
        End Sub

        Private Sub Rebuild()
            Items.Clear()
            For Each it In ItemLinks
                it.Links.Clear()
                Dim lbl As New ToolStripStatusLabel(it.Caption) With {.Spring = TypeOf it Is BarStaticItem AndAlso ItemLinks.IndexOf(it) = ItemLinks.Count - 1, .TextAlign = ContentAlignment.MiddleLeft}
                it.Links.Add(lbl)
                Items.Add(lbl)
            Next
        End Sub
    End Class

    Public Class FormIconOptions
        Private ReadOnly owner As Form
        Public Sub New(owner As Form)
            Me.owner = owner
        End Sub
        Public Property Icon As Icon
            Get
                Return owner.Icon
            End Get
            Set(value As Icon)
                If value IsNot Nothing Then owner.Icon = value
            End Set
        End Property
        Public Property Image As Image
    End Class

    ''' <summary>A form meant to carry a ribbon; IconOptions.Icon sets the form's icon.</summary>
    Public Class RibbonForm
        Inherits Form
        Public ReadOnly Property IconOptions As FormIconOptions
        Public Property Ribbon As RibbonControl
        Public Property StatusBar As RibbonStatusBar
        Public Sub New()
            IconOptions = New FormIconOptions(Me)
        End Sub
    End Class

End Namespace
