' Prints the list view's contents through a chain of standard dialogs. Print29 copies its
' arguments into instance fields and builds a new landscape PrintDocument with margins that depend
' on the region. It then takes the user through the font, page setup and printer dialogs before
' opening a maximized preview. Cancelling any dialog ends the chain. Each constructor fills the
' shared report helper from Eventos.
Imports SAPbobsCOM
Imports System
Imports System.Drawing.Printing
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Globalization
Imports System.Math

Partial Public Class PlistView
    Inherits ListView

    ''' <summary>
    ''' This field is shared by all instances and reassigned by every constructor, so each control
    ''' sees whatever Eventos held at the latest construction. It is typed Object, so its member
    ''' calls resolve late, at run time.
    ''' </summary>
    Private Shared OBJSCOREREPORT As Object

    Private pFontSetup As New System.Windows.Forms.FontDialog
    Private ppview As New System.Windows.Forms.PrintPreviewDialog, pSetup As New System.Windows.Forms.PageSetupDialog
    Private lpt As New System.Windows.Forms.PrintDialog

    ''' <summary>
    ''' Margins are in hundredths of an inch. The metric values 100 and 150 give 1 and 1.5 inches;
    ''' the others, 39 and 59, give 0.39 and 0.59 inches.
    ''' </summary>
    Private vspacing As Int32 = 6, TopBotMetrico As Int32 = 100
    Private LeftRightMetrico As Int32 = 150, TopBotPulgada As Int32 = 39, LeftRightPulgada As Int32 = 59

    Private WithEvents PD As PrintDocument
    Private WithEvents PB As PrintDocument
    Private WithEvents PL As PrintDocument
    Private WithEvents P29 As PrintDocument
    Private WithEvents PC As PrintDocument
    Private WithEvents PLIB As PrintDocument
    Private WithEvents PCOR As PrintDocument
    Private WithEvents PAUX As PrintDocument
    Private WithEvents LIBMON As PrintDocument
    Private WithEvents PBMON As PrintDocument
    Private WithEvents PBDIA As PrintDocument
    Private WithEvents PBMAY As PrintDocument

    Private col As Int32
    Private ltipo, lano As String
    Private lborrador As Boolean
    Private lempresa, ltitulo1, ltitulo2, ltitulo3, lsucursal As String
    Private ldesde, lhasta As Long
    Private lpantalla As Boolean
    Private lrut, lrutemp, lrazonsocial As String
    Private ldireccion, lcomuna, lciudad As String
    Private lgiro, lrepresentante As String
    Private ltitulo As String
    Private LNumCert As Integer
    Private lfecha, lrutrep, lnombre, lTipoSoc As String
    Private ldecimales As Boolean
    Private lIndicador As Boolean
    Private lnro_dec As Integer

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
        OBJSCOREREPORT = Eventos.OBJSCOREREPORT
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.FullRowSelect = True
        Me.GridLines = True
        Me.HideSelection = False
        Me.View = System.Windows.Forms.View.Details
    End Sub

    Public Sub Print29(ByVal tipo As String, ByVal icono As System.Drawing.Icon, ByVal borrador As Boolean, ByVal Empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)
        ' The late-bound result is converted to Boolean. Like the other arguments, it is kept in a
        ' field so it outlives this call.
        ldecimales = CBool(OBJSCOREREPORT.Imprime_decimales())
        lborrador = borrador
        lempresa = Empresa
        ltipo = tipo
        ltitulo1 = titulo1
        ltitulo2 = titulo2
        ltitulo3 = titulo3
        lnro_dec = nro_dec
        P29 = New PrintDocument
        ' This assigns the document's own default page settings object. The orientation and
        ' margins set below, and any edits made in the page setup dialog, therefore carry into
        ' P29.
        pSetup.PageSettings = P29.DefaultPageSettings
        pSetup.PageSettings.Landscape = True
        ' Metric regions get the wider margins.
        If RegionInfo.CurrentRegion.IsMetric Then
            pSetup.PageSettings.Margins.Top = TopBotMetrico
            pSetup.PageSettings.Margins.Bottom = TopBotMetrico
            pSetup.PageSettings.Margins.Left = LeftRightMetrico
            pSetup.PageSettings.Margins.Right = LeftRightMetrico
        Else
            pSetup.PageSettings.Margins.Top = TopBotPulgada
            pSetup.PageSettings.Margins.Bottom = TopBotPulgada
            pSetup.PageSettings.Margins.Left = LeftRightPulgada
            pSetup.PageSettings.Margins.Right = LeftRightPulgada
        End If
        Dim result As DialogResult = pFontSetup.ShowDialog()
        If result = DialogResult.OK Then
            ' The chosen font replaces the control's font at once, even if a later dialog is
            ' cancelled.
            Me.Font = pFontSetup.Font
            result = pSetup.ShowDialog()
            ' This is set before the page setup result is checked, so the preview icon changes
            ' even when setup is cancelled.
            ppview.Icon = icono
            If result = DialogResult.OK Then
                ' Only whole-document printing is offered; selection, page ranges and
                ' print-to-file are turned off.
                lpt.AllowSelection = False
                lpt.AllowSomePages = False
                lpt.AllowPrintToFile = False
                lpt.Document = P29
                result = lpt.ShowDialog()
                If result = DialogResult.OK Then
                    ' After the printer is chosen, only the preview is shown. Nothing is sent to
                    ' the printer directly from this method.
                    ppview.Document = P29
                    ppview.WindowState = FormWindowState.Maximized
                    ppview.ShowDialog()
                End If
            End If
        End If
    End Sub

End Class
