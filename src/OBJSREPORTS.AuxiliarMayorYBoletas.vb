' Builds two accounting reports in a PlistView and either prints it or passes it to
' Cargar_a_Excel. Imprimir_Auxiliar_Mayor walks ledger rows grouped by FormatCode. For each
' account it writes a header with the opening balance, one line per movement with a running
' balance, and a totals line, and it ends with a grand total. Imprimir_LIBRO_BOLETAS copies fixed
' columns plus a variable run of amount columns and writes a subtotal at each change of tipo,
' closing with tipo "6", tipo "7" and overall totals. Both close a group whenever the key differs
' from the previous row's, so input must be ordered by that key for each group to appear once; a
' code in the first cell marks each line's kind.
Partial Public Class OBJSREPORTS

    ''' <summary>
    ''' Fills a nine-column PlistView from dtt and sends it to Print_AUX, or to Cargar_a_Excel named
    ''' ltipo &amp; "AUXCTA" when Excel is True. Version_BD_2007 selects the amount source: "N"
    ''' reads the Debit and Credit columns, and any other value reads the signed MontoDoc.
    ''' </summary>
    Public Sub Imprimir_Auxiliar_Mayor(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As System.Drawing.Icon, ByVal dtt As DataTable, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal historico As Boolean, ByVal Version_BD_2007 As String, ByVal nro_dec As Integer)
        Dim IMPRIME_LIBRO As New PlistView
        IMPRIME_LIBRO.Columns.Add("" + vbCrLf + "T", 10, HorizontalAlignment.Left)
        IMPRIME_LIBRO.Columns.Add("" + vbCrLf + "Fecha", 50, HorizontalAlignment.Center)
        IMPRIME_LIBRO.Columns.Add("" + vbCrLf + "RUT", 80, HorizontalAlignment.Left)
        IMPRIME_LIBRO.Columns.Add("" + vbCrLf + "Glosa", 150, HorizontalAlignment.Left)
        IMPRIME_LIBRO.Columns.Add("" + vbCrLf + "Comprob", 40, HorizontalAlignment.Right)
        IMPRIME_LIBRO.Columns.Add("" + vbCrLf + "Vcto", 50, HorizontalAlignment.Center)
        IMPRIME_LIBRO.Columns.Add("Monto" + vbCrLf + "Débito", 65, HorizontalAlignment.Right)
        IMPRIME_LIBRO.Columns.Add("Monto" + vbCrLf + "Crédito", 65, HorizontalAlignment.Right)
        IMPRIME_LIBRO.Columns.Add("" + vbCrLf + "Saldo", 50, HorizontalAlignment.Right)
        Dim i As Integer
        Dim x As Integer
        Dim M As Integer

        Dim Saldo_Total As Decimal
        Dim Credito_Cuenta As Decimal
        Dim Saldo_Cuenta As Decimal
        Dim Glosa_Cuenta As String
        ' dtt must hold at least one row, because row 0 is read before the loop starts.
        Dim cuenta As String = Trim(dtt.Rows(0).Item("FormatCode").ToString)
        Dim Item As System.Windows.Forms.ListViewItem
        Dim i_maestro As String = "1"
        Dim i_secundario As String = "1"
        Dim Codigo_Secundario As String = ""
        Dim Debito_Cuenta As Decimal
        Debito_Cuenta = 0

        Dim Total_Debito As Decimal
        Dim Encontro_Reg As Boolean = False
        Dim Saldo_Inicial As Decimal
        Dim fecha_paso As Boolean
        Dim Total_Credito As Decimal
        ' The loop runs one step past the last row; that extra step (i = Rows.Count) only sets
        ' i_maestro to "0" and exits, so no row past the end is read, and the last account is
        ' closed after the loop instead.
        For i = 0 To dtt.Rows.Count()
            If i = dtt.Rows.Count() Then
                i_maestro = "0"
            End If
            If i_maestro = "0" Then Exit For
            ' Any row reaching this point sets Encontro_Reg, which gates the closing totals
            ' written after the loop.
            Encontro_Reg = True
            ' A change of FormatCode starts a new account. Codigo_Secundario is empty only before
            ' the first row, so a previous account's totals are written here only from the second
            ' account onward.
            If Codigo_Secundario <> Trim(dtt.Rows(i).Item("FormatCode")).ToString Then
                If Codigo_Secundario <> "" Then
                    ' Vuelve al loop anterior y debe totalizar
                    Item = IMPRIME_LIBRO.Items.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    ' The "ZC" line carries the finished account's debit, credit and running
                    ' balance; the three per-account accumulators then restart at zero for the
                    ' next account.
                    Item = IMPRIME_LIBRO.Items.Add("ZC")
                    Item.SubItems.Add("Totales ")
                    Item.SubItems.Add("Cuenta : ")
                    Item.SubItems.Add("[" + Codigo_Secundario + "]")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(Debito_Cuenta)
                    Item.SubItems.Add(Credito_Cuenta)
                    Item.SubItems.Add(Saldo_Cuenta)
                    Saldo_Cuenta = 0
                    Debito_Cuenta = 0
                    Credito_Cuenta = 0
                End If

                Item = IMPRIME_LIBRO.Items.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                ' The "TC" header shows code, name and opening balance. Only the account's first
                ' row is tested for memo "Saldo Inicial"; when that row is an ordinary movement,
                ' the opening balance is 0.
                Item = IMPRIME_LIBRO.Items.Add("TC")
                Item.SubItems.Add("Cuenta : ")
                Item.SubItems.Add("[" + dtt.Rows(i).Item("FormatCode").ToString + "]")
                Item.SubItems.Add(dtt.Rows(i).Item("AcctName").ToString)
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add("Saldo Inicial:")
                If dtt.Rows(i).Item("memo").ToString = "Saldo Inicial" Then
                    ' Amounts arrive as text with '.' as decimal point; '.' is swapped for
                    ' SepDecimal before the implicit String-to-Decimal conversion, and the same
                    ' pattern is used for every amount below.
                    Saldo_Inicial = Replace(dtt.Rows(i).Item("MontoDoc").ToString, ".", SepDecimal)
                Else
                    Saldo_Inicial = 0
                End If
                Item.SubItems.Add(Saldo_Inicial)
                ' The opening balance seeds both the account's running balance and Saldo_Total.
                ' Saldo_Total is never reset, so it ends as the sum of all opening balances plus
                ' all movements.
                Saldo_Cuenta = Saldo_Cuenta + Saldo_Inicial
                Saldo_Total = Saldo_Total + Saldo_Inicial
                Codigo_Secundario = Trim(dtt.Rows(i).Item("FormatCode").ToString)
                Item = IMPRIME_LIBRO.Items.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
            End If
            ' The opening-balance row was already used by the header, so it is not repeated as a
            ' movement; every other row becomes an "M" line.
            If dtt.Rows(i).Item("memo").ToString <> "Saldo Inicial" Then
                Item = IMPRIME_LIBRO.Items.Add("M")
                Dim fecha2 As String = getfechaddmmaaa(dtt.Rows(i).Item("TaxDate").ToString)
                Item.SubItems.Add(fecha2)
                Dim lictradum As String
                ' A DBNull Lictradnum is shown as a blank cell.
                If IsDBNull(dtt.Rows(i).Item("Lictradnum")) Then
                    lictradum = " "
                Else
                    lictradum = dtt.Rows(i).Item("Lictradnum")
                End If
                Item.SubItems.Add(lictradum)
                Item.SubItems.Add(Trim(dtt.Rows(i).Item("memo").ToString))
                Item.SubItems.Add(Trim(dtt.Rows(i).Item("TransId").ToString))
                Dim fecha As String = getfechaddmmaaa(dtt.Rows(i).Item("DueDate").ToString)
                Item.SubItems.Add(fecha)
                Dim Movimiento_del_mes As Decimal
                ' With "N" the movement is Debit minus Credit: Debit 30 and Credit 0 give +30,
                ' while Debit 0 and Credit 20 give -20.
                If Version_BD_2007 = "N" Then
                    Item.SubItems.Add(Replace(dtt.Rows(i).Item("Debit").ToString, ".", SepDecimal))
                    Item.SubItems.Add(Replace(dtt.Rows(i).Item("Credit").ToString, ".", SepDecimal))
                    Movimiento_del_mes = Replace(dtt.Rows(i).Item("Debit").ToString, ".", SepDecimal) - Replace(dtt.Rows(i).Item("Credit").ToString, ".", SepDecimal)
                Else
                    Movimiento_del_mes = Replace(dtt.Rows(i).Item("DocTotal").ToString, ".", SepDecimal)
                    Movimiento_del_mes = 0
                    If Movimiento_del_mes <> 0 Then
                        If Replace(dtt.Rows(i).Item("DocTotal").ToString, ".", SepDecimal) > 0 Then
                            Item.SubItems.Add(Replace(dtt.Rows(i).Item("DocTotal").ToString, ".", SepDecimal))
                            Item.SubItems.Add(0)
                        Else
                            Item.SubItems.Add(0)
                            Item.SubItems.Add(Replace(dtt.Rows(i).Item("Doctotal").ToString, ".", SepDecimal))
                        End If
                    Else
                        ' MontoDoc is signed. A positive amount goes in the debit column with
                        ' credit 0, while zero or a negative amount goes in the credit column as
                        ' the signed value, so -50 is shown as -50.
                        Movimiento_del_mes = Replace(dtt.Rows(i).Item("MontoDoc").ToString, ".", SepDecimal)
                        If Replace(dtt.Rows(i).Item("MontoDoc").ToString, ".", SepDecimal) > 0 Then
                            Item.SubItems.Add(Replace(dtt.Rows(i).Item("MontoDoc").ToString, ".", SepDecimal))
                            Item.SubItems.Add(0)
                        Else
                            Item.SubItems.Add(0)
                            Item.SubItems.Add(Replace(dtt.Rows(i).Item("MontoDoc").ToString, ".", SepDecimal))
                        End If
                    End If
                End If
                ' Worked example in "N" mode: opening 100, then +30 and -20, gives running
                ' balances 130 and 110, and the account's "ZC" line shows debit 30, credit 20,
                ' balance 110.
                Saldo_Cuenta = Saldo_Cuenta + Movimiento_del_mes
                Saldo_Total = Saldo_Total + Movimiento_del_mes
                If Version_BD_2007 = "N" Then
                    Debito_Cuenta = Debito_Cuenta + CDec(dtt.Rows(i).Item("Debit").ToString)
                    Credito_Cuenta = Credito_Cuenta + CDec(dtt.Rows(i).Item("Credit").ToString)
                    ' Total_Debito and Total_Credito are never reset, so they hold the grand debit
                    ' and credit totals over all accounts.
                    Total_Debito = Total_Debito + CDec(dtt.Rows(i).Item("Debit").ToString)
                    Total_Credito = Total_Credito + CDec(dtt.Rows(i).Item("Credit").ToString)
                    Item.SubItems.Add(Saldo_Cuenta)
                Else
                    ' Outside "N" mode the split follows the movement's sign, so credit sums
                    ' accumulate as negatives; a -50 movement lowers Credito_Cuenta and
                    ' Total_Credito by 50.
                    If Movimiento_del_mes > 0 Then
                        Debito_Cuenta = Debito_Cuenta + Movimiento_del_mes
                        Total_Debito = Total_Debito + Movimiento_del_mes
                    Else
                        Credito_Cuenta = Credito_Cuenta + Movimiento_del_mes
                        Total_Credito = Total_Credito + Movimiento_del_mes
                    End If
                    Item.SubItems.Add(Saldo_Cuenta)
                End If
            End If
        Next
        ' Closes the last account with its "ZC" line, then writes the "ZG" line with grand debit,
        ' grand credit and Saldo_Total, which equals the sum of the balances shown on the
        ' accounts' "ZC" lines.
        If Encontro_Reg Then

            Item = IMPRIME_LIBRO.Items.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item = IMPRIME_LIBRO.Items.Add("ZC")
            Item.SubItems.Add("Totales ")
            Item.SubItems.Add("Cuenta : ")
            Item.SubItems.Add("[" + Codigo_Secundario + "]")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(Debito_Cuenta)
            Item.SubItems.Add(Credito_Cuenta)
            Item.SubItems.Add(Saldo_Cuenta)
            Item = IMPRIME_LIBRO.Items.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item = IMPRIME_LIBRO.Items.Add("ZG")
            Item.SubItems.Add("Total")
            Item.SubItems.Add("General")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(" ")
            Item.SubItems.Add(Total_Debito)
            Item.SubItems.Add(Total_Credito)
            Item.SubItems.Add(Saldo_Total)
        End If

        ' Print_AUX receives the company, the three titles and nro_dec; the Excel path passes only
        ' the list and a name built from ltipo.
        If Excel = False Then
            IMPRIME_LIBRO.Print_AUX(ltipo, icono, True, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Cargar_a_Excel(ltipo & "AUXCTA", IMPRIME_LIBRO)
        End If
    End Sub
    ''' <summary>
    ''' Builds the boletas book: one detail line per row, a subtotal line at each change of tipo,
    ''' and three closing "Z" lines, then prints it with the borrador flag or loads it into Excel as
    ''' "L" &amp; ltipo. When ltipo is "NUL", amount cells and group subtotals are left out.
    ''' </summary>
    Public Sub Imprimir_LIBRO_BOLETAS(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As System.Drawing.Icon, ByVal dtt As DataTable, ByVal borrador As Boolean, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)
        ' imprime_decimales only affects how the NETO column is rounded below.
        Dim imprime_decimales = CType(OBJSCOREREPORT.Imprime_decimales, Boolean)

        Dim IMPRIME_BOLETAS As New PlistView
        Dim Subtotal_13_1() As Decimal
        Dim subtotal_13_2() As Decimal
        Dim Subtotal_14_1() As Decimal
        Dim subtotal_14_2() As Decimal
        Dim Subtotal_15_1() As Decimal
        Dim subtotal_15_2() As Decimal
        Dim Subtotal_16_1() As Decimal
        Dim Sub_Total_2_1() As Decimal
        Dim Sub_Total_2_2() As Decimal
        Dim Suma_Total() As Decimal
        Dim Nro_Columnas As Integer
        Dim i As Integer
        ' The last six dtt columns are excluded from the amounts, which run from column 8 to
        ' Columns.Count - 6 inclusive.
        Dim Columnas_Restar As Integer = 6

        ' Two headings are taken from dtt columns 0 and 4, and the rest are fixed text; the cell
        ' values come from the tipo, FECHA, RANGO_DESDE, RANGO_HASTA, FOLIO and descripcion fields
        ' by name.
        IMPRIME_BOLETAS.Columns.Add(dtt.Columns(0).ColumnName, 30, HorizontalAlignment.Left)
        IMPRIME_BOLETAS.Columns.Add(dtt.Columns(4).ColumnName, 65, HorizontalAlignment.Center)
        IMPRIME_BOLETAS.Columns.Add("DESDE", 45, HorizontalAlignment.Right)
        IMPRIME_BOLETAS.Columns.Add("HASTA", 45, HorizontalAlignment.Right)
        IMPRIME_BOLETAS.Columns.Add("FOLIO", 30, HorizontalAlignment.Center)
        IMPRIME_BOLETAS.Columns.Add("REFERENCIA", 145, HorizontalAlignment.Left)

        Dim x As Long
        Dim Item As System.Windows.Forms.ListViewItem
        Dim Quiebre_1 As String
        Dim formato_rubro As String
        Dim Cantidad_Boletas As Decimal
        Dim Total_Boletas_Bolsa_1 As Decimal
        Dim Total_Boletas_Bolsa_4 As Decimal
        Dim Total_Boletas_Bolsa_5 As Decimal
        Dim columna As Integer
        Dim Columna_Primera As Integer

        Dim For_Oculto
        Dim descripcion As String

        columna = 8
        Nro_Columnas = dtt.Columns.Count() - Columnas_Restar


        ' Each pass adds one amount column and re-dimensions every accumulator to upper bound
        ' columna - 8. ReDim without Preserve clears them, but nothing is summed yet, and the last
        ' pass leaves one slot per amount column. Example: 16 columns give Nro_Columnas 10, amount
        ' columns 8 to 10, and arrays indexed 0 to 2.
        Do While columna <= Nro_Columnas
            ReDim Subtotal_13_1(columna - 8)
            ReDim subtotal_13_2(columna - 8)
            ReDim Subtotal_14_1(columna - 8)
            ReDim subtotal_14_2(columna - 8)
            ReDim Subtotal_15_1(columna - 8)
            ReDim subtotal_15_2(columna - 8)
            ReDim Subtotal_16_1(columna - 8)
            ReDim Sub_Total_2_1(columna - 8)
            ReDim Sub_Total_2_2(columna - 8)
            ReDim Suma_Total(columna - 8)
            ' A column named NETO is headed AFECTO in the report.
            If dtt.Columns(columna).ColumnName = "NETO" Then
                IMPRIME_BOLETAS.Columns.Add("AFECTO", 65, HorizontalAlignment.Right)
            Else
                IMPRIME_BOLETAS.Columns.Add(dtt.Columns(columna).ColumnName, 65, HorizontalAlignment.Right)
            End If
            columna = columna + 1
        Loop
        ' Quiebre_1 holds the current group's tipo and starts as "6". If the first row has another
        ' tipo, a "6" subtotal line with zero count and zero amounts is written before it.
        Quiebre_1 = "6"
        formato_rubro = "6"
        Cantidad_Boletas = 0
        Total_Boletas_Bolsa_1 = 0
        Total_Boletas_Bolsa_4 = 0
        Total_Boletas_Bolsa_5 = 0

        '************ ACUMULAR LOS TOTALES POR BOLSA *******************************************
        For x = 0 To dtt.Rows.Count()
            ' The extra step at x = Rows.Count uses the sentinel "9", which forces the last
            ' subtotal and the closing lines. With an empty table this is the first step, giving a
            ' zero "6" subtotal and three zero "Z" lines.
            If x = dtt.Rows.Count() Then
                formato_rubro = "9"
            Else
                formato_rubro = dtt.Rows(x).Item("tipo").ToString

                ' For printing, the description is cut to 30 characters and proper-cased; Excel
                ' receives the full trimmed text.
                If Not Excel Then
                    descripcion = StrConv(Mid(dtt.Rows(x).Item("descripcion").ToString.Trim, 1, 30), VbStrConv.ProperCase)
                Else
                    descripcion = dtt.Rows(x).Item("descripcion").ToString.Trim
                End If


            End If
            ' A row of the current tipo is counted and written as a detail line; a different tipo
            ' closes the group in the Else branch instead.
            If Quiebre_1 = formato_rubro Then
                Cantidad_Boletas = Cantidad_Boletas + 1

                Item = IMPRIME_BOLETAS.Items.Add(dtt.Rows(x).Item("tipo").ToString)

                Dim fecha As String = getfechaddmmaaa(dtt.Rows(x).Item("FECHA").ToString)
                Item.SubItems.Add(fecha)
                Item.SubItems.Add(dtt.Rows(x).Item("RANGO_DESDE").ToString)
                Item.SubItems.Add(dtt.Rows(x).Item("RANGO_HASTA").ToString)
                Item.SubItems.Add(dtt.Rows(x).Item("FOLIO").ToString)
                Item.SubItems.Add(descripcion)
                If ltipo <> "NUL" Then

                    For columna = 8 To (dtt.Columns.Count() - Columnas_Restar)
                        Dim Nom_Col As String
                        Dim Valor_Columna As Decimal = 0

                        Nom_Col = dtt.Columns(columna).ColumnName
                        Dim For_Visible As Decimal
                        ' NETO is rounded to 2 decimals when imprime_decimales is False and to
                        ' whole units when True, and every other column is always rounded to whole
                        ' units. The rounded value is both shown and summed, so the totals match
                        ' the printed cells.
                        If Nom_Col = "NETO" Then
                            For_Oculto = Replace(dtt.Rows(x).Item(Nom_Col).ToString, ".", SepDecimal)
                            If Not imprime_decimales Then
                                For_Visible = Math.Round(CType(For_Oculto.ToString, Decimal), 2)
                            Else
                                For_Visible = Math.Round(CType(For_Oculto.ToString, Decimal), 0)
                            End If
                        Else
                            For_Oculto = Replace(dtt.Rows(x).Item(Nom_Col).ToString, ".", SepDecimal)
                            If Not imprime_decimales Then
                                For_Visible = Math.Round(CType(For_Oculto.ToString, Decimal), 0)
                            Else
                                For_Visible = Math.Round(CType(For_Oculto.ToString, Decimal), 0)
                            End If
                        End If
                        Item.SubItems.Add(For_Visible)

                        Valor_Columna = For_Visible
                        ' Subtotal_13_1 is the current group's running subtotal and Suma_Total the
                        ' grand total. The Select also adds each value to a per-tipo array; the
                        ' tipo "6" and "7" arrays feed the closing Boletas and Boletas Exentas
                        ' lines.
                        Subtotal_13_1(columna - 8) += Valor_Columna
                        Suma_Total(columna - 8) += Valor_Columna
                        Select Case formato_rubro
                            Case "0"
                                subtotal_13_2(columna - 8) += Valor_Columna
                            Case "1"
                                Subtotal_14_1(columna - 8) += Valor_Columna
                            Case "2"
                                subtotal_14_2(columna - 8) += Valor_Columna
                            Case "3"
                                Subtotal_15_1(columna - 8) += Valor_Columna
                            Case "4"
                                subtotal_15_2(columna - 8) += Valor_Columna
                            Case "5"
                                Subtotal_16_1(columna - 8) += Valor_Columna
                            Case "6"
                                Sub_Total_2_1(columna - 8) += Valor_Columna
                            Case "7"
                                Sub_Total_2_2(columna - 8) += Valor_Columna
                        End Select
                    Next

                End If
            Else
                'Totales de las linea
                Item = IMPRIME_BOLETAS.Items.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add("Totales : ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                ' Cantidad_Boletas is the number of detail lines in the group being closed. The
                ' label cell depends on that group: " Boletas" for "6" and " Boletas Exentas" for
                ' "7".
                Total_Boletas_Bolsa_5 = Total_Boletas_Bolsa_5 + Cantidad_Boletas
                If Quiebre_1 = "6" Then
                    Total_Boletas_Bolsa_1 = Cantidad_Boletas
                    Item.SubItems.Add(" Boletas         : ")
                End If
                If Quiebre_1 = "7" Then
                    Total_Boletas_Bolsa_4 = Cantidad_Boletas
                    Item.SubItems.Add(" Boletas Exentas : ")
                End If
                If ltipo <> "NUL" Then
                    ' Writes and zeroes the group subtotal so the next group starts from zero.
                    For columna = 8 To (dtt.Columns.Count() - Columnas_Restar)
                        Item.SubItems.Add(Subtotal_13_1(columna - 8))
                        Subtotal_13_1(columna - 8) = 0
                    Next

                End If
                ' The new tipo becomes the current group before the sentinel is checked.
                Quiebre_1 = formato_rubro
                If formato_rubro = "9" Then
                    ' At the sentinel, three "Z" lines show the tipo "6" totals, the tipo "7"
                    ' totals and the grand total, in that order, each clearing its array.
                    Item = IMPRIME_BOLETAS.Items.Add("Z")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add("Totales : ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" Boletas   ")
                    For columna = 8 To (dtt.Columns.Count() - Columnas_Restar)
                        Item.SubItems.Add(Sub_Total_2_1(columna - 8))
                        Sub_Total_2_1(columna - 8) = 0
                    Next

                    Item = IMPRIME_BOLETAS.Items.Add("Z")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add("Totales : ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" Boletas Exentas ")
                    For columna = 8 To (dtt.Columns.Count() - Columnas_Restar)
                        Item.SubItems.Add(Sub_Total_2_2(columna - 8))
                        Sub_Total_2_2(columna - 8) = 0
                    Next

                    Item = IMPRIME_BOLETAS.Items.Add("Z")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add("Total : ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" Total General     ")
                    For columna = 8 To (dtt.Columns.Count() - Columnas_Restar)
                        Item.SubItems.Add(Suma_Total(columna - 8))
                        Suma_Total(columna - 8) = 0
                    Next
                    ' The loop ends right after the closing lines, since no row exists at index
                    ' Rows.Count.
                    Exit For
                Else
                    ' Stepping x back makes Next revisit the row that caused the break, so that
                    ' row becomes the first line of the new group; without this step each group's
                    ' first row would be lost. Example: tipos 6,6,7 — at x=2 the "6" subtotal is
                    ' written, x becomes 1, and the next pass handles row 2 as group "7".
                    x = x - 1
                    Cantidad_Boletas = 0
                End If
            End If
        Next    'Fin for en busca del total y subtotales
        ' Print receives the borrador flag and the headings; the Excel path passes only the list
        ' and a name built from ltipo.
        If Excel = False Then
            IMPRIME_BOLETAS.Print(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Cargar_a_Excel("L" & ltipo, IMPRIME_BOLETAS)
        End If
    End Sub

End Class
