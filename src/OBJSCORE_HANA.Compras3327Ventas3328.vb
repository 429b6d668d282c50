Imports System.Data.Odbc

Partial Public Class OBJSCORE_HANA

    ''' <summary>
    ''' Builds a per-RUT summary of sales and purchase IVA, retentions and credit-note amounts. The
    ''' tax codes are first turned into column names; then #T1 is created from the sales query and
    ''' filled by three inserts (purchases, sales credit notes, purchase credit notes), and a final
    ''' query sums it per RUT. tipofecha "E" filters by FECHA, any other value by FECHACON. Any
    ''' database error shows a message and returns an empty table.
    ''' </summary>
    Public Function GetResumenVentasCompras2006(ByVal IDF As String, ByVal IDFret As String, ByVal ICF As String, ByVal ICFret As String, ByVal tipofecha As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String, ByVal FECHA As String) As DataTable
        Dim IVA_v, IVA_c, IVA_Rv, IVA_Rc, ICM_ As String
        Dim dt As New DataTable
        Dim sqlins, sqlins2, sqlinsN, sqlinsBolNula, sqlsel As String
        Dim cmd As New OdbcCommand
        Dim cmd2 As New OdbcCommand
        Dim Imprimir_Indicador As Boolean = Imprime_Indicador()
        Dim decimales As Boolean = Imprime_decimales()
        Dim indnulo As String = GetINdicadorNulo()

        ' Each tax code becomes the name of a ledger column: the code's U_lname when it is not
        ' blank, otherwise the code in upper case, so a code iva with blank U_lname gives IVA. An
        ' empty code gives an empty name. The same rule repeats for ICF, IDFret and ICFret.
        If IDF <> "" Then
            dt = GetTaxCode(IDF)
            If dt.Rows.Count <> 0 AndAlso Trim(dt.Rows(0)("U_lname").ToString) <> "" Then
                IVA_v = Trim(dt.Rows(0)("U_lname").ToString)
            Else
                IVA_v = IDF.ToUpper
            End If
            dt.Clear()
        Else
            IVA_v = ""
        End If

        If ICF <> "" Then
            dt = GetTaxCode(ICF)
            If dt.Rows.Count <> 0 AndAlso Trim(dt.Rows(0)("U_lname").ToString) <> "" Then
                IVA_c = Trim(dt.Rows(0)("U_lname").ToString)
            Else
                IVA_c = ICF.ToUpper
            End If
            dt.Clear()
        Else
            IVA_c = ""
        End If

        If IDFret <> "" Then
            dt = GetTaxCode(IDFret)
            If dt.Rows.Count <> 0 AndAlso Trim(dt.Rows(0)("U_lname").ToString) <> "" Then
                IVA_Rv = Trim(dt.Rows(0)("U_lname").ToString)
            Else
                IVA_Rv = IDFret.ToUpper
            End If
            dt.Clear()
        Else
            IVA_Rv = ""
        End If

        If ICFret <> "" Then
            dt = GetTaxCode(ICFret)
            If dt.Rows.Count <> 0 AndAlso Trim(dt.Rows(0)("U_lname").ToString) <> "" Then
                IVA_Rc = Trim(dt.Rows(0)("U_lname").ToString)
            Else
                IVA_Rc = ICFret.ToUpper
            End If
            dt.Clear()
        Else
            IVA_Rc = ""
        End If
        ICM_ = ""

        ' #T1 is created from the sales query itself, so that query fixes the column list and
        ' types; the later inserts supply values by position in the same eleven-column order.
        sqlins = "CREATE local temporary table """ & Generales.BaseHANA & """.""#T1"" AS ("
        ' RUT is normalized so the same party matches across ledgers: dots are removed, nine zeros
        ' prefixed and the last 12 characters kept, so 12.345.678-9 becomes 0012345678-9.
        sqlsel = "SELECT RIGHT('000000000' || REPLACE(""RUT"",'.',''),12) AS ""RUT"", COUNT(*) AS ""DocVentas"",0 AS ""DocCompras"", TO_DECIMAL( ROUND(SUM(""" & IVA_v
        ' IVA amounts are rounded and typed with 0 or 2 decimals following Imprime_decimales,
        ' while the retention columns always have scale 0. Sales retention is summed only when
        ' IDFret gave a column name.
        If decimales = False Then
            sqlsel = sqlsel & """),0),18,0) AS ""IVA_Ventas"", TO_DECIMAL(0,18,0) AS ""IVA_Compras"""
        Else
            sqlsel = sqlsel & """),2),18,2) AS ""IVA_Ventas"", TO_DECIMAL(0,18,2) AS ""IVA_Compras"""
        End If

        If IVA_Rv <> "" Then
            sqlsel = sqlsel & ",TO_DECIMAL(SUM(""" & IVA_Rv & """),18,0) AS ""Retencion_Ventas"""
        Else
            sqlsel = sqlsel & ",TO_DECIMAL(0,18,0) AS ""Retencion_Ventas"""
        End If

        If IVA_Rc <> "" Then
            sqlsel = sqlsel & ",TO_DECIMAL(0,18,0) AS ""Retencion_Compras"""
        Else
            sqlsel = sqlsel & ",TO_DECIMAL(0,18,0) AS ""Retencion_Compras"""
        End If
        'cambio
        sqlsel = sqlsel & ",TO_DECIMAL(0,18," & If(decimales, "2", "0") & ") AS ""CreditoVentas"",TO_DECIMAL(0,18,0) AS ""DocCreditoVtas"",  TO_DECIMAL(0,18," & If(decimales, "2", "0") & ") AS ""CreditoCompras"",TO_DECIMAL(0,18,0) AS ""DocCreditoCompras""   FROM """ & Generales.BaseHANA & """.""LIBRO_VENTAS"" WHERE "
        ' Credit notes (type 2) and boletas (6 and 7) are kept out of the sales total, along with
        ' rows with zero IVA, no FOLIO or the null indicator; type 2 sales are counted by sqlinsN
        ' instead.
        If tipofecha = "E" Then 'Libro Electronico
            sqlsel = sqlsel & " ""IVA"" <> 0 AND ""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND ""FOLIO"" IS NOT NULL AND ("
            sqlsel = sqlsel & """CLASIF"" IS NULL OR ""CLASIF"" <> '" & indnulo & "' )"
            sqlsel = sqlsel & " AND (""TIPO"" <> '2' AND ""TIPO"" <> '6' AND ""TIPO"" <> '7') "
        Else ' Libro por Conciliacion Bancaria
            sqlsel = sqlsel & " ""IVA"" <> 0 AND ""FECHACON"" BETWEEN " & desde & " AND " & hasta & " AND ""FOLIO"" IS NOT NULL AND ("
            sqlsel = sqlsel & """CLASIF"" IS NULL OR ""CLASIF"" <> '" & indnulo & "' )"
            sqlsel = sqlsel & " AND (""TIPO"" <> '2' AND ""TIPO"" <> '6' AND ""TIPO"" <> '7')   "
        End If
        sqlsel = sqlsel & " GROUP BY ""RUT"""
        sqlsel = sqlins & sqlsel & ")"

        ' Purchases fill the purchase columns with the sales columns set to zero, so the final SUM
        ' adds both sides per RUT. Purchase retention is summed only when ICFret gave a column
        ' name.
        sqlins2 = " INSERT INTO """ & Generales.BaseHANA & """.""#T1"" SELECT RIGHT('000000000' || REPLACE(""RUT"",'.',''),12),0 AS ""DocVentas"",COUNT(*) AS ""DocCompras"", 0 AS ""IVA_Ventas"","
        If decimales = False Then
            sqlins2 = sqlins2 & "ROUND(SUM(" & IVA_c & "),0) AS ""IVA_Compras"""
        Else
            sqlins2 = sqlins2 & "ROUND(SUM(" & IVA_c & "),2) AS ""IVA_Compras"""
        End If
        If IVA_Rv <> "" Then
            sqlins2 = sqlins2 & ", 0 AS ""Retencion_Ventas"""
        Else
            sqlins2 = sqlins2 & ", 0 AS ""Retencion_Ventas"""
        End If

        If IVA_Rc <> "" Then
            sqlins2 = sqlins2 & ", SUM(" & IVA_Rc & ") AS ""Retencion_Compras"""
        Else
            sqlins2 = sqlins2 & ", 0 AS ""Retencion_Compras"""
        End If
        'cambio dos
        sqlins2 = sqlins2 & ", 0 AS ""CreditoVentas"",0 AS ""DocCreditoVtas"",0 AS ""CreditoCompras"",0 AS ""DocCreditoCompras"" FROM """ & Generales.BaseHANA & """.""LIBRO_COMPRAS"" WHERE "
        If tipofecha = "E" Then
            sqlins2 = sqlins2 & "(  ""IVA"" <> 0 AND ""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND ( ""CLASIF"" <> '" & indnulo & "' OR ""CLASIF"" IS NULL) AND (""TIPO"" <> '2'))"
        Else
            ' Outside electronic mode a purchase counts when it is posted in range and dated on or
            ' after desde, or when it is dated in range and posted after the FECHA argument.
            sqlins2 = sqlins2 & "( ""IVA"" <> 0 AND ""FECHACON"" BETWEEN " & desde & " AND " & hasta & " AND (""CLASIF"" <> '" & indnulo & "' OR ""CLASIF"" IS NULL) AND (""TIPO"" <> '2') AND ""FECHA"" >= " & desde & " ) OR (( ""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND ""FECHACON"" > " & FECHA & ") AND (""CLASIF"" <> '" & indnulo & "' OR ""CLASIF"" IS NULL) AND (""TIPO"" <> '2'))"
        End If
        sqlins2 = sqlins2 & " GROUP BY ""RUT"" "

        ' Sales credit notes (type 2) fill CreditoVentas with their IVA sum negated and
        ' DocCreditoVtas with their count, so notes with IVA 500 and 300 give -800 and 2.
        sqlinsN = " INSERT INTO """ & Generales.BaseHANA & """.""#T1"" SELECT RIGHT('000000000' || REPLACE(""RUT"",'.',''),12), 0 AS ""DocVentas"", 0 AS ""DocCompras"", 0 AS ""IVA_Ventas"", 0 AS ""IVA_Compras"", 0 AS ""Retencion_Ventas"", 0 AS ""Retencion_Compras"" ,"
        If decimales = False Then
            sqlinsN = sqlinsN & "ROUND(SUM(" & IVA_v & "),0) * -1 AS ""CreditoVentas"""
        Else
            sqlinsN = sqlinsN & "ROUND(SUM(" & IVA_v & "),2) * -1 AS ""CreditoVentas"""
        End If

        sqlinsN = sqlinsN & ", COUNT(*) AS ""DocCreditoVtas"",0 AS ""CreditoCompras"",0 AS ""DocCreditoCompras"" FROM """ & Generales.BaseHANA & """.""LIBRO_VENTAS"" WHERE ""TIPO"" = '2' AND "
        If tipofecha = "E" Then 'Libro Electronico
            sqlinsN = sqlinsN & " ""IVA"" <> 0 AND ( ""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND ""FOLIO"" IS NOT NULL AND (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & indnulo & "'))  "
        Else ' Libro por Conciliacion Bancaria
            sqlinsN = sqlinsN & " ""IVA"" <> 0 AND ( ""FECHACON"" BETWEEN " & desde & " AND " & hasta & " AND ""FOLIO"" IS NOT NULL AND (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & indnulo & "')) "
        End If
        sqlinsN = sqlinsN & " GROUP BY ""RUT"" "


        ' Purchase credit notes go the same way into CreditoCompras and DocCreditoCompras, with
        ' the same two date branches as the purchase insert outside electronic mode.
        sqlinsBolNula = " INSERT INTO """ & Generales.BaseHANA & """.""#T1"" SELECT RIGHT('000000000' || replace(""RUT"",'.',''),12), 0 AS ""DocVentas"", 0 AS ""DocCompras"", 0 AS ""IVA_Ventas"", 0 AS ""IVA_Compras"", 0 AS ""Retencion_Ventas"", 0 AS ""Retencion_Compras"" , 0 AS ""CreditoVentas"", 0 AS ""DocCreditoVtas"","
        If decimales = False Then
            sqlinsBolNula = sqlinsBolNula & "ROUND(SUM(" & IVA_c & "),0) * -1 AS ""CreditoCompras"""
        Else
            sqlinsBolNula = sqlinsBolNula & "ROUND(SUM(" & IVA_c & "),2) * -1 AS ""CreditoCompras"""
        End If

        sqlinsBolNula = sqlinsBolNula & ", COUNT(*) AS ""DocCreditoCompras"" FROM """ & Generales.BaseHANA & """.""LIBRO_COMPRAS"" WHERE ( ""TIPO"" = '2' AND "
        If tipofecha = "E" Then
            sqlinsBolNula = sqlinsBolNula & " ""IVA"" <> 0 AND ""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND (""CLASIF"" <> '" & indnulo & "' OR ""CLASIF"" IS NULL)) "
        Else
            sqlinsBolNula = sqlinsBolNula & " ""IVA"" <> 0 AND ""FECHACON"" BETWEEN " & desde & " AND " & hasta & " AND (""CLASIF"" <> '" & indnulo & "' OR ""CLASIF"" IS NULL) AND ""FECHA"" >= " & desde & " ) OR ( ""TIPO"" = '2' AND ""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND ""FECHACON"" > " & FECHA & ") AND (""CLASIF"" <> '" & indnulo & "' OR ""CLASIF"" IS NULL)"
        End If
        sqlinsBolNula = sqlinsBolNula & " GROUP BY ""RUT""  "


        ' Sums every contribution per RUT. HAVING drops a RUT whose IVA and credit sums are all
        ' zero even if it has documents or retentions, e.g. one with only a purchase retention.
        Dim sqlsel2 As String = "SELECT  ""RUT"", SUM(""DocVentas"") AS ""Docventas"", SUM(""DocCompras"") AS ""Doccompras"", SUM(""IVA_Ventas"") AS ""Iva_Ventas"", SUM(""IVA_Compras"") AS ""Iva_Compras"", SUM(""Retencion_Ventas"")as ""Retencion_Ventas"", SUM(""Retencion_Compras"") AS ""Retencion_Compras"", SUM(""CreditoVentas"")as ""CreditoVentas"", SUM(""DocCreditoVtas"")as ""DocCreditoVtas"", SUM(""CreditoCompras"") AS ""CreditoCompras"", SUM(""DocCreditoCompras"") AS ""DocCreditoCompras"" FROM """ & Generales.BaseHANA & """.""#T1"" "
        sqlsel2 = sqlsel2 & " GROUP BY ""RUT"" HAVING SUM(""IVA_Ventas"") <> 0 OR SUM(""IVA_Compras"") <> 0 OR SUM(""CreditoVentas"") <> 0 OR SUM(""CreditoCompras"") <> 0  "
        sqlsel2 = sqlsel2 & " ORDER BY ""RUT"""

        Try
            ' Dropping #T1 first lets the CREATE succeed when an earlier run left it in the
            ' session. The statements must run in this order, since the inserts need the table
            ' that sqlsel creates.
            Drop_Temporary_Table("#T1")
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlsel)
            Consultas.LiberarObjetos(oRss)
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlins2)
            Consultas.LiberarObjetos(oRss)
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlinsN)
            Consultas.LiberarObjetos(oRss)
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlinsBolNula)
            Consultas.LiberarObjetos(oRss)
            Dim HdtDet As New DataTable
            HdtDet = DoQueryResultDT(sqlsel2)
            ' #T1 is dropped only after the result has been copied into HdtDet.
            Drop_Temporary_Table("#T1")
            Return HdtDet
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            Consultas.LiberarObjetos(oRss)
            Return New DataTable
        End Try
    End Function


    ''' <summary>
    ''' Lists purchase ledger rows in the range, each with its SII code and the days from FECHA to
    ''' FECHACON. tipofecha "E" filters on FECHA, any other value on FECHACON; rows with the null
    ''' indicator are left out and NULL CLASIF is kept.
    ''' </summary>
    Public Function GetCompras3327(ByVal IDF As String, ByVal IDFret As String, ByVal ICF As String, ByVal ICFret As String, ByVal tipofecha As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String, FECHA As String) As DataTable

        Dim indnulo As String = GetINdicadorNulo()
        Dim sqlsel As String

        ' The left join keeps rows without a mapping, with CODSII '', and an indicator mapped more
        ' than once for type C in @ZOIDCSII repeats the row. dias is positive when posting is
        ' later than the document date, so a document dated the 1st and posted the 11th gives 10.
        sqlsel = " SELECT a.*   , IFNULL(b.""U_CODSII"", '') ""CODSII"" " & _
                    ", a.""FECHACON"" " & _
                    ", DAYS_BETWEEN( a.""FECHA"" , a.""FECHACON"" ) dias " & _
                  " FROM """ & Generales.BaseHANA & """.""LIBRO_COMPRAS"" a" & _
                    " LEFT JOIN """ & Generales.BaseHANA & """.""@ZOIDCSII"" b" & _
                    " ON a.""CLASIF"" = b.""U_INDICADOR""" & _
                    " AND b.""U_TIPO"" = 'C' " & _
                    " WHERE ( a.""CLASIF"" <> '" & indnulo & "' OR a.""CLASIF"" IS NULL ) AND ( "
        If tipofecha = "E" Then 'Libro Electronico
            sqlsel = sqlsel & " a.""FECHA"" BETWEEN " & desde & " AND " & hasta
        Else ' Libro por Conciliacion Bancaria
            sqlsel = sqlsel & " a.""FECHACON"" BETWEEN " & desde & " AND " & hasta
        End If
        ' ORDER BY uses positions, so the sort follows the first three columns of LIBRO_COMPRAS,
        ' whatever they are.
        sqlsel = sqlsel & " ) ORDER BY 1, 2, 3  "

        Dim dt As New DataTable
        ' On a query error only a message is shown and the empty table is returned.
        Try
            dt = DoQueryResultDT(sqlsel)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message + " GetCompras3327")
        End Try
        Return dt

    End Function

    Public Function GetVentas3328(ByVal IDF As String, ByVal IDFret As String, ByVal ICF As String, ByVal ICFret As String, ByVal tipofecha As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String, FECHA As String) As DataTable

        Dim indnulo As String = GetINdicadorNulo()
        Dim dt As New DataTable
        ' Supplies the amount columns summed in the boleta summary rows; an empty list yields
        ' summary rows without sums.
        Dim dColumn As DataTable = GetColumnasTotVista3328()

        Dim sqlsel As String
        Dim cmd As New OdbcCommand

        sqlsel = " SELECT a.*, IFNULL(b.""U_CODSII"", '') ""CODSII"" " & _
                        ", DAYS_BETWEEN( a.""FECHA"" , a.""FECHACON"" ) dias " & _
                  " FROM """ & Generales.BaseHANA & """.""LIBRO_VENTAS""a" & _
                    " LEFT JOIN """ & Generales.BaseHANA & """.""@ZOIDCSII"" b" & _
                    " ON a.""CLASIF"" = b.""U_INDICADOR""" & _
                    " AND b.""U_TIPO"" = 'V' " & _
                  " WHERE ( ""FOLIO"" IS NOT NULL ) AND "
        If tipofecha = "E" Then
            sqlsel = sqlsel & " a.""FECHA"" BETWEEN " & desde & " AND " & hasta
        Else
            sqlsel = sqlsel & " a.""FECHACON"" BETWEEN " & desde & " AND " & hasta
        End If
        ' Requires DOCUM above zero and excludes rows whose CLASIF equals the null indicator,
        ' treating NULL CLASIF as ''. Boletas are left to the summary branches.
        sqlsel = sqlsel & " AND (a.""TIPO"" <> '6' AND a.""TIPO"" <> '7') AND A.""DOCUM"" > 0 AND IFNULL(a.""CLASIF"", '') <> '" & indnulo & "' "
        sqlsel = sqlsel & " UNION "
        sqlsel = sqlsel & " SELECT a.*, IFNULL(b.""U_CODSII"", '') ""CODSII"" " & _
                        ", DAYS_BETWEEN( a.""FECHA"" , a.""FECHACON"" ) dias  "
        sqlsel = sqlsel & " FROM """ & Generales.BaseHANA & """.""LIBRO_VENTAS""a" & _
                    " LEFT JOIN """ & Generales.BaseHANA & """.""@ZOIDCSII"" b" & _
                    " ON a.""CLASIF"" = b.""U_INDICADOR""" & _
                    " AND b.""U_TIPO"" = 'V'  "
        ' The inner join keeps only documents whose NUMERO and TIPO appear in @ZNUL1 with a number
        ' above zero; no CLASIF test is applied, so these rows appear whatever their indicator.
        sqlsel = sqlsel & " JOIN """ & Generales.BaseHANA & """.""@ZNUL1"" AS Z " & _
                      "ON a.""NUMERO"" = Z.""U_NUMERO"" AND a.""TIPO"" = Z.""U_TIPO"" " & _
                      "AND IFNULL(z.""U_NUMERO"", 0) > 0 "
        sqlsel = sqlsel & " WHERE a.""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND (a.""TIPO"" <> '6' AND a.""TIPO"" <> '7') "
        sqlsel = sqlsel & " UNION "
        ' Summary rows must line up by position with a.*, CODSII and dias, since UNION matches
        ' columns by position: TIPO, two zeros, hasta as the date, an empty value, the label, one
        ' sum per amount column, then empty, CLASIF, hasta, CODSII and 0.
        sqlsel = sqlsel & " SELECT ""TIPO"",0,0," & hasta & ",'', "
        sqlsel = sqlsel & " CASE ""TIPO"" "
        sqlsel = sqlsel & " WHEN '6' THEN '** RESUMEN BOLETAS IVA_AFECTO **' "
        sqlsel = sqlsel & " WHEN '7' THEN '** RESUMEN BOLETAS IVA_EXENTO **' "
        sqlsel = sqlsel & " ELSE '' END, "
        ' Each amount is summed as an absolute value, so boletas of 100 and -20 give 120.
        For i As Integer = 0 To dColumn.Rows.Count - 1
            sqlsel = sqlsel & " SUM(ABS(""" & dColumn.Rows(i).Item(0) & """)), "
        Next
        sqlsel = sqlsel & " '',""CLASIF""," & hasta & ",""CODSII"",0 "
        sqlsel = sqlsel & " FROM "
        sqlsel = sqlsel & " ( "

        sqlsel = sqlsel & " SELECT a.*, IFNULL(b.""U_CODSII"", '') ""CODSII"" " & _
                        ", DAYS_BETWEEN( a.""FECHA"" , a.""FECHACON"" ) dias " & _
                  " FROM """ & Generales.BaseHANA & """.""LIBRO_VENTAS""a" & _
                    " LEFT JOIN """ & Generales.BaseHANA & """.""@ZOIDCSII"" b" & _
                    " ON a.""CLASIF"" = b.""U_INDICADOR""" & _
                    " AND b.""U_TIPO"" = 'V' " & _
                  " WHERE ( ""FOLIO"" IS NOT NULL ) AND "
        If tipofecha = "E" Then
            sqlsel = sqlsel & " a.""FECHA"" BETWEEN " & desde & " AND " & hasta
        Else
            sqlsel = sqlsel & " a.""FECHACON"" BETWEEN " & desde & " AND " & hasta
        End If
        ' Only boletas of types 6 and 7 feed this summary, under the same date, DOCUM and
        ' indicator rules as the detail branch.
        sqlsel = sqlsel & " AND (a.""TIPO"" in ('6','7')) AND A.""DOCUM"" > 0 AND IFNULL(a.""CLASIF"", '') <> '" & indnulo & "' "
        sqlsel = sqlsel & " ) X "
        sqlsel = sqlsel & " GROUP BY ""TIPO"",""CLASIF"",""CODSII"" "

        sqlsel = sqlsel & " UNION "
        sqlsel = sqlsel & " SELECT ""TIPO"",0,0," & hasta & ",'', "
        sqlsel = sqlsel & " CASE ""TIPO"" "
        sqlsel = sqlsel & " WHEN '6' THEN '** RESUMEN BOLETAS NULAS IVA_AFECTO **' "
        sqlsel = sqlsel & " WHEN '7' THEN '** RESUMEN BOLETAS NULAS IVA_EXENTO **' "
        sqlsel = sqlsel & " ELSE '' END, "
        For i As Integer = 0 To dColumn.Rows.Count - 1
            sqlsel = sqlsel & " SUM(ABS(""" & dColumn.Rows(i).Item(0) & """)), "
        Next
        sqlsel = sqlsel & " '',""CLASIF""," & hasta & ",""CODSII"",0 "
        sqlsel = sqlsel & " FROM "
        sqlsel = sqlsel & " ( "

        sqlsel = sqlsel & " SELECT a.*, IFNULL(b.""U_CODSII"", '') ""CODSII"" " & _
                        ", DAYS_BETWEEN( a.""FECHA"" , a.""FECHACON"" ) dias  "
        sqlsel = sqlsel & " FROM """ & Generales.BaseHANA & """.""LIBRO_VENTAS"" a" & _
                    " LEFT JOIN """ & Generales.BaseHANA & """.""@ZOIDCSII"" b" & _
                    " ON a.""CLASIF"" = b.""U_INDICADOR""" & _
                    " AND b.""U_TIPO"" = 'V'  "
        ' Voided boletas come from the @ZNUL1 match on number and type, filtered only on FECHA and
        ' type.
        sqlsel = sqlsel & " JOIN """ & Generales.BaseHANA & """.""@ZNUL1"" AS Z " & _
                      "ON a.""NUMERO"" = Z.""U_NUMERO"" AND a.""TIPO"" = Z.""U_TIPO"" " & _
                      "AND IFNULL(z.""U_NUMERO"", 0) > 0 "
        sqlsel = sqlsel & " WHERE a.""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND (a.""TIPO"" in ('6','7')) "
        sqlsel = sqlsel & " ) X "
        sqlsel = sqlsel & " GROUP BY ""TIPO"",""CLASIF"",""CODSII"" "

        ' On a query error only a message is shown and dt is returned still empty.
        Try
            dt = DoQueryResultDT(sqlsel)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message + " GetVentas3328")
        End Try
        Return dt

    End Function

    ''' <summary>
    ''' Reads the columns of LIBRO_VENTAS from SYS.COLUMNS in position order, leaving out the fixed
    ''' descriptive and key columns, so what remains are the amount columns that GetVentas3328 sums.
    ''' On error it shows a message and returns an empty table.
    ''' </summary>
    Public Function GetColumnasTotVista3328() As DataTable
        Dim sqlsel As String
        Dim dt As New DataTable
        sqlsel = " SELECT ""COLUMN_NAME"" FROM ""SYS"".""COLUMNS"" " & _
                 " WHERE ""SCHEMA_NAME"" = '" & Generales.BaseHANA & "' AND ""TABLE_NAME"" = 'LIBRO_VENTAS' " & _
                 " AND ""COLUMN_NAME"" NOT IN " & _
                 " ('TIPO', 'DOCUM', 'NUMERO', 'FECHA', 'RUT', 'DESCRIPCION', 'FOLIO', 'CLASIF', 'FECHACON', 'DUMMY' ) " & _
                 " ORDER BY ""POSITION"" "
        Try
            dt = DoQueryResultDT(sqlsel)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message + " GetColumnasTotVista3328")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Same column list for LIBRO_VENTAS_SY, read from SYS.VIEW_COLUMNS.
    ''' </summary>
    Public Function GetColumnasTotVista3328_SY() As DataTable
        Dim sqlsel As String
        Dim dt As New DataTable
        sqlsel = " SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS"" " & _
                 " WHERE ""SCHEMA_NAME"" = '" & Generales.BaseHANA & "' AND ""VIEW_NAME"" = 'LIBRO_VENTAS_SY' " & _
                 " AND ""COLUMN_NAME"" NOT IN " & _
                 " ('TIPO', 'DOCUM', 'NUMERO', 'FECHA', 'RUT', 'DESCRIPCION', 'FOLIO', 'CLASIF', 'FECHACON', 'DUMMY' ) " & _
                 " ORDER BY ""POSITION"" "
        Try
            dt = DoQueryResultDT(sqlsel)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message + " GetColumnasTotVista3328")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Same listing as GetCompras3327, read from LIBRO_COMPRAS_SY.
    ''' </summary>
    Public Function GetCompras3327_SY(ByVal IDF As String, ByVal IDFret As String, ByVal ICF As String, ByVal ICFret As String, ByVal tipofecha As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String, FECHA As String) As DataTable
        Dim dt As New DataTable
        Dim indnulo As String = GetINdicadorNulo()
        Dim sqlsel As String

        sqlsel = " SELECT a.*   , IFNULL(b.""U_CODSII"", '') ""CODSII"" " & _
                    ", a.""FECHACON"" " & _
                    ", DAYS_BETWEEN( a.""FECHA"" , a.""FECHACON"" ) dias " & _
                  " FROM """ & Generales.BaseHANA & """.""LIBRO_COMPRAS_SY"" a" & _
                    " LEFT JOIN """ & Generales.BaseHANA & """.""@ZOIDCSII"" b" & _
                    " ON a.""CLASIF"" = b.""U_INDICADOR""" & _
                    " AND b.""U_TIPO"" = 'C' " & _
                    " WHERE ( a.""CLASIF"" <> '" & indnulo & "' OR a.""CLASIF"" IS NULL ) AND ( "
        If tipofecha = "E" Then 'Libro Electronico
            sqlsel = sqlsel & " a.""FECHA"" BETWEEN " & desde & " AND " & hasta
        Else
            sqlsel = sqlsel & " a.""FECHACON"" BETWEEN " & desde & " AND " & hasta
        End If
        sqlsel = sqlsel & " ) ORDER BY 1, 2, 3  "
        Try
            dt = DoQueryResultDT(sqlsel)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message + " GetColumnasTotVista3328")
        End Try
        Return dt

    End Function
End Class
