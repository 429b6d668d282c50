' Prints the list's rows as a paged, bordered table with report titles, page numbers and number
' formats that depend on the report type. Print_LVXB copies its arguments into the l-prefixed
' fields and builds a landscape PrintDocument with margins chosen by region. It then shows font,
' page setup and printer dialogs in turn, stops as soon as one is not confirmed, and finally opens
' a maximized preview. PB_PrintPage draws one page per PrintPage event from those fields, scaling
' column widths to the printable width and resuming at filaPB. When a page fills it asks for
' another page; after the last row it resets its counters so the next run starts over.
Option Explicit On
Imports System.Data.SqlClient
Imports System.Globalization

Partial Public Class PlistView
    Inherits System.Windows.Forms.ListView

#Region "Definiciones"

    ''' <summary>
    ''' filaPB is the next item index to print and paginaPB the last page number printed. Both
    ''' persist between PrintPage calls so each page resumes where the previous one stopped.
    ''' </summary>
    Private filaPB As Integer
    Private paginaPB As Integer

#End Region
    ''' <summary>
    ''' Draws one page. A page has a title block, a header row of boxed column captions, and then
    ''' data rows from filaPB on until the page is full or the rows run out. Column widths are
    ''' proportional shares of the printable width. The first subitem of each row acts as a marker
    ''' ("Z", "S", "SI", "SF", "M", "5") that picks separators, bold text and number formats.
    ''' </summary>
    Private Sub PB_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PB.PrintPage
        'printpage  (vista de impresion)

        Dim ancho As Integer
        Dim icolbase As Integer
        Dim w(Columns.Count - 1) As Integer
        Dim ws As Integer ' Width Sum
        Dim wc As Integer ' Width Column
        Dim FormatoNum As String
        Dim i As Integer
        Dim hb As Integer
        Dim ltra As Boolean = False
        Dim ipr As Integer


        ' For type "CER" column 0 is printed. For every other type column 0 is skipped, and it is
        ' also left out of the width sum.
        If ltipo = "CER" Then
            icolbase = 0
        Else
            icolbase = 1
        End If

        ' ws only sums the printed columns, so their scaled widths fill the whole printable width.
        ' Example: widths 100, 200, 100 give ws = 400.
        For i = icolbase To Columns.Count - 1
            w(i) = Columns(i).Width
            ws = ws + w(i)
        Next i

        ' Values outside 0 to 6 match no case and leave FormatoNum unset. Example: lnro_dec = 2
        ' turns 1234.5 into "1,234.50".
        Select Case lnro_dec
            Case 0
                FormatoNum = "#,##0"

            Case 1
                FormatoNum = "#,##0.0"

            Case 2
                FormatoNum = "#,##0.00"

            Case 3
                FormatoNum = "#,##0.000"

            Case 4
                FormatoNum = "#,##0.0000"

            Case 5
                FormatoNum = "#,##0.00000"

            Case 6
                FormatoNum = "#,##0.000000"

        End Select

        Dim m_i, m_s, P_r, P_b, w_utl, h_utl, bp As Integer
        Dim tmp As Integer
        m_i = PB.DefaultPageSettings.Margins.Left    '  Margen izquierdo
        m_s = PB.DefaultPageSettings.Margins.Top    '  Margen Superior
        P_r = PB.DefaultPageSettings.PaperSize.Width ' Ancho del papel
        P_b = PB.DefaultPageSettings.PaperSize.Height ' Altura del papel
        ' Paper sizes are given for portrait, so landscape swaps width and height. Example: an 850
        ' x 1100 sheet becomes P_r = 1100, P_b = 850.
        If PB.DefaultPageSettings.Landscape = True Then
            tmp = P_r
            P_r = P_b
            P_b = tmp
        End If
        ' Printable area in the same units as the margins. Example: 1100 wide with 50 on each side
        ' gives w_utl = 1000.
        w_utl = P_r - (PB.DefaultPageSettings.Margins.Left + PB.DefaultPageSettings.Margins.Right)
        h_utl = P_b - (PB.DefaultPageSettings.Margins.Top + PB.DefaultPageSettings.Margins.Bottom)

        '*Declaraciones de fuentes par impresión
        Dim lFontStd, lFontStr, lFontStrB, lFontTit, lFontTitPie, lFontMinN As Font
        lFontStd = Me.Font
        ' New fonts are made for every page and handed to LiberarRecursos at both exits. lFontStd
        ' is Me.Font itself, so it is not in that list.
        lFontStr = New Font(Me.Font.FontFamily, 8, FontStyle.Regular, GraphicsUnit.Point)
        lFontStrB = New Font(Me.Font.FontFamily, 8, FontStyle.Bold, GraphicsUnit.Point)
        lFontTit = New Font(Me.Font.FontFamily, 14, FontStyle.Bold, GraphicsUnit.Point)
        lFontTitPie = New Font(Me.Font.FontFamily, 12, FontStyle.Bold, GraphicsUnit.Point)
        Dim lFontCelB As New Font(Me.Font, FontStyle.Bold)
        Dim lFontCelR As New Font(Me.Font, FontStyle.Regular)
        Dim sbrush As New SolidBrush(Color.Black)
        Dim Brush1 As Brush = Brushes.Black
        Dim pen1 As New Pen(Color.Black, 2.0F)
        Dim format1 As New StringFormat(StringFormatFlags.FitBlackBox)

        Dim lsf As Integer

        Dim txt_head As String
        Dim txtcol As String

        '*Imprime encabezado de página 
        paginaPB = paginaPB + 1

        m_i = PB.DefaultPageSettings.Margins.Left    '  Margen izquierdo
        m_s = PB.DefaultPageSettings.Margins.Top    '  Margen Superior

        ' Draft mode prints the company name, title, page number and up to three subtitles.
        ' Otherwise only the first two titles are printed and no page number appears.
        If lborrador = True Then	    '*Si no se Ejecuta Proceso completo genera Borrador
            If lempresa = "" Then
            Else
                txt_head = lempresa.Trim
                Dim msjX As SizeF = e.Graphics.MeasureString(txt_head, lFontTitPie)
                msjX.Height = msjX.Height
                hb = msjX.Height
                e.Graphics.DrawString(txt_head, lFontTitPie, sbrush, m_i, m_s)
                m_i = PB.DefaultPageSettings.Margins.Left
                ' The company line moves the cursor down only when the name is longer than 35
                ' characters; a shorter name shares its line with the main title.
                If lempresa.Trim.Length > 35 Then
                    m_s = m_s + hb + vspacing
                End If
            End If


            If ltitulo1 = "" Then
            Else
                lsf = ltitulo1.Length
                txt_head = ltitulo1
                Dim msjX As SizeF = e.Graphics.MeasureString(txt_head, lFontTit)
                msjX.Height = msjX.Height
                hb = msjX.Height
                ' Rough centering by character count, not by measured width. Example: a
                ' 20-character title with w_utl = 1000 starts at 500 - 40 = 460.
                e.Graphics.DrawString(txt_head, lFontTit, sbrush, w_utl / 2 - (lsf * 2), m_s)

            End If


            Dim txt_pag As String = "Pág : " & paginaPB
            lsf = txt_pag.Length
            txt_head = txt_pag
            Dim msjY As SizeF = e.Graphics.MeasureString(txt_head, lFontStd)
            msjY.Height = msjY.Height
            hb = msjY.Height
            ' Placed near the right edge from its length. Example: "Pág : 3" (7 characters) starts
            ' at 1000 - 14 = 986.
            e.Graphics.DrawString(txt_head, lFontStd, sbrush, w_utl - (lsf * 2), m_s)
            m_i = PB.DefaultPageSettings.Margins.Left
            m_s = m_s + hb + vspacing * 2

            If ltitulo2 = "" Then
            Else
                lsf = ltitulo2.Length
                txt_head = ltitulo2
                Dim msjX As SizeF = e.Graphics.MeasureString(txt_head, lFontStr)
                msjX.Height = msjX.Height
                hb = msjX.Height
                e.Graphics.DrawString(txt_head, lFontStr, sbrush, w_utl / 2 - (lsf), m_s)
                m_i = PB.DefaultPageSettings.Margins.Left
                m_s = m_s + hb + vspacing
            End If


            If ltitulo3 = "" Then
            Else
                lsf = ltitulo3.Length
                txt_head = ltitulo3
                Dim msjX As SizeF = e.Graphics.MeasureString(txt_head, lFontStr)
                msjX.Height = msjX.Height
                hb = msjX.Height
                e.Graphics.DrawString(txt_head, lFontStr, sbrush, w_utl / 2 - (lsf), m_s)
                m_i = PB.DefaultPageSettings.Margins.Left
                m_s = m_s + hb + vspacing
            End If

        Else

            '*******CAMBIO DE TITULO******

            If ltitulo1 = "" Then
            Else
                lsf = ltitulo1.Length
                txt_head = ltitulo1
                Dim msjX As SizeF = e.Graphics.MeasureString(txt_head, lFontTit)
                msjX.Height = msjX.Height
                hb = msjX.Height
                e.Graphics.DrawString(txt_head, lFontTit, sbrush, w_utl / 2 - (lsf * 2), m_s)
                m_i = PB.DefaultPageSettings.Margins.Left
                m_s = m_s + hb + vspacing * 2
            End If


            If ltitulo2 = "" Then
            Else
                lsf = ltitulo2.Length
                txt_head = ltitulo2
                Dim msjX As SizeF = e.Graphics.MeasureString(txt_head, lFontStr)
                msjX.Height = msjX.Height
                hb = msjX.Height
                e.Graphics.DrawString(txt_head, lFontStr, sbrush, w_utl / 2 - (lsf), m_s)
                m_i = PB.DefaultPageSettings.Margins.Left
                m_s = m_s + hb + vspacing
            End If
        End If


        m_i = PB.DefaultPageSettings.Margins.Left
        If ltipo = "CER" Then
            icolbase = 0
        Else
            icolbase = 1
        End If
        ' Header row. Each caption gets a bordered box whose width is its column's share of w_utl,
        ' and the boxes are laid out left to right from the left margin.
        For j As Integer = icolbase To Columns.Count - 1
            txtcol = Columns(j).Text
            ' Example: w = 200 of ws = 400 with w_utl = 1000 gives a 500-wide column. Truncation
            ' can leave a few units unused at the right edge.
            ancho = Convert.ToInt32(Decimal.Truncate((w(j) * w_utl) / ws))
            Dim msjX As SizeF = e.Graphics.MeasureString(txtcol, lFontCelB)
            msjX.Height = msjX.Height
            hb = msjX.Height
            Dim titulo As New Rectangle(m_i, m_s, ancho, hb)
            Dim titulo1 As New RectangleF(m_i, m_s, ancho, hb)
            e.Graphics.DrawRectangle(pen1, titulo)
            ' Centers the caption inside its box by hand. Example: box 250, text 90 wide gives an
            ' x offset of 80.
            titulo1 = New RectangleF(((m_i) + ((ancho - msjX.Width) / 2)), m_s, ancho, hb)
            e.Graphics.DrawString(txtcol, lFontCelB, sbrush, titulo1, format1)
            m_i = m_i + ancho

        Next

        ' hb still holds the height of the last caption. For types other than "CER" every data row
        ' later advances by this same amount.
        m_s = m_s + hb

        bp = m_s - PB.DefaultPageSettings.Margins.Top
        ' Small gap between the header boxes and the first data row.
        m_s = m_s + 3

        '-----------------------------------------------
        Dim renglon As Integer
        Dim icol As Integer

        ipr = 0

        ' Starts at filaPB, so a later page continues right after the last row printed on the
        ' previous page.
        For k = filaPB To Items.Count - 1


            ' Total rows ("Z", "SF") get a gray rule above them and an extra half-row of space.
            If (Items(k).SubItems(0).Text = "Z" Or Items(k).SubItems(0).Text = "SF") Then
                e.Graphics.DrawLine(Pens.Gray, PB.DefaultPageSettings.Margins.Left, m_s, PB.DefaultPageSettings.Margins.Left + w_utl - 3, m_s)
                m_s = m_s + (hb / 2)
            End If

            m_i = PB.DefaultPageSettings.Margins.Left
            ipr = 0


            ' Loops over the row's subitems, not the header columns. Each subitem index must also
            ' be a valid index into w and Columns.
            For icol = icolbase To (Items(k).SubItems.Count - 1)
                If ltipo <> "KAR" Then

                    If ltipo = "CER" Then

                        txtcol = Items(k).SubItems(icol).Text

                        If Items(k).SubItems(0).Text = "Z" And icol = 0 Then
                            txtcol = ""
                        End If

                    Else

                        Select Case icol

                            Case 0
                                txtcol = ""

                                'mueve en blanco primera columna

                            Case 1 To 2
                                txtcol = Items(k).SubItems(icol).Text


                            Case Else

                                ' For "COR"/"INC", rows that are neither "Z" nor "5" print every
                                ' column from 2 on as raw text. Only those two markers reach the
                                ' numeric formatting below.
                                If (ltipo = "COR" Or ltipo = "INC") And (Items(k).SubItems(0).Text <> "Z" And Items(k).SubItems(0).Text <> "5") Then 'corrección monetaria

                                    txtcol = Items(k).SubItems(icol).Text

                                Else  'Media Pag , totd,k , k1, ord,s1,s2

                                    If (ltipo = "ZFAC") Then

                                        If (icol = 4) Then
                                            txtcol = Format(CDec(Items(k).SubItems(icol).Text), "#,##0.00")

                                        Else
                                            txtcol = Items(k).SubItems(icol).Text
                                        End If

                                    Else
                                        ' Reached for "COR"/"INC" only with marker "5". Column 6
                                        ' stays text, columns 4 and 7 get two decimals, and the
                                        ' rest are rounded to integers.
                                        If (ltipo = "COR" Or ltipo = "INC") And (Items(k).SubItems(0).Text <> "Z") Then 'corrección monetaria

                                            Select Case icol

                                                Case 6
                                                    txtcol = Items(k).SubItems(icol).Text

                                                Case 4, 7
                                                    txtcol = Format(CDec(Items(k).SubItems(icol).Text), "#,##0.00")

                                                Case Else

                                                    txtcol = Format(CLng(Items(k).SubItems(icol).Text), "#,##0")


                                            End Select


                                        Else
                                            ' Non-numeric text prints unchanged. "S" rows always
                                            ' show zero as "0".
                                            If IsNumeric(Items(k).SubItems(icol).Text) Then
                                                If Items(k).SubItems(0).Text = "S" Then

                                                    If Not ldecimales Then
                                                        txtcol = Format(CLng(Items(k).SubItems(icol).Text), "#,##0")
                                                    Else
                                                        txtcol = Format(CDec(Items(k).SubItems(icol).Text), FormatoNum)
                                                    End If


                                                Else
                                                    If Not ldecimales Then
                                                        ' "#,###" has no zero placeholder, so a zero value
                                                        ' prints as an empty cell.
                                                        txtcol = Format(CLng(Items(k).SubItems(icol).Text), "#,###")


                                                    Else

                                                        ' Zeros, and column 4 of "DIA" reports, use optional
                                                        ' digits so zero stays blank instead of showing
                                                        ' padded decimals.
                                                        If (CDec(Items(k).SubItems(icol).Text) = 0) Or (ltipo = "DIA" And icol = 4) Then
                                                            txtcol = Format(CDec(Items(k).SubItems(icol).Text), "#,###.##")
                                                        Else
                                                            txtcol = Format(CDec(Items(k).SubItems(icol).Text), FormatoNum)
                                                        End If

                                                    End If

                                                End If
                                            Else
                                                txtcol = Items(k).SubItems(icol).Text

                                            End If
                                        End If

                                    End If


                                End If

                        End Select

                    End If
                Else

                    'KARDEX

                    '*Impresión del renglón de Detalle del Comprobante
                    Select Case icol
                        ' Kardex layout. Each column index has a fixed format; column 0 is not
                        ' present there because icolbase is 1 for this type.
                        Case 0
                            txtcol = ""

                        Case 1 To 7
                            txtcol = Items(k).SubItems(icol).Text

                        Case 8
                            ' Limits this text column to its first 30 characters.
                            txtcol = Mid(Items(k).SubItems(icol).Text, 1, 30)

                        Case 9
                            ' Balance and total rows may hold labels in this column, so they print
                            ' as raw text; movement rows are converted to two decimals.
                            If Items(k).SubItems(0).Text = "S" Or Items(k).SubItems(0).Text = "SI" Or Items(k).SubItems(0).Text = "SF" Or Items(k).SubItems(0).Text = "Z" Then
                                txtcol = Items(k).SubItems(icol).Text
                            Else
                                txtcol = Format(CDec(Items(k).SubItems(icol).Text), "#,##0.00")

                            End If

                        Case 10
                            ' Only "M" rows are numeric in column 10 and get two decimals.
                            If (Items(k).SubItems(0).Text = "M") Then
                                txtcol = Format(CDec(Items(k).SubItems(icol).Text), "#,##0.00")
                            Else
                                txtcol = Items(k).SubItems(icol).Text
                            End If

                        Case 11
                            txtcol = Format(CDec(Items(k).SubItems(icol).Text), "#,##0")
                        Case 12, 13
                            If Items(k).SubItems(0).Text = "Z" Then
                                txtcol = Items(k).SubItems(icol).Text
                            Else
                                txtcol = Format(CDec(Items(k).SubItems(icol).Text), "#,##0.00")
                            End If

                        Case Else
                            '*Aplica formato numérico al campo



                            If IsNumeric(Items(k).SubItems(icol).Text) Then
                                ' For balance rows ("S", "SI", "SF") zero prints as "0"; other
                                ' rows follow the blank-zero rule below.
                                If Items(k).SubItems(0).Text = "S" Or Items(k).SubItems(0).Text = "SI" Or Items(k).SubItems(0).Text = "SF" Then

                                    If Not ldecimales Then
                                        txtcol = Format(CLng(Items(k).SubItems(icol).Text), "#,##0")
                                    Else
                                        txtcol = Format(CDec(Items(k).SubItems(icol).Text), "#,##0.00")
                                    End If

                                Else
                                    If Not ldecimales Then
                                        txtcol = Format(CLng(Items(k).SubItems(icol).Text), "#,###")
                                    Else

                                        If CDec(Items(k).SubItems(icol).Text) = 0 Then
                                            txtcol = Format(CDec(Items(k).SubItems(icol).Text), "#,###.##")
                                        Else
                                            txtcol = Format(CDec(Items(k).SubItems(icol).Text), "#,##0.00")
                                        End If

                                    End If
                                End If
                            Else
                                txtcol = Items(k).SubItems(icol).Text
                            End If
                    End Select
                End If

                Try
                    ' The catch only shows a message, so ancho keeps its value from the previous
                    ' column.
                    ancho = Convert.ToInt32(Decimal.Truncate((w(icol) * w_utl) / ws))
                Catch ex As Exception
                    MessageBox.Show(ex.Message & " " & filaPB & " " & k)
                End Try

                lFontMinN = Items(k).Font
                Dim msjX As SizeF
                ' Measures wrapped text within the column width (up to 100 high). This lets a
                ' "CER" row grow to fit its tallest cell.
                Dim cajanuevo As New SizeF(ancho, 100)

                msjX = e.Graphics.MeasureString(txtcol, lFontMinN, cajanuevo, format1)
                msjX.Height = msjX.Height + (vspacing / 2)
                If ltipo = "CER" Then
                    hb = msjX.Height
                End If
                ' ipr tracks the tallest cell in the row; it is reset to 0 before each row.
                If msjX.Height > ipr Then
                    ipr = msjX.Height
                End If
                ' format1 is shared by all cells, so each cell sets the alignment of its column
                ' before it is drawn.
                Select Case Columns(icol).TextAlign
                    Case HorizontalAlignment.Center
                        format1.Alignment = StringAlignment.Center
                    Case HorizontalAlignment.Left
                        format1.Alignment = StringAlignment.Near
                    Case HorizontalAlignment.Right
                        format1.Alignment = StringAlignment.Far
                End Select

                ' Total, subtotal and balance rows are drawn in bold; all others in regular
                ' weight.
                If Items(k).SubItems(0).Text = "Z" Or Items(k).SubItems(0).Text = "S" Or Items(k).SubItems(0).Text = "SF" Or Items(k).SubItems(0).Text = "SI" Then
                    Dim msjZ As New RectangleF(m_i, m_s, ancho, hb)
                    e.Graphics.DrawString(txtcol, lFontCelB, sbrush, msjZ, format1)
                    m_i = m_i + ancho
                Else
                    Dim msjZ As New RectangleF(m_i, m_s, ancho, hb)
                    e.Graphics.DrawString(txtcol, lFontCelR, sbrush, msjZ, format1)
                    m_i = m_i + ancho
                End If

            Next   'columna en impresión


            ' "CER" rows advance by their tallest wrapped cell. Other types keep the fixed header
            ' height.
            If ltipo = "CER" Then
                hb = ipr
            End If
            m_s = m_s + hb   'salta otro renglon


            ' A final-balance row ("SF") also gets a gray rule under it, plus half a row of space.
            If Items(k).SubItems(0).Text = "SF" Then
                e.Graphics.DrawLine(Pens.Gray, PB.DefaultPageSettings.Margins.Left, m_s, PB.DefaultPageSettings.Margins.Left + w_utl - 5, m_s)
                m_s = m_s + (hb / 2)
            End If

            ' Breaks the page once the cursor passes 95% of the usable bottom. Example: P_b = 850
            ' with a bottom margin of 50 gives a limit of 760. filaPB then points at the next
            ' unprinted row.
            If m_s > (0.95 * (P_b - PB.DefaultPageSettings.Margins.Bottom)) Or ltra Then
                m_i = PB.DefaultPageSettings.Margins.Left
                e.HasMorePages = True
                filaPB = k + 1
                LiberarRecursos(lFontStr, lFontStrB, lFontTit, lFontTitPie, lFontCelB, lFontCelR, sbrush, pen1, format1)
                Exit Sub
            End If
        Next 'renglon en impresión

        m_i = PB.DefaultPageSettings.Margins.Left

        ' All rows are printed. filaPB and paginaPB go back to 0 so the next preview or print starts
        ' again at row 0, page 1.
        e.HasMorePages = False
        ' Only reached after the last row, so a finished print leaves no leftover position for the
        ' next run.
        filaPB = 0
        paginaPB = 0
        m_i = PB.DefaultPageSettings.Margins.Left
        m_s = PB.DefaultPageSettings.Margins.Top    '  Margen Superior
        LiberarRecursos(lFontStr, lFontStrB, lFontTit, lFontTitPie, lFontCelB, lFontCelR, sbrush, pen1, format1)

    End Sub ' del PB_Printpage


