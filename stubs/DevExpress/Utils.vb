' Stand-in for DevExpress.Utils, DevExpress.Data and DevExpress.LookAndFeel: appearance objects,
' format settings, image collections, super tooltips, the tooltip controller and the enums the
' forms set. Written from the project's callers on top of System.Windows.Forms.
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Namespace DevExpress.Utils

    Public Enum DefaultBoolean
        [True] = 0
        [False] = 1
        [Default] = 2
    End Enum

    Public Enum FormatType
        None = 0
        Numeric = 1
        DateTime = 2
        Custom = 3
    End Enum

    Public Enum HorzAlignment
        [Default] = 0
        Near = 1
        Center = 2
        Far = 3
    End Enum

    Public Enum ToolTipAnchor
        [Default] = 0
        Cursor = 1
        [Object] = 2
    End Enum

    ''' <summary>How a value is turned into display text: FormatString applied by FormatType.</summary>
    Public Class FormatInfo
        Public Property FormatType As FormatType = FormatType.None
        Public Property FormatString As String = ""

        Public Function GetDisplayText(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Dim fmt As String = If(FormatString, "")
            If fmt = "" OrElse FormatType = FormatType.None Then Return Convert.ToString(value)
            Try
                If fmt.Contains("{0") Then Return String.Format(fmt, value)
                If TypeOf value Is IFormattable Then Return DirectCast(value, IFormattable).ToString(fmt, Nothing)
                If FormatType = FormatType.Numeric Then
                    Dim d As Decimal
                    If Decimal.TryParse(Convert.ToString(value), d) Then Return d.ToString(fmt)
                End If
            Catch ex As FormatException
            End Try
            Return Convert.ToString(value)
        End Function
    End Class

    Public Class AppearanceOptions
        Public Property UseFont As Boolean
        Public Property UseForeColor As Boolean
        Public Property UseBackColor As Boolean
        Public Property UseTextOptions As Boolean
        Public Property UseImage As Boolean
    End Class

    ''' <summary>Colours and font of a grid row, header, caption or control.</summary>
    Public Class AppearanceObject
        Public Property Font As Font
        Public Property ForeColor As Color = Color.Empty
        Public Property BackColor As Color = Color.Empty
        Public Property BackColor2 As Color = Color.Empty
        Public ReadOnly Property Options As New AppearanceOptions()
    End Class

    Public Class SerializableAppearanceObject
        Inherits AppearanceObject
    End Class

    Public Class KeyShortcut
        Public ReadOnly Property Key As Keys
        Public Sub New(key As Keys)
            Me.Key = key
        End Sub
    End Class

    ''' <summary>The image list of an ImageCollection, with names for its images.</summary>
    Public Class ImageCollectionImages
        Inherits Collection(Of Image)
        Private ReadOnly keys As New Dictionary(Of Integer, String)

        Public Sub SetKeyName(index As Integer, name As String)
            keys(index) = name
        End Sub

        Public Function GetKeyName(index As Integer) As String
            Dim s As String = Nothing
            Return If(keys.TryGetValue(index, s), s, "")
        End Function
    End Class

    ''' <summary>The serialized content of an ImageCollection: the images it carries.</summary>
    <Serializable>
    Public Class ImageCollectionStreamer
        Public ReadOnly Property Images As New List(Of Image)
        Public Sub New()
        End Sub
        Public Sub New(images As IEnumerable(Of Image))
            Me.Images.AddRange(images)
        End Sub
    End Class

    Public Class ImageCollection
        Inherits Component
        Implements ISupportInitialize

        Public Property ImageSize As New Size(16, 16)
        Public ReadOnly Property Images As New ImageCollectionImages()

        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        ''' <summary>Setting the stream replaces the images with those the stream carries.</summary>
        Public Property ImageStream As ImageCollectionStreamer
            Get
                Return New ImageCollectionStreamer(Images)
            End Get
            Set(value As ImageCollectionStreamer)
                Images.Clear()
                If value IsNot Nothing Then
                    For Each img In value.Images : Images.Add(img) : Next
                End If
            End Set
        End Property

        ''' <summary>The image at the index, or Nothing when the index is outside the list.</summary>
        Public Function GetImage(index As Integer) As Image
            If index < 0 OrElse index >= Images.Count Then Return Nothing
            Return Images(index)
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public MustInherit Class ToolTipItemBase
    End Class

    Public Class ToolTipItem
        Inherits ToolTipItemBase
        Public Property Text As String = ""
        Public Property LeftIndent As Integer
    End Class

    Public Class ToolTipTitleItem
        Inherits ToolTipItem
    End Class

    Public Class ToolTipSeparatorItem
        Inherits ToolTipItemBase
    End Class

    ''' <summary>A tooltip made of title, text and separator items; shown as plain text.</summary>
    Public Class SuperToolTip
        Public ReadOnly Property Items As New List(Of ToolTipItemBase)

        Public Overrides Function ToString() As String
            Dim lines As New List(Of String)
            For Each it In Items
                If TypeOf it Is ToolTipItem Then
                    lines.Add(DirectCast(it, ToolTipItem).Text)
                ElseIf TypeOf it Is ToolTipSeparatorItem Then
                    lines.Add("")
                End If
            Next
            Return String.Join(Environment.NewLine, lines).Trim()
        End Function
    End Class

    Public Class ToolTipControlInfo
        Public Property [Object] As Object
        Public Property Text As String
        Public Sub New(obj As Object, text As String)
            Me.Object = obj
            Me.Text = text
        End Sub
    End Class

    Public Class ToolTipControllerGetActiveObjectInfoEventArgs
        Inherits EventArgs
        Public ReadOnly Property SelectedControl As Control
        Public ReadOnly Property ControlMousePosition As Point
        Public Property Info As ToolTipControlInfo
        Public Sub New(control As Control, position As Point)
            SelectedControl = control
            ControlMousePosition = position
        End Sub
    End Class

    Public Delegate Sub ToolTipControllerGetActiveObjectInfoEventHandler(sender As Object, e As ToolTipControllerGetActiveObjectInfoEventArgs)

    ''' <summary>
    ''' Asks its handlers, as the mouse moves over a control that uses it, which object lies under
    ''' the mouse and what text to show; shows that text in a tooltip.
    ''' </summary>
    Public Class ToolTipController
        Inherits Component

        Public Event GetActiveObjectInfo As ToolTipControllerGetActiveObjectInfoEventHandler
        Private ReadOnly tip As New ToolTip()
        Private lastObject As Object

        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        ''' <summary>Called by a control with the mouse position in its own coordinates.</summary>
        Public Sub ProcessMouseMove(control As Control, position As Point)
            Dim e As New ToolTipControllerGetActiveObjectInfoEventArgs(control, position)
            RaiseEvent GetActiveObjectInfo(Me, e)
            If e.Info Is Nothing OrElse String.IsNullOrEmpty(e.Info.Text) Then
                If lastObject IsNot Nothing Then tip.Hide(control)
                lastObject = Nothing
            ElseIf Not Object.Equals(e.Info.Object, lastObject) Then
                lastObject = e.Info.Object
                tip.Show(e.Info.Text, control, position.X + 12, position.Y + 18, 8000)
            End If
        End Sub
    End Class

