Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports SAP_Libros_50.Consultas

Partial Public Class OBJSCORE_SQL

    Public Function GetResumenVentasCompras2006_agrupado(ByVal IDF As String, ByVal IDFret As String, ByVal ICF As String, ByVal ICFret As String, ByVal tipofecha As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String, ByVal FECHA As String) As System.Data.DataTable
        Dim dtGeneric As New System.Data.DataTable
        Dim ret_1, str_valor1, str_valor2, str_valor3, str_valor4, str_valor5, str_valor6, str_valor11, str_valor21, str_valor31, str_valor41, str_valor51, str_valor61, ret1, ret2, ret3, ret4, ret5, ret22, retc1, retc2, retc3, retc4, retc5, ret32 As String
        Dim str_valor_user, str_valor_user1, retc_user As String
        Dim condicion1, str_concat, str_drop As String
        Dim oRss1 As New SqlCommand
        Dim Imprimir_Indicador As Boolean = Imprime_Indicador()
        ' DosDecimales picks the DECIMAL scale of IVA_Ventas in the first statement: 2 when True,
        ' 0 otherwise.
        Dim DosDecimales As Boolean = Imprime_decimales()
        ' Rows whose CLASIF equals ind_nulo are excluded by every statement below. Rows with a
        ' NULL CLASIF are always kept.
        Dim ind_nulo As String = GetINdicadorNulo()
        Dim i As Integer
        ' This filter is appended to the tax-code lookup, so only codes flagged U_Lv_fg = 'Y' are
        ' used for sales columns. It is switched to U_Lc_fg for the purchase lookups.
        Dim strExcepcion As String = " AND a.U_Lv_fg = 'Y' "
        'Impuestos debito fiscal
        If IDF <> "" Then
            ' Returns the [@ZTAX1] rows whose U_F3323 equals IDF. Each row supplies one column
            ' name used later in the sales IVA sums.
            dtGeneric = GetTaxCode_nuevo(IDF, strExcepcion)
            If dtGeneric.Rows.Count <> 0 Then
                For i = 0 To dtGeneric.Rows.Count - 1
                    ' U_lname is preferred and a blank one falls back to Code. Either way the text
                    ' is inserted into the SQL as a column name, not as a value.
                    If Trim(dtGeneric.Rows(i)("U_lname").ToString) <> "" Then str_valor_user = Trim(dtGeneric.Rows(i)("U_lname").ToString) Else str_valor_user = Trim(dtGeneric.Rows(i)("Code").ToString)
                    ' Rows fill the slots strictly in order, and only the first six rows are kept.
                    ' Because of this, a non-empty later slot implies str_valor1 is non-empty,
                    ' which the parenthesis building below relies on.
                    Select Case i
                        Case 0
                            str_valor1 = str_valor_user
                        Case 1
                            str_valor2 = str_valor_user
                        Case 2
                            str_valor3 = str_valor_user
                        Case 3
                            str_valor4 = str_valor_user
                        Case 4
                            str_valor5 = str_valor_user
                        Case 5
                            str_valor6 = str_valor_user
                    End Select
                Next
                ' Clearing lets the next lookup reuse dtGeneric; the slot variables already hold
                ' the names.
                dtGeneric.Clear()
            Else
                str_valor_user = ""
            End If
        End If
        'Impuestos credito fiscal
        strExcepcion = " AND a.U_Lc_fg = 'Y' "
        ' Same slot filling for purchase IVA columns (str_valor11 to str_valor61), limited to
        ' codes flagged U_Lc_fg.
        If ICF <> "" Then
            dtGeneric = GetTaxCode_nuevo(ICF, strExcepcion)
            If dtGeneric.Rows.Count <> 0 Then
                For i = 0 To dtGeneric.Rows.Count - 1
                    If Trim(dtGeneric.Rows(i)("U_lname").ToString) <> "" Then str_valor_user1 = Trim(dtGeneric.Rows(i)("U_lname").ToString) Else str_valor_user1 = Trim(dtGeneric.Rows(i)("Code").ToString)
                    Select Case i
                        Case 0
                            str_valor11 = str_valor_user1
                        Case 1
                            str_valor21 = str_valor_user1
                        Case 2
                            str_valor31 = str_valor_user1
                        Case 3
                            str_valor41 = str_valor_user1
                        Case 4
                            str_valor51 = str_valor_user1
                        Case 5
                            str_valor61 = str_valor_user1
                    End Select
                Next
                dtGeneric.Clear()
            Else
                str_valor_user1 = ""
            End If
        End If
        ' Sales withholding columns go into ret1 to ret5 and ret22, again limited to sales-flagged
        ' codes.
        strExcepcion = " AND a.U_Lv_fg = 'Y' "
        If IDFret <> "" Then
            dtGeneric = GetTaxCode_nuevo(IDFret, strExcepcion)
            If dtGeneric.Rows.Count <> 0 Then
                For i = 0 To dtGeneric.Rows.Count - 1
                    If Trim(dtGeneric.Rows(i)("U_lname").ToString) <> "" Then ret_1 = Trim(dtGeneric.Rows(i)("U_lname").ToString) Else ret_1 = Trim(dtGeneric.Rows(i)("Code").ToString)
                    Select Case i
                        Case 0
                            ret1 = ret_1
                        Case 1
                            ret2 = ret_1
                        Case 2
                            ret3 = ret_1
                        Case 3
                            ret4 = ret_1
                        Case 4
                            ret5 = ret_1
                        Case 5
                            ret22 = ret_1
                    End Select
                Next
                dtGeneric.Clear()
            Else
                ret_1 = ""
            End If
        End If
        'Debe ser leido desde el UDF, GetTaxCode
        strExcepcion = " AND a.U_Lc_fg = 'Y'  "
        ' Purchase withholding columns go into retc1 to retc5 and ret32. They feed both the second
        ' and the fourth statement through str_concat5.
        If ICFret <> "" Then
            dtGeneric = GetTaxCode_nuevo(ICFret, strExcepcion)
            If dtGeneric.Rows.Count <> 0 Then
                For i = 0 To dtGeneric.Rows.Count - 1
                    If Trim(dtGeneric.Rows(i)("U_lname").ToString) <> "" Then retc_user = Trim(dtGeneric.Rows(i)("U_lname").ToString) Else retc_user = Trim(dtGeneric.Rows(i)("Code").ToString)
                    Select Case i
                        Case 0
                            retc1 = retc_user
                        Case 1
                            retc2 = retc_user
                        Case 2
                            retc3 = retc_user
                        Case 3
                            retc4 = retc_user
                        Case 4
                            retc5 = retc_user
                        Case 5
                            ret32 = retc_user
                    End Select
                Next
            End If
            dtGeneric.Clear()
        Else
            retc_user = ""
        End If

        ' The first statement uses SELECT ... INTO, so it creates #T1 and fixes the column order
        ' and types that later INSERTs must match positionally. The RUT is normalised by removing
        ' dots, prefixing nine zeros and keeping the last 12 characters. For example,
        ' '12.345.678-9' becomes '12345678-9', and then '0012345678-9'.
        str_concat = "Select  RIGHT('000000000' + replace(rut,'.',space(0)),12) as rut, COUNT(*) as DocVentas,0 as DocCompras, CONVERT(DECIMAL(18," & IIf(DosDecimales, "2", "0") & "),"
        condicion1 = "" 'condicion1 y condicion 2 son para los campos null reemplazados por 0. Esto porque la linea con rut 00000000 muestra valores con null.
        'Iva ventas
        If str_valor1 <> "" Then
            str_concat = str_concat & "  (sum(" & str_valor1
            ' condicion1 keeps only rows where at least one tax column is non-zero. With A and B
            ' it becomes "( A <> 0  OR B <> 0 ) AND ", ready to precede the date filter.
            condicion1 = "( " & str_valor1 & " <> 0 "
        End If
        If str_valor2 <> "" Then
            str_concat = str_concat & ") + sum(" & str_valor2
            condicion1 = condicion1 & " OR " & str_valor2 & " <> 0 "
        End If
        If str_valor3 <> "" Then
            str_concat = str_concat & ") + sum(" & str_valor3
            condicion1 = condicion1 & " OR " & str_valor3 & " <> 0 "
        End If
        If str_valor4 <> "" Then
            str_concat = str_concat & ") + sum(" & str_valor4
            condicion1 = condicion1 & " OR " & str_valor4 & " <> 0 "
        End If
        If str_valor5 <> "" Then
            str_concat = str_concat & ") + sum(" & str_valor5
            condicion1 = condicion1 & " OR " & str_valor5 & " <> 0 "
        End If
        If str_valor6 <> "" Then
            str_concat = str_concat & ") + sum(" & str_valor6
            condicion1 = condicion1 & " OR " & str_valor6 & " <> 0 "
        End If

        If condicion1 <> "" Then
            condicion1 = condicion1 & ") AND "
        End If

        ' With no sales IVA columns, "((0" plus ") " and "),0)" still forms a valid expression, so
        ' IVA_Ventas is 0 and no row filter is added.
        If str_valor1 = "" Then
            str_concat = str_concat & "  ((0"
        End If
        str_concat = str_concat & ") "
        If DosDecimales = False Then
            str_concat = str_concat & "),0) AS IVA_Ventas, CONVERT(DECIMAL(18,0),0) as IVA_Compras"
        Else
            str_concat = str_concat & "),2) AS IVA_Ventas, CONVERT(DECIMAL(18,0),0) as IVA_Compras"
        End If

        'Retencion de ventas
        If ret1 <> "" Then str_concat = str_concat & ",SUM(" & ret1 & ")"
        If ret2 <> "" Then str_concat = str_concat & " + SUM(" & ret2 & ")"
        If ret3 <> "" Then str_concat = str_concat & "+ SUM(" & ret3 & ")"
        If ret4 <> "" Then str_concat = str_concat & "+ SUM(" & ret4 & ")"
        If ret5 <> "" Then str_concat = str_concat & "+ SUM(" & ret5 & ") "
        If ret22 <> "" Then str_concat = str_concat & " + SUM(" & ret22 & ")"

        If ret1 <> "" Then
            str_concat = str_concat & " AS Retencion_Ventas"
        Else
            str_concat = str_concat & ", CONVERT(DECIMAL(18,0),0) AS Retencion_Ventas"
        End If

        str_concat = str_concat & ", CONVERT(DECIMAL(18,0),0) AS Retencion_Compras"
        ' The four credit-note columns are zero placeholders of type DECIMAL(18,0). The third and
        ' fourth statements insert their real values.
        str_concat = str_concat & ",CONVERT(DECIMAL(18,0),0) AS CreditoVentas,CONVERT(DECIMAL(18,0),0) As DocCreditoVtas,CONVERT(DECIMAL(18,0),0) as CreditoCompras,CONVERT(DECIMAL(18,0),0) As DocCreditoCompras  INTO #T1 FROM LIBRO_VENTAS  WHERE "
        ' tipofecha "E" filters on FECHA; any other value filters on FECHACON. desde and hasta are
        ' concatenated unquoted, so the caller must pass complete SQL date literals. Sales rows
        ' need a FOLIO, and types 2, 6 and 7 are left out.
        If tipofecha = "E" Then
            str_concat = str_concat & condicion1 & "  FECHA between " & desde & " and " & hasta & " and FOLIO IS NOT NULL   AND (CLASIF IS NULL OR CLASIF <> '" & ind_nulo & "' ) AND (Tipo <> '2' AND TIPO <> '6' AND TIPO <> '7') "
        Else
            str_concat = str_concat & condicion1 & "  FECHACON between " & desde & " and " & hasta & " and FOLIO IS NOT NULL AND (CLASIF IS NULL OR CLASIF <> '" & ind_nulo & "' ) AND (Tipo <> '2' AND TIPO <> '6' AND TIPO <> '7')   "
        End If
        'concatena campos
        str_concat = str_concat & " group by rut"


        'Iva compras
        Dim str_concat2 As String
        ' Purchases are inserted positionally into #T1, so the column order must stay: rut,
        ' DocVentas, DocCompras, IVA_Ventas, IVA_Compras, Retencion_Ventas, Retencion_Compras,
        ' CreditoVentas, DocCreditoVtas, CreditoCompras, DocCreditoCompras.
        str_concat2 = " INSERT #T1 SELECT RIGHT('000000000' + replace(rut,'.',space(0)),12),0 as DocVentas,COUNT(*) as DocCompras, 0 as IVA_Ventas,"

        ' condicion1 is rebuilt for each statement from that statement's own columns.
        condicion1 = ""
        If str_valor11 <> "" Then
            ' Unlike sales, each purchase IVA sum is rounded to 0 decimals before adding. With A
            ' and B the result is "(ROUND(sum(A),0) + ROUND(sum(B),0))AS IVA_Compras".
            str_concat2 = str_concat2 & "  (ROUND(sum(" & str_valor11 & "),0"
            condicion1 = "( " & str_valor11 & " <> 0 "
        End If
        If str_valor21 <> "" Then
            str_concat2 = str_concat2 & ") + ROUND(sum(" & str_valor21 & "),0"
            condicion1 = condicion1 & " OR " & str_valor21 & " <> 0 "
        End If
        If str_valor31 <> "" Then
            str_concat2 = str_concat2 & ") + ROUND(sum(" & str_valor31 & "),0"
            condicion1 = condicion1 & " OR " & str_valor31 & " <> 0 "
        End If
        If str_valor41 <> "" Then
            str_concat2 = str_concat2 & ") + ROUND(sum(" & str_valor41 & "),0"
            condicion1 = condicion1 & " OR " & str_valor41 & " <> 0 "
        End If
        If str_valor51 <> "" Then
            str_concat2 = str_concat2 & ") + ROUND(sum(" & str_valor51 & "),0"
            condicion1 = condicion1 & " OR " & str_valor51 & " <> 0 "
        End If
        If str_valor61 <> "" Then
            str_concat2 = str_concat2 & ") + ROUND(sum(" & str_valor61 & "),0"
            condicion1 = condicion1 & " OR " & str_valor61 & " <> 0 "
        End If
        If str_valor11 = "" Then
            str_concat2 = str_concat2 & "  ((0"
        End If
        str_concat2 = str_concat2 & "))AS IVA_Compras"

        If condicion1 <> "" Then
            condicion1 = condicion1 & ") AND "
        End If


        'Retencion_compras
        'retencion
        If ret_1 <> "" Then
            str_concat2 = str_concat2 & ", 0 as Retencion_Ventas"
        Else
            str_concat2 = str_concat2 & ", 0 as Retencion_Ventas"
        End If
        Dim str_concat5 As String
        ' The same withholding expression is built twice. str_concat2 uses it now, and str_concat5
        ' carries it into the fourth statement, so purchase credit-note rows also contribute to
        ' Retencion_Compras.
        If retc1 <> "" Then
            str_concat2 = str_concat2 & ",  (sum(" & retc1
            str_concat5 = ", (sum(" & retc1 & ""
        End If
        If retc2 <> "" Then
            str_concat2 = str_concat2 & ") + sum(" & retc2
            str_concat5 = str_concat5 & ") + sum(" & retc2
        End If
        If retc3 <> "" Then
            str_concat2 = str_concat2 & ") + sum(" & retc3
            str_concat5 = str_concat5 & ") + sum(" & retc3
        End If
        If retc4 <> "" Then
            str_concat2 = str_concat2 & ") + sum(" & retc4
            str_concat5 = str_concat5 & ") + sum(" & retc4
        End If
        If retc5 <> "" Then
            str_concat2 = str_concat2 & ") + sum(" & retc5
            str_concat5 = str_concat5 & ") + sum(" & retc5
        End If
        If ret32 <> "" Then
            str_concat2 = str_concat2 & ") + sum(" & ret32
            str_concat5 = str_concat5 & ") + sum(" & ret32
        End If
        If retc1 <> "" Then
            str_concat2 = str_concat2 & ")) as Retencion_Compras"
            str_concat5 = str_concat5 & ")) as Retencion_Compras"
        Else
            ' Without purchase withholding columns both strings get a zero column, keeping the
            ' positional column count at eleven.
            str_concat2 = str_concat2 & ", 0  as Retencion_Compras "
            str_concat5 = str_concat5 & ", 0  as Retencion_Compras "
        End If
        str_concat2 = str_concat2 & ", 0 AS CreditoVentas,0 As DocCreditoVtas,0 as CreditoCompras,0 As DocCreditoCompras From libro_compras  where "
        ' Purchases need no FOLIO, and only type 2 is excluded; those rows are handled by the
        ' fourth statement.
        If tipofecha = "E" Then
            str_concat2 = str_concat2 & condicion1 & "  (FECHA   between " & desde & " and " & hasta & " ) and ( CLASIF <> '" & ind_nulo & "' or CLASIF IS NULL) AND (TIPO <> '2') "
        Else
            str_concat2 = str_concat2 & condicion1 & "  (FECHACON between " & desde & " and " & hasta & " ) and (CLASIF <> '" & ind_nulo & "' or CLASIF IS NULL) AND (TIPO <> '2' ) "
        End If
        str_concat2 = str_concat2 & " group by rut "

        'Credito Fiscal
        Dim str_concat3 As String
        ' The third statement adds sales rows of type 2 as negated totals in CreditoVentas and
        ' counts them in DocCreditoVtas. All other columns are zero.
        str_concat3 = " INSERT #T1 SELECT RIGHT('000000000' + replace(rut,'.',space(0)),12), 0 as DocVentas, 0 as DocCompras, 0 as IVA_Ventas, 0 AS IVA_Compras, 0 as Retencion_Ventas, 0 as Retencion_Compras ,"
        condicion1 = ""
        If str_valor1 <> "" Then
            str_concat3 = str_concat3 & "  ((sum(" & str_valor1
            condicion1 = "( " & str_valor1 & " <> 0 "
        End If
        If str_valor2 <> "" Then
            str_concat3 = str_concat3 & ") + sum(" & str_valor2
            condicion1 = condicion1 & " OR " & str_valor2 & " <> 0 "
        End If
        If str_valor3 <> "" Then
            str_concat3 = str_concat3 & ") + sum(" & str_valor3
            condicion1 = condicion1 & " OR " & str_valor3 & " <> 0 "
        End If
        If str_valor4 <> "" Then
            str_concat3 = str_concat3 & ") + sum(" & str_valor4
            condicion1 = condicion1 & " OR " & str_valor4 & " <> 0 "
        End If
        If str_valor5 <> "" Then
            str_concat3 = str_concat3 & ") + sum(" & str_valor5
            condicion1 = condicion1 & " OR " & str_valor5 & " <> 0 "
        End If
        If str_valor6 <> "" Then
            str_concat3 = str_concat3 & ") + sum(" & str_valor6
            condicion1 = condicion1 & " OR " & str_valor6 & " <> 0 "
        End If
        ' With no columns the text becomes "(((0))  * -1)". With A it becomes "((sum(A))  * -1)".
        ' So a sum of 1190 yields -1190.
        If str_valor1 = "" Then
            str_concat3 = str_concat3 & "  (((0"
        End If
        str_concat3 = str_concat3 & ")) "
        If condicion1 <> "" Then
            condicion1 = condicion1 & ") AND "
        End If

        If DosDecimales = False Then
            str_concat3 = str_concat3 & " * -1) AS CreditoVentas"
        Else
            str_concat3 = str_concat3 & " * -1 ) AS CreditoVentas"
        End If

        ' The WHERE clause ends in "AND" so condicion1 and the date filter can follow directly.
        str_concat3 = str_concat3 & ", Count (*) As DocCreditoVtas,0 as CreditoCompras,0 As DocCreditoCompras From Libro_Ventas WHERE tipo = '2' AND "

        If tipofecha = "E" Then
            str_concat3 = str_concat3 & condicion1 & " ( FECHA between " & desde & " and " & hasta & "  and FOLIO IS NOT NULL AND (CLASIF IS NULL OR CLASIF <> '" & ind_nulo & "'))  "
        Else
            str_concat3 = str_concat3 & condicion1 & " ( FECHACON between " & desde & " and " & hasta & "  and FOLIO IS NOT NULL AND (CLASIF IS NULL OR CLASIF <> '" & ind_nulo & "')) "
        End If
        str_concat3 = str_concat3 & " group by rut "

        'Credito Fiscal COMPRAS
        Dim str_concat4 As String
        ' The fourth statement does the same for purchase rows of type 2. str_concat5 fills
        ' Retencion_Compras between Retencion_Ventas and CreditoVentas.
        str_concat4 = " INSERT #T1 SELECT RIGHT('000000000' + replace(rut,'.',space(0)),12), 0 as DocVentas, 0 as DocCompras, 0 as IVA_Ventas, 0 AS IVA_Compras, 0 as Retencion_Ventas " & str_concat5 & " , 0 AS CreditoVentas, 0 As DocCreditoVtas,"
        condicion1 = ""
        If str_valor11 <> "" Then
            str_concat4 = str_concat4 & "  ((sum(" & str_valor11
            condicion1 = "( " & str_valor11 & " <> 0 "
        End If
        If str_valor21 <> "" Then
            str_concat4 = str_concat4 & ") + sum(" & str_valor21
            condicion1 = condicion1 & " OR " & str_valor21 & " <> 0 "
        End If
        If str_valor31 <> "" Then
            str_concat4 = str_concat4 & ") + sum(" & str_valor31
            condicion1 = condicion1 & " OR " & str_valor31 & " <> 0 "
        End If
        If str_valor41 <> "" Then
            str_concat4 = str_concat4 & ") + sum(" & str_valor41
            condicion1 = condicion1 & " OR " & str_valor41 & " <> 0 "
        End If
        If str_valor51 <> "" Then
            str_concat4 = str_concat4 & ") + sum(" & str_valor51
            condicion1 = condicion1 & " OR " & str_valor51 & " <> 0 "
        End If
        If str_valor61 <> "" Then
            str_concat4 = str_concat4 & ") + sum(" & str_valor61
            condicion1 = condicion1 & " OR " & str_valor61 & " <> 0 "
        End If
        If str_valor11 = "" Then
            str_concat4 = str_concat4 & "  (((0"
        End If
        If DosDecimales = False Then
            str_concat4 = str_concat4 & ")) * -1) AS CreditoCompras"
        Else
            str_concat4 = str_concat4 & ")) * -1) AS CreditoCompras"
        End If
        If condicion1 <> "" Then
            condicion1 = condicion1 & ") AND"
        End If
        str_concat4 = str_concat4 & ", count(*) As DocCreditoCompras From libro_Compras WHERE ( tipo = '2') AND "
        If tipofecha = "E" Then
            str_concat4 = str_concat4 & condicion1 & " ( FECHA    between " & desde & " and " & hasta & " ) AND (CLASIF <> '" & ind_nulo & "' or CLASIF IS NULL) "
        Else
            str_concat4 = str_concat4 & condicion1 & " ( FECHACON between " & desde & " and " & hasta & " ) AND (CLASIF <> '" & ind_nulo & "' or CLASIF IS NULL)"
        End If
        str_concat4 = str_concat4 & " group by rut  "

        ' Each statement grouped by the raw rut, so differently punctuated RUTs with the same
        ' normalised value are merged only here. HAVING drops RUTs whose four tax totals are all
        ' zero, even when they have withholding or document counts.
        str_concat5 = "select top 100 percent  rut, SUM(DocVentas) AS Docventas, SUM(DocCompras) as Doccompras, SUM(IVA_Ventas) as Iva_Ventas, SUM(IVA_Compras) as Iva_Compras, SUM(Retencion_Ventas)as Retencion_Ventas, SUM(retencion_Compras) as Retencion_Compras, SUM(CreditoVentas)as CreditoVentas, SUM(DocCreditoVtas)as DocCreditoVtas, SUM(CreditoCompras) as CreditoCompras, SUM(DocCreditoCompras) as DocCreditoCompras from #T1 "
        str_concat5 = str_concat5 & " group by rut HAVING SUM(IVA_Ventas) <> 0 OR SUM(IVA_Compras) <> 0 OR SUM(CreditoVentas) <> 0 OR SUM(CreditoCompras) <> 0"
        str_concat5 = str_concat5 & " order by rut"
        str_drop = " DROP TABLE #T1 "
        Try

            ' The order matters: the first statement must run before the INSERTs because it
            ' creates #T1. Each statement gets its own recordset, released right after.
            oRss = DirectCast(Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oRss.DoQuery(str_concat)
            LiberarObjetos(oRss)
            oRss = DirectCast(Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oRss.DoQuery(str_concat2)
            LiberarObjetos(oRss)
            oRss = DirectCast(Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oRss.DoQuery(str_concat3)
            LiberarObjetos(oRss)
            oRss = DirectCast(Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oRss.DoQuery(str_concat4)
            LiberarObjetos(oRss)

            Dim dt As New System.Data.DataTable

            Try
                ' A failure here only shows a message and leaves dt empty, so the drop below still
                ' runs.
                dt = DoQueryResultDT(str_concat5)
            Catch ex As Exception
                MessageBox.Show(ex.Message + " GetConfig")
            End Try
            oRss = DirectCast(Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' str_drop contains no quotes, so it can be wrapped in a string literal for
            ' SP_PROCEDIMIENTO_SQL without escaping.
            str_drop = "EXEC SP_PROCEDIMIENTO_SQL '" & str_drop & "'"
            oRss.DoQuery(str_drop)
            LiberarObjetos(oRss)
            Return dt
        Catch oExcepcion As SqlException
            MessageBox.Show(oExcepcion.Message)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        ' This is reached only after an exception. It tries again to drop #T1 so the table does
        ' not remain for a later SELECT ... INTO, and any error from the drop is ignored.
        LiberarObjetos(oRss)
        Try
            oRss = DirectCast(Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oRss.DoQuery("EXEC SP_PROCEDIMIENTO_SQL ' DROP TABLE #T1 '")
            LiberarObjetos(oRss)
        Catch
            LiberarObjetos(oRss)
        End Try
        Return New System.Data.DataTable
    End Function

    ''' <summary>
    ''' Returns each distinct U_F3323 once, with the alphabetically greatest U_Name among its rows.
    ''' condicion is appended verbatim after WHERE, so it must be a non-empty predicate. On error it
    ''' shows a message and returns an empty table.
    ''' </summary>
    Public Function GetTaxCodes_F3323(ByVal condicion As String) As System.Data.DataTable
        Dim str_SQL As String
        str_SQL = "Select u_F3323, MAX(U_Name) as U_Name from dbo.[@ZTAX1] WHERE " & condicion & " Group by U_F3323"
        Dim dtGeneric As New System.Data.DataTable
        Try
            dtGeneric = DoQueryResultDT(str_SQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetConfig")
        End Try
        Return dtGeneric
    End Function


    ''' <summary>
    ''' Copies Code into every U_Lname that equals ''. Rows with a NULL U_Lname are not matched.
    ''' Returns True only when no exception occurred.
    ''' </summary>
    Public Function GetTaxCodes_update_F3323() As Boolean
        Dim str_result As String
        Dim str_SQL As String
        str_SQL = "update dbo.[@ZTAX1] set U_Lname = Code  WHERE U_Lname = ''"
        Try
            oRss = DirectCast(Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' Quotes are doubled because the statement travels inside a string literal. '' becomes
            ' '''' in the EXEC text and is read back as '' by the procedure.
            str_SQL = Replace(str_SQL, "'", "''")
            str_SQL = "EXEC SP_PROCEDIMIENTO_SQL '" & str_SQL & "'"
            oRss.DoQuery(str_SQL)
            LiberarObjetos(oRss)
            str_result = "1"
        Catch
            str_result = ""
            LiberarObjetos(oRss)
        End Try
        If str_result <> "" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' code is quote-escaped, but str_condicion is appended verbatim and must begin with " AND".
    ''' Callers read "U_lname" from this result; the DataRow lookup by column name matches U_Lname
    ''' regardless of case.
    ''' </summary>
    Public Function GetTaxCode_nuevo(ByVal code As String, ByVal str_condicion As String) As System.Data.DataTable
        Dim str_SQL As String
        str_SQL = "Select a.U_Lname, a.Code,  a.U_F3323 from dbo.[@ZTAX1] a  WHERE U_F3323 = '" & Replace(code, "'", "''") & "'" & str_condicion
        Dim dtGeneric As New System.Data.DataTable
        Try
            dtGeneric = DoQueryResultDT(str_SQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetConfig")
        End Try
        Return dtGeneric
    End Function

    Public Function F3323_Nuevo_proced() As Boolean
        Dim str_result As String
        Dim str_SQL As String
        str_SQL = "Select U_F3323 FROM [@ZTAX1] where U_F3323 <> ''"
        Try
            oRss = DirectCast(Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oRss.DoQuery(str_SQL)
            LiberarObjetos(oRss)
            str_result = "1"
        Catch
            str_result = ""
            LiberarObjetos(oRss)
        End Try
        If str_result <> "" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns SQL text without running it. The CASE yields 0 for an empty table, where MAX would
    ''' give NULL. Code is converted to int before MAX, so codes '1', '7' and '12' give 12, not the
    ''' string maximum '7'. NULL codes count as 0.
    ''' </summary>
    Public Function Carga_ZLIB1() As String
        Dim str_sql As String
        str_sql = "select CASE (select count(*) FROM [@ZLIB1]) WHEN 0 then 0 else max(convert(int,isnull(code,'0'))) END as numero from [@ZLIB1]"
        Return str_sql
    End Function

    ''' <summary>
    ''' Returns the item's NumInBuy from OITM. A value of 0 becomes 1 so callers can multiply or
    ''' divide by it, and any exception shows a message and also returns 1.
    ''' </summary>
    Public Function GetFactorCompra(ByVal Itemcode As String) As Double
        Dim str_sql As String
        str_sql = "Select NumInBuy from OITM where Itemcode = '" + Replace(Itemcode, "'", "''") + "'"
        Dim dblfactor As Double
        Try
            oRss = DirectCast(Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oRss.DoQuery(str_sql)
            dblfactor = CDbl(oRss.Fields.Item("NumInBuy").Value)
            LiberarObjetos(oRss)
            If dblfactor = 0 Then
                Return 1
            Else
                Return dblfactor
            End If
        Catch ex As Exception
            LiberarObjetos(oRss)
            MessageBox.Show(ex.Message + "  GetFactorCompra")
            dblfactor = 1
        End Try
        Return dblfactor
    End Function
    ''' <summary>
    ''' Calls ACTUALIZAR_TABLA_BRANCH before running SBO_SP_DELETE_ZCIN1 with the year. ano is an
    ''' Integer, so only digits reach the SQL. A failure in the procedure call shows a Windows
    ''' message box. Any other failure reaches the outer handler and is shown through
    ''' App.MessageBox. Both paths return False.
    ''' </summary>
    Public Function SBO_SP_DELETE_ZCIN1(ByVal ano As Integer) As Boolean
        Try
            ACTUALIZAR_TABLA_BRANCH()
            Dim str_sql As String
            str_sql = "EXEC SBO_SP_DELETE_ZCIN1 " & ano
            Try
                oRss = DirectCast(Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                oRss.DoQuery(str_sql)
                LiberarObjetos(oRss)
                Return True
            Catch ex As Exception
                MessageBox.Show(ex.Message + "  SBO_SP_DELETE_ZCIN1")
                LiberarObjetos(oRss)
                Return False
            End Try
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            Return False
        End Try
    End Function
End Class
