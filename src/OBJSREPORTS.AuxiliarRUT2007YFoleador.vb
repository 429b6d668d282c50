' Builds an auxiliary ledger report grouped by RUT and by account from a DataTable of document
' rows, and either prints it or loads it into an Excel sheet; it also passes folio-page printing
' straight to PlistView. The ledger method reads the rows once, in order. It writes a header row
' whenever Lictradnum or FormatCode changes, a movement row for each row that is not an opening
' balance, and a subtotal row whenever a group closes. It keeps running totals at account, RUT and
' report level in local variables. Rows must arrive grouped by Lictradnum and, within each RUT, by
' FormatCode; otherwise one RUT or account appears as several separate groups.
Imports SAPbobsCOM

Partial Public Class OBJSREPORTS


    ''' <summary>
    ''' Fills a 16-column PlistView with typed rows, then sends it to Print_AUX or, when Excel is
    ''' True, to Cargar_a_Excel. dtt must have at least one row, because row 0 is read before the
    ''' loop. Amounts are read as invariant-style strings and converted with SepDecimal. mone_prov
    ''' and historico together decide whether the second amount series comes from FCTotal or
    ''' SCTotal.
    ''' </summary>
    Public Sub Imprimir_Auxiliar_RUT_V2007(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As System.Drawing.Icon, ByVal dtt As DataTable, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal historico As Boolean, ByVal Version_BD_2007 As String, ByVal mone_prov As String, ByVal nro_dec As Integer)

        ' Column order fixes the cell positions used below. Column 0 holds a row code ("TR", "TC",
        ' "M", "ZC", "ZR", "ZG", or " " for a spacer), columns 1 to 10 hold descriptive fields,
        ' columns 11 to 14 hold amounts and column 15 holds the rate. Every row added later has
        ' exactly 16 cells: the item text plus 15 subitems.
        Dim plist As New SAP_Libros_50.PlistView
        plist.Columns.Add("" & vbCrLf & "T", 10, HorizontalAlignment.Left)
        plist.Columns.Add("" & vbCrLf & "Fecha", 65, HorizontalAlignment.Left)
        plist.Columns.Add("" & vbCrLf & "Tipo", 87, HorizontalAlignment.Left)
        plist.Columns.Add("" & vbCrLf & "Glosa", 140, HorizontalAlignment.Left)
        plist.Columns.Add("" & vbCrLf & "Combte.", 40, HorizontalAlignment.Left)
        plist.Columns.Add("" & vbCrLf & "Núm", 40, HorizontalAlignment.Right)
        plist.Columns.Add("" & vbCrLf & "Folio", 50, HorizontalAlignment.Right)
        plist.Columns.Add("" & vbCrLf & "Vcto", 65, HorizontalAlignment.Center)
        plist.Columns.Add("Dias" & vbCrLf & "Pag", 25, HorizontalAlignment.Right)
        plist.Columns.Add("Dias" & vbCrLf & "Doc", 25, HorizontalAlignment.Right)
        plist.Columns.Add("" & vbCrLf & "Mon", 25, HorizontalAlignment.Center)

        ' Columns 11 to 14 take amounts. Total rows put their local figure in 11 and their
        ' second-series figure in 13. The opening-balance row uses 12 and 14 instead.
        plist.Columns.Add("Monto" & vbCrLf & "C/D(ML)", 65, HorizontalAlignment.Right)

        plist.Columns.Add("Sdo Vencido" & vbCrLf & " (ML)", 65, HorizontalAlignment.Right)
        plist.Columns.Add("Monto" & vbCrLf & "C/D(MS)", 65, HorizontalAlignment.Right)
        plist.Columns.Add("Sdo Vencido" & vbCrLf & " (MS)", 65, HorizontalAlignment.Right)

        plist.Columns.Add("" & vbCrLf & "Tasa", 40, HorizontalAlignment.Right)
        Dim ni As Integer
        Dim cont1 As Integer = 0
        Dim cont2 As Integer = 0
        Dim cadena As String
        Dim codigo As String
        Dim protab As Double
        Dim protab_f As Double
        Dim protabd As Double
        Dim protabn As Double
        Dim protabd_f As Double
        Dim protabn_f As Double

        Dim Total_s_ini As Decimal
        Dim Total_c_ini As Decimal
        Dim Total_cg_ini As Decimal

        Dim Total_s_ini_f As Decimal
        Dim Total_c_ini_f As Decimal
        Dim Total_cg_ini_f As Decimal

        Dim Total_c_ini_gen As Decimal
        Dim Total_c_ini_gen_f As Decimal

        Dim DEBE As Decimal
        Dim HABER As Decimal
        Dim dt_d As Decimal
        Dim dt_d_f As Decimal
        Dim dt_h As Decimal
        Dim dt_h_f As Decimal

        Dim SIMBOLO As String

        Dim rs As DataTable
        Dim rsd As DataTable

        Dim lcta As Decimal
        Dim lcod_ant As String
        Dim lrut_ant As String
        Dim itm As ListViewItem
        Dim ltotal As String
        Dim ltotald As String
        Dim ltotalh As String
        Dim marca As Boolean
        Dim lmarca As String
        Dim lcodigo As String
        Dim lrut As String
        Dim ltipo1 As String
        Dim si As Boolean
        Dim fe As String

        Dim lvalor As Decimal

        Dim ln As Integer

        ' Reading row 0 here throws if dtt is empty, so callers must pass a non-empty table.
        lcodigo = Trim(dtt.Rows(0).Item("FormatCode").ToString)
        lrut = Trim(dtt.Rows(0).Item("Lictradnum").ToString)

        Dim itmm As ListViewItem
        ' lFormatCode acts only as a loop sentinel. It stays "1" for real rows and becomes "0" on
        ' the pass after the last row.
        Dim lFormatCode As String = "1"
        Dim lFormatCode_ant As String = ""
        Dim lMarca_ant As Boolean = False
        Dim lcta_si As Boolean = False
        Dim lrut_codigo As String = ""
        Dim elrut As String = ""
        ' Six accumulators are used below. Total_s_ini / Total_cg_ini are the account totals
        ' (local / second series). Total_s_ini_f / Total_cg_ini_f are the RUT totals.
        ' Total_c_ini_gen / Total_c_ini_gen_f are the report totals, and they are never reset.
        Dim ls_inicial As Decimal = 0

        Dim tasa As Decimal
        Dim ltipo_ant As String

        Dim comb_ant As String
        Dim es_dpp_inic As Boolean = False
        Dim es_dpp As Boolean
        Dim nro_lineas As Integer = dtt.Rows.Count

        ' The loop runs one pass beyond the last row index. That extra pass (ln = Rows.Count) only
        ' sets the sentinel and exits, so Rows(Count) is never read.
        For ln = 0 To nro_lineas
            ' With 3 rows, ln takes 0, 1, 2 for data and then 3. At 3 lFormatCode becomes "0" and
            ' the Else branch leaves the loop.
            If ln = (dtt.Rows.Count) Then lFormatCode = "0"
            If lFormatCode <> "0" Then
                ' Set on every data row, so after the loop it is True exactly when at least one
                ' row was processed. It controls whether the closing totals are written.
                lMarca_ant = True
                ' A RUT change is detected against the trimmed Lictradnum of the previous group.
                ' The first row always counts as a change because lrut_codigo starts empty.
                If lrut_codigo <> Trim(dtt.Rows(ln).Item("Lictradnum")).ToString Then
                    ' Closes the previous RUT before opening the new one. First the account total
                    ' (ZC) of its last account is written, then the RUT total (ZR). Both sets of
                    ' accumulators are reset after they are written.
                    If lrut_codigo <> "" Then
                        itmm = plist.Items.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")

                        ' Account subtotal. Total_s_ini goes under column 11 and Total_cg_ini
                        ' under column 13, with "[code]" of the account being closed in column 3.
                        itmm = plist.Items.Add("ZC")
                        itmm.SubItems.Add("Totales ")
                        itmm.SubItems.Add("Cuenta : ")
                        itmm.SubItems.Add("[" + lFormatCode_ant + "]")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(Total_s_ini)
                        itmm.SubItems.Add(" ")

                        ' historico affects these totals only through the earlier FCTotal/SCTotal
                        ' choice; both branches add the same value.
                        If Not historico Then
                            itmm.SubItems.Add(Total_cg_ini)
                        Else
                            itmm.SubItems.Add(Total_cg_ini)
                        End If
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        ' Resetting here, before the new RUT's opening balance is added, keeps the
                        ' account totals from carrying over between RUTs.
                        Total_s_ini = 0
                        Total_cg_ini = 0

                        itmm = plist.Items.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")

                        ' RUT subtotal, built from the _f accumulators, which cover every account
                        ' of the RUT plus its opening balance.
                        itmm = plist.Items.Add("ZR")
                        itmm.SubItems.Add("Totales ")
                        itmm.SubItems.Add("Rut : ")
                        itmm.SubItems.Add(lrut_codigo)
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(Total_s_ini_f)
                        itmm.SubItems.Add(" ")
                        If Not historico Then
                            itmm.SubItems.Add(Total_cg_ini_f)
                        Else
                            itmm.SubItems.Add(Total_cg_ini_f)
                        End If
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")

                        Total_s_ini_f = 0
                        Total_cg_ini_f = 0

                    End If

                    itmm = plist.Items.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")

                    ' RUT header. It shows the Lictradnum and the first 25 characters of Cardname,
                    ' and places the "Saldo Inicial" label in column 11 with the balance amounts
                    ' in columns 12 and 14.
                    itmm = plist.Items.Add("TR")                 '  COLOCA PALABRA RUT : 
                    itmm.SubItems.Add("Rut : ")
                    itmm.SubItems.Add(dtt.Rows(ln).Item("Lictradnum").ToString)
                    itmm.SubItems.Add(Mid(dtt.Rows(ln).Item("Cardname").ToString, 1, 25))
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add("Saldo Inicial")
                    ' The opening balance is taken only from the first row of a new RUT, when that
                    ' row's Tipo is "aSaldo". An "aSaldo" row found anywhere else is neither
                    ' printed nor totalled, because of the check before the movement row.
                    If dtt.Rows(ln).Item("Tipo").ToString = "aSaldo" Then
                        ' The dot is swapped for SepDecimal so that the implicit String-to-Decimal
                        ' conversion, which uses the current culture, reads the fraction. For
                        ' example, with a comma separator "1500.25" becomes "1500,25".
                        Total_c_ini = Replace(dtt.Rows(ln).Item("MontoDoc").ToString, ".", SepDecimal)
                        ' The second series uses FCTotal only when mone_prov is "Y" and the report
                        ' is not historical. In every other case it uses SCTotal.
                        If mone_prov = "Y" And Not historico Then
                            Total_c_ini_f = Replace(dtt.Rows(ln).Item("FCTotal").ToString, ".", SepDecimal)
                        Else
                            Total_c_ini_f = Replace(dtt.Rows(ln).Item("SCTotal").ToString, ".", SepDecimal)
                        End If
                    Else
                        ' A RUT without a leading "aSaldo" row starts at zero, but its header row
                        ' still shows a 0 opening balance.
                        Total_c_ini = 0
                        Total_c_ini_f = 0
                    End If
                    itmm.SubItems.Add(Total_c_ini)
                    ' The opening balance is added at all three levels. Because the account totals
                    ' were just reset, it becomes part of the first account's ZC subtotal as well
                    ' as the RUT and report totals.
                    Total_s_ini_f = Total_s_ini_f + Total_c_ini
                    Total_s_ini = Total_s_ini + Total_c_ini
                    Total_c_ini_gen = Total_c_ini_gen + Total_c_ini
                    Total_cg_ini_f = Total_cg_ini_f + Total_c_ini_f
                    Total_cg_ini = Total_cg_ini + Total_c_ini_f
                    Total_c_ini_gen_f = Total_c_ini_gen_f + Total_c_ini_f
                    itmm.SubItems.Add(" ")
                    If Not historico Then
                        itmm.SubItems.Add(Total_c_ini_f)
                    Else
                        itmm.SubItems.Add(Total_c_ini_f)
                    End If
                    itmm.SubItems.Add(" ")
                    ' Remembered trimmed, matching the trimmed comparison above, so trailing
                    ' spaces in Lictradnum do not start a new group.
                    lrut_codigo = Trim(dtt.Rows(ln).Item("Lictradnum").ToString)

                    ' Clearing the previous account forces the account-header block below to run
                    ' for the new RUT without writing another ZC. That ZC was already written in
                    ' the RUT-closing block.
                    lFormatCode_ant = ""
                End If

                ' An account change within the same RUT, or the first account of a new RUT, opens
                ' a new account section.
                If lFormatCode_ant <> Trim(dtt.Rows(ln).Item("FormatCode")).ToString Then

                    ' This branch is skipped right after a RUT change, because lFormatCode_ant was
                    ' just cleared.
                    If lFormatCode_ant <> "" Then
                        itmm = plist.Items.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")

                        itmm = plist.Items.Add("ZC")
                        itmm.SubItems.Add("Totales ")
                        itmm.SubItems.Add("Cuenta : ")
                        itmm.SubItems.Add("[" + lFormatCode_ant + "]")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(Total_s_ini)
                        itmm.SubItems.Add(" ")
                        If Not historico Then
                            itmm.SubItems.Add(Total_cg_ini)
                        Else
                            itmm.SubItems.Add(Total_cg_ini)
                        End If
                        itmm.SubItems.Add(" ")
                        itmm.SubItems.Add(" ")
                        ' Only the account totals are reset here. The RUT and report totals keep
                        ' accumulating across accounts.
                        Total_s_ini = 0
                        Total_cg_ini = 0

                    End If

                    itmm = plist.Items.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")

                    ' Account header: the bracketed FormatCode and the AcctName, framed by a
                    ' spacer row before and after it.
                    itmm = plist.Items.Add("TC")
                    itmm.SubItems.Add("Cuenta : ")
                    itmm.SubItems.Add("[" + dtt.Rows(ln).Item("FormatCode").ToString + "]")
                    itmm.SubItems.Add(dtt.Rows(ln).Item("AcctName").ToString)
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")

                    ' Stored trimmed, so the comparison against the trimmed FormatCode of the next
                    ' row matches.
                    lFormatCode_ant = Trim(dtt.Rows(ln).Item("FormatCode").ToString)

                    itmm = plist.Items.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(" ")

                End If

                ' Opening-balance rows are never written as movements. Their amounts reach the
                ' totals only through the RUT-header block.
                If dtt.Rows(ln).Item("Tipo").ToString <> "aSaldo" Then


                    ' Movement row. The dates are reformatted by getfechaddmmaaa, the memo is cut
                    ' to 30 characters, and Dias_pago and Dias_doc are added as they are.
                    itmm = plist.Items.Add("M")
                    fe = getfechaddmmaaa(dtt.Rows(ln).Item("TaxDate").ToString)
                    itmm.SubItems.Add(fe)
                    itmm.SubItems.Add(Trim(dtt.Rows(ln).Item("Tipo").ToString))
                    itmm.SubItems.Add(Mid(Trim(dtt.Rows(ln).Item("memo").ToString), 1, 30))
                    itmm.SubItems.Add(dtt.Rows(ln).Item("TransId").ToString)
                    itmm.SubItems.Add(dtt.Rows(ln).Item("Docnum").ToString)
                    itmm.SubItems.Add(dtt.Rows(ln).Item("Folionum").ToString)
                    fe = getfechaddmmaaa(dtt.Rows(ln).Item("DocDueDate").ToString)
                    itmm.SubItems.Add(fe)
                    itmm.SubItems.Add(dtt.Rows(ln).Item("Dias_pago"))
                    itmm.SubItems.Add(dtt.Rows(ln).Item("Dias_doc"))
                    itmm.SubItems.Add(Trim(dtt.Rows(ln).Item("Doccur").ToString))


                    ' MontoDoc goes to column 11 and adds to the account, RUT and report local
                    ' totals, the same three levels as the opening balance.
                    dt_d = Replace(dtt.Rows(ln).Item("MontoDoc").ToString, ".", SepDecimal)
                    itmm.SubItems.Add(dt_d)
                    Total_s_ini_f = Total_s_ini_f + dt_d
                    Total_s_ini = Total_s_ini + dt_d
                    Total_c_ini_gen = Total_c_ini_gen + dt_d

                    ' Doctotal is shown in column 12 but is not added to any total.
                    dt_d_f = Replace(dtt.Rows(ln).Item("Doctotal").ToString, ".", SepDecimal)
                    itmm.SubItems.Add(dt_d_f)

                    ' The same FCTotal/SCTotal rule as for the opening balance, so opening and
                    ' movement amounts in the second series come from the same source column.
                    If mone_prov = "Y" And Not historico Then
                        dt_h_f = Replace(dtt.Rows(ln).Item("FCTotal").ToString, ".", SepDecimal)
                    Else
                        dt_h_f = Replace(dtt.Rows(ln).Item("SCTotal").ToString, ".", SepDecimal)
                    End If
                    ' The second-series amount feeds the three second-series accumulators that end
                    ' up in column 13 of the ZC, ZR and ZG rows.
                    Total_cg_ini_f = Total_cg_ini_f + dt_h_f
                    Total_cg_ini = Total_cg_ini + dt_h_f
                    Total_c_ini_gen_f = Total_c_ini_gen_f + dt_h_f

                    If Not historico Then
                        itmm.SubItems.Add(dt_h_f)
                    Else
                        itmm.SubItems.Add(dt_h_f)
                    End If

                    ' A null Docrate is shown as 0. Any other value goes through the same
                    ' SepDecimal conversion as the amounts.
                    If IsDBNull(dtt.Rows(ln).Item("Docrate")) Then
                        tasa = 0
                    Else
                        tasa = Replace(dtt.Rows(ln).Item("Docrate").ToString, ".", SepDecimal)
                    End If
                    itmm.SubItems.Add(" ")
                    itmm.SubItems.Add(tasa)
                End If

            Else
                ' Reached only on the sentinel pass after the last row.
                Exit For
            End If      ''lFormatCode <> "0"
        Next


        ' Closes the last open account and RUT, which the loop cannot close because no later row
        ' differs from them. The report grand total follows.
        If lMarca_ant Then

            itmm = plist.Items.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")

            ' Total_s_ini and Total_cg_ini here still hold the last account's running sums, since
            ' only a later change would have reset them.
            itmm = plist.Items.Add("ZC")
            itmm.SubItems.Add("Totales ")
            itmm.SubItems.Add("Cuenta : ")
            itmm.SubItems.Add("[" + lFormatCode_ant + "]")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(Total_s_ini)
            itmm.SubItems.Add(" ")
            If Not historico Then
                itmm.SubItems.Add(Total_cg_ini)
            Else
                itmm.SubItems.Add(Total_cg_ini)
            End If
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")


            itmm = plist.Items.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")

            ' Last RUT subtotal; lrut_codigo still holds the last RUT seen in the loop.
            itmm = plist.Items.Add("ZR")
            itmm.SubItems.Add("Totales ")
            itmm.SubItems.Add("Rut : ")
            itmm.SubItems.Add(lrut_codigo)
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(Total_s_ini_f)
            itmm.SubItems.Add(" ")
            If Not historico Then
                itmm.SubItems.Add(Total_cg_ini_f)
            Else
                itmm.SubItems.Add(Total_cg_ini_f)
            End If
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")

            Total_s_ini_f = 0
            Total_cg_ini_f = 0


            itmm = plist.Items.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")

            ' Grand total. It sums every opening balance and every movement across all RUTs, taken
            ' from the two accumulators that the loop never resets.
            itmm = plist.Items.Add("ZG")
            itmm.SubItems.Add("Total")
            itmm.SubItems.Add("General")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(Total_c_ini_gen)
            itmm.SubItems.Add(" ")
            If Not historico Then
                itmm.SubItems.Add(Total_c_ini_gen_f)
            Else
                itmm.SubItems.Add(Total_c_ini_gen_f)
            End If
            itmm.SubItems.Add(" ")
            itmm.SubItems.Add(" ")
        End If

        ' Printing passes ltipo and the title lines to Print_AUX. The Excel path gets a sheet key
        ' built as ltipo & "AUXCOD".
        If Not Excel Then
            plist.Print_AUX(ltipo, icono, True, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Try
                ' Only the Excel export is wrapped. A failure there is shown in a message box
                ' rather than returned to the caller.
                Cargar_a_Excel(ltipo & "AUXCOD", plist)
            Catch ex As Exception
                ' The message shows the exception text and its stack trace, separated by two CR/LF
                ' pairs.
                MessageBox.Show(ex.ToString & " " & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.StackTrace, "Error al Generar Planilla", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Creates a fresh PlistView and passes the folio range desde..hasta, the output target flag
    ''' and the company header fields straight to PrintFolio.
    ''' </summary>
    Public Sub Imprimir_Foleador(ByVal icono As System.Drawing.Icon, ByVal desde As Integer, ByVal hasta As Integer, ByVal pantalla As Boolean, ByVal rut As String, ByVal razonsocial As String, ByVal direccion As String, ByVal comuna As String, ByVal ciudad As String, ByVal giro As String, ByVal representante As String, ByVal titulo As String, ByVal nro_dec As Integer)
        Dim plist As New PlistView

        plist.PrintFolio(icono, desde, hasta, pantalla, rut, razonsocial, direccion, comuna, ciudad, giro, representante, titulo)
    End Sub
End Class
