' Lays out the rows of a DataTable as a list of documents grouped by warehouse and, within each
' warehouse, by document type, then prints the list or sends it to Excel. A single pass over the
' rows compares each row's type and warehouse with the values of the open group. When either
' changes, the code writes subtotal and summary rows and steps the loop index back so the same row
' is read again as the first detail of the new group. Amounts are kept per amount column at three
' levels: the open type group, the warehouse (overall and per type code) and the whole report
' (overall and per type code). Warehouse-level arrays are zeroed as their rows are printed. Rows
' must arrive with each warehouse, and each type within it, contiguous, since a repeated warehouse
' or type further down opens a new section.
Partial Public Class OBJSREPORTS


    ''' <summary>
    ''' ltipo "VTA" selects the sales layout and any other value selects the layout with DESDE/HASTA
    ''' range columns. dtt needs at least one row and the columns tipo, BODEGA, descripcion, fecha,
    ''' Numero and a TOTAL column. The sales layout also reads Docum and RUT, the other layout reads
    ''' Rango and Folio, and NO_AFECTO is read wherever a nonzero NETO is shown. Excel chooses
    ''' export over printing, imprime_bol adds the Boletas rows, and any tipo_informe other than 1
    ''' adds the Facturas Anticipadas rows.
    ''' </summary>
    Public Sub Imprimir_Libro_x_Bodega(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As System.Drawing.Icon, _
                                    ByVal dtt As DataTable, ByVal borrador As Boolean, ByVal empresa As String, _
                                    ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal imprime_bol As Boolean, ByVal tipo_informe As Integer, ByVal nro_dec As Integer)


        ' Warehouse-level accumulators with one slot per amount column. exe_tot_args is the
        ' running subtotal of the open type group, exe_tot_bodega sums the whole warehouse, and
        ' each typed array sums one type code within the warehouse. Each slot is zeroed when it is
        ' printed, so it is clean for the next group or warehouse.
        Dim exe_tot_args() As Decimal = Nothing
        Dim exe_tot_boleta() As Decimal = Nothing
        Dim exe_tot_fact() As Decimal = Nothing
        Dim exe_tot_ncred() As Decimal = Nothing
        Dim exe_tot_ndeb() As Decimal = Nothing
        Dim exe_tot_fact_ex() As Decimal = Nothing
        Dim exe_tot_fact_exp() As Decimal = Nothing
        Dim exe_tot_bol() As Decimal = Nothing
        Dim exe_tot_bol_ex() As Decimal = Nothing
        Dim exe_tot_fact_anti() As Decimal = Nothing
        Dim exe_tot_nd_exp() As Decimal = Nothing
        Dim exe_tot_nc_exp() As Decimal = Nothing
        Dim exe_tot_bodega() As Decimal = Nothing
        ' Report-wide counterparts of the typed arrays, filled alongside them but never zeroed by
        ' their own rows; they feed only the closing general summary, where gen_tot_args gives the
        ' grand total of every amount column.
        Dim gen_tot_boleta() As Decimal = Nothing
        Dim gen_tot_fact() As Decimal = Nothing
        Dim gen_tot_ncred() As Decimal = Nothing
        Dim gen_tot_ndeb() As Decimal = Nothing
        Dim gen_tot_fact_ex() As Decimal = Nothing
        Dim gen_tot_fact_exp() As Decimal = Nothing
        Dim gen_tot_bol() As Decimal = Nothing
        Dim gen_tot_bol_ex() As Decimal = Nothing
        Dim gen_tot_fact_anti() As Decimal = Nothing
        Dim gen_tot_nd_exp() As Decimal = Nothing
        Dim gen_tot_nc_exp() As Decimal = Nothing
        Dim gen_tot_args() As Decimal = Nothing

        ' Index of the TOTAL column in dtt; it stays 0 when no column has that name.
        Dim wtotal As Integer = Nothing
        Dim c As Object


        ' Both settings are read once per call. imprime_deci chooses rounding to 0 or 2 decimals.
        ' In the sales layout, Imprime_Indic makes detail rows show CLASIF text and leaves the
        ' last amount column blank in every heading and total row.
        Dim imprime_deci As Boolean = OBJSCOREREPORT.Imprime_decimales
        Dim Imprime_Indic As Boolean = OBJSCOREREPORT.Imprime_Indicador

        ' Collects every row of the report. Each row must supply six leading text cells and then
        ' one cell per amount column, in heading order, for the printed and exported columns to
        ' line up.
        Dim olv As New PlistView
        Dim pti As Integer
        Dim pat As Integer
        Dim con_tur As Integer
        Dim clea() As Decimal
        Dim rango As Array
        Dim en_tur As Integer
        Dim wnumero2 As String
        Dim tinicio As Integer


        ' First dtt column treated as an amount: 6 for sales and 7 otherwise. In the sales layout,
        ' columns 0 to 5 are shown as text and column 6 onward as numbers.
        If ltipo = "VTA" Then
            tinicio = 6
        Else
            tinicio = 7
        End If

        ' The sales layout takes its six leading headings straight from dtt columns 0 to 5.
        If ltipo = "VTA" Then

            olv.Columns.Add(dtt.Columns.Item(0).ColumnName, 20, Windows.Forms.HorizontalAlignment.Center)
            olv.Columns.Add(dtt.Columns.Item(1).ColumnName, 50, Windows.Forms.HorizontalAlignment.Right)
            olv.Columns.Add(dtt.Columns.Item(2).ColumnName, 50, Windows.Forms.HorizontalAlignment.Right)
            olv.Columns.Add(dtt.Columns.Item(3).ColumnName, 65, Windows.Forms.HorizontalAlignment.Center)
            olv.Columns.Add(dtt.Columns.Item(4).ColumnName, 70, Windows.Forms.HorizontalAlignment.Left)
            olv.Columns.Add(dtt.Columns.Item(5).ColumnName, 120, Windows.Forms.HorizontalAlignment.Left)

        Else
            ' The other layout names only columns 0 and 4 from dtt and adds four fixed headings.
            ' DESDE and HASTA are filled in detail rows from Rango, or from Numero when Rango has
            ' no range.
            olv.Columns.Add(dtt.Columns.Item(0).ColumnName, 20, Windows.Forms.HorizontalAlignment.Left)
            olv.Columns.Add(dtt.Columns.Item(4).ColumnName, 65, Windows.Forms.HorizontalAlignment.Center)
            olv.Columns.Add("DESDE", 55, Windows.Forms.HorizontalAlignment.Right)
            olv.Columns.Add("HASTA", 55, Windows.Forms.HorizontalAlignment.Right)
            olv.Columns.Add("FOLIO", 30, Windows.Forms.HorizontalAlignment.Center)
            olv.Columns.Add("REFERENCIA", 150, Windows.Forms.HorizontalAlignment.Left)
        End If

        Dim pti_fin As Integer
        Dim topcion As String
        Dim lvi As Windows.Forms.ListViewItem
        Dim tipo_enc As String
        Dim subf_ter As String
        Dim subf_ter_bod As String
        Dim subf_ini_bod As String
        Dim subf_ini_bodx As String
        Dim tamas As Integer


        ' Exit For keeps the first column named TOTAL.
        For pti = 0 To dtt.Columns.Count - 1 Step 1


            If dtt.Columns.Item(pti).ColumnName = "TOTAL" Then
                wtotal = pti

                Exit For
            End If

        Next

        ' pti_fin counts the columns from TOTAL to the end, so Count - pti_fin equals wtotal and
        ' every amount loop runs from tinicio up to and including TOTAL. Example: 12 columns with
        ' TOTAL at index 10 give pti_fin 2, loops from 6 to 10, five amount columns and array
        ' slots 0 to 4.
        pti_fin = dtt.Columns.Count - wtotal


        For pti = tinicio To dtt.Columns.Count - pti_fin Step 1

            c = dtt.Columns.Item(pti).ColumnName

            ' ReDim without Preserve re-creates each array on every pass, so only the last pass's
            ' size survives. That upper bound is wtotal - tinicio, giving one zeroed slot per
            ' amount column; slot pti - tinicio always belongs to dtt column pti.
            ReDim exe_tot_args(pti - tinicio)
            ReDim exe_tot_boleta(pti - tinicio)
            ReDim exe_tot_fact(pti - tinicio)
            ReDim exe_tot_ncred(pti - tinicio)
            ReDim exe_tot_ndeb(pti - tinicio)
            ReDim exe_tot_fact_ex(pti - tinicio)
            ReDim exe_tot_fact_exp(pti - tinicio)
            ReDim exe_tot_bol(pti - tinicio)
            ReDim exe_tot_bol_ex(pti - tinicio)
            ReDim exe_tot_fact_anti(pti - tinicio)
            ReDim exe_tot_nd_exp(pti - tinicio)
            ReDim exe_tot_nc_exp(pti - tinicio)
            ReDim exe_tot_bodega(pti - tinicio)
            ReDim clea(pti - tinicio)
            ReDim gen_tot_boleta(pti - tinicio)
            ReDim gen_tot_fact(pti - tinicio)
            ReDim gen_tot_ncred(pti - tinicio)
            ReDim gen_tot_ndeb(pti - tinicio)
            ReDim gen_tot_fact_ex(pti - tinicio)
            ReDim gen_tot_fact_exp(pti - tinicio)
            ReDim gen_tot_bol(pti - tinicio)
            ReDim gen_tot_bol_ex(pti - tinicio)
            ReDim gen_tot_fact_anti(pti - tinicio)
            ReDim gen_tot_nd_exp(pti - tinicio)
            ReDim gen_tot_nc_exp(pti - tinicio)
            ReDim gen_tot_args(pti - tinicio)

            ' NETO is headed AFECTO because its detail cells hold NETO minus NO_AFECTO. CLASIF
            ' gets a narrow "Ind" heading because it holds short text rather than an amount.
            If dtt.Columns.Item(pti).ColumnName = "NETO" Then
                olv.Columns.Add("AFECTO", 70, Windows.Forms.HorizontalAlignment.Right)
            ElseIf dtt.Columns.Item(pti).ColumnName = "CLASIF" Then
                olv.Columns.Add("Ind", 20, Windows.Forms.HorizontalAlignment.Center)
            Else
                olv.Columns.Add(dtt.Columns.Item(pti).ColumnName, 70, Windows.Forms.HorizontalAlignment.Right)
            End If

        Next


        tamas = 60


        ' The open type group and the open warehouse section start from row 0's values, which is
        ' why dtt must have at least one row. tipo_enc and subf_ini_bod hold the open group's
        ' keys; subf_ter and subf_ter_bod hold the current row's keys.
        If ltipo = "VTA" Then

            tipo_enc = dtt.Rows(0).Item("tipo").ToString
            subf_ter = dtt.Rows(0).Item("tipo").ToString
        Else
            tipo_enc = dtt.Rows(0).Item("tipo").ToString
            subf_ter = dtt.Rows(0).Item("tipo").ToString
        End If


        subf_ter_bod = dtt.Rows(0).Item("BODEGA").ToString
        subf_ini_bod = dtt.Rows(0).Item("BODEGA").ToString

        subf_ini_bodx = OBJSCOREREPORT.GetDescBodega(dtt.Rows(0).Item("BODEGA").ToString)

        ' Per-warehouse document counts. contest counts detail rows in the open type group. When
        ' that group closes, its count is copied into the counter for its type code. In the sales
        ' layout, conttotal also adds up the counts of all groups in the warehouse.
        Dim contest As Decimal = 0
        Dim contbo As Decimal = 0
        Dim contf As Decimal = 0
        Dim contnc As Decimal = 0
        Dim contndi As Decimal = 0
        Dim contbol As Decimal = 0
        Dim contbolex As Decimal = 0
        Dim contfa As Decimal = 0
        Dim contndexp As Decimal = 0
        Dim contncexp As Decimal = 0
        Dim contfexe As Decimal = 0
        Dim contfex As Decimal = 0
        Dim conttotal As Decimal = 0

        ' Report-wide counts. The per-warehouse counters are added into them at each warehouse
        ' change and once at the end of the data, before the general summary reads them.
        Dim contestg As Decimal = 0
        Dim contbog As Decimal = 0
        Dim contfg As Decimal = 0
        Dim contncg As Decimal = 0
        Dim contndig As Decimal = 0
        Dim contbolg As Decimal = 0
        Dim contbolexg As Decimal = 0
        Dim contfag As Decimal = 0
        Dim contndexg As Decimal = 0
        Dim contncexg As Decimal = 0
        Dim contfexeg As Decimal = 0
        Dim contfexg As Decimal = 0
        Dim conttotalg As Decimal = 0

        Dim descripcion As String

        Dim fecha As String
        ' The loop runs one step past the last row. On that extra step subf_ter becomes "FIN",
        ' which forces the last type group and warehouse to close and the general summary to
        ' print. The upper bound is evaluated once, so the pat - 1 steps below repeat a row
        ' without moving the end.
        For pat = 0 To dtt.Rows.Count Step 1

            ' On the extra step subf_ter_bod keeps the last row's warehouse. The warehouse test
            ' therefore matches and the type test fails against "FIN", which sends control into
            ' the type-break branch.
            If pat = dtt.Rows.Count Then
                subf_ter = "FIN"
            Else

                subf_ter = dtt.Rows(pat).Item("tipo").ToString
                subf_ter_bod = dtt.Rows(pat).Item("BODEGA").ToString
                ' Excel gets the full description. Printed output uses at most the first 30
                ' characters in proper case, so "CLIENTE DEL NORTE" becomes "Cliente Del Norte".
                If Excel Then
                    descripcion = dtt.Rows(pat).Item("descripcion").ToString
                Else
                    descripcion = StrConv(Mid(dtt.Rows(pat).Item("descripcion").ToString, 1, 30), VbStrConv.ProperCase)
                End If


            End If

            ' Opening headings are written only on the first pass. Later warehouses get theirs
            ' from the warehouse-change branch. A break can never send pat back to 0, because the
            ' open keys were taken from row 0 itself.
            If pat = 0 Then
                ' Heading and detail rows carry the type code in their first cell, while summary
                ' rows carry "Z". Heading rows have blank text cells and zero amounts, with the
                ' indicator column left blank in the sales layout.
                lvi = olv.Items.Add(subf_ter)
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                For pti = tinicio To dtt.Columns.Count - pti_fin

                    If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                        lvi.SubItems.Add(" ")
                    Else
                        lvi.SubItems.Add(0)
                    End If
                Next

                ' Warehouse heading showing the code in parentheses and the description returned
                ' by GetDescBodega.
                lvi = olv.Items.Add(subf_ter)
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add("Bodega :")
                lvi.SubItems.Add("(" & subf_ter_bod & ")")
                lvi.SubItems.Add(OBJSCOREREPORT.GetDescBodega(dtt.Rows(pat).Item("BODEGA").ToString))
                For pti = tinicio To dtt.Columns.Count - pti_fin

                    If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                        lvi.SubItems.Add(" ")
                    Else
                        lvi.SubItems.Add(0)
                    End If
                Next

                lvi = olv.Items.Add(subf_ter)
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                For pti = tinicio To dtt.Columns.Count - pti_fin

                    If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                        lvi.SubItems.Add(" ")
                    Else
                        lvi.SubItems.Add(0)
                    End If
                Next

            End If
            ' Three cases follow. A row in the same warehouse and type becomes a detail row. A row
            ' in the same warehouse with another type closes the type group. A row in another
            ' warehouse closes the type group and the warehouse section and opens a new section.
            ' Because each break rereads the row, every data row ends up printed once as a detail.
            If subf_ini_bod = subf_ter_bod Then


                If tipo_enc = subf_ter Then

                    ' contest counts the documents of the open group and later appears as "[n]
                    ' Documentos" in the group's total row.
                    contest += 1
                    If Excel Then
                        descripcion = dtt.Rows(pat).Item("descripcion").ToString
                    Else
                        descripcion = StrConv(Mid(dtt.Rows(pat).Item("descripcion").ToString, 1, 30), VbStrConv.ProperCase)
                    End If
                    If ltipo = "VTA" Then
                        ' The sales detail fills the six text cells with type, document kind,
                        ' number, date as returned by getfechaddmmaaa, RUT and description.
                        lvi = olv.Items.Add(dtt.Rows(pat).Item("tipo").ToString)
                        lvi.SubItems.Add(dtt.Rows(pat).Item("Docum").ToString)
                        lvi.SubItems.Add(dtt.Rows(pat).Item("Numero").ToString)
                        fecha = getfechaddmmaaa(dtt.Rows(pat).Item("fecha").ToString)
                        lvi.SubItems.Add(fecha)
                        lvi.SubItems.Add(dtt.Rows(pat).Item("RUT").ToString)
                        lvi.SubItems.Add(descripcion)

                    Else

                        ' The other layout fills type, date, range start, range end, folio and
                        ' description.
                        lvi = olv.Items.Add(dtt.Rows(pat).Item("tipo").ToString)
                        fecha = getfechaddmmaaa(dtt.Rows(pat).Item("fecha").ToString)
                        lvi.SubItems.Add(fecha)

                        ' Rango is split on "-". For example, "15-230" prints DESDE "00000015" and
                        ' HASTA "00000230". Right keeps only the last 8 characters, so a longer
                        ' part loses its leading digits. An empty Rango, or one without a dash,
                        ' splits into a single element, so Numero fills both cells.
                        rango = Split(Trim(dtt.Rows(pat).Item("Rango").ToString), "-", -1, CompareMethod.Text)

                        If rango.Length < 2 Then
                            lvi.SubItems.Add(dtt.Rows(pat).Item("Numero").ToString)
                            lvi.SubItems.Add(dtt.Rows(pat).Item("Numero").ToString)
                        Else
                            wnumero2 = Right("00000000" & rango(0), 8)
                            lvi.SubItems.Add(wnumero2)
                            wnumero2 = Right("00000000" & rango(1), 8)
                            lvi.SubItems.Add(wnumero2)
                        End If

                        lvi.SubItems.Add(dtt.Rows(pat).Item("Folio").ToString)
                        lvi.SubItems.Add(descripcion)

                    End If

                    ' One cell per amount column. The same index pti - tinicio addresses every
                    ' accumulator, so cell and totals always refer to the same dtt column.
                    For pti = tinicio To dtt.Columns.Count - pti_fin

                        Dim nombre_col As String = dtt.Columns.Item(pti).ColumnName

                        ' In the sales book a FOLIO amount column gets a blank cell in detail rows
                        ' and adds to no total.
                        If ltipo = "VTA" And nombre_col = "FOLIO" Then
                            lvi.SubItems.Add(" ")
                            Continue For
                        End If


                        ' With indicators on, CLASIF shows its first two characters as text. It is
                        ' neither rounded nor added to any total.
                        If ltipo = "VTA" And Imprime_Indic And nombre_col = "CLASIF" Then
                            lvi.SubItems.Add(Mid(dtt.Rows(pat).Item("CLASIF").ToString, 1, 2))
                        Else

                            ' The "." is swapped for Eventos.SepDecimal before the implicit
                            ' string-to-Decimal conversion, which follows the current culture.
                            ' Math.Round uses banker's rounding, so with no decimals 2.5 becomes 2
                            ' and 3.5 becomes 4.
                            Dim valor As Decimal
                            If imprime_deci = False Then
                                valor = Replace(dtt.Rows(pat).Item(nombre_col).ToString, ".", Eventos.SepDecimal, 1, -1)
                                valor = Math.Round(valor, 0)
                            Else
                                valor = Replace(dtt.Rows(pat).Item(nombre_col).ToString, ".", Eventos.SepDecimal, 1, -1)

                                valor = Math.Round(valor, 2)

                            End If

                            ' A zero NETO gives 0 without reading NO_AFECTO. Otherwise both values
                            ' are rounded separately and then subtracted. Example with no
                            ' decimals: NETO 1000.4 and NO_AFECTO 200.6 give 1000 - 201 = 799.
                            If nombre_col = "NETO" Then

                                'Modificación para que Excento se reste al Neto cuando es Bajada

                                Dim sub_tot_ngen As Decimal
                                Dim sub_tot_exe_ngen As Decimal

                                sub_tot_ngen = CDec(Replace(dtt.Rows(pat).Item("NETO").ToString, ".", Eventos.SepDecimal, 1, -1))

                                If sub_tot_ngen = 0 Then
                                    valor = 0
                                Else

                                    sub_tot_ngen = CDec(Replace(dtt.Rows(pat).Item("NETO").ToString, ".", Eventos.SepDecimal, 1, -1))
                                    sub_tot_exe_ngen = CDec(Replace(dtt.Rows(pat).Item("NO_AFECTO").ToString, ".", Eventos.SepDecimal, 1, -1))

                                    If imprime_deci = False Then
                                        ' The second assignment, made from the separator-adjusted
                                        ' values, is the one that stands.
                                        valor = Math.Round(CDec(dtt.Rows(pat).Item("NETO").ToString), 0) - Math.Round(CDec(dtt.Rows(pat).Item("NO_AFECTO").ToString), 0)
                                        valor = Math.Round(sub_tot_ngen, 0) - Math.Round(sub_tot_exe_ngen, 0)

                                    Else

                                        valor = Math.Round(CDec(dtt.Rows(pat).Item("NETO").ToString), 2) - Math.Round(CDec(dtt.Rows(pat).Item("NO_AFECTO").ToString), 2)
                                        valor = Math.Round(sub_tot_ngen, 2) - Math.Round(sub_tot_exe_ngen, 2)

                                    End If

                                End If
                            End If
                            ' The displayed value is added three times: to the type-group
                            ' subtotal, to the warehouse total and to the grand total.
                            lvi.SubItems.Add(valor)

                            exe_tot_args(pti - tinicio) += valor

                            exe_tot_bodega(pti - tinicio) += valor

                            gen_tot_args(pti - tinicio) += valor

                            ' The current row's type code chooses which warehouse-level and
                            ' report-wide per-type arrays also receive the value. A code outside
                            ' "0" to "9" and "A" reaches only the three general accumulators
                            ' above.
                            Select Case subf_ter

                                Case "0"

                                    exe_tot_boleta(pti - tinicio) += valor

                                    gen_tot_boleta(pti - tinicio) += valor

                                Case "1"

                                    exe_tot_fact(pti - tinicio) += valor

                                    gen_tot_fact(pti - tinicio) += valor

                                Case "2"

                                    exe_tot_ncred(pti - tinicio) += valor

                                    gen_tot_ncred(pti - tinicio) += valor

                                Case "3"

                                    exe_tot_ndeb(pti - tinicio) += valor

                                    gen_tot_ndeb(pti - tinicio) += valor

                                Case "4"
                                    exe_tot_fact_ex(pti - tinicio) += valor

                                    gen_tot_fact_ex(pti - tinicio) += valor

                                Case "5"
                                    exe_tot_fact_exp(pti - tinicio) += valor

                                    gen_tot_fact_exp(pti - tinicio) += valor

                                Case "6"

                                    exe_tot_bol(pti - tinicio) += valor

                                    gen_tot_bol(pti - tinicio) += valor

                                Case "7"
                                    exe_tot_bol_ex(pti - tinicio) += valor

                                    gen_tot_bol_ex(pti - tinicio) += valor

                                Case "8"

                                    exe_tot_fact_anti(pti - tinicio) += valor
                                    gen_tot_fact_anti(pti - tinicio) += valor

                                Case "9"
                                    exe_tot_nd_exp(pti - tinicio) += valor

                                    gen_tot_nd_exp(pti - tinicio) += valor

                                Case "A"
                                    exe_tot_nc_exp(pti - tinicio) += valor

                                    gen_tot_nc_exp(pti - tinicio) += valor

                            End Select

                        End If

                    Next


                Else

                    ' Type-total row. Its first cell is blank, which sets it apart from detail
                    ' rows and "Z" summary rows.
                    lvi = olv.Items.Add(" ")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add("Total : ")


                    ' Only the sales layout shows the document count. The count is added to
                    ' conttotal here, once per closed group.
                    If ltipo = "VTA" Then
                        lvi.SubItems.Add("[" & Format(contest, "#,##0") & "]")
                        lvi.SubItems.Add(" Documentos")
                        conttotal += contest
                    Else
                        lvi.SubItems.Add(" ")
                        lvi.SubItems.Add(" ")
                    End If

                    ' The counter for a type is overwritten, not added to. If one type appears in
                    ' two separate runs within the same warehouse, only the last run's count
                    ' reaches the summary. Type 4 maps to contfexe, 5 to contfex, 6 to contbol, 7 to
                    ' contbolex, 8 to contfa, 9 to contndexp and A to contncexp; the summary rows
                    ' read the counters with this same pairing.
                    Select Case tipo_enc

                        Case "0"
                            contbo = contest
                        Case "1"
                            contf = contest
                            lvi.SubItems.Add(" Facturas : ")
                        Case "2"
                            contnc = contest
                            lvi.SubItems.Add(" Notas de Credito : ")
                        Case "3"
                            contndi = contest
                            lvi.SubItems.Add(" Notas de Debito : ")
                        Case "4"
                            contfexe = contest
                            lvi.SubItems.Add(" Facturas Exentas : ")
                        Case "5"
                            contfex = contest
                            lvi.SubItems.Add(" Facturas Exportación : ")
                        Case "6"
                            contbol = contest
                            lvi.SubItems.Add(" Boletas         : ")
                        Case "7"
                            contbolex = contest
                            lvi.SubItems.Add(" Boletas Exentas : ")
                        Case "8"
                            contfa = contest
                            lvi.SubItems.Add(" Facturas Anticipadas : ")
                        Case "9"
                            contndexp = contest
                            lvi.SubItems.Add(" Nota Débito Export : ")
                        Case "A"
                            contncexp = contest
                            lvi.SubItems.Add(" Nota Crédito Export : ")

                    End Select

                    ' Prints the subtotal of the group just closed and zeroes it, so the next
                    ' group starts from 0. The warehouse and per-type arrays keep accumulating.
                    For pti = tinicio To dtt.Columns.Count - pti_fin

                        If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                            lvi.SubItems.Add(" ")
                        Else

                            lvi.SubItems.Add(exe_tot_args(pti - tinicio))
                            exe_tot_args(pti - tinicio) = 0
                        End If
                    Next

                    ' The current row's type opens the next group. On the extra step this sets
                    ' tipo_enc to "FIN".
                    tipo_enc = subf_ter

                    ' End of data: the last warehouse section is closed and the general summary
                    ' follows.
                    If subf_ter = "FIN" Then


                        ' Heading of the warehouse summary, with zeros in the amount cells.
                        lvi = olv.Items.Add("Z")
                        lvi.SubItems.Add(" ")
                        lvi.SubItems.Add("Resumen ")
                        lvi.SubItems.Add("Bodega :")
                        lvi.SubItems.Add("(" & subf_ini_bod & ")")
                        lvi.SubItems.Add(OBJSCOREREPORT.GetDescBodega(subf_ini_bod))
                        For pti = tinicio To dtt.Columns.Count - pti_fin

                            If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                lvi.SubItems.Add(" ")
                            Else

                                lvi.SubItems.Add(0)

                            End If
                        Next

                        ' Rows for types 1 to 5 appear only in the sales layout. Each shows its
                        ' counter and its warehouse-level array, then zeroes that array.
                        If ltipo = "VTA" Then

                            ' Type 1 row, with its count from contf and amounts from exe_tot_fact.
                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            lvi.SubItems.Add("[" & Format(contf, "#,##0") & "]")
                            lvi.SubItems.Add(" Documentos")
                            lvi.SubItems.Add(" Facturas          ")

                            For pti = tinicio To dtt.Columns.Count - pti_fin

                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else

                                    lvi.SubItems.Add(exe_tot_fact(pti - tinicio))
                                    exe_tot_fact(pti - tinicio) = 0

                                End If
                            Next


                            ' Type 2 row, with its count from contnc.
                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            lvi.SubItems.Add("[" & Format(contnc, "#,##0") & "]")
                            lvi.SubItems.Add(" Documentos")
                            lvi.SubItems.Add(" Notas de Credito  ")
                            For pti = tinicio To dtt.Columns.Count - pti_fin

                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else

                                    lvi.SubItems.Add(exe_tot_ncred(pti - tinicio))
                                    exe_tot_ncred(pti - tinicio) = 0

                                End If
                            Next


                            ' Type 3 row, with its count from contndi.
                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            lvi.SubItems.Add("[" & Format(contndi, "#,##0") & "]")
                            lvi.SubItems.Add(" Documentos")
                            lvi.SubItems.Add(" Notas de Debito   ")
                            For pti = tinicio To dtt.Columns.Count - pti_fin

                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else

                                    lvi.SubItems.Add(exe_tot_ndeb(pti - tinicio))
                                    exe_tot_ndeb(pti - tinicio) = 0

                                End If
                            Next


                            ' Type 4 row, with its count from contfexe.
                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            lvi.SubItems.Add("[" & Format(contfexe, "#,##0") & "]")
                            lvi.SubItems.Add(" Documentos")
                            lvi.SubItems.Add(" Facturas Exentas")
                            For pti = tinicio To dtt.Columns.Count - pti_fin

                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else

                                    lvi.SubItems.Add(exe_tot_fact_ex(pti - tinicio))
                                    exe_tot_fact_ex(pti - tinicio) = 0

                                End If
                            Next


                            ' Type 5 row, with its count from contfex.
                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            lvi.SubItems.Add("[" & Format(contfex, "#,##0") & "]")
                            lvi.SubItems.Add(" Documentos")
                            lvi.SubItems.Add(" Facturas Exportación  ")
                            For pti = tinicio To dtt.Columns.Count - pti_fin

                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else

                                    lvi.SubItems.Add(exe_tot_fact_exp(pti - tinicio))
                                    exe_tot_fact_exp(pti - tinicio) = 0

                                End If
                            Next

                        End If

                        ' Type 6 and 7 rows appear only when imprime_bol is set. In the non-sales
                        ' layout their count cells stay blank.
                        If imprime_bol Then

                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")


                            If ltipo = "VTA" Then
                                lvi.SubItems.Add("[" & Format(contbol, "#,##0") & "]")
                                lvi.SubItems.Add(" Documentos")
                            Else

                                lvi.SubItems.Add(" ")
                                lvi.SubItems.Add(" ")
                            End If

                            lvi.SubItems.Add(" Boletas   ")
                            For pti = tinicio To dtt.Columns.Count - pti_fin

                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else


                                    lvi.SubItems.Add(exe_tot_bol(pti - tinicio))
                                    exe_tot_bol(pti - tinicio) = 0
                                End If
                            Next

                            ' Type 7 row, with its count from contbolex.
                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            If ltipo = "VTA" Then

                                lvi.SubItems.Add("[" & Format(contbolex, "#,##0") & "]")
                                lvi.SubItems.Add(" Documentos")
                            Else

                                lvi.SubItems.Add(" ")
                                lvi.SubItems.Add(" ")
                            End If

                            lvi.SubItems.Add(" Boletas Exentas ")
                            For pti = tinicio To dtt.Columns.Count - pti_fin

                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else


                                    lvi.SubItems.Add(exe_tot_bol_ex(pti - tinicio))
                                    exe_tot_bol_ex(pti - tinicio) = 0

                                End If
                            Next


                        End If

                        ' Type 8 row, shown for any tipo_informe other than 1.
                        If tipo_informe <> 1 Then

                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            If ltipo = "VTA" Then
                                lvi.SubItems.Add("[" & Format(contfa, "#,##0") & "]")
                                lvi.SubItems.Add(" Documentos")

                            Else
                                lvi.SubItems.Add(" ")
                                lvi.SubItems.Add(" ")
                            End If

                            lvi.SubItems.Add(" Facturas Anticipadas")
                            For pti = tinicio To dtt.Columns.Count - pti_fin

                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else


                                    lvi.SubItems.Add(exe_tot_fact_anti(pti - tinicio))
                                    exe_tot_fact_anti(pti - tinicio) = 0

                                End If
                            Next

                        End If

                        ' Type 9 row, shown in the sales layout only.
                        If ltipo = "VTA" Then

                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            lvi.SubItems.Add("[" & Format(contndexp, "#,##0") & "]")
                            lvi.SubItems.Add(" Documentos")
                            lvi.SubItems.Add(" Nota Débito Export")
                            For pti = tinicio To dtt.Columns.Count - pti_fin

                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else
                                    lvi.SubItems.Add(exe_tot_nd_exp(pti - tinicio))
                                    exe_tot_nd_exp(pti - tinicio) = 0

                                End If
                            Next

                        End If


                        ' Type A row, shown in the sales layout only.
                        If ltipo = "VTA" Then

                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            lvi.SubItems.Add("[" & Format(contncexp, "#,##0") & "]")
                            lvi.SubItems.Add(" Documentos")
                            lvi.SubItems.Add(" Nota Crédito Export")
                            For pti = tinicio To dtt.Columns.Count - pti_fin

                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else
                                    lvi.SubItems.Add(exe_tot_nc_exp(pti - tinicio))
                                    exe_tot_nc_exp(pti - tinicio) = 0

                                End If
                            Next

                        End If


                        ' Warehouse total row, showing conttotal and the exe_tot_bodega sums of
                        ' every type in the section.
                        lvi = olv.Items.Add("Z")
                        lvi.SubItems.Add(" ")
                        lvi.SubItems.Add("Total : ")

                        If ltipo = "VTA" Then
                            lvi.SubItems.Add("[" & Format(conttotal, "#,##0") & "]")
                            lvi.SubItems.Add(" Documentos")
                        Else
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add(" ")
                        End If

                        lvi.SubItems.Add("Bodega (" & subf_ini_bod & ")")
                        For pti = tinicio To dtt.Columns.Count - pti_fin

                            If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                lvi.SubItems.Add(" ")
                            Else
                                lvi.SubItems.Add(exe_tot_bodega(pti - tinicio))
                                exe_tot_bodega(pti - tinicio) = 0

                            End If
                        Next

                        ' This step back has no effect, because the loop is left by the Exit For
                        ' below.
                        pat = pat - 1

                        ' The last warehouse's counters are rolled into the report-wide ones here,
                        ' so the general summary that follows includes them.
                        contest = 0
                        contestg += contest
                        contbog += contbo
                        contfg += contf
                        contncg += contnc
                        contndig += contndi
                        contbolg += contbol
                        contbolexg += contbolex
                        contfag += contfa
                        contndexg += contndexp
                        contncexg += contncexp
                        contfexeg += contfexe
                        contfexg += contfex
                        conttotalg += conttotal

                        ' Heading of the general summary, covering all warehouses.
                        lvi = olv.Items.Add("Z")
                        lvi.SubItems.Add(" ")
                        lvi.SubItems.Add("Resumen")
                        lvi.SubItems.Add("General")
                        lvi.SubItems.Add(" ")
                        lvi.SubItems.Add(" ")
                        For pti = tinicio To dtt.Columns.Count - pti_fin

                            If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                lvi.SubItems.Add(" ")
                            Else
                                lvi.SubItems.Add(0)

                            End If
                        Next

                        ' The general rows for types 1 to 5, sales layout only, read the gen_tot
                        ' arrays and the report-wide counters instead of the warehouse ones.
                        If ltipo = "VTA" Then
                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            lvi.SubItems.Add("[" & Format(contfg, "#,##0") & "]")
                            lvi.SubItems.Add(" Documentos")
                            lvi.SubItems.Add(" Facturas          ")
                            For pti = tinicio To dtt.Columns.Count - pti_fin


                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else
                                    lvi.SubItems.Add(gen_tot_fact(pti - tinicio))
                                    exe_tot_fact(pti - tinicio) = 0

                                End If
                            Next


                            ' General type 2 row, with its count from contncg.
                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            lvi.SubItems.Add("[" & Format(contncg, "#,##0") & "]")
                            lvi.SubItems.Add(" Documentos")
                            lvi.SubItems.Add(" Notas de Credito  ")

                            For pti = tinicio To dtt.Columns.Count - pti_fin


                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else
                                    lvi.SubItems.Add(gen_tot_ncred(pti - tinicio))
                                    exe_tot_ncred(pti - tinicio) = 0

                                End If
                            Next


                            ' General type 3 row, with its count from contndig.
                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            lvi.SubItems.Add("[" & Format(contndig, "#,##0") & "]")
                            lvi.SubItems.Add(" Documentos")
                            lvi.SubItems.Add(" Notas de Debito   ")
                            For pti = tinicio To dtt.Columns.Count - pti_fin


                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else
                                    lvi.SubItems.Add(gen_tot_ndeb(pti - tinicio))
                                    exe_tot_ndeb(pti - tinicio) = 0

                                End If
                            Next


                            ' General type 4 row, with its count from contfexeg.
                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            lvi.SubItems.Add("[" & Format(contfexeg, "#,##0") & "]")
                            lvi.SubItems.Add(" Documentos")
                            lvi.SubItems.Add(" Facturas Exentas")
                            For pti = tinicio To dtt.Columns.Count - pti_fin


                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else
                                    lvi.SubItems.Add(gen_tot_fact_ex(pti - tinicio))
                                    exe_tot_fact_ex(pti - tinicio) = 0

                                End If
                            Next


                            ' General type 5 row, with its count from contfexg.
                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            lvi.SubItems.Add("[" & Format(contfexg, "#,##0") & "]")
                            lvi.SubItems.Add(" Documentos")
                            lvi.SubItems.Add(" Facturas Exportación  ")
                            For pti = tinicio To dtt.Columns.Count - pti_fin


                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else
                                    lvi.SubItems.Add(gen_tot_fact_exp(pti - tinicio))
                                    exe_tot_fact_exp(pti - tinicio) = 0

                                End If
                            Next

                        End If

                        ' General type 6 and 7 rows, included under the same imprime_bol condition
                        ' as the warehouse summary.
                        If imprime_bol Then

                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            If ltipo = "VTA" Then

                                lvi.SubItems.Add("[" & Format(contbolg, "#,##0") & "]")
                                lvi.SubItems.Add(" Documentos")
                            Else

                                lvi.SubItems.Add(" ")
                                lvi.SubItems.Add(" ")
                            End If

                            lvi.SubItems.Add(" Boletas   ")
                            For pti = tinicio To dtt.Columns.Count - pti_fin


                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else
                                    lvi.SubItems.Add(gen_tot_bol(pti - tinicio))
                                    exe_tot_bol(pti - tinicio) = 0

                                End If
                            Next

                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            If ltipo = "VTA" Then

                                lvi.SubItems.Add("[" & Format(contbolexg, "#,##0") & "]")
                                lvi.SubItems.Add(" Documentos")
                            Else

                                lvi.SubItems.Add(" ")
                                lvi.SubItems.Add(" ")
                            End If

                            lvi.SubItems.Add(" Boletas Exentas ")
                            For pti = tinicio To dtt.Columns.Count - pti_fin


                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else
                                    lvi.SubItems.Add(gen_tot_bol_ex(pti - tinicio))
                                    exe_tot_bol_ex(pti - tinicio) = 0

                                End If
                            Next


                        End If

                        ' General type 8 row, under the same tipo_informe condition as the
                        ' warehouse summary.
                        If tipo_informe <> 1 Then

                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            If ltipo = "VTA" Then

                                lvi.SubItems.Add("[" & Format(contfag, "#,##0") & "]")
                                lvi.SubItems.Add(" Documentos")
                            Else

                                lvi.SubItems.Add(" ")
                                lvi.SubItems.Add(" ")
                            End If

                            lvi.SubItems.Add(" Facturas Anticipadas ")
                            For pti = tinicio To dtt.Columns.Count - pti_fin


                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else
                                    lvi.SubItems.Add(gen_tot_fact_anti(pti - tinicio))
                                    exe_tot_fact_anti(pti - tinicio) = 0

                                End If
                            Next

                        End If

                        ' General type 9 row, sales layout only.
                        If ltipo = "VTA" Then

                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            If ltipo = "VTA" Then

                                lvi.SubItems.Add("[" & Format(contndexg, "#,##0") & "]")
                                lvi.SubItems.Add(" Documentos")
                            Else

                                lvi.SubItems.Add(" ")
                                lvi.SubItems.Add(" ")
                            End If

                            lvi.SubItems.Add(" Nota Débito Export ")
                            For pti = tinicio To dtt.Columns.Count - pti_fin


                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else
                                    lvi.SubItems.Add(gen_tot_nd_exp(pti - tinicio))
                                    exe_tot_nd_exp(pti - tinicio) = 0

                                End If
                            Next
                        End If

                        ' General type A row, sales layout only.
                        If ltipo = "VTA" Then

                            lvi = olv.Items.Add("Z")
                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add("Total : ")

                            If ltipo = "VTA" Then

                                lvi.SubItems.Add("[" & Format(contncexg, "#,##0") & "]")
                                lvi.SubItems.Add(" Documentos")
                            Else

                                lvi.SubItems.Add(" ")
                                lvi.SubItems.Add(" ")
                            End If

                            lvi.SubItems.Add(" Nota Crédito Export ")
                            For pti = tinicio To dtt.Columns.Count - pti_fin


                                If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                    lvi.SubItems.Add(" ")
                                Else
                                    lvi.SubItems.Add(gen_tot_nc_exp(pti - tinicio))
                                    exe_tot_nc_exp(pti - tinicio) = 0

                                End If
                            Next

                        End If

                        ' Grand total row, showing conttotalg and gen_tot_args.
                        lvi = olv.Items.Add("Z")
                        lvi.SubItems.Add(" ")
                        lvi.SubItems.Add("Total : ")

                        If ltipo = "VTA" Then

                            lvi.SubItems.Add("[" & Format(conttotalg, "#,##0") & "]")
                            lvi.SubItems.Add(" Documentos")
                        Else

                            lvi.SubItems.Add(" ")
                            lvi.SubItems.Add(" ")
                        End If

                        lvi.SubItems.Add(" Total General     ")
                        For pti = tinicio To dtt.Columns.Count - pti_fin


                            If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                                lvi.SubItems.Add(" ")
                            Else
                                lvi.SubItems.Add(gen_tot_args(pti - tinicio))
                                exe_tot_bodega(pti - tinicio) = 0

                            End If
                        Next

                        ' Leaves the row loop, so the general summary is the last thing added
                        ' before printing or export.
                        Exit For

                    End If

                    ' Steps back so the next iteration rereads the row that opened the new type;
                    ' with tipo_enc now equal to its type, it prints as a detail. Example: types
                    ' 1, 1, 2 at rows 0 to 2. At row 2 the type 1 total prints, pat drops to 1,
                    ' Next brings it back to 2, and row 2 becomes the first detail of type 2.
                    pat = pat - 1

                    ' The new group's document count starts at zero.
                    contest = 0

                End If
            Else

                ' Warehouse change: first closes the open type group in the same way as the
                ' type-break branch, then summarises the old warehouse held in subf_ini_bod.
                lvi = olv.Items.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add("Total : ")

                If ltipo = "VTA" Then
                    lvi.SubItems.Add("[" & Format(contest, "#,##0") & "]")
                    lvi.SubItems.Add(" Documentos")
                    conttotal += contest
                Else

                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add(" ")
                End If

                ' Stores the group's count under its type code, using the same pairing as the
                ' type-break branch.
                Select Case tipo_enc

                    Case "0"
                        contbo = contest
                    Case "1"
                        contf = contest
                        lvi.SubItems.Add(" Facturas : ")
                    Case "2"
                        contnc = contest
                        lvi.SubItems.Add(" Notas de Credito : ")
                    Case "3"
                        contndi = contest
                        lvi.SubItems.Add(" Notas de Debito : ")
                    Case "4"
                        contfexe = contest
                        lvi.SubItems.Add(" Facturas Exentas : ")
                    Case "5"
                        contfex = contest
                        lvi.SubItems.Add(" Facturas Exportación : ")
                    Case "6"
                        contbol = contest
                        lvi.SubItems.Add(" Boletas         : ")
                    Case "7"
                        contbolex = contest
                        lvi.SubItems.Add(" Boletas Exentas : ")
                    Case "8"
                        contfa = contest
                        lvi.SubItems.Add(" Facturas Anticipadas : ")
                    Case "9"
                        contndexp = contest
                        lvi.SubItems.Add(" Nota Débito Export : ")
                    Case "A"
                        contncexp = contest
                        lvi.SubItems.Add(" Nota Crédito Export : ")

                End Select

                ' Prints and zeroes the subtotal of the last type group in the old warehouse.
                For pti = tinicio To dtt.Columns.Count - pti_fin

                    If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                        lvi.SubItems.Add(" ")
                    Else

                        lvi.SubItems.Add(exe_tot_args(pti - tinicio))
                        exe_tot_args(pti - tinicio) = 0
                    End If
                Next

                ' Summary heading of the warehouse being closed.
                lvi = olv.Items.Add("Z")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add("Resumen")
                lvi.SubItems.Add("Bodega :")
                lvi.SubItems.Add("(" & subf_ini_bod & ")")
                lvi.SubItems.Add(OBJSCOREREPORT.GetDescBodega(subf_ini_bod))
                For pti = tinicio To dtt.Columns.Count - pti_fin

                    If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                        lvi.SubItems.Add(" ")
                    Else

                        lvi.SubItems.Add(0)

                    End If
                Next

                ' Sales-only rows for types 1 to 5 of the old warehouse. Zeroing each array here
                ' keeps the next warehouse's sums separate.
                If ltipo = "VTA" Then

                    lvi = olv.Items.Add("Z")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add("Total : ")

                    lvi.SubItems.Add("[" & Format(contf, "#,##0") & "]")
                    lvi.SubItems.Add(" Documentos")
                    lvi.SubItems.Add(" Facturas          ")
                    For pti = tinicio To dtt.Columns.Count - pti_fin

                        If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                            lvi.SubItems.Add(" ")
                        Else

                            lvi.SubItems.Add(exe_tot_fact(pti - tinicio))
                            exe_tot_fact(pti - tinicio) = 0

                        End If
                    Next


                    lvi = olv.Items.Add("Z")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add("Total : ")

                    lvi.SubItems.Add("[" & Format(contnc, "#,##0") & "]")
                    lvi.SubItems.Add(" Documentos")
                    lvi.SubItems.Add(" Notas de Credito  ")
                    For pti = tinicio To dtt.Columns.Count - pti_fin

                        If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                            lvi.SubItems.Add(" ")
                        Else

                            lvi.SubItems.Add(exe_tot_ncred(pti - tinicio))
                            exe_tot_ncred(pti - tinicio) = 0

                        End If
                    Next


                    lvi = olv.Items.Add("Z")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add("Total : ")

                    lvi.SubItems.Add("[" & Format(contndi, "#,##0") & "]")
                    lvi.SubItems.Add(" Documentos")
                    lvi.SubItems.Add(" Notas de Debito   ")
                    For pti = tinicio To dtt.Columns.Count - pti_fin

                        If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                            lvi.SubItems.Add(" ")
                        Else

                            lvi.SubItems.Add(exe_tot_ndeb(pti - tinicio))
                            exe_tot_ndeb(pti - tinicio) = 0

                        End If
                    Next


                    lvi = olv.Items.Add("Z")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add("Total : ")

                    lvi.SubItems.Add("[" & Format(contfexe, "#,##0") & "]")
                    lvi.SubItems.Add(" Documentos")
                    lvi.SubItems.Add(" Facturas Exentas")
                    For pti = tinicio To dtt.Columns.Count - pti_fin

                        If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                            lvi.SubItems.Add(" ")
                        Else

                            lvi.SubItems.Add(exe_tot_fact_ex(pti - tinicio))
                            exe_tot_fact_ex(pti - tinicio) = 0

                        End If
                    Next


                    lvi = olv.Items.Add("Z")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add("Total : ")

                    lvi.SubItems.Add("[" & Format(contfex, "#,##0") & "]")
                    lvi.SubItems.Add(" Documentos")
                    lvi.SubItems.Add(" Facturas Exportación  ")
                    For pti = tinicio To dtt.Columns.Count - pti_fin

                        If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                            lvi.SubItems.Add(" ")
                        Else

                            lvi.SubItems.Add(exe_tot_fact_exp(pti - tinicio))
                            exe_tot_fact_exp(pti - tinicio) = 0

                        End If
                    Next

                End If

                ' Type 6 and 7 rows of the old warehouse, shown when imprime_bol is set.
                If imprime_bol Then
                    lvi = olv.Items.Add("Z")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add("Total : ")


                    If ltipo = "VTA" Then
                        lvi.SubItems.Add("[" & Format(contbol, "#,##0") & "]")
                        lvi.SubItems.Add(" Documentos")
                    Else
                        lvi.SubItems.Add(" ")
                        lvi.SubItems.Add(" ")
                    End If

                    lvi.SubItems.Add(" Boletas   ")
                    For pti = tinicio To dtt.Columns.Count - pti_fin

                        If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                            lvi.SubItems.Add(" ")
                        Else


                            lvi.SubItems.Add(exe_tot_bol(pti - tinicio))
                            exe_tot_bol(pti - tinicio) = 0
                        End If
                    Next

                    lvi = olv.Items.Add("Z")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add("Total : ")

                    If ltipo = "VTA" Then

                        lvi.SubItems.Add("[" & Format(contbolex, "#,##0") & "]")
                        lvi.SubItems.Add(" Documentos")
                    Else

                        lvi.SubItems.Add(" ")
                        lvi.SubItems.Add(" ")
                    End If

                    lvi.SubItems.Add(" Boletas Exentas")
                    For pti = tinicio To dtt.Columns.Count - pti_fin


                        If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                            lvi.SubItems.Add(" ")
                        Else

                            lvi.SubItems.Add(exe_tot_bol_ex(pti - tinicio))
                            exe_tot_bol_ex(pti - tinicio) = 0
                        End If
                    Next


                End If

                ' Type 8 row of the old warehouse, shown when tipo_informe is not 1.
                If tipo_informe <> 1 Then
                    lvi = olv.Items.Add("Z")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add("Total : ")

                    If ltipo = "VTA" Then
                        lvi.SubItems.Add("[" & Format(contfa, "#,##0") & "]")
                        lvi.SubItems.Add(" Documentos")

                    Else
                        lvi.SubItems.Add(" ")
                        lvi.SubItems.Add(" ")
                    End If

                    lvi.SubItems.Add(" Facturas Anticipadas")
                    For pti = tinicio To dtt.Columns.Count - pti_fin


                        If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                            lvi.SubItems.Add(" ")
                        Else

                            lvi.SubItems.Add(exe_tot_fact_anti(pti - tinicio))
                            exe_tot_fact_anti(pti - tinicio) = 0
                        End If
                    Next
                End If

                ' Type 9 row of the old warehouse, sales layout only.
                If ltipo = "VTA" Then

                    lvi = olv.Items.Add("Z")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add("Total : ")

                    If ltipo = "VTA" Then

                        lvi.SubItems.Add("[" & Format(contndexp, "#,##0") & "]")
                        lvi.SubItems.Add(" Documentos")
                    Else

                        lvi.SubItems.Add(" ")
                        lvi.SubItems.Add(" ")
                    End If

                    lvi.SubItems.Add(" Nota Débito Export")
                    For pti = tinicio To dtt.Columns.Count - pti_fin


                        If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                            lvi.SubItems.Add(" ")
                        Else
                            lvi.SubItems.Add(exe_tot_nd_exp(pti - tinicio))
                            exe_tot_nd_exp(pti - tinicio) = 0
                        End If
                    Next

                End If

                ' Type A row of the old warehouse, sales layout only.
                If ltipo = "VTA" Then

                    lvi = olv.Items.Add("Z")
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add("Total : ")

                    If ltipo = "VTA" Then

                        lvi.SubItems.Add("[" & Format(contncexp, "#,##0") & "]")
                        lvi.SubItems.Add(" Documentos")
                    Else

                        lvi.SubItems.Add(" ")
                        lvi.SubItems.Add(" ")
                    End If

                    lvi.SubItems.Add(" Nota Crédito Export")
                    For pti = tinicio To dtt.Columns.Count - pti_fin


                        If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                            lvi.SubItems.Add(" ")
                        Else
                            lvi.SubItems.Add(exe_tot_nc_exp(pti - tinicio))
                            exe_tot_nc_exp(pti - tinicio) = 0

                        End If
                    Next

                End If


                ' Total row of the old warehouse, after which exe_tot_bodega is zeroed for the
                ' next section.
                lvi = olv.Items.Add("Z")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add("Total : ")

                If ltipo = "VTA" Then
                    lvi.SubItems.Add("[" & Format(conttotal, "#,##0") & "]")
                    lvi.SubItems.Add(" Documentos")
                Else
                    lvi.SubItems.Add(" ")
                    lvi.SubItems.Add(" ")
                End If

                lvi.SubItems.Add(" Bodega  (" & subf_ini_bod & ")")
                For pti = tinicio To dtt.Columns.Count - pti_fin


                    If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                        lvi.SubItems.Add(" ")
                    Else
                        lvi.SubItems.Add(exe_tot_bodega(pti - tinicio))
                        exe_tot_bodega(pti - tinicio) = 0

                    End If
                Next

                ' Steps back so the first row of the new warehouse is read again, after the new
                ' section's headings have been written.
                pat = pat - 1

                ' Three heading rows open the new section. The middle row shows the new warehouse
                ' code and its description.
                lvi = olv.Items.Add(subf_ter)
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                For pti = tinicio To dtt.Columns.Count - pti_fin

                    If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                        lvi.SubItems.Add(" ")
                    Else
                        lvi.SubItems.Add(0)

                    End If
                Next


                lvi = olv.Items.Add(subf_ter)
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add("Bodega :")
                lvi.SubItems.Add("(" & subf_ter_bod & ")")
                lvi.SubItems.Add(OBJSCOREREPORT.GetDescBodega(subf_ter_bod))
                For pti = tinicio To dtt.Columns.Count - pti_fin

                    If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                        lvi.SubItems.Add(" ")
                    Else

                        lvi.SubItems.Add(0)
                    End If
                Next

                lvi = olv.Items.Add(subf_ter)
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                lvi.SubItems.Add(" ")
                For pti = tinicio To dtt.Columns.Count - pti_fin

                    If ltipo = "VTA" And Imprime_Indic And pti = dtt.Columns.Count - pti_fin Then
                        lvi.SubItems.Add(" ")
                    Else

                        lvi.SubItems.Add(0)
                    End If
                Next


                ' Both open keys now match the reread row, so the next pass takes the detail
                ' branch.
                tipo_enc = subf_ter

                subf_ini_bod = subf_ter_bod

                ' The old warehouse's counts are added to the report-wide totals before they are
                ' reset.
                contestg += contest
                contbog += contbo
                contfg += contf
                contncg += contnc
                contndig += contndi
                contbolg += contbol
                contbolexg += contbolex
                contfag += contfa
                contndexg += contndexp
                contncexg += contncexp
                contfexeg += contfexe
                contfexg += contfex
                conttotalg += conttotal

                ' Resetting the counters makes the new warehouse's summary count only its own
                ' documents. The amount arrays were already zeroed as they printed.
                contest = 0
                contbo = 0
                contf = 0
                contnc = 0
                contndi = 0
                contbol = 0
                contbolex = 0
                contfa = 0
                contndexp = 0
                contncexp = 0
                contfexe = 0
                contfex = 0
                conttotal = 0

            End If


        Next

        ' Without Excel, the filled list and the title, draft and decimal settings go to
        ' Print_LVXB. With Excel, the list goes to Cargar_a_Excel under "LVXB" for the sales
        ' layout or "LBXB" otherwise.
        If Excel = False Then
            olv.Print_LVXB(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else

            If ltipo = "VTA" Then
                Cargar_a_Excel("LVXB", olv)
            Else

                Cargar_a_Excel("LBXB", olv)
            End If
        End If


    End Sub

End Class