#Region "Manejo de impresión vía ListView"

    ''' <summary>
    ''' Entry point for printing. Its arguments become the l-prefixed fields read while pages are
    ''' drawn. Each of the three dialogs must return OK, or the method returns before the preview
    ''' opens.
    ''' </summary>
    Public Sub Print_LVXB(ByVal tipo As String, ByVal icono As Icon, ByVal borrador As Boolean, ByVal Empresa As String, _
                          ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)


        '-----------------------
        '  para impresion inicio
        '-----------------------

        ldecimales = OBJSCOREREPORT.Imprime_decimales
        ' The decimals flag read here controls whether numeric cells print with decimals or
        ' rounded to integers.
        lIndicador = OBJSCOREREPORT.Imprime_Indicador

        lborrador = borrador
        lempresa = Empresa
        ltipo = tipo
        ltitulo1 = titulo1
        ltitulo2 = titulo2
        ltitulo3 = titulo3
        lnro_dec = nro_dec

        ' A fresh PrintDocument on every call, so no earlier print job's settings carry over.
        PL = New System.Drawing.Printing.PrintDocument

        pSetup.PageSettings = PL.DefaultPageSettings
        ' Landscape and margins are set before the page setup dialog, so the user sees these as
        ' the starting values.
        pSetup.PageSettings.Landscape = True

        ' Chooses between the metric and inch margin constants based on the current region.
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

        Dim rdr As System.Windows.Forms.DialogResult

        ' The font dialog comes first because its font becomes the list's font, which the page
        ' handler uses for rows and captions.
        rdr = pFontSetup.ShowDialog()

        If rdr <> System.Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        Me.Font = pFontSetup.Font

        rdr = pSetup.ShowDialog()

        If rdr <> System.Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        ' Printing to file, selection and page ranges are turned off. Pages are always produced
        ' from the first row in order.
        lpt.AllowPrintToFile = False
        lpt.AllowSelection = False
        lpt.AllowSomePages = False

        lpt.Document = PL

        rdr = lpt.ShowDialog()

        If rdr <> System.Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        ppview.Document = PL
        ppview.WindowState = FormWindowState.Maximized


        ' Modal preview window; it opens only after all three dialogs were confirmed.
        ppview.ShowDialog()


    End Sub 'fin impresión

#End Region

End Class
