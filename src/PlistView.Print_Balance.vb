' Prints a report header page by page and leads the user through the print dialogs for a
' ListView-derived control. PF's PrintPage handler draws the same header on every page: the
' company name, a centred title and a running "Folio" number, then rows for address, RUT, Giro and
' legal representative. It counts pages from ldesde to lhasta in static locals. Print_Balance
' stores its arguments in shared fields and builds a new PrintDocument PB. It then chains the
' font, page setup and print dialogs before previewing PB.
Imports SAPbobsCOM

Partial Public Class PlistView
    Inherits ListView

    ''' <summary>
    ''' WithEvents lets the Handles clause on PF_PrintPage attach to whatever PrintDocument is
    ''' assigned to PF.
    ''' </summary>
    Dim WithEvents PF As Printing.PrintDocument

    'se agregaron del otro proyecto

    Private Sub PF_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PF.PrintPage
        vspacing = 4
        Dim PaperHeight As Integer
        Dim x, y As Integer
        Dim PaperWidth As Integer
        Dim aw As Integer
        ' Static locals keep their value from page to page. The initializer runs only on the first
        ' call, and the counter is incremented before drawing, so the first page printed is
        ' numbered ldesde.
        Static folio As Integer = CInt(ldesde - 1)
        Static ut As Boolean = False 'Utilitad
        Static pinta_pie As Boolean = False

        x = PF.DefaultPageSettings.Margins.Left
        y = PF.DefaultPageSettings.Margins.Top
        ' Geometry comes from PF's default settings, not e.PageSettings. For example, a page 850
        ' wide with margins of 50 gives aw 750.
        PaperWidth = PF.DefaultPageSettings.PaperSize.Width
        PaperHeight = PF.DefaultPageSettings.PaperSize.Height
        ' Width and height are swapped in landscape so that PaperWidth stays the across-page size.
        If PF.DefaultPageSettings.Landscape Then
            PaperWidth = PF.DefaultPageSettings.PaperSize.Height
            PaperHeight = PF.DefaultPageSettings.PaperSize.Width
        End If

        'buscamos el ancho total en pxeles
        aw = PaperWidth - (PF.DefaultPageSettings.Margins.Left + PF.DefaultPageSettings.Margins.Right)

        'buscamos el alto total en pxeles
        Dim ah As Integer = PaperHeight - (PF.DefaultPageSettings.Margins.Top + PF.DefaultPageSettings.Margins.Bottom)
        Dim f1 As Font = Me.Font

        Dim f1bold As Font = Me.Font
        Dim f0 As Font = Me.Font

        Dim fi As Font = Me.Font
        Dim br As New SolidBrush(Color.Black)
        Dim br2 As Brush = Brushes.Black
        Dim pe As New Pen(Color.Black, 2)
        Dim vals As String

        Dim sf As New StringFormat(StringFormatFlags.FitBlackBox)
        Dim si As SizeF
        Dim h, i As Integer

        folio = folio + 1
        x = PF.DefaultPageSettings.Margins.Left
        y = PF.DefaultPageSettings.Margins.Top
        '--------------------------------------encabezado-----------------------------------
        vals = lrazonsocial

        ' Each string is measured first so that h holds its height, and the next row starts at y +
        ' h + 1.
        si = e.Graphics.MeasureString(vals, f1)
        si.Height = si.Height
        h = si.Height
        e.Graphics.DrawString(vals, f1, br, CSng(x), CSng(y))

        vals = ltitulo
        si = e.Graphics.MeasureString(vals, f1bold)
        si.Height = si.Height
        h = si.Height
        i = si.Width
        ' The title is centred on aw measured from zero, not from the margin. With aw 750 and a
        ' title 200 wide, it starts at 275.
        e.Graphics.DrawString(vals, f1bold, br, CSng((aw / 2) - (i) / 2), CSng(y))
        ' The format pads the number to at least three digits, so 7 prints as "Folio  007".
        vals = "Folio  " & Format(folio, "#####000")
        si = e.Graphics.MeasureString(vals, f1)
        si.Height = si.Height
        h = si.Height
        ' The position uses the character count, not the measured width. "Folio  007" has 10
        ' characters, so it is drawn at aw - 20.
        e.Graphics.DrawString(vals, f1, br, CSng(aw - ((vals.Length * 2))), CSng(y))

        x = PF.DefaultPageSettings.Margins.Left
        y = y + h + 1
        vals = ldireccion + ","
        si = e.Graphics.MeasureString(vals, f0)
        si.Height = si.Height
        h = si.Height
        i = si.Width
        e.Graphics.DrawString(vals, f0, br, CSng(x), CSng(y))
        ' Adding the measured width to x places direccion, comuna and ciudad side by side on one
        ' row.
        x = x + i

        vals = lcomuna + ","
        si = e.Graphics.MeasureString(vals, f0)
        h = si.Height
        i = si.Width
        si.Height = si.Height
        e.Graphics.DrawString(vals, f0, br, CSng(x), CSng(y))
        x = x + i

        vals = lciudad + ","
        si = e.Graphics.MeasureString(vals, f0)
        si.Height = si.Height
        h = si.Height
        i = si.Width
        e.Graphics.DrawString(vals, f0, br, CSng(x), CSng(y))

        x = PF.DefaultPageSettings.Margins.Left
        y = y + h + 1
        vals = "R.U.T.: " + lrut


        si = e.Graphics.MeasureString(vals, f0)
        si.Height = si.Height
        i = si.Width
        h = si.Height
        e.Graphics.DrawString(vals, f0, br, CSng(x), CSng(y))

        x = PF.DefaultPageSettings.Margins.Left
        y = y + h + 1
        vals = "Giro : " + lgiro
        si = e.Graphics.MeasureString(vals, f0)
        si.Height = si.Height
        i = si.Width
        h = si.Height
        e.Graphics.DrawString(vals, f0, br, CSng(x), CSng(y))
        x = PF.DefaultPageSettings.Margins.Left
        y = y + h + 1
        vals = "Representante Legal : " + lrepresentante
        si = e.Graphics.MeasureString(vals, f0)
        si.Height = si.Height
        i = si.Width
        h = si.Height
        e.Graphics.DrawString(vals, f0, br, CSng(x), CSng(y))
        x = PF.DefaultPageSettings.Margins.Left
        y = y + h + 1

        '--------------------------------------------------------------------------
        If folio < lhasta Then
            ' More pages are requested until the counter reaches lhasta. With ldesde 1 and lhasta
            ' 3, the handler runs three times.
            e.HasMorePages = True
        Else
            e.HasMorePages = False
            ' The static state is reset on the last page so the next print or preview pass starts
            ' again from ldesde.
            folio = CInt(ldesde - 1)
            ut = False
            pinta_pie = False
            x = PF.DefaultPageSettings.Margins.Left
            y = PF.DefaultPageSettings.Margins.Top
        End If
        LiberarRecursos(br, pe, sf)
    End Sub

    Public Sub Print_Balance(ByVal tipo As String, ByVal icono As Icon, ByVal borrador As Boolean, ByVal Empresa As String, ByVal titulo1 As String, _
                             ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Int32)
        'Swicht para ver si imprime decimales o no en el informes
        ldecimales = OBJSCOREREPORT.Imprime_decimales

        Dim lDR As DialogResult = DialogResult.OK
        'Inicio Variables
        lborrador = borrador
        lempresa = Empresa
        ltipo = tipo
        ltitulo1 = titulo1
        ltitulo2 = titulo2
        ltitulo3 = titulo3
        lnro_dec = nro_dec
        'FIN VARIABLES

        PB = New System.Drawing.Printing.PrintDocument
        ' pSetup and PB share this PageSettings object, so the orientation and margins set below
        ' apply to PB.
        pSetup.PageSettings = PB.DefaultPageSettings
        ' Only "CER" is portrait; every other tipo, "KAR" included, is landscape.
        If ltipo = "CER" Then
            pSetup.PageSettings.Landscape = False
        Else
            pSetup.PageSettings.Landscape = True
        End If

        If System.Globalization.RegionInfo.CurrentRegion.IsMetric Then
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
        ppview.Icon = icono
        ' Cancelling here ends the method. On OK, the chosen font becomes Me.Font, which PrintPage
        ' draws with.
        lDR = pFontSetup.ShowDialog()
        If lDR = DialogResult.OK Then
            Me.Font = pFontSetup.Font
            lDR = pSetup.ShowDialog
            ' For "KAR" in portrait, the Yes/No answer replaces the page setup result, so Yes
            ' continues and No stops.
            If pSetup.PageSettings.Landscape = False And ltipo = "KAR" Then
                lDR = MessageBox.Show("Informe debe ser Generado Horizontal" & vbCrLf & _
                                      "Por la Cantidad de Columnas. Continua ? ", "Informe de Kardex", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            End If
            If lDR = DialogResult.OK Or lDR = DialogResult.Yes Then
                lpt.AllowSelection = False
                lpt.AllowSomePages = False
                lpt.AllowPrintToFile = False
                lpt.Document = PB
                lDR = lpt.ShowDialog()
                If lDR = DialogResult.OK Or lDR = DialogResult.Yes Then
                    ' The preview opens only after the print dialog is accepted, and it renders
                    ' PB's pages maximized.
                    ppview.Document = PB
                    ppview.WindowState = FormWindowState.Maximized
                    ppview.ShowDialog()
                End If
            End If
        End If

    End Sub

End Class
