' Turns a DataTable of documents, read in order of its "tipo" column, into ledger rows on a
' PlistView, then prints them or loads them into Excel. One loop walks the rows plus one extra
' sentinel pass. Each row becomes a detail line. Each change of "tipo" emits a subtotal line for
' the run that just ended, and the index then steps back so the changed row starts the next run.
' Sum arrays indexed by amount column minus six, plus one document counter per type, are shared by
' the detail, subtotal and summary steps. At the sentinel, a fixed block of per-type summary rows
' and a grand total closes the list.
Imports System.data
Imports System.Convert
Imports System
Imports SAPbobsCOM
Imports System.Drawing.Printing
Imports System.Drawing

Partial Public Class OBJSREPORTS


    ''' <summary>
    ''' ltipo selects the layout and which summary rows appear; the code tests for "COM", "VTA",
    ''' "NUL", "F29" and "HON". dtt must have six leading document columns, read by position for
    ''' headers and by the names "tipo", "Docum", "Numero", "fecha", "RUT" and "descripcion" for
    ''' cells. Amount columns run from index 6 to the second-to-last, and the last column is never
    ''' shown. imprime_bol adds the boleta summaries, and tipo_informe = 1 drops the anticipo
    ''' summaries.
    ''' </summary>
    Sub Imprimir_Libro_VTA_COM(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As Drawing.Icon, ByVal dtt As DataTable, ByVal borrador As Boolean, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal imprime_bol As Boolean, ByVal tipo_informe As Integer, ByVal nro_dec As Integer)

        ' Fourteen running-sum arrays, each with one slot per amount column at index i - 6.
        ' suma_neto holds the open group's subtotal and suma_col the grand total. Each of the
        ' other twelve collects one document type, chosen by the Select Case on the row's type.
        Dim suma_neto(), suma_rezago(), suma_fact(), suma_fact_liq() As Decimal
        Dim suma_nc(), suma_nd(), suma_exenta(), suma_exp() As Decimal
        Dim suma_boleta(), suma_boleta_ex(), suma_fact_anticipo() As Decimal
        Dim suma_nc_exp(), suma_nd_exp() As Decimal
        Dim suma_col() As Decimal
        ' Both settings are read once. imprime_decimal chooses between rounding to nro_dec places
        ' and rounding to whole units. imprime_ind adds the indicator column taken from CLASIF.
        Dim imprime_decimal As Boolean = CBool(OBJSCOREREPORT.Imprime_decimales)
        Dim imprime_ind As Boolean = CBool(OBJSCOREREPORT.Imprime_Indicador)
        Dim objetoNew As New PlistView         '  creamos la clase de Listview para desarrollar el libro 
        Dim ii, i, h As Integer
        Dim anterior As String
        Dim listas As ListViewItem
        Dim fecha1 As String
        Dim suma_tot As Decimal = 0
        Dim montos As Decimal
        Dim siguiente As String
        Dim valor As Decimal
        ' These hold the NETO and NO_AFECTO texts after the decimal-separator swap. They are set
        ' only for rows whose NETO is nonzero.
        Dim num_no_afecto, num_neto As String
        num_no_afecto = "0"
        num_neto = "0"

        ' The six leading columns take their headers from dtt by position and get fixed widths.
        ' Every row later adds exactly six leading cells to match them.
        objetoNew.Columns.Add(dtt.Columns(0).ColumnName, 18, HorizontalAlignment.Center)
        objetoNew.Columns.Add(dtt.Columns(1).ColumnName, 60, HorizontalAlignment.Right)
        objetoNew.Columns.Add(dtt.Columns(2).ColumnName, 65, HorizontalAlignment.Right)
        objetoNew.Columns.Add(dtt.Columns(3).ColumnName, 54, HorizontalAlignment.Center)
        objetoNew.Columns.Add(dtt.Columns(4).ColumnName, 67, HorizontalAlignment.Left)
        objetoNew.Columns.Add(dtt.Columns(5).ColumnName, 162, HorizontalAlignment.Left)


        ' Amount columns are added only for ledgers other than NUL. NUL shows at most the
        ' indicator column, so its rows carry counts and no amounts.
        If ltipo <> "NUL" Then
            For i = 6 To dtt.Columns.Count - 2
                ' ReDim without Preserve reallocates and zeroes every array on each pass, so only
                ' the last pass counts, leaving an upper bound of Count - 8. With 12 columns,
                ' amount columns 6..10 map to slots 0..4. For NUL the arrays are never allocated,
                ' and every later use of them sits under a test that excludes NUL.
                ReDim suma_neto(i - 6) : ReDim suma_rezago(i - 6) : ReDim suma_fact(i - 6) : ReDim suma_fact_liq(i - 6)
                ReDim suma_nc(i - 6) : ReDim suma_nd(i - 6) : ReDim suma_exenta(i - 6) : ReDim suma_exp(i - 6)
                ReDim suma_boleta(i - 6) : ReDim suma_boleta_ex(i - 6) : ReDim suma_fact_anticipo(i - 6)
                ReDim suma_nc_exp(i - 6) : ReDim suma_nd_exp(i - 6) : ReDim suma_col(i - 6)
                ' The NETO column is headed AFECTO for COM, F29 and VTA because its cells later
                ' show NETO minus NO_AFECTO instead of NETO itself.
                If dtt.Columns(i).ColumnName = "NETO" And (ltipo = "COM" Or ltipo = "F29" Or ltipo = "VTA") Then
                    objetoNew.Columns.Add("AFECTO", 65, HorizontalAlignment.Right)
                Else
                    ' CLASIF gets a narrow Ind header. The subtotal and summary rows blank
                    ' position Count - 2 when the indicator is on, so they rely on CLASIF being
                    ' the last shown column.
                    If dtt.Columns(i).ColumnName = "CLASIF" Then
                        objetoNew.Columns.Add("Ind", 20, HorizontalAlignment.Center)
                    Else
                        objetoNew.Columns.Add(dtt.Columns(i).ColumnName, 65, HorizontalAlignment.Right)
                    End If
                End If
            Next
        Else
            ' For NUL the Ind column exists only when the indicator setting is on. Detail rows add
            ' clasif under the same condition, which keeps the columns aligned.
            If imprime_ind = True Then
                objetoNew.Columns.Add("Ind", 20, HorizontalAlignment.Center)
            End If
        End If

        ' anterior holds the type of the group being filled. COM starts at "0", the late
        ' invoices, and every other ledger starts at "1".
        If ltipo = "COM" Then
            anterior = "0"
            siguiente = "0"
        Else
            anterior = "1"
            siguiente = "1"
        End If

        ' Per-type document counts, each set from numero when that type's group closes and read
        ' back by the summary rows. They are assigned, not added. A type that appears in two
        ' separate runs therefore keeps only the later run's count, while its sum array keeps
        ' both, so rows must be sorted by tipo.
        Dim cant_rezagadas As Decimal = 0
        Dim numero As Decimal = 0
        Dim cant_facturas As Decimal = 0
        Dim cant_liq_facturas As Decimal = 0
        Dim boleta As Decimal = 0
        Dim cant_notas_c As Decimal = 0
        Dim cant_notas_d As Decimal = 0
        Dim cant_exentas As Decimal = 0
        Dim Fact_exp As Decimal = 0
        Dim Boleta_ex As Decimal = 0
        Dim Fact_anticipo As Decimal = 0
        Dim nota_debito_exp As Decimal = 0
        Dim nota_credito_exp As Decimal = 0
        Dim cadena3 As String = 1.5

        ' Runs one step past the last row; the pass with ii = Rows.Count is the sentinel that
        ' closes the final group. Trace for VTA with types 1, 1, 2: rows 0 and 1 become details.
        ' At ii = 2 the change emits the type "1" subtotal [2] and ii rewinds to 1. The next pass
        ' reads ii = 2 again as a detail of group "2". ii = 3 closes that group and writes the
        ' summaries.
        For ii = 0 To dtt.Rows.Count


            ' The sentinel sets siguiente to "FIN", which differs from every type the Select Case
            ' handles, so the close branch runs for the last group.
            If ii = dtt.Rows.Count Then
                siguiente = "FIN"
            Else
                siguiente = dtt.Rows(ii).Item("tipo").ToString

            End If




            ' For COM, a first row whose type is not "0" means there are no type "0" documents. A
            ' "0" row reading " No Registra" with zero amounts is added. Because anterior stays
            ' "0", the close branch then emits a zero-count subtotal for group "0" before the real
            ' first group starts. A COM table with no rows takes the same path and then goes
            ' straight to the summaries.
            If ii = 0 And anterior <> siguiente And ltipo = "COM" Then
                listas = objetoNew.Items.Add("0")
                listas.SubItems.Add(" ")
                listas.SubItems.Add(" ")
                listas.SubItems.Add(" ")
                listas.SubItems.Add(" ")
                listas.SubItems.Add(" No Registra")
                For h = 6 To dtt.Columns.Count - 2
                    ' The last amount cell is blanked when the indicator is shown, matching the
                    ' CLASIF cell of detail rows. Inside this branch ltipo is COM, so only that
                    ' part of the test can hold.
                    If (ltipo = "VTA" Or ltipo = "COM" Or ltipo = "NUL") And imprime_ind = True And h = dtt.Columns.Count - 2 Then
                        listas.SubItems.Add(" ")
                    Else
                        listas.SubItems.Add("0")
                    End If
                Next
            End If


            ' Other ledgers skip an empty leading group by moving anterior to the first row's
            ' type, so the first pass writes a detail line. This reads Rows(0), so these ledgers
            ' need at least one row.
            If ii = 0 And anterior <> siguiente And ltipo <> "COM" Then
                siguiente = dtt.Rows(ii).Item("tipo").ToString
                anterior = dtt.Rows(ii).Item("tipo").ToString
            End If


            If anterior = siguiente Then            '********************* CREAMOS LA CABECERA DE NUEVO LIBRO ********************

                numero = numero + 1
                ' The first cell holds the row's type. Subtotal rows put a space there, summary
                ' rows put "Z", and the COM placeholder puts "0".
                listas = objetoNew.Items.Add(dtt.Rows(ii).Item("tipo").ToString)
                listas.SubItems.Add(dtt.Rows(ii).Item("Docum").ToString)
                listas.SubItems.Add(dtt.Rows(ii).Item("Numero").ToString)
                fecha1 = getfechaddmmaaa(dtt.Rows(ii).Item("fecha").ToString)
                listas.SubItems.Add(fecha1)
                listas.SubItems.Add(dtt.Rows(ii).Item("RUT").ToString)

                ' Printed output keeps the first 28 characters in proper case for the 162-wide
                ' column. Excel gets the full text, trimmed.
                If Excel = False Then
                    listas.SubItems.Add(StrConv(Mid(dtt.Rows(ii).Item("descripcion").ToString, 1, 28), VbStrConv.ProperCase))
                Else
                    listas.SubItems.Add(dtt.Rows(ii).Item("descripcion").ToString.Trim)
                End If

                ' Matches the Ind header that NUL gets when the indicator is on.
                If ltipo = "NUL" And imprime_ind = True Then
                    listas.SubItems.Add(dtt.Rows(ii).Item("clasif").ToString)
                End If

                ' Each amount column from 6 to Count - 2 yields one cell, in header order, so cell
                ' k lines up with sum slot k.
                If ltipo <> "NUL" Then
                    For i = 6 To dtt.Columns.Count - 2
                        Dim cadena As String = dtt.Columns(i).ColumnName
                        ' With the indicator on, CLASIF shows its first two characters and adds to
                        ' no sum. Its slot stays zero, and every total row prints a blank there.
                        If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And cadena = "CLASIF" Then
                            listas.SubItems.Add(Mid(dtt.Rows(ii).Item("CLASIF").ToString, 1, 2))
                        Else
                            ' cadena3 and montos are filled from the raw text first. Only the
                            ' later Replace result in cadena3 feeds valor.
                            cadena3 = dtt.Rows(ii).Item(cadena).ToString
                            montos = CDec(dtt.Rows(ii).Item(cadena).ToString)

                            cadena3 = Replace(dtt.Rows(ii).Item(cadena).ToString, ".", Eventos.SepDecimal)

                            ' Each branch assigns valor twice and the second assignment wins, so
                            ' the rounded value comes from the separator-adjusted text. The first
                            ' conversion of the raw text still runs and must succeed. Math.Round
                            ' rounds halves to even, so with whole units 2.5 gives 2 and 1234.56
                            ' gives 1235.
                            If imprime_decimal = True Then
                                valor = Math.Round(CDec(dtt.Rows(ii).Item(cadena).ToString), nro_dec)
                                valor = Math.Round(CDec(cadena3), nro_dec)
                            Else
                                valor = Math.Round(CDec(dtt.Rows(ii).Item(cadena).ToString), 0)
                                valor = Math.Round(CDec(cadena3), 0)

                            End If

                            ' For COM, F29 and VTA the NETO cell is replaced by NETO minus
                            ' NO_AFECTO. Each is rounded separately before the subtraction.
                            If (ltipo = "COM" Or ltipo = "F29" Or ltipo = "VTA") And cadena = "NETO" Then


                                ' A zero NETO shows 0 without reading NO_AFECTO.
                                If dtt.Rows(ii).Item("NETO") = 0 Then

                                    valor = 0
                                Else

                                    ' Both texts get the same separator swap as the other cells
                                    ' before conversion, so a nonzero NETO requires a NO_AFECTO
                                    ' column in the table.
                                    num_neto = Replace(dtt.Rows(ii).Item("NETO").ToString, ".", Eventos.SepDecimal)
                                    num_no_afecto = Replace(dtt.Rows(ii).Item("NO_AFECTO").ToString, ".", Eventos.SepDecimal)


                                    ' With whole units, NETO 1000.6 and NO_AFECTO 200.4 give 1001
                                    ' - 200 = 801, not the 800 that rounding the difference 800.2
                                    ' would give. As above, the second assignment in each branch
                                    ' is the one kept.
                                    If imprime_decimal = True Then

                                        valor = Math.Round(CDec(dtt.Rows(ii).Item("NETO").ToString), nro_dec) - Math.Round(CDec(dtt.Rows(ii).Item("NO_AFECTO").ToString), nro_dec)
                                        valor = Math.Round(CDec(num_neto.ToString), nro_dec) - Math.Round(CDec(num_no_afecto.ToString), nro_dec)

                                    Else
                                        valor = Math.Round(CDec(dtt.Rows(ii).Item("NETO").ToString), 0) - Math.Round(CDec(dtt.Rows(ii).Item("NO_AFECTO").ToString), 0)
                                        valor = Math.Round(CDec(num_neto.ToString), 0) - Math.Round(CDec(num_no_afecto.ToString), 0)
                                    End If
                                End If


                            End If

                            ' The same valor is shown and added to three sums: the open group's
                            ' subtotal, the grand total and the array for the row's type.
                            listas.SubItems.Add(valor)
                            suma_neto(i - 6) = suma_neto(i - 6) + valor
                            suma_col(i - 6) = suma_col(i - 6) + valor
                            ' siguiente equals anterior in this branch, so this routes by the
                            ' row's own type. A type with no Case still counts in its subtotal and
                            ' in Total General, but in no per-type summary.
                            Select Case siguiente
                                Case "0"
                                    suma_rezago(i - 6) = suma_rezago(i - 6) + valor
                                Case "1"
                                    suma_fact(i - 6) = suma_fact(i - 6) + valor
                                Case "11"
                                    suma_fact_liq(i - 6) = suma_fact_liq(i - 6) + valor
                                Case "2"
                                    suma_nc(i - 6) = suma_nc(i - 6) + valor
                                Case "3"
                                    suma_nd(i - 6) = suma_nd(i - 6) + valor
                                Case "4"
                                    suma_exenta(i - 6) = suma_exenta(i - 6) + valor
                                Case "5"
                                    suma_exp(i - 6) = suma_exp(i - 6) + valor
                                Case "6"
                                    suma_boleta(i - 6) = suma_boleta(i - 6) + valor
                                Case "7"
                                    suma_boleta_ex(i - 6) = suma_boleta_ex(i - 6) + valor
                                Case "8"
                                    suma_fact_anticipo(i - 6) = suma_fact_anticipo(i - 6) + valor
                                Case "9"
                                    suma_nd_exp(i - 6) = suma_nd_exp(i - 6) + valor
                                Case "A"
                                    suma_nc_exp(i - 6) = suma_nc_exp(i - 6) + valor
                            End Select

                        End If
                    Next
                End If

            Else

                ' Reached when the type changed or the sentinel came up; this writes the subtotal
                ' row for the group named in anterior. The count goes in brackets formatted with
                ' "#,##0", so 1234 appears as [1,234] under comma grouping.
                listas = objetoNew.Items.Add(" ")
                listas.SubItems.Add(" ")
                listas.SubItems.Add("Total : ")
                listas.SubItems.Add("[" & Format(numero, "#,##0") & "]")
                listas.SubItems.Add(" Documentos")
                ' suma_tot adds each closed group's count, so the Total General count covers every
                ' group. That includes types with no Case and the COM placeholder group, which
                ' adds zero.
                suma_tot = suma_tot + numero
                ' The document count of the closing group is kept per type for the summary. Type
                ' "2" goes into cant_notas_c, "3" into cant_notas_d and "4" into cant_exentas. Type
                ' "11" goes into cant_liq_facturas and "6" into boleta. The summary rows read them
                ' back under these same names.
                Select Case anterior
                    Case "0"
                        cant_rezagadas = numero
                        ' Only COM gets a label cell for type "0". The other ledgers start at "1"
                        ' and skip an empty leading group.
                        If ltipo = "COM" Then
                            listas.SubItems.Add(" Facturas Rezagadas : ")
                        End If
                    Case "1"
                        cant_facturas = numero
                        If ltipo = "COM" Or ltipo = "VTA" Or ltipo = "NUL" Then
                            listas.SubItems.Add(" Facturas : ")
                        End If
                        ' HON labels type "1" groups " Boletas Honorarios : ". F29 gets no label
                        ' cell for this type.
                        If ltipo = "HON" Then
                            listas.SubItems.Add(" Boletas Honorarios : ")
                        End If
                    Case "11"
                        cant_liq_facturas = numero
                        If ltipo = "COM" Or ltipo = "VTA" Or ltipo = "NUL" Then
                            listas.SubItems.Add(" Liq. Facturas : ")
                        End If
                    Case "2"
                        cant_notas_c = numero
                        listas.SubItems.Add(" Notas de Credito : ")
                    Case "3"
                        cant_notas_d = numero
                        listas.SubItems.Add(" Notas de Debito : ")
                    Case "4"
                        cant_exentas = numero
                        listas.SubItems.Add(" Facturas Exentas : ")
                    Case "5"
                        ' Both branches set Fact_exp and differ only in the label. The summary
                        ' block reads the count under "Facturas a Terceros" for COM and "Facturas
                        ' Exportación" for VTA and NUL.
                        If ltipo = "COM" Then
                            Fact_exp = numero
                            listas.SubItems.Add(" Facturas a Terceros : ")
                        Else
                            Fact_exp = numero
                            listas.SubItems.Add(" Facturas Exportación : ")
                        End If
                    Case "6"
                        ' For COM, type "6" is labelled "Facturas Anticipo". Its count in boleta
                        ' and its sums in suma_boleta feed the COM anticipo summary, while VTA and
                        ' NUL take that summary from type "8".
                        If ltipo = "COM" Then                        '******************* ANTICIPOS *****************
                            boleta = numero
                            listas.SubItems.Add(" Facturas Anticipo : ")
                        Else
                            boleta = numero
                            listas.SubItems.Add(" Boletas         : ")
                        End If
                    Case "7"
                        Boleta_ex = numero
                        listas.SubItems.Add(" Boletas Exentas    : ")
                    Case "8"
                        Fact_anticipo = numero
                        listas.SubItems.Add(" Facturas Anticipo   : ")
                    Case "9"
                        nota_debito_exp = numero
                        listas.SubItems.Add(" Nota Débito Export  : ")
                    Case "A"
                        nota_credito_exp = numero
                        listas.SubItems.Add(" Nota Crédito Export : ")
                End Select
                '******************************************************************************
                '*************************** SUMA COLUMNAS ************************************
                If ltipo <> "NUL" Then
                    ' Subtotal cells come from suma_neto, and each slot is zeroed right after
                    ' printing so the next group starts from zero. The per-type arrays and
                    ' suma_col are not reset here and keep growing.
                    For i = 6 To dtt.Columns.Count - 2
                        If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                            listas.SubItems.Add(" ")
                        Else
                            listas.SubItems.Add(suma_neto(i - 6))
                            suma_neto(i - 6) = 0
                        End If
                    Next
                Else
                    If imprime_ind = True Then
                        listas.SubItems.Add(" ")
                    End If
                End If
                ' From here on anterior names the next group. On the sentinel it becomes "FIN" and
                ' only the summary block below runs.
                anterior = siguiente
                If siguiente = "FIN" Then
                    ' The summary block is appended once, after the last subtotal, in a fixed
                    ' order that does not depend on the order of types in the table; every row
                    ' starts with "Z". For COM it opens with the type "0" totals from
                    ' cant_rezagadas and suma_rezago.
                    If ltipo = "COM" Then
                        listas = objetoNew.Items.Add("Z")
                        listas.SubItems.Add(" ")
                        listas.SubItems.Add("Total : ")
                        listas.SubItems.Add("[" & Format(cant_rezagadas, "#,##0") & "]")
                        listas.SubItems.Add(" Documentos")
                        listas.SubItems.Add(" Facturas Rezagadas  ")
                        For i = 6 To dtt.Columns.Count - 2
                            If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                listas.SubItems.Add(" ")
                            Else
                                listas.SubItems.Add(suma_rezago(i - 6))
                                suma_rezago(i - 6) = 0
                            End If
                        Next
                    End If

                    ' The type "1" summary appears for every ledger. Its label cell is added only
                    ' for COM, VTA, NUL and HON, and its amounts only outside NUL.
                    listas = objetoNew.Items.Add("Z")
                    listas.SubItems.Add(" ")
                    listas.SubItems.Add("Total : ")
                    listas.SubItems.Add("[" & Format(cant_facturas, "#,##0") & "]")
                    listas.SubItems.Add(" Documentos")
                    If ltipo = "COM" Or ltipo = "VTA" Or ltipo = "NUL" Then
                        listas.SubItems.Add(" Facturas          ")
                    End If
                    If ltipo = "HON" Then
                        listas.SubItems.Add(" Boletas Honorarios")
                    End If
                    If ltipo <> "NUL" Then
                        For i = 6 To dtt.Columns.Count - 2
                            If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                listas.SubItems.Add(" ")
                            Else
                                listas.SubItems.Add(suma_fact(i - 6))
                                suma_fact(i - 6) = 0
                            End If
                        Next
                    Else
                        If imprime_ind = True Then
                            listas.SubItems.Add(" ")
                        End If
                    End If
                    '*************** FACT LIQUIDACION **************
                    If ltipo = "VTA" Or ltipo = "COM" Then
                        ' The type "11" summary is written only for VTA and COM, so the NUL branch
                        ' inside it never runs.
                        listas = objetoNew.Items.Add("Z")
                        listas.SubItems.Add(" ")
                        listas.SubItems.Add("Total : ")
                        listas.SubItems.Add("[" & Format(cant_liq_facturas, "#,##0") & "]")
                        listas.SubItems.Add(" Documentos")
                        listas.SubItems.Add(" Fact. Liquidación  ")
                        If ltipo <> "NUL" Then
                            For i = 6 To dtt.Columns.Count - 2
                                If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                    listas.SubItems.Add(" ")
                                Else
                                    listas.SubItems.Add(suma_fact_liq(i - 6))
                                    suma_fact_liq(i - 6) = 0
                                End If
                            Next
                        Else
                            If imprime_ind = True Then
                                listas.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    '******************* Notas de Credito ***********
                    If ltipo = "COM" Or ltipo = "VTA" Or ltipo = "NUL" Then
                        ' The type "2" summary, from cant_notas_c and suma_nc, is written for COM,
                        ' VTA and NUL. Under HON or F29 such rows still reach Total General.
                        listas = objetoNew.Items.Add("Z")
                        listas.SubItems.Add(" ")
                        listas.SubItems.Add("Total : ")
                        listas.SubItems.Add("[" & Format(cant_notas_c, "#,##0") & "]")
                        listas.SubItems.Add(" Documentos")
                        listas.SubItems.Add(" Notas de Credito  ")
                        If ltipo <> "NUL" Then
                            For i = 6 To dtt.Columns.Count - 2
                                If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                    listas.SubItems.Add(" ")
                                Else
                                    listas.SubItems.Add(suma_nc(i - 6))
                                    suma_nc(i - 6) = 0
                                End If
                            Next
                        Else
                            If imprime_ind = True Then
                                listas.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    '*************************** Notas de Debito ********************
                    If (ltipo = "VTA" Or ltipo = "NUL" Or ltipo = "COM") Then
                        ' The type "3" summary follows the same ledger rule as type "2" and reads
                        ' cant_notas_d and suma_nd.
                        listas = objetoNew.Items.Add("Z")
                        listas.SubItems.Add(" ")
                        listas.SubItems.Add("Total : ")
                        listas.SubItems.Add("[" & Format(cant_notas_d, "#,##0") & "]")
                        listas.SubItems.Add(" Documentos")
                        listas.SubItems.Add(" Notas de Debito   ")
                        If ltipo <> "NUL" Then
                            For i = 6 To dtt.Columns.Count - 2
                                If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                    listas.SubItems.Add(" ")
                                Else
                                    listas.SubItems.Add(suma_nd(i - 6))
                                    suma_nd(i - 6) = 0
                                End If
                            Next
                        Else
                            If imprime_ind = True Then
                                listas.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    '******************************* Facturas Exentas *******************************
                    If ltipo = "VTA" Or ltipo = "NUL" Then
                        ' The type "4" summary, and the type "5" one that follows, are written
                        ' only for VTA and NUL.
                        listas = objetoNew.Items.Add("Z")
                        listas.SubItems.Add(" ")
                        listas.SubItems.Add("Total : ")
                        listas.SubItems.Add("[" & Format(cant_exentas, "#,##0") & "]")
                        listas.SubItems.Add(" Documentos")
                        listas.SubItems.Add(" Facturas Exentas")
                        If ltipo <> "NUL" Then
                            For i = 6 To dtt.Columns.Count - 2
                                If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                    listas.SubItems.Add(" ")
                                Else
                                    listas.SubItems.Add(suma_exenta(i - 6))
                                    suma_exenta(i - 6) = 0
                                End If
                            Next
                        Else
                            If imprime_ind = True Then
                                listas.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    '******************************** Facturas  Exportacion *********************
                    If ltipo = "VTA" Or ltipo = "NUL" Then
                        listas = objetoNew.Items.Add("Z")
                        listas.SubItems.Add(" ")
                        listas.SubItems.Add("Total : ")
                        listas.SubItems.Add("[" & Format(Fact_exp, "#,##0") & "]")
                        listas.SubItems.Add(" Documentos")
                        listas.SubItems.Add(" Facturas Exportación  ")
                        If ltipo <> "NUL" Then
                            For i = 6 To dtt.Columns.Count - 2
                                If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                    listas.SubItems.Add(" ")
                                Else
                                    listas.SubItems.Add(suma_exp(i - 6))
                                    suma_exp(i - 6) = 0
                                End If
                            Next
                        Else
                            If imprime_ind = True Then
                                listas.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    ' COM reports type "5" as "Facturas a Terceros", reading the same Fact_exp and
                    ' suma_exp as the block above. Their ltipo tests do not overlap, so only one
                    ' of the two runs.
                    If ltipo = "COM" Then
                        listas = objetoNew.Items.Add("Z")
                        listas.SubItems.Add(" ")
                        listas.SubItems.Add("Total : ")
                        listas.SubItems.Add("[" & Format(Fact_exp, "#,##0") & "]")
                        listas.SubItems.Add(" Documentos")
                        listas.SubItems.Add(" Facturas a Terceros  ")
                        If ltipo <> "NUL" Then
                            For i = 6 To dtt.Columns.Count - 2
                                If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                    listas.SubItems.Add(" ")
                                Else
                                    listas.SubItems.Add(suma_exp(i - 6))
                                    suma_exp(i - 6) = 0
                                End If
                            Next
                        Else
                            If imprime_ind = True Then
                                listas.SubItems.Add(" ")
                            End If
                        End If
                    End If

                    ' *************************** Boletas*****************************************
                    If imprime_bol = True Then
                        ' The type "6" summary for VTA and NUL appears only when imprime_bol is
                        ' set. The type "7" block further down follows the same rule.
                        If ltipo = "VTA" Or ltipo = "NUL" Then
                            listas = objetoNew.Items.Add("Z")
                            listas.SubItems.Add(" ")
                            listas.SubItems.Add("Total : ")
                            listas.SubItems.Add("[" & Format(boleta, "#,##0") & "]")
                            listas.SubItems.Add(" Documentos")
                            listas.SubItems.Add(" Boletas   ")
                            If ltipo <> "NUL" Then
                                For i = 6 To dtt.Columns.Count - 2
                                    If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                        listas.SubItems.Add(" ")
                                    Else
                                        listas.SubItems.Add(suma_boleta(i - 6))
                                        suma_boleta(i - 6) = 0
                                    End If
                                Next
                            Else
                                If imprime_ind = True Then
                                    listas.SubItems.Add(" ")
                                End If
                            End If
                        End If
                    End If

                    '********************************* FACT ANTICIPO*******************************
                    '*******************************OPCIONAL************************************

                    If (ltipo = "COM") And Not tipo_informe = 1 Then
                        ' The COM anticipo summary is skipped when tipo_informe is 1. It reads
                        ' boleta and suma_boleta, which hold the type "6" rows for this ledger.
                        listas = objetoNew.Items.Add("Z")
                        listas.SubItems.Add(" ")
                        listas.SubItems.Add("Total : ")
                        listas.SubItems.Add("[" & Format(boleta, "#,##0") & "]")
                        listas.SubItems.Add(" Documentos")
                        listas.SubItems.Add(" Facturas Anticipo ")
                        If ltipo <> "NUL" Then
                            For i = 6 To dtt.Columns.Count - 2
                                If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                    listas.SubItems.Add(" ")
                                Else
                                    listas.SubItems.Add(suma_boleta(i - 6))
                                    suma_boleta(i - 6) = 0
                                End If
                            Next
                        Else
                            If imprime_ind = True Then
                                listas.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    '***********************Boletas Exentas
                    If imprime_bol = True Then
                        If ltipo = "VTA" Or ltipo = "NUL" Then
                            listas = objetoNew.Items.Add("Z")
                            listas.SubItems.Add(" ")
                            listas.SubItems.Add("Total : ")
                            listas.SubItems.Add("[" & Format(Boleta_ex, "#,##0") & "]")
                            listas.SubItems.Add(" Documentos")
                            listas.SubItems.Add(" Boletas Exentas  ")
                            If ltipo <> "NUL" Then
                                For i = 6 To dtt.Columns.Count - 2
                                    If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                        listas.SubItems.Add(" ")
                                    Else
                                        listas.SubItems.Add(suma_boleta_ex(i - 6))
                                        suma_boleta_ex(i - 6) = 0
                                    End If
                                Next
                            Else
                                If imprime_ind = True Then
                                    listas.SubItems.Add(" ")
                                End If
                            End If
                        End If
                    End If
                    '*********** FACTURAS ANTICIPO
                    '******************************OPCIONAL
                    If (ltipo = "VTA" Or ltipo = "NUL") And Not tipo_informe = 1 Then
                        ' The VTA and NUL anticipo summary comes from type "8" and is also dropped
                        ' when tipo_informe is 1.
                        listas = objetoNew.Items.Add("Z")
                        listas.SubItems.Add(" ")
                        listas.SubItems.Add("Total : ")
                        listas.SubItems.Add("[" & Format(Fact_anticipo, "#,##0") & "]")
                        listas.SubItems.Add(" Documentos")
                        listas.SubItems.Add(" Facturas Anticipo  ")
                        If ltipo <> "NUL" Then
                            For i = 6 To dtt.Columns.Count - 2
                                If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                    listas.SubItems.Add(" ")
                                Else
                                    listas.SubItems.Add(suma_fact_anticipo(i - 6))
                                    suma_fact_anticipo(i - 6) = 0
                                End If
                            Next
                        Else
                            If imprime_ind = True Then
                                listas.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    ' The type "9" summary, from nota_debito_exp and suma_nd_exp, is written for
                    ' VTA and NUL only.
                    If ltipo = "VTA" Or ltipo = "NUL" Then
                        listas = objetoNew.Items.Add("Z")
                        listas.SubItems.Add(" ")
                        listas.SubItems.Add("Total : ")
                        listas.SubItems.Add("[" & Format(nota_debito_exp, "#,##0") & "]")
                        listas.SubItems.Add(" Documentos")
                        listas.SubItems.Add(" Nota Débito Export  ")
                        If ltipo <> "NUL" Then
                            For i = 6 To dtt.Columns.Count - 2
                                If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                    listas.SubItems.Add(" ")
                                Else
                                    listas.SubItems.Add(suma_nd_exp(i - 6))
                                    suma_nd_exp(i - 6) = 0
                                End If
                            Next
                        Else
                            If imprime_ind = True Then
                                listas.SubItems.Add(" ")
                            End If
                        End If
                    End If
                    ' The type "A" summary, from nota_credito_exp and suma_nc_exp, follows the
                    ' same VTA and NUL rule.
                    If ltipo = "VTA" Or ltipo = "NUL" Then
                        listas = objetoNew.Items.Add("Z")
                        listas.SubItems.Add(" ")
                        listas.SubItems.Add("Total : ")
                        listas.SubItems.Add("[" & Format(nota_credito_exp, "#,##0") & "]")
                        listas.SubItems.Add(" Documentos")
                        listas.SubItems.Add(" Nota Crédito Export  ")
                        If ltipo <> "NUL" Then
                            For i = 6 To dtt.Columns.Count - 2
                                If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                    listas.SubItems.Add(" ")
                                Else
                                    listas.SubItems.Add(suma_nc_exp(i - 6))
                                    suma_nc_exp(i - 6) = 0
                                End If
                            Next
                        Else
                            If imprime_ind = True Then
                                listas.SubItems.Add(" ")
                            End If
                        End If
                    End If

                    ' Total General takes suma_tot and suma_col, and suma_col holds every amount
                    ' of every detail line. It can therefore exceed the summary rows above when a
                    ' type has no Case or its block is not shown, for example boletas when
                    ' imprime_bol is off.
                    listas = objetoNew.Items.Add("Z")
                    listas.SubItems.Add(" ")
                    listas.SubItems.Add("Total : ")
                    listas.SubItems.Add("[" & Format(suma_tot, "#,##0") & "]")
                    listas.SubItems.Add(" Documentos")
                    listas.SubItems.Add(" Total General     ")
                    If ltipo <> "NUL" Then
                        For i = 6 To dtt.Columns.Count - 2
                            If (ltipo = "VTA" Or ltipo = "COM") And imprime_ind = True And i = dtt.Columns.Count - 2 Then
                                listas.SubItems.Add(" ")
                            Else
                                listas.SubItems.Add(suma_col(i - 6))
                                suma_col(i - 6) = 0
                            End If
                        Next
                    Else
                        If imprime_ind = True Then
                            listas.SubItems.Add(" ")
                        End If
                    End If

                    ' Leaving the loop here is required. Otherwise the rewind below would step
                    ' back and reprocess the sentinel. By then anterior equals "FIN", so the
                    ' detail branch would read dtt.Rows(dtt.Rows.Count), which does not exist.
                    Exit For
                End If

                ' Steps back one row so the row that changed the type is read again on the next
                ' pass. Because anterior now matches it, that row becomes the first detail
                ' line of the new group. numero restarts the document count for that group.
                ii = ii - 1
                numero = 0
            End If
        Next

        ' The printer gets dtt.Columns.Count and nro_dec along with the titles. Printed output
        ' also got the shortened descriptions earlier.
        If Excel = False Then
            objetoNew.Print_Libros_Monedas(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, dtt.Columns.Count, nro_dec)
        Else
            ' The Excel export is keyed by "L" followed by ltipo, so VTA becomes "LVTA".
            Cargar_a_Excel("L" & ltipo, objetoNew)
        End If


    End Sub

End Class
