' Builds a customer/supplier ledger report grouped by account and by business partner, then prints
' it or sends it to Excel. The one method reads the detail table in order. It writes an account
' header whenever FormatCode changes and a partner header whenever Cardcode changes. Movement rows
' follow under those headers, and partner, account and grand totals close each group. Three pairs
' of running sums (partner, account, report) are fed from the same amounts and reset at different
' breaks. The rows are therefore expected to arrive sorted by account and then by partner.
Partial Public Class OBJSREPORTS
    ''' <summary>
    ''' Fills a fresh PlistView row by row from dtt and hands it to Print_AUX when Excel is False,
    ''' or to Cargar_a_Excel otherwise. historico and mone_prov only decide which secondary-currency
    ''' amounts are read and shown. dttSALDO, Version_BD_2007, ltipo's prefix use and the icon are
    ''' passed through or ignored here.
    ''' </summary>
    Public Sub Imprimir_Auxiliar_Cuenta_V2007(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As Icon, ByVal dtt As DataTable, ByVal dttSALDO As DataTable, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal historico As Boolean, ByVal Version_BD_2007 As String, ByVal mone_prov As String, ByVal nro_dec As Integer)

        Dim lv As New PlistView
        Dim lista As ListViewItem
        Dim i As Integer, fecha As String, columnas As String
        Dim afecto As Decimal, colrut As Integer, ii As Integer

        Dim fila As Integer, saldo_Cuenta As Decimal, saldo_Cuenta_ME As Decimal, COLOR As Integer
        Dim ter As Decimal, tot As Decimal, ter_ME As Decimal, tot_me As Decimal, mone_comprob As Decimal
        Dim saldo As Decimal, total_saldo As Decimal



        ' The view has 15 columns, so every row below is built as one item plus 14 subitems to
        ' keep the cells aligned. The first column holds a short row-kind code: TC, TR, M, ZR, ZC,
        ' ZG, or a blank spacer.
        lv.Columns.Add("" + vbNewLine + "T", 10, HorizontalAlignment.Left)
        lv.Columns.Add("" + vbNewLine + "Fecha", 50, HorizontalAlignment.Left)
        lv.Columns.Add("" + vbNewLine + "Tipo", 80, HorizontalAlignment.Left)
        lv.Columns.Add("" + vbNewLine + "Glosa", 150, HorizontalAlignment.Left)
        lv.Columns.Add("" + vbNewLine + "Combte.", 40, HorizontalAlignment.Left)
        lv.Columns.Add("" + vbNewLine + "Núm", 40, HorizontalAlignment.Right)
        lv.Columns.Add("" + vbNewLine + "Folio", 50, HorizontalAlignment.Right)
        lv.Columns.Add("" + vbNewLine + "Vcto", 50, HorizontalAlignment.Center)

        lv.Columns.Add("Dias" + vbNewLine + "Pag", 25, HorizontalAlignment.Right)
        lv.Columns.Add("Dias" + vbNewLine + "Doc", 25, HorizontalAlignment.Right)


        lv.Columns.Add("" + vbNewLine + "Mon", 25, HorizontalAlignment.Center)
        lv.Columns.Add("Monto" + vbNewLine + "C/D(ML)", 65, HorizontalAlignment.Right)
        lv.Columns.Add("Sdo Vencido" + vbNewLine + " (ML)", 65, HorizontalAlignment.Right)
        lv.Columns.Add("Monto" + vbNewLine + "C/D(MS)", 65, HorizontalAlignment.Right)
        lv.Columns.Add("Sdo Vencido" + vbNewLine + " (MS)", 65, HorizontalAlignment.Right)

        Dim Transid As Integer
        ' dtt must hold at least one row, because row 0 is read before the loop runs.
        Dim aCtacode As String = Trim(dtt.Rows(0).Item("FormatCode").ToString)
        Dim aRut As String = Trim(dtt.Rows(0).Item("Cardcode").ToString)

        ' Cargo acts as an end-of-data flag. It stays "1" for every real row and becomes "0" only
        ' on the extra pass where i equals Rows.Count.
        Dim detalle As String = "1"
        Dim Cargo As String = "1"
        Dim hayfilas As Boolean = False
        Dim CodCliente_ant As String = ""
        Dim CtaCtble_ant As String = ""
        Dim monto_doc As Decimal = 0
        Dim SCTotal_doc As Decimal = 0
        ' Set when an account break has just closed the current partner. The next partner break
        ' then does not write a second partner total.
        Dim vimprimin As Boolean
        Dim lateCtacte As String = ""
        Dim filaSaldos As Integer = 0

        ' The loop runs one step past the last row (0 to Count inclusive). That extra step only
        ' sets Cargo and jumps out, so dtt.Rows(i) is never read out of range.
        For i = 0 To dtt.Rows.Count
            If i = dtt.Rows.Count Then
                Cargo = "0"
            End If
            If Cargo <> "0" Then
                hayfilas = True

                ' An account change closes the previous partner and account before the new account
                ' header is written. Example: rows A/P1 and A/P2, then B/P2. The B row writes ZR
                ' for P2 and ZC for A, then TC for B. Because CodCliente_ant is cleared, it also
                ' writes a fresh TR for P2.
                If CtaCtble_ant <> Trim(dtt.Rows(i).Item("FormatCode")).ToString Then

                    ' On the first row there is no previous account, so only the header part below
                    ' runs.
                    If CtaCtble_ant <> "" Then
                        lista = lv.Items.Add(" ") 'vacio
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")

                        ' The partner total comes first because the partner group ends together
                        ' with its account.
                        lista = lv.Items.Add("ZR")
                        lista.SubItems.Add("Totales ")
                        lista.SubItems.Add("Código : ")
                        lista.SubItems.Add(CodCliente_ant)
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(tot)
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(ter)
                        lista.SubItems.Add(" ")
                        ' Partner sums restart here so the next partner under the new account
                        ' starts from zero.
                        tot = 0 : ter = 0

                        lista = lv.Items.Add(" ") 'vacio
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista = lv.Items.Add("ZC")
                        lista.SubItems.Add("Totales ")
                        lista.SubItems.Add("Cuenta : ")
                        lista.SubItems.Add("[" + CtaCtble_ant + "]")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(saldo_Cuenta)
                        lista.SubItems.Add(" ")
                        ' For historical runs the account total in the secondary currency is left
                        ' empty. The local-currency total is still shown.
                        If Not historico Then
                            lista.SubItems.Add(saldo_Cuenta_ME)
                        Else
                            lista.SubItems.Add(" ")
                        End If
                        lista.SubItems.Add(" ")
                        saldo_Cuenta = 0 : saldo_Cuenta_ME = 0
                        vimprimin = True 'para no repetir encabezado cliente
                        ' Clearing the partner forces the partner-break branch below to write a TR
                        ' header for the next row, even when the same partner continues under the
                        ' new account.
                        CodCliente_ant = ""
                    End If


                    lista = lv.Items.Add(" ") 'vacio
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")


                    ' Account header row: the account code in brackets and the account name.
                    lista = lv.Items.Add("TC")
                    lista.SubItems.Add("Cuenta : ")
                    lista.SubItems.Add("[" + dtt.Rows(i).Item("FormatCode").ToString + "]")
                    lista.SubItems.Add(dtt.Rows(i).Item("AcctName").ToString)
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")

                    ' Stored trimmed, and the comparison above also trims, so trailing spaces in
                    ' FormatCode do not cause false breaks.
                    CtaCtble_ant = Trim(dtt.Rows(i).Item("FormatCode").ToString)

                End If

                ' Partner break. It writes the previous partner's total unless the account break
                ' already did, then writes the new partner header. That header row also carries
                ' the opening-balance amounts when this row is an aSaldo row.
                If CodCliente_ant <> Trim(dtt.Rows(i).Item("Cardcode")).ToString Then

                    ' vimprimin is True when the account break above has just written this
                    ' partner's totals and reset tot/ter. Skipping them here avoids a duplicate ZR
                    ' row with zeros.
                    If CodCliente_ant <> "" And Not vimprimin Then
                        lista = lv.Items.Add(" ") 'vacio
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista = lv.Items.Add("ZR")
                        lista.SubItems.Add("Totales ")
                        lista.SubItems.Add("Código : ")
                        lista.SubItems.Add(CodCliente_ant)
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(" ")
                        lista.SubItems.Add(tot)
                        lista.SubItems.Add(" ")
                        If Not historico Then
                            lista.SubItems.Add(ter)
                        Else
                            lista.SubItems.Add(ter)
                        End If
                        lista.SubItems.Add(" ")
                        tot = 0 : ter = 0
                    End If


                    ' Cleared so the next ordinary partner change writes its total again.
                    vimprimin = False
                    lista = lv.Items.Add(" ") 'vacio
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista = lv.Items.Add("TR")
                    lista.SubItems.Add("Código : ")
                    lista.SubItems.Add(dtt.Rows(i).Item("Cardcode").ToString)
                    ' Name truncated to 25 characters to fit the header cells. The tax ID below is
                    ' cut the same way.
                    lista.SubItems.Add(Mid(dtt.Rows(i).Item("Cardname").ToString, 1, 25))
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add("Rut:")
                    lista.SubItems.Add(Mid(dtt.Rows(i).Item("Lictradnum").ToString, 1, 25))

                    ' Only an aSaldo row that starts a partner group supplies an opening balance.
                    ' Any other row starts the partner at zero in both currencies.
                    If dtt.Rows(i).Item("Tipo").ToString = "aSaldo" Then
                        ' MontoDoc is converted here without the separator replacement used for
                        ' the other amounts.
                        monto_doc = CDec(dtt.Rows(i).Item("MontoDoc"))
                        If mone_prov = "Y" And Not historico Then
                            ' With mone_prov "Y" on a non-historical run, the partner's
                            ' foreign-currency total (FCTotal) is used. Otherwise the
                            ' system-currency total (SCTotal) is used. The same choice is made for
                            ' movements below.
                            SCTotal_doc = CDec(Replace(dtt.Rows(i).Item("FCTotal").ToString, ".", sepDecimal))
                        Else
                            SCTotal_doc = CDec(Replace(dtt.Rows(i).Item("SCTotal").ToString, ".", sepDecimal))
                        End If
                    Else
                        monto_doc = 0
                        SCTotal_doc = 0
                    End If

                    ' These amounts sit at positions 12 and 14, the Sdo Vencido (ML) and (MS)
                    ' columns, as in the tax-ID ledger; the RUT keeps the wide column 11. They are
                    ' added into the totals below like any movement.
                    lista.SubItems.Add(monto_doc)

                    ' Each amount feeds three levels at once. tot/ter are the partner sums,
                    ' saldo_Cuenta/saldo_Cuenta_ME the account sums, and total_saldo/saldo the
                    ' report sums, which are never reset. Example: opening 100 and movements 50
                    ' and 30 for one partner give tot = 180 and add 180 to both the account and
                    ' grand totals.
                    tot = tot + monto_doc
                    saldo_Cuenta = saldo_Cuenta + monto_doc
                    total_saldo = total_saldo + monto_doc
                    ter = ter + SCTotal_doc
                    saldo_Cuenta_ME = saldo_Cuenta_ME + SCTotal_doc
                    saldo = saldo + SCTotal_doc

                    ' Marks the two amounts on this header row as the opening balance.
                    lista.SubItems.Add("<-S.Inicial")
                    lista.SubItems.Add(SCTotal_doc)
                    ' Set after the header is written so the following rows of this partner do not
                    ' trigger another break.
                    CodCliente_ant = Trim(dtt.Rows(i).Item("Cardcode").ToString)

                    lista = lv.Items.Add(" ") 'vacio
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")
                    lista.SubItems.Add(" ")

                End If
                ' Every non-aSaldo row becomes one movement row. An aSaldo row that is not first
                ' in its partner group matches neither this branch nor the header branch, and adds
                ' nothing.
                If dtt.Rows(i).Item("Tipo").ToString <> "aSaldo" Then
                    lista = lv.Items.Add("M")
                    ' Dates are reformatted by getfechaddmmaaa from the raw column text, both for
                    ' the document date and for the due date below.
                    fecha = getfechaddmmaaa(dtt.Rows(i).Item("TaxDate").ToString)
                    lista.SubItems.Add(fecha)
                    lista.SubItems.Add(Trim(dtt.Rows(i).Item("Tipo").ToString))
                    lista.SubItems.Add(Mid(Trim(dtt.Rows(i).Item("memo").ToString), 1, 30))
                    lista.SubItems.Add(dtt.Rows(i).Item("TransId").ToString)
                    lista.SubItems.Add(dtt.Rows(i).Item("Docnum").ToString)
                    lista.SubItems.Add(dtt.Rows(i).Item("Folionum").ToString)
                    fecha = getfechaddmmaaa(dtt.Rows(i).Item("DocDueDate").ToString)
                    lista.SubItems.Add(fecha)
                    lista.SubItems.Add(dtt.Rows(i).Item("Dias_pago"))
                    lista.SubItems.Add(dtt.Rows(i).Item("Dias_doc"))
                    lista.SubItems.Add(Trim(dtt.Rows(i).Item("Doccur").ToString))

                    ' The dot is swapped for sepDecimal so that CDec, which parses using the
                    ' current culture, reads text stored with a dot separator correctly.
                    monto_doc = CDec(Replace(dtt.Rows(i).Item("MontoDoc").ToString, ".", sepDecimal))
                    lista.SubItems.Add(monto_doc)
                    ' Doctotal is displayed in the Sdo Vencido (ML) column but is not added to any
                    ' total.
                    monto_doc = CDec(Replace(dtt.Rows(i).Item("Doctotal").ToString, ".", sepDecimal))
                    lista.SubItems.Add(monto_doc)

                    ' MontoDoc is read again because monto_doc was just overwritten with Doctotal.
                    ' Totals are built from MontoDoc.
                    monto_doc = CDec(Replace(dtt.Rows(i).Item("MontoDoc").ToString, ".", sepDecimal))
                    tot = tot + monto_doc
                    saldo_Cuenta = saldo_Cuenta + monto_doc
                    total_saldo = total_saldo + monto_doc
                    ' Same currency choice as for the opening balance, so partner, account and
                    ' grand totals in the second currency stay consistent.
                    If mone_prov = "Y" And Not historico Then
                        SCTotal_doc = CDec(Replace(dtt.Rows(i).Item("FCTotal").ToString, ".", sepDecimal))
                    Else
                        SCTotal_doc = CDec(Replace(dtt.Rows(i).Item("SCTotal").ToString, ".", sepDecimal))
                    End If
                    ter = ter + SCTotal_doc
                    saldo_Cuenta_ME = saldo_Cuenta_ME + SCTotal_doc
                    saldo = saldo + SCTotal_doc
                    lista.SubItems.Add(SCTotal_doc)

                    ' FCTotal_ME is shown in the last column only and is not summed.
                    SCTotal_doc = CDec(Replace(dtt.Rows(i).Item("FCTotal_ME").ToString, ".", sepDecimal))
                    lista.SubItems.Add(SCTotal_doc)

                End If
            Else
                ' Reached only on the extra pass after the last row. It leaves the loop so the
                ' closing totals are written once.
                GoTo SALTO_NORMAL
            End If

        Next

