' Builds a general-ledger style report from a DataTable of account rows, grouped by account, and
' then either prints it or sends it to Excel. One pass over the rows fills a PlistView, and a
' change in the "Cuenta" value closes the previous account's group. Each group has an
' opening-balance row, movement rows, and period and accumulated subtotals. Running totals across
' all accounts feed two grand-total rows at the end. The rows must already be sorted so that each
' account's rows are contiguous.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class OBJSREPORTS
    ''' <summary>
    ''' Needs at least one row in dtt, because row 0 is read before the loop. Columns 0 to 6 are
    ''' read by position for headers, and the columns Cuenta, Comprob, Débito, Crédito, Nombre,
    ''' Glosa and fecha are read by name.
    ''' </summary>
    Public Sub Imprimir_Mayor(Excel As Boolean, ltipo As String, icono As Icon, dtt As DataTable, borrador As Boolean, empresa As String,
                              titulo1 As String, titulo2 As String, titulo3 As String, nro_dec As Integer)
        Dim Fila, r_fecha, i As Integer
        Dim TotalDebe, totalhaber, SaldoInic_Debe, SaldoInic_Haber As Decimal
        Dim saldo_resultado, SaldoFin_Debe, SaldoFin_Haber, saldoP_Debe, saldoP_Haber As Decimal
        ' Every row added below gets a first-column tag: S for account headers and opening
        ' balances, M for movements, Z for subtotal, total and spacer rows.
        Dim Lista_Agrupado As New PlistView
        Dim lvwItem As ListViewItem
        Dim comp1 As String = "1"
        Dim primerc1 As String = "1"
        Dim saldoIA As Decimal = 0 : Dim saldoFA As Decimal = 0
        Dim scuenta As String

        ' Each item below adds exactly eight subitems after the tag, matching these nine columns.
        ' Note that column 3 is shown before column 2.
        Lista_Agrupado.Columns.Add("Tip", 20, HorizontalAlignment.Center)
        Lista_Agrupado.Columns.Add(dtt.Columns(0).ColumnName, 100, HorizontalAlignment.Center)
        Lista_Agrupado.Columns.Add(dtt.Columns(1).ColumnName, 150, HorizontalAlignment.Left)
        Lista_Agrupado.Columns.Add(dtt.Columns(3).ColumnName, 120, HorizontalAlignment.Left)
        Lista_Agrupado.Columns.Add(dtt.Columns(2).ColumnName, 50, HorizontalAlignment.Right)
        Lista_Agrupado.Columns.Add(dtt.Columns(4).ColumnName, 70, HorizontalAlignment.Right)
        Lista_Agrupado.Columns.Add(dtt.Columns(5).ColumnName, 80, HorizontalAlignment.Right)
        Lista_Agrupado.Columns.Add(dtt.Columns(6).ColumnName, 80, HorizontalAlignment.Right)
        Lista_Agrupado.Columns.Add("Saldo", 80, HorizontalAlignment.Right)
        TotalDebe = 0 : totalhaber = 0

        ' Tracks the current account, and the loop compares each row against it to detect a group
        ' boundary.
        scuenta = dtt.Rows(0)("Cuenta")

        ' Blank S row placed ahead of the first account header.
        lvwItem = Lista_Agrupado.Items.Add("S") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
        lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
        lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
        i = 0
        Dim debe, haber, saldo As Decimal

        ' A Comprob value of 0 marks the row as the account's opening balance rather than a
        ' movement.
        If dtt.Rows(i)("Comprob") = 0 Then

            ' Replaces "." with SepDecimal before CDec, which parses using the current culture's
            ' separator.
            debe = CDec(Replace(dtt.Rows(i)("Débito").ToString, ".", SepDecimal))
            haber = CDec(Replace(dtt.Rows(i)("Crédito").ToString, ".", SepDecimal))

            lvwItem = Lista_Agrupado.Items.Add("S") : lvwItem.SubItems.Add("[" & dtt.Rows(i)("Cuenta").ToString & "]")
            lvwItem.SubItems.Add(dtt.Rows(i)("Nombre").ToString) : lvwItem.SubItems.Add("Saldo Anterior ")
            lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
            lvwItem.SubItems.Add(debe)
            lvwItem.SubItems.Add(haber)
            ' The shown saldo is opening debit minus credit; for example, 100 debit and 40 credit
            ' show 60.
            saldo = debe - haber
            If saldo >= 0 Then
                SaldoInic_Debe = saldo
                SaldoInic_Haber = 0
            Else
                SaldoInic_Debe = 0
                SaldoInic_Haber = saldo * -1
            End If


            SaldoInic_Debe = debe
            SaldoInic_Haber = haber

            lvwItem.SubItems.Add(saldo)

            ' SaldoFin starts from this first row and is then incremented for every later row,
            ' openings included.
            SaldoFin_Haber = haber
            SaldoFin_Debe = debe

            ' Blank S row separating the opening line from the account's movements.
            lvwItem = Lista_Agrupado.Items.Add("S") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
            lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
            lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
        Else
            ' The first account has no opening row, so a zero "Saldo Anterior" line is shown, and
            ' this same row is then listed as the first movement.
            debe = CDec(Replace(dtt.Rows(i)("Débito").ToString, ".", SepDecimal))
            haber = CDec(Replace(dtt.Rows(i)("Crédito").ToString, ".", SepDecimal))

            lvwItem = Lista_Agrupado.Items.Add("S") : lvwItem.SubItems.Add("[" & dtt.Rows(i)("Cuenta").ToString & "]")
            lvwItem.SubItems.Add(dtt.Rows(i)("Nombre").ToString) : lvwItem.SubItems.Add("Saldo Anterior ")
            lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
            lvwItem.SubItems.Add(0)
            lvwItem.SubItems.Add(0)
            lvwItem.SubItems.Add(0)


            saldo = 0
            SaldoInic_Haber = 0
            SaldoInic_Debe = 0

            SaldoInic_Debe = 0
            SaldoInic_Haber = 0


            lvwItem = Lista_Agrupado.Items.Add("M") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
            lvwItem.SubItems.Add(dtt.Rows(i)("Glosa").ToString.Trim) : lvwItem.SubItems.Add(dtt.Rows(i)("Comprob"))
            lvwItem.SubItems.Add(getfechaddmmaaa(dtt.Rows(i)("fecha").ToString))
            lvwItem.SubItems.Add(debe)
            lvwItem.SubItems.Add(haber)
            lvwItem.SubItems.Add(" ")

            ' Seeds the period sums with this first movement; the loop adds the rest.
            saldoP_Haber = haber
            saldoP_Debe = debe

            SaldoFin_Haber = haber
            SaldoFin_Debe = debe

        End If

        ' Starts at 1 because row 0 was handled above.
        For i = 1 To dtt.Rows.Count - 1

            debe = CDec(Replace(dtt.Rows(i)("Débito").ToString, ".", SepDecimal))
            haber = CDec(Replace(dtt.Rows(i)("Crédito").ToString, ".", SepDecimal))

            ' Same account: add a movement row and accumulate the period debit and credit sums.
            If scuenta = dtt.Rows(i)("Cuenta") Then
                lvwItem = Lista_Agrupado.Items.Add("M") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
                lvwItem.SubItems.Add(dtt.Rows(i)("Glosa").ToString.Trim) : lvwItem.SubItems.Add(dtt.Rows(i)("Comprob"))
                lvwItem.SubItems.Add(getfechaddmmaaa(dtt.Rows(i)("fecha").ToString))
                lvwItem.SubItems.Add(debe)
                lvwItem.SubItems.Add(haber)
                lvwItem.SubItems.Add(" ")
                SaldoP_Haber += haber
                SaldoP_Debe += debe
            Else
                ' Account changed: close the previous group before starting the new one.
                lvwItem = Lista_Agrupado.Items.Add("Z") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
                lvwItem.SubItems.Add("Saldo Periódo ") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
                lvwItem.SubItems.Add(SaldoP_Debe) : lvwItem.SubItems.Add(SaldoP_Haber)
                saldo_resultado = SaldoP_Debe - SaldoP_Haber
                lvwItem.SubItems.Add(saldo_resultado)

                ' The grand period totals only ever receive period sums, so opening-balance rows
                ' never enter them.
                TotalDebe += SaldoP_Debe : totalhaber += SaldoP_Haber


                ' Accumulated balance is the opening amounts plus the period sums. Opening 100/40
                ' with movements 10/25 gives 110/65 and a balance of 45.
                lvwItem = Lista_Agrupado.Items.Add("Z") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
                lvwItem.SubItems.Add("Saldo Acumulado ") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
                lvwItem.SubItems.Add(SaldoInic_Debe + SaldoP_Debe) : lvwItem.SubItems.Add(SaldoInic_Haber + SaldoP_Haber)


                saldo_resultado = (SaldoInic_Debe + SaldoP_Debe) - (SaldoInic_Haber + SaldoP_Haber)
                lvwItem.SubItems.Add(saldo_resultado)

                ' Reset so the new account's period sums start from zero.
                SaldoP_Debe = 0
                SaldoP_Haber = 0

                lvwItem = Lista_Agrupado.Items.Add("Z") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
                lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
                lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")


                ' The new account's first row is either its opening balance or, when Comprob is
                ' not 0, a movement that needs a zero opening line.
                If dtt.Rows(i)("Comprob") = 0 Then
                    lvwItem = Lista_Agrupado.Items.Add("S") : lvwItem.SubItems.Add("[" & dtt.Rows(i)("Cuenta").ToString & "]")
                    lvwItem.SubItems.Add(dtt.Rows(i)("Nombre").ToString) : lvwItem.SubItems.Add("Saldo Anterior ")
                    lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
                    lvwItem.SubItems.Add(debe)
                    lvwItem.SubItems.Add(haber)
                    saldo = debe - haber
                    If saldo >= 0 Then
                        SaldoInic_Debe = saldo
                        SaldoInic_Haber = 0
                    Else
                        SaldoInic_Debe = 0
                        SaldoInic_Haber = saldo * -1
                    End If

                    SaldoInic_Debe = debe
                    SaldoInic_Haber = haber

                    lvwItem.SubItems.Add(saldo)
                Else
                    lvwItem = Lista_Agrupado.Items.Add("S") : lvwItem.SubItems.Add("[" & dtt.Rows(i)("Cuenta").ToString & "]")
                    lvwItem.SubItems.Add(dtt.Rows(i)("Nombre").ToString) : lvwItem.SubItems.Add("Saldo Anterior ")
                    lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
                    lvwItem.SubItems.Add(0)
                    lvwItem.SubItems.Add(0)
                    lvwItem.SubItems.Add(0)


                    saldo = 0
                    SaldoInic_Haber = 0
                    SaldoInic_Debe = 0

                    SaldoInic_Debe = 0
                    SaldoInic_Haber = 0


                    ' Because the period sums were reset just above, this movement starts the new
                    ' account's period total.
                    lvwItem = Lista_Agrupado.Items.Add("M") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
                    lvwItem.SubItems.Add(dtt.Rows(i)("Glosa").ToString.Trim) : lvwItem.SubItems.Add(dtt.Rows(i)("Comprob"))
                    lvwItem.SubItems.Add(getfechaddmmaaa(dtt.Rows(i)("fecha").ToString))
                    lvwItem.SubItems.Add(debe)
                    lvwItem.SubItems.Add(haber)
                    lvwItem.SubItems.Add(" ")

                    saldoP_Haber += haber
                    saldoP_Debe += debe

                End If

                ' Updated only on a change, so later rows of the same account take the first
                ' branch.
                scuenta = dtt.Rows(i)("Cuenta")

            End If

            ' Runs for every row, whichever branch was taken, so the final "Total General"
            ' includes both openings and movements.
            SaldoFin_Haber += haber
            SaldoFin_Debe += debe

        Next

        ' The loop adds period sums only when the account changes, so the last account's sums are
        ' added here.
        TotalDebe += SaldoP_Debe : totalhaber += SaldoP_Haber

        ' Closing period and accumulated rows for the last account, built the same way as inside
        ' the loop.
        lvwItem = Lista_Agrupado.Items.Add("Z") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
        lvwItem.SubItems.Add("Saldo Periodo  ") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
        lvwItem.SubItems.Add(SaldoP_Debe) : lvwItem.SubItems.Add(SaldoP_Haber)
        saldo_resultado = SaldoP_Debe - SaldoP_Haber
        lvwItem.SubItems.Add(saldo_resultado)

        lvwItem = Lista_Agrupado.Items.Add("Z") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
        lvwItem.SubItems.Add("Saldo Acumulado ") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
        lvwItem.SubItems.Add(SaldoInic_Debe + SaldoP_Debe) : lvwItem.SubItems.Add(SaldoInic_Haber + SaldoP_Haber)


        saldo_resultado = (SaldoInic_Debe + SaldoP_Debe) - (SaldoInic_Haber + SaldoP_Haber)
        lvwItem.SubItems.Add(saldo_resultado)


        SaldoP_Debe = 0
        SaldoP_Haber = 0

        ' The period-only total across all accounts, which excludes opening balances.
        lvwItem = Lista_Agrupado.Items.Add("Z") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
        lvwItem.SubItems.Add("Total General Periodo") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
        lvwItem.SubItems.Add(TotalDebe) : lvwItem.SubItems.Add(totalhaber)

        saldo_resultado = TotalDebe - totalhaber
        lvwItem.SubItems.Add(saldo_resultado)

        ' The overall total built from SaldoFin, which covers every row including the openings.
        lvwItem = Lista_Agrupado.Items.Add("Z") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
        lvwItem.SubItems.Add("Total General ") : lvwItem.SubItems.Add(" ") : lvwItem.SubItems.Add(" ")
        lvwItem.SubItems.Add(SaldoFin_Debe) : lvwItem.SubItems.Add(SaldoFin_Haber)

        saldo_resultado = SaldoFin_Debe - SaldoFin_Haber
        lvwItem.SubItems.Add(saldo_resultado)


        ' Either prints the list through PlistView or passes it to Cargar_a_Excel with "L"
        ' prefixed to the report type.
        If Not Excel Then
            Lista_Agrupado.Print_Balance_Monedas(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Cargar_a_Excel("L" & ltipo, Lista_Agrupado)
        End If
    End Sub


End Class
