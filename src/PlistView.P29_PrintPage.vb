' Prints the list's rows as a paged report and sets up the dialogs that lead to its preview. The
' PrintPage handler runs once per page and keeps its progress in Static locals: the next row
' index, the page number, the current row class and the summary-header flag. Each call resumes
' where the previous page stopped, and the last page resets that state for the next run. Print_AUX
' stores the titles, decimal count and type code in fields that the handler reads. It then creates
' a new document and shows the page-setup, print and preview dialogs in that order, stopping if
' either of the first two is not confirmed.
Imports System.Drawing.Printing

Partial Public Class PlistView
    Inherits ListView

    'valores de impresion



    Private Sub P29_PrintPage(ByVal sender As Object, _
                            ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles P29.PrintPage


        ' Screen widths of the list's columns; with tot they give each column's share of the
        ' printable width.
        Dim i() As Integer    'ancho de la columnas
        Dim tot As Integer
        Dim s As Integer

        ' Turns True when a row's class differs from the page's class, which closes the page right
        ' after that row.
        Dim seguir_pag As Boolean

        Static impreso As Boolean = False
        ' Set when the class change happens on the last row, so the page-break block ends the job
        ' instead of asking for another page.
        Static pg_siguiente As Boolean = False
        ' When True, the header row is drawn as a summary header and cells are drawn in bold; it
        ' is switched on for the page that follows a change to class "Z" and cleared at the end of
        ' the job.
        Static primero As Boolean = False
        ' Class of the rows on the current page, read from subitem 0. Static initializers run on
        ' the first call only and read Items(0), so the list needs at least one row; the end of
        ' the job reassigns both from Items(0) for the next run.
        Static clase_ant As String = Items(0).SubItems(0).Text
        Static clase As String = Items(0).SubItems(0).Text

        Dim li_pos As Integer 'pocicion de la linea
        Dim col_width As Integer
        Dim line As Integer
        Dim txt As String
        Dim F, F2, F3, F4, F5, F6, F7 As Font
        Dim ab As SolidBrush
        Dim myBrush As Brush
        Dim N As Pen
        Dim stringFormat As StringFormat
        Dim sizeF As SizeF
        Dim largo As Integer
        ' Index of the first row the next call prints; set before each page break and reset to 0
        ' after the last page.
        Static pos_y As Integer
        Dim sizeF2 As SizeF
        Dim alto As Integer

        Dim leftmargin As Integer
        Dim topmargin As Integer
        Dim lalto_max As Integer
        Dim page As String

        'resumen 1era pag

        ReDim i(Me.Columns.Count - 1)
        seguir_pag = False
        tot = 0
        ' Example: widths 100, 200 and 100 give tot = 400, so the second column later receives
        ' half of the printable width.
        For s = 0 To Me.Columns.Count - 1
            i(s) = Me.Columns(s).Width
            tot += i(s)
        Next

        'dimensiones

        'posicion  posx
        leftmargin = Me.P29.DefaultPageSettings.Margins.Left
        topmargin = Me.P29.DefaultPageSettings.Margins.Top

        Dim IWidth As Int32 = Me.P29.DefaultPageSettings.PaperSize.Width
        Dim IHeight As Int32 = Me.P29.DefaultPageSettings.PaperSize.Height


        ' Paper sizes are reported portrait, so the sides are swapped in landscape to make wid and
        ' hei match the printed page.
        If Me.P29.DefaultPageSettings.Landscape Then
            Dim temp As Int32 = IWidth
            IWidth = IHeight
            IHeight = temp
        End If

        ' Printable area in the hundredths of an inch used by margins and paper sizes; e.g. 1100 −
        ' (50 + 50) = 1000.
        Dim wid As Integer = IWidth - (Me.P29.DefaultPageSettings.Margins.Left + Me.P29.DefaultPageSettings.Margins.Right)
        Dim hei As Integer = IHeight - (Me.P29.DefaultPageSettings.Margins.Top + Me.P29.DefaultPageSettings.Margins.Bottom)


        F = Font
        F2 = New Font(Me.Font.FontFamily, 8, FontStyle.Regular, GraphicsUnit.Point)
        F3 = New Font(Me.Font.FontFamily, 14, FontStyle.Bold, GraphicsUnit.Point)
        F4 = New Font(Me.Font.FontFamily, 12, FontStyle.Bold, GraphicsUnit.Point)
        F5 = New Font(Me.Font.FontFamily, 8, FontStyle.Bold, GraphicsUnit.Point)
        F7 = New Font(Me.Font, FontStyle.Bold)

        ab = New SolidBrush(Color.Black)
        myBrush = Brushes.Black
        N = New Pen(Color.Black, 2)
        stringFormat = New StringFormat(StringFormatFlags.FitBlackBox)
        Dim wformato As String 'formato de los numeros a imprimir
        ' Builds a number pattern with lnro_dec digits after the point; e.g. 2 gives "#,##0.00",
        ' so 1234.5 prints as 1,234.50. A value outside 0 to 6 leaves wformato as Nothing.
        Select Case lnro_dec
            Case 0
                wformato = "#,##0"
            Case 1
                wformato = "#,##0.0"
            Case 2
                wformato = "#,##0.00"
            Case 3
                wformato = "#,##0.000"
            Case 4
                wformato = "#,##0.0000"
            Case 5
                wformato = "#,##0.00000"
            Case 6
                wformato = "#,##0.000000"
        End Select

        ' Counts pages within a job; each call adds one and the last page sets it back to 0, so a
        ' new run starts again at 1.
        Static pagina As Integer
        '---------1era pagina----------------
        pagina += 1
        '''''''''''''''''''''''''''''''''''''

        leftmargin = Me.P29.DefaultPageSettings.Margins.Left
        topmargin = Me.P29.DefaultPageSettings.Margins.Top

        '---------------titulo de la hoja y cabecera-------------

        If ( _
          lborrador) Then
            ' The company name goes at the top-left; only a name longer than 35 characters pushes
            ' the next line down, otherwise the title shares its line.
            If lempresa <> "" Then
                txt = lempresa.Trim
                sizeF = e.Graphics.MeasureString(txt, F4)
                sizeF.Height = sizeF.Height
                alto = sizeF.Height
                e.Graphics.DrawString(txt, F4, ab, leftmargin, topmargin)
                leftmargin = Me.P29.DefaultPageSettings.Margins.Left
                If lempresa.Trim.Length > 35 Then  'nombre muy largo
                    topmargin = topmargin + alto + vspacing
                End If
            End If


            If ltitulo1 <> "" Then
                largo = ltitulo1.Length
                txt = ltitulo1
                sizeF = e.Graphics.MeasureString(txt, F3)
                sizeF.Height = sizeF.Height
                alto = sizeF.Height
                ' The x position is measured from 0, not from the margin; e.g. wid 1000 and a
                ' 30-character title give 500 − 60 = 440.
                e.Graphics.DrawString(txt, F3, ab, ((wid / 2) - (largo * 2)), topmargin)
            End If

            page = "Pág : " & pagina
            largo = page.Length
            txt = page
            sizeF = e.Graphics.MeasureString(txt, F)
            sizeF.Height = sizeF.Height
            alto = sizeF.Height
            ' The page number is right-ish aligned by its character count; "Pág : 3" has 7
            ' characters, so x = wid − 14.
            e.Graphics.DrawString(txt, F, ab, wid - (largo * 2), topmargin)


            leftmargin = Me.P29.DefaultPageSettings.Margins.Left
            ' Moves below the title line using the page-number height plus twice vspacing.
            topmargin = topmargin + alto + (vspacing * 2)

            If ltitulo2 <> "" Then
                largo = ltitulo2.Length
                txt = ltitulo2
                sizeF = e.Graphics.MeasureString(txt, F2)
                sizeF.Height = sizeF.Height
                alto = sizeF.Height
                e.Graphics.DrawString(txt, F2, ab, ((wid / 2) - largo), topmargin)
                leftmargin = Me.P29.DefaultPageSettings.Margins.Left
                topmargin = topmargin + alto + vspacing
            End If

            If ltitulo3 <> "" Then
                largo = ltitulo3.Length
                txt = ltitulo3
                sizeF = e.Graphics.MeasureString(txt, F2)
                sizeF.Height = sizeF.Height
                alto = sizeF.Height
                e.Graphics.DrawString(txt, F2, ab, ((wid / 2) - largo), topmargin)
                leftmargin = Me.P29.DefaultPageSettings.Margins.Left
                topmargin = topmargin + alto + vspacing
            End If
        Else
            ' Without lborrador, no company or page number is drawn and ltitulo3 is ignored.
            If ltitulo1 <> "" Then
                largo = ltitulo1.Length
                txt = ltitulo1
                sizeF = e.Graphics.MeasureString(txt, F3)
                sizeF.Height = sizeF.Height
                alto = sizeF.Height
                e.Graphics.DrawString(txt, F3, ab, ((wid / 2) - (largo * 2)), topmargin)
                leftmargin = Me.P29.DefaultPageSettings.Margins.Left
                topmargin = topmargin + alto + (vspacing * 2)
            End If

            If ltitulo2 <> "" Then
                largo = ltitulo2.Length
                txt = ltitulo2
                sizeF = e.Graphics.MeasureString(txt, F2)
                sizeF.Height = sizeF.Height
                alto = sizeF.Height
                e.Graphics.DrawString(txt, F2, ab, ((wid / 2) - largo), topmargin)
                leftmargin = Me.P29.DefaultPageSettings.Margins.Left
                topmargin = topmargin + alto + vspacing
            End If
        End If

        '---- fin titulo y cabecera-------------------------
        leftmargin = Me.P29.DefaultPageSettings.Margins.Left


        'rectangulo que contiene las cabeceras

        If primero Then  'marcar resumen
            ' Summary header: the first seven cells are blank except column 2 ("CLASIF.") and
            ' column 6 (the summary caption); later columns keep their own captions.
            For s = 0 To Me.Columns.Count - 1
                If s < 7 Then
                    txt = " "
                    ''''''''''''''''''''''''''''''''''''''''''
                    'OJO ojo ojo parche 
                    If s = 6 Then
                        txt = " R  E  S  U  M  E  N "
                    End If
                    If s = 2 Then
                        txt = "CLASIF."
                    End If
                Else
                    txt = Me.Columns(s).Text
                End If
                ' Scales the screen width to paper and truncates; e.g. 200 × 1000 / 400 = 500.
                ' Truncation can leave the row a few units short of wid.
                col_width = Convert.ToInt32(Decimal.Truncate(New Decimal(CDbl(i(s) * wid) / tot)))
                sizeF = e.Graphics.MeasureString(txt, F7)
                sizeF.Height = sizeF.Height
                alto = sizeF.Height
                Dim rec As New Rectangle(leftmargin, topmargin, col_width, alto)
                Dim rec2 As New RectangleF(leftmargin, topmargin, col_width, alto)
                e.Graphics.DrawRectangle(N, rec)
                ' Centres the caption by shifting it half of the leftover width; a caption wider
                ' than the column gets a negative shift.
                rec2 = New RectangleF(leftmargin + ((col_width - sizeF.Width) / 2), topmargin, col_width, alto)
                e.Graphics.DrawString(txt, F7, ab, rec2, stringFormat)
                ' Sets the control's own font back to regular whenever it has any other style.
                If Me.Font.Style <> FontStyle.Regular Then Me.Font = New Font(Me.Font, FontStyle.Regular)
                leftmargin = leftmargin + col_width
            Next

        Else

            For s = 0 To Me.Columns.Count - 1
                txt = Me.Columns(s).Text
                col_width = Convert.ToInt32(Decimal.Truncate(New Decimal(CDbl(i(s) * wid) / tot)))
                sizeF = e.Graphics.MeasureString(txt, F7)
                sizeF.Height = sizeF.Height
                alto = sizeF.Height
                Dim rec As New Rectangle(leftmargin, topmargin, col_width, alto)
                Dim rec2 As New RectangleF(leftmargin, topmargin, col_width, alto)
                e.Graphics.DrawRectangle(N, rec)
                rec2 = New RectangleF(leftmargin + ((col_width - sizeF.Width) / 2), topmargin, col_width, alto)
                e.Graphics.DrawString(txt, F7, ab, rec2, stringFormat)
                leftmargin = leftmargin + col_width
            Next
        End If

        '---------------fin rectangulo que contiene las cabeceras-----------------
        topmargin = topmargin + alto  'donde termina arriba
        ' Distance from the top margin to the bottom of the header row; the vertical grid lines
        ' start there.
        li_pos = topmargin - Me.P29.DefaultPageSettings.Margins.Top

        'inicia el ciclo de impresion
        topmargin = topmargin + 3
        lalto_max = 0
        ' Resumes at pos_y. Every row is drawn until the page fills or a row of a different class
        ' appears.
        For line = pos_y To Me.Items.Count - 1


            leftmargin = Me.P29.DefaultPageSettings.Margins.Left
            lalto_max = 0
            'imprime una linea de la grilla, contiene n celdas 

            For col = 0 To Me.Items(line).SubItems.Count - 1

                clase = Items(line).SubItems(0).Text
                ' Subitem 0 is the row's class; a row is drawn only while it matches the page's
                ' class, otherwise the page is closed.
                If (clase = clase_ant) Then

                    If Items(line).SubItems(0).Text = "Z" Then
                        txt = " "
                    End If

                    If col = 1 Then   'clasific
                        ' Column 1 holds a code that is printed as a letter; "1" prints "F" only
                        ' when ltipo is "F29", and any code not listed prints as it is.
                        Select Case Items(line).SubItems(1).Text
                            Case "0"
                                txt = "F"
                            Case "1"
                                If ltipo = "F29" Then
                                    txt = "F"
                                Else
                                    txt = "B"
                                End If
                            Case "2"
                                txt = "C"
                            Case "3"
                                txt = "D"
                            Case "4", "5", "6"
                                txt = "F"
                            Case "51"
                                txt = "F"
                            Case "52"
                                txt = "B"
                            Case "Z"
                                txt = " "
                            Case "99"  'cuenta pasiva
                                txt = " "
                            Case Else
                                txt = Me.Items(line).SubItems(1).Text
                        End Select
                    Else

                        'then  el vslor del item es un numero.

                        If col > 6 Then
                            'pregunta si se deben imprimir decimales
                            If ldecimales = False Then
                                ' Columns after 6 hold numbers; without decimals they use "#,###",
                                ' otherwise the wformato pattern chosen from lnro_dec.
                                txt = Format(CDec(Items(line).SubItems(col).Text), "#,###")
                            Else
                                If CDec(Items(line).SubItems(col).Text) = 0 Then
                                    txt = Format(CDec(Items(line).SubItems(col).Text), wformato)
                                Else
                                    txt = Format(CDec(Items(line).SubItems(col).Text), wformato)
                                End If
                            End If
                        Else
                            txt = (Items(line).SubItems(col).Text)
                            If txt = "Z" Then
                                txt = " "
                            End If
                        End If
                    End If
                    'impresion
                    'ojo por ahora se usarra solo la fuente del primer elemento
                    col_width = Convert.ToInt32(Decimal.Truncate(New Decimal(CDbl(i(col) * wid) / tot)))

                    ' Row text uses the ListViewItem's font, unless primero is set, in which case
                    ' F7 (bold) is used when drawing.
                    F6 = Items(line).Font

                    sizeF2 = New SizeF(col_width, 100)
                    ' Measures the wrapped height within the column width, capped at 100, plus
                    ' half of vspacing; lalto_max keeps the tallest cell so the next row clears
                    ' it.
                    sizeF = e.Graphics.MeasureString(txt, F6, sizeF2, stringFormat)
                    sizeF.Height = CSng(sizeF.Height + (vspacing / 2))
                    If sizeF.Height > lalto_max Then
                        lalto_max = CInt(sizeF.Height)
                    End If

                    ' stringFormat is shared, so each cell's alignment is set right before it is
                    ' drawn.
                    Select Case Columns(col).TextAlign
                        Case HorizontalAlignment.Center
                            stringFormat.Alignment = StringAlignment.Center
                        Case HorizontalAlignment.Left
                            stringFormat.Alignment = StringAlignment.Near
                        Case HorizontalAlignment.Right
                            stringFormat.Alignment = StringAlignment.Far
                    End Select
                    Dim rec As New RectangleF(leftmargin, topmargin, col_width, sizeF.Height)

                    If primero = False Then
                        e.Graphics.DrawString(txt, F6, myBrush, rec, stringFormat)
                    Else
                        e.Graphics.DrawString(txt, F7, myBrush, rec, stringFormat)
                    End If
                    leftmargin = leftmargin + col_width
                Else
                    ' Records the next row as the resume point and takes its class; this value
                    ' becomes clase_ant below, so the next page accepts that class. On the last
                    ' row, pg_siguiente ends the job instead.
                    If line < Items.Count - 1 Then
                        pos_y = line + 1
                        clase = Items(pos_y).SubItems(0).Text
                    Else
                        pg_siguiente = True
                    End If
                    Exit For
                End If
            Next

            If clase_ant = clase Then
                ' Advances by the tallest cell of the row plus a tenth of vspacing.
                topmargin = CInt(topmargin + lalto_max + (vspacing / 10))
            Else
                clase_ant = clase
                seguir_pag = True
            End If

            ' Breaks when y passes 95% of the bottom limit; e.g. height 850 and bottom margin 50
            ' give 760. A class change also forces the break.
            If topmargin > (IHeight - Me.P29.DefaultPageSettings.Margins.Bottom) * 0.95 Or seguir_pag Then


                'imprime entre la última cabecera y la última fila--------
                If seguir_pag Then
                    ' The row that triggered the class change is printed in bold under the last
                    ' row, before the page is closed.
                    For col = 0 To Me.Items(line).SubItems.Count - 1
                        clase = Items(line).SubItems(0).Text
                        If col > 6 Then
                            'pregunta si se deben imprimir decimales
                            If ldecimales = False Then
                                txt = Format(CDec(Items(line).SubItems(col).Text), "#,###")
                            Else
                                ' Here zero uses "#,###.##", which has no required digit, and
                                ' other values use a fixed two decimals instead of wformato.
                                If CDec(Items(line).SubItems(col).Text) = 0 Then
                                    txt = Format(CDec(Items(line).SubItems(col).Text), "#,###.##")
                                Else
                                    txt = Format(CDec(Items(line).SubItems(col).Text), "#,##0.00")
                                End If
                            End If
                        Else
                            txt = Items(line).SubItems(col).Text
                        End If
                        col_width = Convert.ToInt32(Decimal.Truncate(New Decimal(CDbl(i(col) * wid) / tot)))

                        sizeF2 = New SizeF(col_width, 100)
                        sizeF = e.Graphics.MeasureString(txt, F7, sizeF2, stringFormat)
                        sizeF.Height = CSng(sizeF.Height + (vspacing / 2))
                        If sizeF.Height > lalto_max Then
                            lalto_max = CInt(sizeF.Height)
                        End If

                        Select Case Columns(col).TextAlign
                            Case HorizontalAlignment.Center
                                stringFormat.Alignment = StringAlignment.Center
                            Case HorizontalAlignment.Left
                                stringFormat.Alignment = StringAlignment.Near
                            Case HorizontalAlignment.Right
                                stringFormat.Alignment = StringAlignment.Far
                        End Select
                        ' Row height comes from alto, the header cell height, and the row sits 6
                        ' units below the current y.
                        Dim rec As New RectangleF(leftmargin, topmargin + 6, col_width, alto)
                        e.Graphics.DrawString(txt, F7, myBrush, rec, stringFormat)

                        leftmargin = leftmargin + col_width

                        If Me.Font.Style <> FontStyle.Regular Then Me.Font = New Font(Me.Font, FontStyle.Regular)
                    Next
                End If
                '--------------------------

                leftmargin = Me.P29.DefaultPageSettings.Margins.Left
                For s = 0 To Me.Columns.Count - 1

                    ' Draws a gray line at each column's left edge from under the header to the
                    ' current y; the extra line after the loop closes the right edge.
                    e.Graphics.DrawLine(System.Drawing.Pens.Gray, leftmargin, Me.P29.DefaultPageSettings.Margins.Top + li_pos, leftmargin, topmargin)
                    col_width = Convert.ToInt32(Decimal.Truncate(New Decimal(CDbl(i(s) * wid) / tot)))

                    leftmargin = leftmargin + col_width
                Next
                e.Graphics.DrawLine(System.Drawing.Pens.Gray, leftmargin, Me.P29.DefaultPageSettings.Margins.Top + li_pos, leftmargin, topmargin)

                ' Bottom border of the grid, stopping 5 units short of the printable width.
                e.Graphics.DrawLine(System.Drawing.Pens.Gray, Me.P29.DefaultPageSettings.Margins.Left, topmargin, Me.P29.DefaultPageSettings.Margins.Left + wid - 5, topmargin)
                ' Requests another page and resumes after this row; the fonts, brush, pen and
                ' format are passed to LiberarRecursos before returning.
                If pg_siguiente = False And line < Items.Count - 1 Then
                    e.HasMorePages = True
                    pos_y = (line + 1)
                    ' Turns on the summary header and bold text when the next page's class is "Z".
                    If clase_ant = "Z" Then
                        primero = True
                    End If
                    LiberarRecursos(F2, F3, F4, F5, F7, ab, N, stringFormat)
                    Exit Sub
                Else
                    Exit For
                End If
            End If
        Next

        'termino la hoja

        leftmargin = Me.P29.DefaultPageSettings.Margins.Left
        ' Same grid closing as on a page break, for the last page.
        For s = 0 To Me.Columns.Count - 1

            e.Graphics.DrawLine(System.Drawing.Pens.Gray, leftmargin, Me.P29.DefaultPageSettings.Margins.Top + li_pos, leftmargin, topmargin)
            col_width = Convert.ToInt32(Decimal.Truncate(New Decimal(CDbl(i(s) * wid) / tot)))
            leftmargin = leftmargin + col_width
        Next
        e.Graphics.DrawLine(System.Drawing.Pens.Gray, leftmargin, Me.P29.DefaultPageSettings.Margins.Top + li_pos, leftmargin, topmargin)

        e.Graphics.DrawLine(System.Drawing.Pens.Gray, Me.P29.DefaultPageSettings.Margins.Left, topmargin, Me.P29.DefaultPageSettings.Margins.Left + wid - 5, topmargin)

        ' Ends the job and resets every Static so the next run starts from row 0, page 1 and the
        ' first row's class.
        e.HasMorePages = False
        pos_y = 0
        pagina = 0
        pg_siguiente = False
        primero = False
        clase_ant = Items(0).SubItems(0).Text
        clase = Items(0).SubItems(0).Text

        leftmargin = Me.P29.DefaultPageSettings.Margins.Left
        topmargin = Me.P29.DefaultPageSettings.Margins.Top
        impreso = True
        LiberarRecursos(F2, F3, F4, F5, F7, ab, N, stringFormat)
        'reinicio
    End Sub


    ''' <summary>
    ''' Stores the report settings the PrintPage handler reads, then shows page setup, print options
    ''' and the preview in turn.
    ''' </summary>
    Public Sub Print_AUX(ByVal tipo As String, ByVal icono As Icon, ByVal borrador As Boolean, ByVal Empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)
        'borrador, empresa, titulo1, titulo2, titulo3
        'asignacion
        ldecimales = OBJSCOREREPORT.Imprime_decimales()
        ' Always uses the header branch with company and page number.
        lborrador = True
        lempresa = Empresa
        ltipo = tipo

        ltitulo1 = titulo1
        ltitulo2 = titulo2
        ltitulo3 = titulo3
        lnro_dec = nro_dec


        'impresion
        PAUX = New PrintDocument

        Dim rta As DialogResult
        ' The dialog edits the new document's default settings directly; landscape is preset.
        pSetup.PageSettings = PAUX.DefaultPageSettings
        pSetup.PageSettings.Landscape = True

        ' Margins come from constants chosen by whether the current region uses the metric system.
        If System.Globalization.RegionInfo.CurrentRegion.IsMetric() Then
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

        ' Cancelling page setup skips printing and preview, but the preview icon is still
        ' assigned.
        rta = pSetup.ShowDialog


        ppview.Icon = icono

        If rta = Windows.Forms.DialogResult.OK Then

            ' Only whole-document printing to a device is offered.
            lpt.AllowPrintToFile = False
            lpt.AllowSelection = False
            lpt.AllowSomePages = False


            lpt.Document = PAUX

            rta = lpt.ShowDialog

            If rta = Windows.Forms.DialogResult.OK Then

                ' The preview runs maximized and draws the pages through the document's page
                ' events.
                ppview.Document = PAUX

                ppview.WindowState = FormWindowState.Maximized
                ppview.ShowDialog()
            End If
        End If

    End Sub
End Class
