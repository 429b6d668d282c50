' Turns a DataTable of accounting rows into a tagged PlistView listing, account by account, and
' then prints it or exports it to Excel. Rows are read in table order, and each change in the
' Cuenta value closes the running account and opens the next. Closing writes period and
' accumulated balance lines; opening writes a previous-balance line. The first row of an account
' with Comprob equal to 0 supplies that previous balance, and any other row is listed as a
' movement. Period sums, the account's opening side and the grand totals live in local Decimal
' variables, which the loop either resets or carries from one section to the next.
Partial Public Class OBJSREPORTS

    ''' <summary>
    ''' Expects at least one row, since an empty table fails at Rows(0). It also needs columns named
    ''' Cuenta, Nombre, Glosa, Comprob, fecha, Débito, Crédito, Rut, FolioNum and Tipo, plus at
    ''' least seven columns in all, because headers come from positions 0 to 6. Rows of one account
    ''' must be adjacent, because a later repeat of an account starts a second section for it.
    ''' </summary>
    Public Sub Imprimir_Mayor_tipo(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As Icon, ByVal dtt As DataTable, ByVal borrador As Boolean, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)

        Dim fecha As Object
        Dim lv As New PlistView
        ' The first column holds a one-letter tag per row: S for blank and previous-balance rows,
        ' M for movements, Z for totals and their separator. Every row below adds exactly eleven
        ' subitems, so its cells line up with these twelve columns.
        lv.Columns.Add("Tip", 20, HorizontalAlignment.Center)
        lv.Columns.Add(dtt.Columns(0).ColumnName, 100, HorizontalAlignment.Center)
        lv.Columns.Add(dtt.Columns(1).ColumnName, 150, HorizontalAlignment.Left)
        lv.Columns.Add(dtt.Columns(3).ColumnName, 120, HorizontalAlignment.Left)
        lv.Columns.Add(dtt.Columns(2).ColumnName, 50, HorizontalAlignment.Right)
        lv.Columns.Add(dtt.Columns(4).ColumnName, 70, HorizontalAlignment.Right)
        lv.Columns.Add(dtt.Columns(5).ColumnName, 80, HorizontalAlignment.Right)
        lv.Columns.Add(dtt.Columns(6).ColumnName, 80, HorizontalAlignment.Right)
        lv.Columns.Add("Saldo", 80, HorizontalAlignment.Right)
        lv.Columns.Add("     Rut", 80, HorizontalAlignment.Right)
        lv.Columns.Add("   Docum,", 80, HorizontalAlignment.Right)
        lv.Columns.Add("Tipo,", 80, HorizontalAlignment.Right)

        Dim res As String = "1"
        Dim res2 As String = "1"
        Dim stotal As Decimal
        stotal = 0
        Dim sacum As Decimal
        sacum = 0

        ' Holds the account of the section being built, and is compared with each later row to
        ' find where that account ends.
        Dim cuenta As String = dtt.Rows(0).Item("Cuenta")
        Dim lvi As ListViewItem
        ' Blank leading row before the first account.
        lvi = lv.Items.Add("S")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        ' deber and haber hold the current account's opening balance on its positive side.
        ' dperiodo and hperiodo sum that account's movements, cdx and chx sum the movements of all
        ' accounts, and dact and hact sum every row, including opening balances.
        Dim iJ As Integer = 0
        Dim cd As Decimal
        Dim ch As Decimal
        Dim sact As Decimal
        Dim hact As Decimal
        Dim dact As Decimal
        Dim deber As Decimal
        Dim haber As Decimal
        Dim dperiodo As Decimal
        Dim hperiodo As Decimal
        Dim cdx As Decimal
        Dim chx As Decimal

        ' The first row opens the first account outside the loop, which is why the loop starts at
        ' index 1.
        If dtt.Rows(iJ).Item("Comprob") = 0 Then   'Se consulta si es saldo anterior o si es el saldo anterior consolidado
            ' Periods in the stored text are replaced by SepDecimal before CDec, which parses by
            ' the current culture, so a value that still doesn't parse throws here.
            cd = CDec(Replace(dtt.Rows(iJ).Item("Débito").ToString, ".", SepDecimal)) 'Toma el saldo de las primera linea de ese dataTable
            ch = CDec(Replace(dtt.Rows(iJ).Item("Crédito").ToString, ".", SepDecimal))
            lvi = lv.Items.Add("S")
            lvi.SubItems.Add("[" & dtt.Rows(iJ).Item("Cuenta").ToString & "]")
            lvi.SubItems.Add(dtt.Rows(iJ).Item("Nombre").ToString) ' Se agrega el nombre de la cuenta
            lvi.SubItems.Add("Saldo Anterior ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")

            lvi.SubItems.Add(cd) ' Se agrega el Saldo anterior a la columna saldo del mayor
            lvi.SubItems.Add(ch) '  Se agrega el Saldo anterior a la columna saldo del mayor

            ' The net opening balance is kept on one side only. For Débito 500 and Crédito 800,
            ' sact is -300, so deber is 0 and haber is 300; the Saldo Acumulado lines later add
            ' the movements to these.
            sact = cd - ch
            If sact >= 0 Then
                deber = sact
                haber = 0
            Else
                deber = 0
                haber = sact * -1
            End If
            lvi.SubItems.Add(sact)
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")

            ' The grand totals start from this row's amounts, so an opening balance counts toward
            ' Total General but not toward the period sums.
            hact = ch
            dact = cd
            lvi = lv.Items.Add("S")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
        Else
            cd = CDec(Replace(dtt.Rows(iJ).Item("Débito").ToString, ".", SepDecimal)) 'Toma el saldo de las primera linea de ese dataTable
            ch = CDec(Replace(dtt.Rows(iJ).Item("Crédito").ToString, ".", SepDecimal))
            lvi = lv.Items.Add("S")
            lvi.SubItems.Add("[" & dtt.Rows(iJ).Item("Cuenta").ToString & "]")
            lvi.SubItems.Add(dtt.Rows(iJ).Item("Nombre").ToString) ' Se agrega el nombre de la cuenta
            lvi.SubItems.Add("Saldo Anterior ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(0) ' Se agrega el Saldo anterior a la columna saldo del mayor
            lvi.SubItems.Add(0) '  Se agrega el Saldo anterior a la columna saldo del mayor
            lvi.SubItems.Add(0)
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
            sact = 0
            haber = 0
            deber = 0
            deber = 0
            haber = 0

            ' Movement layout: Glosa, Comprob and the formatted date, then debit and credit, a
            ' blank Saldo cell, and the row's Rut, FolioNum and Tipo.
            lvi = lv.Items.Add("M")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(dtt.Rows(iJ).Item("Glosa").ToString.Trim)
            lvi.SubItems.Add(dtt.Rows(iJ).Item("Comprob"))
            fecha = getfechaddmmaaa(dtt.Rows(iJ).Item("fecha").ToString)
            lvi.SubItems.Add(fecha)

            lvi.SubItems.Add(cd)
            lvi.SubItems.Add(ch)
            lvi.SubItems.Add(" ")
            lvi.SubItems.Add(dtt.Rows(iJ).Item("Rut"))
            lvi.SubItems.Add(dtt.Rows(iJ).Item("FolioNum"))
            lvi.SubItems.Add(dtt.Rows(iJ).Item("Tipo"))
            hperiodo = hperiodo + ch
            dperiodo = dperiodo + cd
            hact = ch
            dact = cd

        End If


        ' A single-row table skips the loop and goes straight to the closing totals.
        For iJ = 1 To dtt.Rows.Count - 1
            cd = CDec(Replace(dtt.Rows(iJ).Item("Débito").ToString, ".", SepDecimal))
            ch = CDec(Replace(dtt.Rows(iJ).Item("Crédito").ToString, ".", SepDecimal))

            ' A row of the same account is always a movement, even when its Comprob is 0, because
            ' only an account's first row is checked for an opening balance.
            If cuenta = dtt.Rows(iJ).Item("Cuenta") Then
                lvi = lv.Items.Add("M")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(dtt.Rows(iJ).Item("Glosa").ToString.Trim)
                lvi.SubItems.Add(dtt.Rows(iJ).Item("Comprob"))
                fecha = getfechaddmmaaa(dtt.Rows(iJ).Item("fecha").ToString)
                lvi.SubItems.Add(fecha)

                lvi.SubItems.Add(cd)
                lvi.SubItems.Add(ch)
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(dtt.Rows(iJ).Item("Rut"))
                lvi.SubItems.Add(dtt.Rows(iJ).Item("FolioNum"))
                lvi.SubItems.Add(dtt.Rows(iJ).Item("Tipo"))
                hperiodo = hperiodo + ch
                dperiodo = dperiodo + cd
            Else

                'Insertar Saldo Período

                lvi = lv.Items.Add("Z")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add("Saldo Periódo ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                ' Closes the previous account: the period line shows its movement sums and their
                ' difference, so debits 200 and credits 50 give 150.
                lvi.SubItems.Add(dperiodo)
                lvi.SubItems.Add(hperiodo)
                sact = dperiodo - hperiodo
                lvi.SubItems.Add(sact)

                ' This account's movements are folded into the all-accounts totals before dperiodo
                ' and hperiodo are reset below.
                cdx = cdx + dperiodo
                chx = chx + hperiodo
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")

                lvi = lv.Items.Add("Z")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add("Saldo Acumulado ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                ' Adds the opening side to the movements. With haber 300 from the opening balance,
                ' debits 200 and credits 50 show 200 and 350, with a balance of -150.
                lvi.SubItems.Add(deber + dperiodo)
                lvi.SubItems.Add(haber + hperiodo)
                sact = (deber + dperiodo) - (haber + hperiodo)
                lvi.SubItems.Add(sact)

                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                ' Resets so the next account's period starts at zero; deber and haber are replaced
                ' when its header row is written.
                dperiodo = 0
                hperiodo = 0

                lvi = lv.Items.Add("Z")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")


                ' The new account's first row decides its header exactly as the table's first row
                ' did.
                If dtt.Rows(iJ).Item("Comprob") = 0 Then   'Se consulta si es saldo anterior o si es el saldo anterior consolidado
                    cd = CDec(Replace(dtt.Rows(iJ).Item("Débito").ToString, ".", SepDecimal))
                    ch = CDec(Replace(dtt.Rows(iJ).Item("Crédito").ToString, ".", SepDecimal))
                    lvi = lv.Items.Add("S")
                    lvi.SubItems.Add("[" & dtt.Rows(iJ).Item("Cuenta").ToString & "]")
                    lvi.SubItems.Add(dtt.Rows(iJ).Item("Nombre").ToString) ' Se agrega el nombre de la cuenta
                    lvi.SubItems.Add("Saldo Anterior ")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add(cd) ' Se agrega el Saldo anterior a la columna saldo del mayor
                    lvi.SubItems.Add(ch) '  Se agrega el Saldo anterior a la columna saldo del mayor
                    sact = cd - ch
                    If sact >= 0 Then
                        deber = sact
                        haber = 0
                    Else
                        deber = 0
                        haber = sact * -1
                    End If
                    lvi.SubItems.Add(sact)
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add(" ")

                Else
                    lvi = lv.Items.Add("S")
                    lvi.SubItems.Add("[" & dtt.Rows(iJ).Item("Cuenta").ToString & "]")
                    lvi.SubItems.Add(dtt.Rows(iJ).Item("Nombre").ToString) ' Se agrega el nombre de la cuenta
                    lvi.SubItems.Add("Saldo Anterior ")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add(0) ' Se agrega el Saldo anterior a la columna saldo del mayor
                    lvi.SubItems.Add(0) '  Se agrega el Saldo anterior a la columna saldo del mayor
                    lvi.SubItems.Add(0)
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add(" ")
                    sact = 0
                    haber = 0
                    deber = 0

                    ' The row that opened the account is also listed as its first movement and
                    ' counted into the freshly reset period sums.
                    lvi = lv.Items.Add("M")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add(dtt.Rows(iJ).Item("Glosa").ToString.Trim)
                    lvi.SubItems.Add(dtt.Rows(iJ).Item("Comprob"))
                    fecha = getfechaddmmaaa(dtt.Rows(iJ).Item("fecha").ToString)
                    lvi.SubItems.Add(fecha)

                    cd = CDec(Replace(dtt.Rows(iJ).Item("Débito").ToString, ".", SepDecimal))
                    ch = CDec(Replace(dtt.Rows(iJ).Item("Crédito").ToString, ".", SepDecimal))
                    lvi.SubItems.Add(cd)
                    lvi.SubItems.Add(ch)
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add(dtt.Rows(iJ).Item("Rut"))
                    lvi.SubItems.Add(dtt.Rows(iJ).Item("FolioNum"))
                    lvi.SubItems.Add(dtt.Rows(iJ).Item("Tipo"))
                    hperiodo = hperiodo + ch
                    dperiodo = dperiodo + cd
                End If


                ' Updated only after the header is written, so the following rows of this account
                ' take the movement branch.
                cuenta = dtt.Rows(iJ).Item("Cuenta")
            End If
            ' Runs for every row after the first, movements and opening balances alike, so Total
            ' General covers all of them.
            hact = hact + ch
            dact = dact + cd

        Next
        ' The last account is never closed inside the loop, so its period sums are added here and
        ' its two closing lines are written below.
        cdx = cdx + dperiodo
        chx = chx + hperiodo

        lvi = lv.Items.Add("Z")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add("Saldo Periodo  ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(dperiodo)
        lvi.SubItems.Add(hperiodo)
        sact = dperiodo - hperiodo
        lvi.SubItems.Add(sact)
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")

        lvi = lv.Items.Add("Z")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add("Saldo Acumulado ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(deber + dperiodo)
        lvi.SubItems.Add(haber + hperiodo)
        sact = (deber + dperiodo) - (haber + hperiodo)
        lvi.SubItems.Add(sact)

        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        dperiodo = 0
        hperiodo = 0

        ' Total General Periodo sums movements only, through cdx and chx, while Total General uses
        ' dact and hact, which also include opening balances. With one account opening at 500/800
        ' and moving 200/50, these show 200/50 and 700/850.
        lvi = lv.Items.Add("Z")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add("Total General Periodo")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(cdx)
        lvi.SubItems.Add(chx)
        sact = cdx - chx
        lvi.SubItems.Add(sact)
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")

        lvi = lv.Items.Add("Z")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add("Total General ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(dact)
        lvi.SubItems.Add(hact)
        sact = dact - hact
        lvi.SubItems.Add(sact)
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")
        lvi.SubItems.Add(" ")


        ' When Excel is False, the list goes to Print_Libro_Mayor with the titles and decimal
        ' count; otherwise it is exported under ltipo prefixed with L.
        If Excel = False Then
            lv.Print_Libro_Mayor(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Cargar_a_Excel("L" + ltipo, lv)
        End If


    End Sub
End Class
