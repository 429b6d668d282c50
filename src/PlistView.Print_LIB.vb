' Prints the list's rows as fee certificates, one page per partner, in a ListView subclass.
' Print_LIB copies the report parameters into class fields and builds a landscape PrintDocument
' with region-dependent margins. It then walks the user through font, page setup and print
' dialogs, stopping at the first cancel, and ends in a maximized preview. PC_PrintPage draws each
' page from the rows and the shared fields: a company header, title, intro paragraph, boxed column
' headers, data rows, grid lines, a legal footer and a signature block. Static locals let each
' call resume at the next partner's first row and are reset after the last row.
Imports SAPbobsCOM
Imports System.Windows.Forms
Imports System.Drawing.Printing

Partial Public Class PlistView
    Inherits ListView


#Region "Definición de variables"

#End Region

#Region "Funcion Print_LIB"
    ''' <summary>
    ''' Each parameter is copied to a class field before any dialog opens, so the page handler reads
    ''' the values of the latest call even when the user cancels. nro_dec only goes to lnro_dec; row
    ''' formatting in PC_PrintPage is driven by ldecimales instead.
    ''' </summary>
    Public Sub Print_LIB(ByVal tipo As String, ByVal icono As Icon, ByVal borrador As Boolean, ByVal Empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)
        ' Read once per run; PC_PrintPage uses it to choose between whole-number ("#,###") and
        ' four-decimal formatting for the numeric columns.
        ldecimales = OBJSCOREREPORT.Imprime_decimales
        Dim result As DialogResult = DialogResult.OK
        lborrador = borrador
        lempresa = Empresa
        ltipo = tipo
        ltitulo1 = titulo1
        ltitulo2 = titulo2
        ltitulo3 = titulo3
        lnro_dec = nro_dec

        ' A new document on each call, so page settings changed in an earlier run do not carry
        ' over to this one.
        PLIB = New PrintDocument()

        ' Assigns the document's own PageSettings object to the setup dialog, so the landscape
        ' flag, the margins and any change the user makes in the dialog all land on PLIB.
        pSetup.PageSettings = PLIB.DefaultPageSettings

        ' Formato de hoja APAISADA (Horizontal, landscape)
        pSetup.PageSettings.Landscape = True

        ' Margins are in hundredths of an inch in System.Drawing.Printing; the region only decides
        ' which pair of field values is applied.
        If System.Globalization.RegionInfo.CurrentRegion.IsMetric = True Then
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
        ' Each dialog runs only if the one before returned OK; cancelling any of them ends the
        ' method without previewing.
        result = pFontSetup.ShowDialog()
        If result = DialogResult.OK Then
            ' The chosen font becomes the ListView's font, and every print font in PC_PrintPage
            ' takes its family from Me.Font.
            Me.Font = pFontSetup.Font
            result = pSetup.ShowDialog()
            If result = DialogResult.OK Then
                ' Print-to-file, selection and page-range options are disabled, so only
                ' whole-document printing can be chosen.
                lpt.AllowPrintToFile = False
                lpt.AllowSelection = False
                lpt.AllowSomePages = False
                lpt.Document = PLIB
                result = lpt.ShowDialog()
                If result = DialogResult.OK Then
                    ' The preview renders the same document the print dialog was bound to, so the
                    ' printer chosen there applies.
                    ppview.Document = PLIB
                    ppview.WindowState = FormWindowState.Maximized
                    ppview.ShowDialog()
                End If
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Prints one partner's certificate per call. The Static locals persist between pages and
    ''' between print runs. CurrentRow is the first row not yet printed, and cliente is the partner
    ''' being printed. Rows must be grouped by the subitem at Columns.Count - 3, because a change in
    ''' that value ends the page.
    ''' </summary>
    Private Sub PC_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PC.PrintPage
        Static CurrentRow As Integer
        Static CurrentPage As Integer
        ' Static initializers run only on the first call for this instance and index Items(0), so
        ' the list needs at least one row then. Later runs are reseeded at the end of the last
        ' page.
        Static cliente As String = Me.Items(0).SubItems(Me.Columns.Count - 3).Text
        Static clientet As String = Me.Items(0).SubItems(Me.Columns.Count - 3).Text
        ' True once the header block and column headings have been drawn on the current page.
        ' Reset to False at every page break so the next partner gets a fresh header.
        Static encabezado As Boolean = False

        Dim col As Integer
        Dim totwidth As Integer
        Dim ColWidth() As Integer = New Integer(Me.Columns.Count - 1) {}
        Dim flag As Boolean = False
        Dim hmarg As Integer
        Dim vmarg As Integer
        Dim tWidth As Integer
        Dim tHeight As Integer
        Dim hofs As Integer
        Dim vofs As Integer
        Dim colwid As Integer
        Dim RectText As Rectangle
        Dim CADENA As String
        Dim prfnt As Font
        Dim PrintFont1 As Font
        Dim PrintFont2 As Font
        Dim PrintFont3 As Font
        Dim PrintFont4 As Font
        Dim PrintFont5 As Font
        Dim PrintFont6 As Font
        Dim PrintFont9 As Font
        Dim Brush_Obj As SolidBrush
        Dim Brush_Obj_ As Brush
        Dim Pen_Obj As Pen

        Dim tope As Integer
        Dim drawFont As Font
        Dim drawFormat As StringFormat
        Dim stringSize As SizeF
        Dim MaxDescHeight As Integer
        Dim strDesc As String
        Dim mj As Integer
        Dim slen As Integer
        Dim wid As Integer
        Dim sRectangleF As SizeF

        Dim y As Integer

        Dim posY As Int32

        ' Only columns 0 to Count-4 are summed; the last three carry the partner number, name and
        ' certificate number and are not printed as cells. Their ColWidth entries stay 0.
        For col = 0 To Me.Columns.Count - 4
            ColWidth(col) = Me.Columns(col).Width
            totwidth += ColWidth(col)
        Next col

        hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
        vmarg = PC.DefaultPageSettings.Margins.Top ' Margen SUPERIOR

        ' PaperSize is always reported in portrait orientation, so width and height are swapped
        ' below when printing landscape.
        tWidth = PC.DefaultPageSettings.PaperSize.Width ' Ancho del papel
        tHeight = PC.DefaultPageSettings.PaperSize.Height ' Alto del papel

        If PC.DefaultPageSettings.Landscape Then
            Dim temp As Integer
            temp = tWidth
            tWidth = tHeight
            tHeight = temp
        End If
        ' hofs and vofs are the printable width and height inside the margins, in hundredths of an
        ' inch.
        hofs = tWidth - (PC.DefaultPageSettings.Margins.Left + PC.DefaultPageSettings.Margins.Right)
        vofs = tHeight - (PC.DefaultPageSettings.Margins.Top + PC.DefaultPageSettings.Margins.Bottom)

        prfnt = Me.Font
        ' Fixed point sizes in the family of the font picked in Print_LIB; the 6-point font is
        ' used for the company block and the bold 8-point font for headings and marked rows.
        PrintFont1 = New Font(Me.Font.FontFamily, 8, FontStyle.Bold, GraphicsUnit.Point)
        PrintFont2 = New Font(Me.Font.FontFamily, 6, FontStyle.Regular, GraphicsUnit.Point)
        PrintFont3 = New Font(Me.Font.FontFamily, 10, FontStyle.Regular, GraphicsUnit.Point)
        PrintFont4 = New Font(Me.Font.FontFamily, 10, FontStyle.Bold, GraphicsUnit.Point)
        PrintFont5 = New Font(Me.Font.FontFamily, 12, FontStyle.Bold, GraphicsUnit.Point)
        PrintFont6 = New Font(Me.Font.FontFamily, 14, FontStyle.Bold, GraphicsUnit.Point)
        PrintFont9 = New Font(Me.Font.FontFamily, 12, FontStyle.Bold, GraphicsUnit.Point)
        Brush_Obj = New SolidBrush(Color.Black)
        Brush_Obj_ = Brushes.Black
        Pen_Obj = New Pen(Color.Black, 2)
        ' Created per page, so the alignment set from column TextAlign during one page starts
        ' again at the default on the next page.
        drawFormat = New StringFormat(StringFormatFlags.FitBlackBox)

        CurrentPage = CurrentPage + 1

        vmarg += MaxDescHeight ' Margen SUPERIOR

        tope = 0

        ' Scans from the first unprinted row. The scan stops at the first row whose grouping value
        ' differs from cliente, which closes the page.
        For mj = CurrentRow To Items.Count - 1
            clientet = Me.Items.Item(mj).SubItems(Me.Columns.Count - 3).Text
            If cliente = clientet Then
                If encabezado = False Then

                    ' Partner number, name and certificate number come from the last three
                    ' subitems of the group's first row and fill the shared fields used in the
                    ' header and paragraph.
                    lrut = Me.Items(mj).SubItems(Me.Items(mj).SubItems.Count - 3).Text ' numero de socio
                    lnombre = Me.Items(mj).SubItems(Me.Items(mj).SubItems.Count - 2).Text ' nombre del socio
                    LNumCert = Me.Items(mj).SubItems(Me.Items(mj).SubItems.Count - 1).Text ' numero de certificado

                    hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                    vmarg = PC.DefaultPageSettings.Margins.Top ' Margen SUPERIOR

                    ' Each header line is measured first so vmarg can move down by its height plus
                    ' 1 before the next line is drawn.
                    CADENA = "Razón Social : " & lrazonsocial
                    stringSize = e.Graphics.MeasureString(CADENA, PrintFont2)
                    stringSize.Height = stringSize.Height
                    MaxDescHeight = stringSize.Height
                    e.Graphics.DrawString(CADENA, PrintFont2, Brush_Obj, hmarg, vmarg)

                    hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                    vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

                    CADENA = "R.U.T.       : " & lrutemp
                    stringSize = e.Graphics.MeasureString(CADENA, PrintFont2)
                    stringSize.Height = stringSize.Height
                    MaxDescHeight = stringSize.Height
                    wid = stringSize.Width
                    e.Graphics.DrawString(CADENA, PrintFont2, Brush_Obj, hmarg, vmarg)

                    hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                    vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

                    CADENA = "Dirección    : " & Trim(ldireccion) & "," & Trim(lcomuna) & "," & Trim(lciudad)
                    stringSize = e.Graphics.MeasureString(CADENA, PrintFont2)
                    stringSize.Height = stringSize.Height
                    wid = stringSize.Width
                    MaxDescHeight = stringSize.Height
                    e.Graphics.DrawString(CADENA, PrintFont2, Brush_Obj, hmarg, vmarg)

                    hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                    vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

                    CADENA = "Giro         : " & Trim(lgiro)
                    stringSize = e.Graphics.MeasureString(CADENA, PrintFont2)
                    stringSize.Height = stringSize.Height
                    wid = stringSize.Width
                    MaxDescHeight = stringSize.Height
                    e.Graphics.DrawString(CADENA, PrintFont2, Brush_Obj, hmarg, vmarg)

                    hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                    vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

                    CADENA = "Tipo Sociedad  : " & Trim(lTipoSoc)
                    stringSize = e.Graphics.MeasureString(CADENA, PrintFont2)
                    stringSize.Height = stringSize.Height
                    wid = stringSize.Width
                    MaxDescHeight = stringSize.Height
                    e.Graphics.DrawString(CADENA, PrintFont2, Brush_Obj, hmarg, vmarg)

                    hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                    ' Leaves a gap of five line heights of the 6-point font before the title.
                    vmarg = vmarg + MaxDescHeight * 5 ' Margen SUPERIOR


                    CADENA = "CERTIFICADO SOBRE HONORARIOS"
                    stringSize = e.Graphics.MeasureString(CADENA, PrintFont9)
                    stringSize.Height = stringSize.Height
                    wid = stringSize.Width
                    slen = stringSize.Width
                    MaxDescHeight = stringSize.Height
                    ' Centres the title within the printable width: with a left margin of 50, hofs
                    ' 1000 and a title 200 wide, x = 50 + 500 - 100 = 450.
                    e.Graphics.DrawString(CADENA, PrintFont9, Brush_Obj, PC.DefaultPageSettings.Margins.Left + (hofs / 2) - (slen / 2), vmarg)

                    hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                    vmarg = vmarg + MaxDescHeight * 4 ' Margen SUPERIOR

                    CADENA = "Certificado Nº : " & Format(LNumCert, "000000")
                    stringSize = e.Graphics.MeasureString(CADENA, PrintFont4)
                    stringSize.Height = stringSize.Height
                    wid = stringSize.Width
                    slen = stringSize.Width
                    MaxDescHeight = stringSize.Height
                    ' x is measured from the page edge, not the margin, placing the number 30
                    ' units right of half the printable width. The date below uses the same x so
                    ' the two lines align.
                    e.Graphics.DrawString(CADENA, PrintFont4, Brush_Obj, hofs / 2 + 30, vmarg)

                    hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                    vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

                    CADENA = lfecha
                    stringSize = e.Graphics.MeasureString(CADENA, PrintFont4)
                    stringSize.Height = stringSize.Height
                    wid = stringSize.Width
                    slen = stringSize.Width
                    MaxDescHeight = stringSize.Height
                    e.Graphics.DrawString(CADENA, PrintFont4, Brush_Obj, hofs / 2 + 30, vmarg)

                    hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                    vmarg = vmarg + MaxDescHeight * 3 ' Margen SUPERIOR

                    ' The sentence combines the company name, the partner's name and number from
                    ' this group's first row, and the year held in lano.
                    CADENA = "La empresa " & Trim(lrazonsocial) & " certifica que al Sr(a). " & lnombre.Trim & ", Rut Nº " & lrut.Trim & ", durante el año " & lano & " se le han pagado las siguientes rentas por concepto de honorarios y sobre las cuales se le practicaron las siguientes retenciones de impuesto que se señalan."

                    MaxDescHeight = 0
                    ' Parrafo texto
                    strDesc = CADENA
                    slen = hofs
                    Dim fontt As Font = New Font(PrintFont3.FontFamily, 10)

                    ' Measures the wrapped paragraph in a box as wide as the printable area. The
                    ' height it returns becomes both the draw rectangle's height and the amount
                    ' vmarg advances.
                    sRectangleF = New SizeF(slen, vofs - vmarg - 500)
                    stringSize = e.Graphics.MeasureString(strDesc, fontt, sRectangleF, drawFormat)
                    If stringSize.Height > MaxDescHeight Then
                        MaxDescHeight = stringSize.Height
                    End If
                    tope = stringSize.Height
                    Dim rectf As RectangleF = New RectangleF(hmarg, vmarg, slen, tope)

                    e.Graphics.DrawString(strDesc, fontt, Brush_Obj_, rectf, drawFormat)
                    fontt.Dispose()

                    hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                    vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR
                    ' Fin Parrafo texto

                    For col = 0 To Me.Columns.Count - 4
                        ' Encabezados de Columnas
                        strDesc = Me.Columns.Item(col).Text
                        ' Scales each on-screen column width to the page in proportion: widths 100
                        ' and 300 (total 400) on hofs 1000 give 250 and 750. Truncation can leave
                        ' the row a few units short of hofs.
                        colwid = Decimal.Truncate(ColWidth(col) * hofs / totwidth)

                        stringSize = e.Graphics.MeasureString(strDesc, PrintFont1)
                        stringSize.Height = stringSize.Height
                        MaxDescHeight = stringSize.Height

                        RectText = New Rectangle(hmarg, vmarg, colwid, MaxDescHeight)
                        Dim rectf2 As RectangleF = New RectangleF(hmarg, vmarg, colwid, MaxDescHeight)

                        e.Graphics.DrawRectangle(Pen_Obj, RectText)

                        ' Centres the heading by hand, shifting its left edge by half the free
                        ' space. A heading wider than the cell gets a negative shift.
                        Dim rectFF As RectangleF = New RectangleF(hmarg + ((colwid - stringSize.Width) / 2), vmarg, colwid, MaxDescHeight)

                        e.Graphics.DrawString(strDesc, PrintFont1, Brush_Obj, rectFF, drawFormat)

                        hmarg = hmarg + colwid
                    Next


                    hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                    ' Records the heading row's top relative to the top margin. The vertical grid
                    ' lines later run from Top + posY down to the current vmarg. posY is local,
                    ' but the header is always drawn earlier in the same call, because each page
                    ' starts on a partner's first row.
                    posY = vmarg - PC.DefaultPageSettings.Margins.Top

                    vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

                    encabezado = True

                End If  ' If encabezado = False Then
                ' Rows whose first cell is "Totales" or "SF" get a gray rule above them and a
                ' half-line gap. The gap uses the last measured height, whether from a heading or
                ' from the previous row's last cell.
                If Items.Item(mj).SubItems(0).Text = "Totales" Or Items.Item(mj).SubItems(0).Text = "SF" Then
                    e.Graphics.DrawLine(Pens.Gray, PC.DefaultPageSettings.Margins.Left, vmarg, PC.DefaultPageSettings.Margins.Left + hofs - 3, vmarg)
                    vmarg = CInt(vmarg + MaxDescHeight / 2)
                End If

                hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                tope = 0
                ' Stops before the last three subitems, matching the columns summed into totwidth.
                For y = 0 To Items.Item(mj).SubItems.Count - 4
                    ' Only columns 1 to 5 are treated as amounts; column 0 and later columns are
                    ' printed as their text.
                    If y > 0 And y < 6 Then
                        If y = 3 And Items.Item(mj).SubItems(0).Text <> "Totales" Then
                            ' Column 3 of ordinary rows always shows four decimals, whatever
                            ' ldecimales says, and a zero shows as "0.0000" rather than blank.
                            ' CDec here throws on non-numeric text. In a "Totales" row, column 3
                            ' goes through the general branch below.
                            strDesc = Format(CDec(Items.Item(mj).SubItems(y).Text), "#,##0.0000")
                        Else
                            ' IsNumeric guards the CDec calls. A numeric zero prints as a single
                            ' space, leaving the cell visually empty; 1234567 prints as
                            ' "1,234,567", or with ".0000" appended when ldecimales is True, with
                            ' separators taken from the current culture.
                            If IsNumeric(Items.Item(mj).SubItems(y).Text) Then
                                If ldecimales = False Then
                                    If CDec(Items.Item(mj).SubItems(y).Text) = 0 Then
                                        strDesc = " "
                                    Else
                                        strDesc = Format(CDec(Items.Item(mj).SubItems(y).Text), "#,###")
                                    End If
                                Else
                                    If CDec(Items.Item(mj).SubItems(y).Text) = 0 Then
                                        strDesc = " "
                                    Else
                                        strDesc = Format(CDec(Items.Item(mj).SubItems(y).Text), "#,##0.0000")
                                    End If
                                End If
                            Else
                                strDesc = Items.Item(mj).SubItems(y).Text
                            End If
                        End If
                    Else
                        strDesc = Items.Item(mj).SubItems(y).Text
                    End If

                    ' Same proportional scaling as the headings, so each cell sits under its
                    ' heading box.
                    colwid = Decimal.Truncate(ColWidth(y) * hofs / totwidth)

                    drawFont = Items.Item(mj).Font
                    slen = colwid
                    sRectangleF = New SizeF(slen, 100)
                    ' Wraps the cell text within the scaled column width, using a measuring box
                    ' 100 units high, then adds vspacing as padding between rows.
                    stringSize = e.Graphics.MeasureString(strDesc, drawFont, sRectangleF, drawFormat)

                    stringSize.Height = stringSize.Height + vspacing
                    MaxDescHeight = stringSize.Height

                    ' tope keeps the tallest cell in the row, so a wrapped cell pushes the whole
                    ' row down. Each cell is still drawn in a rectangle of its own measured
                    ' height.
                    If stringSize.Height > tope Then
                        tope = stringSize.Height
                    End If

                    ' The shared StringFormat takes the alignment of the list column, so amounts
                    ' aligned right on screen also print aligned right.
                    Select Case Columns.Item(y).TextAlign
                        Case HorizontalAlignment.Center
                            drawFormat.Alignment = StringAlignment.Center
                        Case HorizontalAlignment.Left
                            drawFormat.Alignment = StringAlignment.Near
                        Case HorizontalAlignment.Right
                            drawFormat.Alignment = StringAlignment.Far
                    End Select
                    ' Marker rows ("Totales", "S", "SF", "SI") print in the bold 8-point font; all
                    ' other rows use the item's own font from the list.
                    If Items.Item(mj).SubItems(0).Text = "Totales" Or Items.Item(mj).SubItems(0).Text = "S" Or Items.Item(mj).SubItems(0).Text = "SF" Or Items.Item(mj).SubItems(0).Text = "SI" Then
                        Dim rectf As RectangleF = New RectangleF(hmarg, vmarg, colwid, MaxDescHeight)
                        e.Graphics.DrawString(strDesc, PrintFont1, Brush_Obj_, rectf, drawFormat)
                        hmarg = hmarg + colwid
                    Else
                        Dim rectf As RectangleF = New RectangleF(hmarg, vmarg, colwid, MaxDescHeight)
                        e.Graphics.DrawString(strDesc, drawFont, Brush_Obj_, rectf, drawFormat)
                        hmarg = hmarg + colwid
                    End If
                Next

                ' The row advances by the height of the tallest cell measured plus vspacing.
                vmarg = vmarg + tope ' Margen SUPERIOR


                ' A "Totales" row is closed with a gray rule directly under it.
                If Items.Item(mj).SubItems(0).Text = "Totales" Then
                    e.Graphics.DrawLine(Pens.Gray, PC.DefaultPageSettings.Margins.Left, vmarg, PC.DefaultPageSettings.Margins.Left + hofs - 3, vmarg)
                End If

            Else
                hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                ' Draws a vertical line at each column boundary from the heading top to the bottom
                ' of the last row. The unfilled ColWidth entries are 0, so the iterations past
                ' Count-4 all draw at the right edge and give the table its right border.
                For col = 0 To Me.Columns.Count - 2

                    e.Graphics.DrawLine(Pens.Gray, hmarg, PC.DefaultPageSettings.Margins.Top + posY, hmarg, vmarg)

                    colwid = Decimal.Truncate(ColWidth(col) * hofs / totwidth)
                    hmarg = hmarg + colwid
                Next

                hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                ' The footer starts three heights of the last measured cell below the table.
                vmarg = vmarg + MaxDescHeight * 3
                CADENA = "Se extiende el presente Certificado en cumplimiento a lo dispuesto en la Resolución Ex. Nº6509 del Servicio"
                stringSize = e.Graphics.MeasureString(CADENA, PrintFont3)
                stringSize.Height = stringSize.Height
                wid = stringSize.Width
                slen = stringSize.Width
                MaxDescHeight = stringSize.Height
                e.Graphics.DrawString(CADENA, PrintFont3, Brush_Obj, hmarg, vmarg)

                hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

                CADENA = "de Impuestos Internos, publicada en el Diario Oficial con fecha 20 de Diciembre de 1993, y sus"
                stringSize = e.Graphics.MeasureString(CADENA, PrintFont3)
                stringSize.Height = stringSize.Height
                wid = stringSize.Width
                slen = stringSize.Width
                MaxDescHeight = stringSize.Height
                e.Graphics.DrawString(CADENA, PrintFont3, Brush_Obj, hmarg, vmarg)

                hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

                CADENA = "modificaciones posteriores."
                stringSize = e.Graphics.MeasureString(CADENA, PrintFont3)
                stringSize.Height = stringSize.Height
                wid = stringSize.Width
                slen = stringSize.Width
                MaxDescHeight = stringSize.Height
                e.Graphics.DrawString(CADENA, PrintFont3, Brush_Obj, hmarg, vmarg)

                hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                vmarg = vmarg + MaxDescHeight * 7 ' Margen SUPERIOR

                CADENA = "________________________________________"
                stringSize = e.Graphics.MeasureString(CADENA, PrintFont3)
                stringSize.Height = stringSize.Height
                wid = stringSize.Width
                slen = stringSize.Width
                MaxDescHeight = stringSize.Height
                e.Graphics.DrawString(CADENA, PrintFont3, Brush_Obj, hofs - slen - 5, vmarg)

                hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

                CADENA = "Sr(a). " & lrepresentante
                stringSize = e.Graphics.MeasureString(CADENA, PrintFont4)
                stringSize.Height = stringSize.Height
                wid = stringSize.Width
                MaxDescHeight = stringSize.Height
                ' slen still holds the underline's width, because this block does not reassign it.
                ' The name, RUT and title lines therefore start at hofs - slen, 5 units right of
                ' the underline's start.
                e.Graphics.DrawString(CADENA, PrintFont4, Brush_Obj, hofs - slen, vmarg)

                hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

                CADENA = "R.U.T. : " & lrutrep
                stringSize = e.Graphics.MeasureString(CADENA, PrintFont3)
                stringSize.Height = stringSize.Height
                wid = stringSize.Width
                MaxDescHeight = stringSize.Height
                e.Graphics.DrawString(CADENA, PrintFont3, Brush_Obj, hofs - slen, vmarg)

                hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

                CADENA = "Representante Legal"
                stringSize = e.Graphics.MeasureString(CADENA, PrintFont3)
                stringSize.Height = stringSize.Height
                wid = stringSize.Width
                MaxDescHeight = stringSize.Height
                e.Graphics.DrawString(CADENA, PrintFont3, Brush_Obj, hofs - slen, vmarg)

                hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
                vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

                encabezado = False
                ' Asks for another page. CurrentRow points at the next partner's first row, so that row
                ' is printed again under a fresh header.
                e.HasMorePages = True
                ' The row that ended the scan belongs to the next partner; it becomes both the new
                ' group key and the first row of the next page.
                cliente = clientet
                CurrentRow = mj
                ' Fonts, the solid brush, the pen and the StringFormat created for this page are
                ' handed to LiberarRecursos; the stock Brushes.Black brush is not.
                LiberarRecursos(PrintFont1, PrintFont2, PrintFont3, PrintFont4, PrintFont5, PrintFont6, PrintFont9, Brush_Obj, Pen_Obj, drawFormat)
                Exit Sub
            End If

        Next

        ' A For loop that runs to completion leaves mj at Items.Count. Every partner change leaves
        ' through Exit Sub above, so reaching this point means the last partner's rows were
        ' printed on this page.
        If mj = Items.Count Then

            hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
            For col = 0 To Me.Columns.Count - 4

                e.Graphics.DrawLine(Pens.Gray, hmarg, PC.DefaultPageSettings.Margins.Top + posY, hmarg, vmarg)

                colwid = Decimal.Truncate(ColWidth(col) * hofs / totwidth)
                hmarg = hmarg + colwid
            Next


            ' After the loop hmarg is at the right edge of the scaled columns; this line closes
            ' the right border, and the next line draws the table's bottom edge.
            e.Graphics.DrawLine(Pens.Gray, hmarg, PC.DefaultPageSettings.Margins.Top + posY, hmarg, vmarg)

            e.Graphics.DrawLine(Pens.Gray, PC.DefaultPageSettings.Margins.Left, vmarg, PC.DefaultPageSettings.Margins.Left + hofs - 3, vmarg)


            hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
            vmarg = vmarg + MaxDescHeight * 3
            CADENA = "Se extiende el presente Certificado en cumplimiento a lo dispuesto en la Resolución Ex. Nº6509 del Servicio"
            stringSize = e.Graphics.MeasureString(CADENA, PrintFont3)
            stringSize.Height = stringSize.Height
            wid = stringSize.Width
            slen = stringSize.Width
            MaxDescHeight = stringSize.Height
            e.Graphics.DrawString(CADENA, PrintFont3, Brush_Obj, hmarg, vmarg)

            hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
            vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

            CADENA = "de Impuestos Internos, publicada en el Diario Oficial con fecha 20 de Diciembre de 1993, y sus"
            stringSize = e.Graphics.MeasureString(CADENA, PrintFont3)
            stringSize.Height = stringSize.Height
            wid = stringSize.Width
            slen = stringSize.Width
            MaxDescHeight = stringSize.Height
            e.Graphics.DrawString(CADENA, PrintFont3, Brush_Obj, hmarg, vmarg)

            hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
            ' Here the step is one line height with no extra unit, so this line spacing differs
            ' slightly from the footer printed on the partner-change path.
            vmarg = vmarg + MaxDescHeight * 1 ' Margen SUPERIOR

            CADENA = "modificaciones posteriores."
            stringSize = e.Graphics.MeasureString(CADENA, PrintFont3)
            stringSize.Height = stringSize.Height
            wid = stringSize.Width
            slen = stringSize.Width
            MaxDescHeight = stringSize.Height
            e.Graphics.DrawString(CADENA, PrintFont3, Brush_Obj, hmarg, vmarg)

            hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
            vmarg = vmarg + MaxDescHeight * 7 ' Margen SUPERIOR

            CADENA = "________________________________________"
            stringSize = e.Graphics.MeasureString(CADENA, PrintFont3)
            stringSize.Height = stringSize.Height
            wid = stringSize.Width
            slen = stringSize.Width
            MaxDescHeight = stringSize.Height
            e.Graphics.DrawString(CADENA, PrintFont3, Brush_Obj, hofs - slen - 5, vmarg)

            hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
            vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

            CADENA = "Sr(a). " & lrepresentante
            stringSize = e.Graphics.MeasureString(CADENA, PrintFont4)
            stringSize.Height = stringSize.Height
            wid = stringSize.Width
            MaxDescHeight = stringSize.Height
            e.Graphics.DrawString(CADENA, PrintFont4, Brush_Obj, hofs - slen, vmarg)

            hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
            vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

            CADENA = "R.U.T. : " & lrutrep
            stringSize = e.Graphics.MeasureString(CADENA, PrintFont3)
            stringSize.Height = stringSize.Height
            wid = stringSize.Width
            MaxDescHeight = stringSize.Height
            e.Graphics.DrawString(CADENA, PrintFont3, Brush_Obj, hofs - slen, vmarg)

            hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
            vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

            CADENA = "Representante Legal"
            stringSize = e.Graphics.MeasureString(CADENA, PrintFont3)
            stringSize.Height = stringSize.Height
            wid = stringSize.Width
            MaxDescHeight = stringSize.Height
            e.Graphics.DrawString(CADENA, PrintFont3, Brush_Obj, hofs - slen, vmarg)

            hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
            vmarg = vmarg + MaxDescHeight + 1 ' Margen SUPERIOR

            ' Statics are reset only here, once the final row is reached, so the next print run
            ' starts again at row 0, with the first row's group value and a fresh header.
            CurrentRow = 0
            CurrentPage = 0
            encabezado = False
            cliente = Me.Items.Item(0).SubItems(Me.Columns.Count - 3).Text
            clientet = Me.Items.Item(0).SubItems(Me.Columns.Count - 3).Text

            hmarg = PC.DefaultPageSettings.Margins.Left ' Margen IZQUIERDO
            vmarg = PC.DefaultPageSettings.Margins.Top ' Margen SUPERIOR
            e.HasMorePages = False
        End If

        ' Releases the per-page drawing objects on the final-page path, mirroring the call made
        ' before Exit Sub on the partner-change path.
        LiberarRecursos(PrintFont1, PrintFont2, PrintFont3, PrintFont4, PrintFont5, PrintFont6, PrintFont9, Brush_Obj, Pen_Obj, drawFormat)
    End Sub

End Class
