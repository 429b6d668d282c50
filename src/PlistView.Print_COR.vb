' Prints the list's rows, column header and heading lines through two print documents, PLIB and
' PCOR, each with its own PrintPage handler. Print_COR copies its arguments into shared fields,
' creates a new PCOR document, and shows page setup, the print dialog and then the preview, which
' calls PCOR_PrintPage once per page. Each handler draws the heading lines, a boxed header row
' scaled to the printable width, and then rows from its saved row index. It stops when the next
' row would start too low, saving the next row index and asking for another page. Once the last
' row is drawn, both counters go back to zero so the next run starts at row 0 and page 1. Column 0
' is never drawn; a first-subitem value of "Z" or "L" draws a gray line above the row and prints
' it in bold.
Imports SAPbobsCOM
Imports System
Imports System.Globalization
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Public Class PlistView
    Inherits System.Windows.Forms.ListView

    ''' <summary>
    ''' filaPLIB and filaPCOR hold the next row index, and paginaPLIB and paginaPCOR the page
    ''' number, for PLIB and PCOR respectively.
    ''' </summary>
    Private filaPLIB As Integer
    Private paginaPLIB As Integer
    Private filaPCOR As Integer
    Private paginaPCOR As Integer

    ''' <summary>
    ''' Draws one PLIB page: heading lines, then the header, then rows from filaPLIB on. It sets
    ''' e.HasMorePages and stores the next row in filaPLIB so the following call carries on from
    ''' there.
    ''' </summary>
    Private Sub PLIB_PrintPage(ByVal sender As Object, _
        ByVal e As System.Drawing.Printing.PrintPageEventArgs) _
        Handles PLIB.PrintPage

        'inicializacion de variables
        Dim tw_total, c, i As Integer

        ' icol holds each column's on-screen width by column index; slot 0 stays zero and is left
        ' out of tw_total, so only columns 1 and up share the page width.
        Dim icol(Columns.Count - 1) As Integer

        Dim totalpage As Boolean
        totalpage = False

        i = 1

        'Calculamos el tama| la tabla

        For c = i To Columns.Count - 1
            icol(c) = Columns.Item(c).Width
            tw_total = tw_total + icol(c)
        Next c

        Dim iy, col_width, row_height, PaperWidth, PaperHeight As Integer
        iy = PLIB.DefaultPageSettings.Margins.Top 'Posicion Vertical
        Dim ix As Integer = PLIB.DefaultPageSettings.Margins.Left 'Posicion Horizontal

        ' PaperSize is in hundredths of an inch; in landscape the sides are swapped, so Letter 850
        ' x 1100 becomes width 1100, height 850.
        PaperWidth = PLIB.DefaultPageSettings.PaperSize.Width
        PaperHeight = PLIB.DefaultPageSettings.PaperSize.Height

        'Si esta en Landscape invertimos alto y ancho
        If PLIB.DefaultPageSettings.Landscape = True Then
            Dim y As Integer = PaperWidth
            PaperWidth = PaperHeight
            PaperHeight = y
        End If

        'Tener en cuenta los margenes
        Dim PrintableWidth As Integer = PaperWidth - (PLIB.DefaultPageSettings.Margins.Left + _
                                                      PLIB.DefaultPageSettings.Margins.Right)
        Dim PrintableHeight As Integer = PaperHeight - (PLIB.DefaultPageSettings.Margins.Top + _
                                                        PLIB.DefaultPageSettings.Margins.Bottom)

        'Variables para las Fonts
        Dim myFont As Font
        Dim myfont_10 As Font
        Dim myfont_grande As Font
        Dim myfont_mediano As Font
        Dim BlackBrush As New SolidBrush(Color.Black)
        Dim myBrush As Brush = Brushes.Black
        Dim myPen As Pen = New Pen(Color.Gray, 1)

        Dim drawFormat As New StringFormat(StringFormatFlags.FitBlackBox)

        ' Incremented before drawing, so the first page shows 1; it is reset to 0 only after the
        ' last row is printed.
        paginaPLIB = paginaPLIB + 1

        ' Comenzamos Formato de Letra
        myFont = Me.Font
        myfont_10 = New Font(Me.Font.FontFamily, 8, FontStyle.Bold, GraphicsUnit.Point)
        myfont_mediano = New Font(Me.Font.FontFamily, 12, FontStyle.Bold, GraphicsUnit.Point)
        myfont_grande = New Font(Me.Font.FontFamily, 14, FontStyle.Bold, GraphicsUnit.Point)

        ix = PLIB.DefaultPageSettings.Margins.Left
        iy = PLIB.DefaultPageSettings.Margins.Top


        Dim texto As String
        Dim text_width, text_height As Integer
        Dim textSize As SizeF
        Dim rect As Drawing.Rectangle
        'Definimos el Rectangulo de la Fila
        Dim layoutRect As RectangleF

        'Formateamos Letra lborrador
        If lborrador Then
            'Imprimimos Empresa
            If lempresa <> "" Then
                ' Company is cut to 35 characters and drawn at the top-left corner without moving
                ' iy, so title 1 and the page label share this line.
                texto = Strings.Left(lempresa, 35)
                textSize = e.Graphics.MeasureString(texto, myfont_mediano)
                textSize.Height = textSize.Height
                row_height = textSize.Height 'Altura Fila
                e.Graphics.DrawString(texto, myfont_mediano, BlackBrush, ix, iy)
                ix = PLIB.DefaultPageSettings.Margins.Left

            End If

            If ltitulo1 <> "" Then
                'Imprimimos Titulo 1
                texto = ltitulo1
                textSize = e.Graphics.MeasureString(texto, myfont_grande)
                textSize.Height = textSize.Height
                text_width = textSize.Width
                row_height = textSize.Height 'Altura Fila
                ' Centred on the full paper width, not on the printable width between the margins.
                e.Graphics.DrawString(texto, myfont_grande, BlackBrush, PaperWidth / 2 - (text_width / 2), iy)
            End If
            Dim page = "Pág : " & paginaPLIB
            text_width = page.Length
            texto = page


            textSize = e.Graphics.MeasureString(texto, myFont)
            textSize.Height = textSize.Height
            row_height = textSize.Height
            ' The x position uses the label's character count, not its measured width: "Pág : 3"
            ' has 7 characters, so x = PrintableWidth - 14.
            e.Graphics.DrawString(texto, myFont, BlackBrush, PrintableWidth - (text_width * 2), iy)
            ix = PLIB.DefaultPageSettings.Margins.Left
            ' Only here does the draft heading move down past the shared company/title/page line,
            ' by the page label's height plus two vspacing.
            iy = iy + row_height + vspacing * 2


            If ltitulo2 <> "" Then
                'Imprimimos Titulo 2
                texto = ltitulo2
                textSize = e.Graphics.MeasureString(texto, myFont)
                textSize.Height = textSize.Height
                text_width = textSize.Width
                row_height = textSize.Height
                e.Graphics.DrawString(texto, myFont, BlackBrush, PaperWidth / 2 - (text_width / 2), iy)
                ix = PLIB.DefaultPageSettings.Margins.Left
                iy = iy + row_height + vspacing
            End If
            If ltitulo3 <> "" Then
                'Imprimimos Titulo 3
                texto = ltitulo3
                textSize = e.Graphics.MeasureString(texto, myFont)
                textSize.Height = textSize.Height
                text_width = textSize.Width
                row_height = textSize.Height
                e.Graphics.DrawString(texto, myFont, BlackBrush, PaperWidth / 2 - (text_width / 2), iy)
                ix = PLIB.DefaultPageSettings.Margins.Left
                iy = iy + row_height + vspacing
            End If

        Else 'Si no es lborrador
            ' Non-draft pages print only titles 1 and 2, with no company, third title or page
            ' number.
            If ltitulo1 <> "" Then
                'Imprimimos Titulo 1
                texto = ltitulo1
                textSize = e.Graphics.MeasureString(texto, myfont_grande)
                textSize.Height = textSize.Height
                text_width = textSize.Width
                row_height = textSize.Height
                e.Graphics.DrawString(texto, myfont_grande, BlackBrush, PaperWidth / 2 - (text_width / 2), iy)
                ix = PLIB.DefaultPageSettings.Margins.Left
                iy = iy + row_height + vspacing * 2
            End If

            If ltitulo2 <> "" Then
                'Imprimimos Titulo 2
                texto = ltitulo2
                textSize = e.Graphics.MeasureString(texto, myFont)
                textSize.Height = textSize.Height
                text_width = textSize.Width
                row_height = textSize.Height
                e.Graphics.DrawString(texto, myFont, BlackBrush, PaperWidth / 2 - (text_width / 2), iy)
                ix = PLIB.DefaultPageSettings.Margins.Left
                iy = iy + row_height + vspacing
            End If
        End If

        ix = PLIB.DefaultPageSettings.Margins.Left
        i = 1
        'Llenamos Header
        For c = i To Columns.Count - 1
            texto = Columns.Item(c).Text
            ' Each column gets its share of the printable width in proportion to its screen width,
            ' truncated. Widths 100, 200, 100 (tw_total 400) on 1000 printable give 250, 500, 250;
            ' 150 of 400 on 1050 gives 393.75, which becomes 393.
            col_width = CInt(Decimal.Truncate(CDec(icol(c) * PrintableWidth / tw_total)))
            ' The header text is measured and drawn with two separate regular-weight copies of the
            ' control font, each disposed by its Using block.
            Using headerFont As New Font(Me.Font, FontStyle.Regular)
                textSize = e.Graphics.MeasureString(texto, headerFont)
            End Using
            textSize.Height = textSize.Height
            row_height = textSize.Height
            'Formato para las Cajas
            'Cajas de la Columna Codigo...
            rect = New Rectangle(ix, iy, col_width, row_height)
            layoutRect = New RectangleF(ix, iy, col_width, row_height)

            e.Graphics.DrawRectangle(myPen, rect)

            ' Shifts the text right by half the free space in the box, so a 60-wide label in a 250
            ' box starts 95 in.
            layoutRect = New RectangleF(ix + (col_width - textSize.Width) / 2, iy, col_width, row_height)
            'Centrado en Columna de Codigo

            Using headerFont As New Font(Me.Font, FontStyle.Regular)
                e.Graphics.DrawString(texto, headerFont, BlackBrush, layoutRect, drawFormat)
            End Using
            ix = ix + col_width

        Next c


        ' The header row height is taken from the last column's measured text.
        iy = iy + row_height

        Dim row_height_max, row_height_font, intpos, txt_height As Integer

        'Imprimimos el Detalle de los Documentos 
        intpos = iy - PLIB.DefaultPageSettings.Margins.Top

        row_height_max = 0
        ' Rows printed on earlier pages are skipped. filaPLIB is 0 on the first page.
        For item = filaPLIB To Items.Count - 1
            ' "Z" and "L" rows get a gray line across the printable width and are pushed down by a
            ' third of the last measured row height.
            If Items(item).SubItems.Item(0).Text = "Z" Or Items(item).SubItems.Item(0).Text = "L" Then
                e.Graphics.DrawLine(Pens.Gray, PLIB.DefaultPageSettings.Margins.Left, iy, PLIB.DefaultPageSettings.Margins.Left + PrintableWidth - 3, iy)
                iy = iy + row_height / 3
            End If

            ix = PLIB.DefaultPageSettings.Margins.Left
            row_height_max = 0
            ' Starts at subitem 1 to match the header loop, so cells line up with the header
            ' boxes.
            For subitem = i To Items(item).SubItems.Count - 1
                If subitem = 0 Then
                    texto = ""
                Else
                    ' Numeric text past subitem 6 is reformatted with culture group separators:
                    ' "1234.56" becomes "1,235" when ldecimales is False, and "1,234.56"
                    ' otherwise; zero always prints as "0".
                    If IsNumeric(Items.Item(item).SubItems.Item(subitem).Text) And subitem > 6 Then
                        If ldecimales = False Or CDec(Items.Item(item).SubItems.Item(subitem).Text) = 0 Then
                            texto = Format(CDec(Items.Item(item).SubItems.Item(subitem).Text), "#,##0")
                        Else
                            texto = Format(CDec(Items.Item(item).SubItems.Item(subitem).Text), "#,##0.00")
                        End If
                    Else
                        texto = Items.Item(item).SubItems.Item(subitem).Text
                    End If
                End If

                ' Uses the same proportional width as the header row, so each cell sits under its
                ' header box.
                col_width = CInt(Decimal.Truncate(CDec(icol(subitem) * PrintableWidth / tw_total)))
                myfont_10 = Items.Item(item).Font
                ' The text is measured wrapped to the column width and at most 100 high; half a
                ' vspacing is added, and the tallest cell sets the row's height.
                textSize = e.Graphics.MeasureString(texto, myfont_10, New SizeF(col_width, 100), drawFormat)
                textSize.Height = textSize.Height + vspacing / 2
                If textSize.Height > row_height_max Then row_height_max = textSize.Height
                row_height = textSize.Height


                ' drawFormat is shared, so the alignment set here also applies to the next cell's
                ' MeasureString call.
                Select Case Columns.Item(subitem).TextAlign
                    Case HorizontalAlignment.Center
                        drawFormat.Alignment = StringAlignment.Center
                    Case HorizontalAlignment.Left
                        drawFormat.Alignment = StringAlignment.Near
                    Case HorizontalAlignment.Right
                        drawFormat.Alignment = StringAlignment.Far
                End Select

                ' Rows marked "Z" or "L", or with "GL" in subitem 5, are drawn in a bold copy of
                ' the control font. This reads subitem 5, so every row needs at least six
                ' subitems.
                If Items.Item(item).SubItems.Item(0).Text = "Z" Or Items.Item(item).SubItems.Item(0).Text = "L" Or Items.Item(item).SubItems.Item(5).Text = "GL" Then
                    layoutRect = New RectangleF(ix, iy, col_width, row_height)
                    Using boldFont As New Font(Me.Font, FontStyle.Bold)
                        e.Graphics.DrawString(texto, boldFont, myBrush, layoutRect, drawFormat)
                    End Using
                    ix = ix + col_width
                Else
                    layoutRect = New RectangleF(ix, iy, col_width, row_height)
                    e.Graphics.DrawString(texto, myfont_10, myBrush, layoutRect, drawFormat)
                    ix = ix + col_width
                End If

            Next subitem

            ' Moves down by the tallest cell, so wrapped text in one column does not overlap the
            ' next row.
            iy = iy + row_height_max

            ' The check runs after the row is drawn, so a row may run past the limit. For a
            ' landscape height of 850 with a bottom margin of 50, the limit is 0.95 x 800 = 760.
            ' The next page then starts at item + 1.
            If iy > 0.95 * (PaperHeight - PLIB.DefaultPageSettings.Margins.Bottom) Or totalpage = True Then
                'Corte de Pagina
                ix = PLIB.DefaultPageSettings.Margins.Left
                e.HasMorePages = True
                filaPLIB = item + 1
                Exit Sub
            End If

        Next item


        ix = PLIB.DefaultPageSettings.Margins.Left
        ' Resetting here lets a later run, such as printing from the preview after viewing it,
        ' start again at the first row and page 1.
        e.HasMorePages = False
        filaPLIB = 0
        paginaPLIB = 0
        ix = PLIB.DefaultPageSettings.Margins.Left
        iy = PLIB.DefaultPageSettings.Margins.Top

    End Sub

    ''' <summary>
    ''' Stores the heading parameters in fields that PCOR_PrintPage reads, then takes the user
    ''' through page setup, the print dialog and the preview in that order; cancelling either dialog
    ''' stops before anything is shown.
    ''' </summary>
    Public Sub Print_COR(ByVal tipo As String, ByVal icono As Drawing.Icon, ByVal borrador As Boolean, ByVal Empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal sucursal As String, ByVal nro_dec As Integer)
        ' Read once per call; both page handlers use it to choose between whole-number and
        ' two-decimal formatting.
        ldecimales = OBJSCOREREPORT.Imprime_decimales()
        Dim result As DialogResult = DialogResult.OK

        lborrador = borrador
        lempresa = Empresa
        ltipo = tipo
        ltitulo1 = titulo1
        ltitulo2 = titulo2
        ltitulo3 = titulo3
        lsucursal = sucursal
        lnro_dec = nro_dec

        ' PCOR_PrintPage is bound to PCOR through Handles, so assigning a new document moves the
        ' handler to it, and each call starts from fresh default page settings.
        PCOR = New Drawing.Printing.PrintDocument()

        pSetup.PageSettings = PCOR.DefaultPageSettings
        ' Landscape is chosen before the dialog opens; the user can still change it.
        pSetup.PageSettings.Landscape = True

        'Imprimir en Centimetros
        If RegionInfo.CurrentRegion.IsMetric = True Then 'Imprimir en Centimetros
            ' Margins are always set in hundredths of an inch; which pair of constants is used
            ' depends on whether the current region uses metric units.
            pSetup.PageSettings.Margins.Top = TopBotMetrico
            pSetup.PageSettings.Margins.Bottom = TopBotMetrico
            pSetup.PageSettings.Margins.Left = LeftRightMetrico
            pSetup.PageSettings.Margins.Right = LeftRightMetrico
        Else 'Imprimir en Pulgadas
            pSetup.PageSettings.Margins.Top = TopBotPulgada
            pSetup.PageSettings.Margins.Bottom = TopBotPulgada
            pSetup.PageSettings.Margins.Left = LeftRightPulgada
            pSetup.PageSettings.Margins.Right = LeftRightPulgada
        End If

        ppview.Icon = icono

        ' Obtener Tamaño de Pagina y Config Impresion
        result = pSetup.ShowDialog()
        ' Imprimir 
        If result = DialogResult.OK Then
            ' Print to file, selection and page ranges are turned off, so the dialog only chooses
            ' a printer for the whole document.
            lpt.AllowPrintToFile = False
            lpt.AllowSelection = False
            lpt.AllowSomePages = False
            lpt.Document = PCOR
            result = lpt.ShowDialog()

            ' Vista Previa

            If result = DialogResult.OK Or result = DialogResult.Yes Then
                ' The preview draws the pages by calling PCOR_PrintPage until HasMorePages is
                ' False; it is shown only when the print dialog returns OK or Yes.
                ppview.Document = PCOR
                ppview.WindowState = FormWindowState.Maximized
                ppview.ShowDialog()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws one PCOR page in the same way as PLIB_PrintPage, with its own counters. Differences
    ''' are the branch sucursal heading, black 2-wide header boxes, an 8-point bold header font, and
    ''' column-specific number formatting.
    ''' </summary>
    Private Sub PCOR_PrintPage(ByVal sender As Object, _
     ByVal e As System.Drawing.Printing.PrintPageEventArgs) _
     Handles PCOR.PrintPage

        'inicializacion de variables
        Dim tw_total, c, i As Integer

        Dim icol(Columns.Count - 1) As Integer

        Dim totalpage As Boolean
        totalpage = False

        i = 1

        'Calculamos el tama| la tabla

        For c = i To Columns.Count - 1
            icol(c) = Columns.Item(c).Width
            tw_total = tw_total + icol(c)
        Next c

        Dim iy, col_width, row_height, PaperWidth, PaperHeight As Integer
        iy = PCOR.DefaultPageSettings.Margins.Top 'Posicion Vertical
        Dim ix As Integer = PCOR.DefaultPageSettings.Margins.Left 'Posicion Horizontal

        PaperWidth = PCOR.DefaultPageSettings.PaperSize.Width
        PaperHeight = PCOR.DefaultPageSettings.PaperSize.Height

        'Si esta en Landscape invertimos alto y ancho

        If PCOR.DefaultPageSettings.Landscape = True Then
            Dim y As Integer = PaperWidth
            PaperWidth = PaperHeight
            PaperHeight = y
        End If

        ' Tener en cuenta los margenes
        Dim PrintableWidth As Integer = PaperWidth - (PCOR.DefaultPageSettings.Margins.Left + _
            PCOR.DefaultPageSettings.Margins.Right)
        Dim PrintableHeight As Integer = PaperHeight - (PCOR.DefaultPageSettings.Margins.Top + _
            PCOR.DefaultPageSettings.Margins.Bottom)

        ' Variables para las Fonts
        Dim myFont As Font
        Dim myfont_10 As Font
        Dim myfont_grande As Font
        Dim myfont_mediano As Font
        Dim myfont_negrita As Font
        Dim BlackBrush As New SolidBrush(Color.Black)
        Dim myBrush As Brush = Brushes.Black
        Dim myPen As Pen = New Pen(Color.Black, 2)

        Dim drawFormat As New StringFormat(StringFormatFlags.FitBlackBox)

        paginaPCOR = paginaPCOR + 1

        ' Comenzamos Formato de Letra
        myFont = Me.Font
        ' myfont_negrita draws the header labels and the "Z"/"L" rows; myfont_10 is replaced per
        ' row by the row's own font.
        myfont_negrita = New Font(Me.Font.FontFamily, 8, FontStyle.Bold, GraphicsUnit.Point)
        myfont_10 = New Font(Me.Font.FontFamily, 10, FontStyle.Bold, GraphicsUnit.Point)
        myfont_mediano = New Font(Me.Font.FontFamily, 12, FontStyle.Bold, GraphicsUnit.Point)
        myfont_grande = New Font(Me.Font.FontFamily, 14, FontStyle.Bold, GraphicsUnit.Point)

        ix = PCOR.DefaultPageSettings.Margins.Left
        iy = PCOR.DefaultPageSettings.Margins.Top

        Dim texto As String
        Dim text_width, text_width_empresa, text_height As Integer
        Dim textSize As SizeF
        Dim rect As Drawing.Rectangle
        'Definimos el Rectangulo de la Fila
        Dim layoutRect As RectangleF

        'Formateamos Letra lborrador
        If lborrador Then
            'Imprimimos Empresa
            If lempresa <> "" Then
                ' Company is trimmed, measured at 14 pt but drawn at 10 pt bold. iy moves down
                ' only when it is longer than 35 characters, so shorter names share the line with
                ' title 1.
                texto = lempresa.Trim
                textSize = e.Graphics.MeasureString(texto, myfont_grande)
                textSize.Height = textSize.Height
                row_height = textSize.Height 'Altura Fila
                e.Graphics.DrawString(texto, myfont_10, BlackBrush, ix, iy)
                ix = PCOR.DefaultPageSettings.Margins.Left
                If lempresa.Trim.Length > 35 Then iy = iy + row_height + vspacing
            End If

            If ltitulo1 <> "" Then
                'Imprimimos Titulo 1
                text_width = ltitulo1.Length
                texto = ltitulo1
                textSize = e.Graphics.MeasureString(texto, myFont)
                textSize.Height = textSize.Height
                row_height = textSize.Height 'Altura Fila
                ' x is half the printable width less twice the character count: a 40-character
                ' title on 1000 starts at 500 - 80 = 420.
                e.Graphics.DrawString(texto, myfont_10, BlackBrush, PrintableWidth / 2 - (text_width * 2), iy)
                iy = iy + row_height + vspacing
            End If
            Dim page = "Pág : " & paginaPCOR
            text_width = page.Length
            texto = page

            textSize = e.Graphics.MeasureString(texto, myFont)
            textSize.Height = textSize.Height
            row_height = textSize.Height
            ' In this draft layout title 1 has already moved iy, so the page label gets its own
            ' line.
            e.Graphics.DrawString(texto, myFont, BlackBrush, PrintableWidth - (text_width * 2), iy)
            ix = PCOR.DefaultPageSettings.Margins.Left
            iy = iy + row_height + vspacing
            If ltitulo2 <> "" Then
                'Imprimimos Titulo 2
                text_width = ltitulo2.Length
                texto = ltitulo2
                textSize = e.Graphics.MeasureString(texto, myFont)
                textSize.Height = textSize.Height
                row_height = textSize.Height
                ' Titles 2 and 3 and the branch line start at half the printable width minus their
                ' character count.
                e.Graphics.DrawString(texto, myFont, BlackBrush, PrintableWidth / 2 - (text_width / 1), iy)
                ix = PCOR.DefaultPageSettings.Margins.Left
                iy = iy + row_height + vspacing
            End If
            If ltitulo3 <> "" Then
                'Imprimimos Titulo 3
                text_width = ltitulo3.Length
                texto = ltitulo3
                textSize = e.Graphics.MeasureString(texto, myFont)
                textSize.Height = textSize.Height
                row_height = textSize.Height
                e.Graphics.DrawString(texto, myFont, BlackBrush, PrintableWidth / 2 - (text_width / 1), iy)
                ix = PCOR.DefaultPageSettings.Margins.Left
                iy = iy + row_height + vspacing
            End If
            If lsucursal <> "" Then
                'Imprimimos Sucursal
                text_width = lsucursal.Length
                texto = lsucursal
                textSize = e.Graphics.MeasureString(texto, myFont)
                textSize.Height = textSize.Height
                row_height = textSize.Height
                e.Graphics.DrawString(texto, myFont, BlackBrush, PrintableWidth / 2 - (text_width / 1), iy)
                ix = PCOR.DefaultPageSettings.Margins.Left
                iy = iy + row_height + vspacing
            End If

        Else 'Si no es lborrador
            ' Non-draft pages print the titles and branch line, but no company and no page number.
            If ltitulo1 <> "" Then
                'Imprimimos Titulo 1
                text_width = ltitulo1.Length
                texto = ltitulo1
                textSize = e.Graphics.MeasureString(texto, myfont_grande)
                textSize.Height = textSize.Height
                row_height = textSize.Height
                e.Graphics.DrawString(texto, myfont_grande, BlackBrush, PrintableWidth / 2 - (text_width * 2), iy)
                ix = PCOR.DefaultPageSettings.Margins.Left
                iy = iy + row_height + vspacing * 2
            End If

            If ltitulo2 <> "" Then
                'Imprimimos Titulo 2
                text_width = ltitulo2.Length
                texto = ltitulo2
                textSize = e.Graphics.MeasureString(texto, myFont)
                textSize.Height = textSize.Height
                row_height = textSize.Height
                e.Graphics.DrawString(texto, myFont, BlackBrush, PrintableWidth / 2 - (text_width / 1), iy)
                ix = PCOR.DefaultPageSettings.Margins.Left
                iy = iy + row_height + vspacing
            End If
            If ltitulo3 <> "" Then
                'Imprimimos Titulo 3
                text_width = ltitulo3.Length
                texto = ltitulo3
                textSize = e.Graphics.MeasureString(texto, myFont)
                textSize.Height = textSize.Height
                row_height = textSize.Height
                e.Graphics.DrawString(texto, myFont, BlackBrush, PrintableWidth / 2 - (text_width / 1), iy)
                ix = PCOR.DefaultPageSettings.Margins.Left
                iy = iy + row_height + vspacing
            End If
            If lsucursal <> "" Then
                'Imprimimos Sucursal
                text_width = lsucursal.Length
                texto = lsucursal
                textSize = e.Graphics.MeasureString(texto, myFont)
                textSize.Height = textSize.Height
                row_height = textSize.Height
                e.Graphics.DrawString(texto, myFont, BlackBrush, PrintableWidth / 2 - (text_width / 1), iy)
                ix = PCOR.DefaultPageSettings.Margins.Left
                iy = iy + row_height + vspacing
            End If
        End If

        ix = PCOR.DefaultPageSettings.Margins.Left
        i = 1
        'Llenamos Header
        '----------------------------------------------------------------
        For c = i To Columns.Count - 1
            texto = Columns.Item(c).Text
            col_width = CInt(Decimal.Truncate(CDec(icol(c) * PrintableWidth / tw_total)))
            ' Header labels are measured and drawn in the 8-point bold font.
            textSize = e.Graphics.MeasureString(texto, myfont_negrita)
            textSize.Height = textSize.Height
            row_height = textSize.Height 'Altura Fila
            'Formato para las Cajas
            'Cajas de la Columna Codigo...
            rect = New Rectangle(ix, iy, col_width, row_height)
            layoutRect = New RectangleF(ix, iy, col_width, row_height)

            e.Graphics.DrawRectangle(myPen, rect)

            layoutRect = New RectangleF(ix + (col_width - textSize.Width) / 2, iy, col_width, row_height)
            'Centrado en Columna de Codigo

            e.Graphics.DrawString(texto, myfont_negrita, BlackBrush, layoutRect, drawFormat)
            ix = ix + col_width

        Next c


        iy = iy + row_height

        Dim row_height_max, row_height_font, intpos, txt_height As Integer

        'Imprimimos el Detalle de los Documentos 
        intpos = iy - PCOR.DefaultPageSettings.Margins.Top

        row_height_max = 0
        ' Rows already printed on earlier pages are skipped; filaPCOR is 0 on the first page.
        For item = filaPCOR To Items.Count - 1
            If Items(item).SubItems.Item(0).Text = "Z" Or Items(item).SubItems.Item(0).Text = "L" Then
                e.Graphics.DrawLine(Pens.Gray, PCOR.DefaultPageSettings.Margins.Left, iy, PCOR.DefaultPageSettings.Margins.Left + PrintableWidth - 3, iy)
                iy = iy + row_height / 3
            End If

            ix = PCOR.DefaultPageSettings.Margins.Left
            row_height_max = 0
            For subitem = i To Items(item).SubItems.Count - 1
                Select Case subitem
                    Case 0
                        texto = ""
                    ' Column 10 keeps its raw text when ltipo is "COR"; for any other type it is
                    ' formatted like the numeric columns.
                    Case 10
                        If ltipo = "COR" Then
                            texto = Items.Item(item).SubItems.Item(subitem).Text
                        Else
                            If IsNumeric(Items.Item(item).SubItems.Item(subitem).Text) Then
                                If ldecimales = False Or CDec(Items.Item(item).SubItems.Item(subitem).Text) = 0 Then
                                    texto = Format(CDec(Items.Item(item).SubItems.Item(subitem).Text), "#,##0")
                                Else
                                    texto = Format(CDec(Items.Item(item).SubItems.Item(subitem).Text), "#,##0.00")
                                End If
                            Else
                                texto = Items.Item(item).SubItems.Item(subitem).Text
                            End If
                        End If
                    Case Else
                        ' Here formatting applies to numeric text past subitem 3, using the same
                        ' whole-number or two-decimal rule as in PLIB.
                        If IsNumeric(Items.Item(item).SubItems.Item(subitem).Text) And subitem > 3 Then
                            If ldecimales = False Or CDec(Items.Item(item).SubItems.Item(subitem).Text) = 0 Then
                                texto = Format(CDec(Items.Item(item).SubItems.Item(subitem).Text), "#,##0")
                            Else
                                texto = Format(CDec(Items.Item(item).SubItems.Item(subitem).Text), "#,##0.00")
                            End If
                        Else
                            texto = Items.Item(item).SubItems.Item(subitem).Text
                        End If
                End Select

                ' If this line throws, for example when a row has more subitems than icol has
                ' slots, a message shows the error, the saved start row and the current row.
                ' col_width then keeps the previous cell's value.
                Try
                    col_width = CInt(Decimal.Truncate(CDec(icol(subitem) * PrintableWidth / tw_total)))
                Catch ex As Exception
                    MessageBox.Show(ex.Message & " " & filaPCOR & " " & item)
                End Try

                myfont_10 = Items.Item(item).Font
                textSize = e.Graphics.MeasureString(texto, myfont_10, New SizeF(col_width, 100), drawFormat)
                textSize.Height = textSize.Height + vspacing / 2
                If textSize.Height > row_height_max Then row_height_max = textSize.Height
                row_height = textSize.Height


                Select Case Columns.Item(subitem).TextAlign
                    Case HorizontalAlignment.Center
                        drawFormat.Alignment = StringAlignment.Center
                    Case HorizontalAlignment.Left
                        drawFormat.Alignment = StringAlignment.Near
                    Case HorizontalAlignment.Right
                        drawFormat.Alignment = StringAlignment.Far
                End Select


                ' Only "Z" and "L" rows are drawn bold here, using myfont_negrita.
                If Items.Item(item).SubItems.Item(0).Text = "Z" Or Items.Item(item).SubItems.Item(0).Text = "L" Then
                    layoutRect = New RectangleF(ix, iy, col_width, row_height)
                    e.Graphics.DrawString(texto, myfont_negrita, myBrush, layoutRect, drawFormat)
                    ix = ix + col_width
                Else
                    layoutRect = New RectangleF(ix, iy, col_width, row_height)
                    e.Graphics.DrawString(texto, myfont_10, myBrush, layoutRect, drawFormat)
                    ix = ix + col_width
                End If

            Next subitem

            iy = iy + row_height_max
            ' Same page break rule as PLIB: after the row is drawn, if iy passes 95% of the bottom
            ' margin line, the page ends and the next one resumes at item + 1.
            If iy > 0.95 * (PaperHeight - PCOR.DefaultPageSettings.Margins.Bottom) Or totalpage = True Then
                'Corte de Pagina
                ix = PCOR.DefaultPageSettings.Margins.Left
                e.HasMorePages = True
                filaPCOR = item + 1
                Exit Sub
            End If

        Next item


        ix = PCOR.DefaultPageSettings.Margins.Left
        ' Resetting both counters lets a later print from the preview start again at row 0 and
        ' page 1.
        e.HasMorePages = False
        filaPCOR = 0
        paginaPCOR = 0
        ix = PCOR.DefaultPageSettings.Margins.Left
        iy = PCOR.DefaultPageSettings.Margins.Top

    End Sub

End Class
