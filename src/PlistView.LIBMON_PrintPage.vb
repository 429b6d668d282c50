' Prints the list view's rows as a paginated report, one PrintPage event per page: a header block,
' boxed column headers, rows grouped by the text of their first subitem, and gray grid lines.
' Static locals carry the next row index, page number, current group key and summary mode from one
' call to the next, so each page resumes where the previous one stopped. A page ends when the rows
' pass 95% of the printable height or when the first-subitem key changes; in the second case the
' differing row is drawn in bold before the break. After the final row the statics are reset for
' the next job, and every call disposes the fonts, brush, pen and format it created.
Imports System.Drawing.Printing
Partial Public Class PlistView
    Inherits ListView


    ''' <summary>
    ''' Runs once per page; setting e.HasMorePages to True before returning makes the print document
    ''' raise the event again, and the statics tell that next call which row, page and group to
    ''' continue from.
    ''' </summary>
    Private Sub LIBMON_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles LIBMON.PrintPage

        Static fin_impresion As Boolean = False
        ' Index of the first row to print on the next page; set to row + 1 at each page break and
        ' back to 0 when the job ends.
        Static lastindex As Integer
        ' Incremented at the start of every call, so the first page is 1; reset to 0 only after
        ' the last page.
        Static pagenumber As Integer
        ' Set when the key change happens on the final row, which stops another page from being
        ' requested.
        Static lastpage As Boolean = False
        ' Switched on at a page break that leaves "Z" as the group key; it then stays on for every
        ' later page until the job ends.
        Static resumen As Boolean = False
        ' clave1 holds the key of the group being printed and clave2 the key of the row being
        ' examined. Static initializers run only on the first call, so Items must hold at least
        ' one row when printing starts, and the end-of-job code restores both keys by hand.
        Static clave1 As String = Items(0).SubItems(0).Text
        Static clave2 As String = Items(0).SubItems(0).Text


        Dim headerheight As Integer

        ' Snapshot of the on-screen column widths; every printed width is scaled from these
        ' against total_width.
        Dim column_widths() As Integer = New Integer(0 To Me.Columns.Count - 1) {}
        Dim CambioFolio As Boolean = False

        Dim total_width As Integer
        Dim col As Integer
        Dim col_width As Integer
        Dim row As Integer
        Dim item As Integer

        Dim col_text As String
        Dim col_font As System.Drawing.Font

        Dim descripcion As String

        Dim print_area_top As Integer
        Dim print_area_left As Integer
        Dim print_area_wid As Integer
        Dim print_area_hgt As Integer

        Dim formato As String

        Dim printpagewidth As Integer, printpageheight As Integer

        Dim fuente_normal As Font
        Dim fontitle As Font
        Dim font3 As Font
        Dim font1 As Font
        Dim font2 As Font
        Dim font4 As Font
        Dim font5 As Font
        Dim dbrush As SolidBrush
        Dim brush As Brush
        Dim pen As Pen
        Dim sngfact As Integer

        Dim strFormat As StringFormat

        For col = 0 To Me.Columns.Count - 1
            column_widths(col) = Me.Columns(col).Width
            total_width = total_width + column_widths(col)
        Next col

        ' Set the left and top margins.
        print_area_left = LIBMON.DefaultPageSettings.Margins.Left
        print_area_top = LIBMON.DefaultPageSettings.Margins.Top

        ' Chooses how many decimal places, 0 to 6, numeric cells get when ldecimales is set; for
        ' example 2 gives "#,##0.00", which prints 1234.5 as 1,234.50 with the current culture's
        ' separators.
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

        ' PaperSize is always given in portrait dimensions, hence the swap below for landscape.
        printpagewidth = LIBMON.DefaultPageSettings.PaperSize.Width
        printpageheight = LIBMON.DefaultPageSettings.PaperSize.Height
        ' Swap Height and Width if in Landscape orientation.
        If LIBMON.DefaultPageSettings.Landscape Then
            Dim intTemp As Integer = printpagewidth
            printpagewidth = printpageheight
            printpageheight = intTemp
        End If

        ' Get the area left in the Landscape orientation.
        print_area_wid = printpagewidth - (LIBMON.DefaultPageSettings.Margins.Left + LIBMON.DefaultPageSettings.Margins.Right)
        ' With Letter paper in landscape (1100 wide by 850 high after the swap) and margins of 100
        ' on each side, the printable area is 900 by 650.
        print_area_hgt = printpageheight - (LIBMON.DefaultPageSettings.Margins.Top + LIBMON.DefaultPageSettings.Margins.Bottom)

        ' The control's own font is not created here, so it is left out of the disposal list;
        ' every font created below is disposed.
        fuente_normal = Me.Font
        fontitle = New Font(Me.Font.FontFamily, 8, System.Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point)
        font1 = New Font(Me.Font.FontFamily, 6, System.Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point)
        font2 = New Font(Me.Font.FontFamily, 6, System.Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point)
        font3 = New Font(Me.Font.FontFamily, 10, System.Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point)
        font4 = New Font(Me.Font.FontFamily, 14, System.Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point)
        font5 = New Font(Me.Font.FontFamily, 12, System.Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point)
        dbrush = New SolidBrush(Color.Black)

        ' Brushes.Black is a shared system brush, so it is not disposed with the rest.
        brush = Brushes.Black
        pen = New Pen(Color.Black, 2)
        strFormat = New StringFormat(StringFormatFlags.FitBlackBox)
        Dim fuente_negrita As Font = New Font(Me.Font, FontStyle.Bold)

        pagenumber += 1
        print_area_left = LIBMON.DefaultPageSettings.Margins.Left
        print_area_top = LIBMON.DefaultPageSettings.Margins.Top
        ' DrawString the column headers.

        If lborrador Then
            ' With lborrador set, the header carries lempresa, ltitulo1, a page number, ltitulo2
            ' and ltitulo3.
            If lempresa <> "" Then

                col_text = lempresa.Trim
                Dim FONTSIZE As SizeF = e.Graphics.MeasureString(col_text, font4)
                FONTSIZE.Height *= 1.0F

                ' The line height is taken from the font4 measurement, although the name is drawn
                ' in font5.
                headerheight = FONTSIZE.Height
                e.Graphics.DrawString(col_text, font5, dbrush, print_area_left, print_area_top)

                print_area_left = LIBMON.DefaultPageSettings.Margins.Left
                ' A name of 35 characters or fewer does not advance the line, so ltitulo1 is drawn
                ' on the same line as it.
                If lempresa.Trim.Length > 35 Then
                    print_area_top = print_area_top + headerheight + vspacing
                End If
            End If
            ' In this branch the main title does not move print_area_top; the page-number line
            ' below advances past it.
            If ltitulo1 <> "" Then
                Dim v As Integer = ltitulo1.Length

                col_text = ltitulo1
                Dim FONTSIZE As SizeF = e.Graphics.MeasureString(col_text, font4)
                FONTSIZE.Height *= 1.0F
                headerheight = FONTSIZE.Height
                If ltipo = "3323" Then
                    ' x is half the printable width minus twice the character count, a rough
                    ' centring by length: a 20-character title on a 900-wide area starts at 410.
                    ' ltipo "3323" gets the smaller fontitle.
                    e.Graphics.DrawString(col_text, fontitle, dbrush, (print_area_wid / 2) - (v * 2), print_area_top)
                Else
                    e.Graphics.DrawString(col_text, font4, dbrush, (print_area_wid / 2) - (v * 2), print_area_top)
                End If
            End If

            Dim lpagina As String = "Pág : " & pagenumber
            Dim cl As Integer = lpagina.Length

            col_text = lpagina
            Dim FONTSIZ10 As SizeF = e.Graphics.MeasureString(col_text, fuente_normal)
            FONTSIZ10.Height *= 1.0F
            headerheight = FONTSIZ10.Height
            ' "Pág : 3" is 7 characters, so on a 900-wide area it is drawn at x = 886, near the
            ' right edge.
            e.Graphics.DrawString(col_text, fuente_normal, dbrush, (print_area_wid - (cl * 2)), print_area_top)

            print_area_left = LIBMON.DefaultPageSettings.Margins.Left
            ' The page-number line closes the first header line, so the advance is its height plus
            ' twice vspacing.
            print_area_top = print_area_top + headerheight + (vspacing * 2)

            If ltitulo2 <> "" Then
                Dim v As Integer = ltitulo2.Length

                col_text = ltitulo2
                Dim FONTSIZ11 As SizeF = e.Graphics.MeasureString(col_text, fontitle)
                FONTSIZ11.Height *= 1.0F
                headerheight = FONTSIZ11.Height
                ' Only one unit per character is subtracted here, half the offset used for the
                ' main title.
                e.Graphics.DrawString(col_text, fontitle, dbrush, (print_area_wid / 2) - v, print_area_top)
                print_area_left = LIBMON.DefaultPageSettings.Margins.Left
                print_area_top = print_area_top + headerheight + (vspacing)
            End If

            If ltitulo3 <> "" Then
                Dim v As Integer = ltitulo3.Length
                col_text = ltitulo3
                Dim FONTSIZ11 As SizeF = e.Graphics.MeasureString(col_text, fontitle)
                FONTSIZ11.Height *= 1.0F
                headerheight = FONTSIZ11.Height
                e.Graphics.DrawString(col_text, fontitle, dbrush, (print_area_wid / 2) - v, print_area_top)
                print_area_left = LIBMON.DefaultPageSettings.Margins.Left
                print_area_top = print_area_top + headerheight + (vspacing)
            End If


        Else
            ' Without lborrador only ltitulo1 and ltitulo2 are printed, each advancing the line,
            ' and no page number is drawn.
            If ltitulo1 <> "" Then
                Dim v As Integer = ltitulo1.Length

                col_text = ltitulo1
                Dim FONTSIZE As SizeF = e.Graphics.MeasureString(col_text, font4)
                FONTSIZE.Height *= 1.0F
                headerheight = FONTSIZE.Height
                If ltipo = "3323" Then
                    e.Graphics.DrawString(col_text, fontitle, dbrush, (print_area_wid / 2) - (v * 2), print_area_top)
                Else
                    e.Graphics.DrawString(col_text, font4, dbrush, (print_area_wid / 2) - (v * 2), print_area_top)
                End If

                print_area_left = LIBMON.DefaultPageSettings.Margins.Left
                print_area_top = print_area_top + headerheight + (vspacing * 2)

            End If

            If ltitulo2 <> "" Then
                Dim v As Integer = ltitulo2.Length

                col_text = ltitulo2
                Dim FONTSIZ11 As SizeF = e.Graphics.MeasureString(col_text, fontitle)
                FONTSIZ11.Height *= 1.0F
                headerheight = FONTSIZ11.Height

                e.Graphics.DrawString(col_text, fontitle, dbrush, (print_area_wid / 2) - v, print_area_top)
                print_area_left = LIBMON.DefaultPageSettings.Margins.Left
                print_area_top = print_area_top + headerheight + (vspacing)
            End If

        End If

        print_area_left = LIBMON.DefaultPageSettings.Margins.Left
        ' In summary mode the first six header cells are blank except the sixth, which carries the
        ' spaced-out label; columns from index 6 keep their own text.
        If resumen Then
            For col = 0 To Me.Columns.Count - 1
                If col < 6 Then
                    col_text = " "
                    If col = 5 Then col_text = " R  E  S  U  M  E  N "
                Else
                    col_text = Columns(col).Text
                End If
                ' Widths are scaled to the printable area: columns of 100, 200 and 100 on a
                ' 900-wide area become 225, 450 and 225; a width of 150 out of 400 gives 337.5,
                ' truncated to 337.
                col_width = System.Convert.ToInt32(Decimal.Truncate((column_widths(col) * print_area_wid) / total_width))

                Dim FONTSIZE As SizeF = e.Graphics.MeasureString(col_text, fuente_negrita)
                FONTSIZE.Height *= 1.0F
                headerheight = FONTSIZE.Height
                Dim r As Rectangle = New Rectangle(print_area_left, print_area_top, col_width, headerheight)
                Dim rf As RectangleF = New RectangleF(print_area_left, print_area_top, col_width, headerheight)
                e.Graphics.DrawRectangle(pen, r)

                ' The text is centred by shifting the rectangle right by half of the width the
                ' text leaves unused.
                rf = New RectangleF(print_area_left + (col_width - FONTSIZE.Width) / 2, print_area_top, col_width, headerheight)
                e.Graphics.DrawString(col_text, fuente_negrita, dbrush, rf, strFormat)
                ' When it is not already regular, this replaces the control's own Font. Later
                ' New Font(Me.Font, ...) calls build on it.
                If Me.Font.Style <> FontStyle.Regular Then Me.Font = New Font(Font, FontStyle.Regular)

                print_area_left = print_area_left + col_width

            Next col

        Else
            ' Normal mode: every header cell is boxed and carries its column's text, centred the
            ' same way.
            For col = 0 To Me.Columns.Count - 1

                col_text = Columns(col).Text
                col_width = System.Convert.ToInt32(Decimal.Truncate((column_widths(col) * print_area_wid) / total_width))

                Dim FONTSIZE As SizeF = e.Graphics.MeasureString(col_text, fuente_negrita)
                FONTSIZE.Height *= 1.0F
                headerheight = FONTSIZE.Height
                Dim r As Rectangle = New Rectangle(print_area_left, print_area_top, col_width, headerheight)
                Dim rf As RectangleF = New RectangleF(print_area_left, print_area_top, col_width, headerheight)
                e.Graphics.DrawRectangle(pen, r)

                rf = New RectangleF(print_area_left + (col_width - FONTSIZE.Width) / 2, print_area_top, col_width, headerheight)
                e.Graphics.DrawString(col_text, fuente_negrita, dbrush, rf, strFormat)
                print_area_left = print_area_left + col_width

            Next col
        End If

        ' All header cells use the same bold font, so the last measured height serves for the
        ' whole row.
        print_area_top = print_area_top + headerheight

        ' sngfact is the distance from the top margin to the bottom of the column headers; the
        ' grid lines start there.
        sngfact = print_area_top - LIBMON.DefaultPageSettings.Margins.Top
        print_area_top += 3

        Dim row_height_max As Integer = 0

        ' Starts at lastindex so each page resumes with the row after the previous page's break.
        For row = lastindex To Items.Count - 1

            print_area_left = LIBMON.DefaultPageSettings.Margins.Left
            row_height_max = 0

            For item = 0 To Items(row).SubItems.Count - 1
                ' clave2 is read again on every cell, but the comparison is decided on the first
                ' cell; a row with a different key is left undrawn in this loop.
                clave2 = Items(row).SubItems(0).Text

                If clave2 = clave1 Then
                    If item = 0 Then

                        ' The first column prints a short code chosen from its text, with "0", "1"
                        ' and "6" also depending on ltipo; any other text prints unchanged.
                        Select Case Items(row).SubItems(0).Text

                            Case "0"
                                If ltipo = "COM" Then
                                    descripcion = "F"
                                Else
                                    descripcion = Items(row).SubItems(0).Text
                                End If


                            Case "1"
                                If ltipo = "HON" Then
                                    descripcion = "B"
                                Else
                                    descripcion = "F"
                                End If

                            Case "2"
                                descripcion = "C"

                            Case "3"
                                descripcion = "D"

                            Case "4"
                                descripcion = "F"

                            Case "5"
                                descripcion = "F"

                            Case "6"
                                If ltipo = "COM" Then
                                    descripcion = "F"
                                Else
                                    descripcion = "B"
                                End If

                            Case "7"
                                descripcion = "BE"

                            Case "8"
                                descripcion = "FA"

                            Case "9"
                                descripcion = "DE"

                            Case "A"
                                descripcion = "CE"

                            Case "Z"
                                descripcion = " "

                            Case "X"
                                descripcion = " "

                            Case Else
                                descripcion = Items(row).SubItems(0).Text


                        End Select
                    Else
                        ' For ltipo "3323" every cell prints raw. Otherwise the first six columns
                        ' print raw and later ones go through CDec, so their text must be numeric
                        ' or CDec throws; the last column stays raw when lIndicador is set and
                        ' ltipo is VTA, COM or NUL.
                        If ltipo = "3323" Then
                            descripcion = Items(row).SubItems(item).Text
                        Else
                            If item > 5 Then
                                If item = Items(row).SubItems.Count - 1 And lIndicador = True And (ltipo = "VTA" Or ltipo = "COM" Or ltipo = "NUL") Then
                                    descripcion = Items(row).SubItems(item).Text
                                Else
                                    If ldecimales = False Then
                                        ' Without ldecimales the value is rounded to a whole
                                        ' number with thousands separators, for example 1234.6
                                        ' prints as 1,235.
                                        descripcion = Format(CDec(Items(row).SubItems(item).Text), "#,###")
                                    Else
                                        If CDec(Items(row).SubItems(item).Text) = 0 Then
                                            descripcion = Format(CDec(Items(row).SubItems(item).Text), formato)
                                        Else
                                            descripcion = Format(CDec(Items(row).SubItems(item).Text), formato)
                                        End If
                                    End If
                                End If
                            Else
                                descripcion = Items(row).SubItems(item).Text


                            End If
                        End If
                    End If
                    ' column_widths is indexed by subitem position, so a row needs no more
                    ' subitems than the list has columns.
                    col_width = System.Convert.ToInt32(Decimal.Truncate((column_widths(item) * print_area_wid) / total_width))

                    ' Each row's own font is used here; it belongs to the item and is not
                    ' disposed.
                    col_font = Items(row).Font

                    ' The height is capped at 100 so that wrapped text gives its real height. The
                    ' tallest cell sets the row's advance in row_height_max.
                    Dim sizeBounds As New SizeF(col_width, 100)
                    Dim stringSize As SizeF = e.Graphics.MeasureString(descripcion, col_font, sizeBounds, strFormat)
                    ' Half of vspacing is added to every measured height as padding.
                    stringSize.Height += vspacing / 2

                    If stringSize.Height > row_height_max Then
                        row_height_max = stringSize.Height
                    End If

                    ' strFormat is shared by all cells, so its alignment is set again for each
                    ' cell from that column's TextAlign; the FitBlackBox flag it was built with
                    ' stays.
                    Select Case Columns(item).TextAlign
                        Case HorizontalAlignment.Center
                            strFormat.Alignment = StringAlignment.Center
                        Case HorizontalAlignment.Left
                            strFormat.Alignment = StringAlignment.Near
                        Case HorizontalAlignment.Right
                            strFormat.Alignment = StringAlignment.Far
                    End Select

                    Dim rf As RectangleF = New RectangleF(print_area_left, print_area_top, col_width, stringSize.Height)

                    If resumen = False Then
                        e.Graphics.DrawString(descripcion, col_font, brush, rf, strFormat)
                    Else
                        ' In summary mode the rows are printed in bold.
                        e.Graphics.DrawString(descripcion, fuente_negrita, brush, rf, strFormat)
                    End If

                    print_area_left = print_area_left + col_width

                Else
                    ' When the key changes before the last row, lastindex and clave2 move to the
                    ' next row so the following block makes that row's key the new group; on the
                    ' final row only lastpage is set, and clave2 keeps this row's key.
                    If row < Items.Count - 1 Then
                        lastindex = row + 1
                        clave2 = Items(lastindex).SubItems(0).Text
                    Else
                        lastpage = True
                    End If
                    Exit For
                End If
            Next item

            If clave1 = clave2 Then
                ' Rows of the current group advance by their tallest cell plus a tenth of
                ' vspacing.
                print_area_top = print_area_top + row_height_max + (vspacing / 10)
            Else
                ' On a key change, the differing row is drawn in bold across all columns below the
                ' group (the CambioFolio pass). The page then breaks, and the next page starts
                ' with the following row's key as the group.
                clave1 = clave2
                CambioFolio = True
            End If

            ' The page breaks once print_area_top passes 95% of paper height minus bottom margin,
            ' for example 0.95 × (1100 − 100) = 950, or right away after a key change.
            If print_area_top > 0.95 * (printpageheight - LIBMON.DefaultPageSettings.Margins.Bottom) Or CambioFolio = True Then
                If CambioFolio = True Then

                    ' Reprints the row that broke the group, 6 units below the current line. The
                    ' first column is not mapped to a code here and is blank for ltipo "3323"; the
                    ' other cells follow the formatting used above.
                    For item = 0 To Items(row).SubItems.Count - 1
                        clave2 = Items(row).SubItems(0).Text

                        If ltipo = "3323" Then
                            descripcion = Items(row).SubItems(item).Text
                            If ltipo = "3323" And item = 0 Then descripcion = " "

                        Else
                            If item > 5 Then
                                If item = Items(row).SubItems.Count - 1 And lIndicador = True And (ltipo = "VTA" Or ltipo = "COM" Or ltipo = "NUL") Then
                                    descripcion = Items(row).SubItems(item).Text
                                Else
                                    If ldecimales = False Then
                                        descripcion = Format(CDec(Items(row).SubItems(item).Text), "#,###")
                                    Else
                                        If CDec(Items(row).SubItems(item).Text) = 0 Then
                                            descripcion = Format(CDec(Items(row).SubItems(item).Text), formato)
                                        Else
                                            descripcion = Format(CDec(Items(row).SubItems(item).Text), formato)
                                        End If
                                    End If
                                End If
                            Else
                                descripcion = Items(row).SubItems(item).Text
                                If ltipo = "3323" And item = 0 Then descripcion = " "
                            End If
                        End If

                        col_width = System.Convert.ToInt32(Decimal.Truncate((column_widths(item) * print_area_wid) / total_width))
                        Dim sizeBounds As New SizeF(col_width, 100)
                        Dim stringSize As SizeF = e.Graphics.MeasureString(descripcion, fuente_negrita, sizeBounds, strFormat)
                        stringSize.Height += vspacing / 2

                        If stringSize.Height > row_height_max Then
                            row_height_max = stringSize.Height
                        End If

                        Select Case Columns(item).TextAlign
                            Case HorizontalAlignment.Center
                                strFormat.Alignment = StringAlignment.Center
                            Case HorizontalAlignment.Left
                                strFormat.Alignment = StringAlignment.Near
                            Case HorizontalAlignment.Right
                                strFormat.Alignment = StringAlignment.Far
                        End Select

                        ' The cell rectangle takes the header height, not the measured text
                        ' height.
                        Dim rf As RectangleF = New RectangleF(print_area_left, print_area_top + 6, col_width, headerheight)
                        e.Graphics.DrawString(descripcion, fuente_negrita, brush, rf, strFormat)
                        print_area_left = print_area_left + col_width
                        If Me.Font.Style <> FontStyle.Regular Then Me.Font = New Font(Me.Font, FontStyle.Regular)
                    Next item
                End If

                ' Vertical gray lines are drawn at each column boundary from the bottom of the
                ' headers down to print_area_top, with one more at the right edge after the loop,
                ' and a horizontal line closes the table.
                print_area_left = LIBMON.DefaultPageSettings.Margins.Left
                For col = 0 To Me.Columns.Count - 1
                    e.Graphics.DrawLine(System.Drawing.Pens.Gray, print_area_left, LIBMON.DefaultPageSettings.Margins.Top + sngfact, print_area_left, print_area_top)
                    col_width = System.Convert.ToInt32(Decimal.Truncate((column_widths(col) * print_area_wid) / total_width))
                    print_area_left = print_area_left + col_width

                Next col
                e.Graphics.DrawLine(System.Drawing.Pens.Gray, print_area_left, LIBMON.DefaultPageSettings.Margins.Top + sngfact, print_area_left, print_area_top)
                e.Graphics.DrawLine(System.Drawing.Pens.Gray, LIBMON.DefaultPageSettings.Margins.Left, print_area_top, LIBMON.DefaultPageSettings.Margins.Left + print_area_wid - 5, print_area_top)
                ' Another page is requested only while rows remain and the final row has not been
                ' reached; lastindex is stored again here for the case where the break came from
                ' height alone.
                If lastpage = False And row < Items.Count - 1 Then
                    e.HasMorePages = True
                    lastindex = row + 1
                    ' The summary header begins on the page whose group key is "Z".
                    If clave1 = "Z" Then
                        resumen = True
                    End If
                    ' This path returns early and skips the disposal at the end of the method, so
                    ' the page's resources are released here.
                    LiberarRecursos(fontitle, font1, font2, font3, font4, font5, fuente_negrita, dbrush, pen, strFormat)
                    Return
                End If
                ' Leaving the row loop here falls through to the end-of-job code below.
                Exit For
            End If

        Next row
        ' Reached when all rows fit or the last row's break ends the loop: draws the grid for the
        ' final page.
        print_area_left = LIBMON.DefaultPageSettings.Margins.Left
        For col = 0 To Me.Columns.Count - 1
            e.Graphics.DrawLine(System.Drawing.Pens.Gray, print_area_left, LIBMON.DefaultPageSettings.Margins.Top + sngfact, print_area_left, print_area_top)
            col_width = System.Convert.ToInt32(Decimal.Truncate((column_widths(col) * print_area_wid) / total_width))
            print_area_left = print_area_left + col_width
        Next col
        e.Graphics.DrawLine(System.Drawing.Pens.Gray, print_area_left, LIBMON.DefaultPageSettings.Margins.Top + sngfact, print_area_left, print_area_top)
        e.Graphics.DrawLine(System.Drawing.Pens.Gray, LIBMON.DefaultPageSettings.Margins.Left, print_area_top, LIBMON.DefaultPageSettings.Margins.Left + print_area_wid - 5, print_area_top)

        ' Clearing HasMorePages ends the job; the statics are reset so the next print starts at
        ' row 0 and page 1, with the first row's key as the group and summary mode off.
        e.HasMorePages = False
        lastindex = 0
        pagenumber = 0
        lastpage = False
        resumen = False
        clave1 = Items(0).SubItems(0).Text
        clave2 = Items(0).SubItems(0).Text
        print_area_left = LIBMON.DefaultPageSettings.Margins.Left
        print_area_top = LIBMON.DefaultPageSettings.Margins.Top
        fin_impresion = True
        LiberarRecursos(fontitle, font1, font2, font3, font4, font5, fuente_negrita, dbrush, pen, strFormat)
    End Sub

    ''' <summary>
    ''' Disposes each argument in turn and skips Nothing entries, so callers can pass a fixed list
    ''' without checking each one.
    ''' </summary>
    Private Shared Sub LiberarRecursos(ByVal ParamArray recursos() As IDisposable)
        For Each recurso As IDisposable In recursos
            If recurso IsNot Nothing Then recurso.Dispose()
        Next
    End Sub

End Class
