' Builds two cost-correction reports for the OBJSREPORTS class. Each one fills a PlistView row by
' row from a DataTable of stock lines, then either prints it through Print_COR or exports it
' through Cargar_a_Excel. Every detail line compares a stock cost (quantity times U_UnitCost) with
' a corrected cost (quantity times U_C_UntCst) and shows their whole-number difference.
' Imprimir_Correc_x_cuenta groups lines by cuenta_correc with account headers, subtotals and a
' grand total, while Correc_Productos_inconsistentes lists every line with warnings taken from
' U_Status. Option Strict Off matters because both methods lean on implicit conversions between
' strings, objects and decimals.
Option Strict Off
Option Explicit On
Imports System.Windows.Forms

Partial Public Class OBJSREPORTS

#Region "Declaraciones"
#End Region

    ''' <summary>
    ''' Skips rows whose U_Qty is zero and keeps a running total, costo_tot_corre, for the account
    ''' held in s_cta_act. That total is folded into tot_gral_neto each time the account changes and
    ''' once more after the loop. The table must have at least one row, because row 0 seeds the
    ''' current account.
    ''' </summary>
    Public Sub Imprimir_Correc_x_cuenta(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As System.Drawing.Icon, _
                            ByVal dtt As System.Data. _
                            DataTable, _
                            ByVal borrador As Boolean, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, _
                            ByVal titulo3 As String, ByVal Costoporbodega As Boolean, ByVal sucursal As String, ByVal nro_dec As Integer)
        Dim i, ru, u As Integer
        Dim Imprimir_Decim As Boolean
        Imprimir_Decim = OBJSCOREREPORT.Imprime_decimales
        Dim PPlistview As New PlistView
        ' There are eleven columns, so every line is one item text plus ten subitems; header and
        ' total lines pad with " " to keep that count.
        PPlistview.Columns.Add("Tip", 15, HorizontalAlignment.Left)
        PPlistview.Columns.Add("Articulo", 110, HorizontalAlignment.Left)
        PPlistview.Columns.Add("Descripcion", 150, HorizontalAlignment.Left)
        PPlistview.Columns.Add(" Peso ", 35, HorizontalAlignment.Right)
        PPlistview.Columns.Add("Saldo", 55, HorizontalAlignment.Right)
        PPlistview.Columns.Add("Costo Unit", 70, HorizontalAlignment.Right)
        PPlistview.Columns.Add("Costo Total", 70, HorizontalAlignment.Right)
        PPlistview.Columns.Add("Ori", 15, HorizontalAlignment.Center)
        PPlistview.Columns.Add("Costo Corr.", 70, HorizontalAlignment.Right)
        PPlistview.Columns.Add("Csto Tot Corr.", 90, HorizontalAlignment.Right)
        PPlistview.Columns.Add("Monto Distrib.", 70, HorizontalAlignment.Right)

        Dim costo_uni_p, costo_tot_corre As Decimal
        Dim acum_unid(10), acum_neto(10) As Decimal
        Dim cuenta_correc, nomcuenta_correc As String
        Dim lista As Windows.Forms.ListViewItem
        Dim existe As String = "1"
        Dim Visualizar As String = "1"
        Dim tot_gral_neto As Decimal, costo_1 As Decimal = 0, tot_gral_unid As Decimal = 0
        ' CostoS and CostoI hold the whole-number stock and corrected totals of the current line,
        ' and their difference is the distributed amount.
        Dim CostoS, CostoI As Long
        Dim s_cta_act As String

        ' Seeding with row 0's raw account value means the first row never triggers a subtotal;
        ' only a row from a different account does.
        s_cta_act = dtt.Rows(0)("cuenta_correc").ToString

        ' If the code lookup throws, the line shows "Error Cuenta" instead of stopping the report;
        ' every header repeats this pattern.
        Try
            cuenta_correc = "[" & OBJSCOREREPORT.GetCuenta_Codigo(dtt.Rows(0)("cuenta_correc").ToString) & "]"
        Catch ex As Exception
            cuenta_correc = "Error Cuenta"
        End Try

        ' i is still 0 here, so this reads row 0. The name is cut to 30 characters, and an empty
        ' result is replaced by a placeholder.
        nomcuenta_correc = OBJSCOREREPORT.GetCuenta_Nombre(dtt.Rows(i)("cuenta_correc").ToString)
        nomcuenta_correc = Mid(nomcuenta_correc, 1, 30)
        If nomcuenta_correc = "" Then
            nomcuenta_correc = "Cuenta No existe"
        End If

        ' Assumes rows arrive ordered by cuenta_correc. An account whose rows appear in two
        ' separate runs gets two header and subtotal blocks.
        For i = 0 To dtt.Rows.Count - 1

            If i = dtt.Rows.Count Then
                Visualizar = "0"
            End If

            If Visualizar = "0" Then
                Exit For
            End If

            If i = 0 Then
                ' Only the first account gets an opening header from this branch, and only when
                ' Costoporbodega is True. Later accounts always get one from the change block
                ' below.
                If Costoporbodega = True Then
                    lista = PPlistview.Items.Add("Z")
                    Try
                        cuenta_correc = "[" & OBJSCOREREPORT.GetCuenta_Codigo(dtt.Rows(i)("cuenta_correc").ToString) & "]"
                    Catch ex As Exception
                        cuenta_correc = "Error Cuenta"
                    End Try

                    nomcuenta_correc = OBJSCOREREPORT.GetCuenta_Nombre(dtt.Rows(i)("cuenta_correc").ToString)
                    If nomcuenta_correc = "" Then
                        nomcuenta_correc = "Cuenta No existe"
                    End If
                    nomcuenta_correc = Mid(nomcuenta_correc, 1, 30)
                    lista.SubItems.Add(cuenta_correc)
                    lista.SubItems.Add(nomcuenta_correc)
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                End If
            End If

            ' With Option Strict Off the text is converted to a number before comparing, so "0"
            ' and "0.000" both skip. Skipped rows also bypass the account-change check, so an
            ' account whose rows all have zero quantity gets no header or subtotal.
            If dtt.Rows(i)("U_Qty").ToString = 0 Then
                GoTo Siguiente
            End If

            ' The subtotal must be written before cuenta_correc is reassigned below, because it
            ' still holds the previous account's code here.
            If s_cta_act <> dtt.Rows(i)("cuenta_correc").ToString Then
                lista = PPlistview.Items.Add("Z")
                lista.SubItems.Add("Total Cuenta ")
                lista.SubItems.Add(cuenta_correc)
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                ' The Decimal is turned into text implicitly, with no thousands separator, unlike
                ' the formatted values in the other method.
                lista.SubItems.Add(costo_tot_corre)
                s_cta_act = dtt.Rows(i)("cuenta_correc").ToString
                ' The subtotal must be added to the grand total before it is reset; swapping these
                ' lines would drop the account from the grand total.
                tot_gral_neto = tot_gral_neto + costo_tot_corre
                costo_tot_corre = 0

                lista = PPlistview.Items.Add("Z")
                Try
                    cuenta_correc = "[" & OBJSCOREREPORT.GetCuenta_Codigo(dtt.Rows(i)("cuenta_correc").ToString) & "]"
                Catch ex As Exception
                    cuenta_correc = "Error Cuenta"
                End Try

                nomcuenta_correc = OBJSCOREREPORT.GetCuenta_Nombre(dtt.Rows(i)("cuenta_correc").ToString)
                If nomcuenta_correc = "" Then
                    nomcuenta_correc = "Cuenta No existe"
                End If
                nomcuenta_correc = Mid(nomcuenta_correc, 1, 30)
                lista.SubItems.Add(cuenta_correc)
                lista.SubItems.Add(nomcuenta_correc)
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
            End If

            lista = PPlistview.Items.Add("1")

            Dim Itemcode As String

            Itemcode = dtt.Rows(i)("U_ItemCode").ToString
            lista.SubItems.Add(Itemcode)

            Dim nomb As String
            nomb = dtt.Rows(i)("Item_Name").ToString
            lista.SubItems.Add(Mid(nomb, 1, 25))

            ' costo_uni_p is reused as scratch for every numeric column of the line, so each value
            ' is read, rounded and written before the next one is loaded.
            costo_uni_p = dtt.Rows(i)("Peso").ToString
            costo_uni_p = Math.Round(costo_uni_p, 3)
            lista.SubItems.Add(costo_uni_p)

            costo_uni_p = dtt.Rows(i)("U_Qty").ToString
            costo_uni_p = Math.Round(costo_uni_p, 3)
            lista.SubItems.Add(costo_uni_p)

            costo_uni_p = dtt.Rows(i)("U_UnitCost").ToString
            costo_uni_p = Math.Round(costo_uni_p, 3)
            lista.SubItems.Add(costo_uni_p)

            ' The total uses the already rounded unit cost. For example, quantity 10 and
            ' U_UnitCost 12.3456 give 12.346, then 123.46, then 123.
            costo_uni_p = CDec(dtt.Rows(i)("U_Qty").ToString) * costo_uni_p
            ' Math.Round on a Decimal rounds halves to even, so 122.5 becomes 122 and 123.5
            ' becomes 124.
            costo_uni_p = Math.Round(costo_uni_p, 0)
            lista.SubItems.Add(costo_uni_p)
            CostoS = Convert.ToInt64(costo_uni_p)
            ' Marks origin "P" lines whose U_N_Rcp_No is zero as "P*". And does not short-circuit,
            ' so both columns are always compared.
            If dtt.Rows(i)("U_Origin") = "P" And dtt.Rows(i)("U_N_Rcp_No") = 0 Then
                lista.SubItems.Add("P*")
            Else
                lista.SubItems.Add(dtt.Rows(i)("U_Origin").ToString)
            End If

            costo_uni_p = dtt.Rows(i)("U_C_UntCst").ToString
            costo_uni_p = Math.Round(costo_uni_p, 3)
            lista.SubItems.Add(costo_uni_p)

            ' Continuing the example, a U_C_UntCst of 12.8 gives 128, and the distributed amount
            ' is 128 - 123 = 5. Because both totals are rounded before subtracting, the difference
            ' always matches the displayed totals.
            costo_uni_p = CDec(dtt.Rows(i)("U_Qty").ToString) * costo_uni_p
            costo_uni_p = Math.Round(costo_uni_p, 0)
            lista.SubItems.Add(costo_uni_p)
            CostoI = Convert.ToInt64(costo_uni_p)
            costo_uni_p = CostoI - CostoS
            costo_uni_p = Math.Round(costo_uni_p, 0) '.- dejar sin decimales 
            lista.SubItems.Add(costo_uni_p)

            ' Only the distributed amount is accumulated per account; the stock and corrected
            ' totals are not summed anywhere.
            costo_tot_corre = costo_tot_corre + costo_uni_p

