' Stand-in for DevExpress XtraLayout and XtraLayout.Utils: a layout control that places each
' item's control (with its caption) where the designer put the item, stretching the layout to the
' control's size: widths grow in proportion, and tall items (grids, memos) take the extra height.
' Written from the project's callers on top of System.Windows.Forms.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraLayout.Utils

Namespace DevExpress.XtraLayout.Utils

    Public Enum LayoutVisibility
        Always = 0
        Never = 1
        OnlyInCustomization = 2
        OnlyInRuntime = 3
    End Enum

    Public Structure Padding
        Public Property Left As Integer
        Public Property Right As Integer
        Public Property Top As Integer
        Public Property Bottom As Integer
        Public Sub New(left As Integer, right As Integer, top As Integer, bottom As Integer)
            Me.Left = left : Me.Right = right : Me.Top = top : Me.Bottom = bottom
        End Sub
        Public Sub New(all As Integer)
            Me.New(all, all, all, all)
        End Sub
    End Structure

End Namespace

Namespace DevExpress.XtraLayout

    Public MustInherit Class BaseLayoutItem
        Inherits Component
        Implements ISupportInitialize

        Public Property Name As String = ""
        Public Property Text As String = ""
        Public Property TextVisible As Boolean = True
        Public Property TextSize As Size
        Public Property Location As Point
        Public Property Size As Size
        Public Property Padding As Utils.Padding
        Public Property AllowHotTrack As Boolean = True
        Public ReadOnly Property AppearanceItemCaption As New AppearanceObject()
        Friend Owner As LayoutControl
        Private _visibility As LayoutVisibility = LayoutVisibility.Always

        Public Property Visibility As LayoutVisibility
            Get
                Return _visibility
            End Get
            Set(value As LayoutVisibility)
                _visibility = value
                If Owner IsNot Nothing Then Owner.ArrangeItems()
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class LayoutControlItem
        Inherits BaseLayoutItem
        Public Property Control As Control
        Public Property ControlAlignment As ContentAlignment = ContentAlignment.MiddleLeft
        Friend CaptionLabel As Label
    End Class

    Public Class EmptySpaceItem
        Inherits BaseLayoutItem
    End Class

    Public Class LayoutItemCollection
        Inherits List(Of BaseLayoutItem)
        Public Overloads Sub AddRange(items As BaseLayoutItem())
            MyBase.AddRange(items)
        End Sub
    End Class

    Public Class LayoutControlGroup
        Inherits BaseLayoutItem
        Public ReadOnly Property Items As New LayoutItemCollection()
        Public Property GroupBordersVisible As Boolean = True
        Public Property EnableIndentsWithoutBorders As DefaultBoolean = DefaultBoolean.Default
        Friend Frame As GroupBox
    End Class

    Public Class LayoutOptionsView
        Public Property UseDefaultDragAndDropRendering As Boolean = True
    End Class

    Public Class LayoutOptionsCustomizationForm
        Public Property DesignTimeCustomizationFormPositionAndSize As Rectangle?
    End Class

    ''' <summary>
    ''' Places each item's control (after its caption, when shown) at the item's designed place.
    ''' Item locations are inside their group; a group with borders shows as a captioned frame.
    ''' </summary>
    Public Class LayoutControl
        Inherits Panel
        Implements ISupportInitialize

        Public Property Root As LayoutControlGroup
        Public ReadOnly Property HiddenItems As New LayoutItemCollection()
        Public ReadOnly Property OptionsView As New LayoutOptionsView()
        Public ReadOnly Property OptionsCustomizationForm As New LayoutOptionsCustomizationForm()
        Private initCount As Integer

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            initCount += 1
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            initCount = Math.Max(0, initCount - 1)
            ArrangeItems()
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            ArrangeItems()
        End Sub

        ''' <summary>Each item with its place in the designed layout, groups included.</summary>
        Private Sub Collect(group As LayoutControlGroup, origin As Point, result As List(Of KeyValuePair(Of BaseLayoutItem, Rectangle)))
            If group.Items.Count = 0 Then Return
            Dim extentW = group.Items.Max(Function(i) i.Location.X + i.Size.Width)
            Dim extentH = group.Items.Max(Function(i) i.Location.Y + i.Size.Height)
            Dim pad = Math.Max(0, (group.Size.Width - extentW) \ 2)
            Dim top = Math.Max(0, group.Size.Height - extentH - pad)
            If group Is Root Then top = Math.Max(0, (group.Size.Height - extentH) \ 2)
            For Each it In group.Items
                it.Owner = Me
                Dim r As New Rectangle(origin.X + pad + it.Location.X, origin.Y + top + it.Location.Y, it.Size.Width, it.Size.Height)
                result.Add(New KeyValuePair(Of BaseLayoutItem, Rectangle)(it, r))
                If TypeOf it Is LayoutControlGroup Then Collect(DirectCast(it, LayoutControlGroup), r.Location, result)
            Next
        End Sub

        Private Shared Function IsTall(it As BaseLayoutItem) As Boolean
            Dim ci = TryCast(it, LayoutControlItem)
            If ci Is Nothing OrElse ci.Control Is Nothing Then Return False
            Return TypeOf ci.Control Is XtraGrid.GridControl OrElse TypeOf ci.Control Is XtraEditors.MemoEdit OrElse TypeOf ci.Control Is SplitContainer OrElse ci.Size.Height > 80
        End Function

        ''' <summary>Places the controls for the current size.</summary>
        Public Sub ArrangeItems()
            If initCount > 0 OrElse Root Is Nothing OrElse Root.Size.Width <= 0 Then Return
            Dim items As New List(Of KeyValuePair(Of BaseLayoutItem, Rectangle))
            Collect(Root, Point.Empty, items)
            For Each h In HiddenItems
                Dim ci = TryCast(h, LayoutControlItem)
                If ci?.Control IsNot Nothing Then ci.Control.Visible = False
            Next
            Dim sx = ClientSize.Width / CDbl(Root.Size.Width)
            Dim extra = ClientSize.Height - Root.Size.Height
            Dim tall = items.Where(Function(kv) IsTall(kv.Key)).ToList()
            Dim stretchBottom = If(tall.Count > 0, tall.Max(Function(kv) kv.Value.Bottom), Integer.MaxValue)
            If tall.Count = 0 Then extra = 0
            SuspendLayout()
            For Each kv In items
                Dim r = kv.Value
                Dim y = r.Top, h = r.Height
                If r.Top >= stretchBottom Then
                    y += extra
                ElseIf r.Bottom >= stretchBottom AndAlso (IsTall(kv.Key) OrElse TypeOf kv.Key Is LayoutControlGroup) Then
                    h = Math.Max(20, h + extra)
                End If
                Dim place As New Rectangle(CInt(r.Left * sx), y, CInt(r.Width * sx), h)
                Dim shown = kv.Key.Visibility <> LayoutVisibility.Never
                Dim grp = TryCast(kv.Key, LayoutControlGroup)
                If grp IsNot Nothing AndAlso grp.GroupBordersVisible AndAlso grp.TextVisible AndAlso grp.Text <> "" Then
                    If grp.Frame Is Nothing Then
                        grp.Frame = New GroupBox With {.Text = grp.Text}
                        Controls.Add(grp.Frame)
                        grp.Frame.SendToBack()
                    End If
                    grp.Frame.Bounds = place
                    grp.Frame.Visible = shown
                End If
                Dim ci = TryCast(kv.Key, LayoutControlItem)
                If ci Is Nothing OrElse ci.Control Is Nothing Then Continue For
                Dim labelWidth = 0
                If ci.TextVisible AndAlso ci.Text <> "" Then
                    If ci.CaptionLabel Is Nothing Then
                        ci.CaptionLabel = New Label With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
                        Controls.Add(ci.CaptionLabel)
                    End If
                    labelWidth = Math.Max(ci.TextSize.Width, TextRenderer.MeasureText(ci.Text, Font).Width) + 6
                    ci.CaptionLabel.Text = ci.Text
                    If ci.AppearanceItemCaption.Font IsNot Nothing Then ci.CaptionLabel.Font = ci.AppearanceItemCaption.Font
                    If ci.AppearanceItemCaption.ForeColor <> Color.Empty Then ci.CaptionLabel.ForeColor = ci.AppearanceItemCaption.ForeColor
                    ci.CaptionLabel.Bounds = New Rectangle(place.Left + 2, place.Top + 2, labelWidth, Math.Min(place.Height - 4, 22))
                    ci.CaptionLabel.Visible = shown
                    ci.CaptionLabel.BringToFront()
                End If
                If Not Controls.Contains(ci.Control) Then Controls.Add(ci.Control)
                Dim bounds As New Rectangle(place.Left + 2 + labelWidth, place.Top + 2, Math.Max(10, place.Width - 4 - labelWidth), Math.Max(10, place.Height - 4))
                If Not IsTall(ci) AndAlso ci.Control.Height < bounds.Height AndAlso Not TypeOf ci.Control Is Button Then
                    bounds.Height = ci.Control.Height
                End If
                ci.Control.Bounds = bounds
                ci.Control.Visible = shown
                ci.Control.BringToFront()
            Next
            ResumeLayout()
        End Sub
    End Class

End Namespace
