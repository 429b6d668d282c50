' Prints the list's rows as a paged report. Print stores the report options in fields, sets
' orientation and margins on a new print document, then shows the font, page setup and printer
' dialogs in turn before opening the preview; cancelling any of them ends the run. PAUX_PrintPage
' handles PAUX's PrintPage event and draws one page per call: an optional header, boxed column
' titles, then as many rows as fit. filaPAUX and paginaPAUX carry the row to resume at and the
' page number from one call to the next, and both go back to zero after the last row.
Imports System.Globalization

Partial Public Class PlistView
    Inherits System.Windows.Forms.ListView

    ''' <summary>
    ''' Index of the first ListView item the next page starts at. It is set to the row after the one
    ''' that filled a page and reset to 0 once every row has been printed.
    ''' </summary>
    Private filaPAUX As Integer
    ''' <summary>
    ''' Number of the page being drawn, printed as "Pág : n". It is reset together with filaPAUX.
    ''' </summary>
    Private paginaPAUX As Integer

    ''' <summary>
    ''' Stores the report options in fields, which the page handler reads later. It then runs the
    ''' dialogs in order: font, page setup, printer, preview.
    ''' </summary>
    Public Sub Print(ByVal tipo As String, ByVal icono As System.Drawing.Icon, _
                     ByVal borrador As Boolean, ByVal Empresa As String, _
                     ByVal titulo1 As String, _
                     ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)


        Dim Result As DialogResult
        ' The page handler reads ldecimales to choose between whole-number and two-decimal formats
        ' for numeric cells.
        Me.ldecimales = CType(OBJSCOREREPORT.Imprime_decimales, Boolean)
        Me.lIndicador = CType(OBJSCOREREPORT.Imprime_Indicador, Boolean)

        Me.lborrador = borrador
        Me.lempresa = Empresa
        Me.ltipo = tipo
        Me.ltitulo1 = titulo1
        Me.ltitulo2 = titulo2
        Me.ltitulo3 = titulo3
        Me.lnro_dec = nro_dec

        ' A new PrintDocument is made on each call, and the page setup dialog then edits its
        ' DefaultPageSettings object.
        Me.PD = New System.Drawing.Printing.PrintDocument()
        Me.pSetup.PageSettings = PD.DefaultPageSettings

        ' Only the "F3323" report type prints in portrait. Every other type prints in landscape.
        If Me.ltipo = "F3323" Then
            Me.pSetup.PageSettings.Landscape = False
        Else
            Me.pSetup.PageSettings.Landscape = True
        End If
        ' The region's measurement system picks which pair of margin fields is applied to all four
        ' edges.
        If RegionInfo.CurrentRegion.IsMetric Then
            Me.pSetup.PageSettings.Margins.Top = Me.TopBotMetrico
            Me.pSetup.PageSettings.Margins.Bottom = Me.TopBotMetrico
            Me.pSetup.PageSettings.Margins.Left = Me.LeftRightMetrico
            Me.pSetup.PageSettings.Margins.Right = Me.LeftRightMetrico
        Else
            Me.pSetup.PageSettings.Margins.Top = Me.TopBotPulgada
            Me.pSetup.PageSettings.Margins.Bottom = Me.TopBotPulgada
            Me.pSetup.PageSettings.Margins.Left = Me.LeftRightPulgada
            Me.pSetup.PageSettings.Margins.Right = Me.LeftRightPulgada
        End If

        ' Each dialog opens only if the one before it returned OK, so a cancel at any step leaves
        ' nothing printed or previewed.
        Result = Me.pFontSetup.ShowDialog()
        If Result = DialogResult.OK Then
            ' The page handler builds its grid and title fonts from this font's family, and it
            ' draws the page label and titles 2 and 3 with this font itself.
            Me.Font = Me.pFontSetup.Font
            Result = Me.pSetup.ShowDialog()
            Me.ppview.Icon = icono
            If Result = DialogResult.OK Then
                ' The page handler prints every row from filaPAUX on and reads no page range, so
                ' selection and range choices are not offered.
                Me.lpt.AllowPrintToFile = False
                Me.lpt.AllowSelection = False
                Me.lpt.AllowSomePages = False
                Me.lpt.Document = Me.PD
                Result = Me.lpt.ShowDialog()
                If Result = DialogResult.OK Then
                    Me.ppview.Document = Me.PD
                    Me.ppview.WindowState = FormWindowState.Maximized
                    Me.ppview.ShowDialog()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Draws one page. It scales the list's column widths to the printable width, draws the header
    ''' and the boxed column titles, then draws rows from filaPAUX on. It stops when the page fills
    ''' or the rows run out, and it sets HasMorePages to match.
    ''' </summary>
    Private Sub PAUX_PrintPage(ByVal sender As Object, _
        ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PAUX.PrintPage

        Dim li As Integer
        Dim lc As Integer
        Dim lcol_start As Integer
        ' Both branches give 1, so column 0 and subitem 0 are never printed. Subitem 0 is instead
        ' read below as the row-kind marker.
        If ResultDt_XML = "Y" Then
            lcol_start = 1
        Else
            lcol_start = 1
        End If

        Dim lancho_col() As Integer
        ' The array gets one slot per column index up to Count - 1, and slot 0 stays unused
        ' because the loops start at 1.
        ReDim lancho_col(Columns.Count - lcol_start)
        Dim col As Integer
        Dim anchotot As Integer
        Dim boton_bajado As Boolean = False
        li = 1
        ' anchotot is the combined on-screen width of the printed columns. It is the denominator
        ' when each column is scaled to paper width.
        For col = li To Columns.Count - lcol_start
            lancho_col(col) = Columns(col).Width
            anchotot = anchotot + lancho_col(col)
        Next
        Dim lmargin_left As Integer
        Dim lmargin_top As Integer


        lmargin_left = Me.PAUX.DefaultPageSettings.Margins.Left
        lmargin_top = Me.PAUX.DefaultPageSettings.Margins.Top


        Dim lpagina_ancho As Integer
        Dim lpagina_alto As Integer
        Dim lancho_total As Integer
        Dim PrintableHeight As Integer


        lpagina_ancho = Me.PAUX.DefaultPageSettings.PaperSize.Width
        lpagina_alto = Me.PAUX.DefaultPageSettings.PaperSize.Height
        Dim variable_intercambio As Integer


        ' PaperSize always reports portrait dimensions, so width and height are swapped for
        ' landscape.
        If Me.PAUX.DefaultPageSettings.Landscape = True Then
            variable_intercambio = lpagina_ancho
            lpagina_ancho = lpagina_alto
            lpagina_alto = variable_intercambio
        End If
        ' lancho_total is the width between the left and right margins. All printed column widths
        ' together are scaled to fill it.
        lancho_total = lpagina_ancho _
                   - (Me.PAUX.DefaultPageSettings.Margins.Left + Me.PAUX.DefaultPageSettings.Margins.Right)

        PrintableHeight = lpagina_alto - (Me.PAUX.DefaultPageSettings.Margins.Top + _
                                   Me.PAUX.DefaultPageSettings.Margins.Bottom)

        Dim lfontbase As Font = Me.Font
        Dim FontGrid As Font
        Dim FontTitulo3 As Font
        Dim FontTitulo2 As Font
        Dim FontTitulo1 As Font
        ' The four fonts use fixed point sizes but take their family from the font chosen in the
        ' font dialog.
        FontGrid = New Font(Me.Font.FontFamily, 8, FontStyle.Bold, GraphicsUnit.Point)
        FontTitulo3 = New Font(Me.Font.FontFamily, 10, FontStyle.Bold, GraphicsUnit.Point)
        FontTitulo2 = New Font(Me.Font.FontFamily, 14, FontStyle.Bold, GraphicsUnit.Point)
        FontTitulo1 = New Font(Me.Font.FontFamily, 12, FontStyle.Bold, GraphicsUnit.Point)
        Dim DrawBrush As SolidBrush  'cuando imprime campos se especifica el color DrawBrush
        Dim DrawBrushGrid As Brush 'cuando imprime campos se especifica el color DrawBrush
        DrawBrush = New SolidBrush(Color.Black)
        DrawBrushGrid = Brushes.Black
        Dim lpen As New System.Drawing.Pen(System.Drawing.Color.Black, 2)

        Dim alto_texto As Integer
        Dim iColumnWidthToPaint As Int32
        Dim left_margen As Int32
        Dim data4print As String
        Dim ancho_pagina As Int32
        Dim a1 As Int32
        Dim c1 As Integer
        Dim stringToPrint As String
        Dim stringToPrintSize As SizeF
        Dim iLenOfStringToPrint As Integer
        Dim iAlphaBoxPosY As Int32
        Dim iAuxAlphaBoxPosY As Int32
        Dim rectAbox As Rectangle
        Dim alfaStringForma As StringFormat
        Dim rect As RectangleF
        Dim CN_FS As Font
        Dim CN_DR As String
        Dim Ia2 As Int32
        Dim maximo As Int32
        Dim d1 As Single
        Dim d2 As Single
        Dim d3 As Single
        Dim d4 As Single

        ' A new StringFormat is made on each page, so the header is drawn with its default near
        ' alignment. The alignment is only changed later, once per cell.
        alfaStringForma = New StringFormat(StringFormatFlags.FitBlackBox)

        ' Counted before drawing, so the first page shows 1.
        Me.paginaPAUX = Me.paginaPAUX + 1

        'aqui comienza el reporte

        lmargin_top = Me.PAUX.DefaultPageSettings.Margins.Top
        lmargin_left = Me.PAUX.DefaultPageSettings.Margins.Left
        ' Imprime el encabezado 
        If lborrador = True Then
            'imprime empresa
            If lempresa <> "" Then
                stringToPrint = lempresa.Trim
                stringToPrintSize = e.Graphics.MeasureString(stringToPrint, FontTitulo3)
                alto_texto = stringToPrintSize.Height
                e.Graphics.DrawString(stringToPrint, FontTitulo3, DrawBrush, lmargin_left, lmargin_top)
                lmargin_left = Me.PAUX.DefaultPageSettings.Margins.Left
                lmargin_top = lmargin_top + alto_texto + vspacing
            End If
            'imprime titulo1
            If ltitulo1 <> "" Then
                lmargin_left = Me.PAUX.DefaultPageSettings.Margins.Left
                iLenOfStringToPrint = ltitulo1.Length
                stringToPrint = ltitulo1
                stringToPrintSize = e.Graphics.MeasureString(stringToPrint, FontTitulo2)
                iLenOfStringToPrint = stringToPrintSize.Width
                alto_texto = stringToPrintSize.Height
                ' The title is centred on the printable width, measured from the page's left edge.
                ' For example, with lancho_total 1000 and a text width of 300, x = 500 - 150 =
                ' 350.
                e.Graphics.DrawString(stringToPrint, FontTitulo2, DrawBrush, CSng((lancho_total / 2) - (iLenOfStringToPrint / 2)), lmargin_top)
            End If
            Dim paginas As String = "Pág : " & paginaPAUX
            iLenOfStringToPrint = paginas.Length
            stringToPrint = paginas
            stringToPrintSize = e.Graphics.MeasureString(stringToPrint, lfontbase)
            alto_texto = stringToPrintSize.Height
            ' The x position uses the label's character count, not its measured width. For
            ' example, "Pág : 3" has 7 characters, so with lancho_total 1000 the label starts at
            ' 1000 - 14 = 986.
            e.Graphics.DrawString(stringToPrint, lfontbase, DrawBrush, lancho_total - (iLenOfStringToPrint * 2), lmargin_top)

            lmargin_left = Me.PAUX.DefaultPageSettings.Margins.Left
            ' Four spacing units separate the title block from the subtitles or the grid.
            lmargin_top = lmargin_top + alto_texto + (vspacing * 4)

            If ltitulo2 <> "" Then
                lmargin_left = Me.PAUX.DefaultPageSettings.Margins.Left
                iLenOfStringToPrint = ltitulo2.Length
                stringToPrint = ltitulo2
                stringToPrintSize = e.Graphics.MeasureString(stringToPrint, lfontbase)
                alto_texto = stringToPrintSize.Height
                e.Graphics.DrawString(stringToPrint, lfontbase, DrawBrush, lmargin_left, lmargin_top)
                lmargin_top = lmargin_top + alto_texto + vspacing
            End If
            If ltitulo3 <> "" Then
                iLenOfStringToPrint = ltitulo3.Length
                lmargin_left = Me.PAUX.DefaultPageSettings.Margins.Left
                stringToPrint = ltitulo3
                stringToPrintSize = e.Graphics.MeasureString(stringToPrint, lfontbase)
                alto_texto = stringToPrintSize.Height
                e.Graphics.DrawString(stringToPrint, lfontbase, DrawBrush, lmargin_left, lmargin_top)
                lmargin_left = Me.PAUX.DefaultPageSettings.Margins.Left
                lmargin_top = lmargin_top + alto_texto + vspacing
            End If
        Else
           
        End If
        lmargin_left = Me.PAUX.DefaultPageSettings.Margins.Left

        ' imprime las columnas
        li = 1
        For col = li To Me.Columns.Count - lcol_start
            stringToPrint = Me.Columns(col).Text
            stringToPrintSize = e.Graphics.MeasureString(stringToPrint, FontGrid)

            alto_texto = stringToPrintSize.Height
            ' Scales the on-screen width to paper. For example, screen widths 100, 200 and 100
            ' (anchotot 400) on a 1000-wide printable area become 250, 500 and 250.
            iColumnWidthToPaint = Convert.ToInt32(System.Decimal.Truncate(lancho_col(col) * lancho_total / anchotot))
            Dim rectangle As New Rectangle(lmargin_left, lmargin_top, iColumnWidthToPaint, alto_texto)
            Dim rectang2 As New RectangleF(lmargin_left, lmargin_top, iColumnWidthToPaint, alto_texto)

            e.Graphics.DrawRectangle(lpen, rectangle)
            ' Shifts the title right by half the spare width, which centres it in its box.
            rectang2 = New RectangleF(lmargin_left + ((iColumnWidthToPaint - stringToPrintSize.Width) / 2), lmargin_top, iColumnWidthToPaint, alto_texto)
            e.Graphics.DrawString(stringToPrint, FontGrid, DrawBrush, rectang2, alfaStringForma)
            lmargin_left = lmargin_left + iColumnWidthToPaint
        Next

        data4print = ""
        ' Rows begin directly under the column-title boxes, one title height lower.
        lmargin_top = lmargin_top + alto_texto
        iAuxAlphaBoxPosY = lmargin_top - Me.PAUX.DefaultPageSettings.Margins.Top
        Dim alto_maximo As Integer = 0


        alto_maximo = 0
        ' Resumes at filaPAUX, so each page continues where the previous one stopped.
        For a1 = Me.filaPAUX To Me.Items.Count - 1

            ' Rows marked ZR, ZC, TR, TC or ZG get a gray separator line above them and a gap of a
            ' third of a text height. The height is measured from data4print, which holds the
            ' previous row's last cell, or "" at the top of a page.
            If Me.Items(a1).SubItems.Item(0).Text = "ZR" Or Me.Items(a1).SubItems.Item(0).Text = "ZC" Or Me.Items(a1).SubItems.Item(0).Text = "TR" Or Me.Items(a1).SubItems.Item(0).Text = "TC" Or Me.Items(a1).SubItems.Item(0).Text = "ZG" Then
                stringToPrintSize = e.Graphics.MeasureString(data4print, FontGrid)

                alto_texto = stringToPrintSize.Height

                rect = New RectangleF(lmargin_left, lmargin_top, iColumnWidthToPaint, alto_texto)


                lmargin_left = lmargin_left + iColumnWidthToPaint
                ' The line spans the printable width and stops 10 units short of the right margin.
                e.Graphics.DrawLine(Pens.Gray, Me.PAUX.DefaultPageSettings.Margins.Left, lmargin_top, Me.PAUX.DefaultPageSettings.Margins.Left + lancho_total - 10, lmargin_top)

                lmargin_top = lmargin_top + alto_texto / 3

            End If

            lmargin_left = Me.PAUX.DefaultPageSettings.Margins.Left
            alto_maximo = 0

            For c1 = li To Me.Items(a1).SubItems.Count - lcol_start
                If IsNumeric(Me.Items(a1).SubItems.Item(c1).Text) Then
                    ' A zero value, and column 4 of a "GL" report, use the whole-number pattern.
                    ' Under "#,###" a zero formats as an empty string, so such a cell prints
                    ' blank.
                    If CDec(Me.Items(a1).SubItems.Item(c1).Text) = 0 Or ((Me.ltipo = "GL") And (c1 = 4)) Then
                        data4print = Format(CDec(Me.Items(a1).SubItems.Item(c1).Text), "#,###")

                    Else
                        ' For these account report types the format depends on the column. Columns
                        ' 2–5, 7 and 8 keep their raw text, 10 and 11 follow ldecimales, and 12
                        ' shows up to six decimals.
                        If (Me.ltipo = "AP") Or (Me.ltipo = "AR") Or (Me.ltipo = "CXC") Or (Me.ltipo = "PXC") Or (Me.ltipo = "CXR") Or (Me.ltipo = "PXR") Then
                            Select Case c1
                                Case 2, 3, 4, 5, 7, 8
                                    data4print = Me.Items(a1).SubItems.Item(c1).Text
                                Case 10, 11
                                    If Me.ldecimales = False Then
                                        data4print = Format(CDec(Me.Items(a1).SubItems.Item(c1).Text), "#,###")
                                    Else
                                        data4print = Format(CDec(Me.Items(a1).SubItems.Item(c1).Text), "#,##0.00")
                                    End If
                                Case 12
                                    data4print = Format(CDec(Me.Items(a1).SubItems.Item(c1).Text), "#,###.######")
                                Case Else
                                    data4print = Me.Items(a1).SubItems.Item(c1).Text
                            End Select
                        Else
                            ' For example, "1234.56" prints as "1,235" when ldecimales is False
                            ' and as "1,234.56" when it is True.
                            If Me.ldecimales = False Then
                                data4print = Format(CDec(Me.Items(a1).SubItems.Item(c1).Text), "#,###")
                            Else
                                data4print = Format(CDec(Me.Items(a1).SubItems.Item(c1).Text), "#,##0.00")
                            End If
                        End If
                    End If
                Else
                    data4print = Me.Items(a1).SubItems.Item(c1).Text
                End If

                CN_FS = Me.Items(a1).Font
                CN_DR = data4print
                iColumnWidthToPaint = Convert.ToInt32(System.Decimal.Truncate(lancho_col(c1) * lancho_total / anchotot))

                ' The text wraps within the column width, and its measured height is capped at 100
                ' units.
                Dim max As New SizeF(CSng(iColumnWidthToPaint), CSng(100))

                stringToPrintSize = e.Graphics.MeasureString(CN_DR, CN_FS, max, alfaStringForma)

                ' Half of vspacing is added as padding under each cell. alto_maximo keeps the
                ' tallest cell so that wrapped text in a normal row gets the full row height.
                stringToPrintSize.Height = stringToPrintSize.Height + CSng((Me.vspacing / 2))
                alto_texto = CInt(stringToPrintSize.Height)

                If stringToPrintSize.Height > alto_maximo Then
                    alto_maximo = CInt(stringToPrintSize.Height)
                End If
                

                ' Each column's on-screen TextAlign is copied into the shared StringFormat before
                ' the cell is drawn.
                Select Case Me.Columns(c1).TextAlign
                    Case HorizontalAlignment.Center
                        alfaStringForma.Alignment = StringAlignment.Center
                    Case HorizontalAlignment.Left
                        alfaStringForma.Alignment = StringAlignment.Near
                    Case HorizontalAlignment.Right
                        alfaStringForma.Alignment = StringAlignment.Far
                End Select

                ' Marker rows are drawn in the bold 8-point grid font. Other rows keep each item's
                ' own font.
                If Me.Items(a1).SubItems.Item(0).Text = "ZR" Or Me.Items(a1).SubItems.Item(0).Text = "ZC" Or Me.Items(a1).SubItems.Item(0).Text = "TR" Or Me.Items(a1).SubItems.Item(0).Text = "TC" Or Me.Items(a1).SubItems.Item(0).Text = "ZG" Then
                    rect = New RectangleF(lmargin_left, lmargin_top, iColumnWidthToPaint, alto_texto)
                    e.Graphics.DrawString(CN_DR, FontGrid, DrawBrushGrid, rect, alfaStringForma)

                Else
                    rect = New RectangleF(lmargin_left, lmargin_top, iColumnWidthToPaint, alto_texto)
                    e.Graphics.DrawString(CN_DR, CN_FS, DrawBrushGrid, rect, alfaStringForma)

                End If


                lmargin_left = lmargin_left + iColumnWidthToPaint


            Next

            lmargin_left = Me.PAUX.DefaultPageSettings.Margins.Left

            ' Marker rows and rows with an empty first subitem advance only by the last cell's
            ' height. Normal rows advance by the tallest cell's height.
            If Me.Items(a1).SubItems.Item(0).Text = "TC" Or Me.Items(a1).SubItems.Item(0).Text = "TR" Or Trim(Me.Items(a1).SubItems.Item(0).Text) = " " Or Trim(Me.Items(a1).SubItems.Item(0).Text) = "" Or Me.Items(a1).SubItems.Item(0).Text = "ZC" Or Me.Items(a1).SubItems.Item(0).Text = "ZR" Or Me.Items(a1).SubItems.Item(0).Text = "ZG" Then
                lmargin_top = lmargin_top + alto_texto / 1
            Else
                lmargin_top = lmargin_top + alto_maximo
            End If

            ' The check runs after a row is drawn, so the row that crosses the limit still prints
            ' on this page. For example, with a paper height of 850 and a bottom margin of 50, the
            ' limit is 0.95 × 800 = 760.
            If lmargin_top > 0.95 * (lpagina_alto - Me.PAUX.DefaultPageSettings.Margins.Bottom) Or boton_bajado = True Then
                lmargin_left = Me.PAUX.DefaultPageSettings.Margins.Left
                e.HasMorePages = True
                ' The next call starts at the row after the one just drawn. The fonts, brush, pen
                ' and format are released before returning.
                Me.filaPAUX = a1 + 1
                LiberarRecursos(FontGrid, FontTitulo3, FontTitulo2, FontTitulo1, DrawBrush, lpen, alfaStringForma)
                Exit Sub
            End If
        Next

        lmargin_left = Me.PAUX.DefaultPageSettings.Margins.Left
        ' Every row has been printed. Resetting filaPAUX and paginaPAUX means a later print pass
        ' starts again at row 0 and page 1.
        e.HasMorePages = False
        ' Resetting filaPAUX and paginaPAUX lets a later print pass start again from row 0
        ' and page 1.
        Me.filaPAUX = 0
        Me.paginaPAUX = 0
        lmargin_left = Me.PAUX.DefaultPageSettings.Margins.Left
        lmargin_top = Me.PAUX.DefaultPageSettings.Margins.Top
        LiberarRecursos(FontGrid, FontTitulo3, FontTitulo2, FontTitulo1, DrawBrush, lpen, alfaStringForma)
    End Sub

End Class
