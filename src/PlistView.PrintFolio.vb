' Prints the list's rows as ledger pages grouped by the key in each row's first subitem.
' PD_PrintPage runs once per page and keeps its place (next row, page number, current key, summary
' mode) in Static locals, so each call resumes where the previous page stopped, and the final call
' resets them for the next job. Each page draws a title block, a boxed column-header row, the rows
' of one key, that key's closing total line in bold, and gray grid lines. PrintFolio stores the
' report fields, builds a landscape PrintDocument PF, and runs font, page and printer dialogs
' before previewing or printing PF.
Imports System.Drawing.Printing
Imports System.Globalization

Partial Public Class PlistView
    Inherits System.Windows.Forms.ListView

    '   IMPLEMENTACION DE IMPRESION

    '   Para crear Impresion se deben implementar las siguientes variables

    Private Sub PD_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PD.PrintPage

        '   Las Variables Estaticas por ahora NO se pueden llevar al parte del codigo

        Static Terminadopag As Boolean = False
        ' Elemento is the row the next page starts from, and Page is the running page number; both
        ' start at 0 and are set back to 0 after the last page.
        Static Elemento As Integer
        Static Page As Integer
        ' Listo becomes True once the last row has been handled, so that page ends the job;
        ' RESUMEN switches the following page to the summary layout once the key "Z" becomes
        ' current.
        Static Listo As Boolean = False
        Static RESUMEN As Boolean = False
        ' Static initializers run only on the first call for this instance, so the list must hold
        ' at least one item when printing starts; both keys start as the first row's key and are
        ' re-read from row 0 when a job finishes.
        Static FolioAnterior As String = Items(0).SubItems(0).Text
        Static FolioActual As String = Items(0).SubItems(0).Text

        Dim total As Integer
        Dim lheight As Integer
        Dim str As String
        Dim CharCount As Integer
        Dim Widths() As Integer
        Dim i As Integer
        Dim CambioFolio As Boolean
        Dim columna As String
        Dim Columndecimal As String

        '   Cambiar fuente texto

        Dim listfont As Font
        Dim fontitle As Font
        Dim font1 As Font
        Dim font2 As Font
        Dim font3 As Font
        Dim font4 As Font
        Dim font5 As Font
        Dim itemFont As Font
        Dim brush As SolidBrush
        Dim brush2 As Brush
        Dim lapiz As Pen

        Dim rect As Rectangle
        Dim rectF As RectangleF
        Dim sizet As SizeF
        Dim areaTexto As SizeF
        Dim sf As StringFormat

        Dim s, gwidth, gheight As Integer
        Dim anchoUtil, altoUtil As Integer
        Dim marginleft, margintop As Integer
        Dim gwidthn As Integer  '   ancho proporcional de la columna en la hoja

        Dim Grilla As Integer
        Dim Pagina As String

        Dim fila As Integer
        Dim col As Integer
        Dim nalto As Integer

        '----------------------------------------------------------------------------------'

        '   Parte 1 calculo de la suma de los anchos de columna para el division proporcional

        ReDim Widths(Columns.Count - 1)
        CambioFolio = False

        ' total starts at 0 on every call and ends as the sum of the on-screen column widths. Each
        ' column later prints Widths(i) * anchoUtil / total wide, truncated: with widths 100, 200
        ' and 100 and anchoUtil 1000, that gives 250, 500 and 250. If total is 0, the division is
        ' not finite and the Decimal conversion throws.
        For i = 0 To Columns.Count - 1
            Widths(i) = Columns(i).Width
            total += Widths(i)
        Next i

        '   Parte 2 Configurar el aspecto visual del papel

        marginleft = PD.DefaultPageSettings.Margins.Left
        margintop = PD.DefaultPageSettings.Margins.Top

        gwidth = PD.DefaultPageSettings.PaperSize.Width
        gheight = PD.DefaultPageSettings.PaperSize.Height

        ' PaperSize gives the sheet's dimensions whatever the orientation, so width and height are
        ' swapped for landscape; 850 x 1100 becomes 1100 x 850.
        If PD.DefaultPageSettings.Landscape = True Then
            s = gwidth
            gwidth = gheight
            gheight = s
        End If

        ' Printable area in the units of the page settings (hundredths of an inch): a landscape
        ' letter sheet with margins of 50 gives 1000 x 750.
        anchoUtil = gwidth - (PD.DefaultPageSettings.Margins.Left + _
                        PD.DefaultPageSettings.Margins.Right)

        altoUtil = gheight - (PD.DefaultPageSettings.Margins.Top + _
                        PD.DefaultPageSettings.Margins.Bottom)

        '   Parte 3 Crear Font y pinceles (brush)   

        listfont = Me.Font

        ' Every print font uses the control's current font family, which PrintFolio takes from the
        ' font dialog. These fonts, the brush, the pen and sf are passed to LiberarRecursos before
        ' each return; listfont and itemFont are fonts that belong to the control and its items,
        ' and are not passed.
        fontitle = New Font(Me.Font.FontFamily, 8, FontStyle.Regular, GraphicsUnit.Point)

        font1 = New Font(Me.Font.FontFamily, 6, FontStyle.Bold, GraphicsUnit.Point)
        font2 = New Font(Me.Font.FontFamily, 6, FontStyle.Regular, GraphicsUnit.Point)
        font3 = New Font(Me.Font.FontFamily, 10, FontStyle.Bold, GraphicsUnit.Point)
        font4 = New Font(Me.Font.FontFamily, 14, FontStyle.Bold, GraphicsUnit.Point)
        font5 = New Font(Me.Font.FontFamily, 12, FontStyle.Bold, GraphicsUnit.Point)
        Dim fontBold As New Font(Me.Font, FontStyle.Bold)

        brush = New SolidBrush(Color.Black)

        brush2 = Brushes.Black

        lapiz = New Pen(Color.Black, 2)

        ' sf is created anew on each page, so the column headers are drawn with its default
        ' alignment before the row loop sets Alignment per column.
        sf = New StringFormat(StringFormatFlags.FitBlackBox)

        '   impresion de decimales

        Select Case lnro_dec
            ' lnro_dec chooses how many decimals the amount columns show when ldecimales is set; 2
            ' formats 1234.5 as 1,234.50. Values outside 0 to 6 leave Columndecimal unset.
            Case 0
                Columndecimal = "#,##0"
            Case 1
                Columndecimal = "#,##0.0"
            Case 2
                Columndecimal = "#,##0.00"
            Case 3
                Columndecimal = "#,##0.000"
            Case 4
                Columndecimal = "#,##0.0000"
            Case 5
                Columndecimal = "#,##0.00000"
            Case 6
                Columndecimal = "#,##0.000000"
        End Select

        '   parte 4 el proceso de impresión
        '   print loop

        Page += 1

        ' Page was incremented just before this, so the first call prints page 1. The margins are
        ' reloaded because the title block below moves margintop down the sheet.
        marginleft = PD.DefaultPageSettings.Margins.Left
        margintop = PD.DefaultPageSettings.Margins.Top

        '==============================  PAGE HEADER | ENCABEZADO ======================================================================
        '   Paso 1 Encabezados

        '   Tipo de encabezado si es borrador o no

        If lborrador Then
            ' In the lborrador layout the company name, title 1 and the page number share the top
            ' line. Only when the trimmed company name is longer than 35 characters do title 1 and
            ' the page number move one line down.
            If lempresa <> "" Then
                str = lempresa.Trim
                ' Heights are measured with font4 although the text is drawn with font5 or
                ' fontitle, so the spacing of these lines follows the 14-point size.
                sizet = e.Graphics.MeasureString(str, font4)    'tamaño del texto
                sizet.Height = sizet.Height
                lheight = sizet.Height                          'alto de la linea?
                e.Graphics.DrawString(str, font5, brush, marginleft, margintop)
                marginleft = PD.DefaultPageSettings.Margins.Left
                If lempresa.Trim.Length > 35 Then
                    margintop += lheight + vspacing
                End If
            End If

            If ltitulo1 <> "" Then
                CharCount = ltitulo1.Length
                str = ltitulo1
                sizet = e.Graphics.MeasureString(str, font4)    'tamaño del texto
                sizet.Height = sizet.Height
                lheight = sizet.Height                          'alto de la linea?

                '   Parte tipo de titulos si es 3323 impresa en tamaño fontitle = 8

                If ltipo = "3323" Then
                    ' Centering is approximate: x starts at the middle of the printable width and
                    ' moves left 2 units per character. With anchoUtil 1000 and 20 characters, x =
                    ' 500 - 40 = 460. For ltipo "3323" the title is drawn with the 8-point
                    ' fontitle instead of the 14-point font4.
                    e.Graphics.DrawString(str, fontitle, brush, anchoUtil / 2 - CharCount * 2, margintop)
                Else
                    e.Graphics.DrawString(str, font4, brush, anchoUtil / 2 - CharCount * 2, margintop)
                End If

            End If

            ' The page number sits near the right edge at anchoUtil minus 2 per character. After
            ' it, margintop drops by its line height plus twice vspacing, which also moves past
            ' title 1 on the same line.
            Pagina = "Pág : " & CStr(Page)
            CharCount = Pagina.Length
            str = Pagina
            sizet = e.Graphics.MeasureString(str, listfont)    'tamaño del texto
            sizet.Height = sizet.Height
            lheight = sizet.Height                          'alto de la linea?
            e.Graphics.DrawString(str, listfont, brush, anchoUtil - CharCount * 2, margintop)

            marginleft = PD.DefaultPageSettings.Margins.Left
            margintop += lheight + vspacing * 2

            If ltitulo2 <> "" Then
                CharCount = ltitulo2.Length
                str = ltitulo2
                sizet = e.Graphics.MeasureString(str, fontitle)    'tamaño del texto
                sizet.Height = sizet.Height
                lheight = sizet.Height                          'alto de la linea?

                ' The smaller titles 2 and 3 move left only 1 unit per character from the middle.
                e.Graphics.DrawString(str, fontitle, brush, anchoUtil / 2 - CharCount, margintop)
                marginleft = PD.DefaultPageSettings.Margins.Left
                margintop += lheight + vspacing
            End If

            If ltitulo3 <> "" Then
                CharCount = ltitulo3.Length
                str = ltitulo3
                sizet = e.Graphics.MeasureString(str, fontitle)    'tamaño del texto
                sizet.Height = sizet.Height
                lheight = sizet.Height                          'alto de la linea?

                e.Graphics.DrawString(str, fontitle, brush, anchoUtil / 2 - CharCount, margintop)
                marginleft = PD.DefaultPageSettings.Margins.Left
                margintop += lheight + vspacing
            End If
        Else
            ' Without lborrador only titles 1 and 2 are printed, there is no page number, and
            ' title 1 advances margintop itself.
            If (ltitulo1 <> "") Then
                CharCount = ltitulo1.Length
                str = ltitulo1
                sizet = e.Graphics.MeasureString(str, font4)    'tamaño del texto en pixels 
                sizet.Height = sizet.Height
                lheight = sizet.Height                          'alto de la linea?

                '   Parte tipo de titulos si es 3323 impresa en tamaño fontitle = 8

                If ltipo = "3323" Then
                    e.Graphics.DrawString(str, fontitle, brush, anchoUtil / 2 - CharCount * 2, margintop)
                Else
                    e.Graphics.DrawString(str, font4, brush, anchoUtil / 2 - CharCount * 2, margintop)
                End If

                marginleft = PD.DefaultPageSettings.Margins.Left
                margintop += lheight + vspacing * 2
            End If

            ' Fx Titulo 2 

            If ltitulo2 <> "" Then
                CharCount = ltitulo2.Length
                str = ltitulo2
                sizet = e.Graphics.MeasureString(str, fontitle)    'tamaño del texto
                sizet.Height = sizet.Height
                lheight = sizet.Height                          'alto de la linea?

                e.Graphics.DrawString(str, fontitle, brush, anchoUtil / 2 - CharCount, margintop)
                marginleft = PD.DefaultPageSettings.Margins.Left
                margintop += lheight + vspacing
            End If

        End If

        '   paso 2 column header   ( asumo que son mas de dos columnas )

        marginleft = PD.DefaultPageSettings.Margins.Left

        ' On summary pages the first six headers are blank, with the spaced-out RESUMEN label in
        ' column 5; from column 6 on, the headers keep their text. Each header is a box drawn with
        ' the 2-wide pen, and the text is moved in by half the spare width: 90-wide text in a
        ' 250-wide cell starts 80 in.
        If RESUMEN = True Then

            For i = 0 To Columns.Count - 1
                If i < 6 Then
                    columna = " "
                    If i = 5 Then
                        columna = " R  E  S  U  M  E  N "
                    End If
                Else
                    columna = Columns(i).Text             '   Obtiene los titulos de la columna 
                End If

                gwidthn = Convert.ToInt32(Decimal.Truncate(CType(Widths(i) * anchoUtil / total, Decimal)))
                sizet = e.Graphics.MeasureString(columna, fontBold)
                sizet.Height = sizet.Height
                lheight = sizet.Height

                rect = New Rectangle(marginleft, margintop, gwidthn, lheight)
                rectF = New RectangleF(marginleft, margintop, gwidthn, lheight)
                e.Graphics.DrawRectangle(lapiz, rect)
                rectF = New RectangleF(marginleft + (gwidthn - sizet.Width) / 2, margintop, gwidthn, lheight)
                e.Graphics.DrawString(columna, fontBold, brush, rectF, sf)
                ' Sets the control's own Font back to regular whenever it has a style, which
                ' changes what the list shows on screen and what listfont picks up on later pages.
                If Me.Font.Style <> FontStyle.Regular Then Me.Font = New Font(Me.Font, FontStyle.Regular)
                marginleft = marginleft + gwidthn
            Next i

        Else
            '  para impresion normal
            For i = 0 To Columns.Count - 1

                columna = Columns(i).Text             '   Obtiene los titulos de la columna 

                gwidthn = Convert.ToInt32(Decimal.Truncate(CType(Widths(i) * anchoUtil / total, Decimal)))
                sizet = e.Graphics.MeasureString(columna, fontBold)
                sizet.Height = sizet.Height
                lheight = sizet.Height

                rect = New Rectangle(marginleft, margintop, gwidthn, lheight)
                rectF = New RectangleF(marginleft, margintop, gwidthn, lheight)
                e.Graphics.DrawRectangle(lapiz, rect)
                rectF = New RectangleF(marginleft + (gwidthn - sizet.Width) / 2, margintop, gwidthn, lheight)
                e.Graphics.DrawString(columna, fontBold, brush, rectF, sf)

                marginleft = marginleft + gwidthn
            Next i
        End If

        ' margintop moves below the header row by the last header's measured height. Grilla keeps
        ' the distance from the top margin to that point, where the vertical grid lines start.
        margintop += lheight
        Grilla = margintop - PD.DefaultPageSettings.Margins.Top

        '   Segundo cambio

        margintop = margintop + 3

        nalto = 0

        '===========================================================================================================
        '   empieza el loop de la impresion de los libros

        For fila = Elemento To Items.Count - 1
            ' Rows are drawn from Elemento, the first row not printed on an earlier page. nalto
            ' gathers the tallest cell of the current row, so the next row starts below it.
            marginleft = PD.DefaultPageSettings.Margins.Left
            nalto = 0

            For col = 0 To Items(fila).SubItems.Count - 1
                ' Each cell re-reads the row's key. A row whose key differs from the current folio
                ' is not drawn as data; instead FolioActual takes the next row's key and Elemento
                ' points to that row, or, on the last row, Listo is set.
                FolioActual = Items(fila).SubItems(0).Text

                If FolioActual = FolioAnterior Then
                    If col = 0 Then
                        '   Tipo de documento
                        Select Case Items(fila).SubItems(0).Text
                            ' Column 0 shows a short document-type code in place of the raw key.
                            ' Codes 0, 1 and 6 depend on ltipo (6 prints F for COM and B
                            ' otherwise), Z and X print blank, and unknown codes print as they
                            ' are.
                            Case "0"
                                If ltipo = "COM" Then
                                    str = "F"
                                Else
                                    str = Items(fila).SubItems(0).Text
                                End If
                            Case "1"
                                If ltipo = "HON" Then
                                    str = "B"
                                Else
                                    str = "F"
                                End If
                            Case "2"
                                str = "C"
                            Case "3"
                                str = "D"
                            Case "4"
                                str = "F"
                            Case "5"
                                str = "F"
                            Case "6"
                                If ltipo = "COM" Then
                                    str = "F"
                                Else
                                    str = "B"
                                End If
                            Case "7"
                                str = "BE"
                            Case "8"
                                str = "FA"
                            Case "9"
                                str = "DE"
                            Case "A"
                                str = "CE"
                            Case "Z", "X"
                                str = " "
                            Case Else
                                str = Items(fila).SubItems(0).Text
                        End Select
                    Else
                        ' For ltipo "3323" every column prints raw. Otherwise columns 0 to 5 print
                        ' raw, and later columns go through CDec and are reformatted, so their
                        ' text must parse as a number in the current culture. The one exception is
                        ' the last column when lIndicador is set for VTA, COM or NUL; it stays as
                        ' text.
                        If ltipo = "3323" Then
                            str = Items(fila).SubItems(col).Text
                        Else
                            If col > 5 Then
                                If col = Items(fila).SubItems.Count - 1 And lIndicador And (ltipo = "VTA" Or ltipo = "COM" Or ltipo = "NUL") Then
                                    str = Items(fila).SubItems(col).Text
                                Else
                                    If Not ldecimales Then
                                        str = Format(CDec(Items(fila).SubItems(col).Text), "#,###")
                                    Else
                                        str = Format(CDec(Items(fila).SubItems(col).Text), Columndecimal)
                                    End If
                                End If
                            Else
                                str = Items(fila).SubItems(col).Text
                            End If
                        End If
                    End If

                    gwidthn = Convert.ToInt32(Decimal.Truncate(CType(Widths(col) * anchoUtil / total, Decimal)))
                    itemFont = Items(fila).Font
                    ' Measuring within the column width, at most 100 high, lets long text wrap,
                    ' and half of vspacing is added as padding. Two wrapped lines of 14 with
                    ' vspacing 4 give 30, and nalto keeps the row's largest value.
                    areaTexto = New SizeF(gwidthn, 100)
                    sizet = e.Graphics.MeasureString(str, itemFont, areaTexto, sf)
                    sizet.Height = sizet.Height + vspacing / 2
                    If sizet.Height > nalto Then
                        nalto = CInt(sizet.Height)
                    End If

                    ' The cell alignment follows the column's on-screen alignment.
                    Select Case Columns(col).TextAlign
                        Case HorizontalAlignment.Center
                            sf.Alignment = StringAlignment.Center
                        Case HorizontalAlignment.Left
                            sf.Alignment = StringAlignment.Near
                        Case HorizontalAlignment.Right
                            sf.Alignment = StringAlignment.Far
                    End Select

                    rectF = New RectangleF(marginleft, margintop, gwidthn, sizet.Height)
                    ' On summary pages every row is drawn bold.
                    If Not RESUMEN Then
                        e.Graphics.DrawString(str, itemFont, brush2, rectF, sf)
                    Else
                        e.Graphics.DrawString(str, fontBold, brush2, rectF, sf)
                    End If
                    marginleft = marginleft + gwidthn
                Else
                    If fila < Items.Count - 1 Then
                        Elemento = fila + 1
                        FolioActual = Items(Elemento).SubItems(0).Text
                    Else
                        Listo = True
                    End If
                    Exit For
                End If
            Next col

            ' If the key still matches, the next row goes down by nalto plus a tenth of vspacing.
            ' Otherwise the following row's key becomes current and CambioFolio ends the page.
            ' When that following row has the old key again, the differing row is skipped and this
            ' page goes on.
            If FolioAnterior = FolioActual Then
                margintop = CInt(margintop + nalto + vspacing / 10)
            Else
                FolioAnterior = FolioActual
                CambioFolio = True
            End If

            ' A page ends once margintop passes 95% of the height above the bottom margin, or when
            ' the folio changes. For a sheet 850 high with a bottom margin of 50, the limit is
            ' 0.95 * 800 = 760.
            If margintop > 0.95 * (gheight - PD.DefaultPageSettings.Margins.Bottom) Or CambioFolio Then

                '   Linea de totales del folio
                If CambioFolio Then
                    ' The row whose key differed is printed in bold as the folio's total line, 6
                    ' below the last data row, using the data-row formatting rules. Trace with
                    ' keys 1, 1, X, 2: rows 0 and 1 print, row 2 prints as the total, and the next
                    ' page starts at row 3 with key 2 current.
                    For col = 0 To Items(fila).SubItems.Count - 1
                        FolioActual = Items(fila).SubItems(0).Text

                        If ltipo = "3323" Then
                            str = Items(fila).SubItems(col).Text
                            If ltipo = "3323" And col = 0 Then
                                str = " "
                            End If
                        Else
                            If col > 5 Then
                                If col = Items(fila).SubItems.Count - 1 And lIndicador And (ltipo = "VTA" Or ltipo = "COM" Or ltipo = "NUL") Then
                                    str = Items(fila).SubItems(col).Text
                                Else
                                    If Not ldecimales Then
                                        str = Format(CDec(Items(fila).SubItems(col).Text), "#,###")
                                    Else
                                        If CDec(Items(fila).SubItems(col).Text) = 0 Then
                                            str = Format(CDec(Items(fila).SubItems(col).Text), Columndecimal)
                                        Else
                                            str = Format(CDec(Items(fila).SubItems(col).Text), Columndecimal)
                                        End If
                                    End If
                                End If
                            Else
                                str = Items(fila).SubItems(col).Text
                                If ltipo = "3323" And col = 0 Then
                                    str = " "
                                End If
                            End If
                        End If

                        gwidthn = Convert.ToInt32(Decimal.Truncate(CType(Widths(col) * anchoUtil / total, Decimal)))
                        areaTexto = New SizeF(gwidthn, 100)
                        sizet = e.Graphics.MeasureString(str, fontBold, areaTexto, sf)
                        sizet.Height = sizet.Height + vspacing / 2
                        If sizet.Height > nalto Then
                            nalto = CInt(sizet.Height)
                        End If

                        Select Case Columns(col).TextAlign
                            Case HorizontalAlignment.Center
                                sf.Alignment = StringAlignment.Center
                            Case HorizontalAlignment.Left
                                sf.Alignment = StringAlignment.Near
                            Case HorizontalAlignment.Right
                                sf.Alignment = StringAlignment.Far
                        End Select

                        ' The height of the total line's box is the header row's lheight.
                        rectF = New RectangleF(marginleft, margintop + 6, gwidthn, lheight)
                        e.Graphics.DrawString(str, fontBold, brush2, rectF, sf)
                        marginleft = marginleft + gwidthn
                        If Me.Font.Style <> FontStyle.Regular Then Me.Font = New Font(Me.Font, FontStyle.Regular)
                    Next col
                End If

                '   Lineas de la grilla
                marginleft = PD.DefaultPageSettings.Margins.Left
                ' Gray vertical lines at each column edge run from the bottom of the header row
                ' down to margintop, followed by the right edge and a bottom rule across the
                ' printable width less 5.
                For i = 0 To Columns.Count - 1
                    e.Graphics.DrawLine(Pens.Gray, marginleft, PD.DefaultPageSettings.Margins.Top + Grilla, marginleft, margintop)
                    gwidthn = Convert.ToInt32(Decimal.Truncate(CType(Widths(i) * anchoUtil / total, Decimal)))
                    marginleft = marginleft + gwidthn
                Next i
                e.Graphics.DrawLine(Pens.Gray, marginleft, PD.DefaultPageSettings.Margins.Top + Grilla, marginleft, margintop)
                e.Graphics.DrawLine(Pens.Gray, PD.DefaultPageSettings.Margins.Left, margintop, PD.DefaultPageSettings.Margins.Left + anchoUtil - 5, margintop)

                ' Unless Listo is set, another page follows and resumes at the row after this one;
                ' if the new current key is "Z", that page uses the summary layout. Resources are
                ' released before this early return.
                If Not Listo Then
                    e.HasMorePages = True
                    Elemento = fila + 1
                    If FolioAnterior = "Z" Then
                        RESUMEN = True
                    End If
                    LiberarRecursos(fontitle, font1, font2, font3, font4, font5, fontBold, brush, lapiz, sf)
                    Exit Sub
                End If
                ' After the last row the loop ends here, and the grid below is drawn again in the
                ' same place before the job closes.
                Exit For
            End If
        Next fila

        '   Ultima pagina

        marginleft = PD.DefaultPageSettings.Margins.Left
        ' Reached when the rows run out without a page break, or after the last total line; this
        ' draws the final grid.
        For i = 0 To Columns.Count - 1
            e.Graphics.DrawLine(Pens.Gray, marginleft, PD.DefaultPageSettings.Margins.Top + Grilla, marginleft, margintop)
            gwidthn = Convert.ToInt32(Decimal.Truncate(CType(Widths(i) * anchoUtil / total, Decimal)))
            marginleft = marginleft + gwidthn
        Next i
        e.Graphics.DrawLine(Pens.Gray, marginleft, PD.DefaultPageSettings.Margins.Top + Grilla, marginleft, margintop)
        e.Graphics.DrawLine(Pens.Gray, PD.DefaultPageSettings.Margins.Left, margintop, PD.DefaultPageSettings.Margins.Left + anchoUtil - 5, margintop)

        ' Sets every static back to its starting state, so the next job starts at row 0, page 1,
        ' with the first row's key and summary mode off.
        e.HasMorePages = False
        Elemento = 0
        Page = 0
        Listo = False
        RESUMEN = False
        FolioAnterior = Items(0).SubItems(0).Text
        FolioActual = Items(0).SubItems(0).Text
        marginleft = PD.DefaultPageSettings.Margins.Left
        margintop = PD.DefaultPageSettings.Margins.Top
        Terminadopag = True

        LiberarRecursos(fontitle, font1, font2, font3, font4, font5, fontBold, brush, lapiz, sf)

    End Sub

    ''' <summary>
    ''' Stores the report parameters in fields, then builds a new PrintDocument and runs the font,
    ''' page-setup and print dialogs in that order; cancelling any of them ends the method without
    ''' printing.
    ''' </summary>
    Public Sub PrintFolio(ByVal icono As System.Drawing.Icon, ByVal desde As Integer, ByVal hasta As Integer, ByVal pantalla As Boolean, ByVal rut As String, ByVal razonsocial As String, ByVal direccion As String, ByVal comuna As String, ByVal ciudad As String, ByVal giro As String, ByVal representante As String, ByVal titulo As String)

        Dim dgResult As DialogResult

        ldesde = desde
        lhasta = hasta
        lpantalla = pantalla
        lrut = rut
        lrazonsocial = razonsocial
        ldireccion = direccion
        lcomuna = comuna
        lciudad = ciudad
        lgiro = giro
        lrepresentante = representante
        ltitulo = titulo

        PF = New PrintDocument

        ' pSetup edits PF's own default settings object, so the landscape setting, the margins and
        ' the user's changes in the page dialog all apply to PF.
        pSetup.PageSettings = PF.DefaultPageSettings

        pSetup.PageSettings.Landscape = True

        ' The default margins depend on whether the current region uses metric units; either way,
        ' Margins are measured in hundredths of an inch.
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

        dgResult = pFontSetup.ShowDialog

        If dgResult = Windows.Forms.DialogResult.OK Then
            ' The chosen font becomes the control's font, which changes the list on screen and
            ' gives every print font its family.
            Me.Font = pFontSetup.Font

            dgResult = pSetup.ShowDialog

            ppview.Icon = icono

            If dgResult = Windows.Forms.DialogResult.OK Then
                ' The print dialog offers only whole-document printing to a printer.
                lpt.AllowPrintToFile = False
                lpt.AllowSelection = False
                lpt.AllowSomePages = False
                lpt.Document = PF
                dgResult = lpt.ShowDialog
                If dgResult = Windows.Forms.DialogResult.OK Then
                    ppview.Document = PF
                    ppview.WindowState = Windows.Forms.FormWindowState.Maximized

                    ' pantalla chooses between a maximized preview of PF and printing it at once;
                    ' an exception raised by the preview is shown in a message box and goes no
                    ' further.
                    If lpantalla = True Then
                        Try
                            ppview.ShowDialog()
                        Catch ex As Exception
                            MessageBox.Show(ex.Message)
                        End Try
                    Else
                        PF.Print()
                    End If
                End If
            End If
        End If
    End Sub

End Class
