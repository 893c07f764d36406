' Stand-in for the maker's LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm: the base of every
' screen: a ribbon on top, ClientPanel for the screen's controls, and a status bar with the form
' name and the program message. Written from the forms of this project that inherit it.
Imports System.ComponentModel
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon

Namespace LORVAVEX.MINETRA.WinForms

    Public Class eBookGeneralRibbonForm
        Inherits RibbonForm

        ''' <summary>The designer container; derived designers may replace it.</summary>
        Protected components As IContainer
        Protected Friend WithEvents RibbonControl As RibbonControl
        Protected Friend WithEvents ClientPanel As DevExpress.XtraEditors.PanelControl
        Protected Friend WithEvents RibbonStatusBar As RibbonStatusBar
        Protected Friend WithEvents FormNameBarStaticItem As BarStaticItem
        Protected Friend WithEvents ProgramMessageBarStaticItem As BarStaticItem
        Protected Friend WithEvents GeneralSmallImageCollection As DevExpress.Utils.ImageCollection
        Protected Friend WithEvents RepositoryItemProgressBar1 As DevExpress.XtraEditors.Repository.RepositoryItemProgressBar

        ''' <summary>False while a handler runs, so that events it causes do nothing.</summary>
        Public bEnableEvents As Boolean = True
        ''' <summary>True until a screen's first load has run.</summary>
        Public bStart As Boolean = True

        Public Property DescripcionFormulario As String = ""
        Public Property FechaCreacionFormulario As Date
        Public Property FechaModificacionFormulario As Date
        Public Property ProgramadorAutor As String = ""
        Public Property ProgramadorUltimaModificación As String = ""

        Public Sub New()
            components = New Container()
            RibbonControl = New RibbonControl With {.Name = "RibbonControl"}
            ClientPanel = New DevExpress.XtraEditors.PanelControl With {.Name = "ClientPanel", .Dock = DockStyle.Fill}
            GeneralSmallImageCollection = New DevExpress.Utils.ImageCollection(components)
            RepositoryItemProgressBar1 = New DevExpress.XtraEditors.Repository.RepositoryItemProgressBar()
            FormNameBarStaticItem = New BarStaticItem With {.Name = "FormNameBarStaticItem"}
            ProgramMessageBarStaticItem = New BarStaticItem With {.Name = "ProgramMessageBarStaticItem"}
            RibbonStatusBar = New RibbonStatusBar With {.Ribbon = RibbonControl}
            RibbonStatusBar.ItemLinks.Add(FormNameBarStaticItem)
            RibbonStatusBar.ItemLinks.Add(ProgramMessageBarStaticItem)
            Ribbon = RibbonControl
            StatusBar = RibbonStatusBar
            SuspendLayout()
            Controls.Add(ClientPanel)
            Controls.Add(RibbonStatusBar)
            Controls.Add(RibbonControl)
            ClientSize = New Size(800, 550)
            StartPosition = FormStartPosition.CenterScreen
            ResumeLayout(False)
        End Sub

        ''' <summary>Shows a message in the status bar.</summary>
        Public Sub SetProgramMessage(message As String)
            If IsHandleCreated AndAlso InvokeRequired Then
                BeginInvoke(New Action(Of String)(AddressOf SetProgramMessage), message)
                Return
            End If
            ProgramMessageBarStaticItem.Caption = If(message, "")
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            If String.IsNullOrEmpty(FormNameBarStaticItem.Caption) Then FormNameBarStaticItem.Caption = Name
            MyBase.OnLoad(e)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>The wait form the screens give to SplashScreenManager.</summary>
    Public Class WaitForm1
        Inherits DevExpress.XtraWaitForm.WaitForm
    End Class

End Namespace
