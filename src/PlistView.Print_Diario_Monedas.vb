' Prints the ListView's rows as a paginated report. Print_Diario_Monedas and Print_Libro_Mayor
' copy the titles, report type and decimal count into shared fields. They then run the font, page
' setup and printer dialogs and open the preview on a new PrintDocument. PBDIA_PrintPage draws
' each page of PBDIA from those fields: an optional header block, a boxed row of column titles,
' then the item rows, with column widths scaled so the printed columns fill the printable width.
' The first subitem of each row works as a marker that decides bold text and gray rules, while
' filaPBDIA and paginaPBDIA carry the next row and page number from one PrintPage call to the
' next.
Imports System.Drawing.Printing        ' para imprimir
Imports System.Globalization

Partial Public Class PlistView
    Inherits System.Windows.Forms.ListView

    'clases externas que se usaràn 

    ' parametrizacion de la impresora grafica

    ' parametros del informe
    Private filaPBDIA As Integer
    ''' <summary>
    ''' filaPBDIA and paginaPBDIA live across PrintPage calls: the first is the index of the next
    ''' item to print, the second the number of the page being drawn. Both start at 0 and go back to
    ''' 0 once the last row is printed.
    ''' </summary>
    Private paginaPBDIA As Integer

    ' documentos de impresion

    Public Sub Print_Diario_Monedas(ByVal tipo As String, ByVal icono As Icon, ByVal borrador As Boolean, ByVal Empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)
        ' Every argument is copied into the shared l-prefixed fields because PBDIA_PrintPage only
        ' receives event arguments and reads its settings from there. ldecimales later decides
        ' whether numeric cells keep nro_dec decimals or are rounded to whole numbers.
        ldecimales = OBJSCOREREPORT.Imprime_decimales
        Dim resultado_dialogo As DialogResult = DialogResult.OK
        lborrador = borrador
        lempresa = Empresa
        ltipo = tipo
        ltitulo1 = titulo1
        ltitulo2 = titulo2
        ltitulo3 = titulo3
        lnro_dec = nro_dec
        ' A new PrintDocument is made on each call; since PBDIA_PrintPage handles PBDIA.PrintPage,
        ' assigning the field attaches that handler to this document.
        PBDIA = New PrintDocument
        ' pSetup edits the document's own DefaultPageSettings, so the orientation and margins set
        ' below, and any change made in the setup dialog, are what PrintPage reads from
        ' PBDIA.DefaultPageSettings.
        pSetup.PageSettings = PBDIA.DefaultPageSettings
        ' CER reports start in portrait and every other type starts in landscape; the user can
        ' still change this in the setup dialog.
        If ltipo = "CER" Then
            pSetup.PageSettings.Landscape = False
        Else
            pSetup.PageSettings.Landscape = True
        End If
        ' Margins follow the measuring system of the current region, picking the metric or the
        ' inch constants.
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

        ppview.Icon = icono

        ' Cancelling the font dialog ends the whole call; an accepted font becomes the control's
        ' Font, from which PrintPage builds the bold and regular row fonts.
        resultado_dialogo = pFontSetup.ShowDialog
        If resultado_dialogo = DialogResult.OK Then
            Font = pFontSetup.Font
            resultado_dialogo = pSetup.ShowDialog
            ' A Kardex report switched to portrait asks for confirmation, and the message box
            ' result replaces the page setup result, so Yes continues and No stops. For other
            ' types, or when landscape is kept, the page setup result decides.
            If Not pSetup.PageSettings.Landscape And ltipo = "KAR" Then
                resultado_dialogo = MessageBox.Show("Informe debe ser Generado Horizontal" _
                 & vbCrLf & "Por la Cantidad de Columnas. Continua ? ", "Informe de Kardex", _
                 MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            End If

            If resultado_dialogo = DialogResult.OK Or resultado_dialogo = DialogResult.Yes Then
                ' PrintPage prints every row in order and never looks at page ranges or selection,
                ' so those printer dialog options are switched off.
                lpt.AllowSelection = False
                lpt.AllowSomePages = False
                lpt.AllowPrintToFile = False
                lpt.Document = PBDIA
                ' The preview is shown only after the printer dialog is accepted; it renders PBDIA
                ' by raising PrintPage, and printing from the preview runs the pages again from
                ' row 0.
                resultado_dialogo = lpt.ShowDialog
                If resultado_dialogo = DialogResult.OK Or resultado_dialogo = DialogResult.Yes Then
                    ppview.Document = PBDIA
                    ppview.WindowState = FormWindowState.Maximized
                    ppview.ShowDialog()
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Draws one page per call and sets HasMorePages until every item has been placed. Column
    ''' widths are taken again on each call from the current ListView columns.
    ''' </summary>
    Private Sub PBDIA_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PBDIA.PrintPage
        Dim i, k As Integer, ancho(Columns.Count - 1) As Integer, ancho_total As Integer, cuenta_data As Integer, topeon As Boolean = False
        Dim sf As StringFormat, ll As Integer, fuente_pie As Font, pen_cabecera As Pen, fuente_letras As Font, fuente_cabecera As Font
        Dim x, y As Integer, ancho_linea As Integer, alto_linea As Integer, fuente_detalle As Font, fuente_texto As Font
        Dim escanea As Integer, t1 As String, altura As SizeF, brocha As SolidBrush, brocha_negra As Brush, dimensiones As SizeF
        Dim rec_letras As RectangleF, alto_letras As Integer, lin1 As String, fuente_numeras As Font
        Dim altura_text As SizeF, nro_dec_f As String, columna As Integer
        Dim PageWidth As Integer, PageHeight As Integer, rec As Rectangle, letras As Integer
        Dim alto_cabecera As Integer, cuenta As Integer

        ' For CER, column 0 takes a share of the width although its cells print blank; for other
        ' types column 0 is left out of the width total and of the printed columns, and its text
        ' only serves as the row marker.
        If ltipo = "CER" Then
            i = 0
        Else
            i = 1
        End If
        ' Example: printed column widths 100, 200 and 100 give ancho_total 400; with a printable
        ' width of 1000 the columns later get 250, 500 and 250.
        For cuenta = i To Columns.Count - 1
            ancho(cuenta) = Columns.Item(cuenta).Width
            ancho_total = ancho_total + ancho(cuenta)
        Next
        ' se cambio la resolucion de decimeles formateada
        Select Case lnro_dec
            ' lnro_dec from 0 to 6 picks a thousands-separated pattern with that many decimals; 2
            ' gives #,##0.00, so 1234.5 prints as 1,234.50 under an English culture.
            Case 0 : nro_dec_f = "#,##0"
            Case 1 : nro_dec_f = "#,##0.0"
            Case 2 : nro_dec_f = "#,##0.00"
            Case 3 : nro_dec_f = "#,##0.000"
            Case 4 : nro_dec_f = "#,##0.0000"
            Case 5 : nro_dec_f = "#,##0.00000"
            Case 6 : nro_dec_f = "#,##0.000000"
        End Select


        ' medidas de la pagina 
        x = PBDIA.DefaultPageSettings.Margins.Left
        y = PBDIA.DefaultPageSettings.Margins.Top

        ' PaperSize is reported in portrait orientation, so the sides are swapped for landscape:
        ' letter size 850 by 1100 hundredths of an inch becomes 1100 wide and 850 high.
        PageWidth = PBDIA.DefaultPageSettings.PaperSize.Width
        PageHeight = PBDIA.DefaultPageSettings.PaperSize.Height
        If PBDIA.DefaultPageSettings.Landscape Then
            Dim t As Integer
            t = PageWidth
            PageWidth = PageHeight
            PageHeight = t
        End If
        ' ancho_linea is the width inside the margins and the span that every column share and
        ' centered title position is computed from.
        ancho_linea = PageWidth - (PBDIA.DefaultPageSettings.Margins.Left + PBDIA.DefaultPageSettings.Margins.Right)
        alto_linea = PageHeight - (PBDIA.DefaultPageSettings.Margins.Top + PBDIA.DefaultPageSettings.Margins.Bottom)

        ' seteos de fuentes y pluma
        fuente_detalle = Me.Font
        ' Title fonts keep the family chosen in the font dialog but use fixed sizes: 14 bold for
        ' titulo1, 12 bold for the company, 8 regular for titulo2 and titulo3.
        fuente_numeras = New Font(Me.Font.FontFamily, 08, FontStyle.Regular, GraphicsUnit.Point)
        fuente_pie = New Font(Me.Font.FontFamily, 08, FontStyle.Bold, GraphicsUnit.Point)
        fuente_letras = New Font(Me.Font.FontFamily, 14, FontStyle.Bold, GraphicsUnit.Point)
        fuente_cabecera = New Font(Me.Font.FontFamily, 12, FontStyle.Bold, GraphicsUnit.Point)
        brocha = New SolidBrush(Color.Black)
        brocha_negra = Brushes.Black
        ' pluma
        pen_cabecera = New Pen(Color.Black, 2)
        sf = New StringFormat(StringFormatFlags.FitBlackBox)
        ' Row text is drawn with these two fonts, derived from the dialog font, while each item's
        ' own Font is only used to measure its cells.
        Dim fuente_negrita As New Font(Font, FontStyle.Bold)
        Dim fuente_regular As New Font(Font, FontStyle.Regular)

        ' empiezan las hojas 
        paginaPBDIA = paginaPBDIA + 1
        ' condiciones para los margenes
        x = PBDIA.DefaultPageSettings.Margins.Left
        ' The header depends on lborrador: draft pages carry the company, titulo1, page number,
        ' titulo2 and titulo3, other pages only titulo1 and titulo2 and no page number.
        y = PBDIA.DefaultPageSettings.Margins.Top
        ' se consulta si esta en modo borrador
        If lborrador Then
            ' The company name goes at the top-left corner, and y only moves down when the trimmed
            ' name is longer than 35 characters, so a shorter name shares its line with titulo1
            ' and the page number.
            If lempresa <> "" Then
                t1 = lempresa.Trim
                dimensiones = e.Graphics.MeasureString(t1, fuente_cabecera)
                dimensiones.Height = dimensiones.Height
                alto_letras = dimensiones.Height
                e.Graphics.DrawString(t1, fuente_cabecera, brocha, x, y)
                x = PBDIA.DefaultPageSettings.Margins.Left
                If lempresa.Trim.Length > 35 Then y = y + alto_letras + vspacing
            End If

            If ltitulo1 <> "" Then
                letras = ltitulo1.Length
                t1 = ltitulo1
                dimensiones = e.Graphics.MeasureString(t1, fuente_letras)
                dimensiones.Height = dimensiones.Height
                alto_letras = dimensiones.Height
                ' titulo1 is placed from its character count rather than its measured width: a
                ' 20-character title on a 1000-wide line starts at 500 - 40 = 460.
                e.Graphics.DrawString(t1, fuente_letras, brocha, (ancho_linea / 2) - (letras * 2), y)
            End If
            ' coloca numero de pagina
            lin1 = "Pág : " & paginaPBDIA
            ' The page number sits near the right edge on the titulo1 line, moved left two units
            ' per character; y then drops by its height plus two vspacing.
            letras = lin1.Length
            t1 = lin1
            dimensiones = e.Graphics.MeasureString(t1, fuente_detalle)
            dimensiones.Height = dimensiones.Height
            alto_letras = dimensiones.Height
            e.Graphics.DrawString(t1, fuente_detalle, brocha, ancho_linea - letras * 2, y)
            '    coloca titulos de razon social y libro 

            x = PBDIA.DefaultPageSettings.Margins.Left
            y = y + alto_letras + (vspacing * 2)
            ' titulo2 and titulo3 use the 8-point font and are moved left one unit per character
            ' from the line center, each followed by its height and one vspacing.
            If ltitulo2 <> "" Then
                letras = ltitulo2.Length
                t1 = ltitulo2
                dimensiones = e.Graphics.MeasureString(t1, fuente_numeras)
                dimensiones.Height = dimensiones.Height
                alto_letras = dimensiones.Height
                e.Graphics.DrawString(t1, fuente_numeras, brocha, (ancho_linea / 2) - letras, y)
                x = PBDIA.DefaultPageSettings.Margins.Left
                y = y + alto_letras + vspacing
            End If

            If ltitulo3 <> "" Then
                letras = ltitulo3.Length
                t1 = ltitulo3
                dimensiones = e.Graphics.MeasureString(t1, fuente_numeras)
                dimensiones.Height = dimensiones.Height
                alto_letras = dimensiones.Height
                e.Graphics.DrawString(t1, fuente_numeras, brocha, (ancho_linea / 2) - letras, y)
                x = PBDIA.DefaultPageSettings.Margins.Left
                y = y + alto_letras + vspacing
            End If

        Else
            '    coloca titulos de razon social y libro 
            If ltitulo1 <> "" Then
                ' Outside draft mode titulo1 advances y itself, since no page number shares its
                ' line.
                letras = ltitulo1.Length
                t1 = ltitulo1
                dimensiones = e.Graphics.MeasureString(t1, fuente_letras)
                dimensiones.Height = dimensiones.Height
                alto_letras = dimensiones.Height
                e.Graphics.DrawString(t1, fuente_letras, brocha, (ancho_linea / 2) - (letras * 2), y)
                x = PBDIA.DefaultPageSettings.Margins.Left
                y = y + alto_letras + (vspacing * 2)
            End If

            If ltitulo2 <> "" Then
                letras = ltitulo2.Length
                t1 = ltitulo2
                dimensiones = e.Graphics.MeasureString(t1, fuente_numeras)
                dimensiones.Height = dimensiones.Height
                alto_letras = dimensiones.Height
                e.Graphics.DrawString(t1, fuente_numeras, brocha, (ancho_linea / 2) - letras, y)
                x = PBDIA.DefaultPageSettings.Margins.Left
                y = y + alto_letras + vspacing
            End If
        End If
        ' imprime las columnas 
        x = PBDIA.DefaultPageSettings.Margins.Left
        If ltipo = "CER" Then
            i = 0
        Else
            i = 1
        End If
        If ltipo = "BA4" Then
            k = 1
        Else
            k = 2
        End If
        ' Each header cell is a box whose width ll is the column's truncated share of the
        ' printable width; the title is centered by moving x right by half the unused width, and x
        ' accumulates from the left margin.
        For cuenta = i To Columns.Count - 1
            t1 = Columns.Item(cuenta).Text
            ll = Convert.ToInt32(Decimal.Truncate(ancho(cuenta) * ancho_linea / ancho_total))
            dimensiones = e.Graphics.MeasureString(t1, fuente_negrita)
            dimensiones.Height = dimensiones.Height
            alto_letras = dimensiones.Height
            rec = New Rectangle(x, y, ll, alto_letras)
            rec_letras = New RectangleF(x, y, ll, alto_letras)
            e.Graphics.DrawRectangle(pen_cabecera, rec)
            ' dibuja el texto en el rectangulo
            rec_letras = New RectangleF(x + (ll - dimensiones.Width) / 2, y, ll, alto_letras)
            e.Graphics.DrawString(t1, fuente_negrita, brocha, rec_letras, sf)
            x = x + ll
        Next
        ' The header row height is the measured height of the last column title, and outside CER
        ' it also stays the step used for every body row below.
        y = y + alto_letras
        alto_cabecera = y - PBDIA.DefaultPageSettings.Margins.Top
        ' se debe considerar dejar una separaciòn para la siguiente parte del ciclo 
        y = y + 3
        ' ahora se itera por los items 
        Dim salta As Integer
        ' Rows resume from filaPBDIA, the first item not yet printed on an earlier page.
        For escanea = filaPBDIA To Items.Count - 1
            ' Rows marked Z or SF in their first subitem get a gray rule above them and half a
            ' line of extra space.
            If Items.Item(escanea).SubItems.Item(0).Text = "Z" Or Items.Item(escanea).SubItems.Item(0).Text = "SF" Then
                'sangria del quiebre
                e.Graphics.DrawLine(Pens.Gray, PBDIA.DefaultPageSettings.Margins.Left, y, PBDIA.DefaultPageSettings.Margins.Left + ancho_linea - 3, y)
                y = y + (alto_letras / 2)
            End If
            x = PBDIA.DefaultPageSettings.Margins.Left
            salta = 0
            ' columnas
            For columna = i To Items.Item(escanea).SubItems.Count - 1
                ' Column 0 never prints its text, columns 1 and 2 print as stored, and columns 4
                ' and 5 print as stored for DIA and MAY but as formatted numbers for other types;
                ' remaining columns are formatted when numeric.
                Select Case columna
                    Case 0
                        lin1 = ""
                    Case 1 To 2
                        lin1 = Items.Item(escanea).SubItems.Item(columna).Text
                    Case 4 To 5
                        If ltipo = "DIA" Or ltipo = "MAY" Then
                            lin1 = Items.Item(escanea).SubItems.Item(columna).Text
                        Else
                            If IsNumeric(Items.Item(escanea).SubItems.Item(columna).Text) Then
                                If Not ldecimales Then
                                    lin1 = Format(CType(Items.Item(escanea).SubItems.Item(columna).Text, Long), "#,##0")
                                Else
                                    lin1 = Format(CType(Items.Item(escanea).SubItems.Item(columna).Text, Decimal), nro_dec_f)
                                End If
                            End If
                        End If
                    Case Else
                        If IsNumeric(Items.Item(escanea).SubItems.Item(columna).Text) Then
                            ' S rows use #,##0, so zero prints as 0, while other rows without
                            ' decimals use #,###, which turns 0 into an empty cell; converting to
                            ' Long drops the fraction by rounding.
                            If Items.Item(escanea).SubItems.Item(0).Text = "S" Then
                                If Not ldecimales Then
                                    lin1 = Format(CType(Items.Item(escanea).SubItems.Item(columna).Text, Long), "#,##0")
                                Else
                                    lin1 = Format(CType(Items.Item(escanea).SubItems.Item(columna).Text, Decimal), nro_dec_f)
                                End If
                            Else
                                If Not ldecimales Then
                                    lin1 = Format(CType(Items.Item(escanea).SubItems.Item(columna).Text, Long), "#,###")
                                Else
                                    If CType(Items.Item(escanea).SubItems.Item(columna).Text, Decimal) = 0 Or (ltipo = "DIA" And columna = 4) Then
                                        lin1 = Format(CType(Items.Item(escanea).SubItems.Item(columna).Text, Decimal), nro_dec_f)
                                    Else
                                        lin1 = Format(CType(Items.Item(escanea).SubItems.Item(columna).Text, Decimal), nro_dec_f)
                                    End If
                                End If
                            End If

                        Else
                            lin1 = Items.Item(escanea).SubItems.Item(columna).Text
                        End If
                End Select

                Dim largo As Integer
                Try
                    ' calcula el largo
                    largo = Convert.ToInt32(Decimal.Truncate(ancho(columna) * ancho_linea / ancho_total))
                Catch ex As Exception
                    MessageBox.Show(ex.Message)
                End Try
                fuente_texto = Items.Item(escanea).Font()
                dimensiones = New SizeF(largo, 100)
                ' The cell text is measured wrapped inside an area largo wide and 100 high, plus
                ' half a vspacing; for CER this height becomes alto_letras, so the last cell
                ' measured sets how far the row advances.
                altura = e.Graphics.MeasureString(lin1, fuente_texto, dimensiones, sf)
                altura.Height = altura.Height + vspacing / 2
                If ltipo = "CER" Then
                    alto_letras = altura.Height
                End If
                ' guarda la altura en salta
                If altura.Height > salta Then salta = altura.Height
                ' en salta esta la altura maxima del renglon
                Select Case Columns.Item(columna).TextAlign
                    Case HorizontalAlignment.Center : sf.Alignment = StringAlignment.Center
                    Case HorizontalAlignment.Left : sf.Alignment = StringAlignment.Near
                    Case HorizontalAlignment.Right : sf.Alignment = StringAlignment.Far
                End Select
                ' Marker rows Z, S, SF and SI print bold and all others regular; each cell is
                ' drawn in a rectangle alto_letras high at the running x.
                If Items.Item(escanea).SubItems.Item(0).Text = "Z" Or Items.Item(escanea).SubItems.Item(0).Text = "S" Or Items.Item(escanea).SubItems.Item(0).Text = "SF" Or Items.Item(escanea).SubItems.Item(0).Text = "SI" Then
                    rec_letras = New RectangleF(x, y, largo, alto_letras)
                    e.Graphics.DrawString(lin1, fuente_negrita, brocha, rec_letras, sf)
                    ' el valor X se incrementa con el largo de la columna
                    x = x + largo
                Else
                    rec_letras = New RectangleF(x, y, largo, alto_letras)
                    e.Graphics.DrawString(lin1, fuente_regular, brocha, rec_letras, sf)
                    ' el valor X se incrementa con el largo de la columna
                    x = x + largo
                End If
            Next
            ' The row advance is alto_letras: the header height for most types, the last measured
            ' cell for CER. SF rows also get a gray rule under them.
            y = y + alto_letras
            ' superlinea 
            If Items.Item(escanea).SubItems.Item(0).Text = "SF" Then
                'sangria del quiebre
                e.Graphics.DrawLine(Pens.Gray, PBDIA.DefaultPageSettings.Margins.Left, y, PBDIA.DefaultPageSettings.Margins.Left + ancho_linea - 5, y)
                y = y + (alto_letras / 2)
            End If
            ' A page ends once y passes 95% of the bottom-margin line. The check runs after the
            ' row is drawn, so that row stays on this page. filaPBDIA then points at the next row.
            ' Example: landscape letter size with a 50 bottom margin gives 0.95 * (850 - 50) =
            ' 760.
            If y > 0.95 * (PageHeight - PBDIA.DefaultPageSettings.Margins.Bottom) Or topeon Then
                ' bloque que se sale a nueva hoja 
                x = PBDIA.DefaultPageSettings.Margins.Left
                e.HasMorePages = True
                filaPBDIA = escanea + 1
                ' The fonts, brush, pen and StringFormat created for this page go to
                ' LiberarRecursos on both exits of the handler.
                LiberarRecursos(fuente_numeras, fuente_pie, fuente_letras, fuente_cabecera, brocha, pen_cabecera, sf, fuente_negrita, fuente_regular)
                Exit Sub
            End If
        Next
        ' rutina de termino de print
        x = PBDIA.DefaultPageSettings.Margins.Left
        ' filaPBDIA and paginaPBDIA go back to zero here. The preview and the printer each run
        ' PrintPage from the start, and each run must begin at row 0 and page 1.
        e.HasMorePages = False
        filaPBDIA = 0
        paginaPBDIA = 0
        x = PBDIA.DefaultPageSettings.Margins.Left
        y = PBDIA.DefaultPageSettings.Margins.Top
        LiberarRecursos(fuente_numeras, fuente_pie, fuente_letras, fuente_cabecera, brocha, pen_cabecera, sf, fuente_negrita, fuente_regular)
    End Sub
    ''' <summary>
    ''' Same steps as Print_Diario_Monedas, filling the same shared fields, but the new document is
    ''' kept in PBMAY, and that document is what the setup dialog edits and the printer dialog and
    ''' preview receive.
    ''' </summary>
    Public Sub Print_Libro_Mayor(ByVal tipo As String, ByVal icono As Icon, ByVal borrador As Boolean, ByVal Empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)
        ldecimales = OBJSCOREREPORT.Imprime_decimales
        Dim resultado_dialogo As DialogResult = DialogResult.OK
        lborrador = borrador
        lempresa = Empresa
        ltipo = tipo
        ltitulo1 = titulo1
        ltitulo2 = titulo2
        ltitulo3 = titulo3
        lnro_dec = nro_dec
        PBMAY = New PrintDocument
        pSetup.PageSettings = PBMAY.DefaultPageSettings
        If ltipo = "CER" Then
            pSetup.PageSettings.Landscape = False
        Else
            pSetup.PageSettings.Landscape = True
        End If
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

        ppview.Icon = icono

        resultado_dialogo = pFontSetup.ShowDialog
        If resultado_dialogo = DialogResult.OK Then
            Font = pFontSetup.Font
            resultado_dialogo = pSetup.ShowDialog
            If Not pSetup.PageSettings.Landscape And ltipo = "KAR" Then
                resultado_dialogo = MessageBox.Show("Informe debe ser Generado Horizontal" _
                 & vbCrLf & "Por la Cantidad de Columnas. Continua ? ", "Informe de Kardex", _
                 MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            End If

            If resultado_dialogo = DialogResult.OK Or resultado_dialogo = DialogResult.Yes Then
                lpt.AllowSelection = False
                lpt.AllowSomePages = False
                lpt.AllowPrintToFile = False
                ' Since PBMAY goes to the printer dialog and preview, its pages come from the
                ' handler of PBMAY.PrintPage, not from PBDIA_PrintPage.
                lpt.Document = PBMAY
                resultado_dialogo = lpt.ShowDialog
                If resultado_dialogo = DialogResult.OK Or resultado_dialogo = DialogResult.Yes Then
                    ppview.Document = PBMAY
                    ppview.WindowState = FormWindowState.Maximized
                    ppview.ShowDialog()
                End If
            End If

        End If
    End Sub
End Class
