' Builds a per-bodega listing of the rows in a DataTable, with a subtotal for each run of rows
' that share a document type, and shows the result through either the list view's printer or an
' Excel export. The rows are read in their given order. Each time the BODEGA or tipo value changes
' from the row before, a subtotal or summary is emitted and the same row is processed again.
' Running totals are kept at three scopes: the current tipo run, the current bodega and the whole
' table. After one final pass with a "FIN" sentinel closes the last groups, the finished PlistView
' goes to Print_LVXB or Cargar_a_Excel.
Imports SAPbobsCOM

Partial Public Class OBJSREPORTS


#Region "Variables Globales del COMPAÑERO y sus MÉTODOS"


    ''' <summary>
    ''' Builds the report in one PlistView and sends it out. ltipo "VTA" selects one column layout
    ''' and any other value selects the other. Excel chooses between the printer and the spreadsheet
    ''' export and also decides how descriptions are formatted. The caller must pass dtt sorted by
    ''' BODEGA and then tipo. Groups close whenever adjacent values differ, so a bodega or tipo that
    ''' appears in two separate runs gets two separate sections. The empresa, titulo, icono,
    ''' borrador and nro_dec values are used only when printing.
    ''' </summary>
    Public Sub Imprimir_Libro_Bol_x_Bodega(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As Icon, ByVal dtt As DataTable, _
                                           ByVal borrador As Boolean, ByVal empresa As String, _
                                           ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, _
                                           ByVal tipo_informe As Integer, ByVal nro_dec As Integer)

        ' Both flags are read once, so the whole report uses one rounding rule and one indicator
        ' setting even if the shared values change during the run.
        Dim Imprime_decimales As Boolean = OBJSCOREREPORT.Imprime_decimales
        Dim Imprime_Indicador As Boolean = OBJSCOREREPORT.Imprime_Indicador
        ' Every item has six text cells, which match the six fixed columns added below. These are
        ' followed by one numeric cell per data column in the range from dcto_incial to
        ' Columns.Count - col_ind.
        Dim oListView_Original As New PlistView
        Dim i As Integer
        Dim al As Integer

        ' Each array holds one slot per numeric column. Total_LibroVenta is the subtotal of the
        ' current tipo run and is zeroed after its subtotal row. Total_LibroVentaX is the bodega
        ' total. Total_General covers the whole table and is never cleared.
        Dim Total_LibroVenta() As Decimal
        Dim Total_Notas_Credito_Bol() As Decimal
        Dim Total_Facturas() As Decimal
        Dim Total_Notas_Credito() As Decimal
        Dim Total_Notas_Debito() As Decimal
        Dim Total_Factura_Exenta() As Decimal
        Dim Total_Factura_Exportacion() As Decimal
        Dim Total_Boleta() As Decimal
        Dim Total_Boleta_Exenta() As Decimal
        Dim Total_Facturas_Anticipada() As Decimal
        Dim Total_Nota_Debito_Exportacion() As Decimal
        Dim Total_Nota_Credito_Exportacion() As Decimal
        Dim Total_LibroVentaX() As Decimal
        Dim Total_Factura_ADN() As Decimal
        ' The _Gral arrays take the same amounts as their per-bodega counterparts, but they are
        ' not zeroed when the bodega changes, so they feed the final general summary.
        Dim Total_Notas_Credito_Bol_Gral() As Decimal
        Dim Total_Facturas_Gral() As Decimal
        Dim Total_Notas_Credito_Gral() As Decimal
        Dim Total_Notas_Debito_Gral() As Decimal
        Dim Total_Factura_Exenta_Gral() As Decimal
        Dim Total_Factura_Exportacion_Gral() As Decimal
        Dim Total_Boleta_Gral() As Decimal
        Dim Total_Boleta_Exenta_Gral() As Decimal
        Dim Total_Facturas_Anticipada_Gral() As Decimal
        Dim Total_Nota_Debito_Exportacion_Gral() As Decimal
        Dim Total_Nota_Credito_Exportacion_Gral() As Decimal
        Dim Total_General() As Decimal

        ' dcto_incial is the index of the first numeric DataTable column, and col_ind is how many
        ' columns at the end are left out. For "VTA" with 12 columns, the numeric range is 6..9.
        Dim dcto_incial As Integer
        Dim col_ind As Integer = 3
        If ltipo = "VTA" Then
            dcto_incial = 6
            ' The first two fixed headers are taken from the DataTable's own column names, using
            ' column 4 for "VTA" and column 5 otherwise. The other four headers are fixed labels.
            oListView_Original.Columns.Add(dtt.Columns(0).ColumnName, 20, HorizontalAlignment.Left)
            oListView_Original.Columns.Add(dtt.Columns(4).ColumnName, 65, HorizontalAlignment.Center)
            oListView_Original.Columns.Add("DESDE", 55, HorizontalAlignment.Right)
            oListView_Original.Columns.Add("HASTA", 55, HorizontalAlignment.Right)
            oListView_Original.Columns.Add("FOLIO", 30, HorizontalAlignment.Center)
            oListView_Original.Columns.Add("REFERENCIA", 150, HorizontalAlignment.Left)
        Else
            ' In the non-"VTA" layout, numeric data starts two columns later and one more trailing
            ' column is skipped, so 12 columns give the range 8..8.
            dcto_incial = 8
            oListView_Original.Columns.Add(dtt.Columns(0).ColumnName, 20, HorizontalAlignment.Left)
            oListView_Original.Columns.Add(dtt.Columns(5).ColumnName, 65, HorizontalAlignment.Center)
            oListView_Original.Columns.Add("DESDE", 55, HorizontalAlignment.Right)
            oListView_Original.Columns.Add("HASTA", 55, HorizontalAlignment.Right)
            oListView_Original.Columns.Add("FOLIO", 30, HorizontalAlignment.Center)
            oListView_Original.Columns.Add("REFERENCIA", 150, HorizontalAlignment.Left)
            col_ind = 4
        End If
        Dim odataitem As ListViewItem
        ' Adds one list view column per numeric DataTable column. The ReDim calls run on every
        ' pass without Preserve, so each pass replaces the arrays with new zeroed ones, and only
        ' the size from the last pass remains.
        For i = dcto_incial To dtt.Columns.Count - col_ind
            ' Indexes are always written as al - dcto_incial, so they start at 0. With "VTA" and
            ' 12 columns, the last pass is ReDim(9 - 6), which gives four slots numbered 0..3.
            ReDim Total_LibroVenta(i - dcto_incial)
            ReDim Total_Notas_Credito_Bol(i - dcto_incial)
            ReDim Total_Facturas(i - dcto_incial)
            ReDim Total_Notas_Credito(i - dcto_incial)
            ReDim Total_Notas_Debito(i - dcto_incial)
            ReDim Total_Factura_Exenta(i - dcto_incial)
            ReDim Total_Factura_Exportacion(i - dcto_incial)
            ReDim Total_Boleta(i - dcto_incial)
            ReDim Total_Boleta_Exenta(i - dcto_incial)
            ReDim Total_Facturas_Anticipada(i - dcto_incial)
            ReDim Total_Nota_Debito_Exportacion(i - dcto_incial)
            ReDim Total_Nota_Credito_Exportacion(i - dcto_incial)
            ReDim Total_LibroVentaX(i - dcto_incial)
            ReDim Total_Factura_ADN(i - dcto_incial)
            ReDim Total_Notas_Credito_Bol_Gral(i - dcto_incial)
            ReDim Total_Facturas_Gral(i - dcto_incial)
            ReDim Total_Notas_Credito_Gral(i - dcto_incial)
            ReDim Total_Notas_Debito_Gral(i - dcto_incial)
            ReDim Total_Factura_Exenta_Gral(i - dcto_incial)
            ReDim Total_Factura_Exportacion_Gral(i - dcto_incial)
            ReDim Total_Boleta_Gral(i - dcto_incial)
            ReDim Total_Boleta_Exenta_Gral(i - dcto_incial)
            ReDim Total_Facturas_Anticipada_Gral(i - dcto_incial)
            ReDim Total_Nota_Debito_Exportacion_Gral(i - dcto_incial)
            ReDim Total_Nota_Credito_Exportacion_Gral(i - dcto_incial)
            ReDim Total_General(i - dcto_incial)

            ' The NETO column is headed "AFECTO" and CLASIF is headed "Ind". The values under them
            ' are still read from the original column names.
            If dtt.Columns(i).ColumnName = "NETO" Then
                oListView_Original.Columns.Add("AFECTO", 70, HorizontalAlignment.Right)
            ElseIf dtt.Columns(i).ColumnName = "CLASIF" Then
                oListView_Original.Columns.Add("Ind", 20, HorizontalAlignment.Center)
            Else
                oListView_Original.Columns.Add(dtt.Columns(i).ColumnName, 70, HorizontalAlignment.Right)
            End If
        Next

        Dim dato As String
        Dim dato_ant As String
        Dim bodega As String
        Dim bodega_pivote As String

        ' The loop starts by assuming the previous row had tipo "6". If the first row has another
        ' tipo, the first pass writes a zero "Boletas" subtotal and then processes that row again.
        dato_ant = "6"
        dato = "6"
        ' dtt.Rows(0) is read before the loop, so the table must have at least one row.
        bodega = dtt.Rows(0)("BODEGA").ToString
        bodega_pivote = dtt.Rows(0)("BODEGA").ToString

        Dim desc_bodega As String = OBJSCOREREPORT.GetDescBodega(dtt.Rows(0)("BODEGA").ToString)

        ' Cantidad de documentos por tipo
        Dim nroDocumentos As Decimal
        ' Number of documents per type for the current bodega. Each is set from nroDocumentos when
        ' its type's subtotal row is written.
        Dim TNotasCrBol As Decimal
        Dim TFact As Decimal
        Dim TNotasCr As Decimal
        Dim TNotasDev As Decimal
        Dim TBol As Decimal
        Dim TBolEx As Decimal
        Dim FactAnti As Decimal
        Dim NotasDevExpo As Decimal
        Dim NotasCrExpo As Decimal
        Dim TFactExt As Decimal
        Dim TFactExpor As Decimal
        Dim TOtros As Decimal
        ' Acumulados generales
        Dim nroDocumentosX As Decimal
        ' The X counters collect the per-type counts of every finished bodega. They are added at a
        ' bodega change and at FIN.
        Dim TNotasCrBolX As Decimal
        Dim TFactX As Decimal
        Dim TNotasCrX As Decimal
        Dim TNotasDevX As Decimal
        Dim TBolX As Decimal
        Dim TBolExX As Decimal
        Dim FactAntiX As Decimal
        Dim NotasDevExpoX As Decimal
        Dim NotasCrExpoX As Decimal
        Dim TFactExtX As Decimal
        Dim TFactExporX As Decimal
        Dim TOtrosX As Decimal

        Dim descripcion As String
        Dim valor As Object

        ' The loop runs one pass past the last row. On that pass dato becomes "FIN", which forces
        ' the last tipo run and the last bodega to close. The body sometimes lowers i so that the
        ' same row is processed again after a group closes.
        For i = 0 To dtt.Rows.Count
            ' On the FIN pass bodega keeps the last row's value. It therefore equals
            ' bodega_pivote, and control goes through the same-bodega branch where the FIN
            ' summaries are written.
            If i = dtt.Rows.Count Then
                dato = "FIN"
            Else
                dato = dtt.Rows(i)("tipo").ToString
                bodega = dtt.Rows(i)("BODEGA").ToString
                ' For the printer, the description is cut to 30 characters and put in proper case.
                ' For Excel, the full text is kept with only outer spaces trimmed.
                If Excel = False Then
                    descripcion = StrConv(Mid(dtt.Rows(i)("descripcion").ToString, 1, 30), VbStrConv.ProperCase)
                Else
                    descripcion = dtt.Rows(i)("descripcion").ToString.Trim
                End If
            End If

            ' Writes the opening block for the first bodega: a blank row, a "Bodega :" row with
            ' its code and description, and another blank row. Each has zeros in the numeric
            ' cells. The Items.Count check keeps the block from being added again when i is
            ' lowered back to 0.
            If i = 0 And oListView_Original.Items.Count = 0 Then
                odataitem = oListView_Original.Items.Add(dato)
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                For al = dcto_incial To dtt.Columns.Count - col_ind
                    odataitem.SubItems.Add(0)
                Next
                odataitem = oListView_Original.Items.Add(dato)
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add("Bodega :")
                odataitem.SubItems.Add("(" & bodega & ")")
                odataitem.SubItems.Add(OBJSCOREREPORT.GetDescBodega(dtt.Rows(i)("BODEGA").ToString))
                For al = dcto_incial To dtt.Columns.Count - col_ind
                    odataitem.SubItems.Add(0)
                Next

                odataitem = oListView_Original.Items.Add(dato)
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                For al = dcto_incial To dtt.Columns.Count - col_ind
                    odataitem.SubItems.Add(0)
                Next

            End If

            Dim nombre_col As String
            Dim dbl_dato As Decimal

            ' There are three outcomes. Same bodega and same tipo writes a detail row. Same bodega
            ' and a new tipo writes a tipo subtotal. A new bodega closes the whole bodega section.
            If bodega_pivote = bodega Then
                ' Once a group closes, dato_ant is set to dato, and that is how a reprocessed row
                ' reaches this detail branch.
                If dato_ant = dato Then
                    ' Counts the detail rows in the current tipo run. This count is copied into
                    ' the per-type counter when the run closes.
                    nroDocumentos = nroDocumentos + 1
                    odataitem = oListView_Original.Items.Add(dtt.Rows(i)("tipo").ToString)
                    Dim fecha As String
                    ' The FECHA field is passed through getfechaddmmaaa before it goes into the
                    ' date cell.
                    fecha = getfechaddmmaaa(dtt.Rows(i)("FECHA").ToString)
                    odataitem.SubItems.Add(fecha)
                    odataitem.SubItems.Add(dtt.Rows(i)("Rango_Desde").ToString)
                    odataitem.SubItems.Add(dtt.Rows(i)("Rango_Hasta").ToString)
                    odataitem.SubItems.Add(dtt.Rows(i)("Folio").ToString)

                    odataitem.SubItems.Add(descripcion)

                    ' Reads every numeric column of the row, rounds it, writes it to the item, and
                    ' adds it to the running totals.
                    For al = dcto_incial To dtt.Columns.Count - col_ind
                        nombre_col = dtt.Columns(al).ColumnName
                        ' Each "." is replaced with Eventos.SepDecimal before CDec. CDec parses
                        ' with the current culture, so a value stored with a dot must use that
                        ' culture's decimal mark.
                        valor = Replace(dtt.Rows(i)(nombre_col).ToString, ".", Eventos.SepDecimal)
                        ' For example, 1000.46 becomes 1000 when decimals are off and 1000.46 when
                        ' they are on. The rounded value is the one both shown and summed, so
                        ' subtotals always agree with the cells printed above them.
                        If Imprime_decimales = False Then
                            dbl_dato = Math.Round(CDec(valor.ToString), 0)
                        Else
                            dbl_dato = Math.Round(CDec(valor.ToString), 2)
                        End If

                        If nombre_col = "NETO" Then
                            If Imprime_decimales = False Then
                                dbl_dato = Math.Round(CDec(dtt.Rows(i)("NETO").ToString), 0)
                                valor = Replace(dtt.Rows(i)("NETO").ToString, ".", Eventos.SepDecimal)
                                dbl_dato = Math.Round(CDec(valor.ToString), 0)
                            Else
                                valor = Replace(dtt.Rows(i)("NETO").ToString, ".", Eventos.SepDecimal)
                                dbl_dato = Math.Round(CDec(valor.ToString), 2)
                            End If
                        End If
                        odataitem.SubItems.Add(dbl_dato)
                        ' One value goes into three scopes at once: the tipo run, the bodega and
                        ' the whole table.
                        Total_LibroVenta(al - dcto_incial) += dbl_dato
                        Total_LibroVentaX(al - dcto_incial) += dbl_dato
                        Total_General(al - dcto_incial) += dbl_dato

                        ' In this branch dato_ant equals the row's tipo, so the amount also goes
                        ' into that type's bodega array and its _Gral array. A tipo outside
                        ' "0"–"9" and "A" is added only to the three scope totals.
                        Select Case dato_ant
                            Case "0"
                                Total_Notas_Credito_Bol(al - dcto_incial) += dbl_dato
                                Total_Notas_Credito_Bol_Gral(al - dcto_incial) += dbl_dato
                            Case "1"
                                Total_Facturas(al - dcto_incial) += dbl_dato
                                Total_Facturas_Gral(al - dcto_incial) += dbl_dato
                            Case "2"
                                Total_Notas_Credito(al - dcto_incial) += dbl_dato
                                Total_Notas_Credito_Gral(al - dcto_incial) += dbl_dato
                            Case "3"
                                Total_Notas_Debito(al - dcto_incial) += dbl_dato
                                Total_Notas_Debito_Gral(al - dcto_incial) += dbl_dato
                            Case "4"
                                Total_Factura_Exenta(al - dcto_incial) += dbl_dato
                                Total_Factura_Exenta_Gral(al - dcto_incial) += dbl_dato
                            Case "5"
                                Total_Factura_Exportacion(al - dcto_incial) += dbl_dato
                                Total_Factura_Exportacion_Gral(al - dcto_incial) += dbl_dato
                            Case "6"
                                Total_Boleta(al - dcto_incial) += dbl_dato
                                Total_Boleta_Gral(al - dcto_incial) += dbl_dato
                            Case "7"
                                Total_Boleta_Exenta(al - dcto_incial) += dbl_dato
                                Total_Boleta_Exenta_Gral(al - dcto_incial) += dbl_dato
                            Case "8"
                                Total_Facturas_Anticipada(al - dcto_incial) += dbl_dato
                                Total_Facturas_Anticipada_Gral(al - dcto_incial) += dbl_dato
                            Case "9"
                                Total_Nota_Debito_Exportacion(al - dcto_incial) += dbl_dato
                                Total_Nota_Debito_Exportacion_Gral(al - dcto_incial) += dbl_dato
                            Case "A"
                                Total_Nota_Credito_Exportacion(al - dcto_incial) += dbl_dato
                                Total_Nota_Credito_Exportacion_Gral(al - dcto_incial) += dbl_dato
                        End Select

                    Next
                Else
                    ' The tipo has changed, or FIN was reached, so a "Total :" row is written for
                    ' the run that just ended. Its label and count come from dato_ant and not from
                    ' the new row.
                    odataitem = oListView_Original.Items.Add(" ")
                    odataitem.SubItems.Add(" ")
                    odataitem.SubItems.Add("Total : ")
                    odataitem.SubItems.Add(" ")
                    odataitem.SubItems.Add(" ")
                    Select Case dato_ant
                        Case "0"
                            TNotasCrBol = nroDocumentos
                        Case "1"
                            TFact = nroDocumentos
                            odataitem.SubItems.Add(" Facturas : ")
                        Case "2"
                            TNotasCr = nroDocumentos
                            odataitem.SubItems.Add(" Notas de Credito : ")
                        Case "3"
                            TNotasDev = nroDocumentos
                            odataitem.SubItems.Add(" Notas de Debito : ")
                        Case "4"
                            TFactExt = nroDocumentos
                            odataitem.SubItems.Add(" Facturas Exentas : ")
                        Case "5"
                            TFactExpor = nroDocumentos
                            odataitem.SubItems.Add(" Facturas Exportación : ")
                        Case "6"
                            TBol = nroDocumentos
                            odataitem.SubItems.Add(" Boletas         : ")
                        Case "7"
                            TBolEx = nroDocumentos
                            odataitem.SubItems.Add(" Boletas Exentas : ")
                        Case "8"
                            FactAnti = nroDocumentos
                            odataitem.SubItems.Add(" Facturas Anticipadas : ")
                        Case "9"
                            NotasDevExpo = nroDocumentos
                            odataitem.SubItems.Add(" Nota Débito Export : ")
                        Case "A"
                            NotasCrExpo = nroDocumentos
                            odataitem.SubItems.Add(" Nota Crédito Export : ")
                    End Select

                    ' Writes the subtotal of the finished run and zeroes it, so that the next run
                    ' starts from 0.
                    For al = dcto_incial To dtt.Columns.Count - col_ind
                        odataitem.SubItems.Add(Total_LibroVenta(al - dcto_incial))
                        Total_LibroVenta(al - dcto_incial) = 0
                    Next
                    ' The new tipo becomes the current one before the same row is processed again.
                    dato_ant = dato
                    ' FIN ends the report. The last bodega's summary is written, then the general
                    ' summary, and then the loop exits.
                    If dato = "FIN" Then
                        ' Every summary row has "Z" as its item text, which sets it apart from
                        ' detail rows (which carry the tipo) and from subtotal rows (which carry a
                        ' blank).
                        odataitem = oListView_Original.Items.Add("Z")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add("Resumen ")
                        odataitem.SubItems.Add("Bodega :")
                        odataitem.SubItems.Add("(" & bodega_pivote & ")")
                        odataitem.SubItems.Add(OBJSCOREREPORT.GetDescBodega(bodega_pivote))
                        For al = dcto_incial To dtt.Columns.Count - col_ind
                            odataitem.SubItems.Add(0)
                        Next

                        ' The bodega summary lists per-type totals for only three categories:
                        ' Boletas, Boletas Exentas and Facturas Anticipadas. Each is zeroed after
                        ' it is written.
                        odataitem = oListView_Original.Items.Add("Z")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add("Total : ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" Boletas   ")
                        For al = dcto_incial To dtt.Columns.Count - col_ind
                            odataitem.SubItems.Add(Total_Boleta(al - dcto_incial))
                            Total_Boleta(al - dcto_incial) = 0
                        Next

                        odataitem = oListView_Original.Items.Add("Z")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add("Total : ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" Boletas Exentas ")
                        For al = dcto_incial To dtt.Columns.Count - col_ind
                            odataitem.SubItems.Add(Total_Boleta_Exenta(al - dcto_incial))
                            Total_Boleta_Exenta(al - dcto_incial) = 0
                        Next

                        odataitem = oListView_Original.Items.Add("Z")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add("Total : ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" Facturas Anticipadas")
                        For al = dcto_incial To dtt.Columns.Count - col_ind
                            odataitem.SubItems.Add(Total_Facturas_Anticipada(al - dcto_incial))
                            Total_Facturas_Anticipada(al - dcto_incial) = 0
                        Next

                        ' Last line of the bodega summary, taken from Total_LibroVentaX. This
                        ' covers every detail row of the bodega, of all types.
                        odataitem = oListView_Original.Items.Add("Z")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add("Total : ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add("Bodega (" & bodega_pivote & ")")
                        For al = dcto_incial To dtt.Columns.Count - col_ind
                            odataitem.SubItems.Add(Total_LibroVentaX(al - dcto_incial))
                            Total_LibroVentaX(al - dcto_incial) = 0
                        Next

                        i -= 1

                        nroDocumentos = 0

                        nroDocumentosX += nroDocumentos
                        TNotasCrBolX += TNotasCrBol
                        TFactX += TFact
                        TNotasCrX += TNotasCr
                        TNotasDevX += TNotasDev
                        TBolX += TBol
                        TBolExX += TBolEx
                        FactAntiX += FactAnti
                        NotasDevExpoX += NotasDevExpo
                        NotasCrExpoX += NotasCrExpo
                        TFactExtX += TFactExt
                        TFactExporX += TFactExpor
                        TOtrosX += TOtros

                        ' The general summary has a header and then the _Gral totals for the same
                        ' three categories, followed by Total_General. All of these are summed
                        ' over every bodega in the table.
                        odataitem = oListView_Original.Items.Add("Z")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add("Resumen")
                        odataitem.SubItems.Add("General")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" ")
                        For al = dcto_incial To dtt.Columns.Count - col_ind
                            odataitem.SubItems.Add(0)
                        Next

                        odataitem = oListView_Original.Items.Add("Z")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add("Total : ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" Boletas   ")
                        For al = dcto_incial To dtt.Columns.Count - col_ind
                            odataitem.SubItems.Add(Total_Boleta_Gral(al - dcto_incial))
                            Total_Boleta(al - dcto_incial) = 0
                        Next

                        odataitem = oListView_Original.Items.Add("Z")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add("Total : ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" Boletas Exentas ")
                        For al = dcto_incial To dtt.Columns.Count - col_ind
                            odataitem.SubItems.Add(Total_Boleta_Exenta_Gral(al - dcto_incial))
                            Total_Boleta_Exenta(al - dcto_incial) = 0
                        Next

                        odataitem = oListView_Original.Items.Add("Z")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add("Total : ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" Facturas Anticipadas ")
                        For al = dcto_incial To dtt.Columns.Count - col_ind
                            odataitem.SubItems.Add(Total_Facturas_Anticipada_Gral(al - dcto_incial))
                            Total_Facturas_Anticipada(al - dcto_incial) = 0
                        Next

                        odataitem = oListView_Original.Items.Add("Z")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add("Total : ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" ")
                        odataitem.SubItems.Add(" Total General     ")
                        For al = dcto_incial To dtt.Columns.Count - col_ind
                            odataitem.SubItems.Add(Total_General(al - dcto_incial))
                            Total_LibroVentaX(al - dcto_incial) = 0
                        Next
                        ' The loop is left here, so the i -= 1 above does not reprocess any row.
                        Exit For
                    Else
                        ' Steps back one row so that the row that began the new tipo is read
                        ' again. Since dato_ant now equals its tipo, it becomes the run's first
                        ' detail row.
                        i -= 1

                        ' Resets the count for the new run. The finished run's count was already
                        ' copied into its per-type counter.
                        nroDocumentos = 0

                    End If
                End If
            Else
                ' The bodega has changed. The last tipo run of the previous bodega is closed here
                ' first, with the same subtotal layout used for a change of tipo.
                odataitem = oListView_Original.Items.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add("Total : ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                Select Case dato_ant
                    Case "0"
                        TNotasCrBol = nroDocumentos
                    Case "1"
                        TFact = nroDocumentos
                        odataitem.SubItems.Add(" Facturas : ")
                    Case "2"
                        TNotasCr = nroDocumentos
                        odataitem.SubItems.Add(" Notas de Credito : ")
                    Case "3"
                        TNotasDev = nroDocumentos
                        odataitem.SubItems.Add(" Notas de Debito : ")
                    Case "4"
                        TFactExt = nroDocumentos
                        odataitem.SubItems.Add(" Facturas Exentas : ")
                    Case "5"
                        TFactExpor = nroDocumentos
                        odataitem.SubItems.Add(" Facturas Exportación : ")
                    Case "6"
                        TBol = nroDocumentos
                        odataitem.SubItems.Add(" Boletas         : ")
                    Case "7"
                        TBolEx = nroDocumentos
                        odataitem.SubItems.Add(" Boletas Exentas : ")
                    Case "8"
                        FactAnti = nroDocumentos
                        odataitem.SubItems.Add(" Facturas Anticipadas : ")
                    Case "9"
                        NotasDevExpo = nroDocumentos
                        odataitem.SubItems.Add(" Nota Débito Export : ")
                    Case "A"
                        NotasCrExpo = nroDocumentos
                        odataitem.SubItems.Add(" Nota Crédito Export : ")
                End Select

                For al = dcto_incial To dtt.Columns.Count - col_ind
                    odataitem.SubItems.Add(Total_LibroVenta(al - dcto_incial))
                    Total_LibroVenta(al - dcto_incial) = 0
                Next
                ' Bodega summary header for bodega_pivote, which is still the bodega that just
                ' ended. It must be written before bodega_pivote is set to the new value below.
                odataitem = oListView_Original.Items.Add("Z")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add("Resumen")
                odataitem.SubItems.Add("Bodega :")
                odataitem.SubItems.Add("(" & bodega_pivote & ")")
                odataitem.SubItems.Add(OBJSCOREREPORT.GetDescBodega(bodega_pivote))
                For al = dcto_incial To dtt.Columns.Count - col_ind
                    ' When ltipo is "VTA" and Imprime_Indicador is set, the cell for column
                    ' Columns.Count - 3 in this header row is left blank instead of 0. That column
                    ' is the last numeric one, because col_ind is 3 in that layout.
                    If ltipo = "VTA" And Imprime_Indicador = True And al = dtt.Columns.Count - 3 Then
                        odataitem.SubItems.Add(" ")
                    Else
                        odataitem.SubItems.Add(0)
                    End If
                Next

                odataitem = oListView_Original.Items.Add("Z")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add("Total : ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" Boletas   ")
                For al = dcto_incial To dtt.Columns.Count - col_ind
                    odataitem.SubItems.Add(Total_Boleta(al - dcto_incial))
                    Total_Boleta(al - dcto_incial) = 0
                Next

                odataitem = oListView_Original.Items.Add("Z")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add("Total : ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" Boletas Exentas")
                For al = dcto_incial To dtt.Columns.Count - col_ind
                    odataitem.SubItems.Add(Total_Boleta_Exenta(al - dcto_incial))
                    Total_Boleta_Exenta(al - dcto_incial) = 0
                Next

                odataitem = oListView_Original.Items.Add("Z")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add("Total : ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" Facturas Anticipadas")
                For al = dcto_incial To dtt.Columns.Count - col_ind
                    odataitem.SubItems.Add(Total_Facturas_Anticipada(al - dcto_incial))
                    Total_Facturas_Anticipada(al - dcto_incial) = 0
                Next

                odataitem = oListView_Original.Items.Add("Z")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add("Total : ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" Bodega  (" & bodega_pivote & ")")
                For al = dcto_incial To dtt.Columns.Count - col_ind
                    odataitem.SubItems.Add(Total_LibroVentaX(al - dcto_incial))
                    Total_LibroVentaX(al - dcto_incial) = 0
                Next

                ' Steps back so that the first row of the new bodega is read again after the new
                ' headers below. By then bodega_pivote and dato_ant match it, so it goes to the
                ' detail branch.
                i -= 1

                ' Opening block for the new bodega, with the same three rows as the first bodega's
                ' block. Its item text is the new row's tipo.
                odataitem = oListView_Original.Items.Add(dato)
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                For al = dcto_incial To dtt.Columns.Count - col_ind
                    odataitem.SubItems.Add(0)
                Next

                odataitem = oListView_Original.Items.Add(dato)
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add("Bodega :")
                odataitem.SubItems.Add("(" & bodega & ")")
                odataitem.SubItems.Add(OBJSCOREREPORT.GetDescBodega(bodega))
                For al = dcto_incial To dtt.Columns.Count - col_ind
                    odataitem.SubItems.Add(0)
                Next

                odataitem = oListView_Original.Items.Add(dato)
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                odataitem.SubItems.Add(" ")
                For al = dcto_incial To dtt.Columns.Count - col_ind
                    odataitem.SubItems.Add(0)
                Next

                ' Both pivots are moved to the new row here. Without this, the reprocessed row
                ' would start the bodega-change branch again and never end it.
                dato_ant = dato
                bodega_pivote = bodega

                ' Adds the finished bodega's per-type counts into the X counters before those
                ' counts are zeroed.
                nroDocumentosX += nroDocumentos
                TNotasCrBolX += TNotasCrBol
                TFactX += TFact
                TNotasCrX += TNotasCr
                TNotasDevX += TNotasDev
                TBolX += TBol
                TBolExX += TBolEx
                FactAntiX += FactAnti
                NotasDevExpoX += NotasDevExpo
                NotasCrExpoX += NotasCrExpo
                TFactExtX += TFactExt
                TFactExporX += TFactExpor
                TOtrosX += TOtros

                ' Clears the per-type counts so that the new bodega starts at zero. The _Gral
                ' amount arrays and Total_General are left untouched.
                nroDocumentos = 0
                TNotasCrBol = 0
                TFact = 0
                TNotasCr = 0
                TNotasDev = 0
                TBol = 0
                TBolEx = 0
                FactAnti = 0
                NotasDevExpo = 0
                NotasCrExpo = 0
                TFactExt = 0
                TFactExpor = 0
                TOtros = 0

            End If
        Next

        ' The finished list view is either printed with the caller's titles and settings or
        ' exported to Excel under the key "LBXB".
        If Excel = False Then
            oListView_Original.Print_LVXB(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Cargar_a_Excel("LBXB", oListView_Original)
        End If

    End Sub

#End Region


End Class