Siguiente:

        Next

        ' Closes the last account. cuenta_correc still holds the code of the last header written,
        ' or of row 0 if no account change happened.
        lista = PPlistview.Items.Add("Z")
        lista.SubItems.Add("Tot. Cuenta ")
        lista.SubItems.Add(cuenta_correc)
        lista.SubItems.Add(" ")
        lista.SubItems.Add(" ")
        lista.SubItems.Add(" ")
        lista.SubItems.Add(" ")
        lista.SubItems.Add(" ")
        lista.SubItems.Add(" ")
        lista.SubItems.Add(" ")
        lista.SubItems.Add(costo_tot_corre)
        tot_gral_neto = tot_gral_neto + costo_tot_corre

        ' The grand total is the sum of every account subtotal, including this last one.
        lista = PPlistview.Items.Add("Z")
        lista.SubItems.Add(" ")
        lista.SubItems.Add(" Total General")
        lista.SubItems.Add(" ")
        lista.SubItems.Add(" ")
        lista.SubItems.Add(" ")
        lista.SubItems.Add(" ")
        lista.SubItems.Add(" ")
        lista.SubItems.Add(" ")
        lista.SubItems.Add(" ")
        lista.SubItems.Add(tot_gral_neto)

        If Not Excel Then
            PPlistview.Print_COR(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, sucursal, nro_dec)
        Else
            ' The export name is ltipo prefixed with "L".
            Cargar_a_Excel("L" & ltipo, PPlistview)
        End If


    End Sub


    ''' <summary>
    ''' Writes every row of dtt as a detail line, with costs rounded to two decimals and formatted
    ''' with thousands separators. Each detail line is followed by warning lines chosen by U_Status
    ''' and a blank separator. Zero-quantity rows are kept and nothing is totalled.
    ''' </summary>
    Public Sub Correc_Productos_inconsistentes(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As System.Drawing.Icon, ByVal dtt As System.Data.DataTable, _
                                ByVal borrador As Boolean, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, _
                                ByVal titulo3 As String, ByVal Costoporbodega As Boolean, ByVal sucursal As String, ByVal nro_dec As Integer)

        Dim PPlistview As New PlistView
        PPlistview.Columns.Add("Tip", 15, HorizontalAlignment.Left)
        PPlistview.Columns.Add("Articulo", 70, HorizontalAlignment.Left)
        PPlistview.Columns.Add("Descripcion", 120, HorizontalAlignment.Left)
        PPlistview.Columns.Add("Saldo", 55, HorizontalAlignment.Right)
        PPlistview.Columns.Add("Costo Unit", 70, HorizontalAlignment.Right)
        PPlistview.Columns.Add("Costo Total", 70, HorizontalAlignment.Right)
        PPlistview.Columns.Add("Ori", 15, HorizontalAlignment.Center)
        PPlistview.Columns.Add("Costo Corr.", 70, HorizontalAlignment.Right)
        PPlistview.Columns.Add("Csto Tot Corr.", 70, HorizontalAlignment.Right)
        PPlistview.Columns.Add("Monto Distrib.", 70, HorizontalAlignment.Right)

        Dim i, k, u As Integer
        Dim Costo_tot As Long
        Dim dias_art_emp As Decimal
        Dim iguales As Boolean
        Dim lista As Windows.Forms.ListViewItem
        Dim Visualizar As String = "1", existe As String = "1"
        Dim costo_tot_corre, tot_mto_cta, tot_gral_neto, tot_mto_dist, monto_dist_dec, h_monto_distr As Decimal
        Dim CostoS, CostoI As Long
        Dim l_dias As Long = 0
        Dim l_cant_dias As Long = 0
        Dim costo_uni_p As Decimal
        Dim s_cod_almacen, s_itemcode_act As String

        ' Reading row 0 requires the table to have at least one row, even though the loop alone
        ' would cope with an empty table.
        s_cod_almacen = dtt.Rows(0)("U_Wh")
        s_itemcode_act = dtt.Rows(0)("U_ItemCode")

        For i = 0 To dtt.Rows.Count - 1

            Dim descrip As String

            descrip = dtt.Rows(i)("Item_Name").ToString

            lista = PPlistview.Items.Add("1")

            lista.SubItems.Add(dtt.Rows(i)("U_ItemCode").ToString)

            lista.SubItems.Add(Mid(descrip, 1, 30))


            ' Format applies the current culture's grouping and decimal symbols, so the text
            ' differs between locales.
            lista.SubItems.Add(Format(dtt.Rows(i)("U_Qty"), "#,##0.00"))
            costo_uni_p = dtt.Rows(i)("U_UnitCost")
            costo_uni_p = Math.Round(costo_uni_p, 2)
            lista.SubItems.Add(Format(costo_uni_p, "#,##0.00"))

            ' The line total uses the unit cost rounded to two places. For example, quantity 3 and
            ' U_UnitCost 10.456 give 10.46, then 31.38, then 31.
            costo_uni_p = (dtt.Rows(i)("U_Qty") * costo_uni_p)
            costo_uni_p = Math.Round(costo_uni_p, 0)
            lista.SubItems.Add(Format(costo_uni_p, "#,##0"))
            CostoS = Convert.ToInt64(costo_uni_p)
            lista.SubItems.Add(dtt.Rows(i)("U_Origin").ToString)


            costo_uni_p = dtt.Rows(i)("U_C_UntCst")
            costo_uni_p = Math.Round(costo_uni_p, 2)
            lista.SubItems.Add(Format(costo_uni_p, "#,##0.00"))


            costo_uni_p = dtt.Rows(i)("U_Qty") * costo_uni_p
            costo_uni_p = Math.Round(costo_uni_p, 0)
            lista.SubItems.Add(Format(costo_uni_p, "#,##0"))
            CostoI = Convert.ToInt64(costo_uni_p)
            ' Continuing the example, a U_C_UntCst of 11 gives 33, so the difference is 33 - 31 =
            ' 2.
            costo_uni_p = (CostoI - CostoS)
            costo_uni_p = Math.Round(costo_uni_p, 0)
            lista.SubItems.Add(Format(costo_uni_p, "#,##0"))

            ' "M" adds the currency warning and "I" adds the stock-balance warning. "A" adds both,
            ' in that order, and any other status adds none.
            If dtt.Rows(i)("U_Status") = "M" Then
                lista = PPlistview.Items.Add("1")
                lista.SubItems.Add("Inconsistencia ")
                lista.SubItems.Add(" en moneda de Compra ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
            End If

            If dtt.Rows(i)("U_Status") = "I" Then
                lista = PPlistview.Items.Add("1")
                lista.SubItems.Add("Inconsistencia ")
                lista.SubItems.Add(" en saldo de stock v/s saldo Cia.")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
            End If

            If dtt.Rows(i)("U_Status") = "A" Then
                lista = PPlistview.Items.Add("1")
                lista.SubItems.Add("Inconsistencia ")
                lista.SubItems.Add(" en moneda de Compra ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista = PPlistview.Items.Add("1")
                lista.SubItems.Add("Inconsistencia ")
                lista.SubItems.Add(" en saldo de stock v/s saldo Cia.")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
                lista.SubItems.Add(" ")
            End If

            ' A "Z" line of blanks closes each product block, so warnings stay visually attached
            ' to their product.
            lista = PPlistview.Items.Add("Z")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")


        Next

        If Not Excel Then
            PPlistview.Print_COR(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, sucursal, nro_dec)
        Else
            ' The "_XC" suffix keeps this export's name apart from the per-account report, which
            ' uses the same ltipo.
            Cargar_a_Excel("L" & ltipo & "_XC", PPlistview)
        End If
    End Sub
End Class
