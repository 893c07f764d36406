' Stand-in for DevExpress XtraEditors, XtraEditors.Repository and XtraEditors.Controls: editors
' that hold and return their EditValue and Text (text, button, combo, spin, date, memo, progress),
' labels, buttons, panels, the split container, the repository items that grid columns use as
' cell editors, and XtraInputBox. Written from the project's callers on top of System.Windows.Forms.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraEditors.Controls

    Public Enum ButtonPredefines
        Ellipsis = 0
        Delete = 1
        OK = 2
        Plus = 3
        Minus = 4
        Redo = 5
        Undo = 6
        Down = 7
        Up = 8
        Left = 9
        Right = 10
        Combo = 11
        Close = 12
        Separator = 13
        Glyph = 14
        Clear = 15
        Search = 16
        DropDown = 17
        SpinUp = 18
        SpinDown = 19
        SpinLeft = 20
        SpinRight = 21
    End Enum

    Public Enum CheckStyles
        Standard = 0
        Radio = 1
        UserDefined = 2
        Style1
        Style2
        Style3
        Style4
        Style5
        Style6
        Style7
        Style8
        Style9
        Style10
        Style11
        Style12
        Style13
        Style14
        Style15
        Style16
    End Enum

    Public Enum CheckBoxStyle
        [Default] = 0
        Custom = 1
        SvgCheckBox1 = 2
        SvgToggle1 = 3
        SvgStar1 = 4
    End Enum

    Public Enum StyleIndeterminate
        Grayed = 0
        Unchecked = 1
        Inactive = 2
    End Enum

    Public Enum TextEditStyles
        Standard = 0
        DisableTextEditor = 1
        HideTextEditor = 2
    End Enum

    Public Class EditorButtonImageOptions
        Public Property Image As Image
    End Class

    Public Class EditorButton
        Public Property Kind As ButtonPredefines = ButtonPredefines.Ellipsis
        Public Property Caption As String = ""
        Public Property Width As Integer = -1
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property IsLeft As Boolean
        Public Property ImageOptions As New EditorButtonImageOptions()
        Public Property ToolTip As String = ""
        Public Property Tag As Object

        Public Sub New()
        End Sub
        Public Sub New(kind As ButtonPredefines)
            Me.Kind = kind
        End Sub
        Public Sub New(kind As ButtonPredefines, caption As String, width As Integer, enabled As Boolean, visible As Boolean, isLeft As Boolean,
                       imageOptions As EditorButtonImageOptions, shortcut As KeyShortcut,
                       appearance As SerializableAppearanceObject, appearanceHovered As SerializableAppearanceObject,
                       appearancePressed As SerializableAppearanceObject, appearanceDisabled As SerializableAppearanceObject,
                       toolTip As String, tag As Object, superTip As SuperToolTip, toolTipAnchor As ToolTipAnchor)
            Me.Kind = kind
            Me.Caption = caption
            Me.Width = width
            Me.Enabled = enabled
            Me.Visible = visible
            Me.IsLeft = isLeft
            If imageOptions IsNot Nothing Then Me.ImageOptions = imageOptions
            Me.ToolTip = toolTip
            Me.Tag = tag
        End Sub

        ''' <summary>The text the stand-in shows on the button.</summary>
        Friend Function DisplayText() As String
            If Caption <> "" Then Return Caption
            Select Case Kind
                Case ButtonPredefines.Combo, ButtonPredefines.DropDown, ButtonPredefines.Down : Return "▾"
                Case ButtonPredefines.Glyph : Return If(ImageOptions.Image Is Nothing, "…", "")
                Case ButtonPredefines.Plus : Return "+"
                Case ButtonPredefines.Minus, ButtonPredefines.Delete : Return "-"
                Case ButtonPredefines.OK : Return "OK"
                Case Else : Return "…"
            End Select
        End Function
    End Class

    Public Class EditorButtonCollection
        Inherits Global.DevExpress.XtraBars.Ribbon.NotifyList(Of EditorButton)
    End Class

    Public Class LookUpColumnInfo
        Public Property FieldName As String
        Public Property Caption As String
        Public Sub New()
        End Sub
        Public Sub New(fieldName As String, caption As String)
            Me.FieldName = fieldName
            Me.Caption = caption
        End Sub
    End Class

    Public Class ButtonPressedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Button As EditorButton
        Public Sub New(button As EditorButton)
            Me.Button = button
        End Sub
    End Class

    Public Delegate Sub ButtonPressedEventHandler(sender As Object, e As ButtonPressedEventArgs)

    Public Class ComboBoxItemCollection
        Inherits Global.DevExpress.XtraBars.Ribbon.NotifyList(Of Object)
    End Class

    Public Class MaskProperties
        Public Property EditMask As String = ""
    End Class

    Public Class CheckBoxOptions
        Public Property Style As CheckBoxStyle
    End Class

    Public Class CheckEditImageOptions
        Public Property ImageChecked As Image
        Public Property ImageUnchecked As Image
        Public Property ImageGrayed As Image
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Repository

    ''' <summary>The settings of an editor; as a grid column's ColumnEdit, how its cells show.</summary>
    Public Class RepositoryItem
        Inherits Component
        Implements ISupportInitialize

        Public Property Name As String = ""
        Public Property AutoHeight As Boolean = True
        Public Property UseReadOnlyAppearance As Boolean = True
        Public Property NullText As String = ""
        Public Property Tag As Object
        Public ReadOnly Property LookAndFeel As New LookAndFeel.UserLookAndFeel()
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property DisplayFormat As New FormatInfo()
        Public ReadOnly Property EditFormat As New FormatInfo()
        ''' <summary>Called when a setting that the editor shows changes.</summary>
        Friend Changed As Action
        Private _readOnly As Boolean

        Public Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
            Set(value As Boolean)
                _readOnly = value
                OnChanged()
            End Set
        End Property

        Protected Sub OnChanged()
            If Changed IsNot Nothing Then Changed()
        End Sub

        ''' <summary>The text shown for a value in a cell that uses this item.</summary>
        Public Overridable Function GetDisplayText(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return NullText
            Return DisplayFormat.GetDisplayText(value)
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            OnChanged()
        End Sub
    End Class

    Public Class RepositoryItemTextEdit
        Inherits RepositoryItem
        Public ReadOnly Property Mask As New MaskProperties()
        Private _maxLength As Integer
        Public Property MaxLength As Integer
            Get
                Return _maxLength
            End Get
            Set(value As Integer)
                _maxLength = value
                OnChanged()
            End Set
        End Property
    End Class

    Public Class RepositoryItemMemoEdit
        Inherits RepositoryItemTextEdit
    End Class

    Public Class RepositoryItemButtonEdit
        Inherits RepositoryItemTextEdit
        Public ReadOnly Property Buttons As New EditorButtonCollection()
        Private _style As TextEditStyles
        ''' <summary>Raised when a button of a grid cell that uses this item is clicked.</summary>
        Public Event ButtonClick As ButtonPressedEventHandler

        Public Sub New()
            Buttons.Changed = AddressOf OnChanged
        End Sub

        Public Property TextEditStyle As TextEditStyles
            Get
                Return _style
            End Get
            Set(value As TextEditStyles)
                _style = value
                OnChanged()
            End Set
        End Property

        Friend Sub RaiseButtonClick(sender As Object, button As EditorButton)
            RaiseEvent ButtonClick(sender, New ButtonPressedEventArgs(button))
        End Sub
    End Class

    Public Class RepositoryItemComboBox
        Inherits RepositoryItemButtonEdit
        Public ReadOnly Property Items As New ComboBoxItemCollection()
        Public Sub New()
            Items.Changed = AddressOf OnChanged
        End Sub
    End Class

    Public Class RepositoryItemSpinEdit
        Inherits RepositoryItemButtonEdit
        Public Property IsFloatValue As Boolean = True
        Private _min, _max As Decimal
        Public Property MinValue As Decimal
            Get
                Return _min
            End Get
            Set(value As Decimal)
                _min = value
                OnChanged()
            End Set
        End Property
        Public Property MaxValue As Decimal
            Get
                Return _max
            End Get
            Set(value As Decimal)
                _max = value
                OnChanged()
            End Set
        End Property
    End Class

    Public Class RepositoryItemTimeEdit
        Inherits RepositoryItemButtonEdit
    End Class

    Public Class RepositoryItemDateEdit
        Inherits RepositoryItemButtonEdit
        Public ReadOnly Property CalendarTimeProperties As New RepositoryItemTimeEdit()
    End Class

    ''' <summary>A check box cell: the value shows checked when it converts to True.</summary>
    Public Class RepositoryItemCheckEdit
        Inherits RepositoryItem
        Public Property CheckStyle As CheckStyles
        Public Property NullStyle As StyleIndeterminate
        Public ReadOnly Property CheckBoxOptions As New CheckBoxOptions()
        Public ReadOnly Property ImageOptions As New CheckEditImageOptions()
        Public Property DisplayValueChecked As String = ""
        Public Property DisplayValueUnchecked As String = ""
        Public Property DisplayValueGrayed As String = ""
        Public Property ValueChecked As Object = True
        Public Property ValueUnchecked As Object = False

        Public Shared Function IsChecked(value As Object) As Boolean
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return False
            If TypeOf value Is Boolean Then Return CBool(value)
            Dim s = Convert.ToString(value).Trim()
            Dim d As Decimal
            If Decimal.TryParse(s, d) Then Return d <> 0
            Return s.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse s.Equals("si", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>A cell that shows DisplayMember of the DataSource row whose ValueMember equals the value.</summary>
    Public Class RepositoryItemLookUpEdit
        Inherits RepositoryItemButtonEdit
        Public ReadOnly Property Columns As New List(Of LookUpColumnInfo)
        Public Property DataSource As Object
        Public Property ValueMember As String = ""
        Public Property DisplayMember As String = ""

        Public Overrides Function GetDisplayText(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return NullText
            Dim list = Global.DevExpress.XtraGrid.Views.Grid.GridView.ResolveList(DataSource)
            If list IsNot Nothing AndAlso ValueMember <> "" Then
                For Each item In list
                    Dim v = Global.DevExpress.XtraGrid.Views.Grid.GridView.GetItemValue(item, ValueMember)
                    If v IsNot Nothing AndAlso Convert.ToString(v) = Convert.ToString(value) Then
                        Return Convert.ToString(Global.DevExpress.XtraGrid.Views.Grid.GridView.GetItemValue(item, If(DisplayMember = "", ValueMember, DisplayMember)))
                    End If
                Next
            End If
            Return Convert.ToString(value)
        End Function
    End Class

    Public Class RepositoryItemProgressBar
        Inherits RepositoryItem
        Public Property ShowTitle As Boolean
        Public Property Minimum As Integer = 0
        Public Property Maximum As Integer = 100
    End Class

End Namespace

Namespace DevExpress.XtraEditors

    ''' <summary>A panel that takes part in designer initialization (the base form's ClientPanel).</summary>
    Public Class PanelControl
        Inherits Panel
        Implements ISupportInitialize
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>
    ''' The base of the editors: a control hosting one inner Windows Forms control whose Text it
    ''' exposes; keyboard and mouse events of the inner control are raised as its own.
    ''' </summary>
    Public Class BaseEdit
        Inherits UserControl

        Public Event EditValueChanged As EventHandler
        Public Property MenuManager As Object
        Public Property StyleController As Object
        Protected ReadOnly Inner As Control
        Private ReadOnly tip As New ToolTip()
        Private _superTip As SuperToolTip

        Protected Sub New(inner As Control)
            Me.Inner = inner
            inner.Dock = DockStyle.Fill
            Controls.Add(inner)
            Size = New Size(100, 20)
            AddHandler inner.KeyDown, Sub(s, e) OnKeyDown(e)
            AddHandler inner.KeyUp, Sub(s, e) OnKeyUp(e)
            AddHandler inner.KeyPress, Sub(s, e) OnKeyPress(e)
            AddHandler inner.Click, Sub(s, e) OnClick(e)
            AddHandler inner.DoubleClick, Sub(s, e) OnDoubleClick(e)
            AddHandler inner.TextChanged, Sub(s, e)
                                              OnTextChanged(e)
                                              RaiseEditValueChanged()
                                          End Sub
        End Sub

        Protected Sub RaiseEditValueChanged()
            RaiseEvent EditValueChanged(Me, EventArgs.Empty)
        End Sub

        <Browsable(True)>
        Public Overrides Property Text As String
            Get
                Return Inner.Text
            End Get
            Set(value As String)
                Inner.Text = If(value, "")
            End Set
        End Property

        Public Overridable Property EditValue As Object
            Get
                Return Inner.Text
            End Get
            Set(value As Object)
                Inner.Text = If(value Is Nothing OrElse TypeOf value Is DBNull, "", Convert.ToString(value))
            End Set
        End Property

        Public Property SuperTip As SuperToolTip
            Get
                Return _superTip
            End Get
            Set(value As SuperToolTip)
                _superTip = value
                tip.SetToolTip(Inner, If(value Is Nothing, Nothing, value.ToString()))
            End Set
        End Property

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            Inner.Focus()
        End Sub

        ''' <summary>Applies the Properties to the inner control.</summary>
        Protected Overridable Sub ApplyProperties()
        End Sub
    End Class

    Public Class TextEdit
        Inherits BaseEdit
        Private ReadOnly _props As RepositoryItemTextEdit

        Public Sub New()
            Me.New(New TextBox(), New RepositoryItemTextEdit())
        End Sub

        Protected Sub New(inner As Control, props As RepositoryItemTextEdit)
            MyBase.New(inner)
            _props = props
            props.Changed = AddressOf ApplyProperties
        End Sub

        Public ReadOnly Property Properties As RepositoryItemTextEdit
            Get
                Return _props
            End Get
        End Property

        Protected Overrides Sub ApplyProperties()
            Dim tb = TryCast(Inner, TextBox)
            If tb IsNot Nothing Then
                tb.ReadOnly = _props.ReadOnly
                tb.MaxLength = If(_props.MaxLength > 0, _props.MaxLength, 32767)
            End If
        End Sub
    End Class

    Public Class MemoEdit
        Inherits TextEdit
        Public Sub New()
            MyBase.New(New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .AcceptsReturn = True}, New RepositoryItemMemoEdit())
        End Sub
        Public Shadows ReadOnly Property Properties As RepositoryItemMemoEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemMemoEdit)
            End Get
        End Property
    End Class

    ''' <summary>A text editor with buttons at its right; a click raises ButtonClick.</summary>
    Public Class ButtonEdit
        Inherits TextEdit
        Public Event ButtonClick As ButtonPressedEventHandler
        Private ReadOnly buttonPanel As New FlowLayoutPanel With {.Dock = DockStyle.Right, .AutoSize = True, .WrapContents = False, .Margin = New Padding(0), .Padding = New Padding(0)}

        Public Sub New()
            Me.New(New TextBox(), New RepositoryItemButtonEdit())
        End Sub

        Protected Sub New(inner As Control, props As RepositoryItemButtonEdit)
            MyBase.New(inner, props)
            Controls.Add(buttonPanel)
            buttonPanel.SendToBack()
        End Sub

        Public Shadows ReadOnly Property Properties As RepositoryItemButtonEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemButtonEdit)
            End Get
        End Property

        Protected Overrides Sub ApplyProperties()
            MyBase.ApplyProperties()
            Dim tb = TryCast(Inner, TextBox)
            If tb IsNot Nothing AndAlso Properties.TextEditStyle <> TextEditStyles.Standard Then tb.ReadOnly = True
            buttonPanel.Controls.Clear()
            If TypeOf Me Is SpinEdit OrElse TypeOf Me Is DateEdit OrElse TypeOf Me Is ComboBoxEdit Then Return
            For Each eb In Properties.Buttons
                If Not eb.Visible Then Continue For
                Dim btn As New Button With {.Text = eb.DisplayText(), .Image = eb.ImageOptions.Image, .Width = If(eb.Width > 0, eb.Width, 24), .Height = 20, .Margin = New Padding(0), .Enabled = eb.Enabled, .FlatStyle = FlatStyle.Flat}
                Dim thisButton = eb
                AddHandler btn.Click, Sub() PerformButtonClick(thisButton)
                buttonPanel.Controls.Add(btn)
            Next
        End Sub

        Public Sub PerformButtonClick(button As EditorButton)
            RaiseEvent ButtonClick(Me, New ButtonPressedEventArgs(button))
        End Sub
    End Class

    ''' <summary>A drop-down list of Properties.Items.</summary>
    Public Class ComboBoxEdit
        Inherits ButtonEdit
        Public Event SelectedIndexChanged As EventHandler

        Public Sub New()
            MyBase.New(New ComboBox(), New RepositoryItemComboBox())
            AddHandler Combo.SelectedIndexChanged, Sub(s, e)
                                                       RaiseEvent SelectedIndexChanged(Me, e)
                                                       RaiseEditValueChanged()
                                                   End Sub
        End Sub

        Private ReadOnly Property Combo As ComboBox
            Get
                Return DirectCast(Inner, ComboBox)
            End Get
        End Property

        Public Shadows ReadOnly Property Properties As RepositoryItemComboBox
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemComboBox)
            End Get
        End Property

        Protected Overrides Sub ApplyProperties()
            MyBase.ApplyProperties()
            Dim sel = Combo.SelectedItem
            Combo.DropDownStyle = If(Properties.TextEditStyle = TextEditStyles.Standard, ComboBoxStyle.DropDown, ComboBoxStyle.DropDownList)
            Combo.Items.Clear()
            For Each it In Properties.Items : Combo.Items.Add(it) : Next
            If sel IsNot Nothing AndAlso Combo.Items.Contains(sel) Then Combo.SelectedItem = sel
            Combo.Enabled = Not Properties.ReadOnly
        End Sub

        Public Property SelectedIndex As Integer
            Get
                Return Combo.SelectedIndex
            End Get
            Set(value As Integer)
                Combo.SelectedIndex = value
            End Set
        End Property

        ''' <summary>Setting an item not in the list selects nothing and shows it as text.</summary>
        Public Property SelectedItem As Object
            Get
                Return Combo.SelectedItem
            End Get
            Set(value As Object)
                Dim i = If(value Is Nothing, -1, Combo.Items.IndexOf(value))
                If i < 0 AndAlso value IsNot Nothing Then
                    For k = 0 To Combo.Items.Count - 1
                        If Convert.ToString(Combo.Items(k)) = Convert.ToString(value) Then i = k
                    Next
                End If
                Combo.SelectedIndex = i
            End Set
        End Property

        Public Overrides Property EditValue As Object
            Get
                Return If(Combo.SelectedItem, If(Combo.Text = "", Nothing, CObj(Combo.Text)))
            End Get
            Set(value As Object)
                SelectedItem = value
                If Combo.SelectedIndex < 0 AndAlso Combo.DropDownStyle = ComboBoxStyle.DropDown Then Combo.Text = Convert.ToString(value)
            End Set
        End Property
    End Class

    ''' <summary>A number editor; EditValue is a Decimal.</summary>
    Public Class SpinEdit
        Inherits ButtonEdit

        Public Sub New()
            MyBase.New(New NumericUpDown With {.Minimum = Decimal.MinValue, .Maximum = Decimal.MaxValue, .DecimalPlaces = 0}, New RepositoryItemSpinEdit())
            AddHandler Spin.ValueChanged, Sub() RaiseEditValueChanged()
        End Sub

        Private ReadOnly Property Spin As NumericUpDown
            Get
                Return DirectCast(Inner, NumericUpDown)
            End Get
        End Property

        Public Shadows ReadOnly Property Properties As RepositoryItemSpinEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemSpinEdit)
            End Get
        End Property

        Protected Overrides Sub ApplyProperties()
            MyBase.ApplyProperties()
            If Properties.MaxValue > Properties.MinValue Then
                Dim v = Spin.Value
                Spin.Minimum = Properties.MinValue
                Spin.Maximum = Properties.MaxValue
                Spin.Value = Math.Min(Math.Max(v, Spin.Minimum), Spin.Maximum)
            End If
            Spin.ReadOnly = Properties.ReadOnly
        End Sub

        Public Property Value As Decimal
            Get
                Return Spin.Value
            End Get
            Set(v As Decimal)
                Spin.Value = Math.Min(Math.Max(v, Spin.Minimum), Spin.Maximum)
            End Set
        End Property

        Public Overrides Property EditValue As Object
            Get
                Return Spin.Value
            End Get
            Set(v As Object)
                If v Is Nothing OrElse TypeOf v Is DBNull OrElse Convert.ToString(v) = "" Then
                    Value = 0
                Else
                    Value = Convert.ToDecimal(v)
                End If
            End Set
        End Property

        Public Overrides Property Text As String
            Get
                Return Spin.Value.ToString("0.#############", Globalization.CultureInfo.CurrentCulture)
            End Get
            Set(v As String)
                EditValue = v
            End Set
        End Property
    End Class

    ''' <summary>A date editor; EditValue is Nothing until a date is set or picked.</summary>
    Public Class DateEdit
        Inherits ButtonEdit
        Private hasValue As Boolean

        Public Sub New()
            MyBase.New(New DateTimePicker With {.Format = DateTimePickerFormat.Short}, New RepositoryItemDateEdit())
            AddHandler Picker.ValueChanged, Sub()
                                                hasValue = True
                                                RaiseEditValueChanged()
                                            End Sub
        End Sub

        Private ReadOnly Property Picker As DateTimePicker
            Get
                Return DirectCast(Inner, DateTimePicker)
            End Get
        End Property

        Public Shadows ReadOnly Property Properties As RepositoryItemDateEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemDateEdit)
            End Get
        End Property

        Public Property DateTime As Date
            Get
                Return If(hasValue, Picker.Value, Date.MinValue)
            End Get
            Set(value As Date)
                If value < Picker.MinDate OrElse value > Picker.MaxDate Then
                    hasValue = False
                Else
                    Picker.Value = value
                    hasValue = True
                End If
            End Set
        End Property

        Public Overrides Property EditValue As Object
            Get
                Return If(hasValue, CObj(Picker.Value), Nothing)
            End Get
            Set(value As Object)
                If value Is Nothing OrElse TypeOf value Is DBNull Then
                    hasValue = False
                Else
                    DateTime = Convert.ToDateTime(value)
                End If
            End Set
        End Property
    End Class

    Public Class ProgressBarControl
        Inherits BaseEdit
        Public ReadOnly Property Properties As New RepositoryItemProgressBar()

        Public Sub New()
            MyBase.New(New ProgressBar With {.Minimum = 0, .Maximum = 100})
        End Sub

        ''' <summary>A number from Minimum to Maximum (0 to 100); others are clamped.</summary>
        Public Overrides Property EditValue As Object
            Get
                Return DirectCast(Inner, ProgressBar).Value
            End Get
            Set(value As Object)
                Dim bar = DirectCast(Inner, ProgressBar)
                Dim d As Double = 0
                If value IsNot Nothing AndAlso Not TypeOf value Is DBNull Then Double.TryParse(Convert.ToString(value), d)
                bar.Value = CInt(Math.Max(bar.Minimum, Math.Min(bar.Maximum, d)))
                bar.Refresh()
            End Set
        End Property
    End Class

    Public Class LabelControl
        Inherits Label
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public Property StyleController As Object

        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            If Appearance.Font IsNot Nothing Then Font = Appearance.Font
            If Appearance.ForeColor <> Color.Empty Then ForeColor = Appearance.ForeColor
        End Sub
    End Class

    Public Class SimpleButton
        Inherits Button
        Public Property StyleController As Object

        ''' <summary>Raises Click at once, even while the form is not yet shown.</summary>
        Public Shadows Sub PerformClick()
            OnClick(EventArgs.Empty)
        End Sub
    End Class

    Public Class SplitContainerControl
        Inherits SplitContainer
        Implements ISupportInitialize

        Public Property SplitterPosition As Integer
            Get
                Return SplitterDistance
            End Get
            Set(value As Integer)
                Try
                    SplitterDistance = Math.Max(value, Panel1MinSize)
                Catch ex As Exception
                End Try
            End Set
        End Property

        Public Sub BeginInit1() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit1() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class XtraMessageShowingArgs
        Inherits EventArgs
        Public ReadOnly Property Form As Form
        Public Sub New(form As Form)
            Me.Form = form
        End Sub
    End Class

    Public Delegate Sub XtraMessageShowingEventHandler(sender As Object, e As XtraMessageShowingArgs)

    Public Class XtraInputBoxArgs
        Public Property Caption As String = ""
        Public Property Prompt As String = ""
        Public Property DefaultButtonIndex As Integer
        Public Property DefaultResponse As Object
        Public Property Editor As BaseEdit
        Public Property Owner As IWin32Window
        Public Event Showing As XtraMessageShowingEventHandler

        Friend Sub OnShowing(form As Form)
            RaiseEvent Showing(Me, New XtraMessageShowingArgs(form))
        End Sub
    End Class

    ''' <summary>Asks for one value in a small dialog: the editor's EditValue, or Nothing if cancelled.</summary>
    Public NotInheritable Class XtraInputBox
        Private Sub New()
        End Sub

        Public Shared Function Show(args As XtraInputBoxArgs) As Object
            Dim editor As BaseEdit = If(args.Editor, New TextEdit())
            If args.DefaultResponse IsNot Nothing Then editor.EditValue = args.DefaultResponse
            Using frm As New Form With {.Text = args.Caption, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent,
                                        .MinimizeBox = False, .MaximizeBox = False, .ClientSize = New Size(380, 110), .ShowInTaskbar = False}
                Dim lbl As New Label With {.Text = args.Prompt, .Location = New Point(12, 10), .AutoSize = True}
                editor.Location = New Point(12, 34)
                editor.Width = 356
                Dim ok As New Button With {.Text = "Aceptar", .DialogResult = DialogResult.OK, .Location = New Point(212, 72)}
                Dim cancel As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Location = New Point(293, 72)}
                frm.Controls.AddRange(New Control() {lbl, editor, ok, cancel})
                frm.AcceptButton = If(args.DefaultButtonIndex = 1, cancel, ok)
                frm.CancelButton = cancel
                args.OnShowing(frm)
                Dim result = If(args.Owner Is Nothing, frm.ShowDialog(), frm.ShowDialog(args.Owner))
                frm.Controls.Remove(editor)
                If result <> DialogResult.OK Then Return Nothing
                Return editor.EditValue
            End Using
        End Function
    End Class

End Namespace