End Namespace

Namespace DevExpress.Data

    Public Enum SummaryItemType
        Sum = 0
        Min = 1
        Max = 2
        Count = 3
        Average = 4
        Custom = 5
        None = 6
    End Enum

    Public Enum UnboundColumnType
        Bound = 0
        [Integer] = 1
        [Decimal] = 2
        [DateTime] = 3
        [String] = 4
        [Boolean] = 5
        [Object] = 6
    End Enum

    ''' <summary>Raised when a row is selected or unselected; ControllerRow is the row handle.</summary>
    Public Class SelectionChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Action As CollectionChangeAction
        Public ReadOnly Property ControllerRow As Integer
        Public Sub New(action As CollectionChangeAction, controllerRow As Integer)
            Me.Action = action
            Me.ControllerRow = controllerRow
        End Sub
    End Class

    Public Delegate Sub SelectionChangedEventHandler(sender As Object, e As SelectionChangedEventArgs)

End Namespace

Namespace DevExpress.LookAndFeel

    Public Enum LookAndFeelStyle
        Flat = 0
        UltraFlat = 1
        Style3D = 2
        Office2003 = 3
        Skin = 4
    End Enum

    Public Class UserLookAndFeel
        Public Property Style As LookAndFeelStyle = LookAndFeelStyle.Skin
        Public Property UseDefaultLookAndFeel As Boolean = True
        Public Property SkinName As String = ""
    End Class

End Namespace
