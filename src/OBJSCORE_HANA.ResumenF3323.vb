Imports System.Data
Imports System.Data.Odbc
Partial Public Class OBJSCORE_HANA

    'Función que obtiene el resumen de ventas y compras agrupado por RUT
    Public Function GetResumenVentasCompras2006_agrupado(ByVal IDF As String, ByVal IDFret As String, ByVal ICF As String, ByVal ICFret As String, ByVal tipofecha As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String, ByVal FECHA As String) As DataTable

        ' Five SQL statements run in order: s creates #T1 from the sales rows, s_compras,
        ' s_credito_ventas and s_credito_compras insert into it, and s_resumen reads #T1 back as
        ' one row per RUT.
        Dim s, s_compras, s_credito_ventas, s_credito_compras, s_resumen As String 'Sentencias SQL a ejecutar
        ' Each ends up holding the column name of the last tax row read for its group.
        Dim str_tax_i_modif, str_tax_c_modif, str_tax_i_ret_modif, str_tax_c_ret_modif As String 'Valor o vacío según corresponda

        ' Four groups of six slots: sales tax, purchase tax, sales retention and purchase
        ' retention. Slot n receives the column of the nth row returned for the group's F3323
        ' code, so slots fill in order from 1 and a group uses at most six columns.
        Dim str_tax_i1, str_tax_i2, str_tax_i3, str_tax_i4, str_tax_i5, str_tax_i6 As String
        Dim str_tax_c1, str_tax_c2, str_tax_c3, str_tax_c4, str_tax_c5, str_tax_c6 As String
        Dim str_tax_i1_ret, str_tax_i2_ret, str_tax_i3_ret, str_tax_i4_ret, str_tax_i5_ret, str_tax_i6_ret As String
        Dim str_tax_c1_ret, str_tax_c2_ret, str_tax_c3_ret, str_tax_c4_ret, str_tax_c5_ret, str_tax_c6_ret As String
        Dim rs As New DataTable 'Recordset que almacenará los diferentes recordset que irán llegando
        ' Rebuilt for each statement as "( A <> 0  OR B <> 0 ) AND ", so only rows with a nonzero
        ' amount in some column of the group are read. It stays empty when the group has no
        ' columns, and the WHERE clause then starts with the date test.
        Dim str_tax_vacio As String 'variable que busca si todos los tax vienen vacios
        Dim cmd As New OdbcCommand 'Conector con ODBC
        ' When Imprime_decimales returns False, IVA_Ventas is cast with scale 0. When it returns
        ' True, the scale is 2.
        Dim indicador_bool As Boolean = Imprime_Indicador()
        Dim decimales_bool As Boolean = Imprime_decimales()
        ' Rows whose CLASIF equals this value are left out of every statement. Rows with a null
        ' CLASIF are kept.
        Dim strIndicadorNulo = GetINdicadorNulo()
        Dim X As Integer
        Dim Indicador3 As String
        ' Sales tax codes must carry the U_Lv_fg flag. The purchase groups switch to U_Lc_fg
        ' further down.
        Dim str_condicion As String = " AND a.""U_Lv_fg"" = 'Y' "
        Dim str_tax_i1_ret_o As String

        ' An empty IDF skips the lookup and leaves every sales slot unset, so the sales IVA falls
        ' back to a zero constant.
        If Not IDF = "" Then
            rs = GetTaxCode_nuevo(IDF, str_condicion)

            If Not rs.Rows.Count = 0 Then
                For X = 0 To rs.Rows.Count - 1 Step 1


                    ' A blank U_Lname falls back to the row's Code, the same value
                    ' GetTaxCodes_update_F3323 copies into blank U_Lname fields. The name is
                    ' pasted into the SQL unchanged as a column of the ledger views.
                    If Not Trim(rs.Rows(X)("U_Lname").ToString) = "" Then
                        str_tax_i_modif = Trim(rs.Rows(X)("U_Lname").ToString)
                    Else
                        str_tax_i_modif = Trim(rs.Rows(X)("Code").ToString)
                    End If


                    ' Rows past the sixth match no case and are left out of every total.
                    Select Case X
                        Case 0
                            str_tax_i1 = str_tax_i_modif

                        Case 1
                            str_tax_i2 = str_tax_i_modif

                        Case 2
                            str_tax_i3 = str_tax_i_modif

                        Case 3
                            str_tax_i4 = str_tax_i_modif

                        Case 4
                            str_tax_i5 = str_tax_i_modif

                        Case 5
                            str_tax_i6 = str_tax_i_modif

                    End Select

                Next

                ' rs is reused by the next group, so its rows are cleared once the slots are
                ' filled.
                rs.Clear()
            Else
                str_tax_i_modif = ""


            End If

        End If

        ' Purchase tax codes must carry U_Lc_fg.
        str_condicion = " AND a.""U_Lc_fg"" = 'Y' "
        If Not ICF = "" Then

            rs = GetTaxCode_nuevo(ICF, str_condicion)


            If Not rs.Rows.Count = 0 Then
                For X = 0 To rs.Rows.Count - 1 Step 1


                    If Not Trim(rs.Rows(X)("U_Lname").ToString) = "" Then
                        str_tax_c_modif = Trim(rs.Rows(X)("U_Lname").ToString)
                    Else
                        str_tax_c_modif = Trim(rs.Rows(X)("Code").ToString)

                    End If

                    Select Case X
                        Case 0
                            str_tax_c1 = str_tax_c_modif

                        Case 1
                            str_tax_c2 = str_tax_c_modif

                        Case 2
                            str_tax_c3 = str_tax_c_modif

                        Case 3
                            str_tax_c4 = str_tax_c_modif

                        Case 4
                            str_tax_c5 = str_tax_c_modif

                        Case 5
                            str_tax_c6 = str_tax_c_modif


                    End Select
                Next

                rs.Clear()

            Else
                str_tax_c_modif = ""

            End If


        End If

        ' Sales retention codes use the sales flag again.
        str_condicion = " AND a.""U_Lv_fg"" = 'Y' "
        If Not IDFret = "" Then

            rs = GetTaxCode_nuevo(IDFret, str_condicion)

            If Not rs.Rows.Count = 0 Then
                For X = 0 To rs.Rows.Count - 1 Step 1


                    If Not Trim(rs.Rows(X)("U_Lname").ToString) = "" Then
                        str_tax_i_ret_modif = Trim(rs.Rows(X)("U_Lname").ToString)
                    Else
                        str_tax_i_ret_modif = Trim(rs.Rows(X)("Code").ToString)
                    End If

                    Select Case X
                        Case 0
                            str_tax_i1_ret = str_tax_i_ret_modif

                        Case 1
                            str_tax_i2_ret = str_tax_i_ret_modif

                        Case 2
                            str_tax_i3_ret = str_tax_i_ret_modif

                        Case 3
                            str_tax_i4_ret = str_tax_i_ret_modif

                        Case 4
                            str_tax_i5_ret = str_tax_i_ret_modif

                        Case 5
                            str_tax_i6_ret = str_tax_i_ret_modif
                    End Select
                Next

                rs.Clear()
            Else
                str_tax_i_ret_modif = ""

            End If


        End If


        ' Purchase retention follows the same steps. Here rs.Clear also runs when the lookup
        ' returns no rows, and the Else applies when ICFret itself is empty.
        str_condicion = " AND a.""U_Lc_fg"" = 'Y'  "
        If Not ICFret = "" Then


            rs = GetTaxCode_nuevo(ICFret, str_condicion)

            If Not rs.Rows.Count = 0 Then
                For X = 0 To rs.Rows.Count - 1 Step 1


                    If Not Trim(rs.Rows(X)("U_Lname").ToString) = "" Then
                        str_tax_c_ret_modif = Trim(rs.Rows(X)("U_Lname").ToString)
                    Else
                        str_tax_c_ret_modif = Trim(rs.Rows(X)("Code").ToString)

                    End If


                    Select Case X
                        Case 0
                            str_tax_c1_ret = str_tax_c_ret_modif

                        Case 1
                            str_tax_c2_ret = str_tax_c_ret_modif

                        Case 2
                            str_tax_c3_ret = str_tax_c_ret_modif

                        Case 3
                            str_tax_c4_ret = str_tax_c_ret_modif

                        Case 4
                            str_tax_c5_ret = str_tax_c_ret_modif

                        Case 5
                            str_tax_c6_ret = str_tax_c_ret_modif

                    End Select
                Next
            End If
            rs.Clear()

        Else
            str_tax_c_ret_modif = ""

        End If
        Indicador3 = ""

        ' The RUT is normalized by removing dots, prefixing nine zeros and keeping the rightmost
        ' 12 characters. For example, "12.345.678-9" becomes "0012345678-9", so rows for one
        ' taxpayer written with or without dots merge when s_resumen groups #T1.
        s = "SELECT RIGHT('000000000' || REPLACE(""RUT"",'.',''),12) AS ""RUT"", COUNT(*) AS DocVentas,0 AS DocCompras, TO_DECIMAL("
        str_tax_vacio = ""
        ' Slot 1 opens "(SUM(A" and each later slot appends ") + SUM(X". The ") " below closes the
        ' chain, so columns A and B give TO_DECIMAL(  (SUM(A) + SUM(B) ),18,0). This only works
        ' because slots fill from 1 upward.
        If Not str_tax_i1 = "" Then
            s = s & "  (SUM(" & str_tax_i1
            str_tax_vacio = "( " & str_tax_i1 & " <> 0 "
        End If

        If Not str_tax_i2 = "" Then
            s = s & ") + SUM(" & str_tax_i2
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_i2 & " <> 0 "
        End If

        If Not str_tax_i3 = "" Then
            s = s & ") + SUM(" & str_tax_i3
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_i3 & " <> 0 "
        End If

        If Not str_tax_i4 = "" Then
            s = s & ") + SUM(" & str_tax_i4
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_i4 & " <> 0 "
        End If

        If Not str_tax_i5 = "" Then
            s = s & ") + SUM(" & str_tax_i5
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_i5 & " <> 0 "
        End If

        If Not str_tax_i6 = "" Then
            s = s & ") + SUM(" & str_tax_i6
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_i6 & " <> 0 "
        End If

        ' Closes the OR list and joins it to the date test with AND.
        If Not str_tax_vacio = "" Then
            str_tax_vacio = str_tax_vacio & ") AND "
        End If

        ' With no sales tax column the expression becomes ((0) ), which gives a zero IVA_Ventas.
        ' No tax filter is applied in that case.
        If str_tax_i1 = "" Then
            s = s & "  ((0"
        End If
        s = s & ") "
        ' Only IVA_Ventas gets the configurable scale. IVA_Compras and the other constant columns
        ' are fixed at scale 0.
        If decimales_bool = False Then
            s = s & "),18,0) AS IVA_Ventas, TO_DECIMAL(0,18,0) as IVA_Compras"
        Else
            s = s & "),18,2) AS IVA_Ventas, TO_DECIMAL(0,18,0) as IVA_Compras"
        End If

        ' Sales retention columns are added as a plain SUM chain without TO_DECIMAL. Slots 2 to 6
        ' assume slot 1 has already opened the chain with its leading comma.
        If Not str_tax_i1_ret = "" Then
            s = s & ",SUM(" & str_tax_i1_ret & ")"
        End If

        If Not str_tax_i2_ret = "" Then
            s = s & " + SUM(" & str_tax_i2_ret & ")"
        End If

        If Not str_tax_i3_ret = "" Then
            s = s & "+ SUM(" & str_tax_i3_ret & ")"
        End If
        If Not str_tax_i4_ret = "" Then
            s = s & "+ SUM(" & str_tax_i4_ret & ")"
        End If

        If Not str_tax_i5_ret = "" Then
            s = s & "+ SUM(" & str_tax_i5_ret & ") "
        End If

        If Not str_tax_i6_ret = "" Then
            s = s & " + SUM(" & str_tax_i6_ret & ")"
        End If
        ' Without sales retention columns a zero constant takes its place, so the column count
        ' still matches the later INSERTs.
        If Not str_tax_i1_ret = "" Then
            s = s & " AS Retencion_Ventas"
        Else
            s = s & ", TO_DECIMAL(0,18,0) AS Retencion_Ventas"

        End If
        ' Sales rows carry no purchase retention or credit amounts. These zero columns give #T1
        ' all eleven columns that the INSERTs fill by position.
        s = s & ", TO_DECIMAL(0,18,0) AS Retencion_Compras"

        ' SELECT ... INTO creates #T1, so this statement must run before the three INSERTs.
        s = s & ",TO_DECIMAL(0,18,0) AS CreditoVentas,TO_DECIMAL(0,18,0) AS DocCreditoVtas,TO_DECIMAL(0,18,0) AS CreditoCompras,TO_DECIMAL(0,18,0) AS DocCreditoCompras  INTO """ & BaseHANA & """.""#T1"" FROM """ & BaseHANA & """.""LIBRO_VENTAS"" WHERE "
        ' When tipofecha is "E" the filter is on FECHA; any other value filters on FECHACON. desde
        ' and hasta are inserted as written, so the caller must pass them as ready SQL literals.
        If tipofecha = "E" Then
            ' Sales rows need a FOLIO and a TIPO other than 2, 6 and 7. TIPO 2 rows are counted
            ' separately by s_credito_ventas.
            s = s & str_tax_vacio & "  ""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND ""FOLIO"" IS NOT NULL AND (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & strIndicadorNulo & "' ) AND (""TIPO"" <> '2' AND ""TIPO"" <> '6' AND ""TIPO"" <> '7') "
        Else
            s = s & str_tax_vacio & "  ""FECHACON"" BETWEEN " & desde & " AND " & hasta & " AND ""FOLIO"" IS NOT NULL AND (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & strIndicadorNulo & "' ) AND (""TIPO"" <> '2' AND ""TIPO"" <> '6' AND ""TIPO"" <> '7')   "
        End If
        s = s & " GROUP BY ""RUT"""

        ' Columns must follow the #T1 order set by the sales SELECT: RUT, DocVentas, DocCompras,
        ' IVA_Ventas, IVA_Compras, Retencion_Ventas, Retencion_Compras, CreditoVentas,
        ' DocCreditoVtas, CreditoCompras, DocCreditoCompras.
        s_compras = " INSERT #T1 SELECT RIGHT('000000000' || REPLACE(""RUT"",'.',''),12),0 AS DocVentas,COUNT(*) AS DocCompras, 0 AS IVA_Ventas,"
        str_tax_vacio = ""
        If Not str_tax_c1 = "" Then
            ' Each purchase tax sum is rounded to whole units on its own, whatever
            ' Imprime_decimales returns. For example, sums of 10.4 and 20.4 give 10 + 20 = 30
            ' rather than 31.
            s_compras = s_compras & "  (ROUND(SUM(" & str_tax_c1 & "),0"
            str_tax_vacio = "( " & str_tax_c1 & " <> 0 "
        End If

        If Not str_tax_c2 = "" Then
            s_compras = s_compras & ") + ROUND(SUM(" & str_tax_c2 & "),0"
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_c2 & " <> 0 "
        End If

        If Not str_tax_c3 = "" Then
            s_compras = s_compras & ") + ROUND(SUM(" & str_tax_c3 & "),0"
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_c3 & " <> 0 "
        End If

        If Not str_tax_c4 = "" Then
            s_compras = s_compras & ") + ROUND(SUM(" & str_tax_c4 & "),0"
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_c4 & " <> 0 "
        End If

        If Not str_tax_c5 = "" Then
            s_compras = s_compras & ") + ROUND(SUM(" & str_tax_c5 & "),0"
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_c5 & " <> 0 "
        End If


        If Not str_tax_c6 = "" Then
            s_compras = s_compras & ") + ROUND(SUM(" & str_tax_c6 & "),0"
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_c6 & " <> 0 "
        End If

        ' As with sales, no purchase tax column yields ((0)), which gives a zero IVA_Compras.
        If str_tax_c1 = "" Then
            s_compras = s_compras & "  ((0"
        End If
        s_compras = s_compras & "))AS IVA_Compras"


        ' The filter is closed only after IVA_Compras is written, but before it is placed in the
        ' WHERE clause below.
        If Not str_tax_vacio = "" Then
            str_tax_vacio = str_tax_vacio & ") AND "
        End If

        If Not str_tax_i_ret_modif = "" Then
            s_compras = s_compras & ", 0 as Retencion_Ventas"
        Else
            s_compras = s_compras & ", 0 as Retencion_Ventas"

        End If
        ' The purchase retention chain is built twice: once into s_compras and once into
        ' str_tax_i1_ret_o. s_credito_compras splices in the second copy, so TIPO 2 purchase rows
        ' report their retention in the same column.
        If Not str_tax_c1_ret = "" Then
            s_compras = s_compras & ",  (SUM(" & str_tax_c1_ret
            str_tax_i1_ret_o = ", (SUM(" & str_tax_c1_ret

        End If

        If Not str_tax_c2_ret = "" Then
            s_compras = s_compras & ") + SUM(" & str_tax_c2_ret
            str_tax_i1_ret_o = str_tax_i1_ret_o & ") + SUM(" & str_tax_c2_ret

        End If

        If Not str_tax_c3_ret = "" Then
            s_compras = s_compras & ") + SUM(" & str_tax_c3_ret
            str_tax_i1_ret_o = str_tax_i1_ret_o & ") + SUM(" & str_tax_c3_ret

        End If

        If Not str_tax_c4_ret = "" Then
            s_compras = s_compras & ") + SUM(" & str_tax_c4_ret
            str_tax_i1_ret_o = str_tax_i1_ret_o & ") + SUM(" & str_tax_c4_ret

        End If

        If Not str_tax_c5_ret = "" Then
            s_compras = s_compras & ") + SUM(" & str_tax_c5_ret
            str_tax_i1_ret_o = str_tax_i1_ret_o & ") + SUM(" & str_tax_c5_ret

        End If

        If Not str_tax_c6_ret = "" Then
            s_compras = s_compras & ") + SUM(" & str_tax_c6_ret
            str_tax_i1_ret_o = str_tax_i1_ret_o & ") + SUM(" & str_tax_c6_ret

        End If

        ' The chain closes with two parentheses, so R1 and R2 give ,  (SUM(R1) + SUM(R2)) as
        ' Retencion_Compras. With no column, a zero literal takes its place.
        If Not str_tax_c1_ret = "" Then
            s_compras = s_compras & ")) as Retencion_Compras"
            str_tax_i1_ret_o = str_tax_i1_ret_o & ")) as Retencion_Compras"
        Else
            s_compras = s_compras & ", 0  as Retencion_Compras "
            str_tax_i1_ret_o = str_tax_i1_ret_o & ", 0  as Retencion_Compras "

        End If

        ' Purchases exclude only TIPO 2 and have no FOLIO test.
        s_compras = s_compras & ", 0 AS CreditoVentas,0 AS DocCreditoVtas,0 AS CreditoCompras,0 AS DocCreditoCompras FROM """ & BaseHANA & """.""LIBRO_COMPRAS"" WHERE "
        If tipofecha = "E" Then
            s_compras = s_compras & str_tax_vacio & "  (""FECHA"" BETWEEN " & desde & " AND " & hasta & " ) AND ( ""CLASIF"" <> '" & strIndicadorNulo & "' OR ""CLASIF"" IS NULL) AND (""TIPO"" <> '2') "
        Else
            s_compras = s_compras & str_tax_vacio & "  (""FECHACON"" BETWEEN " & desde & " AND " & hasta & " ) AND (""CLASIF"" <> '" & strIndicadorNulo & "' OR ""CLASIF"" IS NULL) AND (""TIPO"" <> '2' ) "
        End If
        s_compras = s_compras & " GROUP BY ""RUT"" "
        ' ventas provisionales,  CreditoVentas, DocCreditoVtas, CreditoCompras, DocCreditoCompras

        s_credito_ventas = " INSERT #T1 SELECT RIGHT('000000000' || replace(""RUT"",'.',''),12), 0 AS DocVentas, 0 AS DocCompras, 0 AS IVA_Ventas, 0 AS IVA_Compras, 0 AS Retencion_Ventas, 0 AS Retencion_Compras ,"

        ' TIPO 2 sales rows use the same sales tax columns, but their total lands negated in
        ' CreditoVentas and their row count in DocCreditoVtas.
        str_tax_vacio = ""
        If Not str_tax_i1 = "" Then
            s_credito_ventas = s_credito_ventas & "  ((SUM(" & str_tax_i1
            str_tax_vacio = "( " & str_tax_i1 & " <> 0 "
        End If

        If Not str_tax_i2 = "" Then
            s_credito_ventas = s_credito_ventas & ") + SUM(" & str_tax_i2
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_i2 & " <> 0 "
        End If

        If Not str_tax_i3 = "" Then
            s_credito_ventas = s_credito_ventas & ") + SUM(" & str_tax_i3
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_i3 & " <> 0 "
        End If

        If Not str_tax_i4 = "" Then
            s_credito_ventas = s_credito_ventas & ") + SUM(" & str_tax_i4
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_i4 & " <> 0 "
        End If

        If Not str_tax_i5 = "" Then
            s_credito_ventas = s_credito_ventas & ") + SUM(" & str_tax_i5
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_i5 & " <> 0 "
        End If

        If Not str_tax_i6 = "" Then
            s_credito_ventas = s_credito_ventas & ") + SUM(" & str_tax_i6
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_i6 & " <> 0 "
        End If

        ' With columns A and B the expression is ((SUM(A) + SUM(B))  * -1), so sums of 1000 and
        ' 190 give -1190. With no columns it is (((0))  * -1), which is zero.
        If str_tax_i1 = "" Then
            s_credito_ventas = s_credito_ventas & "  (((0"
        End If
        s_credito_ventas = s_credito_ventas & ")) "
        If Not str_tax_vacio = "" Then
            str_tax_vacio = str_tax_vacio & ") AND "
        End If

        If decimales_bool = False Then
            s_credito_ventas = s_credito_ventas & " * -1) AS CreditoVentas"
        Else
            s_credito_ventas = s_credito_ventas & " * -1 ) AS CreditoVentas"
        End If

        ' The TIPO test comes before the tax and date tests here, so str_tax_vacio follows an AND.
        s_credito_ventas = s_credito_ventas & ", COUNT(*) AS DocCreditoVtas,0 AS CreditoCompras,0 AS DocCreditoCompras FROM """ & BaseHANA & """.""LIBRO_VENTAS"" WHERE ""TIPO"" = '2' AND "
        If tipofecha = "E" Then
            s_credito_ventas = s_credito_ventas & str_tax_vacio & " ( ""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND ""FOLIO"" IS NOT NULL AND (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & strIndicadorNulo & "'))  "
        Else
            s_credito_ventas = s_credito_ventas & str_tax_vacio & " ( ""FECHACON"" BETWEEN " & desde & " AND " & hasta & " AND ""FOLIO"" IS NOT NULL AND (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & strIndicadorNulo & "')) "
        End If

        s_credito_ventas = s_credito_ventas & " GROUP BY ""RUT"" "

        'compras provisionales,  CreditoVentas, DocCreditoVtas, CreditoCompras, DocCreditoCompras
        s_credito_compras = " INSERT #T1 SELECT RIGHT('000000000' || replace(""RUT"",'.',''),12), 0 AS DocVentas, 0 AS DocCompras, 0 AS IVA_Ventas, 0 AS IVA_Compras, 0 AS Retencion_Ventas " & str_tax_i1_ret_o & " , 0 AS CreditoVentas, 0 AS DocCreditoVtas,"
        ' TIPO 2 purchase rows put their purchase tax total, negated and not rounded, into
        ' CreditoCompras and their count into DocCreditoCompras. Their retention enters through
        ' str_tax_i1_ret_o.
        str_tax_vacio = ""
        If Not str_tax_c1 = "" Then
            s_credito_compras = s_credito_compras & "  ((SUM(" & str_tax_c1
            str_tax_vacio = "( " & str_tax_c1 & " <> 0 "
        End If

        If Not str_tax_c2 = "" Then
            s_credito_compras = s_credito_compras & ") + SUM(" & str_tax_c2
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_c2 & " <> 0 "
        End If

        If Not str_tax_c3 = "" Then
            s_credito_compras = s_credito_compras & ") + SUM(" & str_tax_c3
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_c3 & " <> 0 "
        End If

        If Not str_tax_c4 = "" Then
            s_credito_compras = s_credito_compras & ") + SUM(" & str_tax_c4
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_c4 & " <> 0 "
        End If

        If Not str_tax_c5 = "" Then
            s_credito_compras = s_credito_compras & ") + SUM(" & str_tax_c5
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_c5 & " <> 0 "
        End If


        If Not str_tax_c6 = "" Then
            s_credito_compras = s_credito_compras & ") + SUM(" & str_tax_c6
            str_tax_vacio = str_tax_vacio & " OR " & str_tax_c6 & " <> 0 "
        End If

        If str_tax_c1 = "" Then
            s_credito_compras = s_credito_compras & "  (((0"
        End If
        ' A single column C1 gives ((SUM(C1)) * -1), and no column gives (((0)) * -1).
        If decimales_bool = False Then
            s_credito_compras = s_credito_compras & ")) * -1) AS CreditoCompras"
        Else
            s_credito_compras = s_credito_compras & ")) * -1) AS CreditoCompras"
        End If

        If Not str_tax_vacio = "" Then
            str_tax_vacio = str_tax_vacio & ") AND"
        End If

        s_credito_compras = s_credito_compras & ", COUNT(*) AS DocCreditoCompras FROM """ & BaseHANA & """.""LIBRO_COMPRAS"" WHERE ( ""TIPO"" = '2') AND "

        If tipofecha = "E" Then
            s_credito_compras = s_credito_compras & str_tax_vacio & " ( ""FECHA"" BETWEEN " & desde & " AND " & hasta & " ) AND (""CLASIF"" <> '" & strIndicadorNulo & "' OR ""CLASIF"" IS NULL) "
        Else

            s_credito_compras = s_credito_compras & str_tax_vacio & " ( ""FECHACON"" BETWEEN " & desde & " AND " & hasta & " ) AND (""CLASIF"" <> '" & strIndicadorNulo & "' OR ""CLASIF"" IS NULL)"
        End If
        s_credito_compras = s_credito_compras & " GROUP BY ""RUT""  "

        ' Adds up the four partial rows for each normalized RUT, so a taxpayer with both sales and
        ' purchases ends up in one row.
        s_resumen = "SELECT  ""RUT"", SUM(DocVentas) AS Docventas, SUM(DocCompras) AS Doccompras, SUM(IVA_Ventas) AS Iva_Ventas, SUM(IVA_Compras) AS Iva_Compras, SUM(Retencion_Ventas)as Retencion_Ventas, SUM(retencion_Compras) AS Retencion_Compras, SUM(CreditoVentas)as CreditoVentas, SUM(DocCreditoVtas)as DocCreditoVtas, SUM(CreditoCompras) AS CreditoCompras, SUM(DocCreditoCompras) AS DocCreditoCompras FROM #T1 "

        ' Only RUTs with a nonzero IVA or credit total remain. A RUT with only retention amounts
        ' or document counts is dropped.
        s_resumen = s_resumen & " GROUP BY ""RUT"" HAVING SUM(IVA_Ventas) <> 0 OR SUM(IVA_Compras) <> 0 OR SUM(CreditoVentas) <> 0 OR SUM(CreditoCompras) <> 0"
        s_resumen = s_resumen & " ORDER BY ""RUT"""
        ' #T1 is dropped after the result is read, so the next call can create it again with
        ' SELECT INTO.
        Dim str_drop As String = " DROP TABLE #T1 "
        Try

            ' oRss is the class-level recordset. It is taken fresh for each statement and passed
            ' to LiberarObjetos right after, since these statements return no rows that are read.
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(s)
            LiberarObjetos(oRss)


            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(s_compras)
            LiberarObjetos(oRss)

            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(s_credito_ventas)
            LiberarObjetos(oRss)

            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(s_credito_compras)
            LiberarObjetos(oRss)

            Dim ds As DataTable = New DataTable
            ' The summary is copied into a DataTable through DoQueryResultDT before #T1 is
            ' dropped.
            ds = DoQueryResultDT(s_resumen)
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The DROP is passed as a quoted argument to SP_PROCEDIMIENTO_HANA rather than run
            ' directly.
            str_drop = "CALL SP_PROCEDIMIENTO_HANA ('" & str_drop & "')"
            oRss.DoQuery(str_drop)
            LiberarObjetos(oRss)
            Return ds

        Catch ex As Exception
            ' Any failing statement lands here. The drop is retried inside its own Try, so a #T1
            ' that was never created raises no second error.
            LiberarObjetos(oRss)
            MessageBox.Show(ex.Message & " GetResumenVentasCompras2006_agrupado")
            Try
                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery("CALL SP_PROCEDIMIENTO_HANA (' DROP TABLE #T1 ')")
                LiberarObjetos(oRss)
            Catch
                LiberarObjetos(oRss)
            End Try
        End Try
        ' Reached only after a failure, so callers get an empty table rather than Nothing.
        Return New DataTable
    End Function
    ''' <summary>
    ''' Returns one row per distinct U_F3323, with the greatest U_Name among its rows. condicion is
    ''' pasted after WHERE unchanged, so it must be a complete SQL condition.
    ''' </summary>
    Public Function GetTaxCodes_F3323(ByVal condicion As String) As DataTable
        Dim s As String 'String con la sentencia SQL a ejecutar
        s = "SELECT ""U_F3323"", MAX(""U_Name"") AS ""U_Name"" FROM """ & BaseHANA & """.""@ZTAX1"" WHERE " & _
            condicion & " GROUP BY ""U_F3323"""
        Dim rs As New DataTable
        Try
            rs = DoQueryResultDT(s)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetTaxCodes_F3323")

        End Try
        ' On failure the message is shown and an empty table is returned.
        Return rs
    End Function

    Public Function GetTaxCodes_update_F3323() As Boolean
        Dim s As String 'String con la sentencia SQL a ejecutar
        Dim hubo_error As String
        ' Blank U_Lname values take the row's Code, the same fallback the summary applies when
        ' reading tax names.
        s = "UPDATE """ & BaseHANA & """.""@ZTAX1"" SET ""U_Lname"" = ""Code"" WHERE ""U_Lname"" = ''"

        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(s)
            LiberarObjetos(oRss)
            hubo_error = "1"
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetTaxCodes_F3323")
            hubo_error = ""

        End Try
        ' hubo_error is "1" only when the update ran without an exception, so True means success.
        Return IIf(hubo_error <> "", True, False)
    End Function
    Public Function GetTaxCode_nuevo(ByVal code As String, ByVal str_condicion As String) As DataTable
        Dim s As String 'String con la sentencia SQL a ejecutar
        ' Only the code value has its quotes doubled. str_condicion is appended raw, must begin
        ' with AND, and may refer to the alias a.
        s = "SELECT a.""U_Lname"", a.""Code"", " & _
            " a.""U_F3323"" FROM """ & BaseHANA & """.""@ZTAX1"" a" & _
            " WHERE ""U_F3323"" = '" & Replace(code, "'", "''") & "'" & str_condicion


        Dim rs As New DataTable
        Try
            rs = DoQueryResultDT(s)

        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetTaxCode_nuevo(")

        End Try
        Return rs
    End Function
    Public Function F3323_Nuevo_proced() As Boolean
        Dim s As String 'String con la sentencia SQL a ejecutar
        s = "SELECT ""U_F3323"" FROM """ & BaseHANA & """.""@ZTAX1"" WHERE ""U_F3323"" <> ''"
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try

            oRss.DoQuery(s)
            ' Only the first row is read.
            If oRss.RecordCount > 0 Then
                s = oRss.Fields.Item("U_F3323").Value
            Else
                s = ""
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  F3323_Nuevo_proced")
            s = ""
        End Try
        LiberarObjetos(oRss)
        Return IIf(s <> "", True, False)
    End Function

    ''' <summary>
    ''' Returns the SQL text only; the caller runs it.
    ''' </summary>
    Function Carga_ZLIB1() As String
        ' The query yields 0 when @ZLIB1 is empty. Otherwise it yields the largest Code as an
        ' integer, with a null Code read as '0'.
        Return "select CASE (select count(*) AS ""Numero"" FROM """ & BaseHANA & """.""@ZLIB1"") WHEN 0 then 0 else max(TO_INTEGER(ifnull(""Code"",'0'))) END as ""numero"" from """ & BaseHANA & """.""@ZLIB1"""
    End Function

    ''' <summary>
    ''' Returns the item's NumInBuy. A zero factor and any exception both yield 1.
    ''' </summary>
    Public Function GetFactorCompra(ByVal Itemcode As String) As Double
        Dim s As String
        Dim Factor_compra As Double
        ' Quotes in the item code are doubled.
        s = "Select ""NumInBuy"" from """ & BaseHANA & """.""OITM"" where ""ItemCode"" = '" & Replace(Itemcode, "'", "''") & "'"
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(s)
            Factor_compra = oRss.Fields.Item("NumInBuy").Value
            LiberarObjetos(oRss)
            If Factor_compra = 0 Then
                Return 1
            Else
                Return Factor_compra
            End If
        Catch ex As Exception
            LiberarObjetos(oRss)
            MessageBox.Show(ex.Message & "  GetFactorCompra")
            Factor_compra = 1
        End Try

        Return Factor_compra
    End Function

    ''' <summary>
    ''' Calls the schema's SBO_SP_DELETE_ZCIN1 procedure, passing the year as quoted text.
    ''' </summary>
    Public Function SBO_SP_DELETE_ZCIN1(ByVal ano As Integer) As Boolean
        Dim s As String
        s = "call """ & BaseHANA & """.SBO_SP_DELETE_ZCIN1('" & ano & "')"

        ' ACTUALIZAR_TABLA_BRANCH runs first and outside the Try, so an exception from it reaches
        ' the caller.
        ACTUALIZAR_TABLA_BRANCH()
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(s)
            LiberarObjetos(oRss)
            ' True is returned by assigning to the function name. A failed call returns False
            ' after showing the message.
            SBO_SP_DELETE_ZCIN1 = True
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  SBO_SP_DELETE_ZCIN1")
            LiberarObjetos(oRss)
            Return False
        End Try
    End Function
End Class