SALTO_NORMAL:


        ' hayfilas is set on the first real row, so the closing block runs whenever dtt had any
        ' rows.
        If hayfilas Then
            lista = lv.Items.Add(" ") 'vacio
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")

            ' The partner total is written here without checking vimprimin. The last row never
            ' triggers an account break that could already have written it.
            lista = lv.Items.Add("ZR")
            lista.SubItems.Add("Totales ")
            lista.SubItems.Add("Código : ")
            lista.SubItems.Add(CodCliente_ant)
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(tot)
            lista.SubItems.Add(" ")
            If Not historico Then
                lista.SubItems.Add(ter)
            Else
                lista.SubItems.Add(ter)
            End If
            lista.SubItems.Add(" ")
            ' Only tot is reset here. Nothing reads the partner sums after this point.
            tot = 0

            lista = lv.Items.Add(" ") 'vacio
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            ' Closing total for the last account. As in the account break, the secondary-currency
            ' figure is left blank for historical runs.
            lista = lv.Items.Add("ZC")
            lista.SubItems.Add("Totales ")
            lista.SubItems.Add("Cuenta : ")
            lista.SubItems.Add("[" + CtaCtble_ant + "]")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(saldo_Cuenta)
            lista.SubItems.Add(" ")
            If Not historico Then
                lista.SubItems.Add(saldo_Cuenta_ME)
            Else
                lista.SubItems.Add(" ")
            End If
            lista.SubItems.Add(" ")

            lista = lv.Items.Add(" ") 'vacio
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")

            ' Grand total over every account and partner, taken from the sums that were never
            ' reset.
            lista = lv.Items.Add("ZG")
            lista.SubItems.Add("Total")
            lista.SubItems.Add("General")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(" ")
            lista.SubItems.Add(total_saldo)
            lista.SubItems.Add(" ")
            If Not historico Then
                lista.SubItems.Add(saldo)
            Else
                lista.SubItems.Add(saldo)
            End If
            lista.SubItems.Add(" ")

        End If

        ' nro_dec is passed only to the printed view. The Excel export receives the list as built,
        ' under the name ltipo followed by "AUXCTA".
        If Not Excel Then
            lv.Print_AUX(ltipo, icono, True, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Me.Cargar_a_Excel(ltipo + "AUXCTA", lv)
        End If

    End Sub

End Class
