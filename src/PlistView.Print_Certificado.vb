' Prints the list view's rows as a paged grid and drives the print job that produces it.
' Print_Certificado copies its arguments into class fields, sets region-based margins, and shows a
' page setup dialog and then a print dialog. It then either opens a maximized preview or prints at
' once. PL_PrintPage draws one page per call, and its Static variables carry the next row, the
' page count, the current group key (Guia) and the summary flag from one page to the next. Rows
' are grouped by the text of their first subitem, and a change of key ends the page. After the
' last page the handler resets these statics so that a later job starts again at row 0, page 1.
Imports System.Drawing.Printing
Partial Public Class PlistView
    Inherits System.Windows.Forms.ListView
    ''' <summary>
    ''' Draws the titles, then a boxed header row with one cell per column, then data rows starting
    ''' at CurrentRow until the page is nearly full or the group key changes. It sets e.HasMorePages
    ''' to True in either case unless the list has run out of rows.
    ''' </summary>
    Private Sub PL_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs) Handles PL.PrintPage
        ' Static locals keep their values between PrintPage calls, and this is the only way the
        ' handler knows where the previous page stopped.
        Static BorradorV As Boolean = False
        Static CurrentRow As Integer
        Static CurrentPage As Integer
        Static ColV As Boolean = False
        Static Resumen As Boolean = False
        Static Guia As String = Items(0).SubItems.Item(0).Text
        Static RowData As String = Items(0).SubItems.Item(0).Text
        Dim p As Integer
        ' Sized Columns.Count - 1, so ColWidth(p) lines up with Columns(p).
        Dim ColWidth(Columns.Count - 1) As Integer
        Dim GuiaTitle As Boolean = False
        Dim TotalWidth As Integer = 0
        Dim XMargin As Integer
        Dim YMargin As Integer
        Dim BottomLine As Integer
        Dim nl As Integer
        Dim cRowAnt As Integer
        Dim cRowAct As Integer
        Dim i As Integer
        Dim tmp As Integer
        Dim PaperWidth As Integer
        Dim PaperHeight As Integer
        Dim PrintableWidth As Integer
        Dim PrintableHeight As Integer
        Dim DataCell As Rectangle
        Dim DataCellF As RectangleF
        Dim DataCellWidth As Integer
        Dim Txt As String
        Dim FTitle As Font
        Dim FSubTitle As Font
        Dim FSmall As Font
        Dim FSmallBold As Font
        Dim FMyDataGrid As Font
        Dim FBold As Font
        Dim brush As SolidBrush
        Dim myBrush As Brush
        Dim myPen As Pen
        Dim strFormat As StringFormat
        Dim TextWidth As Integer
        Dim NPage As String
        Dim TextHeight As Integer
        Dim SizeF As SizeF

        Dim i1 As Integer
        Dim RowMaxHeight As Integer
        Dim colFormat As Integer
        Dim NumReg As Integer

        'loop para setear los anchos de las columnas
        'segun los anchos relativos definidos en
        'la propiedad de cada columna del listview
        For p = 0 To Columns.Count - 1
            ' Stores the on-screen pixel width of each column. Every cell width below is this
            ' width's share of TotalWidth, scaled to the printable width.
            ColWidth(p) = Columns(p).Width
            TotalWidth = TotalWidth + ColWidth(p)
        Next

        'obtener propiedades e inicializacion del
        'objeto PrintDocument y crear el objeto PageSetup.
        'los valores ingresados se pueden obtener
        'del PageSetupDialog
        XMargin = PL.DefaultPageSettings.Margins.Left
        YMargin = PL.DefaultPageSettings.Margins.Top
        PaperWidth = PL.DefaultPageSettings.PaperSize.Width
        PaperHeight = PL.DefaultPageSettings.PaperSize.Height
        ' Paper sizes are given portrait-oriented, so landscape swaps width and height before the
        ' printable area is computed.
        If PL.DefaultPageSettings.Landscape Then
            tmp = PaperWidth
            PaperWidth = PaperHeight
            PaperHeight = tmp
        End If
        ' Printable area is the paper minus both margins. For example, 850 wide with 100 side
        ' margins gives a PrintableWidth of 650.
        PrintableWidth =
        PaperWidth - (PL.DefaultPageSettings.Margins.Left + PL.DefaultPageSettings.Margins.Right)
        PrintableHeight =
        PaperHeight - (PL.DefaultPageSettings.Margins.Top + PL.DefaultPageSettings.Margins.Bottom)

        'Definir Fuentes del texto dentro del DrawGrid
        FTitle = Font
        FSubTitle = New Font(Font.FontFamily, 8, FontStyle.Regular, GraphicsUnit.Point)
        FSmall = New Font(Font.FontFamily, 10, FontStyle.Bold, GraphicsUnit.Point)
        FSmallBold = New Font(Font.FontFamily, 10, FontStyle.Bold, GraphicsUnit.Point)
        brush = New SolidBrush(Color.Black)
        myBrush = Brushes.Black
        myPen = New Pen(Color.Black, 2)
        strFormat = New StringFormat(StringFormatFlags.FitBlackBox)
        FBold = New Font(Font, FontStyle.Bold)

        ' Incremented before the page number is drawn, so the first page shows 1. It is reset to 0
        ' only after the final page.
        CurrentPage = CurrentPage + 1
        XMargin = PL.DefaultPageSettings.Margins.Left
        YMargin = PL.DefaultPageSettings.Margins.Top

        'dibujar titulo, subtitulo, número de pagina
        If lborrador = True Then

            ' In this branch the company name is drawn at the top-left margin. YMargin moves down
            ' only when the trimmed name is longer than 35 characters, so a shorter name shares
            ' its line with the centered title and the page number.
            If lempresa <> "" Then

                Txt = lempresa.Trim
                SizeF = e.Graphics.MeasureString(Txt, FSmallBold)
                SizeF.Height = SizeF.Height
                TextHeight = SizeF.Height

                e.Graphics.DrawString(Txt,
                FSmallBold, brush, XMargin, YMargin)
                XMargin = PL.DefaultPageSettings.Margins.Left

                ' The 35-character test counts characters. It does not measure the drawn width.
                If lempresa.Trim.Length > 35 Then
                    YMargin = YMargin + TextHeight + vspacing
                End If

            End If

            If ltitulo1 <> "" Then
                TextWidth = ltitulo1.Length
                Txt = ltitulo1
                SizeF = e.Graphics.MeasureString(Txt, FSmall)
                TextWidth = SizeF.Width
                TextHeight = SizeF.Height
                e.Graphics.DrawString(Txt,
                FSmall, brush, (PrintableWidth / 2) - (TextWidth / 2), YMargin)
            End If

            ' The x position of the page number is PrintableWidth minus twice the character count.
            ' For "Pág : 3" (7 characters) and a width of 650 this is 636.
            NPage = "Pág : " & CurrentPage
            TextWidth = NPage.Length
            Txt = NPage
            SizeF = e.Graphics.MeasureString(Txt, FTitle)
            SizeF.Height = SizeF.Height
            TextHeight = SizeF.Height
            e.Graphics.DrawString(Txt,
            FTitle, brush, PrintableWidth - ((TextWidth) * 2), YMargin)

            XMargin = PL.DefaultPageSettings.Margins.Left
            YMargin = YMargin + TextHeight + vspacing

            ' Centered titles use (PrintableWidth / 2) - (measured width / 2) with no left margin
            ' added. A 200-wide subtitle on a 650 width starts at 225.
            If ltitulo2 <> "" Then

                Txt = ltitulo2
                SizeF = e.Graphics.MeasureString(Txt, FSubTitle)
                SizeF.Height = SizeF.Height
                TextHeight = SizeF.Height
                TextWidth = SizeF.Width
                e.Graphics.DrawString(Txt,
                FSubTitle, brush, (PrintableWidth / 2) - (TextWidth / 2), YMargin)
                XMargin = PL.DefaultPageSettings.Margins.Left
                YMargin = YMargin + TextHeight + vspacing

            End If


            ' The third title is drawn only in this branch. The other branch prints just the first
            ' two titles.
            If ltitulo3 <> "" Then
                TextWidth = ltitulo3.Length
                Txt = ltitulo3
                SizeF = e.Graphics.MeasureString(Txt, FSubTitle)
                SizeF.Height = SizeF.Height
                TextHeight = SizeF.Height
                e.Graphics.DrawString(Txt,
                FSubTitle, brush, (PrintableWidth / 2) - (SizeF.Width / 2), YMargin)
                XMargin = PL.DefaultPageSettings.Margins.Left
                YMargin = YMargin + TextHeight + vspacing
            End If

        Else
            ' In this branch each title moves YMargin down by its own height plus vspacing.
            If ltitulo1 <> "" Then
                TextWidth = ltitulo1.Length
                Txt = ltitulo1
                SizeF = e.Graphics.MeasureString(Txt, FSmall)
                SizeF.Height = SizeF.Height
                TextHeight = SizeF.Height
                TextWidth = SizeF.Width
                e.Graphics.DrawString(Txt,
                FSmall, brush, (PrintableWidth / 2) - (TextWidth / 2), YMargin)
                XMargin = PL.DefaultPageSettings.Margins.Left
                YMargin = YMargin + TextHeight + vspacing
            End If

            If ltitulo2 <> "" Then
                TextWidth = ltitulo2.Length
                Txt = ltitulo2
                SizeF = e.Graphics.MeasureString(Txt, FSubTitle)
                SizeF.Height = SizeF.Height
                TextHeight = SizeF.Height
                TextWidth = SizeF.Width
                e.Graphics.DrawString(Txt,
                FSubTitle, brush, (PrintableWidth / 2) - (TextWidth / 2), YMargin)
                XMargin = PL.DefaultPageSettings.Margins.Left
                YMargin = YMargin + TextHeight + vspacing
            End If

        End If

        'dibujar boxes del grid
        XMargin = PL.DefaultPageSettings.Margins.Left

        ' Resumen is set by the previous page when the new group key was "Z". Columns 0–5 then
        ' print blank, with the banner text in column 5, instead of their headers.
        If Resumen = True Then
            For p = 0 To Columns.Count - 1
                If p < 6 Then
                    Txt = " "
                    If p = 5 Then
                        Txt = " R  E  S  U  M  E  N "
                    End If
                Else
                    Txt = Columns(p).Text
                End If
                ' Cell width is ColWidth(p) * PrintableWidth / TotalWidth, truncated. Columns of
                ' 100, 200 and 100 on a 650 width give 162, 325 and 162.
                DataCellWidth = Convert.ToInt32(Decimal.Truncate((ColWidth(p) * PrintableWidth) / TotalWidth))
                SizeF = e.Graphics.MeasureString(Txt, FBold)
                SizeF.Height = SizeF.Height
                TextHeight = SizeF.Height
                DataCell = New Rectangle(XMargin,
                YMargin, DataCellWidth, TextHeight)

                DataCellF = New RectangleF(XMargin,
                YMargin, DataCellWidth, TextHeight)
                e.Graphics.DrawRectangle(myPen, DataCell)

                ' Centers the text by hand, offsetting x by half the free space in the cell. This
                ' is needed because strFormat is still at its default near alignment here.
                DataCellF = New RectangleF(XMargin + (DataCellWidth - SizeF.Width) / 2, YMargin, DataCellWidth, TextHeight)

                e.Graphics.DrawString(Txt, FBold,
                    brush, DataCellF, strFormat)
                ' Resets the ListView's own Font to regular if it is not. FTitle refers to this
                ' Font, so the change also affects later page-number drawing.
                If Font.Style <> FontStyle.Regular Then Font = New Font(Font, FontStyle.Regular)
                XMargin = XMargin + DataCellWidth

            Next
        Else

            For p = 0 To Columns.Count - 1

                Txt = Columns(p).Text
                DataCellWidth = Convert.ToInt32(Decimal.Truncate((ColWidth(p) * PrintableWidth) / TotalWidth))
                SizeF = e.Graphics.MeasureString(Txt, FBold)
                SizeF.Height = SizeF.Height
                TextHeight = SizeF.Height
                DataCell = New Rectangle(XMargin,
                YMargin, DataCellWidth, TextHeight)

                DataCellF = New RectangleF(XMargin,
                YMargin, DataCellWidth, TextHeight)
                e.Graphics.DrawRectangle(myPen, DataCell)

                DataCellF = New RectangleF(XMargin + (DataCellWidth - SizeF.Width) / 2, YMargin, DataCellWidth, TextHeight)

                e.Graphics.DrawString(Txt, FBold,
                    brush, DataCellF, strFormat)
                XMargin = XMargin + DataCellWidth
            Next

        End If

        ' TextHeight holds the height measured for the last header cell, and that value is taken
        ' as the height of the whole header row.
        YMargin = YMargin + TextHeight
        ' Stores the bottom of the header row relative to the top margin. The vertical grid lines
        ' start at Margins.Top + BottomLine, just under the header boxes.
        BottomLine = YMargin - PL.DefaultPageSettings.Margins.Top
        YMargin = YMargin + 3

        ' dibujar filas del grid
        RowMaxHeight = 0

        ' Resumes at the row after the last one drawn on the previous page.
        For i = CurrentRow To Items.Count - 1

            If i = 584 Or CurrentRow = 584 Then
                nl = CurrentRow
                nl = i
            End If

            XMargin = PL.DefaultPageSettings.Margins.Left
            RowMaxHeight = 0
            nl = Items(i).SubItems.Count - 1


            For i1 = 0 To Items(i).SubItems.Count - 1

                ' The group key comes from subitem 0 and is the same for every cell of the row, so
                ' the whole row is either drawn or skipped at i1 = 0.
                RowData = Items(i).SubItems.Item(0).Text

                ' Only rows whose key matches Guia are drawn as normal data rows.
                If RowData = Guia Then

                    If i1 = 0 Then
                        ' The first column shows a short code mapped from the key. For example "7"
                        ' prints "BE", "Z" prints a blank, and any unmapped key prints as it is.
                        Select Case Items(i).SubItems.Item(0).Text

                            Case "1"
                                Txt = "F"
                            Case "2"
                                Txt = "C"
                            Case "3"
                                Txt = "D"
                            Case "4"
                                Txt = "F"
                            Case "5"
                                Txt = "F"
                            Case "6"
                                Txt = "B"
                            Case "7"
                                Txt = "BE"
                            Case "8"
                                Txt = "FA"
                            Case "9"
                                Txt = "DE"
                            Case "A"
                                Txt = "CE"
                            Case "Z"
                                Txt = " "
                            Case Else
                                Txt = Items(i).SubItems.Item(0).Text
                        End Select

                        'Verificamos si es bodega 
                        If Items(i).SubItems.Item(3).Text = "Bodega :" Or Items(i).SubItems.Item(2).Text = "Resumen" Or Items(i).SubItems.Item(3).Text = " " Then
                            Txt = " "

                        End If

                    Else
                        ' Columns after index 5 are treated as numbers and parsed with CDec, so
                        ' their text must convert to Decimal.
                        If i1 > 5 Then

                            ' With lIndicador set and ltipo "VTA", the last column is printed as
                            ' raw text instead of as a number.
                            If i1 = Items(i).SubItems.Count - 1 And lIndicador = True And ltipo = "VTA" Then
                                Txt = Items(i).SubItems.Item(i1).Text
                            Else
                                ' Without decimals, "#,###" groups thousands and prints zero as an
                                ' empty string. For example 1234567 prints as 1,234,567 under
                                ' comma grouping.
                                If ldecimales = False Then
                                    Txt = Format(CDec(Items(i).SubItems.Item(i1).Text), "#,###")
                                Else
                                    ' With decimals, zero uses "#,###.##" and so also prints
                                    ' blank, while other values always get two decimals. For
                                    ' example 1234.5 prints as 1,234.50.
                                    If CDec(Items(i).SubItems.Item(i1).Text) = 0 Then
                                        Txt = Format(CDec(Items(i).SubItems.Item(i1).Text), "#,###.##")
                                    Else
                                        Txt = Format(CDec(Items(i).SubItems.Item(i1).Text), "#,##0.00")
                                    End If

                                End If


                            End If

                        Else
                            Txt = Items(i).SubItems.Item(i1).Text
                        End If
                    End If

                    cRowAct = i1
                    cRowAnt = i
                    ' Column 12 is sized with column 11's width instead of its own.
                    If i1 = 12 Then
                        DataCellWidth = Convert.ToInt32(Decimal.Truncate((ColWidth(11) * PrintableWidth) / TotalWidth))
                    Else
                        DataCellWidth = Convert.ToInt32(Decimal.Truncate((ColWidth(i1) * PrintableWidth) / TotalWidth))
                    End If


                    FMyDataGrid = Items(i).Font
                    ' Measures the text wrapped to the cell width, capped at 100 high. The tallest
                    ' cell in the row sets RowMaxHeight, which sets how far the next row moves
                    ' down.
                    Dim constrainSize As SizeF = New SizeF(DataCellWidth, 100)
                    SizeF = e.Graphics.MeasureString(Txt, FMyDataGrid, constrainSize, strFormat)

                    ' Adds half of vspacing as padding. A 14-high text with vspacing 4 gives 16.
                    SizeF.Height = SizeF.Height + vspacing / 2
                    If SizeF.Height > RowMaxHeight Then RowMaxHeight = SizeF.Height


                    ' strFormat is shared by every cell on the page, so each cell sets the
                    ' alignment from its column. Alignments not matched here keep the previous
                    ' cell's value.
                    Select Case Columns(i1).TextAlign
                        Case HorizontalAlignment.Center
                            strFormat.Alignment = StringAlignment.Center
                        Case HorizontalAlignment.Left
                            strFormat.Alignment = StringAlignment.Near
                        Case HorizontalAlignment.Right
                            strFormat.Alignment = StringAlignment.Far
                    End Select

                    DataCellF = New RectangleF(XMargin, YMargin,
                    DataCellWidth, SizeF.Height)

                    ' Warehouse, summary and total rows are drawn in bold. Every other row uses
                    ' the item's own font.
                    If Items(i).SubItems.Item(3).Text = "Bodega :" Or Items(i).SubItems.Item(2).Text = "Resumen" Or Items(i).SubItems.Item(2).Text = "Total : " Then

                        e.Graphics.DrawString(Txt, FBold, myBrush, DataCellF, strFormat)

                    Else

                        e.Graphics.DrawString(Txt, FMyDataGrid, myBrush, DataCellF, strFormat)
                    End If

                    XMargin = XMargin + DataCellWidth

                Else

                    ' Reached when row i belongs to a new group. RowData takes the next row's key,
                    ' which becomes Guia below. ColV marks that row i is the last row of the list.
                    If i < Items.Count - 1 Then
                        CurrentRow = i + 1
                        RowData = Items(CurrentRow).SubItems.Item(0).Text
                    Else
                        ColV = True
                    End If
                    Exit For

                End If
            Next

            ' Only a drawn row moves YMargin down, by its height plus a tenth of vspacing.
            If Guia = RowData Then
                YMargin = YMargin + RowMaxHeight + vspacing / 10
            Else
                ' Guia takes the next row's key, or row i's own key when row i is last. GuiaTitle
                ' then forces the page to end after this row.
                Guia = RowData
                GuiaTitle = True

            End If

            ' Check borders.
            If (YMargin > 0.95 * (PaperHeight - PL.DefaultPageSettings.Margins.Bottom)) Or GuiaTitle = True Then

                ' On a group change outside summary mode, the first row of the new group is drawn
                ' in bold at the page foot, 6 units below the last data row.
                If GuiaTitle = True And Resumen = False Then

                    '-- Primero imprimimos encabezado al final de la pagina
                    For i1 = 0 To Items(i).SubItems.Count - 1

                        RowData = Items(i).SubItems.Item(0).Text

                        If i1 > 5 Then

                            If i1 = Items(i).SubItems.Count - 1 And lIndicador = True And ltipo = "VTA" Then
                                Txt = Items(i).SubItems.Item(i1).Text
                            Else
                                If ldecimales = False Then
                                    Txt = Format(CDec(Items(i).SubItems.Item(i1).Text), "#,###")
                                Else
                                    If CDec(Items(i).SubItems.Item(i1).Text) = 0 Then
                                        Txt = Format(CDec(Items(i).SubItems.Item(i1).Text), "#,###.##")
                                    Else
                                        Txt = Format(CDec(Items(i).SubItems.Item(i1).Text), "#,##0.00")
                                    End If

                                End If


                            End If

                        Else
                            Txt = Items(i).SubItems.Item(i1).Text
                        End If

                        DataCellWidth = Convert.ToInt32(Decimal.Truncate((ColWidth(i1) * PrintableWidth) / TotalWidth))
                        Dim constrainSize As SizeF = New SizeF(DataCellWidth, 100)
                        SizeF = e.Graphics.MeasureString(Txt, FBold, constrainSize, strFormat)
                        SizeF.Height = SizeF.Height + vspacing / 2

                        If SizeF.Height > RowMaxHeight Then RowMaxHeight = SizeF.Height

                        Select Case Columns(i1).TextAlign
                            Case HorizontalAlignment.Center
                                strFormat.Alignment = StringAlignment.Center
                            Case HorizontalAlignment.Left
                                strFormat.Alignment = StringAlignment.Near
                            Case HorizontalAlignment.Right
                                strFormat.Alignment = StringAlignment.Far
                        End Select

                        ' Uses TextHeight from the header row as the cell height, not the measured
                        ' row height.
                        DataCellF = New RectangleF(XMargin, YMargin + 6,
                        DataCellWidth, TextHeight)

                        e.Graphics.DrawString(Txt, FBold, myBrush, DataCellF, strFormat)
                        XMargin = XMargin + DataCellWidth

                        'Se cambia el estilo para dejarlo normal al momento de mandar a imprimir datos
                        If Font.Style <> FontStyle.Regular Then Font = New Font(Font, FontStyle.Regular)

                    Next

                End If

                '-- dibujar lineas de grilla verticales
                XMargin = PL.DefaultPageSettings.Margins.Left
                ' Vertical grid lines run from under the header to the current YMargin at each
                ' column edge, using the same scaled widths as the cells.
                For p = 0 To Columns.Count - 1
                    e.Graphics.DrawLine(Pens.Gray, XMargin,
                    (PL.DefaultPageSettings.Margins.Top + BottomLine),
                    XMargin, YMargin)
                    '((Page marging * ppi) + Bottom Line gap)

                    DataCellWidth = Convert.ToInt32(Decimal.Truncate((ColWidth(p) * PrintableWidth) / TotalWidth))
                    XMargin = XMargin + DataCellWidth
                Next
                '-- Ultima linea
                e.Graphics.DrawLine(Pens.Gray, XMargin,
                (PL.DefaultPageSettings.Margins.Top + BottomLine),
                XMargin, YMargin)
                '((Page marging * ppi) + Bottom Line gap)

                e.Graphics.DrawLine(Pens.Gray,
                PL.DefaultPageSettings.Margins.Left, YMargin,
                PL.DefaultPageSettings.Margins.Left + PrintableWidth - 5, YMargin)

                ' ColV is False unless row i was the last row, so the page ends and the next page
                ' resumes at i + 1.
                If ColV = False Then
                    'cada vez que se llene el borde de la página
                    e.HasMorePages = True
                    CurrentRow = i + 1
                    ' A new group keyed "Z" makes the next page print the summary header.
                    If Guia = "Z" Then
                        Resumen = True
                    Else
                        Resumen = False

                    End If
                    ' The page's fonts, brush, pen and format are passed to LiberarRecursos before
                    ' the early exit, just as at the end of the handler.
                    LiberarRecursos(FSubTitle, FSmall, FSmallBold, FBold, brush, myPen, strFormat)
                    Exit Sub

                End If
                ' Leaves the row loop when the last row started a new group, and falls through to
                ' the closing grid lines.
                Exit For

            End If

        Next

        '-- dibujar lineas de grilla verticales
        XMargin = PL.DefaultPageSettings.Margins.Left
        ' Closing grid lines for the final page, drawn the same way as those at a page break.
        For p = 0 To Columns.Count - 1
            e.Graphics.DrawLine(Pens.Gray, XMargin, (PL.DefaultPageSettings.Margins.Top + BottomLine), XMargin, YMargin)  '((Page marging * ppi) + Bottom Line gap)
            DataCellWidth = Convert.ToInt32(Decimal.Truncate((ColWidth(p) * PrintableWidth) / TotalWidth))
            XMargin = XMargin + DataCellWidth
        Next
        '-- Ultima linea
        e.Graphics.DrawLine(Pens.Gray, XMargin, (PL.DefaultPageSettings.Margins.Top + BottomLine), XMargin, YMargin)  '((Page marging * ppi) + Bottom Line gap)

        e.Graphics.DrawLine(Pens.Gray, PL.DefaultPageSettings.Margins.Left, YMargin, PL.DefaultPageSettings.Margins.Left + PrintableWidth - 5, YMargin)

        ' Ends the job and resets every Static, so the next print or preview starts from row 0,
        ' page 1, with the first row's key as Guia.
        e.HasMorePages = False
        CurrentRow = 0
        CurrentPage = 0
        ColV = False
        Resumen = False
        Guia = Items(0).SubItems.Item(0).Text
        RowData = Items(0).SubItems.Item(0).Text
        XMargin = PL.DefaultPageSettings.Margins.Left
        YMargin = PL.DefaultPageSettings.Margins.Top
        BorradorV = True
        LiberarRecursos(FSubTitle, FSmall, FSmallBold, FBold, brush, myPen, strFormat)

    End Sub

    ''' <summary>
    ''' Copies its arguments into class fields for use elsewhere in the class. It prepares a new
    ''' PrintDocument with portrait, region-based margins, and shows the setup and print dialogs in
    ''' order. Cancelling either dialog ends the call with nothing printed.
    ''' </summary>
    Public Sub Print_Certificado(TipoSoc As String, ano As String, tipo As [String], icono As System.Drawing.Icon, Pantalla As Boolean, Empresa As String, RutEmpresa As String, Direccion As [String], Comuna As [String],
     Ciudad As [String], Giro As [String], NumCert As Integer, Fecha As [String], Representante As String, RutRep As [String], nro_dec As Integer)

        ' ldecimales decides which number formats PL_PrintPage uses for columns after index 5.
        ldecimales = OBJSCOREREPORT.Imprime_decimales

        Dim rdo As DialogResult = DialogResult.OK
        lpantalla = Pantalla
        ltipo = tipo
        lano = ano
        lrutemp = RutEmpresa
        lrazonsocial = Empresa
        ldireccion = Direccion
        lcomuna = Comuna
        lciudad = Ciudad
        lgiro = Giro
        lrepresentante = Representante
        LNumCert = NumCert
        lfecha = Fecha
        lrutrep = RutRep
        lTipoSoc = TipoSoc
        lnro_dec = nro_dec
        PC = New PrintDocument
        ' The setup dialog edits the new document's default page settings. Orientation is forced
        ' to portrait before the dialog opens, and the user can change it there.
        pSetup.PageSettings = PC.DefaultPageSettings
        pSetup.PageSettings.Landscape = False


        ' Page margins are set in hundredths of an inch, and the values chosen depend on whether
        ' the current region uses metric units.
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
        ' Continues only when the user confirms page setup with OK.
        rdo = pSetup.ShowDialog()

        If rdo = DialogResult.OK Then
            ' Printing to file, selection and page ranges are turned off, so the whole document is
            ' always printed.
            lpt.AllowPrintToFile = False
            lpt.AllowSelection = False
            lpt.AllowSomePages = False
            lpt.Document = PC


            rdo = lpt.ShowDialog()


            If rdo = DialogResult.OK Then
                ppview.Document = PC
                ppview.WindowState = FormWindowState.Maximized
                ' lpantalla chooses between an on-screen preview and direct printing. Any
                ' exception from the preview dialog is shown in a message box.
                If lpantalla = True Then
                    Try
                        ppview.ShowDialog()
                    Catch ex As Exception
                        MessageBox.Show(ex.Message)
                    End Try

                Else
                    ' Prints directly with the settings chosen in the two dialogs.
                    PC.Print()

                End If
            End If
        End If


    End Sub

End Class
