' Prints the list's rows as a paged, column-scaled table. Print_Balance_Monedas copies its
' arguments into fields, sets orientation and margins on PBMON's page settings, then runs the
' font, page setup and printer dialogs before opening a maximized preview. The PBMAY PrintPage
' handler reads those fields to draw a title block, a bordered header row and then item rows until
' the page fills. filaPBMAY and paginaPBMAY carry the position from one PrintPage call to the next
' and are reset to zero after the last page, so the next run starts again from the first row.
Imports System.Drawing.Printing

Partial Public Class PlistView
    Inherits ListView

    ''' <summary>
    ''' Index of the first list item the next PrintPage call draws: set to row + 1 when a page fills
    ''' and reset to 0 after the last page.
    ''' </summary>
    Private filaPBMAY As Integer
    ''' <summary>
    ''' Page counter, raised at the start of each PrintPage call and shown as "Pág : n" in the draft
    ''' header.
    ''' </summary>
    Private paginaPBMAY As Integer

    ''' <summary>
    ''' Draws one page per call, starting at row filaPBMAY, and sets HasMorePages until every item is
    ''' printed.
    ''' </summary>
    Private Sub PBMAY_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PBMAY.PrintPage
        Dim y_base As Integer
        Dim wdt(Columns.Count - 1) As Integer
        Dim i, j As Integer
        Dim totwidth As Integer = 0
        Dim formato As String
        Dim lprox As Boolean = False

        ' Column 0 takes part in the layout only for "CER". For other types its width stays 0 and
        ' is left out of totwidth.
        If ltipo = "CER" Then
            i = 0
        Else
            i = 1
        End If

        ' totwidth sums the included column widths, and each cell later gets wdt(j) *
        ' printable_width / totwidth. Widths 100, 200, 100 on a printable width of 1000 give a
        ' totwidth of 400 and cells of 250, 500 and 250.
        For j = i To Columns.Count - 1
            wdt(j) = Me.Columns(j).Width
            totwidth += wdt(j)
        Next

        ' lnro_dec sets how many decimal digits numeric cells show. With 2 the pattern is
        ' "#,##0.00", so 1234.5 prints as 1,234.50, using the current culture's separators.
        Select Case lnro_dec
            Case 0
                formato = "#,##0"
            Case 1
                formato = "#,##0.0"
            Case 2
                formato = "#,##0.00"
            Case 3
                formato = "#,##0.000"
            Case 4
                formato = "#,##0.0000"
            Case 5
                formato = "#,##0.00000"
            Case 6
                formato = "#,##0.000000"
        End Select

        Dim left_margin As Integer = PBMAY.DefaultPageSettings.Margins.Left
        Dim top_margin As Integer = PBMAY.DefaultPageSettings.Margins.Top

        Dim paper_width As Integer = PBMAY.DefaultPageSettings.PaperSize.Width
        Dim paper_height As Integer = PBMAY.DefaultPageSettings.PaperSize.Height
        ' PaperSize is given in portrait terms, so width and height are swapped for landscape. A
        ' Letter sheet of 850 x 1100 becomes 1100 x 850, and the layout and page-break test then
        ' match the printed orientation.
        If PBMAY.DefaultPageSettings.Landscape Then
            Dim Temp As Integer = paper_width
            paper_width = paper_height
            paper_height = Temp
        End If

        ' Printable area is the paper size minus both margins. A landscape width of 1100 with
        ' margins of 50 and 50 leaves 1000.
        Dim printable_width As Integer = paper_width - (PBMAY.DefaultPageSettings.Margins.Left + _
            PBMAY.DefaultPageSettings.Margins.Right)
        Dim printable_height As Integer = paper_height - (PBMAY.DefaultPageSettings.Margins.Top + _
            PBMAY.DefaultPageSettings.Margins.Bottom)


        'Fonts & Pens
        Dim cFont As Font = Me.Font
        ' All fonts take the family of the control's Font, which Print_Balance_Monedas sets from
        ' the font dialog.
        Dim mn8 As New Font(Me.Font.FontFamily, 8, FontStyle.Regular, GraphicsUnit.Point)
        Dim bn8 As New Font(Me.Font.FontFamily, 8, FontStyle.Bold, GraphicsUnit.Point)
        Dim bn14 As New Font(Me.Font.FontFamily, 14, FontStyle.Bold, GraphicsUnit.Point)
        Dim bn12 As New Font(Me.Font.FontFamily, 12, FontStyle.Bold, GraphicsUnit.Point)
        Dim bs As New SolidBrush(Color.Black)
        Dim bw As Brush = Brushes.Black
        Dim p As New Pen(Color.Black, 2)
        Dim fBold As New Font(Me.Font, FontStyle.Bold)
        Dim fReg As New Font(Me.Font, FontStyle.Regular)

        Dim drawFormat As New StringFormat(StringFormatFlags.FitBlackBox)
        Dim text As String
        Dim fontHeight As Integer
        Dim letras As Integer
        Dim szfont As SizeF
        Dim widthcelda As Integer

        ' The counter goes up before anything is drawn, so the first page is numbered 1.
        paginaPBMAY += 1
        ' left_margin and top_margin act as running pen positions from here on: left_margin moves
        ' across the cells and top_margin moves down the rows.
        left_margin = PBMAY.DefaultPageSettings.Margins.Left
        top_margin = PBMAY.DefaultPageSettings.Margins.Top

        ' The draft header holds the company, main title, page number and two subtitles. The other
        ' header holds only titulo1 and titulo2 and has no page number.
        If lborrador Then
            If lempresa <> "" Then
                text = lempresa.Trim
                szfont = e.Graphics.MeasureString(text, bn12)
                szfont.Height = szfont.Height
                fontHeight = szfont.Height

                e.Graphics.DrawString(text, bn12, bs, left_margin, top_margin)
                left_margin = PBMAY.DefaultPageSettings.Margins.Left

                ' The company gets a line of its own only when longer than 35 characters. A
                ' shorter name shares its line with the title and page number, which are drawn at
                ' the same top_margin.
                If lempresa.Trim.Length > 35 Then
                    top_margin = top_margin + fontHeight + vspacing
                End If
            End If

            If ltitulo1 <> "" Then
                letras = ltitulo1.Length
                text = ltitulo1
                szfont = e.Graphics.MeasureString(text, bn14)
                szfont.Height = szfont.Height
                fontHeight = szfont.Height
                ' The x position estimates centring from the character count rather than the
                ' measured width. A 20-character title on a printable width of 1000 starts at 500
                ' - 40 = 460.
                e.Graphics.DrawString(text, bn14, bs, printable_width / 2 - (letras * 2), top_margin)
            End If
            Dim pag As String = "Pág : " & paginaPBMAY
            letras = pag.Length
            text = pag
            szfont = e.Graphics.MeasureString(text, cFont)
            szfont.Height = szfont.Height
            fontHeight = szfont.Height
            ' The page number sits near the right edge, moved left by two units per character.
            ' "Pág : 3" has 7 characters, so on a width of 1000 it starts at 986.
            e.Graphics.DrawString(text, cFont, bs, printable_width - (letras * 2), top_margin)

            left_margin = PBMAY.DefaultPageSettings.Margins.Left
            ' Moves down past the title line using the page-number height plus twice vspacing.
            top_margin = top_margin + fontHeight + (vspacing * 2)

            If ltitulo2 <> "" Then
                letras = ltitulo2.Length
                text = ltitulo2
                szfont = e.Graphics.MeasureString(text, mn8)
                szfont.Height = szfont.Height
                fontHeight = szfont.Height
                ' Subtitles use one unit per character for the centring offset, against two for
                ' the larger title font.
                e.Graphics.DrawString(text, mn8, bs, printable_width / 2 - (letras), top_margin)
                left_margin = PBMAY.DefaultPageSettings.Margins.Left
                top_margin = top_margin + fontHeight + vspacing
            End If

            If ltitulo3 <> "" Then
                letras = ltitulo3.Length
                text = ltitulo3
                szfont = e.Graphics.MeasureString(text, mn8)
                szfont.Height = szfont.Height
                fontHeight = szfont.Height
                e.Graphics.DrawString(text, mn8, bs, printable_width / 2 - (letras), top_margin)
                left_margin = PBMAY.DefaultPageSettings.Margins.Left
                top_margin = top_margin + fontHeight + vspacing
            End If
        Else
            If ltitulo1 <> "" Then
                letras = ltitulo1.Length
                text = ltitulo1
                szfont = e.Graphics.MeasureString(text, bn14)
                szfont.Height = szfont.Height
                fontHeight = szfont.Height
                e.Graphics.DrawString(text, bn14, bs, printable_width / 2 - (letras * 2), top_margin)
                left_margin = PBMAY.DefaultPageSettings.Margins.Left
                top_margin = top_margin + fontHeight + (vspacing * 2)
            End If

            If ltitulo2 <> "" Then
                letras = ltitulo2.Length
                text = ltitulo2
                szfont = e.Graphics.MeasureString(text, mn8)
                szfont.Height = szfont.Height
                fontHeight = szfont.Height
                e.Graphics.DrawString(text, mn8, bs, printable_width / 2 - (letras), top_margin)
                left_margin = PBMAY.DefaultPageSettings.Margins.Left
                top_margin = top_margin + fontHeight + vspacing
            End If
        End If

        left_margin = PBMAY.DefaultPageSettings.Margins.Left

        ' The starting column is worked out again with the same rule as the width loop, so header
        ' cells line up with the scaled widths.
        If ltipo = "CER" Then
            i = 0
        Else
            i = 1
        End If
        If ltipo = "BA4" Then
            j = 1
        Else
            j = 2
        End If

        'Imprime los encabezados
        For j = i To Columns.Count - 1
            Dim subitem As String = Columns(j).Text

            ' Decimal.Truncate drops the fraction of each scaled width, so the cells can fall a
            ' few units short of the full printable width.
            widthcelda = Convert.ToInt32(Decimal.Truncate(((wdt(j) * printable_width) / totwidth)))
            szfont = e.Graphics.MeasureString(subitem, fBold)
            szfont.Height = szfont.Height
            fontHeight = szfont.Height
            ' The border covers the full cell. The text is centred by moving its start by half the
            ' free space: a 250-wide cell with 90-wide text starts the text 80 in.
            Dim measure_area As New Rectangle(left_margin, top_margin, widthcelda, fontHeight)
            Dim blk_rectangle As New RectangleF(left_margin, top_margin, widthcelda, fontHeight)

            e.Graphics.DrawRectangle(p, measure_area)
            blk_rectangle = New RectangleF(left_margin + ((widthcelda - szfont.Width) / 2), top_margin, widthcelda, fontHeight)
            e.Graphics.DrawString(subitem, fBold, bs, blk_rectangle, drawFormat)
            left_margin = left_margin + widthcelda
        Next

        ' After the header row, the pen moves down by the height of the last header cell measured.
        top_margin += fontHeight
        Dim old_top As Integer = top_margin - PBMAY.DefaultPageSettings.Margins.Top
        top_margin = top_margin + 3
        Dim maxtop As Integer = 0

        Dim row As Integer
        Dim col As Integer
        ' Rows start at filaPBMAY, so each page picks up where the previous page stopped.
        For row = filaPBMAY To Me.Items.Count - 1
            ' The first subitem marks the row type. "Z" and "SF" rows get a gray rule above them,
            ' "SF" also gets one below, and "Z", "S", "SF" and "SI" rows print bold.
            If Me.Items(row).SubItems(0).Text = "Z" Or Me.Items(row).SubItems(0).Text = "SF" Then
                e.Graphics.DrawLine(System.Drawing.Pens.Gray, PBMAY.DefaultPageSettings.Margins.Left, top_margin, PBMAY.DefaultPageSettings.Margins.Left + printable_width - 3, top_margin)
                top_margin = top_margin + fontHeight / 2
            End If

            left_margin = PBMAY.DefaultPageSettings.Margins.Left
            maxtop = 0
            ' Cells start at the same column i as the header. When column 0 is included for "CER",
            ' it still prints empty.
            For col = i To Me.Items(row).SubItems.Count - 1
                Dim subitem As String

                Select Case col
                    Case 0 'Código, Indica
                        subitem = ""
                    Case 1, 2
                        subitem = Me.Items(row).SubItems(col).Text
                    ' Columns 4 and 5 are copied unchanged for "DIA" and "MAY". For other types,
                    ' numeric text is reformatted: whole numbers with "#,##0" when decimals are
                    ' off, otherwise with the lnro_dec pattern.
                    Case 4, 5
                        If ltipo = "DIA" Or ltipo = "MAY" Then
                            subitem = Me.Items(row).SubItems(col).Text
                        Else
                            If IsNumeric(Me.Items(row).SubItems(col).Text) Then
                                If ldecimales = False Then
                                    subitem = Format(CLng(Me.Items(row).SubItems(col).Text), "#,##0")
                                Else
                                    subitem = Format(CDec(Me.Items(row).SubItems(col).Text), formato)
                                End If
                            End If
                        End If
                    Case Else
                        ' When decimals are off, "S" rows use "#,##0" and other rows use "#,###".
                        ' A zero therefore prints as "0" on an "S" row but as an empty cell on an
                        ' ordinary row. Text that is not numeric passes through unchanged.
                        If IsNumeric(Me.Items(row).SubItems(col).Text) Then
                            If Me.Items(row).SubItems(0).Text = "S" Then
                                If ldecimales = False Then
                                    subitem = Format(CLng(Me.Items(row).SubItems(col).Text), "#,##0")
                                Else
                                    subitem = Format(CDec(Me.Items(row).SubItems(col).Text), formato)
                                End If
                            Else
                                If ldecimales = False Then
                                    subitem = Format(CLng(Me.Items(row).SubItems(col).Text), "#,###")
                                Else
                                    If CDec(Me.Items(row).SubItems(col).Text) = Decimal.Zero Or (ltipo = "DIA" And col = 4) Then
                                        subitem = Format(CDec(Me.Items(row).SubItems(col).Text), formato)
                                    Else
                                        subitem = Format(CDec(Me.Items(row).SubItems(col).Text), formato)
                                    End If

                                End If
                            End If
                        Else
                            subitem = Me.Items(row).SubItems(col).Text
                        End If
                End Select

                ' If computing the width fails, a message box is shown and the cell keeps the
                ' previous widthcelda.
                Try
                    widthcelda = Convert.ToInt32(Decimal.Truncate(((wdt(col) * printable_width) / totwidth)))
                Catch ex As Exception
                    MessageBox.Show(ex.Message)
                End Try

                ' The text is measured wrapped to the cell width, with height capped at 100, plus
                ' half of vspacing. Only for "CER" does fontHeight follow this measurement, so
                ' wrapped cells can make the row taller. For other types the header height is
                ' kept. maxtop records the tallest cell in the row.
                szfont = e.Graphics.MeasureString(subitem, Me.Items(row).Font, New SizeF(widthcelda, 100), drawFormat)
                szfont.Height = szfont.Height + vspacing / 2
                If ltipo = "CER" Then
                    fontHeight = szfont.Height
                End If
                If szfont.Height > maxtop Then
                    maxtop = szfont.Height
                End If

                ' drawFormat is shared by every cell, so each cell sets its alignment from its
                ' column's TextAlign before drawing.
                Select Case Me.Columns(col).TextAlign
                    Case HorizontalAlignment.Center
                        drawFormat.Alignment = System.Drawing.StringAlignment.Center
                    Case HorizontalAlignment.Left
                        drawFormat.Alignment = System.Drawing.StringAlignment.Near
                    Case HorizontalAlignment.Right
                        drawFormat.Alignment = System.Drawing.StringAlignment.Far
                End Select

                If Me.Items(row).SubItems(0).Text = "Z" Or Me.Items(row).SubItems(0).Text = "S" Or _
                    Me.Items(row).SubItems(0).Text = "SF" Or Me.Items(row).SubItems(0).Text = "SI" Then

                    Dim blk_rectangle As New RectangleF(left_margin, top_margin, widthcelda, fontHeight)
                    e.Graphics.DrawString(subitem, fBold, bs, blk_rectangle, drawFormat)
                    left_margin = left_margin + widthcelda
                Else
                    Dim blk_rectangle As New RectangleF(left_margin, top_margin, widthcelda, fontHeight)
                    e.Graphics.DrawString(subitem, fReg, bs, blk_rectangle, drawFormat)
                    left_margin = left_margin + widthcelda
                End If
            Next

            ' Rows advance by fontHeight: for "CER" that is the last cell measured in the row,
            ' otherwise the header height.
            top_margin = top_margin + fontHeight

            If Me.Items(row).SubItems(0).Text = "SF" Then
                e.Graphics.DrawLine(System.Drawing.Pens.Gray, PBMAY.DefaultPageSettings.Margins.Left, top_margin, PBMAY.DefaultPageSettings.Margins.Left + printable_width - 5, top_margin)
                top_margin = top_margin + fontHeight / 2
            End If

            ' A page ends once top_margin passes 95% of the paper height less the bottom margin.
            ' With a height of 850 and a bottom margin of 50, that limit is 760. The row that
            ' crossed the limit has already been drawn, so the next page starts at row + 1.
            If top_margin > 0.95 * (paper_height - PBMAY.DefaultPageSettings.Margins.Bottom) Or lprox Then
                left_margin = PBMAY.DefaultPageSettings.Margins.Left
                e.HasMorePages = True
                ' filaPBMAY and paginaPBMAY carry state between PrintPage calls; the next page resumes
                ' at the row after the one just drawn.
                filaPBMAY = row + 1
                LiberarRecursos(fBold, fReg, mn8, bn8, bn14, bn12, bs, p, drawFormat)
                Exit Sub
            End If
        Next row

        left_margin = PBMAY.DefaultPageSettings.Margins.Left
        ' After the last row no more pages are requested, and both counters go back to zero so a
        ' new print or preview starts at row 0 on page 1.
        e.HasMorePages = False
        Me.filaPBMAY = 0
        Me.paginaPBMAY = 0
        LiberarRecursos(fBold, fReg, mn8, bn8, bn14, bn12, bs, p, drawFormat)
        left_margin = PBMAY.DefaultPageSettings.Margins.Left
        top_margin = PBMAY.DefaultPageSettings.Margins.Top
    End Sub

    ''' <summary>
    ''' Stores the report options in fields for the PrintPage handler, prepares a new PrintDocument,
    ''' then chains the dialogs. Each step continues only on OK, or Yes to the Kardex warning, so
    ''' cancelling any dialog ends the run without a preview.
    ''' </summary>
    Public Sub Print_Balance_Monedas(ByVal tipo As String, ByVal icono As Icon, ByVal borrador As Boolean, ByVal Empresa As String, _
        ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)

        ldecimales = OBJSCOREREPORT.Imprime_decimales
        Dim dlgR As System.Windows.Forms.DialogResult = Windows.Forms.DialogResult.OK
        lborrador = borrador
        lempresa = Empresa
        ltipo = tipo
        ltitulo1 = titulo1
        ltitulo2 = titulo2
        ltitulo3 = titulo3
        lnro_dec = nro_dec

        PBMON = New PrintDocument
        ' pSetup shares PBMON's page settings object, so the orientation, margins and page setup
        ' choices below all apply to the document being previewed.
        pSetup.PageSettings = PBMON.DefaultPageSettings
        If ltipo = "CER" Then
            pSetup.PageSettings.Landscape = False 'Informe Carta Vertical
        Else
            pSetup.PageSettings.Landscape = True 'Informe Carta Horizontal
        End If

        'Margenes en [Cm] o [Pulgadas]
        If System.Globalization.RegionInfo.CurrentRegion.IsMetric Then
            ' Margin values are chosen by whether the current region uses metric units.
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

        '****************************************************
        'Select Font Setup.
        '****************************************************
        dlgR = pFontSetup.ShowDialog()

        ' The chosen font becomes the control's Font, from which every header and row font is
        ' derived.
        If dlgR = Windows.Forms.DialogResult.OK Then
            Me.Font = pFontSetup.Font

            '****************************************************
            'Page Setup.
            '****************************************************
            dlgR = pSetup.ShowDialog()

            ' For "KAR" in portrait, the Yes/No answer replaces the page setup result: Yes
            ' continues and No stops.
            If Not pSetup.PageSettings.Landscape And ltipo = "KAR" Then
                dlgR = MessageBox.Show("Informe debe ser Generado Horizontal" & vbCrLf & "Por la Cantidad de Columnas. Continua ? ", "Informe de Kardex", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            End If

            If dlgR = Windows.Forms.DialogResult.OK Or dlgR = Windows.Forms.DialogResult.Yes Then

                '****************************************************
                '*} Ver Impresora
                '****************************************************
                lpt.AllowSelection = False
                ' The printer dialog offers only whole-document printing.
                lpt.AllowSomePages = False
                lpt.AllowPrintToFile = False
                lpt.Document = PBMON
                dlgR = lpt.ShowDialog()

                If dlgR = Windows.Forms.DialogResult.OK Or dlgR = Windows.Forms.DialogResult.Yes Then
                    ' The preview is shown maximized on PBMON, and printing is started from the
                    ' preview window.
                    ppview.Document = PBMON
                    ppview.WindowState = FormWindowState.Maximized
                    ppview.ShowDialog()
                End If
            End If
        End If
    End Sub

End Class
