' Builds a ledger listing from a DataTable of documents in a PlistView, then prints it or passes
' it to Cargar_a_Excel. Imprimir_Libro reads the rows once as a control-break loop keyed on the
' "tipo" column. Adjacent rows with the same tipo become detail lines. A change of tipo emits a
' subtotal line for the group just finished. One extra pass after the last row emits a block of
' per-type summary lines and a grand total. The ltipo code ("COM", "VTA", "F29", "NUL", "HON")
' decides the column layout, the summaries shown and their labels, while the Imprime_decimales and
' Imprime_Indicador settings read from OBJSCOREREPORT decide the rounding and the indicator
' column.
Partial Public Class OBJSREPORTS

    ''' <summary>
    ''' Builds and outputs one ledger. dtt supplies six fixed text columns, then amount columns from
    ''' index 6 up to Count-2. Detail cells are read by the names tipo, Docum, Numero, fecha, RUT,
    ''' descripcion, CLASIF, NETO and NO_AFECTO. icono, borrador, empresa, the three titles and
    ''' nro_dec are only passed on to Print. imprime_bol gates the Boletas and Boletas Exentas
    ''' summaries for VTA and NUL. tipo_informe = 1 suppresses the Facturas Anticipo summaries.
    ''' </summary>
    Public Sub Imprimir_Libro(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As Icon, ByVal dtt As DataTable, ByVal borrador As Boolean, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal imprime_bol As Boolean, tipo_informe As Integer, nro_dec As Integer)
        ' Each array has one slot per amount column, at index y - 6. tot_net is the running total
        ' of the current group and is cleared whenever a subtotal line is written. tot_general
        ' adds every detail row. Each remaining array adds only the rows of one tipo code ("0" to
        ' "9", "A") and is zeroed once its summary line is emitted.
        Dim tot_net(), tot_rezagadas(), tot_facturas(), tot_notas_c(), tot_notas_d(), tot_exentas(), tot_terceros(), tot_boletas(), tot_bolet_exe(), tot_fac_anticipo(), tot_ndexport(), tot_ncexport(), tot_general() As Decimal

        ' dec selects rounding to two decimals instead of whole units for every amount. IND adds
        ' an indicator column, which is blanked on subtotal and summary lines.
        Dim dec As Boolean = OBJSCOREREPORT.Imprime_decimales
        Dim IND As Boolean = OBJSCOREREPORT.Imprime_Indicador
        Dim pac As New PlistView

        Dim i As Integer
        Dim x As Integer
        Dim y As Integer
        Dim tota As Long
        ' Every amount loop stops at Columns.Count - 2, so the last column of dtt is never shown
        ' or summed. For example, with 12 columns the amounts are columns 6 to 10 and each total
        ' array has five slots.
        Dim posi_inicado As Integer = 2
        ' Headers are taken by position but detail cells are taken by name. The two only line up
        ' when the first six columns of dtt are tipo, Docum, Numero, fecha, RUT and descripcion,
        ' in that order.
        pac.Columns.Add(dtt.Columns(0).ColumnName, 18, HorizontalAlignment.Center)
        pac.Columns.Add(dtt.Columns(1).ColumnName, 40, HorizontalAlignment.Right)
        pac.Columns.Add(dtt.Columns(2).ColumnName, 45, HorizontalAlignment.Right)
        pac.Columns.Add(dtt.Columns(3).ColumnName, 54, HorizontalAlignment.Center)
        pac.Columns.Add(dtt.Columns(4).ColumnName, 58, HorizontalAlignment.Left)
        pac.Columns.Add(dtt.Columns(5).ColumnName, 150, HorizontalAlignment.Left)
        Dim fecha As String
        Dim litem As ListViewItem
        Dim descripcion As String
        Dim tserv As String
        Dim nombre_col As String
        ' A "NUL" ledger gets no amount columns at all, only an optional Ind column. Because of
        ' this, the total arrays are never sized for NUL, and every totals loop below is guarded
        ' by ltipo <> "NUL".
        If ltipo <> "NUL" Then
            For x = 6 To dtt.Columns.Count - posi_inicado
                ' Each pass reallocates the arrays without Preserve. The last pass leaves an upper
                ' bound of Count - 8, which matches y - 6 for the largest y. Losing values does
                ' not matter because nothing has been summed yet. With fewer than eight columns
                ' the loop never runs and the arrays stay unallocated, but every loop that indexes
                ' them is then empty too.
                ReDim tot_net(x - 6)
                ReDim tot_rezagadas(x - 6)
                ReDim tot_facturas(x - 6)
                ReDim tot_notas_c(x - 6)
                ReDim tot_notas_d(x - 6)
                ReDim tot_exentas(x - 6)
                ReDim tot_terceros(x - 6)
                ReDim tot_boletas(x - 6)
                ReDim tot_bolet_exe(x - 6)
                ReDim tot_fac_anticipo(x - 6)
                ReDim tot_ndexport(x - 6)
                ReDim tot_ncexport(x - 6)
                ReDim tot_general(x - 6)
                ' For these ledgers the figures under NETO are shown net of NO_AFECTO (see the
                ' detail loop), so the header is renamed AFECTO.
                If dtt.Columns(x).ColumnName = "NETO" And (ltipo = "COM" Or ltipo = "F29" Or ltipo = "VTA") Then
                    pac.Columns.Add("AFECTO", 65, HorizontalAlignment.Right)
                Else
                    ' The CLASIF column is shown as a narrow centred "Ind" column. Detail rows put
                    ' at most two characters of it there when IND is on for VTA or COM.
                    If dtt.Columns(x).ColumnName = "CLASIF" Then
                        pac.Columns.Add("Ind", 20, HorizontalAlignment.Center)
                    Else
                        pac.Columns.Add(dtt.Columns(x).ColumnName, 65, HorizontalAlignment.Right)
                    End If
                End If

            Next
        Else
            If IND Then
                pac.Columns.Add("Ind", 20, HorizontalAlignment.Center)
            End If
        End If
        Dim anterior As String
        Dim siguiente As String
        ' anterior and siguiente hold the tipo of the open group and of the current row. COM
        ' starts with an open group "0", so a ledger with no type "0" rows still gets a
        ' placeholder and a zero subtotal for it. Other ledgers start at "1", but the first row
        ' reseeds them below.
        If ltipo = "COM" Then
            anterior = "0"
            siguiente = "0"
        Else
            anterior = "1"
            siguiente = "1"
        End If
        ' total_doc counts detail rows in the open group and is reset after each subtotal. Each
        ' cant_ value keeps the count of the last group of that tipo. total_brutos adds every
        ' group's count for the grand total.
        Dim total_doc, cant_rezagadas, cant_facturas, cant_notas_c, cant_notas_d, cant_boletas, cant_bolet_exe, cant_fac_anticipo, cant_ndexport, cant_ncexport, cant_exentas, cant_terceros, total_brutos, valor As Decimal

        ' The loop runs one index past the last row. That extra pass sets siguiente to "FIN",
        ' which forces the final group's subtotal and then the summary block before Exit For.
        For i = 0 To dtt.Rows.Count
            If i = dtt.Rows.Count Then
                siguiente = "FIN"
            Else
                siguiente = dtt.Rows(i).Item("tipo").ToString
            End If
            ' For COM, when the first row is not type "0", a "No Registra" line with zero amounts
            ' is added. anterior stays "0" and so differs from the row's tipo, so the same pass
            ' then writes a zero-count Facturas Rezagadas subtotal and rewinds to process the row
            ' normally.
            If i = 0 And anterior <> siguiente And ltipo = "COM" Then
                litem = pac.Items.Add("0")
                litem.SubItems.Add(" ")
                litem.SubItems.Add(" ")
                litem.SubItems.Add(" ")
                litem.SubItems.Add(" ")
                litem.SubItems.Add(" No Registra")
                ' The placeholder gets a 0 in each amount column, except the last shown column,
                ' which gets a blank when IND is on. This mirrors the subtotal lines.
                For y = 6 To dtt.Columns.Count - posi_inicado
                    If (ltipo = "VTA" Or ltipo = "COM" Or ltipo = "NUL") And IND And y = dtt.Columns.Count - posi_inicado Then
                        litem.SubItems.Add(" ")
                    Else
                        litem.SubItems.Add(0)
                    End If

                Next
            End If
            ' Ledgers other than COM open their first group with whatever tipo the first row has.
            ' Without this, a table starting with, say, type "2" would emit an empty type "1"
            ' subtotal.
            If i = 0 And anterior <> siguiente And ltipo <> "COM" Then
                siguiente = dtt.Rows(i).Item("tipo").ToString
                anterior = dtt.Rows(i).Item("tipo").ToString
            End If
            ' Detail branch: the row belongs to the open group. The first column holds the tipo
            ' code here, a blank on subtotal lines and "Z" on the closing summary lines, so the
            ' three kinds of line can be told apart by that cell.
            If anterior = siguiente Then
                total_doc = total_doc + 1
                litem = pac.Items.Add(dtt.Rows(i).Item("tipo").ToString)
                litem.SubItems.Add(dtt.Rows(i).Item("Docum").ToString)
                litem.SubItems.Add(dtt.Rows(i).Item("Numero").ToString)
                fecha = getfechaddmmaaa(dtt.Rows(i).Item("fecha").ToString)
                litem.SubItems.Add(fecha)
                litem.SubItems.Add(dtt.Rows(i).Item("RUT").ToString)
                ' The printed layout cuts the description to 50 characters in proper case so it
                ' fits the 150-wide column. The Excel export keeps the full text, only trimmed.
                If Not Excel Then
                    descripcion = StrConv(Mid(dtt.Rows(i).Item("descripcion").ToString, 1, 50), vbProperCase)
                    litem.SubItems.Add(descripcion)
                Else
                    litem.SubItems.Add(dtt.Rows(i).Item("descripcion").ToString.Trim)
                End If
                ' NUL ledgers have no amount columns, so the only extra cell is the indicator
                ' taken from clasif.
                If ltipo = "NUL" And IND Then
                    litem.SubItems.Add(dtt.Rows(i).Item("clasif").ToString)
                End If
                If ltipo <> "NUL" Then
                    For y = 6 To dtt.Columns.Count - posi_inicado
                        nombre_col = dtt.Columns(y).ColumnName
                        ' The indicator cell shows only the first two characters of CLASIF and is
                        ' never added to any total.
                        If (ltipo = "VTA" Or ltipo = "COM") And IND And nombre_col = "CLASIF" Then
                            litem.SubItems.Add(Mid(dtt.Rows(i).Item("CLASIF").ToString, 1, 2))
                        Else
                            ' Amounts are stored with a point as decimal mark. Replacing it with
                            ' Eventos.SepDecimal lets CDec, which parses with the current culture,
                            ' read them when that culture uses another mark. For example, "1234.5"
                            ' becomes "1234,5" under a comma culture.
                            Dim texto_valor As String = Replace(dtt.Rows(i).Item(nombre_col).ToString, ".", Eventos.SepDecimal)
                            If dec Then
                                valor = Math.Round(CDec(texto_valor.ToString), 2)
                            Else
                                valor = Math.Round(CDec(texto_valor.ToString), 0)
                            End If

                            ' The NETO column is shown net of NO_AFECTO, and each value is rounded
                            ' before subtracting. With NETO 1500.75 and NO_AFECTO 300.25, dec on
                            ' gives 1200.50. With dec off, Math.Round gives 1501 - 300 = 1201.
                            If (ltipo = "COM" Or ltipo = "F29" Or ltipo = "VTA") And nombre_col = "NETO" Then
                                ' A zero NETO yields 0 directly, so NO_AFECTO is not read for that
                                ' row.
                                If dtt.Rows(i).Item("NETO") = 0 Then
                                    valor = 0
                                Else
                                    texto_valor = Replace(dtt.Rows(i).Item(nombre_col).ToString, ".", Eventos.SepDecimal)
                                    If dec Then
                                        valor = Math.Round(CDec(texto_valor.ToString), 2) - Math.Round(CDec(Replace(dtt.Rows(i).Item("NO_AFECTO").ToString, ".", Eventos.SepDecimal)), 2)
                                    Else
                                        valor = Math.Round(CDec(texto_valor.ToString), 0) - Math.Round(CDec(Replace(dtt.Rows(i).Item("NO_AFECTO").ToString, ".", Eventos.SepDecimal)), 0)
                                    End If
                                End If
                            End If
                            ' The rounded valor is what is displayed and what goes into every
                            ' total, so totals are sums of rounded amounts. For example, three
                            ' rows of 0.4 with dec off each show 0 and total 0, not 1.
                            litem.SubItems.Add(valor)
                            tot_net(y - 6) += valor
                            tot_general(y - 6) += valor
                            ' Here siguiente equals the current row's tipo. A code outside "0" to
                            ' "9" and "A" still counts in the group subtotal and grand total but
                            ' in no per-type summary.
                            Select Case siguiente
                                Case "0"
                                    tot_rezagadas(y - 6) += valor
                                Case "1"
                                    tot_facturas(y - 6) += valor
                                Case "2"
                                    tot_notas_c(y - 6) += valor
                                Case "3"
                                    tot_notas_d(y - 6) += valor
                                Case "4"
                                    tot_exentas(y - 6) += valor
                                Case "5"
                                    tot_terceros(y - 6) += valor
                                Case "6"
                                    tot_boletas(y - 6) += valor
                                Case "7"
                                    tot_bolet_exe(y - 6) += valor
                                Case "8"
                                    tot_fac_anticipo(y - 6) += valor
                                Case "9"
                                    tot_ndexport(y - 6) += valor
                                Case "A"
                                    tot_ncexport(y - 6) += valor
                            End Select
                        End If
                    Next
                End If
            Else
                ' The subtotal line reuses the fixed columns as text: "Total :" under Numero, the
                ' bracketed count under fecha, " Documentos" under RUT and a type label under
                ' descripcion.
                litem = pac.Items.Add(" ")
                litem.SubItems.Add(" ")
                litem.SubItems.Add("Total : ")
                ' Format$ without a pattern prints the count with no thousands grouping. The
                ' closing summaries use "#,##0" instead, so 1234 shows as [1234] here and with a
                ' group separator there.
                litem.SubItems.Add("[" & Format$(total_doc) & "]")
                litem.SubItems.Add(" Documentos")
                total_brutos = total_brutos + total_doc
                ' The label and the saved count follow anterior, the group just closed, not the
                ' row that caused the break.
                Select Case anterior
                    Case "0"
                        cant_rezagadas = total_doc
                        If ltipo = "COM" Then
                            litem.SubItems.Add(" Facturas Rezagadas : ")
                        End If
                    Case "1"
                        cant_facturas = total_doc
                        If ltipo = "COM" Or ltipo = "VTA" Or ltipo = "NUL" Then
                            litem.SubItems.Add(" Facturas : ")
                        End If
                        If ltipo = "HON" Then
                            litem.SubItems.Add(" Boletas Honorarios : ")
                        End If
                    Case "2"
                        cant_notas_c = total_doc
                        litem.SubItems.Add(" Notas de Credito : ")
                    Case "3"
                        cant_notas_d = total_doc
                        litem.SubItems.Add(" Notas de Debito : ")
                    Case "4"
                        cant_exentas = total_doc
                        litem.SubItems.Add(" Facturas Exentas : ")
                    Case "5"
                        ' Type "5" is stored in cant_terceros under both labels. The closing block
                        ' later reads it as Facturas a Terceros for COM and as Facturas
                        ' Exportación for VTA and NUL.
                        If ltipo = "COM" Then
                            cant_terceros = total_doc
                            litem.SubItems.Add(" Facturas a Terceros : ")
                        Else
                            cant_terceros = total_doc
                            litem.SubItems.Add(" Facturas Exportación : ")
                        End If
                    Case "6"
                        ' For COM, type "6" means Facturas Anticipo but still goes into
                        ' cant_boletas and tot_boletas. That is why the COM anticipo summary below
                        ' reads those boletas totals.
                        If ltipo = "COM" Then
                            cant_boletas = total_doc
                            litem.SubItems.Add(" Facturas Anticipo : ")
                        Else
                            cant_boletas = total_doc
                            litem.SubItems.Add(" Boletas         : ")
                        End If
                    Case "7"
                        cant_bolet_exe = total_doc
                        litem.SubItems.Add(" Boletas Exentas    : ")
                    Case "8"
                        cant_fac_anticipo = total_doc
                        litem.SubItems.Add(" Facturas Anticipo   : ")
                    Case "9"
                        cant_ndexport = total_doc
                        litem.SubItems.Add(" Nota Débito Export  : ")
                    Case "A"
                        cant_ncexport = total_doc
                        litem.SubItems.Add(" Nota Crédito Export : ")
                    Case Else
                        litem.SubItems.Add(" ")
                End Select
                ' The group's running totals are written and then cleared so the next group starts
                ' from zero. When IND is on for VTA or COM, the last shown column gets a blank
                ' instead of a sum, and that slot of tot_net is not cleared there.
                If ltipo <> "NUL" Then
                    For y = 6 To dtt.Columns.Count - posi_inicado
                        If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                            litem.SubItems.Add(" ")
                        Else
                            litem.SubItems.Add(tot_net(y - 6))
                            tot_net(y - 6) = 0
                        End If
                    Next
                Else
                    If IND Then
                        litem.SubItems.Add(" ")
                    End If
                End If
                ' After this assignment the open group is the new tipo. Either the sentinel has
                ' been reached and the closing block runs, or the current row is processed again
                ' as the first detail of the new group.
                anterior = siguiente
                ' Closing block: one "Z" line per document type that applies to this ledger kind,
                ' each with the saved count and the per-type totals, followed by the grand total.
                If siguiente = "FIN" Then

                    ' Rezagadas (type "0") are summarised only for COM, matching the placeholder
                    ' group COM always opens.
                    If ltipo = "COM" Then
                        litem = pac.Items.Add("Z")
                        litem.SubItems.Add(" ")
                        litem.SubItems.Add("Total : ")
                        litem.SubItems.Add("[" & Format$(cant_rezagadas, "#,##0") & "]")
                        litem.SubItems.Add(" Documentos")
                        litem.SubItems.Add(" Facturas Rezagadas  ")
                        For y = 6 To dtt.Columns.Count - posi_inicado
                            If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                                litem.SubItems.Add(" ")
                            Else
                                litem.SubItems.Add(tot_rezagadas(y - 6))
                                tot_rezagadas(y - 6) = 0
                            End If
                        Next
                    End If
                    ' The Facturas summary is written for every ledger kind, but its label is
                    ' added only for COM, VTA, NUL (Facturas) and HON (Boletas Honorarios).
                    litem = pac.Items.Add("Z")
                    litem.SubItems.Add(" ")
                    litem.SubItems.Add("Total : ")
                    litem.SubItems.Add("[" & Format$(cant_facturas, "#,##0") & "]")
                    litem.SubItems.Add(" Documentos")
                    If ltipo = "COM" Or ltipo = "VTA" Or ltipo = "NUL" Then
                        litem.SubItems.Add(" Facturas          ")
                    End If
                    If ltipo = "HON" Then
                        litem.SubItems.Add(" Boletas Honorarios")
                    End If
                    If ltipo <> "NUL" Then
                        For y = 6 To dtt.Columns.Count - posi_inicado
                            If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                                litem.SubItems.Add(" ")
                            Else
                                litem.SubItems.Add(tot_facturas(y - 6))
                                tot_facturas(y - 6) = 0
                            End If
                        Next
                    Else
                        If IND Then
                            litem.SubItems.Add(" ")
                        End If
                    End If
                    ' Credit notes (type "2") are summarised for COM, VTA and NUL. The amount loop
                    ' is skipped for NUL, which has no amount columns.
                    If ltipo = "COM" Or ltipo = "VTA" Or ltipo = "NUL" Then
                        litem = pac.Items.Add("Z")
                        litem.SubItems.Add(" ")
                        litem.SubItems.Add("Total : ")
                        litem.SubItems.Add("[" & Format$(cant_notas_c, "#,##0") & "]")
                        litem.SubItems.Add(" Documentos")
                        litem.SubItems.Add(" Notas de Credito  ")
                        If ltipo <> "NUL" Then
                            For y = 6 To dtt.Columns.Count - posi_inicado
                                If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                                    litem.SubItems.Add(" ")
                                Else
                                    litem.SubItems.Add(tot_notas_c(y - 6))
                                    tot_notas_c(y - 6) = 0
                                End If
                            Next
                        Else
                            If IND Then
                                litem.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    ' Debit notes (type "3") are summarised for the same three ledger kinds, using
                    ' the same layout as credit notes.
                    If ltipo = "VTA" Or ltipo = "NUL" Or ltipo = "COM" Then
                        litem = pac.Items.Add("Z")
                        litem.SubItems.Add(" ")
                        litem.SubItems.Add("Total : ")
                        litem.SubItems.Add("[" & Format$(cant_notas_d, "#,##0") & "]")
                        litem.SubItems.Add(" Documentos")
                        litem.SubItems.Add(" Notas de Debito   ")
                        If ltipo <> "NUL" Then
                            For y = 6 To dtt.Columns.Count - posi_inicado
                                If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                                    litem.SubItems.Add(" ")
                                Else
                                    litem.SubItems.Add(tot_notas_d(y - 6))
                                    tot_notas_d(y - 6) = 0
                                End If
                            Next
                        Else
                            If IND Then
                                litem.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    ' Exempt invoices (type "4") are summarised only for VTA and NUL.
                    If ltipo = "VTA" Or ltipo = "NUL" Then
                        litem = pac.Items.Add("Z")
                        litem.SubItems.Add(" ")
                        litem.SubItems.Add("Total : ")
                        litem.SubItems.Add("[" & Format$(cant_exentas, "#,##0") & "]")
                        litem.SubItems.Add(" Documentos")
                        litem.SubItems.Add(" Facturas Exentas")
                        If ltipo <> "NUL" Then
                            For y = 6 To dtt.Columns.Count - posi_inicado
                                If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                                    litem.SubItems.Add(" ")
                                Else
                                    litem.SubItems.Add(tot_exentas(y - 6))
                                    tot_exentas(y - 6) = 0
                                End If
                            Next
                        Else
                            If IND Then
                                litem.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    ' Type "5" is summarised as Facturas Exportación for VTA and NUL. The COM
                    ' version below reads the same counter and totals under another label.
                    If ltipo = "VTA" Or ltipo = "NUL" Then
                        litem = pac.Items.Add("Z")
                        litem.SubItems.Add(" ")
                        litem.SubItems.Add("Total : ")
                        litem.SubItems.Add("[" & Format$(cant_terceros, "#,##0") & "]")
                        litem.SubItems.Add(" Documentos")
                        litem.SubItems.Add(" Facturas Exportación  ")
                        If ltipo <> "NUL" Then
                            For y = 6 To dtt.Columns.Count - posi_inicado
                                If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                                    litem.SubItems.Add(" ")
                                Else
                                    litem.SubItems.Add(tot_terceros(y - 6))
                                    tot_terceros(y - 6) = 0
                                End If
                            Next
                        Else
                            If IND Then
                                litem.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    ' The ltipo <> "NUL" check inside this COM-only block is always true, so the
                    ' amount loop always runs here.
                    If ltipo = "COM" Then
                        litem = pac.Items.Add("Z")
                        litem.SubItems.Add(" ")
                        litem.SubItems.Add("Total : ")
                        litem.SubItems.Add("[" & Format$(cant_terceros, "#,##0") & "]")
                        litem.SubItems.Add(" Documentos")
                        litem.SubItems.Add(" Facturas a Terceros  ")
                        If ltipo <> "NUL" Then
                            For y = 6 To dtt.Columns.Count - posi_inicado
                                If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                                    litem.SubItems.Add(" ")
                                Else
                                    litem.SubItems.Add(tot_terceros(y - 6))
                                    tot_terceros(y - 6) = 0
                                End If
                            Next
                        Else
                            If IND Then
                                litem.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    ' Boletas (type "6") are summarised for VTA and NUL only when imprime_bol is
                    ' set. The grand total still includes them either way.
                    If imprime_bol Then
                        If ltipo = "VTA" Or ltipo = "NUL" Then
                            litem = pac.Items.Add("Z")
                            litem.SubItems.Add(" ")
                            litem.SubItems.Add("Total : ")
                            litem.SubItems.Add("[" & Format$(cant_boletas, "#,##0") & "]")
                            litem.SubItems.Add(" Documentos")
                            litem.SubItems.Add(" Boletas   ")
                            If ltipo <> "NUL" Then
                                For y = 6 To dtt.Columns.Count - posi_inicado
                                    If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                                        litem.SubItems.Add(" ")
                                    Else
                                        litem.SubItems.Add(tot_boletas(y - 6))
                                        tot_boletas(y - 6) = 0
                                    End If
                                Next
                            Else
                                If IND Then
                                    litem.SubItems.Add(" ")
                                End If
                            End If
                        End If
                    End If
                    ' COM's type "6" totals are shown as Facturas Anticipo unless tipo_informe is
                    ' 1. They come from tot_boletas and cant_boletas because that is where type
                    ' "6" rows were accumulated.
                    If ltipo = "COM" And tipo_informe <> 1 Then
                        litem = pac.Items.Add("Z")
                        litem.SubItems.Add(" ")
                        litem.SubItems.Add("Total : ")
                        litem.SubItems.Add("[" & Format$(cant_boletas, "#,##0") & "]")
                        litem.SubItems.Add(" Documentos")
                        litem.SubItems.Add(" Facturas Anticipo ")
                        If ltipo <> "NUL" Then
                            For y = 6 To dtt.Columns.Count - posi_inicado
                                If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                                    litem.SubItems.Add(" ")
                                Else
                                    litem.SubItems.Add(tot_boletas(y - 6))
                                    tot_boletas(y - 6) = 0
                                End If
                            Next
                        Else
                            If IND Then
                                litem.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    ' Exempt boletas (type "7") follow the same imprime_bol rule as boletas.
                    If imprime_bol Then
                        If ltipo = "VTA" Or ltipo = "NUL" Then
                            litem = pac.Items.Add("Z")
                            litem.SubItems.Add(" ")
                            litem.SubItems.Add("Total : ")
                            litem.SubItems.Add("[" & Format$(cant_bolet_exe, "#,##0") & "]")
                            litem.SubItems.Add(" Documentos")
                            litem.SubItems.Add(" Boletas Exentas  ")
                            If ltipo <> "NUL" Then
                                For y = 6 To dtt.Columns.Count - posi_inicado
                                    If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                                        litem.SubItems.Add(" ")
                                    Else
                                        litem.SubItems.Add(tot_bolet_exe(y - 6))
                                        tot_bolet_exe(y - 6) = 0
                                    End If
                                Next
                            Else
                                If IND Then
                                    litem.SubItems.Add(" ")
                                End If
                            End If
                        End If
                    End If
                    ' Type "8" advance invoices are summarised for VTA and NUL, again suppressed
                    ' when tipo_informe is 1.
                    If (ltipo = "VTA" Or ltipo = "NUL") And tipo_informe <> 1 Then
                        litem = pac.Items.Add("Z")
                        litem.SubItems.Add(" ")
                        litem.SubItems.Add("Total : ")
                        litem.SubItems.Add("[" & Format$(cant_fac_anticipo, "#,##0") & "]")
                        litem.SubItems.Add(" Documentos")
                        litem.SubItems.Add(" Facturas Anticipo  ")
                        If ltipo <> "NUL" Then
                            For y = 6 To dtt.Columns.Count - posi_inicado
                                If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                                    litem.SubItems.Add(" ")
                                Else
                                    litem.SubItems.Add(tot_fac_anticipo(y - 6))
                                    tot_fac_anticipo(y - 6) = 0
                                End If
                            Next
                        Else
                            If IND Then
                                litem.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    ' Export debit notes (type "9") are summarised for VTA and NUL.
                    If ltipo = "VTA" Or ltipo = "NUL" Then
                        litem = pac.Items.Add("Z")
                        litem.SubItems.Add(" ")
                        litem.SubItems.Add("Total : ")
                        litem.SubItems.Add("[" & Format$(cant_ndexport, "#,##0") & "]")
                        litem.SubItems.Add(" Documentos")
                        litem.SubItems.Add(" Nota Débito Export  ")
                        If ltipo <> "NUL" Then
                            For y = 6 To dtt.Columns.Count - posi_inicado
                                If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                                    litem.SubItems.Add(" ")
                                Else
                                    litem.SubItems.Add(tot_ndexport(y - 6))
                                    tot_ndexport(y - 6) = 0
                                End If
                            Next
                        Else
                            If IND Then
                                litem.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    ' Export credit notes (type "A") are summarised for VTA and NUL.
                    If ltipo = "VTA" Or ltipo = "NUL" Then
                        litem = pac.Items.Add("Z")
                        litem.SubItems.Add(" ")
                        litem.SubItems.Add("Total : ")
                        litem.SubItems.Add("[" & Format$(cant_ncexport, "#,##0") & "]")
                        litem.SubItems.Add(" Documentos")
                        litem.SubItems.Add(" Nota Crédito Export  ")
                        If ltipo <> "NUL" Then
                            For y = 6 To dtt.Columns.Count - posi_inicado
                                If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                                    litem.SubItems.Add(" ")
                                Else
                                    litem.SubItems.Add(tot_ncexport(y - 6))
                                    tot_ncexport(y - 6) = 0
                                End If
                            Next
                        Else
                            If IND Then
                                litem.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    ' The grand total uses total_brutos and tot_general. These count every group
                    ' and every detail row, including types whose summary line was suppressed
                    ' above.
                    litem = pac.Items.Add("Z")
                    litem.SubItems.Add(" ")
                    litem.SubItems.Add("Total : ")
                    litem.SubItems.Add("[" & Format$(total_brutos, "#,##0") & "]")
                    litem.SubItems.Add(" Documentos")
                    litem.SubItems.Add(" Total General     ")
                    If ltipo <> "NUL" Then
                        For y = 6 To dtt.Columns.Count - posi_inicado
                            If (ltipo = "VTA" Or ltipo = "COM") And IND And y = dtt.Columns.Count - posi_inicado Then
                                litem.SubItems.Add(" ")
                            Else
                                litem.SubItems.Add(tot_general(y - 6))
                                tot_general(y - 6) = 0
                            End If
                        Next
                    Else
                        If IND Then
                            litem.SubItems.Add(" ")
                        End If
                    End If
                    Exit For
                Else
                    ' The current row started a new group but was not written. Lowering i makes
                    ' the For step land on the same row again, and now that anterior equals its
                    ' tipo it goes to the detail branch.
                    i = i - 1
                    total_doc = 0
                End If
            End If
        Next i
        ' The same PlistView feeds both outputs. Print receives the titles and nro_dec, while the
        ' Excel export only gets the listing and a sheet key.
        If Not Excel Then
            pac.Print(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            ' The export key is "L" followed by the ledger code, for example "LVTA" for a VTA
            ' ledger.
            Cargar_a_Excel("L" & ltipo, pac)
        End If

    End Sub

End Class
