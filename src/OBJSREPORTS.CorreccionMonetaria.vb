' Builds cost-correction reports on a PlistView, then sends each one either to Print_COR or to
' Cargar_a_Excel. Imprimir_COR_Bodega and Imprimir_COR_Articulo read one DataTable row per item
' and skip rows whose quantity is zero. For each remaining row they show the original and
' corrected unit and total costs, the distributed amount (corrected total minus original total)
' and the percent change in unit cost. The warehouse variant splits rows into warehouse sections
' with subtotals, while the item variant prints only a grand total. Comprobante_correc_monetaria
' turns account balances into a two-column debit/credit voucher, taking account code and name from
' OBJSCOREREPORT.
Imports System.Windows.Forms
Imports Microsoft.VisualBasic

Partial Public Class OBJSREPORTS


#Region "Reporte Correccion monetaria"
    ''' <summary>
    ''' Lists items grouped by warehouse, with a subtotal of distributed amounts for each warehouse
    ''' and a grand total at the end. A new section starts whenever U_Wh differs from the warehouse
    ''' of the last printed item, so rows must arrive sorted by warehouse to get one subtotal per
    ''' warehouse.
    ''' </summary>
    Public Sub Imprimir_COR_Bodega(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As System.Drawing.Icon, ByVal dtt As DataTable, ByVal borrador As Boolean, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal Costoporbodega As Boolean, ByVal concorreccion As String, ByVal sucursal As String, ByVal nro_dec As Integer)
        Dim Imprime_decimales As Boolean = OBJSCOREREPORT.Imprime_decimales
        Dim ListView As New PlistView

        ' Every row below adds one first-column text plus ten sub-items, which matches these
        ' eleven columns. Header and total rows pad with blanks so their values land in the right
        ' column.
        ListView.Columns.Add("Tip", 15, HorizontalAlignment.Left)
        ListView.Columns.Add("Articulo", 90, HorizontalAlignment.Left)
        ListView.Columns.Add("Descripcion", 120, HorizontalAlignment.Left)
        ListView.Columns.Add("Saldo", 55, HorizontalAlignment.Right)
        ListView.Columns.Add("Costo Unit", 70, HorizontalAlignment.Right)
        ListView.Columns.Add("Costo Total", 70, HorizontalAlignment.Right)
        ListView.Columns.Add("Ori", 15, HorizontalAlignment.Center)
        ListView.Columns.Add("Costo Corr.", 70, HorizontalAlignment.Right)
        ListView.Columns.Add("Csto Tot Corr.", 70, HorizontalAlignment.Right)
        ListView.Columns.Add("Monto Distrib.", 70, HorizontalAlignment.Right)
        ListView.Columns.Add(" % Var.", 40, HorizontalAlignment.Right)

        Dim k, y As Integer
        Dim kk As Integer
        Dim l As Integer
        Dim c(10) As Decimal
        Dim saldo(10) As Decimal
        Dim linea As ListViewItem
        Dim tipof, mayor As String
        Dim sign As String = "1"
        Dim s As String = "1"
        Dim Sin_mov As Boolean
        Dim dec_cuenta As String
        Dim Cantidad As Decimal = 0
        Dim Saldocuenta As Decimal = 0
        Dim Debito, credito, Debito_me, credito_me, Saldo_me, Fc, tot_debito, Tot_credito, Tot_debito_me, Tot_credito_me As Decimal
        'Agregado 30012013
        Dim nro_me As Integer
        Dim Tot_Gtot_saldo_B_P As Decimal = 0 'total general Presentacion
        Dim total_corr, total_ori As Int64
        Dim costo_unit_corr As Double
        Dim costo_unit_ori As Double
        Dim itemcode As String
        'Fin agregado 30012013
        Dim item_name As String
        ' bodega holds the warehouse of the first row and tracks the current warehouse. Reading
        ' Rows(0) means an empty table throws before anything is built.
        Dim bodega As String = dtt.Rows(0).Item("U_Wh")
        Dim articulo As String = dtt.Rows(0).Item("U_ItemCode".ToString)
        Dim Costo_total, Costo_unitario, costo As Decimal
        For y = 0 To dtt.Rows.Count - 1
            If y = dtt.Rows.Count Then
                s = "0"
            End If
            If s = "0" Then

            Else

                ' When Costoporbodega is set, the first row always gets a section header naming
                ' its warehouse, even if that row is later skipped for zero quantity.
                If y = 0 Then
                    If Costoporbodega Then
                        linea = ListView.Items.Add("Z")
                        linea.SubItems.Add(" Bodega : ")
                        linea.SubItems.Add(dtt.Rows(y).Item("U_Wh").ToString)
                        linea.SubItems.Add(" ")
                        linea.SubItems.Add(" ")
                        linea.SubItems.Add(" ")
                        linea.SubItems.Add(" ")
                        linea.SubItems.Add(" ")
                        linea.SubItems.Add(" ")
                        linea.SubItems.Add(" ")
                        linea.SubItems.Add(" ")
                    End If
                End If
                ' U_Qty is compared to 0 as a number, so "0" and "0.00" both skip the row. Skipped
                ' rows never trigger a warehouse change, so a warehouse with only zero quantities
                ' produces no section.
                If dtt.Rows(y).Item("U_Qty").ToString = 0 Then
                Else
                    ' On a warehouse change, the subtotal row for the previous warehouse is
                    ' emitted first. Its amount is added to the grand total and the running sum is
                    ' reset before the next warehouse's header and items.
                    If bodega <> dtt.Rows(y).Item("U_Wh") Then
                        linea = ListView.Items.Add("Z")
                        linea.SubItems.Add(" ")
                        linea.SubItems.Add(" ")
                        linea.SubItems.Add(" ")
                        linea.SubItems.Add(" ")
                        linea.SubItems.Add(" ")
                        linea.SubItems.Add(" ")
                        linea.SubItems.Add(" Totales Bodega " & (bodega))
                        linea.SubItems.Add(" ")
                        linea.SubItems.Add(Tot_credito_me)
                        linea.SubItems.Add(" ")
                        bodega = dtt.Rows(y).Item("U_Wh")
                        Tot_Gtot_saldo_B_P = Tot_Gtot_saldo_B_P + Tot_credito_me
                        Tot_credito_me = 0

                        If Costoporbodega Then
                            linea = ListView.Items.Add("Z")
                            linea.SubItems.Add(" Bodega : ")
                            linea.SubItems.Add(dtt.Rows(y).Item("U_Wh").ToString)
                            linea.SubItems.Add(" ")
                            linea.SubItems.Add(" ")
                            linea.SubItems.Add(" ")
                            linea.SubItems.Add(" ")
                            linea.SubItems.Add(" ")
                            linea.SubItems.Add(" ")
                            linea.SubItems.Add(" ")
                            linea.SubItems.Add(" ")
                        End If


                    End If
                    ' Item rows carry "1" in the first column, and header and total rows carry
                    ' "Z".
                    linea = ListView.Items.Add("1")

                    itemcode = dtt.Rows(y).Item("U_ItemCode").ToString
                    linea.SubItems.Add(itemcode)
                    item_name = dtt.Rows(y).Item("Item_Name").ToString
                    linea.SubItems.Add(Mid(item_name, 1, 25))
                    ' Costo_total briefly holds the quantity rounded to 4 decimals for the Saldo
                    ' column, before it is reused for cost totals.
                    Costo_total = dtt.Rows(y).Item("U_Qty").ToString
                    Costo_total = Math.Round(Costo_total, 4)
                    linea.SubItems.Add(Costo_total)

                    Costo_unitario = dtt.Rows(y).Item("U_UnitCost").ToString
                    Costo_unitario = Math.Round(Costo_unitario, 4)
                    linea.SubItems.Add(Costo_unitario)

                    ' Totals are rounded to whole units with Decimal's default midpoint-to-even
                    ' rule. For example, quantity 3 at 10.5 gives 31.5, which becomes 32.
                    Costo_total = dtt.Rows(y).Item("U_Qty").ToString * Costo_unitario
                    Costo_total = Math.Round(Costo_total, 0)
                    linea.SubItems.Add(Costo_total)
                    total_ori = Convert.ToInt64(Costo_total)
                    ' A "P" origin whose U_N_Rcp_No is 0 is marked "P*"; every other origin is
                    ' shown as stored. Both conditions are evaluated, so U_N_Rcp_No must be
                    ' comparable to 0 even when the origin is not "P".
                    If dtt.Rows(y).Item("U_Origin") = "P" And dtt.Rows(y).Item("U_N_Rcp_No") = 0 Then
                        linea.SubItems.Add("P*")
                    Else
                        linea.SubItems.Add(dtt.Rows(y).Item("U_Origin").ToString)
                    End If

                    Costo_unitario = dtt.Rows(y).Item("U_C_UntCst").ToString
                    Costo_unitario = Math.Round(Costo_unitario, 4)
                    linea.SubItems.Add(Costo_unitario)
                    Costo_total = dtt.Rows(y).Item("U_Qty").ToString * Costo_unitario
                    Costo_total = Math.Round(Costo_total, 0)
                    linea.SubItems.Add(Costo_total)

                    ' The distributed amount is the corrected whole-unit total minus the original
                    ' one. Continuing the example, a corrected unit cost of 12.25 gives 36.75,
                    ' rounded to 37, so 5 is distributed.
                    total_corr = Convert.ToInt64(Costo_total)
                    Costo_total = total_corr - total_ori
                    Costo_total = Math.Round(Costo_total, 0)
                    linea.SubItems.Add(Costo_total)
                    ' Tot_credito_me accumulates the distributed amount of the current warehouse
                    ' only. It is cleared at each warehouse change.
                    Tot_credito_me = Tot_credito_me + Costo_total
                    costo_unit_ori = CDec(dtt.Rows(y).Item("U_UnitCost").ToString)
                    costo_unit_corr = CDec(dtt.Rows(y).Item("U_C_UntCst").ToString)
                    ' A zero original cost is treated as 1 to avoid dividing by zero, and so is a
                    ' zero corrected cost when both are zero. For example, 10 → 12 prints 20.00,
                    ' 10 → 0 prints -100.00, 0 → 5 prints 400.00 and 0 → 0 prints 0.00.
                    If costo_unit_corr = 0 And costo_unit_ori = 0 Then costo_unit_corr = 1
                    If costo_unit_ori = 0 Then costo_unit_ori = 1
                    Costo_total = costo_unit_corr - costo_unit_ori
                    Costo_total = (CType(Costo_total, Double) / costo_unit_ori) * 100
                    linea.SubItems.Add(Format(Costo_total, "#,##0.00"))
                End If

            End If
        Next

        ' Closes the last warehouse section, which the loop never closes itself. If every row had
        ' zero quantity, this prints a 0 subtotal labelled with the first row's warehouse.
        linea = ListView.Items.Add("Z")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" Totales Bodega " & (bodega))
        linea.SubItems.Add(" ")
        linea.SubItems.Add(Tot_credito_me)
        linea.SubItems.Add(" ")
        Tot_Gtot_saldo_B_P = Tot_Gtot_saldo_B_P + Tot_credito_me



        ' The grand total is the sum of all warehouse subtotals, placed in the distributed-amount
        ' column.
        linea = ListView.Items.Add("Z")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" Total General")
        linea.SubItems.Add(Tot_Gtot_saldo_B_P)
        linea.SubItems.Add(" ")

        ' The same list is either printed or exported, and the export receives ltipo prefixed with
        ' "L".
        If Excel = False Then
            ListView.Print_COR(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, sucursal, nro_dec)
        Else
            Cargar_a_Excel("L" + ltipo, ListView)
        End If
    End Sub
    ''' <summary>
    ''' Lists every non-zero-quantity item without warehouse sections and ends with one grand total
    ''' of distributed amounts. Unlike the warehouse variant, totals keep 4 decimals on screen.
    ''' </summary>
    Public Sub Imprimir_COR_Articulo(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As System.Drawing.Icon, ByVal dtt As DataTable, ByVal borrador As Boolean, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal Costoporbodega As Boolean, ByVal concorreccion As String, ByVal sucursal As String, ByVal nro_dec As Integer)
        Dim Imprime_decimales As Boolean = OBJSCOREREPORT.Imprime_decimales
        Dim ListView As New PlistView

        ListView.Columns.Add("Tip", 15, HorizontalAlignment.Left)
        ListView.Columns.Add("Articulo", 120, HorizontalAlignment.Left)
        ListView.Columns.Add("Descripcion", 140, HorizontalAlignment.Left)
        ListView.Columns.Add("Saldo", 55, HorizontalAlignment.Right)
        ListView.Columns.Add("Costo Unit", 70, HorizontalAlignment.Right)
        ListView.Columns.Add("Costo Total", 70, HorizontalAlignment.Right)
        ListView.Columns.Add("Ori", 15, HorizontalAlignment.Center)
        ListView.Columns.Add("Costo Corr.", 70, HorizontalAlignment.Right)
        ListView.Columns.Add("Csto Tot Corr.", 70, HorizontalAlignment.Right)
        ListView.Columns.Add("Monto Distrib.", 70, HorizontalAlignment.Right)
        ListView.Columns.Add(" % Var.", 40, HorizontalAlignment.Right)

        Dim k, y As Integer
        Dim kk As Integer
        Dim l As Integer
        Dim c(10) As Decimal
        Dim saldo(10) As Decimal
        Dim linea As ListViewItem
        Dim tipof, mayor As String
        Dim sign As String = "1"
        Dim s As String = "1"
        Dim Sin_mov As Boolean
        Dim dec_cuenta As String
        Dim Cantidad As Decimal = 0
        Dim Saldocuenta As Decimal = 0
        Dim Debito, credito, Debito_me, credito_me, Saldo_me, Fc, tot_debito, Tot_credito, Tot_debito_me, Tot_credito_me As Decimal
        'Agregado 30012013
        Dim nro_me As Integer
        Dim total_corr, total_ori As Int64
        Dim costo_unit_corr As Double
        Dim costo_unit_ori As Double
        Dim itemcode As String
        'Fin agregado 30012013
        Dim item_name As String
        Dim bodega As String = dtt.Rows(0).Item("U_Wh")
        Dim articulo As String = dtt.Rows(0).Item("U_ItemCode")
        Dim Costo_total, Costo_unitario, costo As Decimal
        For y = 0 To dtt.Rows.Count - 1
            If y = dtt.Rows.Count Then
                s = "0"
            End If
            If s = "0" Then

            Else
                Try
                    ' The whole row is inside a Try, so a non-numeric value, such as a quantity
                    ' that CDec cannot read, stops only that row. A row that fails after Items.Add
                    ' keeps the sub-items added before the failure.
                    If CDec(dtt.Rows(y).Item("U_Qty").ToString) = 0 Then
                    Else
                        linea = ListView.Items.Add("1")



                        linea.SubItems.Add(dtt.Rows(y).Item("U_ItemCode").ToString)
                        item_name = dtt.Rows(y).Item("Item_Name".ToString)
                        linea.SubItems.Add(Mid(item_name, 1, 25))
                        linea.SubItems.Add(CDec(dtt.Rows(y).Item("U_Qty").ToString))

                        Costo_unitario = dtt.Rows(y).Item("U_UnitCost").ToString
                        Costo_unitario = Math.Round(Costo_unitario, 4)
                        linea.SubItems.Add(Costo_unitario)

                        ' Displayed totals keep 4 decimals. For example, quantity 3 at 10.5 shows
                        ' 31.5.
                        Costo_total = dtt.Rows(y).Item("U_Qty").ToString * Costo_unitario
                        Costo_total = Math.Round(Costo_total, 4)
                        linea.SubItems.Add(Costo_total)
                        ' Convert.ToInt64 rounds a Decimal to the nearest whole number, with
                        ' halves going to even. So 31.5 becomes 32, and the distributed amount is
                        ' computed on whole numbers even though the shown totals are not.
                        total_ori = Convert.ToInt64(Costo_total)
                        If dtt.Rows(y).Item("U_Origin") = "P" And dtt.Rows(y).Item("U_N_Rcp_No") = 0 Then
                            linea.SubItems.Add("P*")
                        Else
                            linea.SubItems.Add(dtt.Rows(y).Item("U_Origin").ToString)
                        End If


                        Costo_unitario = dtt.Rows(y).Item("U_C_UntCst").ToString
                        Costo_unitario = Math.Round(Costo_unitario, 4)
                        ' The displayed corrected unit cost is the raw field value, but the
                        ' corrected total below uses the value rounded to 4 decimals.
                        linea.SubItems.Add(CDec(dtt.Rows(y).Item("U_C_UntCst")))
                        Costo_total = dtt.Rows(y).Item("U_Qty").ToString * Costo_unitario
                        Costo_total = Math.Round(Costo_total, 4)
                        linea.SubItems.Add(Costo_total)

                        ' With a corrected unit cost of 12.25, the corrected total shows 36.75,
                        ' which converts to 37. The distributed amount is therefore 37 - 32 = 5,
                        ' not 36.75 - 31.5.
                        total_corr = Convert.ToInt64(Costo_total)
                        Costo_total = total_corr - total_ori
                        linea.SubItems.Add(Costo_total)
                        Tot_credito_me = Tot_credito_me + Costo_total
                        costo_unit_ori = CDec(dtt.Rows(y).Item("U_UnitCost").ToString)
                        costo_unit_corr = CDec(dtt.Rows(y).Item("U_C_UntCst").ToString)

                        If costo_unit_corr = 0 And costo_unit_ori = 0 Then costo_unit_corr = 1
                        If costo_unit_ori = 0 Then costo_unit_ori = 1
                        Costo_total = costo_unit_corr - costo_unit_ori
                        Costo_total = (CType(Costo_total, Double) / costo_unit_ori) * 100
                        linea.SubItems.Add(Format(Costo_total, "#,##0.00"))
                    End If


                Catch bug As Exception
                    ' The message shows the zero-based index of the failing row, not its item
                    ' code, and the loop continues with the next row.
                    itemcode = y
                    MessageBox.Show(itemcode)
                End Try
            End If
        Next

        ' Only a grand total is added here; Tot_credito_me is never reset in this method.
        linea = ListView.Items.Add("Z")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(" Total General")
        linea.SubItems.Add(Tot_credito_me)
        linea.SubItems.Add(" ")
        If Excel = False Then
            ListView.Print_COR(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, sucursal, nro_dec)
        Else
            Cargar_a_Excel("L" + ltipo, ListView)
        End If
    End Sub
    ''' <summary>
    ''' Builds a voucher with one line per account balance and a closing total line. It always
    ''' prints through Print_COR with no icon, the draft flag set and no third title. There is no
    ''' Excel path.
    ''' </summary>
    Public Sub Comprobante_correc_monetaria(ByVal ltipo As String, ByVal dtt As DataTable, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal fecha As String, ByVal sucursal As String, ByVal nro_dec As Integer)

        Dim ListView As New PlistView

        ' Each detail line adds four sub-items: code, name, debit and credit. These fill the first
        ' five columns, and the last, blank-titled column stays empty.
        ListView.Columns.Add("Tip", 15, HorizontalAlignment.Left)
        ListView.Columns.Add("Cuenta", 70, HorizontalAlignment.Left)
        ListView.Columns.Add("Descripcion", 150, HorizontalAlignment.Left)
        ListView.Columns.Add("Debe ", 55, HorizontalAlignment.Right)
        ListView.Columns.Add("    Haber ", 70, HorizontalAlignment.Right)
        ListView.Columns.Add("           ", 50, HorizontalAlignment.Right)

        Dim j, kk, i, l As Integer
        Dim k As Long
        Dim linea As ListViewItem
        Dim tipof, mayor As String
        Dim sign As String = "1"
        Dim s As String = "1"
        Dim Debito, credito, Debito_me, credito_me, Saldo_me, Fc, tot_debito, Tot_credito, Tot_debito_me, Tot_credito_me As Decimal
        Dim Saldotemp As Long = 0
        Dim Saldotemp1 As Long = 0
        Dim Tot_Gtot_saldo As Decimal = 0
        Dim Tot_saldo1, Tt_Tp, Tt_TP1, Ttp1, Ttp2, Ttp3, Ttp4, tot_pt, tot_pt1 As Long
        Dim cuenta As String
        Dim arhivo As String
        Dim cta_stock As String
        Dim sin_fp As Boolean
        Dim des_fp, Cadena As String

        ' An empty table produces only the total line, with both totals at 0.00.
        For i = 0 To dtt.Rows.Count - 1
            Try
                ' A failed code lookup does not stop the voucher; the line shows "Error Cuenta"
                ' instead of the bracketed code.
                cuenta = "[" & OBJSCOREREPORT.GetCuenta_Codigo(dtt.Rows(i).Item("U_Cuenta").ToString) & "]"
            Catch es As Exception
                cuenta = "Error Cuenta"
            End Try
            Try
                ' Names are cut to 30 characters, and a failed lookup shows "Error".
                Cadena = OBJSCOREREPORT.GetCuenta_Nombre(dtt.Rows(i).Item("U_Cuenta").ToString)
                Cadena = Mid(Cadena, 1, 30)
            Catch ex2 As Exception
                Cadena = "Error"
            End Try

            linea = ListView.Items.Add("1")
            linea.SubItems.Add(cuenta)
            linea.SubItems.Add(Cadena)

            ' k is a Long, so the balance is rounded to a whole number on assignment. The sign is
            ' then flipped: a negative stored balance becomes a debit and a positive one becomes a
            ' credit.
            k = CDec(dtt.Rows(i).Item("U_Saldo").ToString)
            k = k * -1

            ' For example, U_Saldo -1500 gives k = 1500, so Debe shows 1,500.00. U_Saldo 800 gives
            ' k = -800, which is made positive again and shown under Haber as 800.00.
            If k > 0 Then
                linea.SubItems.Add(Format(k, "#,##0.00"))
                linea.SubItems.Add(Format(credito, "#,##0.00"))
                Tot_Gtot_saldo = Tot_Gtot_saldo + k
            Else
                k = k * -1
                linea.SubItems.Add(Format(credito, "#,##0.00"))
                linea.SubItems.Add(Format(k, "#,##0.00"))

                Tot_credito = Tot_credito + k

            End If
        Next


        ' The total line puts the summed debits and summed credits in the Debe and Haber columns,
        ' formatted like the detail lines.
        linea = ListView.Items.Add("Z")
        linea.SubItems.Add(" Total Comprobante")
        linea.SubItems.Add(" ")
        linea.SubItems.Add(Format(Tot_Gtot_saldo, "#,##0.00"))
        linea.SubItems.Add(Format(Tot_credito, "#,##0.00"))

        Dim icono As System.Drawing.Icon = Nothing
        Dim borrador As Boolean = True
        ' fecha is not passed on; the third title slot is Nothing, and the printout is always
        ' marked as a draft.
        ListView.Print_COR(ltipo, icono, borrador, empresa, titulo1, titulo2, Nothing, sucursal, nro_dec)

    End Sub
#End Region


End Class
