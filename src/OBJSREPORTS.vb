' Builds an account-auxiliary ledger from a DataTable into a 14-column PlistView, then prints it
' or exports it to Excel. The rows are grouped first by account code (FormatCode) and then by
' business partner (Cardcode). A single pass over the rows writes a header row whenever the
' account or the partner changes, one row per movement, and total rows when a group closes. Three
' running sums of the local amount are kept: one per partner, one per account and one for the
' whole report. A group closes whenever a value differs from the row before, so rows must arrive
' sorted by account and then partner, or one account splits into several blocks. The partner RUT
' comes from the shared OBJSCOREREPORT object, and the finished list goes to PlistView.Print_AUX
' or to Cargar_a_Excel.
Partial Public Class OBJSREPORTS
    ' Taken from Eventos when the first report is built, as PlistView does.
    Private Shared OBJSCOREREPORT As Object = Eventos.OBJSCOREREPORT

    ''' <summary>
    ''' dtt must hold at least one row, because row 0 is read before the loop. Its columns are read
    ''' by name: FormatCode, AcctName, Cardcode, Cardname, Tipo, TaxDate, memo, TransId, Docnum,
    ''' Folionum, DocDueDate, Dias_pago, Dias_doc, Doccur, FCTotal, Doctotal and Docrate. ltipo
    ''' chooses the RUT lookup and prefixes the Excel export name, and nro_dec is passed only to the
    ''' printed output.
    ''' </summary>
    Public Sub Imprimir_Auxiliar_Cuenta(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As System.Drawing.Icon, ByVal dtt As DataTable, ByVal dttSALDO As DataTable, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal historico As Boolean, Version_BD_2007 As String, nro_dec As Integer)
        Dim lsaldo_per_ant_d As Decimal, lsaldo_total As Decimal
        Dim lsaldo_per_ant_h As Decimal
        Dim lEliminador As Decimal

        Dim lcta_ant As String, lsaldo_celda As String, lsaldo_celdah As String

        Dim reg As System.Windows.Forms.ListViewItem
        Dim lplistview As PlistView = New PlistView()

        ' Each header is two lines joined by vbCrLf, so one-line titles start with an empty line
        ' to line up with the two-line ones. The number is the column width. Every row added below
        ' supplies exactly 14 values, in this column order: the item text fills column 0 and 13
        ' subitems fill the rest.
        lplistview.Columns.Add(vbCrLf + "T", 10, HorizontalAlignment.Left)
        lplistview.Columns.Add(vbCrLf + "Fecha", 50, HorizontalAlignment.Left)
        lplistview.Columns.Add(vbCrLf + "Tipo", 87, HorizontalAlignment.Left)
        lplistview.Columns.Add(vbCrLf + "Glosa", 150, HorizontalAlignment.Left)
        lplistview.Columns.Add(vbCrLf + "Combte.", 40, HorizontalAlignment.Left)
        lplistview.Columns.Add(vbCrLf + "Núm", 40, HorizontalAlignment.Right)
        lplistview.Columns.Add(vbCrLf + "Folio", 50, HorizontalAlignment.Right)
        lplistview.Columns.Add(vbCrLf + "Vcto", 50, HorizontalAlignment.Center)
        lplistview.Columns.Add("Dias" + vbCrLf + "Pag", 25, HorizontalAlignment.Right)
        lplistview.Columns.Add("Dias" + vbCrLf + "Doc", 25, HorizontalAlignment.Right)
        lplistview.Columns.Add(vbCrLf + "Mon", 25, HorizontalAlignment.Center)
        lplistview.Columns.Add("Monto" + vbCrLf + "Docto", 65, HorizontalAlignment.Right)
        lplistview.Columns.Add("Monto" + vbCrLf + "Local", 65, HorizontalAlignment.Right)
        lplistview.Columns.Add(vbCrLf + "Tasa", 50, HorizontalAlignment.Right)

        Dim lCodigo_BP As String, ldatos As String
        Dim ldebe As String, lhaber As String
        Dim lhay_datos As Boolean
        Dim lfila0 As System.Windows.Forms.ListViewItem
        Dim lcta_ca As Boolean
        Dim ldec As Decimal
        Dim ldato As String
        Dim vdecimales As String

        lCodigo_BP = Trim(dtt.Rows(0).Item("FormatCode").ToString)

        lcta_ant = Trim(dtt.Rows(0).Item("Cardcode").ToString)
        ' ldebe doubles as the loop's stop flag: it stays "1" while rows remain and becomes "0" on
        ' the pass one past the last row.
        ldebe = "1" : lhaber = "1" : lhay_datos = False
        lsaldo_per_ant_d = 0
        lsaldo_per_ant_h = 0
        lCodigo_BP = ""
        lsaldo_celda = ""
        lCodigo_BP = ""
        lfila0 = Nothing
        lcta_ca = False

        Dim lcta0 As Decimal
        Dim lcta1 As Decimal, ltotal As Decimal
        lcta0 = 0
        lcta1 = 0

        ' An empty previous partner guarantees that the first row opens a partner header without
        ' writing a partner total first.
        lcta_ant = ""
        Dim lvariacion As String = ""
        Dim lprint_total As Decimal

        lsaldo_per_ant_d = 0
        lsaldo_per_ant_h = 0

        Dim vCodigo As String
        Dim vimprimin As Boolean
        Dim lsaldototal As Decimal
        Dim ldocrate As Decimal
        Dim lcodigo_Ant As String
        lsaldototal = 0
        lprint_total = 0
        ' An empty previous account makes the first row open an account header, and the inner test
        ' skips the closing totals, since there is no earlier account to close.
        lcodigo_Ant = ""
        vimprimin = False
        ltotal = 0
        Dim RJ As String

        If True Then
            ' The loop runs one index past the last row. At that index ldebe turns "0" and the
            ' loop exits before any row is read, so the last partner and account are closed after
            ' the loop instead.
            For fila = 0 To dtt.Rows.Count
                If fila = dtt.Rows.Count Then ldebe = "0"
                If ldebe <> "0" Then
                    lhay_datos = True
                    ' A change of FormatCode closes the previous account, if there was one, and
                    ' opens the next.
                    If lcodigo_Ant <> Trim(dtt.Rows(fila).Item("FormatCode")).ToString Then
                        If lcodigo_Ant <> "" Then
                            ' Rows of single spaces act as blank spacer lines between blocks. The
                            ' first column of every row holds a tag naming the row kind (TC, TR,
                            ' M, ZR, ZC, ZG).
                            reg = lplistview.Items.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")

                            ' The partner total is written in the Monto Local column (index 12).
                            ' It holds the partner's opening balance plus every movement Doctotal
                            ' summed since its header. The sum is reset here so the next partner
                            ' starts from zero.
                            reg = lplistview.Items.Add("ZR")
                            reg.SubItems.Add("Totales ")
                            reg.SubItems.Add("Código : ")
                            reg.SubItems.Add(lcta_ant)
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(lsaldo_per_ant_d)
                            reg.SubItems.Add(" ")
                            lsaldo_per_ant_d = 0

                            reg = lplistview.Items.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")

                            ' The account total sits in the same column and covers every partner
                            ' of the account; it is reset after writing.
                            reg = lplistview.Items.Add("ZC")
                            reg.SubItems.Add("Totales ")
                            reg.SubItems.Add("Cuenta : ")
                            reg.SubItems.Add("[" & lcodigo_Ant & "]")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(lsaldototal)
                            reg.SubItems.Add(" ")
                            lsaldototal = 0
                            ' Clearing the previous partner forces a fresh TR header under the new
                            ' account, even when the partner is the same as the last row's.
                            ' Together with vimprimin, it stops the partner total from being
                            ' written a second time in this same pass.
                            vimprimin = True
                            lcta_ant = ""
                        End If

                        reg = lplistview.Items.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")

                        ' Account header: the code in brackets followed by the account name.
                        reg = lplistview.Items.Add("TC")
                        reg.SubItems.Add("Cuenta : ")
                        reg.SubItems.Add("[" & dtt.Rows(fila).Item("FormatCode").ToString & "]")
                        reg.SubItems.Add(dtt.Rows(fila).Item("AcctName").ToString)
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        lcodigo_Ant = Trim(dtt.Rows(fila).Item("FormatCode").ToString)
                    End If

                    ' A partner change, or the forced one after an account change, writes the
                    ' previous partner's total and then a new partner header that carries the
                    ' opening balance.
                    If lcta_ant <> Trim(dtt.Rows(fila).Item("Cardcode")).ToString Then
                        ' This writes the partner total only when a partner change happens inside
                        ' the same account; across accounts, the account-change block has already
                        ' written it.
                        If lcta_ant <> "" And vimprimin = False Then
                            reg = lplistview.Items.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")

                            reg = lplistview.Items.Add("ZR")
                            reg.SubItems.Add("Totales ")
                            reg.SubItems.Add("Código : ")
                            reg.SubItems.Add(lcta_ant)
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(" ")
                            reg.SubItems.Add(lsaldo_per_ant_d)
                            reg.SubItems.Add(" ")
                            lsaldo_per_ant_d = 0
                        End If

                        ' vimprimin is reset as soon as a partner header is written, so the next
                        ' partner change in this account closes its group normally.
                        vimprimin = False
                        reg = lplistview.Items.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")

                        reg = lplistview.Items.Add("TR")
                        reg.SubItems.Add("Código : ")
                        reg.SubItems.Add(dtt.Rows(fila).Item("Cardcode").ToString)

                        ' Mid keeps at most the first 25 characters of the partner name so it fits
                        ' the Glosa column.
                        reg.SubItems.Add(Mid(dtt.Rows(fila).Item("Cardname").ToString, 1, 25))
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add("Rut:")
                        ' The RUT lookup passes "C" for CXC and "S" for PXC. Any other ltipo puts
                        ' the literal text "Error 824" in the RUT cell instead of a lookup result.
                        Select Case ltipo
                            Case "CXC"
                                reg.SubItems.Add(OBJSCOREREPORT.GetBPRUT("C", dtt.Rows(fila).Item("Cardcode").ToString))
                            Case "PXC"
                                reg.SubItems.Add(OBJSCOREREPORT.GetBPRUT("S", dtt.Rows(fila).Item("Cardcode").ToString))
                            Case Else
                                reg.SubItems.Add("Error 824")
                        End Select

                        ' The opening balance comes only from the row that opens the partner
                        ' group, and only when its Tipo is aSaldo. If that first row is a
                        ' movement, the header shows 0 and the row is still written below as an M
                        ' line. A later aSaldo row of the same partner is neither shown nor
                        ' summed, because aSaldo rows never reach the movement branch.
                        If dtt.Rows(fila).Item("Tipo").ToString = "aSaldo" AndAlso Not IsDBNull(dtt.Rows(fila).Item("Doctotal")) Then
                            ' The dot is swapped for Eventos.SepDecimal before CDec, which parses
                            ' by the current culture. A null Doctotal shows as 0, as for movements.
                            ldec = CDec(Replace(dtt.Rows(fila).Item("Doctotal").ToString, ".", Eventos.SepDecimal))
                        Else
                            ldec = 0
                        End If
                        reg.SubItems.Add(ldec)
                        ' Each opening balance feeds all three totals. Example: opening 100 and
                        ' movements 50 and −20 give a partner total of 130. A second partner with
                        ' opening 0 and a movement of 30 gives 30. If both sit in one account,
                        ' that account's total is 160, and the grand total also grows by 160.
                        lsaldo_per_ant_d = lsaldo_per_ant_d + ldec
                        lsaldototal = lsaldototal + ldec
                        lprint_total = lprint_total + ldec
                        ' In the opening-balance row, the Tasa column holds a text marker rather
                        ' than a rate.
                        reg.SubItems.Add("<-S.Inicial")
                        lcta_ant = Trim(dtt.Rows(fila).Item("Cardcode").ToString)

                        ' A blank line separates the partner header from its movement rows.
                        reg = lplistview.Items.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                        reg.SubItems.Add(" ")
                    End If
                    ' Every non-aSaldo row becomes one M line, including the row that just opened
                    ' a header.
                    If dtt.Rows(fila).Item("Tipo").ToString <> "aSaldo" Then
                        reg = lplistview.Items.Add("M")

                        ' Both dates pass through getfechaddmmaaa before display. Memo is trimmed
                        ' and cut to 30 characters.
                        ldatos = getfechaddmmaaa(dtt.Rows(fila).Item("TaxDate").ToString)
                        reg.SubItems.Add(ldatos)
                        reg.SubItems.Add(Trim(dtt.Rows(fila).Item("Tipo").ToString))
                        reg.SubItems.Add(Mid(Trim(dtt.Rows(fila).Item("memo").ToString), 1, 30))
                        reg.SubItems.Add(dtt.Rows(fila).Item("TransId").ToString)
                        reg.SubItems.Add(dtt.Rows(fila).Item("Docnum").ToString)
                        reg.SubItems.Add(dtt.Rows(fila).Item("Folionum").ToString)
                        ldatos = getfechaddmmaaa(dtt.Rows(fila).Item("DocDueDate").ToString)
                        reg.SubItems.Add(ldatos)
                        reg.SubItems.Add(dtt.Rows(fila)("Dias_pago"))
                        reg.SubItems.Add(dtt.Rows(fila)("Dias_doc"))
                        reg.SubItems.Add(Trim(dtt.Rows(fila).Item("Doccur").ToString))

                        ' FCTotal, the document-currency amount, fills Monto Docto and counts as 0
                        ' when null. It is shown only and feeds no total.
                        If IsDBNull(dtt.Rows(fila).Item("FCTotal")) Then
                            ldocrate = 0
                        Else
                            ldocrate = CDec(Replace(dtt.Rows(fila).Item("FCTotal").ToString, ".", Eventos.SepDecimal))
                        End If
                        reg.SubItems.Add(ldocrate)

                        ' Doctotal is the only movement amount added to the partner, account and
                        ' grand totals, so every Z row sums local amounts.
                        If IsDBNull(dtt.Rows(fila).Item("Doctotal")) Then
                            ldocrate = 0
                        Else
                            ldocrate = CDec(Replace(dtt.Rows(fila).Item("Doctotal").ToString, ".", Eventos.SepDecimal))
                        End If
                        reg.SubItems.Add(ldocrate)
                        lsaldo_per_ant_d = lsaldo_per_ant_d + ldocrate
                        lsaldototal = lsaldototal + ldocrate
                        lprint_total = lprint_total + ldocrate

                        ' Docrate fills the Tasa column, 0 when null, and is display-only.
                        ' ldocrate is reused for all three parsed values, so it must be added
                        ' right after each parse.
                        If IsDBNull(dtt.Rows(fila).Item("Docrate")) Then
                            ldocrate = 0
                        Else
                            ldocrate = CDec(Replace(dtt.Rows(fila).Item("Docrate").ToString, ".", Eventos.SepDecimal))
                        End If
                        reg.SubItems.Add(ldocrate)
                    End If
                Else
                    ' Reached only on the extra pass past the last row.
                    Exit For
                End If
            Next
        End If
        ' lhay_datos is set by every processed row, so with a non-empty table the last partner and
        ' account are always closed here, followed by the grand total.
        If lhay_datos Then

            reg = lplistview.Items.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")

            ' This closes the last partner with the same ZR layout used inside the loop.
            reg = lplistview.Items.Add("ZR")
            reg.SubItems.Add("Totales ")
            reg.SubItems.Add("Código : ")
            reg.SubItems.Add(lcta_ant)
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(lsaldo_per_ant_d)
            reg.SubItems.Add(" ")
            lsaldo_per_ant_d = 0

            reg = lplistview.Items.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")

            ' This closes the last account. lsaldototal is not reset here because nothing follows
            ' it.
            reg = lplistview.Items.Add("ZC")
            reg.SubItems.Add("Totales ")
            reg.SubItems.Add("Cuenta : ")
            reg.SubItems.Add("[" & lcodigo_Ant & "]")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(lsaldototal)
            reg.SubItems.Add(" ")

            reg = lplistview.Items.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")

            ' The grand total is the sum of every opening balance and movement Doctotal across all
            ' accounts. It equals the sum of all ZC totals written above.
            reg = lplistview.Items.Add("ZG")
            reg.SubItems.Add("Total")
            reg.SubItems.Add("General")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(" ")
            reg.SubItems.Add(lprint_total)
            reg.SubItems.Add(" ")
        End If

        ' The same list feeds either the print path, which also receives the icon, company, three
        ' titles and decimal count, or the Excel export named by ltipo followed by "AUXCTA".
        If Excel = False Then
            lplistview.Print_AUX(ltipo, icono, True, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Cargar_a_Excel(ltipo & "AUXCTA", lplistview)
        End If
    End Sub

End Class
