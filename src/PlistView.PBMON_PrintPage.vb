' Draws one printed page of the list view's rows each time the PBMON document raises PrintPage. It
' scales the column widths to the printable width, writes a title block and a boxed header row,
' then prints rows until the vertical position passes 95% of the distance from the paper's top
' edge to the bottom margin. The fields filaPBMON and paginaPBMON carry the next row index and the
' page count from one call to the next, so the print engine must keep calling while HasMorePages
' is True. Both are reset to zero after the last row, ready for the next print job. The first
' subitem of each row acts as a marker that picks bold text and gray separator lines.
Imports System.Drawing
Imports System.Drawing.Printing

Partial Public Class PlistView
    Inherits ListView

    ''' <summary>
    ''' Index of the first item to print on the next page. It is set when a page fills and reset to
    ''' 0 once every item has been printed.
    ''' </summary>
    Private filaPBMON As Integer
    ''' <summary>
    ''' Running page number shown in the "Pág :" header. It is incremented at the start of every
    ''' call and reset to 0 after the last page.
    ''' </summary>
    Private paginaPBMON As Integer


    Private Sub PBMON_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PBMON.PrintPage
        Dim i, w, h As Integer
        ' Sized for every column, but entries for skipped columns stay 0, so they add nothing to
        ' total.
        Dim anchcol(Me.Columns.Count - 1) As Integer
        Dim widths, total, X, Y, Wtot As Integer
        Dim ancho, alto, hdisp As Integer
        Dim page As Boolean
        Dim b As Integer
        Dim mask_dec As String
        Dim dv As Integer
        Dim [cstr] As String
        Dim fbase, f8b, f8, f14b, f12b, fbold, freg As System.Drawing.Font
        Dim Hbrush As SolidBrush
        Dim vBrush As Brush
        Dim Hpen As Pen

        Dim vint As Integer

        ' One StringFormat is shared by the header and all cells. Its Alignment is overwritten for
        ' each cell, so a later DrawString inherits whatever alignment was set last.
        Dim fobj As StringFormat = New StringFormat(StringFormatFlags.FitBlackBox)

        'Reiniciamos las variables

        page = False
        total = 0


        ' Column 0 is measured and printed only when ltipo is "CER". Otherwise printing starts at
        ' column 1, and both total and the row loops use this start index i.
        If Me.ltipo = "CER" Then
            i = 0
        Else
            i = 1
        End If

        'Detalle de cada columna

        For w = i To Me.Columns.Count - 1
            anchcol(w) = Me.Columns(w).Width
            total = total + anchcol(w)
        Next

        ' Picks the decimal mask used for numeric cells when ldecimales is True. For example,
        ' lnro_dec = 2 formats 1234.5 as "1,234.50".
        Select Case Me.lnro_dec

            Case 0
                mask_dec = "#,##0"
            Case 1
                mask_dec = "#,##0.0"
            Case 2
                mask_dec = "#,##0.00"
            Case 3
                mask_dec = "#,##0.000"
            Case 4
                mask_dec = "#,##0.0000"
            Case 5
                mask_dec = "#,##0.00000"
            Case 6
                mask_dec = "#,##0.000000"
        End Select

        'Posiciones X e Y iniciales
        X = PBMON.DefaultPageSettings.Margins.Left
        Y = PBMON.DefaultPageSettings.Margins.Top

        'Inicializamos el ancho y el alto

        w = PBMON.DefaultPageSettings.PaperSize.Width
        h = PBMON.DefaultPageSettings.PaperSize.Height

        ' PaperSize is always given in portrait orientation, so width and height are swapped for
        ' landscape. For example, 850x1100 becomes w=1100, h=850.
        If (PBMON.DefaultPageSettings.Landscape) Then
            vint = w
            w = h
            h = vint
        End If


        'Calculamos el ancho y el alto disponible

        widths = w - (PBMON.DefaultPageSettings.Margins.Left + PBMON.DefaultPageSettings.Margins.Right)
        ' widths is the printable width that all columns are stretched or shrunk to fit. hdisp is
        ' computed but the page-break test below uses h directly.
        hdisp = h - (PBMON.DefaultPageSettings.Margins.Top + PBMON.DefaultPageSettings.Margins.Bottom)

        'Iniciamos los tipo de letra que deseamos usar
        fbase = Me.Font
        f8 = New Font(Me.Font.FontFamily, 8, FontStyle.Regular, GraphicsUnit.Point)
        f8b = New Font(Me.Font.FontFamily, 8, FontStyle.Bold, GraphicsUnit.Point)
        f14b = New Font(Me.Font.FontFamily, 14, FontStyle.Bold, GraphicsUnit.Point)
        f12b = New Font(Me.Font.FontFamily, 12, FontStyle.Bold, GraphicsUnit.Point)
        fbold = New Font(Me.Font, FontStyle.Bold)
        freg = New Font(Me.Font, FontStyle.Regular)

        Hbrush = New SolidBrush(Color.Black)
        vBrush = Brushes.Black
        Hpen = New Pen(Color.Black, 2)


        'Escribimos los titulos


        Me.paginaPBMON = Me.paginaPBMON + 1
        X = PBMON.DefaultPageSettings.Margins.Left
        Y = PBMON.DefaultPageSettings.Margins.Top


        ' With lborrador set, the block prints the company name, the first title and the page
        ' number, plus ltitulo3. Otherwise only ltitulo1 and ltitulo2 are printed and no page
        ' number appears.
        If Me.lborrador = True Then
            If Me.lempresa <> "" Then
                [cstr] = lempresa.Trim
                Dim sfs As SizeF = e.Graphics.MeasureString([cstr], f12b)
                sfs.Height = sfs.Height
                alto = sfs.Height
                e.Graphics.DrawString([cstr], f12b, Hbrush, X, Y)
                X = PBMON.DefaultPageSettings.Margins.Left
                ' A company name of 35 characters or fewer leaves Y unchanged, so the first title
                ' and the page number are drawn on the same line as the name.
                If lempresa.Trim.Length > 35 Then
                    Y = Y + alto + Me.vspacing
                End If

            End If
            If Me.ltitulo1 <> "" Then
                Dim len As Integer = ltitulo1.Length
                [cstr] = ltitulo1
                Dim sfs As SizeF = e.Graphics.MeasureString([cstr], f14b)
                sfs.Height = sfs.Height
                alto = sfs.Height
                ' The X position is an estimate from character count, not the measured width. For
                ' widths=750 and a 20-character title, X = 375 - 40 = 335.
                e.Graphics.DrawString([cstr], f14b, Hbrush, ((widths / 2) - (len * 2)), Y)

            End If


            Dim hoja As String
            hoja = "Pág : " & Me.paginaPBMON

            Dim len1 As Integer = hoja.Length
            [cstr] = hoja
            Dim sfs1 As SizeF = e.Graphics.MeasureString([cstr], fbase)
            sfs1.Height = sfs1.Height
            alto = sfs1.Height
            ' The page number is placed near the right edge by the same estimate. "Pág : 3" has 7
            ' characters, so X = widths - 14.
            e.Graphics.DrawString([cstr], fbase, Hbrush, widths - ((len1 * 2)), Y)

            X = PBMON.DefaultPageSettings.Margins.Left
            ' The advance uses the height of the page-number text measured in the base font, not
            ' the taller 14-point title.
            Y = Y + alto + (Me.vspacing * 2)

            If Me.ltitulo2 <> "" Then
                Dim len As Integer = ltitulo2.Length
                [cstr] = ltitulo2
                Dim sfs As SizeF = e.Graphics.MeasureString([cstr], f8)
                sfs.Height = sfs.Height
                alto = sfs.Height
                e.Graphics.DrawString([cstr], f8, Hbrush, ((widths / 2) - len), Y)
                X = PBMON.DefaultPageSettings.Margins.Left
                Y = Y + alto + Me.vspacing

            End If

            If Me.ltitulo3 <> "" Then
                Dim len As Integer = ltitulo3.Length
                [cstr] = ltitulo3
                Dim sfs As SizeF = e.Graphics.MeasureString([cstr], f8)
                sfs.Height = sfs.Height
                alto = sfs.Height
                e.Graphics.DrawString([cstr], f8, Hbrush, ((widths / 2) - len), Y)
                X = PBMON.DefaultPageSettings.Margins.Left
                Y = Y + alto + Me.vspacing

            End If

        Else

            ' When lborrador is False, this branch replaces the block above, so ltitulo3 is never
            ' printed here.
            If Me.ltitulo1 <> "" Then
                Dim len As Integer = ltitulo1.Length
                [cstr] = ltitulo1
                Dim sfs As SizeF = e.Graphics.MeasureString([cstr], f14b)
                sfs.Height = sfs.Height
                alto = sfs.Height
                e.Graphics.DrawString([cstr], f14b, Hbrush, ((widths / 2) - (len * 2)), Y)
                X = PBMON.DefaultPageSettings.Margins.Left
                Y = Y + alto + (Me.vspacing * 2)

            End If

            If Me.ltitulo2 <> "" Then
                Dim len As Integer = ltitulo2.Length
                [cstr] = ltitulo2
                Dim sfs As SizeF = e.Graphics.MeasureString([cstr], f8)
                sfs.Height = sfs.Height
                alto = sfs.Height
                e.Graphics.DrawString([cstr], f8, Hbrush, ((widths / 2) - len), Y)
                X = PBMON.DefaultPageSettings.Margins.Left
                Y = Y + alto + Me.vspacing


            End If


        End If


        X = PBMON.DefaultPageSettings.Margins.Left

        If Me.ltipo = "CER" Then
            i = 0
        Else
            i = 1
        End If


        If Me.ltipo = "BA4" Then
            b = 1
        Else
            b = 2
        End If
        'Detalle de cada columna
        For w = i To (Me.Columns.Count - 1)
            [cstr] = Me.Columns(w).Text
            ' Each column's share of the printable width is kept in proportion. With widths 100,
            ' 200 and 100 (total 400) and widths=800, the columns print at 200, 400 and 200.
            ancho = Convert.ToInt32(Decimal.Truncate(CDec(anchcol(w) * widths / total)))
            'Escribimos el encabezado de cada columna
            Dim sfs As SizeF = e.Graphics.MeasureString([cstr], fbold)
            sfs.Height = sfs.Height


            'Ponemos el alto del texto impreso,para avanzar a la siguiente linea
            alto = sfs.Height


            Dim rex As New Rectangle(X, Y, ancho, alto)
            Dim rf As New RectangleF(X, Y, ancho, alto)

            e.Graphics.DrawRectangle(Hpen, rex)

            ' The header text is centered by shifting the rectangle's left edge by half the unused
            ' width. The earlier rf is replaced before use.
            rf = New RectangleF(X + (ancho - sfs.Width) / 2, Y, ancho, alto)

            e.Graphics.DrawString([cstr], fbold, Hbrush, rf, fobj)

            X = X + ancho

        Next

        'Ponemos el Y para los renglones
        Y = Y + alto
        dv = Y - PBMON.DefaultPageSettings.Margins.Top


        'Escribimos los renglones

        Y = Y + 3

        Dim hmax As Integer = 0

        ' Start at filaPBMON so continued pages skip rows already printed.
        For w = filaPBMON To (Me.Items.Count - 1)

            ' Rows marked "Z" or "SF" get a gray rule above them and an extra half line of space.
            If Me.Items(w).SubItems.Item(0).Text = "Z" Or Me.Items(w).SubItems.Item(0).Text = "SF" Then
                e.Graphics.DrawLine(Pens.Gray, PBMON.DefaultPageSettings.Margins.Left, Y, PBMON.DefaultPageSettings.Margins.Left + widths - 3, Y)
                Y = Y + (alto / 2)
            End If

            'Para cada etiqueta
            X = PBMON.DefaultPageSettings.Margins.Left
            hmax = 0

            Dim nsub As Integer = Me.Items(w).SubItems.Count

            'Recorremos los subitems
            For s As Integer = i To Me.Items(w).SubItems.Count - 1

                ' Case 0 prints as blank, and columns 1 and 2 are copied as text. Columns 4 and 5
                ' are formatted unless ltipo is "DIA" or "MAY". Any other column is formatted only
                ' when its text is numeric.
                Select Case s
                    Case 0
                        [cstr] = ""
                    Case 1, 2
                        [cstr] = Me.Items(w).SubItems(s).Text
                    Case 4, 5
                        If Me.ltipo = "DIA" Or Me.ltipo = "MAY" Then
                            [cstr] = Me.Items(w).SubItems(s).Text
                        Else
                            If IsNumeric(Me.Items(w).SubItems(s).Text) Then
                                If Me.ldecimales = False Then
                                    [cstr] = Format(CLng(Me.Items(w).SubItems(s).Text), "#,##0")
                                Else
                                    [cstr] = Format(CDec(Me.Items(w).SubItems(s).Text), mask_dec)
                                End If
                            Else
                                [cstr] = Me.Items(w).SubItems(s).Text
                            End If
                        End If
                    Case Else
                        ' Rows marked "S" use "#,##0", which prints zero as "0". Other rows use
                        ' "#,###" when ldecimales is False, which prints zero as an empty cell.
                        If IsNumeric(Me.Items(w).SubItems(s).Text) Then
                            If Me.Items(w).SubItems.Item(0).Text = "S" Then
                                If Me.ldecimales = False Then
                                    [cstr] = Format(CLng(Me.Items(w).SubItems(s).Text), "#,##0")
                                Else
                                    [cstr] = Format(CDec(Me.Items(w).SubItems(s).Text), mask_dec)
                                End If
                            Else
                                If Me.ldecimales = False Then
                                    [cstr] = Format(CLng(Me.Items(w).SubItems(s).Text), "#,###")
                                Else

                                    If CDec(Me.Items(w).SubItems(s).Text) = 0 Or (Me.ltipo = "DIA" And s = 4) Then
                                        [cstr] = Format(CDec(Me.Items(w).SubItems(s).Text), mask_dec)
                                    Else
                                        [cstr] = Format(CDec(Me.Items(w).SubItems(s).Text), mask_dec)
                                    End If

                                End If
                            End If
                        Else
                            [cstr] = Me.Items(w).SubItems(s).Text
                        End If

                End Select

                ' If the width conversion throws, the message is shown and ancho keeps the width
                ' of the previous column.
                Try
                    ancho = Convert.ToInt32(Decimal.Truncate(CDec(anchcol(s) * widths / total)))
                Catch ex As Exception
                    MessageBox.Show(ex.Message)
                End Try


                Dim tfont As Font = Me.Items(w).Font
                ' The cell is measured with its width fixed to the column and a height limit of
                ' 100. vspacing/2 is then added as padding.
                Dim sfs As SizeF = e.Graphics.MeasureString([cstr], tfont, New SizeF(CType(ancho, Single), 100), fobj)
                sfs.Height = sfs.Height + (Me.vspacing / 2)
                ' Only "CER" listings let the measured cell height set the row advance. All other
                ' types keep alto from the header row, so every row has the header's height.
                If Me.ltipo = "CER" Then
                    alto = sfs.Height
                End If
                If sfs.Height > hmax Then
                    hmax = sfs.Height
                End If

                'Para cada etiqueta, manejo de alineacion
                Select Case Me.Columns(s).TextAlign
                    ' Each cell follows the alignment of its ListView column. For example, a
                    ' right-aligned column maps to StringAlignment.Far.
                    Case HorizontalAlignment.Center
                        fobj.Alignment = StringAlignment.Center
                    Case HorizontalAlignment.Left
                        fobj.Alignment = StringAlignment.Near
                    Case HorizontalAlignment.Right
                        fobj.Alignment = StringAlignment.Far
                End Select

                ' Rows marked "Z", "S", "SF" or "SI" are drawn in bold. All other rows use the
                ' regular face of the control's font.
                If Me.Items(w).SubItems.Item(0).Text = "Z" Or Me.Items(w).SubItems.Item(0).Text = "S" Or Me.Items(w).SubItems.Item(0).Text = "SF" Or Me.Items(w).SubItems.Item(0).Text = "SI" Then
                    Dim rf As New RectangleF(X, Y, ancho, alto)
                    e.Graphics.DrawString([cstr], fbold, Hbrush, rf, fobj)
                    X = X + ancho
                Else

                    Dim rf As New RectangleF(X, Y, ancho, alto)

                    e.Graphics.DrawString([cstr], freg, Hbrush, rf, fobj)


                    X = X + ancho

                End If
            Next
            'Ponemos el Y para los renglones
            Y = Y + alto
            ' "SF" rows also get a gray rule below them and half a line of space, so they appear
            ' boxed between two rules.
            If Me.Items(w).SubItems.Item(0).Text = "SF" Then
                e.Graphics.DrawLine(Pens.Gray, PBMON.DefaultPageSettings.Margins.Left, Y, PBMON.DefaultPageSettings.Margins.Left + widths - 5, Y)
                Y = Y + (alto / 2)
            End If

            'Si completamos toda la hoja

            If Y > (0.95 * (h - PBMON.DefaultPageSettings.Margins.Bottom)) Or page Then
                ' Reached when Y passes 0.95 × (h − bottom margin). With h=1100 and a bottom
                ' margin of 100, that limit is 950.
                X = PBMON.DefaultPageSettings.Margins.Left
                e.HasMorePages = True
                ' filaPBMON holds the index of the first row for the next PrintPage call. Each page
                ' resumes from it, so the row that crossed the limit stays on this page.
                Me.filaPBMON = w + 1
                LiberarRecursos(f8, f8b, f14b, f12b, fbold, freg, Hbrush, Hpen, fobj)
                Exit Sub
            End If
        Next
        X = PBMON.DefaultPageSettings.Margins.Left
        ' Every item has been printed, so the job ends here. Resetting the row index and page
        ' counter lets the next print job start again from item 0 on page 1.
        e.HasMorePages = False
        Me.filaPBMON = 0
        Me.paginaPBMON = 0
        LiberarRecursos(f8, f8b, f14b, f12b, fbold, freg, Hbrush, Hpen, fobj)
        'Reiniciamos los valores
        X = PBMON.DefaultPageSettings.Margins.Left
        Y = PBMON.DefaultPageSettings.Margins.Top
    End Sub

End Class
