' Builds a stock ledger (kardex) report by warehouse and article from a DataTable of stock
' transactions, then prints it or exports it to Excel. The loop reads the rows once. Consecutive
' rows with the same Bodega and Articulo form a group; the current group key is held in
' bodega/art, with running totals of units (tot_can) and value (tot_mt_tran). Each group becomes
' an opening-balance line (SI), a line per movement (M) with a running average cost, and a closing
' line (SF) written when the key changes. After the loop the last group is closed, and a
' grand-total line (Z) adds up the closing values of all groups.
Partial Public Class OBJSREPORTS

    Public Sub Imprimir_Kardex_Bodega(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As System.Drawing.Icon,
                                      ByVal dtt As System.Data.DataTable, ByVal borrador As Boolean,
                                      ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String,
                                      ByVal CostoporBodega As Boolean, ByVal fecha_ini As String, ByVal nro_dec As Integer)

        Dim rr As System.Windows.Forms.ListViewItem
        Dim Lista As New PlistView
        ' The list has fourteen columns. Every row block below adds one item plus thirteen
        ' subitems in this same order (Tip, Bod, article, description, Tp, document, two dates,
        ' Glosa, Cant, Costo Unit, Monto Tran, Saldo Unid, Costo Prom), so a column added or
        ' removed here must be matched in every block.
        Lista.Columns.Add("Tip", 15, HorizontalAlignment.Left)
        Lista.Columns.Add("Bod", 25, HorizontalAlignment.Center)
        ' Five headers are taken from the names of dtt columns 1, 2, 7, 8 and 11, so the table
        ' must have at least twelve columns in that layout.
        Lista.Columns.Add(dtt.Columns(1).ColumnName, 70, HorizontalAlignment.Left)
        Lista.Columns.Add(dtt.Columns(2).ColumnName, 120, HorizontalAlignment.Left)
        Lista.Columns.Add("Tp", 20, HorizontalAlignment.Center)
        Lista.Columns.Add(dtt.Columns(7).ColumnName, 50, HorizontalAlignment.Right)
        Lista.Columns.Add("Fec. Trx", 70, HorizontalAlignment.Right)
        Lista.Columns.Add(dtt.Columns(8).ColumnName, 70, HorizontalAlignment.Right)
        Lista.Columns.Add(dtt.Columns(11).ColumnName, 100, HorizontalAlignment.Left)
        Lista.Columns.Add("Cant", 55, HorizontalAlignment.Right)
        Lista.Columns.Add("Costo Unit", 70, HorizontalAlignment.Right)
        Lista.Columns.Add("Monto Tran", 80, HorizontalAlignment.Right)
        Lista.Columns.Add("Saldo Unid", 70, HorizontalAlignment.Right)
        Lista.Columns.Add("Costo Prom", 90, HorizontalAlignment.Right)
        Dim at As Integer
        Dim i As Integer, tot_acum As Decimal, signovariable As String
        Dim iconfirma As System.Drawing.Icon

        Dim tot_debe As Decimal
        Dim tot_haber As Decimal
        Dim tot_deb_sin_clo As Decimal
        Dim tot_hab_sin_clo As Decimal
        Dim tot_deb_con_clo As Decimal
        Dim tot_hab_con_clo As Decimal
        Dim tot_det_con_clo As Decimal
        Dim tot_acu_con_clo As Decimal

        Dim tot_sal_orig As Decimal
        Dim tot_movi As Decimal
        Dim tot_sal_fina As Decimal

        Dim t As Long
        Dim t1 As Long
        Dim t2 As Long
        Dim t3 As Long
        Dim tipoz As String
        Dim tipozz As String = "1"
        Dim flg As String = "SI"
        Dim tipo As Integer
        Dim des_tipo, dto_tit_totais As String
        Dim dto_tit_total As String
        Dim deb_ori, deb_mov, deb_fin As Decimal
        Dim deb_ori1, deb_mov1, deb_fin1 As Decimal
        Dim tot_mon As Double
        Dim orden As Integer
        Dim disp As Boolean
        Dim dto_tit_total_n As Decimal
        Dim totaliza As Boolean
        Dim dto_tit_total_s As String
        Dim dto_tit_total_n1 As Decimal
        Dim num As Decimal
        Dim num_s As String
        Dim salto_titulo As Boolean
        Dim totalizacu As Decimal
        Dim dto_desc_tot As String
        Dim con_mas As Boolean

        Dim tipo_ant As String
        Dim falta As Boolean

        Dim tipo_b As Boolean
        Dim falta_ini As Boolean
        Dim total_pag, can_pag As Integer
        Dim pos As Integer
        Dim fecha As Object
        Dim t7 As Long
        Dim tipo_Reporte As Integer, titu As String, salto_total As Boolean
        Dim linea As Boolean
        Dim primero As Boolean
        Dim dcta_ant As String
        Dim tipo_ant1 As String
        Dim salto_suma_col As Boolean
        Dim dto_tit_total_sc As String
        Dim dto_tit_total_n_s As String
        Dim Ordenpago As Integer
        Dim Ordenxtipo, salto_sumxtipo As Integer
        Dim bodega, art, co As String
        Dim cant, mt_tran, punit, mt_al_prom As Decimal

        Dim costo, cantidad As Double
        Dim tot_cant, tot_can, tot_mt_tran As Decimal
        Dim orden_fecha As String
        ' Row 0 seeds the current group key, so the table must contain at least one row.
        bodega = dtt.Rows(0).Item("Bodega")
        art = dtt.Rows(0).Item("Articulo")
        For at = 0 To dtt.Rows.Count - 1
            If at = dtt.Rows.Count Then
                flg = "0"
            End If
            If flg <> "0" Then
                ' A row with the same article and warehouse as the current group continues that
                ' group; any other row closes it in the Else branch.
                If art = dtt.Rows(at).Item("Articulo") And bodega = dtt.Rows(at).Item("Bodega") Then

                    ' A data row of tipo SI is the group's opening balance. It resets the running
                    ' units and value to its own Cantidad and TransValue instead of adding to
                    ' them.
                    If dtt.Rows(at).Item("tipo") = "SI" Then
                        cant = dtt.Rows(at).Item("Cantidad").ToString
                        tot_can = dtt.Rows(at).Item("Cantidad").ToString
                        tot_mt_tran = dtt.Rows(at).Item("TransValue").ToString
                        rr = Lista.Items.Add("SI")
                        rr.SubItems.Add(dtt.Rows(at).Item("Bodega").ToString)
                        rr.SubItems.Add(dtt.Rows(at).Item("Articulo").ToString)
                        rr.SubItems.Add(dtt.Rows(at).Item("Descripcion").ToString)

                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(dtt.Rows(at).Item("Glosa").ToString)
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(Replace(dtt.Rows(at).Item("TransValue"), ".", SepDecimal))
                        ' The opening unit cost is value divided by units. For example, TransValue
                        ' 1000 with Cantidad 50 gives 20 in Costo Prom, and a non-positive
                        ' quantity gives 0.
                        punit = CDec(Replace(dtt.Rows(at).Item("TransValue"), ".", SepDecimal))
                        rr.SubItems.Add(cant)
                        If cant > 0 Then
                            punit = punit / cant
                        Else
                            punit = 0
                        End If
                        rr.SubItems.Add(punit)
                    Else
                        ' When the very first row is not an SI row, a zero "Saldo Inicial" line is
                        ' made up so that the first group also starts with an opening line.
                        ' Because cant is zero here, its Costo Prom is always 0.
                        If at = 0 And dtt.Rows(at).Item("tipo") <> "SI" Then
                            rr = Lista.Items.Add("SI")
                            cant = 0
                            tot_can = 0
                            tot_mt_tran = 0
                            punit = 0
                            rr.SubItems.Add(dtt.Rows(at).Item("Bodega").ToString)
                            rr.SubItems.Add(dtt.Rows(at).Item("Articulo").ToString)
                            rr.SubItems.Add(dtt.Rows(at).Item("Descripcion").ToString)
                            rr.SubItems.Add(" ")
                            rr.SubItems.Add(" ")
                            rr.SubItems.Add(" ")
                            rr.SubItems.Add(" ")
                            rr.SubItems.Add("Saldo Inicial")
                            rr.SubItems.Add(" ")
                            rr.SubItems.Add(" ")
                            rr.SubItems.Add(tot_mt_tran)
                            rr.SubItems.Add(cant)
                            punit = CDec(Replace(dtt.Rows(at).Item("TransValue"), ".", SepDecimal))
                            If cant > 0 Then
                                punit = punit / cant
                            Else
                                punit = 0
                            End If
                            rr.SubItems.Add(punit)
                            art = dtt.Rows(at).Item("Articulo")
                        End If
                        ' Quantity and value are rewritten with SepDecimal as the decimal mark and
                        ' then converted to Decimal by implicit conversion, adding the movement to
                        ' the running balance before it is shown.
                        tot_can = tot_can + Replace(dtt.Rows(at).Item("Cantidad"), ".", SepDecimal)
                        tot_mt_tran = tot_mt_tran + Replace(dtt.Rows(at).Item("TransValue"), ".", SepDecimal)
                        ' Movement line: FecCreac goes under "Fec. Trx" and FechaDoc under the
                        ' FechaDoc column, both through getfechaddmmaaa. Cant and Monto Tran show
                        ' this row's own values, while Saldo Unid shows the running unit total.
                        rr = Lista.Items.Add("M")
                        rr.SubItems.Add(dtt.Rows(at).Item("Bodega").ToString)
                        rr.SubItems.Add(dtt.Rows(at).Item("Articulo").ToString)
                        rr.SubItems.Add(dtt.Rows(at).Item("Desc_Trans").ToString)
                        rr.SubItems.Add(dtt.Rows(at).Item("tipo").ToString)
                        rr.SubItems.Add(dtt.Rows(at).Item("Docum").ToString)
                        fecha = getfechaddmmaaa(dtt.Rows(at).Item("FecCreac").ToString)
                        rr.SubItems.Add(fecha)
                        fecha = getfechaddmmaaa(dtt.Rows(at).Item("FechaDoc").ToString)
                        rr.SubItems.Add(fecha)
                        rr.SubItems.Add(dtt.Rows(at).Item("Glosa").ToString)
                        rr.SubItems.Add(Replace(dtt.Rows(at).Item("Cantidad"), ".", SepDecimal))
                        costo = CDbl(Replace(dtt.Rows(at).Item("Costo").ToString, ".", SepDecimal))
                        cantidad = CDbl(Replace(dtt.Rows(at).Item("Cantidad").ToString, ".", SepDecimal))
                        ' For tipo "V" with zero cost and zero quantity, the Precio column is shown as
                        ' the unit cost so the line is not blank.
                        If dtt.Rows(at).Item("tipo").ToString = "V" And costo = 0 And cantidad = 0 Then
                            rr.SubItems.Add(Replace(dtt.Rows(at).Item("Precio"), ".", SepDecimal))
                        Else
                            rr.SubItems.Add(Replace(dtt.Rows(at).Item("Costo"), ".", SepDecimal))
                        End If
                        rr.SubItems.Add(Replace(dtt.Rows(at).Item("TransValue"), ".", SepDecimal))
                        rr.SubItems.Add(tot_can)
                        ' The weighted average is running value over running units. For example,
                        ' an opening of 50 units worth 1000 plus a movement of 10 units worth 260
                        ' gives 1260 / 60 = 21. Zero or negative stock shows 0 instead of
                        ' dividing.
                        If tot_can > 0 Then
                            punit = tot_mt_tran / tot_can
                        Else
                            punit = 0
                        End If
                        rr.SubItems.Add(punit)
                    End If
                Else
                    ' The key has changed, so the previous group is closed with its stored
                    ' bodega/art and accumulated totals before the new row is handled. Here the
                    ' closing average is rounded to two decimals.
                    rr = Lista.Items.Add("SF")
                    rr.SubItems.Add(bodega)
                    rr.SubItems.Add(art)
                    rr.SubItems.Add(" ")
                    rr.SubItems.Add(" ")
                    rr.SubItems.Add(" ")
                    rr.SubItems.Add(" ")
                    rr.SubItems.Add(" ")
                    rr.SubItems.Add("Saldo Final ")
                    rr.SubItems.Add(" ")
                    rr.SubItems.Add(" ")
                    rr.SubItems.Add(tot_mt_tran)
                    rr.SubItems.Add(tot_can)
                    If tot_can > 0 Then
                        punit = Math.Round(tot_mt_tran / tot_can, 2)
                    Else
                        punit = 0
                    End If
                    rr.SubItems.Add(punit)
                    ' The closing value of each group is added into tot_acum, which feeds the
                    ' Total General line.
                    tot_acum = tot_acum + tot_mt_tran
                    ' The new group's first row is an SI row, so it seeds cant, tot_can,
                    ' tot_mt_tran and the new key directly, as in the first-row case.
                    If dtt.Rows(at).Item("tipo").ToString = "SI" Then
                        rr = Lista.Items.Add("SI")
                        cant = Replace(dtt.Rows(at).Item("Cantidad"), ".", SepDecimal)
                        tot_can = Replace(dtt.Rows(at).Item("Cantidad"), ".", SepDecimal)
                        art = dtt.Rows(at).Item("Articulo")
                        bodega = dtt.Rows(at).Item("Bodega")
                        tot_mt_tran = Replace(dtt.Rows(at).Item("TransValue"), ".", SepDecimal)
                        rr.SubItems.Add(dtt.Rows(at).Item("Bodega").ToString)
                        rr.SubItems.Add(dtt.Rows(at).Item("Articulo").ToString)
                        rr.SubItems.Add(dtt.Rows(at).Item("Descripcion").ToString)
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(dtt.Rows(at).Item("Glosa").ToString)
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(tot_mt_tran)
                        rr.SubItems.Add(cant)
                        punit = CDec(Replace(dtt.Rows(at).Item("TransValue"), ".", SepDecimal))
                        ' tot_can equals cant here, so the opening average is TransValue divided
                        ' by the opening quantity.
                        If tot_can > 0 Then
                            punit = punit / tot_can
                        Else
                            punit = 0
                        End If
                        rr.SubItems.Add(punit)
                        art = dtt.Rows(at).Item("Articulo")
                        bodega = dtt.Rows(at).Item("Bodega")
                    Else
                        ' The new group has no SI row, so a zero "Saldo Inicial" line is made up
                        ' and the current row is then added as the group's first movement.
                        rr = Lista.Items.Add("SI")
                        cant = 0
                        tot_can = 0
                        tot_mt_tran = 0
                        rr.SubItems.Add(dtt.Rows(at).Item("Bodega").ToString)
                        rr.SubItems.Add(dtt.Rows(at).Item("Articulo").ToString)
                        rr.SubItems.Add(dtt.Rows(at).Item("Descripcion").ToString)
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add("Saldo Inicial")
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(" ")
                        rr.SubItems.Add(tot_mt_tran)
                        rr.SubItems.Add(cant)
                        punit = CDec(Replace(dtt.Rows(at).Item("TransValue"), ".", SepDecimal))
                        If cant > 0 Then
                            punit = punit / cant
                        Else
                            punit = 0
                        End If
                        rr.SubItems.Add(punit)
                        art = dtt.Rows(at).Item("Articulo")
                        bodega = dtt.Rows(at).Item("Bodega")
                        ' With tot_can and tot_mt_tran just reset to zero, these sums start the
                        ' new group's balance from this row's quantity and value alone.
                        tot_can = CDec(tot_can + dtt.Rows(at).Item("Cantidad"))
                        tot_mt_tran = CDec(tot_mt_tran + dtt.Rows(at).Item("TransValue"))
                        rr = Lista.Items.Add("M")
                        rr.SubItems.Add(bodega)
                        rr.SubItems.Add(art)
                        rr.SubItems.Add(dtt.Rows(at).Item("Desc_Trans").ToString)
                        rr.SubItems.Add(dtt.Rows(at).Item("tipo").ToString)
                        rr.SubItems.Add(dtt.Rows(at).Item("Docum").ToString)
                        fecha = getfechaddmmaaa(dtt.Rows(at).Item("FecCreac").ToString)
                        rr.SubItems.Add(fecha)
                        fecha = getfechaddmmaaa(dtt.Rows(at).Item("FechaDoc").ToString)
                        rr.SubItems.Add(fecha)
                        rr.SubItems.Add(dtt.Rows(at).Item("Glosa").ToString)
                        rr.SubItems.Add(Replace(dtt.Rows(at).Item("Cantidad").ToString, ".", SepDecimal))

                        costo = CDbl(Replace(dtt.Rows(at).Item("Costo").ToString, ".", SepDecimal))
                        ' As above, Precio is shown only when both Costo and Cantidad are zero.
                        cantidad = CDbl(Replace(dtt.Rows(at).Item("Cantidad").ToString, ".", SepDecimal))
                        If dtt.Rows(at).Item("tipo").ToString = "V" And costo = 0 And cantidad = 0 Then
                            rr.SubItems.Add(Replace(dtt.Rows(at).Item("Precio"), ".", SepDecimal))
                        Else
                            rr.SubItems.Add(Replace(dtt.Rows(at).Item("Costo"), ".", SepDecimal))
                        End If
                        rr.SubItems.Add(Replace(dtt.Rows(at).Item("TransValue"), ".", SepDecimal))
                        rr.SubItems.Add(tot_can)
                        If tot_can > 0 Then
                            punit = tot_mt_tran / tot_can
                        Else
                            punit = 0
                        End If
                        rr.SubItems.Add(punit)

                    End If

                End If
            End If
        Next at
        ' The loop closes a group only when a different key appears, so the last group is closed
        ' here. Unlike the closing inside the loop, this average is not rounded.
        rr = Lista.Items.Add("SF")
        rr.SubItems.Add(bodega)
        rr.SubItems.Add(art)
        rr.SubItems.Add(" ")
        rr.SubItems.Add(" ")
        rr.SubItems.Add(" ")
        rr.SubItems.Add(" ")
        rr.SubItems.Add(" ")
        rr.SubItems.Add("Saldo Final ")
        rr.SubItems.Add(" ")
        rr.SubItems.Add(" ")
        rr.SubItems.Add(tot_mt_tran)
        rr.SubItems.Add(tot_can)
        If tot_can > 0 Then
            punit = tot_mt_tran / tot_can
            rr.SubItems.Add(punit)
        Else
            rr.SubItems.Add(0)
        End If
        tot_acum = tot_acum + tot_mt_tran
        ' The grand-total line fills only Monto Tran, with the sum of all closing values. For
        ' example, groups closing at 1260 and 400 give 1660.
        rr = Lista.Items.Add("Z")
        rr.SubItems.Add(" ")
        rr.SubItems.Add(" ")
        rr.SubItems.Add(" ")
        rr.SubItems.Add(" ")
        rr.SubItems.Add(" ")
        rr.SubItems.Add(" ")
        rr.SubItems.Add(" ")
        rr.SubItems.Add("Total General ")
        rr.SubItems.Add(" ")
        rr.SubItems.Add(" ")
        rr.SubItems.Add(tot_acum)
        rr.SubItems.Add(" ")
        rr.SubItems.Add(" ")
        ' Without Excel, the list is printed through Print_Balance with the titles, draft flag and
        ' decimal count. Otherwise it is exported to a sheet named "L" & ltipo & "XB", so ltipo
        ' "3" gives "L3XB".
        If Excel = False Then
            Lista.Print_Balance(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Dim nombre_hoja As String
            nombre_hoja = "L" & ltipo & "XB"
            Cargar_a_Excel(nombre_hoja, Lista)
        End If
    End Sub

End Class
