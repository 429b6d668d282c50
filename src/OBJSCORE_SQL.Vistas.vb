' Rebuilds eight reporting views (Libro_Boletas, Libro_Boletas_Resumen, Libro_Ventas,
' Libro_Ventas_SY, Libro_Compras, Libro_Compras_sy, Libro_Honorarios and Libro_Honorarios_SY). It
' writes ALTER VIEW text into strings and runs each one through SP_PROCEDIMIENTO_SQL on a DI API
' recordset. Settings from GetConfig, the number from GetVersion_SQL and the per-book tax-code
' lists from GetTaxCodes decide which columns each view gets, so the views change only when this
' runs again. Each book is joined from fragments that share local accumulators, and these are
' cleared between books. The summary view reads the column list of Libro_Boletas, so it must
' follow it, and a failed view is reported without stopping the rest.
Partial Public Class OBJSCORE_SQL
    ''' <summary>
    ''' Takes no arguments and returns nothing; its only effects are altered view definitions and
    ''' message boxes. Only a failure while reading the configuration stops the whole run. A failing
    ''' view query clears i and the method moves on to the next book. A book with no flagged tax
    ''' codes shows its own message and leaves that view as it was, without touching i. The books
    ''' always run in the same order: tickets, ticket summary, sales, sales in system currency,
    ''' purchases, purchases in system currency, then both honorarios views.
    ''' </summary>
    Public Sub crea_vistas()
        Dim wsql As String
        Dim consulta As String
        ' Starts True and is cleared by each catch around a view query; nothing sets it back, so
        ' one failure anywhere makes both closing checks show their warning. The "no codes"
        ' branches and the honorarios configuration error do not clear it.
        Dim i As Boolean = True
        ' A second instance of this same class serves every read in the method: configuration,
        ' version, tax codes, the null indicator and the column list of the ticket view.
        Dim obj_sql As New OBJSCORE_SQL
        Dim dt_tax_codes As New DataTable
        Dim dt_tax_aux As New DataTable
        Dim tch_TipoLibroHonorarios, tch_IndBoletas As String
        ' Compared below against 800000 and 800001: it picks the header text of the two sales
        ' books and decides whether exempt-tax columns use the CASE form or the plain ISNULL sum.
        Dim version As Integer = obj_sql.GetVersion_SQL("")
        Dim tch_IVAExe, tch_IVAExeNo, tch_IVA, tch_IVANo As String
        Dim k As Integer
        Dim tax_type As String = Nothing
        Dim sum_IVA As String = Nothing
        Dim TotalBoletas As String = Nothing
        Dim wsql_cab, wsql_bol, sum_IVA_NC, sum_IVA_Ter, sum_IVA_Ant, TotalGeneral, TotalAnticipo, TotalDctoBE, TotalDctoBE_NULL As String
        Dim w_tax_codes, tax_lname, Campo, strCamposSum, vlookIndic, strSuma As String
        Dim strNulos, strTerceros, strNDebito, strFacturas, sum_IVA_AntTer, w_tax_sumat, TotalNeto As String
        Dim w_val_docsum, strAnticipo, w_val_docsumNT, strNotasCredito, w_val_AntTer, strAntTerceros, v_imp_Fg1, strCeros, strNulosFin As String
        Dim NumImp_fg As Integer
        Dim w_tax_RX, w_tax_itx As String

        Try
            ' Only the first row returned by GetConfig("1") is read. An empty table makes Rows(0)
            ' throw and a missing column makes Item throw, and both land in the general catch, so
            ' the method exits before any view is touched.
            dt_tax_aux = obj_sql.GetConfig("1")

            ' A NULL column becomes "" through ToString. Only the exact value "R" builds the two
            ' honorarios views; any other value, blank included, makes each honorarios section
            ' show a configuration error instead.
            tch_TipoLibroHonorarios = dt_tax_aux.Rows(0).Item("U_WHType").ToString
            ' Compared with OINV.Indicator in the second ticket branch, where it sits inside a SQL
            ' string literal; that is why its quotes are doubled below.
            tch_IndBoletas = dt_tax_aux.Rows(0).Item("U_Ind_BRV").ToString
            ' Both copies of the exempt code start equal. tch_IVAExe is only tested for being
            ' empty: the sales loops blank it for older servers, and it is restored from
            ' tch_IVAExeNo before the next book. tch_IVAExeNo is the escaped code that is written
            ' into every NO_AFECTO subquery.
            tch_IVAExe = dt_tax_aux.Rows(0).Item("U_Ivaexe").ToString
            tch_IVAExeNo = dt_tax_aux.Rows(0).Item("U_Ivaexe").ToString
            ' tch_IVA and tch_IVANo get defaults below, but none of the view text built in this
            ' method reads them.
            tch_IVA = dt_tax_aux.Rows(0).Item("U_Iva").ToString
            tch_IVANo = dt_tax_aux.Rows(0).Item("U_Iva").ToString

        Catch exc As SqlClient.SqlException
            ' Both catches show the same message and leave the sub, so a configuration failure
            ' leaves every view exactly as it was before the call.
            Windows.Forms.MessageBox.Show("No se pudo Rescatar Configuración", "En @ZCON1, Verifique...", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
            Exit Sub
        Catch exc As Exception
            Windows.Forms.MessageBox.Show("No se pudo Rescatar Configuración", "En @ZCON1, Verifique...", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
            Exit Sub
        End Try

        ' These defaults also cover a NULL column, because ToString of a database null gives an
        ' empty string. Without them the NO_AFECTO subqueries would compare stacode against an
        ' empty literal.
        If tch_IVAExe = "" Then
            tch_IVAExe = "IVA_Exe"
            tch_IVAExeNo = "IVA_Exe"
        End If
        If tch_IVA = "" Then
            tch_IVA = "IVA"
            tch_IVANo = "IVA"
        End If

        ' Doubling quotes keeps each value inside its literal in the view text. The whole view
        ' text is escaped a second time before it becomes the argument of SP_PROCEDIMIENTO_SQL. So
        ' a value a'b is a''b in the view and a''''b in the EXEC text, which the server reads back
        ' as a''b.
        tch_IndBoletas = Replace(tch_IndBoletas, "'", "''")
        tch_IVAExeNo = Replace(tch_IVAExeNo, "'", "''")

        '--------------------------------------------------------------------------------------------------INICIO LIBRO BOLETAS
        wsql_cab = " Alter view Libro_Boletas as SELECT TOP 100 PERCENT * FROM (" & _
            "SELECT A.* FROM (SELECT CASE WHEN docsubtype = 'IB' THEN '6' else '7' END AS TIPO, docnum AS DOCUM, " & _
            "CASE WHEN folionum IS NULL THEN docnum ELSE folionum END AS NUMERO, " & _
            "CASE WHEN (Select top 1 U_Ubc_Bol FROM [@ZCON1]) = '0' AND NumAtCard IS NOT NULL THEN  (CONVERT(INT,LEFT(REPLACE(REPLACE(LTRIM(RTRIM(NumAtCard)),' ',''),'.',''),PATINDEX('%-%',REPLACE(REPLACE(LTRIM(RTRIM(NumAtCard)),' ',''),'.',''))-1))) " & _
            "ELSE CASE WHEN (Select top 1 U_Ubc_Bol FROM [@ZCON1]) = '1' AND (U_Bol_Ini IS NOT NULL AND U_Bol_Ini <> 0) THEN CONVERT(INT,U_Bol_Ini) ELSE CONVERT(INT, FOLIONUM) End END " & _
            "AS RANGO_DESDE, " & _
            "CASE WHEN (Select top 1 U_Ubc_Bol FROM [@ZCON1]) = '0' AND NumAtCard IS NOT NULL THEN  CONVERT(INT,RIGHT(REPLACE(REPLACE(LTRIM(RTRIM(NumAtCard)),' ',''),'.',''),LEN(REPLACE(REPLACE(LTRIM(RTRIM(NumAtCard)),' ',''),'.','')) - PATINDEX('%-%',REPLACE(REPLACE(LTRIM(RTRIM(NumAtCard)),' ',''),'.','')))) " & _
            "ELSE CASE WHEN (Select top 1 U_Ubc_Bol FROM [@ZCON1]) = '1' AND (U_Bol_Fin IS NOT NULL AND U_Bol_Fin <> 0) THEN CONVERT(INT,U_Bol_Fin) ELSE CONVERT(INT, FOLIONUM) End END " & _
            "AS RANGO_HASTA, " & _
            "Taxdate AS FECHA, Lictradnum AS RUT, Cardname AS DESCRIPCION,  " & _
            "CASE " & _
            "WHEN vatsum + wtsum = 0 THEN 0 " & _
            "ELSE (doctotal - vatsum + wtsum) END AS NETO,  " & _
            "CASE WHEN docsubtype = 'EB' THEN CASE WHEN (vatsum + wtsum = 0) THEN Doctotal - vatsum  ELSE 0 END  ELSE 0  END AS [NO_AFECTO], "

        ' Second ticket branch: TIPO is '6' when OINV.Indicator equals the configured ticket
        ' indicator and '7' otherwise, and ranges fall back to docnum instead of folionum. With
        ' U_Ubc_Bol = '0', both branches split NumAtCard at its first hyphen after removing spaces
        ' and dots. For example, ' 1.200-1.250 ' becomes '1200-1250', PATINDEX gives 5, and the
        ' range is 1200 to 1250. NumAtCard must therefore contain a hyphen in that mode. With '1',
        ' non-zero U_Bol_Ini and U_Bol_Fin are used instead.
        wsql_bol = " UNION " & _
            "SELECT A.* FROM (SELECT CASE WHEN Indicator = '" & tch_IndBoletas & "' THEN '6' else '7' END AS TIPO, docnum AS DOCUM, " & _
            " CASE WHEN folionum IS NULL THEN docnum ELSE folionum END AS NUMERO, " & _
            "CASE WHEN (Select top 1 U_Ubc_Bol FROM [@ZCON1]) = '0' AND NumAtCard IS NOT NULL " & _
            " THEN  (CONVERT(INT,LEFT(REPLACE(REPLACE(LTRIM(RTRIM(NumAtCard)),' ',''),'.',''),PATINDEX('%-%',REPLACE(REPLACE(LTRIM(RTRIM(NumAtCard)),' ',''),'.',''))-1))) " & _
            " ELSE CASE WHEN (Select top 1 U_Ubc_Bol FROM [@ZCON1]) = '1'AND U_Bol_Ini IS NOT NULL AND U_Bol_Ini <> 0 THEN  CONVERT(INT,U_Bol_Ini) ELSE CONVERT(INT,docnum) End END " & _
            "AS RANGO_DESDE, " & _
            " CASE WHEN (Select top 1 U_Ubc_Bol FROM [@ZCON1]) = '0' AND NumAtCard IS NOT NULL THEN  CONVERT(INT,RIGHT(REPLACE(REPLACE(LTRIM(RTRIM(NumAtCard)),' ',''),'.',''),LEN(REPLACE(REPLACE(LTRIM(RTRIM(NumAtCard)),' ',''),'.','')) - PATINDEX('%-%',REPLACE(REPLACE(LTRIM(RTRIM(NumAtCard)),' ',''),'.','')))) " & _
            " ELSE CASE WHEN (Select top 1 U_Ubc_Bol FROM [@ZCON1]) = '1' AND U_Bol_Fin IS NOT NULL AND U_Bol_Fin <> 0 THEN CONVERT(INT,U_Bol_Fin)  ELSE CONVERT(INT,docnum) End END " & _
            "AS RANGO_HASTA, " & _
            "Taxdate AS FECHA, Lictradnum AS RUT, Cardname AS DESCRIPCION, " & _
            "CASE WHEN vatsum + wtsum = 0 THEN 0 ELSE (doctotal - vatsum + wtsum) END AS NETO,  " & _
            "CASE WHEN (vatsum + wtsum = 0) THEN Doctotal - vatsum  ELSE 0 END AS [NO_AFECTO],"

        ' Codes flagged U_lv_fg = 'Y' each add one column to both ticket branches. Every branch of
        ' the UNION must have the same number of columns, so the zero-filler loops for void
        ' records run over the same rows. With no flagged code, neither the ticket view nor,
        ' through the later test on this same table, the summary is altered.
        dt_tax_codes = obj_sql.GetTaxCodes("U_lv_fg = 'Y' ")
        If dt_tax_codes.Rows.Count <> 0 Then
            For k = 0 To dt_tax_codes.Rows.Count - 1
                ' The code is written into SQL literals, so its quotes are doubled. The label
                ' becomes a bracketed column alias, falling back to the escaped code when U_Lname
                ' is empty. Labels must differ across flagged codes, because the union is read
                ' through SELECT * from a derived table.
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                ' Each column is a correlated subquery that sums INV4.taxsum for this invoice and
                ' code, filtered on loginstanc 0 and OBJECTTYPE 13. ISNULL turns an invoice
                ' without that code into 0 instead of NULL. The same sum_IVA text goes into both
                ' ticket branches, so both list identical tax columns in the same order.
                sum_IVA = sum_IVA & " ISNULL((SELECT SUM(taxsum) FROM INV4 WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 " & _
                    "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 13),0)  AS [" & tax_lname & "], "
            Next

            ' Tail of the first ticket branch. BODEGA is taken from the first @ZFOL1 row that
            ' matches both the document's series and its folio prefix. The ISNULL only acts inside
            ' a row that was found, so a document without a match gets NULL.
            TotalDctoBE = " doctotal AS TOTAL, FolioPref AS FOLIO, Indicator as CLASIF, OINV.DocEntry, Series as SERIES, " & _
                " (SELECT TOP 1 isnull(U_WhsCode,'') FROM [@ZFOL1] WHERE SERIES = dbo.[@ZFOL1].U_Series AND  dbo.[@ZFOL1].U_FolPref = FolioPref ) AS BODEGA "

            ' Branch filter used by every document source in this method. An @ZBPL1 row with a
            ' NULL U_BPLId matches every document, and a row with a U_BPLId matches only documents
            ' of that BPLId. The inner join then keeps only rows whose U_BPLUsr appears in @ZBPL2.
            ' Example: a pair (2, X) with X in @ZBPL2 keeps BPLId 2 and drops BPLId 3. A document
            ' with no qualifying pair drops out, because the NULLs left by the outer join fail the
            ' inner join.
            TotalDctoBE = TotalDctoBE & " FROM OINV " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OINV.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & _
                " WHERE docsubtype = 'IB' OR docsubtype = 'EB') AS a" & _
                " LEFT JOIN [@ZNUL1] AS Z" & _
                " ON A.TIPO = Z.U_TIPO AND A.NUMERO = Z.U_NUMERO " & _
                " AND A.FOLIO = Z.U_FOLIO WHERE Z.U_NUMERO IS NULL" & _
                "  UNION " & _
                " SELECT U_TIPO AS TIPO, U_DOCUM AS DOCUM, U_NUMERO AS NUMERO, CONVERT(INT, U_NUMERO) AS RANGO_DESDE, " & _
                " convert(INT,U_numero) as RANGO_HASTA, U_FECHA AS FECHA, U_RUT AS RUT, U_DESCRIP AS DESCRIPCION, 0, 0 "

            ' Tail of the second ticket branch: it selects invoices by indicator and needs a folio
            ' prefix. It excludes and re-adds void records like the first branch, but filters
            ' @ZNUL1 with U_ORIG_DOC <> 'C' instead of the configured U_Ind_Fcom. Because the book
            ' is joined with UNION rather than UNION ALL, identical rows collapse into one. This
            ' includes a void record reached from both branches and a document repeated by several
            ' branch-filter matches.
            TotalDctoBE_NULL = " doctotal AS TOTAL, FolioPref AS FOLIO, Indicator as CLASIF, OINV.DocEntry, Series as SERIES, " & _
                " (SELECT TOP 1 isnull(U_WhsCode,'') FROM [@ZFOL1] WHERE SERIES = dbo.[@ZFOL1].U_Series AND  dbo.[@ZFOL1].U_FolPref = FolioPref ) AS BODEGA " & _
                " FROM OINV " & vbCrLf & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OINV.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                " WHERE Indicator = '" & tch_IndBoletas & "'  AND  FolioPref IS NOT NULL" & _
                " ) AS a" & _
                " LEFT JOIN [@ZNUL1] AS Z" & _
                " ON A.TIPO = Z.U_TIPO AND A.NUMERO = Z.U_NUMERO AND A.FOLIO = Z.U_FOLIO WHERE Z.U_NUMERO IS NULL" & _
                " UNION SELECT U_TIPO AS TIPO, U_DOCUM AS DOCUM, U_NUMERO AS NUMERO, CONVERT(INT, U_NUMERO) AS RANGO_DESDE, " & _
                "convert(INT,U_numero) as RANGO_HASTA, U_FECHA AS FECHA, U_RUT AS RUT, U_DESCRIP AS DESCRIPCION, 0, 0"

            ' One zero per tax column, so void rows line up by position with document rows. With
            ' two flagged codes this appends ',0,0' after the NETO and NO_AFECTO zeros. The next
            ' fragment supplies TOTAL as 0, then FOLIO, CLASIF, and 0, '', '' for DocEntry, SERIES
            ' and BODEGA.
            For k = 0 To dt_tax_codes.Rows.Count - 1
                TotalDctoBE = TotalDctoBE & ",0"
                TotalDctoBE_NULL = TotalDctoBE_NULL & ",0"
            Next

            ' The first branch's void list ends without closing the outer derived table. The
            ' closing ') AS FIN ORDER BY FECHA, TIPO, NUMERO' exists only in the second branch's
            ' tail, so the two fragments form valid SQL only when joined in the order used below.
            TotalDctoBE = TotalDctoBE & ", 0, U_FOLIO AS FOLIO, U_INDIC AS CLASIF, 0, '', '' " & _
                " FROM [@ZNUL1] " & vbCrLf & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE [@ZNUL1].U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                " WHERE ( U_TIPO = '6' OR U_TIPO = '7') AND (U_ORIG_DOC <> (Select top 1 U_Ind_Fcom FROM [@ZCON1]))"

            TotalDctoBE_NULL = TotalDctoBE_NULL & ", 0, U_FOLIO AS FOLIO, U_INDIC AS CLASIF, 0, '', '' " & _
                " FROM [@ZNUL1] " & vbCrLf & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE [@ZNUL1].U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                " WHERE (U_TIPO = '6' OR U_TIPO = '7') AND (U_ORIG_DOC <> 'C')) AS FIN ORDER BY FECHA, TIPO, NUMERO"

            ' Assembly order: header, tax columns, first tail, then the second branch (wsql_bol,
            ' the same tax columns, closing tail). TotalBoletas starts as Nothing, which
            ' concatenates as an empty string. TOP 100 PERCENT is what lets the view definition
            ' carry its ORDER BY.
            TotalBoletas = TotalBoletas & wsql_bol & sum_IVA & TotalDctoBE_NULL
            wsql = wsql_cab & sum_IVA & TotalDctoBE & TotalBoletas

            ' A DI API error in these calls is reported, and the remaining views are still
            ' attempted.
            Try
                ' Every section takes a new recordset from Eventos.diCnn, runs one EXEC, and
                ' passes the recordset to LiberarObjetos on both the success path and the catch
                ' path.
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' The complete view text travels as one string literal argument of the procedure,
                ' so every quote in it is doubled again here. Values escaped earlier, such as tax
                ' codes, end up with four quotes in the EXEC text.
                wsql = Replace(wsql, "'", "''")
                wsql = "EXEC SP_PROCEDIMIENTO_SQL '" & wsql & "'"
                oRss.DoQuery(wsql)
                Call LiberarObjetos(oRss)
            Catch exBol As Exception
                i = False
                MessageBox.Show("error en query Libro Boletas", " ", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                Call LiberarObjetos(oRss)
            End Try
        Else
            ' With no flagged sales codes the ticket view keeps its previous definition. i stays
            ' True, so this case alone never triggers the closing warning.
            System.Windows.Forms.MessageBox.Show("No Existen Códigos asociados a Ventas", "En @ZTAX1", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            Call LiberarObjetos(oRss)
        End If
        '--------------------------------------------------------------------------------------------------FIN LIBRO BOLETAS

        '--------------------------------------------------------------------------------------------------INICIO LIBRO BOLETAS RESUMEN
        strCamposSum = ""
        ' The null indicator is compared with CLASIF in the summary's WHERE, so summary groups
        ' never include ticket rows classified with it. ISNULL on CLASIF makes rows with no
        ' classification compare as text instead of being dropped by a NULL comparison.
        vlookIndic = Replace(obj_sql.GetINdicadorNulo(), "'", "''")
        strSuma = " CASE WHEN "
        ' Reads the column list of the Libro_Boletas view as the database holds it at this moment.
        ' If the ticket ALTER just failed, the summary is built from the previous ticket
        ' definition.
        dt_tax_aux = obj_sql.GetCamposTabla("LIBRO_BOLETAS", "")

        If dt_tax_aux.Rows.Count() <> 0 Then
            ' Skips the first eight entries of the list; in the ticket view's select list those
            ' positions are TIPO through DESCRIPCION. Each later column up to and including TOTAL
            ' is summed, and the loop stops at TOTAL, so FOLIO, CLASIF, DocEntry, SERIES and
            ' BODEGA are not aggregated. With one tax column IVA, this sums NETO, NO_AFECTO, IVA
            ' and TOTAL.
            For k = 8 To dt_tax_aux.Rows.Count() - 1
                Campo = dt_tax_aux.Rows(k).Item("Column_NAme").ToString

                strCamposSum = strCamposSum & " SUM(dbo.Libro_Boletas." & Campo & ") AS " & Campo & ","

                ' strSuma grows into a test that every summed column is zero, for example ' CASE
                ' WHEN SUM(NETO) = 0 AND SUM(NO_AFECTO) = 0 AND SUM(IVA) = 0 AND SUM(TOTAL) = 0'.
                ' AND is added only after columns other than TOTAL, so the condition ends cleanly
                ' when TOTAL is reached.
                strSuma = strSuma & " SUM(dbo.Libro_Boletas." & Campo & ") = 0 "
                If dt_tax_aux.Rows(k).Item("Column_NAme").ToString = "TOTAL" Then
                    Exit For
                End If
                strSuma = strSuma & " AND "
            Next
        End If

        ' A group whose sums are all zero, such as one made only of void records, is labelled '***
        ' N U L A ***'. Otherwise, a group whose lowest start equals its highest end, such as a
        ' single ticket 42 to 42, keeps MAX(DESCRIPCION). Any wider group reads 'Resumen Boletas'.
        strSuma = strSuma & " THEN  " & _
            "'*** N U L A ***' ELSE  CASE WHEN MIN(dbo.Libro_Boletas.RANGO_DESDE) = MAX(dbo.Libro_Boletas.RANGO_HASTA) THEN  MAX(DESCRIPCION) ELSE 'Resumen Boletas' END END AS DESCRIPCION, "

        ' The range columns fall back to NUMERO when a bound is 0. For example, bounds of 0 with
        ' NUMERO values 10 and 12 give 10 to 12, while ranges 100-150 and 151-200 give 100 to 200.
        ' RUT is a blank literal because one group can hold several documents.
        wsql_cab = "ALTER view dbo.Libro_Boletas_Resumen as SELECT  TOP 100 PERCENT   dbo.Libro_Boletas.TIPO AS TIPO, " & _
            "MAX(dbo.Libro_Boletas.DOCUM) AS DOCUM,  " & _
            "MAX(dbo.Libro_Boletas.NUMERO) AS NUMERO, " & _
            "CASE WHEN MIN(dbo.Libro_Boletas.RANGO_DESDE) = 0 THEN  MIN(dbo.Libro_Boletas.NUMERO) ELSE MIN(dbo.Libro_Boletas.RANGO_DESDE) END AS RANGO_DESDE,  " & _
            "CASE WHEN  MAX(dbo.Libro_Boletas.RANGO_HASTA) = 0 " & _
            " THEN  MAX(dbo.Libro_Boletas.NUMERO)  " & _
            "ELSE MAX(dbo.Libro_Boletas.RANGO_HASTA) End  AS RANGO_HASTA, " & _
            "dbo.Libro_Boletas.FECHA AS FECHA, ' ' AS RUT," & _
            strSuma & strCamposSum

        ' The GROUP BY below gives one summary row per date, TIPO, BODEGA, folio prefix,
        ' classification and series. Rows without a FOLIO never reach the summary.
        wsql_cab = wsql_cab & " dbo.Libro_Boletas.Bodega AS BODEGA, dbo.Libro_Boletas.FOLIO as FOLIO, dbo.Libro_Boletas.CLASIF as CLASIF, dbo.Libro_Boletas.Series as SERIES FROM " & _
            " dbo.Libro_Boletas "

        wsql_cab = wsql_cab & " WHERE dbo.Libro_Boletas.FOLIO IS NOT NULL AND ISNULL(dbo.Libro_Boletas.CLASIF,'') <> '" & vlookIndic & "' GROUP BY dbo.Libro_Boletas.FECHA, " & _
            "dbo.Libro_Boletas.TIPO, " & _
            "dbo.Libro_Boletas.bodega, " & _
            "dbo.Libro_Boletas.FOLIO, " & _
            " dbo.Libro_Boletas.CLASIF, " & _
            "dbo.Libro_Boletas.Series  " & _
            " ORDER BY  BODEGA, " & _
            " dbo.Libro_Boletas.TIPO, " & _
            " dbo.Libro_Boletas.FECHA, RANGO_DESDE, RANGO_HASTA  "

        ' The quotes here are doubled only once. The indicator was already doubled when read, so
        ' it is quadrupled in the EXEC text, the same nesting as the ticket view.
        wsql = wsql_cab
        wsql = Replace(wsql, "'", "''")

        ' Still tests the table read at 88. The summary reads its columns from the ticket view
        ' as it now stands.
        If (dt_tax_codes.Rows.Count() <> 0) Then
            Try
                consulta = "EXEC SP_PROCEDIMIENTO_SQL '" & wsql & "'"
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(consulta)
                Call LiberarObjetos(oRss)
            Catch exBolRes As Exception
                i = False
                MessageBox.Show("error en query Libro Boletas Resumen", " ", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                Call LiberarObjetos(oRss)
            End Try
        Else
            System.Windows.Forms.MessageBox.Show("No Existen Códigos asociados a Ventas", "En @ZTAX1", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            Call LiberarObjetos(oRss)
        End If
        '--------------------------------------------------------------------------------------------------FIN LIBRO BOLETAS RESUMEN

        sum_IVA = "" : sum_IVA_NC = "" : sum_IVA_Ter = "" : sum_IVA_Ant = ""
        ' Each book appends to these accumulators, so they are cleared before the next one starts.
        ' Without the reset, the ticket columns would be carried into the sales view.
        TotalGeneral = "" : TotalAnticipo = "" : TotalDctoBE = "" : w_tax_codes = ""
        tax_lname = ""
        consulta = Nothing

        '--------------------------------------------------------------------------------------------------INICIO LIBRO DE VENTAS
        If version > 800000 Then
            ' TIPO takes the first WHEN that matches. DN with a NULL indicator or one other than
            ' U_Ind_NDE gives '3'; any document with the U_Ind_BRV indicator gives '6'; DN with
            ' U_Ind_NDE gives '9'. Then IE gives '4', IX '5', IB '6', EB '7', and anything else
            ' '1'. Because the indicator test comes before the subtype tests, an IE document
            ' carrying U_Ind_BRV is '6', not '4'.
            wsql_cab = "ALTER VIEW Libro_Ventas AS SELECT TOP 100 PERCENT * FROM (SELECT A.* FROM" & _
            " (SELECT CASE WHEN docsubtype = 'DN' AND (INdicator IS NULL or INdicator <> (Select top 1 U_Ind_NDE FROM [@ZCON1])) " & _
            "THEN '3' ELSE CASE WHEN Indicator = (Select top 1 U_Ind_BRV FROM [@ZCON1])" & _
            " THEN '6' ELSE CASE WHEN docsubtype = 'DN' AND INdicator = (Select top 1 U_Ind_NDE FROM [@ZCON1]) " & _
            "THEN '9' ELSE CASE WHEN docsubtype = 'IE' THEN '4' ELSE CASE WHEN docsubtype = 'IX' " & _
            "THEN '5' ELSE CASE WHEN docsubtype = 'IB' THEN '6' ELSE CASE WHEN docsubtype = 'EB' " & _
            "THEN '7' ELSE '1' END END END END END END END AS TIPO, " & vbCrLf & _
            " docnum AS DOCUM, " & _
            "CASE WHEN folionum IS NULL THEN docnum ELSE folionum END AS NUMERO, " & _
            "taxdate AS FECHA, Lictradnum AS RUT, " & vbCrLf & _
            " CASE WHEN (docsubtype = 'IB' OR docsubtype = 'EB') AND (NumAtCard IS NOT NULL " & _
            " AND ISNUMERIC(NumAtCard) = 0) THEN NumATCard ELSE Cardname END AS DESCRIPCION, " & vbCrLf & _
            " CASE WHEN vatsum + wtsum = 0 THEN 0 ELSE (doctotal - vatsum + wtsum) END AS NETO,  " & _
            "CASE WHEN (vatsum + wtsum = 0) THEN Doctotal - vatsum " & _
            " ELSE (CASE WHEN (SELECT SUM(basesum) FROM INV4 " & vbCrLf & _
            " WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' " & vbCrLf & _
            " AND OBJECTTYPE = 13) IS NULL THEN 0 ELSE (SELECT SUM(basesum) FROM INV4 WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 " & _
            "AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 13) END) END AS [NO_AFECTO],"
        Else
            ' For IB and EB documents, a non-numeric NumAtCard replaces Cardname as DESCRIPCION,
            ' so '100-150' is shown but '1500' is not. NO_AFECTO is doctotal - vatsum for an
            ' untaxed document (500 stays 500). Otherwise it is the summed INV4.basesum of the
            ' exempt code, or 0 when the document has no such line.
            wsql_cab = "ALTER VIEW Libro_Ventas AS SELECT TOP 100 PERCENT * FROM (SELECT A.* FROM" & _
            " (SELECT CASE WHEN docsubtype = 'DN' AND (INdicator IS NULL or INdicator <> (Select top 1 U_Ind_NDE FROM [@ZCON1])) " & _
            "THEN '3' ELSE CASE WHEN Indicator = (Select top 1 U_Ind_BRV FROM [@ZCON1])" & _
            " THEN '6' ELSE CASE WHEN docsubtype = 'DN' AND INdicator = (Select top 1 U_Ind_NDE FROM [@ZCON1]) " & _
            "THEN '9' ELSE CASE WHEN docsubtype = 'IE' THEN '4' ELSE CASE WHEN docsubtype = 'IX' " & _
            "THEN '5' ELSE CASE WHEN docsubtype = 'IB' THEN '6' ELSE CASE WHEN docsubtype = 'EB' " & _
            "THEN '7' ELSE '1' END END END END END END END AS TIPO, " & vbCrLf & _
            " docnum AS DOCUM, " & _
            "CASE WHEN folionum IS NULL THEN docnum ELSE folionum END AS NUMERO, " & _
            "taxdate AS FECHA, Lictradnum AS RUT, " & vbCrLf & _
            " CASE WHEN (docsubtype = 'IB' OR docsubtype = 'EB') AND (NumAtCard IS NOT NULL " & _
            " AND ISNUMERIC(NumAtCard) = 0) THEN NumATCard ELSE Cardname END AS DESCRIPCION, " & vbCrLf & _
            " CASE WHEN vatsum + wtsum = 0 THEN 0 ELSE (doctotal - vatsum + wtsum) END AS NETO,  " & _
            "CASE WHEN (vatsum + wtsum = 0) THEN Doctotal - vatsum " & _
            " ELSE (CASE WHEN (SELECT SUM(basesum) FROM INV4 " & vbCrLf & _
            " WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' " & vbCrLf & _
            " AND OBJECTTYPE = 13) IS NULL THEN 0 ELSE (SELECT SUM(basesum) FROM INV4 WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 " & _
            "AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 13) END) END AS [NO_AFECTO],"
        End If

        ' Impuestos
        dt_tax_codes = obj_sql.GetTaxCodes("U_lv_fg = 'Y' ")

        ' The U_lv_fg list is fetched again. The invoice, ODPI and ORIN branches each loop over
        ' these same rows, so their tax columns line up by position. UNION matches columns by
        ' position, not by alias.
        If dt_tax_codes.Rows.Count() <> 0 Then
            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                ' Para Versiones menores a 9.0 No existe impuesto Exento
                If version < 800001 Then
                    ' The blanking lasts for the rest of this book, so every OSTA code takes the
                    ' plain ISNULL form. tch_IVAExe is restored from tch_IVAExeNo before the
                    ' system-currency book repeats the test.
                    tch_IVAExe = ""
                End If
                ' OSTA codes use the plain ISNULL sum when tch_IVAExe is empty. Otherwise they use
                ' a CASE that checks whether any INV4.basesum exists for the code before returning
                ' SUM(taxsum), and gives 0 when none does.
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        If tch_IVAExe = "" Then
                            sum_IVA = sum_IVA & vbCrLf & "/* Impuesto normal  */ " & vbCrLf & _
                                " ISNULL((SELECT SUM(taxsum) FROM INV4 WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 " & _
                                "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 13),0)  AS [" & tax_lname & "], "
                        Else
                            sum_IVA = sum_IVA & vbCrLf & "/* Impuesto exento  */ " & vbCrLf & " (CASE WHEN (SELECT SUM(basesum) " & _
                                "FROM INV4 WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 AND stacode = '" & tax_type & _
                                "' AND OBJECTTYPE = 13) IS NULL THEN 0 ELSE (SELECT SUM(taxsum)" & _
                                " FROM INV4 WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 AND stacode = '" & tax_type & _
                                "' AND OBJECTTYPE = 13) END) AS [" & tax_lname & "], "
                        End If
                    ' Withholding lines come from INV5, which links to the invoice through
                    ' AbsEntry instead of docentry and filters on OBJTYPE instead of OBJECTTYPE.
                    Case "OWHT"
                        sum_IVA = sum_IVA & vbCrLf & "/* Impuesto Retencion  */  " & vbCrLf & " ISNULL((SELECT SUM(WTAmnt) FROM INV5 " & _
                            "WHERE OINV.docentry = INV5.AbsEntry AND loginstanc = 0 AND WTcode = '" & tax_type & "' AND OBJTYPE = 13),0) AS [" & tax_lname & "], "
                    ' Any U_Type other than OSTA or OWHT is summed from INV4 like a normal tax, so
                    ' every flagged code yields exactly one column.
                    Case Else
                        sum_IVA = sum_IVA & vbCrLf & "/*  Otros Impuestos    */  " & vbCrLf & " ISNULL((SELECT SUM(taxsum) FROM INV4 WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 " & _
                            "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 13),0) AS [" & tax_lname & "], "
                End Select
            Next

            ' DocVinculados adds Series under the same test to the invoice, ODPI, ORIN and void
            ' branches alike, so the union keeps one width whichever way the flag is set.
            TotalGeneral = vbCrLf & " Doctotal AS TOTAL, FolioPref AS FOLIO, Indicator AS CLASIF, docdate AS FECHACON, DocEntry "
            If DocVinculados Then
                TotalGeneral = TotalGeneral & ", Series "
            End If
            ' The ODPI branch (labelled Facturas Anticipadas) maps subtypes like the invoice
            ' header. It has no U_Ind_BRV test, and it falls back to '8' instead of '1'. Its
            ' NO_AFECTO is doctotal - vatsum for untaxed documents and 0 otherwise, with no
            ' exempt-base lookup.
            TotalGeneral = TotalGeneral & " FROM OINV " & vbCrLf & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OINV.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                " /* Facturas Anticipadas */ " & vbCrLf & " UNION " & vbCrLf & _
                " SELECT  CASE WHEN docsubtype = 'DN' AND (INdicator IS NULL or INdicator <> (Select top 1 U_Ind_NDE FROM [@ZCON1])) " & _
                "THEN '3' ELSE CASE WHEN docsubtype = 'DN' AND INdicator = (Select top 1 U_Ind_NDE FROM [@ZCON1]) " & _
                "THEN '9' ELSE CASE WHEN docsubtype = 'IE' THEN '4' ELSE CASE WHEN docsubtype = 'IX' " & _
                "THEN '5' ELSE CASE WHEN docsubtype = 'IB' THEN '6' ELSE CASE WHEN docsubtype = 'EB' " & _
                "THEN '7' ELSE '8' END END END END END END AS TIPO, docnum AS DOCUM, " & _
                "CASE WHEN folionum IS NULL THEN docnum ELSE folionum END AS NUMERO,taxdate AS FECHA, Lictradnum AS RUT, " & _
                "CASE WHEN (docsubtype = 'IB' OR docsubtype = 'EB') AND (NumAtCard IS NOT NULL " & _
                " AND ISNUMERIC(NumAtCard) = 0)  THEN NumATCard  ELSE Cardname END AS DESCRIPCION," & vbCrLf & _
                " CASE WHEN vatsum + wtsum = 0 THEN 0 ELSE (doctotal - vatsum + wtsum) END AS NETO,  " & _
                "CASE WHEN (vatsum + wtsum = 0) THEN Doctotal - vatsum  ELSE 0 END AS [NO_AFECTO], "

            ' Same tax loop against DPI4 and DPI5 with object type 203. Its columns must keep the
            ' invoice order because the branches are matched by position.
            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        sum_IVA_Ant = sum_IVA_Ant & vbCrLf & _
                            "/*  Impuesto normal    */ " & vbCrLf & _
                            " ISNULL((SELECT SUM(taxsum) FROM DPI4 WHERE ODPI.docentry = DPI4.docentry AND loginstanc = 0" & _
                            " AND stacode = '" & tax_type & "' AND OBJECTTYPE = 203),0) AS [" & tax_lname & "], "
                    Case "OWHT"
                        sum_IVA_Ant = sum_IVA_Ant & vbCrLf & _
                            "/* Impuesto Retencion  */ " & vbCrLf & _
                            " ISNULL((SELECT SUM(WTAmnt) FROM DPI5 WHERE ODPI.docentry = DPI5.AbsEntry AND loginstanc = 0" & _
                            " AND WTcode = '" & tax_type & "' AND OBJTYPE = 203),0)  AS [" & tax_lname & "], "
                    Case Else
                        sum_IVA_Ant = sum_IVA_Ant & vbCrLf & _
                            "/*  Otros Impuestos    */ " & vbCrLf & _
                            " ISNULL((SELECT SUM(taxsum) FROM DPI4 WHERE ODPI.docentry = DPI4.docentry AND loginstanc = 0" & _
                            " AND stacode = '" & tax_type & "' AND OBJECTTYPE = 203),0)  AS [" & tax_lname & "], "
                End Select
            Next

            TotalAnticipo = vbCrLf & " Doctotal AS TOTAL, FolioPref AS FOLIO, Indicator AS CLASIF, docdate AS FECHACON, DocEntry "
            If DocVinculados Then
                TotalAnticipo = TotalAnticipo & ", Series "
            End If
            '---------************------------- Si son ANTICIPOS no tomar los posteados  ---------************-------------
            TotalAnticipo = TotalAnticipo & "FROM  ODPI " & vbCrLf & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE ODPI.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                " WHERE ODPI.Posted = 'Y' " & vbCrLf & _
                " /*  NOTAS DE CREDITO  */ " & vbCrLf & _
                " UNION " & vbCrLf & _
                " SELECT CASE WHEN (DOCTYPE = 'I' OR DOCTYPE = 'S') AND (INdicator IS NULL or INdicator " & _
                "<> (Select top 1 U_Ind_NCE FROM [@ZCON1])) THEN '2' ELSE CASE WHEN (DOCTYPE = 'I' OR DOCTYPE = 'S') " & _
                "AND (INdicator = (Select top 1 U_Ind_NCE FROM [@ZCON1]))THEN 'A'  ELSE '4' END END AS TIPO, " & _
                "docnum AS DOCUM, CASE WHEN folionum IS NULL THEN docnum ELSE folionum END AS NUMERO, " & _
                "Taxdate AS FECHA, Lictradnum AS RUT, Cardname AS DESCRIPCION, " & _
                " CASE WHEN vatsum = 0 then 0 ELSE ((doctotal - vatsum + wtsum) * - 1) END AS NETO, " & vbCrLf & _
                " (CASE WHEN (vatsum + wtsum = 0) THEN Doctotal - vatsum " & _
                " ELSE (CASE WHEN (SELECT SUM(basesum) FROM RIN4 " & vbCrLf & _
                " WHERE ORIN.docentry = RIN4.docentry AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' " & vbCrLf & _
                " AND OBJECTTYPE = 14) IS NULL THEN 0 ELSE (SELECT SUM(basesum) FROM RIN4 WHERE ORIN.docentry = RIN4.docentry " & vbCrLf & _
                " AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 14) END) END ) * -1  AS [NO_AFECTO]," & vbCrLf

            ' ORIN tax and withholding columns are negated, so summing a column over the view nets
            ' credits against invoices: 19 of tax on a credit note shows as -19.
            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        sum_IVA_NC = sum_IVA_NC & vbCrLf & "/*  Impuesto normal    */ " & vbCrLf & " (ISNULL((SELECT SUM(taxsum) FROM RIN4 " & _
                            "WHERE ORIN.docentry = RIN4.docentry " & _
                            "AND loginstanc = 0 AND stacode = '" & tax_type & "' AND OBJECTTYPE = 14),0) * -1 )  AS [" & tax_lname & "],"
                    Case "OWHT"
                        sum_IVA_NC = sum_IVA_NC & vbCrLf & "/* Impuesto Retencion  */ " & vbCrLf & " (ISNULL((SELECT SUM(WTAmnt) " & _
                            "FROM RIN5 WHERE ORIN.docentry = RIN5.AbsEntry " & _
                            "AND loginstanc = 0 AND WTcode  = '" & tax_type & "' AND OBJTYPE = 14),0) * -1) AS [" & tax_lname & "], "
                    Case Else
                        sum_IVA_NC = sum_IVA_NC & vbCrLf & "/*  Otros Impuestos    */ " & vbCrLf & " (ISNULL((SELECT SUM(taxsum) FROM RIN4 WHERE ORIN.docentry = RIN4.docentry " & _
                            "AND loginstanc = 0 " & _
                            "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 14),0) * -1) AS [" & tax_lname & "],"
                End Select
            Next

            ' TOTAL is the negated document total, so 119 becomes -119. The ') AS a' that follows
            ' closes the union of OINV, ODPI and ORIN rows. The void exclusion therefore covers
            ' all three at once, matching on TIPO, NUMERO, FOLIO and FECHA.
            TotalDctoBE = vbCrLf & " (doctotal * - 1) AS TOTAL,FolioPref AS FOLIO, Indicator AS CLASIF, docdate AS FECHACON, DocEntry "
            If DocVinculados Then
                TotalDctoBE = TotalDctoBE & ", Series "
            End If
            ' @ZNUL1 is joined to its own branch filter (ZB1A and ZB2A) before the ON that links
            ' it to the documents. Only void records that pass @ZBPL1 and @ZBPL2 can suppress a
            ' document.
            TotalDctoBE = TotalDctoBE & " FROM ORIN " & vbCrLf & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE ORIN.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                ") AS a LEFT JOIN [@ZNUL1] AS Z " & vbCrLf & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1A ON (CASE WHEN ISNULL(ZB1A.U_BPLId,(-1)) = (-1) THEN (-1) ELSE Z.U_BPLId END) = ISNULL(ZB1A.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2A ON ZB1A.U_BPLUsr = ZB2A.U_BPLUsr " & vbCrLf & _
                " ON A.TIPO = Z.U_TIPO And A.NUMERO = Z.U_NUMERO And A.FOLIO = Z.U_FOLIO " & vbCrLf & _
                " And  A.FECHA = Z.U_FECHA  " & vbCrLf & " WHERE  Z.U_NUMERO Is NULL " & _
                vbCrLf & " /*  NULOS */ " & vbCrLf & " UNION " & vbCrLf & " SELECT U_TIPO AS TIPO, U_DOCUM AS DOCUM, U_NUMERO AS NUMERO, " & _
                "U_FECHA AS FECHA, U_RUT AS RUT, U_DESCRIP AS DESCRIPCION, 0, 0"

            ' One zero per tax column, mirroring the three tax loops above, so the void rows match
            ' the documents' column count.
            For k = 0 To dt_tax_codes.Rows.Count() - 1
                TotalDctoBE = TotalDctoBE & ",0"
            Next

            ' Void rows carry their own folio, indicator and U_FECHA as FECHACON, with DocEntry 0
            ' and Series '0' when DocVinculados is set. Only records whose U_ORIG_DOC is not 'C'
            ' are listed here; the 'C' records are listed by the purchase books.
            TotalDctoBE = TotalDctoBE & ",0,U_FOLIO as FOLIO, U_INDIC AS CLASIF , U_FECHA AS FECHACON, 0 AS DocEntry "
            If DocVinculados Then
                TotalDctoBE = TotalDctoBE & ", '0' AS Series "
            End If
            TotalDctoBE = TotalDctoBE & " FROM [@ZNUL1] " & vbCrLf & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE [@ZNUL1].U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                " WHERE (U_ORIG_DOC <> 'C' )) AS FIN ORDER BY TIPO,FECHA,NUMERO"

            ' The fragments must join in exactly this order: header, invoice taxes and tail, ODPI
            ' taxes and tail, then ORIN taxes and tail. The last tail also holds the void section
            ' and closes FIN.
            wsql = wsql_cab & sum_IVA & TotalGeneral & sum_IVA_Ant & TotalAnticipo & sum_IVA_NC & TotalDctoBE

            wsql = Replace(wsql, "'", "''")
            Try
                consulta = "EXEC SP_PROCEDIMIENTO_SQL '" & wsql & "'"
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(consulta)
                Call LiberarObjetos(oRss)
            Catch ex As Exception
                MessageBox.Show("error en query Libro Ventas", " ", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                Call LiberarObjetos(oRss)
                i = False
            End Try
        Else
            ' With no flagged codes Libro_Ventas keeps its previous definition, and i is not
            ' cleared.
            MessageBox.Show("No Existen Códigos asociados a Libro de Ventas", "En ZTAX", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
        End If
        '--------------------------------------------------------------------------------------------------FIN LIBRO DE VENTAS

        sum_IVA = "" : sum_IVA_NC = "" : sum_IVA_Ter = "" : sum_IVA_Ant = ""
        TotalGeneral = "" : TotalAnticipo = "" : TotalDctoBE = "" : w_tax_codes = ""
        tax_lname = ""
        consulta = Nothing
        ' The previous book may have blanked tch_IVAExe for older servers. Restoring it lets the
        ' system-currency book make the same version decision afresh.
        tch_IVAExe = tch_IVAExeNo

        '--------------------------------------------------------------------------------------------------LIBRO DE VENTAS SISTEMA Y
        If version > 800000 Then
            ' System-currency variant: amounts come from DocTotalSy, VatSumSy, WTSumSC and
            ' BaseSumSys. Above 800000, NO_AFECTO uses the exempt-code base as in Libro_Ventas.
            ' Both variants map TIPO the same way.
            wsql_cab = vbCrLf & " /* ** FACTURAS, NDEBITO, FACT. EXPORTACION **  */ " & vbCrLf & "ALTER VIEW Libro_Ventas_SY AS SELECT TOP 100 PERCENT * FROM" & _
            " (SELECT A.* FROM (SELECT CASE WHEN docsubtype = 'DN' AND (INdicator IS NULL or INdicator <> (Select top 1 U_Ind_NDE FROM [@ZCON1])) " & _
            "THEN '3' ELSE CASE WHEN Indicator = (Select top 1 U_Ind_BRV FROM [@ZCON1])" & _
            " THEN '6' ELSE CASE WHEN docsubtype = 'DN' AND INdicator = (Select top 1 U_Ind_NDE FROM [@ZCON1]) " & _
            "THEN '9' ELSE CASE WHEN docsubtype = 'IE' THEN '4' ELSE CASE WHEN docsubtype = 'IX' " & _
            "THEN '5' ELSE CASE WHEN docsubtype = 'IB' THEN '6' ELSE CASE WHEN docsubtype = 'EB' " & _
            "THEN '7' ELSE '1' END END END END END END END AS TIPO, " & vbCrLf & _
            " docnum AS DOCUM, " & _
            "CASE WHEN folionum IS NULL THEN docnum ELSE folionum END AS NUMERO, " & _
            "taxdate AS FECHA, Lictradnum AS RUT, " & vbCrLf & _
            " CASE WHEN (docsubtype = 'IB' OR docsubtype = 'EB') AND (NumAtCard IS NOT NULL " & _
            " AND ISNUMERIC(NumAtCard) = 0) THEN NumATCard ELSE Cardname END AS DESCRIPCION, " & vbCrLf & _
            " CASE WHEN (VatSumSy + WTSumSC) = 0 THEN 0 ELSE (DocTotalSy - VatSumSy + WTSumSC) END AS NETO, " & _
            " CASE WHEN (VatSumSy + WTSumSC) = 0 THEN DocTotalSy - VatSumSy " & _
            " ELSE (CASE WHEN (SELECT SUM(BaseSumSys) FROM INV4 " & vbCrLf & _
            " WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' " & vbCrLf & _
            " AND OBJECTTYPE = 13) IS NULL THEN 0 ELSE (SELECT SUM(BaseSumSys) FROM INV4 WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 " & _
            "AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 13) END) END AS [NO_AFECTO],"
        Else
            ' Here NETO and NO_AFECTO test the local-currency vatsum and wtsum for zero, while the
            ' amounts they return are in system currency. NO_AFECTO is DoctotalSy - vatsumSy for
            ' untaxed documents and 0 otherwise.
            wsql_cab = vbCrLf & " /* ** FACTURAS, NDEBITO, FACT. ANTICIPO, FACT. EXPORTACION **  */ " & vbCrLf & "ALTER VIEW Libro_Ventas_SY AS SELECT TOP 100 PERCENT * FROM" & _
            " (SELECT A.* FROM (SELECT CASE WHEN docsubtype = 'DN' AND (INdicator IS NULL or INdicator <> (Select top 1 U_Ind_NDE FROM [@ZCON1])) " & _
            "THEN '3' ELSE CASE WHEN Indicator = (Select top 1 U_Ind_BRV FROM [@ZCON1])" & _
            " THEN '6' ELSE CASE WHEN docsubtype = 'DN' AND INdicator = (Select top 1 U_Ind_NDE FROM [@ZCON1]) " & _
            "THEN '9' ELSE CASE WHEN docsubtype = 'IE' THEN '4' ELSE CASE WHEN docsubtype = 'IX' " & _
            "THEN '5' ELSE CASE WHEN docsubtype = 'IB' THEN '6' ELSE CASE WHEN docsubtype = 'EB' " & _
            "THEN '7' ELSE '1' END END END END END END END AS TIPO, " & vbCrLf & _
            " docnum AS DOCUM, " & _
            "CASE WHEN folionum IS NULL THEN docnum ELSE folionum END AS NUMERO, " & _
            "taxdate AS FECHA, Lictradnum AS RUT, " & vbCrLf & _
            " CASE WHEN (docsubtype = 'IB' OR docsubtype = 'EB') AND (NumAtCard IS NOT NULL " & _
            " AND ISNUMERIC(NumAtCard) = 0) THEN NumATCard ELSE Cardname END AS DESCRIPCION, " & vbCrLf & _
            " CASE WHEN vatsum + wtsum = 0 THEN 0 ELSE (doctotalSy - VatSumSy + WTSumSC) END AS NETO, " & vbCrLf & _
            " CASE WHEN (vatsum + wtsum = 0) THEN DoctotalSy - vatsumSy " & _
            " ELSE 0 END AS [NO_AFECTO], "
        End If
        tch_IVAExe = tch_IVAExeNo
        ' The same U_lv_fg list is read once more. The invoice, ODPI and ORIN loops of this book
        ' iterate over it in the same order.
        dt_tax_codes = obj_sql.GetTaxCodes("U_lv_fg = 'Y' ")

        If dt_tax_codes.Rows.Count() <> 0 Then
            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                ' Para Versiones menores a 9.0 No existe impuesto Exento
                If version < 800001 Then
                    tch_IVAExe = ""
                End If
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        ' Same rule as the local-currency book: the CASE form is used unless the
                        ' version test has blanked tch_IVAExe. Here it reads BaseSumSys and
                        ' TaxSumSys.
                        If tch_IVAExe = "" Then
                            sum_IVA = sum_IVA & vbCrLf & "/* Impuesto normal */ " & vbCrLf & _
                                " ISNULL((SELECT SUM(taxsumSys) FROM INV4 WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 " & _
                                "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 13),0) AS [" & tax_lname & "], "
                        Else
                            sum_IVA = sum_IVA & vbCrLf & "/* Impuesto exento */ " & vbCrLf & " (CASE WHEN (SELECT SUM(BaseSumSys) " & _
                                "FROM INV4 WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 AND stacode = '" & tax_type & _
                                "' AND OBJECTTYPE = 13) IS NULL THEN 0 ELSE (SELECT SUM(TaxSumSys)" & _
                                " FROM INV4 WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 AND stacode = '" & tax_type & _
                                "' AND OBJECTTYPE = 13) END) AS [" & tax_lname & "], "
                        End If
                    ' Withholding columns sum INV5.WTAmntSc, the system-currency amount.
                    Case "OWHT"
                        sum_IVA = sum_IVA & vbCrLf & "/* Impuesto de Retencion */ " & vbCrLf & " ISNULL((SELECT SUM(WTAmntSc) FROM INV5 " & _
                            "WHERE OINV.docentry = INV5.AbsEntry AND loginstanc = 0 AND WTcode = '" & tax_type & "' AND OBJTYPE = 13),0) AS [" & tax_lname & "], "
                    Case Else
                        sum_IVA = sum_IVA & vbCrLf & "/* Otros Impuestos */ " & vbCrLf & " ISNULL((SELECT SUM(TaxSumSys) FROM INV4 WHERE OINV.docentry = INV4.docentry AND loginstanc = 0 " & _
                            "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 13),0)  AS [" & tax_lname & "], "
                End Select
            Next

            ' In this book TotalGeneral carries more than the invoice tail: it also holds the
            ' whole ODPI branch, including its tax columns and tail added below. TotalAnticipo
            ' then holds the ORIN header, so the variable roles differ from Libro_Ventas.
            TotalGeneral = vbCrLf & " Doctotalsy AS TOTAL, FolioPref AS FOLIO, Indicator AS CLASIF, docdate AS FECHACON, DocEntry "
            If DocVinculados Then
                TotalGeneral = TotalGeneral & ", Series "
            End If
            TotalGeneral = TotalGeneral & "FROM OINV " & vbCrLf & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OINV.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                " /*  *** FACTURAS ANTICIPADAS *** */" & vbCrLf & " UNION " & vbCrLf & _
                " SELECT  CASE WHEN docsubtype = 'DN' AND (INdicator IS NULL or INdicator <> " & _
                "(Select top 1 U_Ind_NDE FROM [@ZCON1])) THEN '3' ELSE CASE WHEN docsubtype = 'DN' AND INdicator = " & _
                "(Select top 1 U_Ind_NDE FROM [@ZCON1]) THEN '9' ELSE CASE WHEN docsubtype = 'IE' THEN '4' " & _
                "ELSE CASE WHEN docsubtype = 'IX' THEN '5' ELSE CASE WHEN docsubtype = 'IB' THEN '6' ELSE " & _
                "CASE WHEN docsubtype = 'EB' THEN '7' ELSE '8' END END END END END END AS TIPO, " & vbCrLf & _
                " docnum AS DOCUM, CASE WHEN folionum IS NULL THEN docnum ELSE folionum END AS NUMERO,taxdate AS FECHA, " & _
                "Lictradnum AS RUT, " & vbCrLf & " CASE WHEN (docsubtype = 'IB' OR docsubtype = 'EB') " & _
                "AND (NumAtCard IS NOT NULL  AND ISNUMERIC(NumAtCard) = 0)  THEN NumATCard  " & vbCrLf & _
                " ELSE Cardname END AS DESCRIPCION, " & vbCrLf & _
                " CASE WHEN vatsum + wtsum = 0 THEN 0 ELSE (doctotalSy - vatsumSy + WTSumSC) END AS NETO,  CASE WHEN (vatsum + " & _
                "wtsum = 0) THEN DoctotalSy - vatsumSy  ELSE 0 END AS [NO_AFECTO], "

            ' ODPI tax loop in system currency (DPI4 and DPI5, object type 203). Its result is
            ' appended into TotalGeneral next instead of standing as its own fragment.
            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        sum_IVA_Ant = sum_IVA_Ant & vbCrLf & "/* Impuesto normal    */ " & vbCrLf & _
                            " ISNULL((SELECT SUM(taxsumSys) FROM DPI4 WHERE ODPI.docentry = DPI4.docentry AND loginstanc = 0" & _
                            " AND stacode = '" & tax_type & "' AND OBJECTTYPE = 203),0)  AS [" & tax_lname & "], "
                    Case "OWHT"
                        sum_IVA_Ant = sum_IVA_Ant & vbCrLf & "/* Impuesto Retencion */ " & vbCrLf & " ISNULL((SELECT SUM(WTAmntSc)  FROM DPI5 " & _
                            "WHERE ODPI.docentry = DPI5.AbsEntry AND loginstanc = 0 AND  WTcode = '" & tax_type & "' AND OBJTYPE = 203),0)  AS [" & tax_lname & "], "
                    Case Else
                        sum_IVA_Ant = sum_IVA_Ant & vbCrLf & "/* Otros Impuestos    */ " & vbCrLf & _
                            " ISNULL((SELECT SUM(taxsumSys) FROM DPI4 WHERE ODPI.docentry = DPI4.docentry AND loginstanc = 0" & _
                            " AND stacode = '" & tax_type & "' AND OBJECTTYPE = 203),0) AS [" & tax_lname & "], "
                End Select
            Next

            ' Adds the ODPI tax columns, then TOTAL from DocTotalSy and the link columns. Series
            ' again depends on DocVinculados so that this branch stays as wide as the others.
            TotalGeneral = TotalGeneral & sum_IVA_Ant & vbCrLf & " DocTotalSy AS TOTAL, FolioPref AS FOLIO, Indicator AS CLASIF, docdate AS FECHACON, "
            TotalGeneral = TotalGeneral & "DocEntry "
            If DocVinculados Then
                TotalGeneral = TotalGeneral & ", Series "
            End If
            '---------************------------- Si son Anticipos no tomar los posteados  ---------************-------------
            TotalGeneral = TotalGeneral & " FROM  ODPI " & vbCrLf & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE ODPI.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                " WHERE ODPI.Posted = 'Y'  "

            '-------------------------------------------------- NOTAS DE CREDITO
            TotalAnticipo = vbCrLf & " /*   ** NOTAS DE CREDITO **  */ " & vbCrLf & " UNION " & vbCrLf & _
                " SELECT CASE WHEN (DOCTYPE = 'I' OR DOCTYPE = 'S') AND (INdicator IS NULL or INdicator " & _
                "<> (Select top 1 U_Ind_NCE FROM [@ZCON1])) THEN '2' ELSE CASE WHEN (DOCTYPE = 'I' OR DOCTYPE = 'S') " & _
                "AND (INdicator = (Select top 1 U_Ind_NCE FROM [@ZCON1]))THEN 'A'  ELSE '4' END END AS TIPO, " & vbCrLf & _
                " docnum AS DOCUM, CASE WHEN folionum IS NULL THEN docnum ELSE folionum END AS NUMERO, Taxdate AS FECHA, " & _
                "Lictradnum AS RUT, Cardname AS DESCRIPCION, " & vbCrLf & _
                " CASE WHEN vatsumSy = 0 then 0 ELSE ((doctotalSy - vatsumSy + WTSumSC ) * - 1) END AS NETO,  " & _
                "(CASE WHEN (vatsum + wtsum = 0) THEN doctotalSy - vatsumSy " & _
                "ELSE (CASE WHEN (SELECT SUM(basesumSys) FROM RIN4 " & vbCrLf & _
                " WHERE ORIN.docentry = RIN4.docentry AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' " & vbCrLf & _
                " AND OBJECTTYPE = 14) IS NULL THEN 0 ELSE (SELECT SUM(basesumSys) FROM RIN4 WHERE ORIN.docentry = RIN4.docentry " & vbCrLf & _
                " AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 14) END) END ) * -1  AS [NO_AFECTO]," & vbCrLf

            ' ORIN columns in system currency, all negated. NETO is 0 when vatsumSy is 0,
            ' otherwise -(doctotalSy - vatsumSy + WTSumSC).
            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        sum_IVA_NC = sum_IVA_NC & vbCrLf & "/* Impuesto normal    */ " & vbCrLf & " (ISNULL((SELECT SUM(TaxSumSys) FROM RIN4 " & _
                            "WHERE ORIN.docentry = RIN4.docentry AND loginstanc = 0 AND stacode = '" & tax_type & "' AND OBJECTTYPE = 14),0) * -1) AS [" & tax_lname & "],"
                    Case "OWHT"
                        sum_IVA_NC = sum_IVA_NC & vbCrLf & "/* Impuesto Retencion */ " & vbCrLf & " (ISNULL((SELECT SUM(WTAmntSc) FROM RIN5 " & _
                            "WHERE ORIN.docentry =  RIN5.AbsEntry AND loginstanc = 0 " & _
                            "AND WTcode  = '" & tax_type & "' AND OBJTYPE = 14),0) * -1) AS [" & tax_lname & "], "
                    Case Else
                        sum_IVA_NC = sum_IVA_NC & vbCrLf & "/* Otros Impuestos    */ " & vbCrLf & " (ISNULL((SELECT SUM(TaxSumSys) FROM RIN4 WHERE ORIN.docentry = RIN4.docentry " & _
                            "AND loginstanc = 0 " & _
                            "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 14),0) * -1) AS [" & tax_lname & "],"
                End Select
            Next

            ' TOTAL is the negated DocTotalSy. The ') As a' and the void exclusion keyed on TIPO,
            ' NUMERO, FOLIO and FECHA work as in Libro_Ventas.
            TotalDctoBE = vbCrLf & " (doctotalsy * - 1) AS TOTAL,FolioPref AS FOLIO, Indicator AS CLASIF, docdate AS FECHACON, DocEntry "
            If DocVinculados Then
                TotalDctoBE = TotalDctoBE & ", Series "
            End If
            TotalDctoBE = TotalDctoBE & " From ORIN " & vbCrLf & _
                " LEFT Join (Select U_BPLId, U_BPLUsr From [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE ORIN.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) Join (Select U_BPLUsr From [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                ") As a LEFT Join [@ZNUL1] As Z " & vbCrLf & _
                " LEFT Join (Select U_BPLId, U_BPLUsr From [@ZBPL1]) ZB1A ON (CASE WHEN ISNULL(ZB1A.U_BPLId,(-1)) = (-1) THEN (-1) ELSE Z.U_BPLId END) = ISNULL(ZB1A.U_BPLId,(-1)) Join (Select U_BPLUsr From [@ZBPL2]) ZB2A ON ZB1A.U_BPLUsr = ZB2A.U_BPLUsr " & vbCrLf & _
                " ON A.TIPO = Z.U_TIPO And A.NUMERO = Z.U_NUMERO And A.FOLIO = Z.U_FOLIO " & vbCrLf & _
                " And  A.FECHA = Z.U_FECHA  " & vbCrLf & _
                " Where Z.U_NUMERO Is NULL " & vbCrLf

            ' Void records enter with zero NETO and NO_AFECTO, one zero per tax column from the
            ' loop below, and a zero TOTAL.
            TotalDctoBE = TotalDctoBE & vbCrLf & " /* *** DOCUMENTOS NULOS *** */ " & vbCrLf & " UNION " & vbCrLf & " Select U_TIPO As TIPO, U_DOCUM As DOCUM, U_NUMERO As NUMERO, " & _
                "U_FECHA As FECHA, U_RUT As RUT, U_DESCRIP As DESCRIPCION, 0, 0"

            For k = 0 To dt_tax_codes.Rows.Count() - 1
                TotalDctoBE = TotalDctoBE & ",0"
            Next

            TotalDctoBE = TotalDctoBE & ",0,U_FOLIO As FOLIO, U_INDIC As CLASIF , U_FECHA As FECHACON, 0 As DocEntry "
            If DocVinculados Then
                TotalDctoBE = TotalDctoBE & ", '0' AS Series "
            End If
            TotalDctoBE = TotalDctoBE & " FROM [@ZNUL1] " & vbCrLf & _
                " LEFT JOIN (Select U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 On (Case When ISNULL(ZB1.U_BPLId,(-1)) = (-1) Then (-1) Else [@ZNUL1].U_BPLId End) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (Select U_BPLUsr FROM [@ZBPL2]) ZB2 On ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                " WHERE (U_ORIG_DOC <> 'C' )) AS FIN ORDER BY TIPO,FECHA,NUMERO"

            ' Join order for this book: header, invoice taxes, TotalGeneral (invoice tail plus the
            ' full ODPI branch), ORIN header, ORIN taxes, then ORIN tail with the void section.
            wsql = wsql_cab & sum_IVA & TotalGeneral & TotalAnticipo & sum_IVA_NC & TotalDctoBE

            wsql = Replace(wsql, "'", "''")
            Try
                consulta = "EXEC SP_PROCEDIMIENTO_SQL '" & wsql & "'"
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(consulta)
                Call LiberarObjetos(oRss)
            Catch ex As Exception
                i = False
                MessageBox.Show("error en query Libro Ventas", " ", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                Call LiberarObjetos(oRss)
            End Try
        Else
            ' With no flagged codes Libro_Ventas_SY keeps its previous definition, and i is not
            ' cleared.
            MessageBox.Show("No Existen Códigos asociados a Libro de Ventas", "En ZTAX", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
        End If

        'CREACIÓN DE LA VISTA LIBRO COMPRAS
        sum_IVA_AntTer = "" : strTerceros = "" : wsql_cab = ""
        ' The purchase book rebuilds its total fragments (w_val_docsum, w_val_docsumNT,
        ' w_val_AntTer, v_imp_Fg1) only when a branch has codes of the matching type. Clearing
        ' them here keeps a branch from picking up text left by an earlier branch.
        sum_IVA = "" : sum_IVA_NC = "" : sum_IVA_Ter = "" : sum_IVA_Ant = ""
        TotalGeneral = "" : TotalAnticipo = "" : TotalDctoBE = "" : w_tax_codes = ""
        w_tax_sumat = "" : TotalNeto = ""
        w_val_docsum = "" : strAnticipo = "" : w_val_docsumNT = "" : strNotasCredito = ""
        w_val_AntTer = "" : strAntTerceros = "" : v_imp_Fg1 = "" : strCeros = "" : strNulosFin = ""

        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '           FACTURAS, N. DEBITO, FACT. ANTICIPO, FACT. A TERCEROS Y CANCELADOS (NO FORMAN PARTE DEL TOTAL)
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        wsql = "ALTER VIEW Libro_Compras as SELECT TOP 100 PERCENT *, case when tipo=5 then NUMERO else 0 end as DUMMY FROM " & vbCrLf & _
            " ( SELECT A.* FROM ( " & vbCrLf & " /* FACTURAS */ " & vbCrLf & _
            " SELECT CASE WHEN Indicator = (SELECT TOP 1 ISNULL(U_Ind_Ndeb,' ') " & vbCrLf & _
            " FROM [@ZCON1]) THEN '3' ELSE CASE WHEN Indicator = (SELECT TOP 1 ISNULL(U_Ind_Fcom,' ') FROM [@ZCON1]) THEN '5' ELSE '1' END END AS TIPO, " & vbCrLf & _
            " Docnum AS DOCUM, " & vbCrLf & _
            " CASE WHEN OPCH.Indicator= (SELECT TOP 1 ISNULL(U_Indic_Di,' ') " & vbCrLf & _
            " FROM [@ZCON1]) AND ISNULL(OPCH.U_NUMFACT,'') <> ''  THEN  right(replicate('', 25)+convert(varchar(25),OPCH.U_NUMFACT), 25)  " & _
            "Else right(replicate('', 25)+convert(varchar(25),isnull(FolioNum,DocNum)), 25) END AS NUMERO,  Taxdate AS FECHA, Lictradnum AS RUT, " & vbCrLf & _
            " Cardname AS DESCRIPCION,  ( (SELECT isnull(SUM(LineTotal),0) from PCH1 WHERE PCH1.DocEntry = OPCH.DocEntry And ISNULL(PCH1.TaxOnly, 'N') = 'N') - DiscSum - DpmAmnt + TotalExpns)  AS NETO,  " & vbCrLf & _
            "( (ISNULL((SELECT SUM(BaseSum) FROM PCH4 WHERE  OPCH.docentry = PCH4.docentry AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 18),0)))  [NO_AFECTO], "

        ' In the header just built, TIPO is '3' when Indicator equals U_Ind_Ndeb, '5' for
        ' U_Ind_Fcom, otherwise '1'. NUMERO is U_NUMFACT for the U_Indic_Di indicator when it is
        ' filled, else FolioNum or DocNum, as varchar. NETO is the non-TaxOnly line total -
        ' DiscSum - DpmAmnt + TotalExpns, e.g. 1000 - 50 - 100 + 20 = 870. DUMMY repeats NUMERO
        ' for type 5, so ORDER BY TIPO, DUMMY orders those rows by number before date.
        consulta = Nothing
        dt_tax_codes = Nothing
        ' Purchase books use codes flagged U_lc_fg. This single read is reused by every purchase
        ' branch, so all branch loops see the same rows in the same order.
        dt_tax_codes = obj_sql.GetTaxCodes("U_lc_fg = 'Y' ")
        w_tax_RX = ""
        w_tax_itx = ""

        If dt_tax_codes.Rows.Count() <> 0 Then
            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                ' Non-withholding codes are collected in w_tax_RX and OWHT codes in w_tax_itx;
                ' these two lists feed the TOTAL expression. w_tax_codes receives every code and
                ' decides which documents enter the book. Each element is quoted, as in
                ' 'IVA','RET',.
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        sum_IVA = sum_IVA & vbCrLf & _
                            " (ISNULL((SELECT SUM(taxsum) FROM PCH4 WHERE  OPCH.docentry = PCH4.docentry AND loginstanc = 0 " & _
                            "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 18),0)) AS [" & tax_lname & "],"
                        w_tax_RX = w_tax_RX & "'" & tax_type & "',"
                    Case "OWHT"
                        sum_IVA = sum_IVA & vbCrLf & _
                            " (ISNULL((SELECT SUM(Wtamnt) FROM PCH5 WHERE  OPCH.docentry = PCH5.AbsEntry " & _
                            "AND loginstanc = 0 AND Wtcode = '" & tax_type & "' AND OBJTYPE = 18),0))  AS [" & tax_lname & "], "
                        w_tax_itx = w_tax_itx & "'" & tax_type & "',"
                    Case Else
                        sum_IVA = sum_IVA & vbCrLf & _
                            " (ISNULL((SELECT SUM(taxsum) FROM PCH4 WHERE  OPCH.docentry = PCH4.docentry AND loginstanc = 0 " & _
                            "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 18),0)) AS [" & tax_lname & "],"
                        w_tax_RX = w_tax_RX & "'" & tax_type & "',"
                End Select
                w_tax_codes = w_tax_codes & "'" & tax_type & "',"
                w_tax_sumat = w_tax_sumat & "+ "
            Next
            ' Drops the trailing comma, so 'IVA','RET', becomes 'IVA','RET'. The list cannot be
            ' empty here, because the loop ran at least once.
            w_tax_codes = w_tax_codes.Remove(w_tax_codes.Length - 1, 1)
            w_tax_sumat = w_tax_sumat.Remove(w_tax_sumat.Length - 2, 1)

            ' When any non-withholding code exists, w_tax_sumat is replaced by a single PCH4 sum
            ' over all of them. Withholding codes are then subtracted as one PCH5 sum over
            ' w_tax_itx.
            If w_tax_RX <> "" Then
                w_tax_RX = w_tax_RX.Remove(w_tax_RX.Length - 1, 1)
                w_tax_sumat = vbCrLf & " (ISNULL((SELECT SUM(taxsum) FROM PCH4 WHERE  OPCH.docentry = PCH4.DocEntry AND loginstanc = 0 AND OBJECTTYPE = 18 " & _
                    "AND stacode IN ( " & w_tax_RX & " )),0)) "
            End If

            If w_tax_itx <> "" Then
                w_tax_itx = w_tax_itx.Remove(w_tax_itx.Length - 1, 1)
                w_tax_sumat = w_tax_sumat & " +  ( (ISNULL((SELECT SUM(Wtamnt) FROM PCH5 WHERE  OPCH.docentry = PCH5.AbsEntry " & _
                    "AND loginstanc = 0 AND OBJTYPE = 18 AND Wtcode IN ( " & w_tax_itx & " )),0) * -1 )) "
            End If

            TotalNeto = " ( (SELECT isnull(SUM(LineTotal),0) from PCH1 WHERE PCH1.DocEntry = OPCH.DocEntry and isnull(PCH1.TaxOnly, 'N') = 'N') -   DiscSum " & _
                " - DpmAmnt  +  TotalExpns + rounddif + " & w_tax_sumat & " )"

            ' An invoice enters this branch when its subtype is not DM and it has a PCH4 line with
            ' a listed code. It must also have no PCH5 row, or a PCH5 row with zero taxable and
            ' zero withheld amount. An invoice with real withholding under a listed code is
            ' reported in the third-party branch instead.
            strFacturas = wsql & sum_IVA & vbCrLf & TotalNeto & "  AS TOTAL,  " & vbCrLf & _
                " docdate AS FECHACON, Indicator AS CLASIF, DocEntry FROM OPCH " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OPCH.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                " where OPCH.docentry in (SELECT DISTINCT docENTRY FROM PCH4 left join  PCH5 on absentry = docentry where " & _
                "DocSubType <> 'DM' and PCH4.stacode IN (" & w_tax_codes & ") AND (PCH5.absentry IS NULL OR (PCH5.absentry IS NOT NULL AND PCH5.TaxbleAmnt = 0 AND PCH5.WTAmnt = 0)))" & _
                vbCrLf & " /* FIN FACTURAS */ " & vbCrLf

            ' Debit notes are always TIPO '3'. Their NETO has no DpmAmnt term, while their TOTAL
            ' reuses the invoice TotalNeto built above.
            wsql = vbCrLf & " /* NOTA DEBITO */ " & vbCrLf & " UNION SELECT '3' AS TIPO, docnum AS DOCUM,  CASE WHEN folionum Is NULL " & _
                " THEN   right(replicate('', 25)+convert(varchar(25),docnum), 25)  Else  Right(replicate('', 25)+convert(varchar(25),folionum), 25) END AS NUMERO," & _
                "   Taxdate AS FECHA,  Lictradnum AS RUT, Cardname AS DESCRIPCION," & vbCrLf & _
                " ( (SELECT isnull(SUM(LineTotal),0) from PCH1 WHERE PCH1.DocEntry = OPCH.DocEntry " & _
                "And isnull(PCH1.TaxOnly, 'N') = 'N') - DiscSum  + TotalExpns )  AS NETO, " & vbCrLf & _
                " ( (ISNULL((SELECT SUM(BaseSum) FROM PCH4 WHERE  OPCH.docentry = PCH4.docentry AND loginstanc = 0 " & _
                "AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 18),0))) [NO_AFECTO], " & vbCrLf

            ' Debit notes need DocSubType DM and a listed PCH4 code. They must have no PCH5 row or
            ' one with zero taxable amount; unlike invoices, the withheld amount is not tested.
            strNDebito = wsql & sum_IVA & vbCrLf & TotalNeto & "  AS TOTAL, docdate AS FECHACON, Indicator AS CLASIF, DocEntry FROM OPCH " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OPCH.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                "where DocSubType = 'DM' AND OPCH.docentry in (SELECT DISTINCT docENTRY FROM PCH4 left join  PCH5 on absentry = docentry where " & _
                " PCH4.stacode IN (" & w_tax_codes & ") AND (PCH5.absentry IS NULL OR (PCH5.absentry IS NOT NULL AND PCH5.TaxbleAmnt = 0)))" & _
                vbCrLf & " /* FIN NDEBITOS */ " & vbCrLf

            w_tax_RX = ""
            w_tax_itx = ""

            ' ODPO branch (labelled FACTURAS DE ANTICIPO): TIPO is '3' for DN subtype, else '6'.
            ' NETO is the non-TaxOnly line total - DiscSum + TotalExpns.
            wsql = vbCrLf & " UNION " & vbCrLf & _
                "  /* FACTURAS DE ANTICIPO */ " & vbCrLf & _
                "  SELECT CASE WHEN docsubtype = 'DN' THEN '3' ELSE '6' END AS TIPO, docnum AS DOCUM,  CASE WHEN folionum Is NULL " & _
                " THEN   right(replicate('', 25)+convert(varchar(25),docnum), 25)  Else  Right(replicate('', 25)+convert(varchar(25),folionum), 25) END AS NUMERO," & _
                "  Taxdate AS FECHA, Lictradnum AS RUT, Cardname AS DESCRIPCION," & vbCrLf & _
                "( (SELECT isnull(SUM(LineTotal),0) from DPO1 WHERE DPO1.DocEntry = ODPO.DocEntry " & _
                "And Isnull(DPO1.TaxOnly, 'N') = 'N') - DiscSum  + TotalExpns)  AS NETO, " & vbCrLf & _
                "( (ISNULL((SELECT SUM(BaseSum) FROM DPO4 WHERE  ODPO.docentry = DPO4.docentry " & _
                "AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 204),0)))   [NO_AFECTO], " & vbCrLf

            w_tax_RX = ""
            w_tax_itx = ""

            ' Only OSTA and OWHT codes add a column in this loop. The withholding columns are
            ' negated here, so 50 withheld shows as -50.
            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        sum_IVA_Ant = sum_IVA_Ant & vbCrLf & _
                            " ISNULL((SELECT SUM(taxsum) FROM DPO4 WHERE ODPO.docentry = DPO4.docentry AND loginstanc = 0 " & _
                            "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 204),0) AS [" & tax_lname & "], "
                        w_tax_RX = w_tax_RX & "'" & tax_type & "',"
                    Case "OWHT"
                        sum_IVA_Ant = sum_IVA_Ant & vbCrLf & _
                            " (ISNULL((SELECT SUM(Wtamnt) FROM DPO5 WHERE ODPO.docentry = DPO5.AbsEntry AND loginstanc = 0 " & _
                            "AND Wtcode = '" & tax_type & "' AND OBJTYPE = 204),0) * -1 ) AS [" & tax_lname & "], "
                        w_tax_itx = w_tax_itx & "'" & tax_type & "',"
                End Select
            Next

            ' The ODPO total part is a single DPO4 tax sum over the collected codes plus the
            ' negated DPO5 withholding sum.
            If w_tax_RX <> "" Then
                w_tax_RX = w_tax_RX.Remove(w_tax_RX.Length - 1, 1)
                w_val_docsum = vbCrLf & " (ISNULL((SELECT SUM(taxsum) FROM DPO4 WHERE ODPO.docentry = DPO4.docentry AND loginstanc = 0 " & _
                    "AND OBJECTTYPE = 204 AND stacode IN ( " & w_tax_RX & " )),0)) "
            End If

            If w_tax_itx <> "" Then
                w_tax_itx = w_tax_itx.Remove(w_tax_itx.Length - 1, 1)
                w_val_docsum = w_val_docsum & " +  ((ISNULL((SELECT SUM(Wtamnt) FROM DPO5 WHERE ODPO.docentry = DPO5.AbsEntry " & _
                    "AND OBJTYPE = 204 AND loginstanc = 0 AND Wtcode IN ( " & w_tax_itx & " )),0) * -1 )) "
            End If

            TotalNeto = "( (SELECT isnull(SUM(LineTotal),0) from DPO1 WHERE DPO1.DocEntry = ODPO.DocEntry and isnull(DPO1.TaxOnly, 'N')= 'N') - " & _
                "  DiscSum + TotalExpns + rounddif + " & vbCrLf & " " & w_val_docsum

            ' Only posted down payments (Posted = 'Y') with a listed DPO4 code, and no DPO5 row or
            ' one with zero taxable amount.
            strAnticipo = wsql & sum_IVA_Ant & TotalNeto & " ) TOTAL,  docdate AS FECHACON, Indicator AS CLASIF, DocEntry FROM ODPO " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE ODPO.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & _
                " WHERE ODPO.Posted = 'Y' AND ODPO.docentry IN (SELECT DISTINCT docENTRY FROM DPO4 LEFT JOIN DPO5 ON " & _
                "absentry = docentry WHERE DPO4.stacode IN (" & w_tax_codes & ") AND " & _
                "(DPO5.absentry IS NULL OR (DPO5.absentry IS NOT NULL AND DPO5.TaxbleAmnt = 0)))" & _
                "    /* FIN FACTURAS DE ANTICIPO */ " & vbCrLf

            'Inicio Notas de credito
            wsql = vbCrLf & "  /* NOTAS DE CREDITO */ " & vbCrLf & " UNION " & vbCrLf & _
                "  SELECT CASE WHEN DOCTYPE = 'I' OR DOCTYPE = 'S' THEN '2' ELSE '4' END AS TIPO,  docnum AS DOCUM, " & vbCrLf & _
                " CASE WHEN folionum Is NULL " & _
                " THEN   right(replicate('', 25)+convert(varchar(25),docnum), 25)  Else  Right(replicate('', 25)+convert(varchar(25),folionum), 25) END AS NUMERO," & _
                "  Taxdate AS FECHA, Lictradnum AS RUT, Cardname AS DESCRIPCION, " & vbCrLf & _
                "( ((SELECT isnull(SUM(LineTotal),0) from RPC1 WHERE RPC1.DocEntry = ORPC.DocEntry " & _
                "And isnull(RPC1.TaxOnly, 'N') = 'N') - DiscSum  + TotalExpns) * -1 )  AS NETO, " & vbCrLf & _
                "  ( ( (ISNULL((SELECT SUM(BaseSum) FROM RPC4 WHERE  ORPC.docentry = RPC4.docentry " & _
                "AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 19),0))) * -1 )   [NO_AFECTO], "

            ' Counts every flagged code, whatever its type. The void section later writes
            ' NumImp_fg + 1 zeros: one per tax column plus one for TOTAL.
            NumImp_fg = 0
            w_tax_RX = ""
            w_tax_itx = ""

            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                NumImp_fg = NumImp_fg + 1

                ' Both ORPC tax and withholding columns are negated, so a credit note offsets
                ' invoice columns when the view is summed.
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        sum_IVA_NC = sum_IVA_NC & vbCrLf & _
                            " (ISNULL((SELECT  SUM(taxsum) FROM RPC4 WHERE ORPC.docentry = RPC4.docentry AND loginstanc = 0 " & _
                            "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 19),0)  * -1) AS [" & tax_lname & "], "
                        w_tax_RX = w_tax_RX & "'" & tax_type & "',"
                    Case "OWHT"
                        sum_IVA_NC = sum_IVA_NC & vbCrLf & _
                            " (ISNULL((SELECT  SUM(Wtamnt) FROM RPC5 WHERE  ORPC.docentry = RPC5.AbsEntry " & _
                            "AND loginstanc = 0 AND Wtcode = '" & tax_type & "' AND OBJTYPE = 19),0)  * -1)   AS [" & tax_lname & "], "
                        w_tax_itx = w_tax_itx & "'" & tax_type & "',"
                End Select
            Next

            ' Inside the ORPC total, taxes are added and withholdings subtracted before the whole
            ' expression is negated by the closing fragment.
            If w_tax_RX <> "" Then
                w_tax_RX = w_tax_RX.Remove(w_tax_RX.Length - 1, 1)
                w_val_docsumNT = vbCrLf & _
                    " (ISNULL((SELECT SUM(taxsum) FROM RPC4 WHERE ORPC.docentry = RPC4.docentry  AND loginstanc = 0 " & _
                    "AND OBJECTTYPE = 19 AND stacode IN ( " & w_tax_RX & " )),0))  "
            End If

            If w_tax_itx <> "" Then
                w_tax_itx = w_tax_itx.Remove(w_tax_itx.Length - 1, 1)
                w_val_docsumNT = w_val_docsumNT & " -  (ISNULL((SELECT SUM(Wtamnt) FROM RPC5 WHERE  ORPC.docentry = RPC5.AbsEntry " & _
                    "AND OBJTYPE = 19 AND loginstanc = 0 AND Wtcode IN ( " & w_tax_itx & " )),0))   "
            End If

            TotalNeto = " ((((SELECT isnull(SUM(LineTotal),0) from RPC1 WHERE RPC1.DocEntry = ORPC.DocEntry " & _
                "and isnull(RPC1.TaxOnly, 'N') = 'N') -   DiscSum)" & _
                " + RoundDif +  TotalExpns  ) + " & vbCrLf & " " & w_val_docsumNT & " "

            ' The OR sits outside the code test, so an ORPC document with no RPC5 row, or one with
            ' zero taxable amount, qualifies whatever its RPC4 codes are. The listed-code test
            ' applies only to documents with withholding.
            strNotasCredito = wsql & sum_IVA_NC & TotalNeto & ") * -1 AS TOTAL, " & vbCrLf & _
                "  docdate AS FECHACON, Indicator AS CLASIF, DocEntry FROM ORPC " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE ORPC.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & _
                " where ORPC.docentry in (SELECT DISTINCT docENTRY FROM RPC4 left join  RPC5 on absentry " & _
                "= docentry where  (RPC4.stacode IN (" & w_tax_codes & ") AND " & _
                " RPC5.wtcode IN (" & w_tax_codes & ")) OR (RPC5.AbsEntry IS NULL OR (RPC5.Absentry IS NOT NULL AND RPC5.TaxbleAmnt = 0)))" & _
                vbCrLf & " /* FIN NOTAS DE CREDITO */ "
            'Fin Notas de Credito

            wsql = "  /* FACTURAS A TERCEROS DE ANTICIPOS */ " & vbCrLf & " UNION " & vbCrLf & _
                " SELECT '5' AS TIPO, docnum AS DOCUM,  CASE WHEN folionum Is NULL " & _
                " THEN   right(replicate('', 25)+convert(varchar(25),docnum), 25)  Else  Right(replicate('', 25)+convert(varchar(25),folionum), 25) END AS NUMERO," & _
                "  Taxdate AS FECHA, Lictradnum AS RUT, Cardname AS DESCRIPCION, " & vbCrLf & _
                "( (SELECT isnull(SUM(LineTotal),0) from DPO1 WHERE DPO1.DocEntry = ODPO.DocEntry " & _
                "And isnull(DPO1.TaxOnly, 'N')= 'N') - DiscSum  + TotalExpns)  AS NETO," & vbCrLf & _
                "   ( (ISNULL((SELECT SUM(BaseSum) FROM DPO4 WHERE  ODPO.docentry = DPO4.docentry " & _
                "AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 204),0)))  [NO_AFECTO], " & vbCrLf

            ' Third-party ODPO branch (TIPO '5'). It is built like the ordinary ODPO branch but
            ' selects documents that do have a listed withholding code.
            w_tax_RX = ""
            w_tax_itx = ""

            ' Unlike the ordinary ODPO branch, withholding columns here stay positive, while TOTAL
            ' still subtracts them. Base 1000, tax 190 and 190 withheld give TOTAL 1000.
            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        sum_IVA_AntTer = sum_IVA_AntTer & vbCrLf & " ISNULL((SELECT SUM(taxsum) FROM DPO4 WHERE ODPO.docentry = DPO4.docentry " & _
                            "AND loginstanc = 0 AND stacode = '" & tax_type & "' AND OBJECTTYPE = 204),0)  AS [" & tax_lname & "], "
                        w_tax_RX = w_tax_RX & "'" & tax_type & "',"
                    Case "OWHT"
                        sum_IVA_AntTer = sum_IVA_AntTer & vbCrLf & " ISNULL((SELECT SUM(Wtamnt) FROM DPO5 WHERE ODPO.docentry = DPO5.AbsEntry " & _
                            "AND loginstanc = 0 AND Wtcode = '" & tax_type & "' AND OBJTYPE = 204),0) AS [" & tax_lname & "], "
                        w_tax_itx = w_tax_itx & "'" & tax_type & "',"
                End Select
            Next

            If w_tax_RX <> "" Then
                w_tax_RX = w_tax_RX.Remove(w_tax_RX.Length - 1, 1)
                w_val_AntTer = vbCrLf & " (ISNULL((SELECT SUM(taxsum) FROM DPO4 WHERE ODPO.docentry = DPO4.docentry  " & _
                    "AND loginstanc = 0 AND OBJECTTYPE = 204 AND stacode IN ( " & w_tax_RX & " )),0)) "
            End If

            If w_tax_itx <> "" Then
                w_tax_itx = w_tax_itx.Remove(w_tax_itx.Length - 1, 1)
                w_val_AntTer = w_val_AntTer & " +  ((ISNULL((SELECT SUM(Wtamnt) FROM DPO5 WHERE ODPO.docentry = DPO5.AbsEntry " & _
                    "AND OBJTYPE = 204 AND loginstanc = 0 AND Wtcode IN ( " & w_tax_itx & " )),0) * -1 )) "
            End If

            TotalNeto = " ( (SELECT isnull(SUM(LineTotal),0) from DPO1 WHERE DPO1.DocEntry = ODPO.DocEntry and isnull(DPO1.TaxOnly, 'N') = 'N') - " & _
                "  DiscSum +  TotalExpns + rounddif + " & vbCrLf & " " & w_val_AntTer

            ' Posted ODPO documents with a listed DPO4 code and a DPO5 row whose code is also
            ' listed. A document is skipped when @ZNUL1 holds a record with U_ORIG_DOC 'C', U_TIPO
            ' '1' and U_NUMERO equal to its folio number.
            strAntTerceros = wsql & vbCrLf & sum_IVA_AntTer & TotalNeto & " ) as TOTAL, " & vbCrLf & _
                " docdate AS FECHACON, Indicator AS CLASIF, DocEntry FROM  ODPO  " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE ODPO.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & _
                " LEFT JOIN [@ZNUL1] AS Z ON Z.U_ORIG_DOC = 'C' AND Z.U_TIPO = '1' AND folionum = Z.U_NUMERO" & _
                " WHERE (Z.U_NUMERO IS NULL) AND ODPO.Posted = 'Y' AND ODPO.docentry IN " & _
                "(SELECT DISTINCT docENTRY FROM DPO4 LEFT JOIN DPO5 ON " & _
                "absentry = docentry WHERE DPO4.stacode IN (" & w_tax_codes & ") AND DPO5.Wtcode IN " & _
                "(" & w_tax_codes & ")) " & _
                vbCrLf & "  /* FIN FACTURAS A TERCEROS DE ANTICIPOS */ " & vbCrLf

            'FACTURAS A TERCEROS
            wsql = " /* FACTURAS A TERCEROS */ " & vbCrLf & " UNION " & vbCrLf & _
                " SELECT '5' AS TIPO, docnum AS DOCUM,  CASE WHEN folionum Is NULL " & _
                " THEN   right(replicate('', 25)+convert(varchar(25),docnum), 25)  Else  Right(replicate('', 25)+convert(varchar(25),folionum), 25) END AS NUMERO," & _
                "  Taxdate AS FECHA, Lictradnum AS RUT, Cardname AS DESCRIPCION, " & _
                "( (SELECT isnull(SUM(LineTotal),0) from PCH1 WHERE PCH1.DocEntry = OPCH.DocEntry And isnull(PCH1.TaxOnly, 'N') = 'N') - DiscSum  + TotalExpns )  AS NETO, " & vbCrLf & _
                " (  (ISNULL((SELECT SUM(BaseSum) FROM PCH4 WHERE  OPCH.docentry = PCH4.docentry " & _
                "AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 18),0))) [NO_AFECTO], " & vbCrLf

            ' Third-party OPCH branch (TIPO '5'). Its columns follow the same rule as the
            ' third-party ODPO branch: withholdings shown positive, subtracted in TOTAL.
            w_tax_RX = ""
            w_tax_itx = ""

            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        sum_IVA_Ter = sum_IVA_Ter & vbCrLf & _
                            " ISNULL((SELECT  SUM(taxsum) FROM PCH4 WHERE  OPCH.docentry = PCH4.docentry " & _
                            "AND loginstanc = 0 AND stacode = '" & tax_type & "' AND OBJECTTYPE = 18),0)  AS [" & tax_lname & "], "
                        w_tax_RX = w_tax_RX & "'" & tax_type & "',"
                    Case "OWHT"
                        sum_IVA_Ter = sum_IVA_Ter & vbCrLf & _
                            " ISNULL((SELECT  SUM(Wtamnt) FROM PCH5 WHERE  OPCH.docentry = PCH5.AbsEntry AND loginstanc = 0 " & _
                            "AND Wtcode = '" & tax_type & "' AND OBJTYPE = 18),0)  AS [" & tax_lname & "], "
                        w_tax_itx = w_tax_itx & "'" & tax_type & "',"
                End Select
            Next

            If w_tax_RX <> "" Then
                w_tax_RX = w_tax_RX.Remove(w_tax_RX.Length - 1, 1)
                v_imp_Fg1 = vbCrLf & " (ISNULL((SELECT SUM(taxsum) FROM PCH4 WHERE  OPCH.docentry = PCH4.docentry  AND loginstanc = 0 " & _
                    "AND OBJECTTYPE = 18 AND stacode IN ( " & w_tax_RX & " )),0)) "
            End If

            If w_tax_itx <> "" Then
                w_tax_itx = w_tax_itx.Remove(w_tax_itx.Length - 1, 1)
                v_imp_Fg1 = v_imp_Fg1 & " +  ((ISNULL((SELECT SUM(Wtamnt) FROM PCH5 WHERE  OPCH.docentry = PCH5.AbsEntry " & _
                    "AND OBJTYPE = 18 AND loginstanc = 0 AND Wtcode IN ( " & w_tax_itx & " )),0)) * -1 ) "
            End If

            ' TOTAL is lines - DiscSum + TotalExpns + rounddif + taxes - withholdings. For
            ' example, 1000 + 190 - 100 = 1090.
            TotalNeto = " ( (SELECT isnull(SUM(LineTotal),0) from PCH1 WHERE PCH1.DocEntry = OPCH.DocEntry and " & _
                "isnull(PCH1.TaxOnly, 'N') = 'N') -   DiscSum +  TotalExpns + rounddif + " & vbCrLf & " " & v_imp_Fg1

            ' Needs a listed PCH4 code and a PCH5 row with a listed withholding code, and excludes
            ' invoices voided by a 'C' record of U_TIPO '1' on the folio number. The trailing ')
            ' AS a' closes the inner union of all document branches.
            strTerceros = wsql & sum_IVA_Ter & TotalNeto & "  ) AS TOTAL, " & vbCrLf & _
                " docdate AS FECHACON, Indicator AS CLASIF, DocEntry FROM OPCH " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OPCH.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & _
                " LEFT JOIN [@ZNUL1] AS Z ON  Z.U_ORIG_DOC = 'C' AND Z.U_TIPO = '1' " & _
                " AND folionum =  Z.U_NUMERO WHERE ( Z.U_NUMERO  IS  NULL) AND opch.docentry in " & _
                "(SELECT DISTINCT docENTRY FROM PCH4 left join  PCH5 on absentry = docentry where  PCH4.stacode IN " & _
                "(" & w_tax_codes & ") AND PCH5.wtcode IN (" & w_tax_codes & "))" & _
                vbCrLf & " /* FIN FACTURAS A TERCEROS */) AS a "

            ' Void records always appear as TIPO '5' with zero NETO and NO_AFECTO, whatever their
            ' stored U_TIPO.
            strNulos = vbCrLf & " /* NULOS */ " & vbCrLf & " UNION " & vbCrLf & _
                " SELECT '5' AS TIPO, U_DOCUM AS DOCUM, right(replicate('', 25)+convert(varchar(25), U_NUMERO), 25) AS NUMERO, " & _
                "U_FECHA AS FECHA, U_RUT AS RUT, U_DESCRIP AS DESCRIPCION, 0 as NETO, 0 AS NO_AFECTO, "
            strCeros = ""
            ' With three flagged codes this writes '0,0,0,0,': three tax columns plus TOTAL. It
            ' keeps the void row as wide as the document branches.
            For k = 1 To NumImp_fg + 1
                strCeros = strCeros & "0,"
            Next
            ' Only void records with U_ORIG_DOC = 'C' are listed in purchase books. This fragment
            ' also closes FIN and sets the ordering TIPO, DUMMY, FECHA, NUMERO.
            strNulosFin = " U_FECHA AS FECHACON, U_INDIC AS CLASIF, 0 AS DocEntry from [@ZNUL1]  " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1B ON (CASE WHEN ISNULL(ZB1B.U_BPLId,(-1)) = (-1) THEN (-1) ELSE [@ZNUL1].U_BPLId END) = ISNULL(ZB1B.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2B ON ZB1B.U_BPLUsr = ZB2B.U_BPLUsr" & vbCrLf & _
                " where U_ORIG_DOC = 'C') AS FIN ORDER BY TIPO, DUMMY, FECHA, NUMERO"
            strNulos = strNulos & strCeros & strNulosFin

            ' strFacturas opens both derived tables, strTerceros closes the inner one as a, and
            ' strNulos closes FIN. The seven fragments form valid SQL only in this order.
            wsql = strFacturas & strNDebito & strAnticipo & strNotasCredito & strAntTerceros & strTerceros & strNulos

            Try
                wsql = Replace(wsql, "'", "''")
                consulta = "EXEC SP_PROCEDIMIENTO_SQL '" & wsql & "'"
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(consulta)
                Call LiberarObjetos(oRss)
            Catch ex As Exception
                i = False
                MessageBox.Show("error en query Libro compras", " ", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                Call LiberarObjetos(oRss)
            End Try
        Else
            ' With no U_lc_fg codes Libro_Compras keeps its previous definition, and i is not
            ' cleared.
            MessageBox.Show("No Existen Códigos asociados a Libro de Compras", "En ZTAX", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
        End If

        '===========LIBRO DE COMPRAS SISTEMA Y============================================================
        strNulos = "" : strTerceros = "" : strNDebito = "" : strFacturas = "" : sum_IVA_AntTer = ""
        ' The system-currency purchase book repeats the Libro_Compras structure branch by branch.
        ' It reads TotalSumSy, DiscSumSy, DpmAmntSC, TotalExpSC, RoundDifSy, TaxSumSys, BaseSumSys
        ' and WtamntSC instead.
        wsql_cab = ""
        sum_IVA = "" : sum_IVA_NC = "" : sum_IVA_Ter = "" : sum_IVA_Ant = ""
        TotalGeneral = "" : TotalAnticipo = "" : TotalDctoBE = "" : w_tax_codes = ""
        w_tax_sumat = ""

        wsql = "ALTER VIEW Libro_Compras_sy as SELECT TOP 100 PERCENT *, case when tipo=5 then NUMERO else 0 end as DUMMY FROM " & vbCrLf & _
            " ( SELECT A.* FROM ( " & vbCrLf & " /* FACTURAS */ " & vbCrLf & _
            " SELECT CASE WHEN Indicator = (SELECT TOP 1 ISNULL(U_Ind_Ndeb,' ') " & vbCrLf & _
            " FROM [@ZCON1]) THEN '3' ELSE CASE WHEN Indicator = (SELECT TOP 1 ISNULL(U_Ind_Fcom,' ') FROM [@ZCON1]) THEN '5' ELSE '1' END END AS TIPO, " & vbCrLf & _
            " Docnum AS DOCUM, CASE WHEN OPCH.Indicator= (SELECT TOP 1 ISNULL(U_Indic_Di,' ') " & vbCrLf & _
            " FROM [@ZCON1]) AND ISNULL(OPCH.U_NUMFACT,'') <> ''  THEN  right(replicate('', 25)+convert(varchar(25),OPCH.U_NUMFACT), 25)  " & _
            "Else right(replicate('', 25)+convert(varchar(25),isnull(FolioNum,DocNum)), 25) END AS NUMERO,  Taxdate AS FECHA, Lictradnum AS RUT, " & vbCrLf & _
            " Cardname AS DESCRIPCION,  ( (SELECT isnull(SUM(TotalSumSy),0) from PCH1 WHERE PCH1.DocEntry = OPCH.DocEntry And isnull(PCH1.TaxOnly, 'N') = 'N') -  DiscSumSy - DpmAmntSC + TotalExpSC)  AS NETO,  " & vbCrLf & _
            "( (ISNULL((SELECT SUM(BaseSumSys) FROM PCH4 WHERE  OPCH.docentry = PCH4.docentry AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 18),0)))  [NO_AFECTO], "

        consulta = Nothing
        dt_tax_codes = Nothing
        ' The U_lc_fg list is read again. Every branch of this book loops over it in the same
        ' order, which keeps the union columns aligned.
        dt_tax_codes = obj_sql.GetTaxCodes("U_lc_fg = 'Y' ")
        w_tax_RX = ""
        w_tax_itx = ""

        If dt_tax_codes.Rows.Count() <> 0 Then
            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        sum_IVA = sum_IVA & vbCrLf & _
                            " (ISNULL((SELECT SUM(TaxSumSys) FROM PCH4 WHERE  OPCH.docentry = PCH4.docentry AND loginstanc = 0 " & _
                            "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 18),0)) AS [" & tax_lname & "],"
                        w_tax_RX = w_tax_RX & "'" & tax_type & "',"
                    Case "OWHT"
                        sum_IVA = sum_IVA & vbCrLf & _
                            " (ISNULL((SELECT SUM(WtamntSC) FROM PCH5 WHERE  OPCH.docentry = PCH5.AbsEntry AND loginstanc = 0 " & _
                            "AND Wtcode = '" & tax_type & "' AND OBJTYPE = 18),0))  AS [" & tax_lname & "], "
                        w_tax_itx = w_tax_itx & "'" & tax_type & "',"
                    Case Else
                        sum_IVA = sum_IVA & vbCrLf & _
                            " (ISNULL((SELECT SUM(TaxSumSys) FROM PCH4 WHERE  OPCH.docentry = PCH4.docentry AND loginstanc = 0 " & _
                            "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 18),0)) AS [" & tax_lname & "],"
                        w_tax_RX = w_tax_RX & "'" & tax_type & "',"
                End Select
                w_tax_codes = w_tax_codes & "'" & tax_type & "',"
                w_tax_sumat = w_tax_sumat & "+ "
            Next
            w_tax_codes = w_tax_codes.Remove(w_tax_codes.Length - 1, 1)
            ' As in Libro_Compras, w_tax_sumat is replaced below by the summed subqueries whenever
            ' the matching lists are not empty.
            w_tax_sumat = w_tax_sumat.Remove(w_tax_sumat.Length - 2, 1)

            If w_tax_RX <> "" Then
                w_tax_RX = w_tax_RX.Remove(w_tax_RX.Length - 1, 1)
                w_tax_sumat = vbCrLf & " (ISNULL((SELECT SUM(TaxSumSys) FROM PCH4 WHERE  OPCH.docentry = PCH4.DocEntry AND loginstanc = 0 " & _
                    "AND OBJECTTYPE = 18 AND stacode IN ( " & w_tax_RX & " )),0)) "
            End If

            If w_tax_itx <> "" Then
                w_tax_itx = w_tax_itx.Remove(w_tax_itx.Length - 1, 1)
                w_tax_sumat = w_tax_sumat & " +  ( (ISNULL((SELECT SUM(WtamntSC) FROM PCH5 WHERE  OPCH.docentry = PCH5.AbsEntry AND loginstanc = 0 " & _
                    "AND OBJTYPE = 18 AND Wtcode IN ( " & w_tax_itx & " )),0) * -1)) "
            End If

            TotalNeto = " ( (SELECT isnull(SUM(TotalSumSy),0) from PCH1 WHERE PCH1.DocEntry = OPCH.DocEntry and isnull(PCH1.TaxOnly, 'N') = 'N') -   DiscSumSy" & _
                " - DpmAmntSC +  TotalExpSC + RoundDifSy + " & w_tax_sumat & " )"

            ' Here the invoice filter tests the system-currency PCH5 amounts TxblAmntSC and
            ' WTAmntSC for zero.
            strFacturas = wsql & sum_IVA & vbCrLf & TotalNeto & "  AS TOTAL,  " & vbCrLf & _
                " docdate AS FECHACON, Indicator AS CLASIF, DocEntry FROM OPCH " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OPCH.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                " where OPCH.docentry in (SELECT DISTINCT docENTRY FROM PCH4 left join  PCH5 on absentry = docentry where " & _
                "DocSubType <> 'DM' and PCH4.stacode IN (" & w_tax_codes & ") AND (PCH5.absentry IS NULL OR (PCH5.absentry IS NOT NULL AND PCH5.TxblAmntSC = 0 AND PCH5.WTAmntSC = 0)))" & _
                vbCrLf & " /* FIN FACTURAS */ " & vbCrLf

            ' From this branch on, this book tests FolioNum through ISNULL(FolioNum,'') rather
            ' than IS NULL before falling back to DocNum.
            wsql = vbCrLf & " /* NOTA DEBITO */ " & vbCrLf & " UNION SELECT '3' AS TIPO, docnum AS DOCUM,  CASE WHEN ISNULL(FolioNum,'') = '' " & _
                " THEN  right(replicate('', 25)+convert(varchar(25),DocNum), 25) Else  Right(replicate('', 25)+convert(varchar(25),FolioNum), 25) END AS NUMERO," & _
                "  Taxdate AS FECHA,  Lictradnum AS RUT, Cardname AS DESCRIPCION," & vbCrLf & _
                " ( (SELECT isnull(SUM(TotalSumSy),0) from PCH1 WHERE PCH1.DocEntry = OPCH.DocEntry " & _
                "and isnull(PCH1.TaxOnly, 'N') = 'N') - DiscSumSy  + TotalExpSC )  AS NETO, " & vbCrLf & _
                " ( (ISNULL((SELECT SUM(BaseSumSys) FROM PCH4 WHERE  OPCH.docentry = PCH4.docentry AND loginstanc = 0 " & _
                "AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 18),0))) [NO_AFECTO], " & vbCrLf

            ' The debit-note filter here tests PCH5.TaxbleAmnt, like the local-currency book.
            strNDebito = wsql & sum_IVA & vbCrLf & TotalNeto & "  AS TOTAL, docdate AS FECHACON, Indicator AS CLASIF, DocEntry FROM OPCH " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OPCH.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                "where DocSubType = 'DM' AND OPCH.docentry in (SELECT DISTINCT docENTRY FROM PCH4 left join  PCH5 on absentry = docentry where " & _
                " PCH4.stacode IN (" & w_tax_codes & ") AND (PCH5.absentry IS NULL OR (PCH5.absentry IS NOT NULL AND PCH5.TaxbleAmnt = 0)))" & _
                vbCrLf & " /* FIN NDEBITOS */ " & vbCrLf

            w_tax_RX = ""
            w_tax_itx = ""

            wsql = vbCrLf & " UNION " & vbCrLf & _
                "  /* FACTURAS DE ANTICIPO */ " & vbCrLf & _
                "  SELECT CASE WHEN docsubtype = 'DN' THEN '3' ELSE '6' END AS TIPO, docnum AS DOCUM, CASE WHEN ISNULL(FolioNum,'') = '' " & _
                " THEN  right(replicate('', 25)+convert(varchar(25),DocNum), 25) Else  Right(replicate('', 25)+convert(varchar(25),FolioNum), 25) END AS NUMERO," & _
                "  Taxdate AS FECHA, Lictradnum AS RUT, Cardname AS DESCRIPCION," & vbCrLf & _
                "( (SELECT isnull(SUM(TotalSumSy),0) from DPO1 WHERE DPO1.DocEntry = ODPO.DocEntry " & _
                "And isnull(DPO1.TaxOnly, 'N') = 'N') - DiscSumSy  + TotalExpSC)  AS NETO, " & vbCrLf & _
                "( (ISNULL((SELECT SUM(BaseSumSys) FROM DPO4 WHERE  ODPO.docentry = DPO4.docentry " & _
                "AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 204),0)))   [NO_AFECTO], " & vbCrLf

            w_tax_RX = ""
            w_tax_itx = ""

            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        sum_IVA_Ant = sum_IVA_Ant & vbCrLf & _
                            " ISNULL((SELECT SUM(TaxSumSys) FROM DPO4 WHERE ODPO.docentry = DPO4.docentry AND loginstanc = 0 " & _
                            "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 204),0) AS [" & tax_lname & "], "
                        w_tax_RX = w_tax_RX & "'" & tax_type & "',"
                    Case "OWHT"
                        sum_IVA_Ant = sum_IVA_Ant & vbCrLf & _
                            " (ISNULL((SELECT SUM(WtamntSC) FROM DPO5 WHERE ODPO.docentry = DPO5.AbsEntry AND loginstanc = 0 " & _
                            "AND Wtcode = '" & tax_type & "' AND OBJTYPE = 204),0) * -1) AS [" & tax_lname & "], "
                        w_tax_itx = w_tax_itx & "'" & tax_type & "',"
                End Select
            Next

            If w_tax_RX <> "" Then
                w_tax_RX = w_tax_RX.Remove(w_tax_RX.Length - 1, 1)
                w_val_docsum = vbCrLf & " (ISNULL((SELECT SUM(TaxSumSys) FROM DPO4 WHERE ODPO.docentry = DPO4.docentry AND loginstanc = 0 " & _
                    "AND OBJECTTYPE = 204 AND stacode IN ( " & w_tax_RX & " )),0)) "
            End If

            If w_tax_itx <> "" Then
                w_tax_itx = w_tax_itx.Remove(w_tax_itx.Length - 1, 1)
                ' Withholdings are negated inside the ODPO total, so TOTAL equals base + taxes -
                ' withholdings in system currency.
                w_val_docsum = w_val_docsum & " +  ((ISNULL((SELECT SUM(WtamntSC) FROM DPO5 WHERE ODPO.docentry = DPO5.AbsEntry " & _
                    "AND OBJTYPE = 204 AND loginstanc = 0 AND Wtcode IN ( " & w_tax_itx & " )),0) * -1)) "
            End If

            TotalNeto = "( (SELECT isnull(SUM(TotalSumSy),0) from DPO1 WHERE DPO1.DocEntry = ODPO.DocEntry and isnull(DPO1.TaxOnly, 'N') = 'N') - " & _
                "  DiscSumSy + TotalExpSC + RoundDifSy + " & vbCrLf & " " & w_val_docsum

            ' Same posted-only and listed-code filter as the local-currency ODPO branch.
            strAnticipo = wsql & sum_IVA_Ant & TotalNeto & " ) TOTAL,  docdate AS FECHACON, Indicator AS CLASIF, DocEntry FROM ODPO " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE ODPO.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & _
                " WHERE ODPO.Posted = 'Y' AND ODPO.docentry IN (SELECT DISTINCT docENTRY FROM DPO4 LEFT JOIN DPO5 ON " & _
                "absentry = docentry WHERE DPO4.stacode IN (" & w_tax_codes & ") AND " & _
                "(DPO5.absentry IS NULL OR (DPO5.absentry IS NOT NULL AND DPO5.TaxbleAmnt = 0)))" & _
                "    /* FIN FACTURAS DE ANTICIPO */ " & vbCrLf

            wsql = vbCrLf & "  /* NOTAS DE CREDITO */ " & vbCrLf & " UNION " & vbCrLf & _
                "  SELECT CASE WHEN DOCTYPE = 'I' OR DOCTYPE = 'S' THEN '2' ELSE '4' END AS TIPO, docnum AS DOCUM, " & vbCrLf & _
                " CASE WHEN ISNULL(FolioNum,'') = '' " & _
                " THEN  right(replicate('', 25)+convert(varchar(25),DocNum), 25) Else  Right(replicate('', 25)+convert(varchar(25),FolioNum), 25) END AS NUMERO," & _
                "  Taxdate AS FECHA, Lictradnum AS RUT, Cardname AS DESCRIPCION, " & vbCrLf & _
                "( ((SELECT isnull(SUM(TotalSumSy),0) from RPC1 WHERE RPC1.DocEntry = ORPC.DocEntry " & _
                "And isnull(RPC1.TaxOnly, 'N')= 'N') - DiscSumSy  + TotalExpSC) * -1 )  AS NETO, " & vbCrLf & _
                "  ( ( (ISNULL((SELECT SUM(BaseSumSys) FROM RPC4 WHERE  ORPC.docentry = RPC4.docentry " & _
                "AND loginstanc = 0 AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 19),0))) * -1 )   [NO_AFECTO], "

            ' The count again sizes the zero filler of the void rows for this book.
            NumImp_fg = 0
            w_tax_RX = ""
            w_tax_itx = ""

            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                NumImp_fg = NumImp_fg + 1

                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        sum_IVA_NC = sum_IVA_NC & vbCrLf & _
                            " (ISNULL((SELECT  SUM(TaxSumSys) FROM RPC4 WHERE ORPC.docentry = RPC4.docentry AND loginstanc = 0 " & _
                            "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 19),0)  * -1) AS [" & tax_lname & "], "
                        w_tax_RX = w_tax_RX & "'" & tax_type & "',"
                    Case "OWHT"
                        sum_IVA_NC = sum_IVA_NC & vbCrLf & _
                            " (ISNULL((SELECT  SUM(WtamntSC) FROM RPC5 WHERE  ORPC.docentry = RPC5.AbsEntry AND loginstanc = 0 " & _
                            "AND Wtcode = '" & tax_type & "' AND OBJTYPE = 19),0)  * -1)   AS [" & tax_lname & "], "
                        w_tax_itx = w_tax_itx & "'" & tax_type & "',"
                End Select
            Next

            If w_tax_RX <> "" Then
                w_tax_RX = w_tax_RX.Remove(w_tax_RX.Length - 1, 1)
                w_val_docsumNT = vbCrLf & " (ISNULL((SELECT SUM(TaxSumSys) FROM RPC4 WHERE ORPC.docentry = RPC4.docentry  AND loginstanc = 0 " & _
                    "AND OBJECTTYPE = 19 AND stacode IN ( " & w_tax_RX & " )),0)) "
            End If

            If w_tax_itx <> "" Then
                w_tax_itx = w_tax_itx.Remove(w_tax_itx.Length - 1, 1)
                w_val_docsumNT = w_val_docsumNT & " -  (ISNULL((SELECT SUM(WtamntSC) FROM RPC5 WHERE  ORPC.docentry = RPC5.AbsEntry " & _
                    "AND OBJTYPE = 19 AND loginstanc = 0 AND Wtcode IN ( " & w_tax_itx & " )),0))   "
            End If

            TotalNeto = " ((((SELECT isnull(SUM(TotalSumSy),0) from RPC1 WHERE RPC1.DocEntry = ORPC.DocEntry " & _
                "and isnull(RPC1.TaxOnly, 'N') = 'N') -   DiscSumSy) + RoundDifSy +  TotalExpSC ) + " & vbCrLf & " " & w_val_docsumNT & " "

            ' Same ORPC filter as Libro_Compras; a document with no RPC5 row or zero taxable
            ' amount qualifies whatever its RPC4 codes are.
            strNotasCredito = wsql & sum_IVA_NC & TotalNeto & ") * -1  AS TOTAL, " & vbCrLf & _
                "  docdate AS FECHACON, Indicator AS CLASIF, DocEntry FROM ORPC " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE ORPC.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & _
                " where ORPC.docentry in (SELECT DISTINCT docENTRY FROM RPC4 left join  RPC5 on absentry = docentry " & _
                "where  (RPC4.stacode IN (" & w_tax_codes & ") AND  " & _
                "RPC5.wtcode IN (" & w_tax_codes & ")) OR (RPC5.AbsEntry IS NULL OR (RPC5.Absentry IS NOT NULL AND RPC5.TaxbleAmnt = 0)))" & _
                vbCrLf & " /* FIN NOTAS DE CREDITO */ "

            wsql = "  /* FACTURAS A TERCEROS DE ANTICIPOS */ " & vbCrLf & " UNION " & vbCrLf & _
                " SELECT '5' AS TIPO, docnum AS DOCUM,  CASE WHEN ISNULL(FolioNum,'') = '' " & _
                " THEN  right(replicate('', 25)+convert(varchar(25),DocNum), 25) Else  Right(replicate('', 25)+convert(varchar(25),FolioNum), 25) END AS NUMERO," & _
                "  Taxdate AS FECHA, Lictradnum AS RUT, Cardname AS DESCRIPCION, " & vbCrLf & _
                "( (SELECT isnull(SUM(TotalSumSy),0) from DPO1 WHERE DPO1.DocEntry = ODPO.DocEntry " & _
                "And isnull(DPO1.TaxOnly, 'N') = 'N') - DiscSumSy  + TotalExpSC)  AS NETO," & vbCrLf & _
                "   ( (ISNULL((SELECT SUM(BaseSumSys) FROM DPO4 WHERE  ODPO.docentry = DPO4.docentry AND loginstanc = 0 " & _
                "AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 204),0)))  [NO_AFECTO], " & vbCrLf

            w_tax_RX = ""
            w_tax_itx = ""

            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        sum_IVA_AntTer = sum_IVA_AntTer & vbCrLf & _
                            " ISNULL((SELECT SUM(TaxSumSys) FROM DPO4 WHERE ODPO.docentry = DPO4.docentry " & _
                            "AND loginstanc = 0 AND stacode = '" & tax_type & "' AND OBJECTTYPE = 204),0)  AS [" & tax_lname & "], "
                        w_tax_RX = w_tax_RX & "'" & tax_type & "',"
                    Case "OWHT"
                        sum_IVA_AntTer = sum_IVA_AntTer & vbCrLf & _
                            " ISNULL((SELECT SUM(WtamntSC) FROM DPO5 WHERE ODPO.docentry = DPO5.AbsEntry " & _
                            "AND loginstanc = 0 AND Wtcode = '" & tax_type & "' AND OBJTYPE = 204),0) AS [" & tax_lname & "], "
                        w_tax_itx = w_tax_itx & "'" & tax_type & "',"
                End Select
            Next

            If w_tax_RX <> "" Then
                w_tax_RX = w_tax_RX.Remove(w_tax_RX.Length - 1, 1)
                w_val_AntTer = vbCrLf & " (ISNULL((SELECT SUM(TaxSumSys) FROM DPO4 WHERE ODPO.docentry = DPO4.docentry  " & _
                    "AND loginstanc = 0 AND OBJECTTYPE = 204 AND stacode IN ( " & w_tax_RX & " )),0)) "
            End If

            If w_tax_itx <> "" Then
                w_tax_itx = w_tax_itx.Remove(w_tax_itx.Length - 1, 1)
                w_val_AntTer = w_val_AntTer & " +  ((ISNULL((SELECT SUM(WtamntSC) FROM DPO5 WHERE ODPO.docentry = DPO5.AbsEntry " & _
                    "AND OBJTYPE = 204 AND loginstanc = 0 AND Wtcode IN ( " & w_tax_itx & " )),0)) * -1 ) "
            End If

            TotalNeto = " ( (SELECT isnull(SUM(TotalSumSy),0) from DPO1 WHERE DPO1.DocEntry = ODPO.DocEntry and isnull(DPO1.TaxOnly, 'N') = 'N') - " & _
                "  DiscSumSy +  TotalExpSC + RoundDifSy +" & vbCrLf & " " & w_val_AntTer

            ' Third-party ODPO rows: posted, with listed DPO4 and DPO5 codes, and not voided by a
            ' 'C' record of U_TIPO '1' on the folio number.
            strAntTerceros = wsql & vbCrLf & sum_IVA_AntTer & TotalNeto & " ) as TOTAL, " & vbCrLf & _
                " docdate AS FECHACON, Indicator AS CLASIF, DocEntry FROM  ODPO  " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE ODPO.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & _
                " LEFT JOIN [@ZNUL1] AS Z ON Z.U_ORIG_DOC = 'C' AND Z.U_TIPO = '1' AND folionum = Z.U_NUMERO" & _
                " WHERE (Z.U_NUMERO IS NULL) AND ODPO.Posted = 'Y' AND ODPO.docentry IN " & _
                "(SELECT DISTINCT docENTRY FROM DPO4 LEFT JOIN DPO5 ON " & _
                "absentry = docentry WHERE DPO4.stacode IN (" & w_tax_codes & ") AND DPO5.Wtcode IN " & _
                "(" & w_tax_codes & ")) " & _
                vbCrLf & "  /* FIN FACTURAS A TERCEROS DE ANTICIPOS */ " & vbCrLf

            wsql = " /* FACTURAS A TERCEROS */ " & vbCrLf & " UNION " & vbCrLf & _
                " SELECT '5' AS TIPO, docnum AS DOCUM,  CASE WHEN ISNULL(FolioNum,'') = '' " & _
                " THEN  right(replicate('', 25)+convert(varchar(25),DocNum), 25) Else  Right(replicate('', 25)+convert(varchar(25),FolioNum), 25) END AS NUMERO," & _
                "  Taxdate AS FECHA, Lictradnum AS RUT, Cardname AS DESCRIPCION, " & _
                "( (SELECT isnull(SUM(TotalSumSy),0) from PCH1 WHERE PCH1.DocEntry = OPCH.DocEntry And isnull(PCH1.TaxOnly, 'N') = 'N') - DiscSumSy  + TotalExpSC )  AS NETO, " & vbCrLf & _
                " (  (ISNULL((SELECT SUM(BaseSumSys) FROM PCH4 WHERE  OPCH.docentry = PCH4.docentry AND loginstanc = 0 " & _
                "AND stacode = '" & tch_IVAExeNo & "' AND OBJECTTYPE = 18),0))) [NO_AFECTO], " & vbCrLf

            w_tax_RX = ""
            w_tax_itx = ""

            For k = 0 To dt_tax_codes.Rows.Count() - 1
                tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")
                If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                    tax_lname = tax_type
                Else
                    tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                End If
                Select Case (dt_tax_codes.Rows(k).Item("U_Type").ToString)
                    Case "OSTA"
                        sum_IVA_Ter = sum_IVA_Ter & vbCrLf & _
                            " ISNULL((SELECT  SUM(TaxSumSys) FROM PCH4 WHERE  OPCH.docentry = PCH4.docentry AND loginstanc = 0 " & _
                            "AND stacode = '" & tax_type & "' AND OBJECTTYPE = 18),0)  AS [" & tax_lname & "], "
                        w_tax_RX = w_tax_RX & "'" & tax_type & "',"
                    Case "OWHT"
                        sum_IVA_Ter = sum_IVA_Ter & vbCrLf & _
                            " ISNULL((SELECT  SUM(WtamntSC) FROM PCH5 WHERE  OPCH.docentry = PCH5.AbsEntry AND loginstanc = 0 " & _
                            "AND Wtcode = '" & tax_type & "' AND OBJTYPE = 18),0)  AS [" & tax_lname & "], "
                        w_tax_itx = w_tax_itx & "'" & tax_type & "',"
                End Select
            Next

            If w_tax_RX <> "" Then
                w_tax_RX = w_tax_RX.Remove(w_tax_RX.Length - 1, 1)
                v_imp_Fg1 = vbCrLf & " (ISNULL((SELECT SUM(TaxSumSys) FROM PCH4 WHERE  OPCH.docentry = PCH4.docentry  AND loginstanc = 0 " & _
                    "AND OBJECTTYPE = 18 AND stacode IN ( " & w_tax_RX & " )),0)) "
            End If

            If w_tax_itx <> "" Then
                w_tax_itx = w_tax_itx.Remove(w_tax_itx.Length - 1, 1)
                v_imp_Fg1 = v_imp_Fg1 & " +  ((ISNULL((SELECT SUM(WtamntSC) FROM PCH5 WHERE  OPCH.docentry = PCH5.AbsEntry " & _
                    "AND OBJTYPE = 18 AND loginstanc = 0 AND Wtcode IN ( " & w_tax_itx & " )),0)) * -1 ) "
            End If

            TotalNeto = " ( (SELECT isnull(SUM(TotalSumSy),0) from PCH1 WHERE PCH1.DocEntry = OPCH.DocEntry and " & _
                "isnull(PCH1.TaxOnly, 'N') = 'N') -   DiscSumSy +  TotalExpSC + RoundDifSy + " & vbCrLf & " " & v_imp_Fg1

            ' Third-party OPCH rows. The trailing ') AS a' closes the inner union before the void
            ' section.
            strTerceros = wsql & sum_IVA_Ter & TotalNeto & "  ) AS TOTAL, " & vbCrLf & _
                " docdate AS FECHACON, Indicator AS CLASIF, DocEntry FROM OPCH " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OPCH.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & _
                " LEFT JOIN [@ZNUL1] AS Z ON  Z.U_ORIG_DOC = 'C' AND Z.U_TIPO = '1' " & _
                " AND folionum =  Z.U_NUMERO WHERE ( Z.U_NUMERO  IS  NULL) AND opch.docentry in " & _
                "(SELECT DISTINCT docENTRY FROM PCH4 left join  PCH5 on absentry = docentry where  PCH4.stacode IN " & _
                "(" & w_tax_codes & ") AND PCH5.wtcode IN (" & w_tax_codes & "))" & _
                vbCrLf & " /* FIN FACTURAS A TERCEROS */) AS a "

            strCeros = ""
            strNulos = vbCrLf & " /* NULOS */ " & vbCrLf & " UNION " & vbCrLf & _
                " SELECT '5' AS TIPO, U_DOCUM AS DOCUM,  right(replicate('', 25)+convert(varchar(25),U_NUMERO), 25)  AS NUMERO, " & _
                " U_FECHA AS FECHA, U_RUT AS RUT, U_DESCRIP AS DESCRIPCION, 0 as NETO, 0 AS NO_AFECTO, "
            ' NumImp_fg + 1 zeros again, one per tax column plus TOTAL.
            For k = 1 To NumImp_fg + 1
                strCeros = strCeros & "0,"
            Next
            strNulosFin = " U_FECHA AS FECHACON, U_INDIC AS CLASIF, 0 AS DocEntry from [@ZNUL1]  " & _
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1B ON (CASE WHEN ISNULL(ZB1B.U_BPLId,(-1)) = (-1) THEN (-1) ELSE [@ZNUL1].U_BPLId END) = ISNULL(ZB1B.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2B ON ZB1B.U_BPLUsr = ZB2B.U_BPLUsr" & vbCrLf & _
                " where U_ORIG_DOC = 'C') AS FIN ORDER BY TIPO, DUMMY, FECHA, NUMERO"
            strNulos = strNulos & strCeros & strNulosFin

            ' Same join order as Libro_Compras: strFacturas opens the derived tables, and strNulos
            ' closes FIN.
            wsql = strFacturas & strNDebito & strAnticipo & strNotasCredito & strAntTerceros & strTerceros & strNulos

            Try
                wsql = Replace(wsql, "'", "''")
                consulta = "EXEC SP_PROCEDIMIENTO_SQL '" & wsql & "'"
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(consulta)
                Call LiberarObjetos(oRss)
            Catch ex As Exception
                i = False
                MessageBox.Show("error en query Libro compras1", " ", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                Call LiberarObjetos(oRss)
            End Try
        Else
            ' With no U_lc_fg codes Libro_Compras_sy keeps its previous definition, and i is not
            ' cleared.
            MessageBox.Show("No Existen Códigos asociados a Libro de Compras", "En ZTAX", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
        End If

        '-----------------------------------------------------------------------------------------------------------------------------
        'CREACIÓN DE LA VISTA LIBRO HONORARIOS
        '-----------------------------------------------------------------------------------------------------------------------------
        If tch_TipoLibroHonorarios <> "R" Then
            ' Any U_WHType other than R only shows this error. No honorarios view is altered and i
            ' is not cleared, so the closing warning does not include this case.
            MessageBox.Show("Configuración Erronea. No se Puede Procesar Vista", "Libro de Honorarios", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End If

        If tch_TipoLibroHonorarios = "R" Then
            wsql_cab = "" : sum_IVA = "" : sum_IVA_NC = "" : sum_IVA_Ter = ""
            TotalGeneral = "" : TotalDctoBE = "" : w_tax_codes = ""

            ' TIPO is '3' for DN subtype and '1' otherwise. DESCRIPCION is the OCRD name only when
            ' that partner's CardType is 'S', and NULL otherwise. BRUTO is BaseAmnt.
            wsql_cab = "ALTER VIEW Libro_Honorarios as SELECT TOP 100 PERCENT * FROM " & vbCrLf & _
                "(SELECT CASE WHEN OPCH.docsubtype = 'DN' THEN '3' ELSE '1' END AS TIPO, OPCH.docnum AS DOCUM, " & vbCrLf & _
                " CASE WHEN folionum IS NULL THEN OPCH.docnum ELSE folionum END AS NUMERO,OPCH.taxdate AS FECHA, OPCH.Lictradnum AS RUT, " & vbCrLf & _
                " (select OCRD.CardName from OCRD where OPCH.CardCode = OCRD.CardCode AND OCRD.CardType = 'S') AS DESCRIPCION, " & vbCrLf & _
                " OPCH.BaseAmnt AS BRUTO,"

            consulta = Nothing
            dt_tax_codes = Nothing
            ' Honorarios columns come from codes flagged U_lh_fg. Consecutive codes sharing a
            ' label are merged into a single column.
            dt_tax_codes = obj_sql.GetTaxCodes("U_lh_fg = 'Y' ")

            If dt_tax_codes.Rows.Count() <> 0 Then
                ' aux_Lname starts as the first code's label, so the first iteration opens a
                ' column instead of closing one.
                aux_Lname = dt_tax_codes.Rows(0).Item("U_Lname").ToString()
                If aux_Lname = "" Then
                    aux_Lname = Replace(dt_tax_codes.Rows(0).Item("code").ToString, "'", "''")
                End If

                For k = 0 To dt_tax_codes.Rows.Count() - 1
                    tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")

                    If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                        tax_lname = tax_type
                    Else
                        tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                    End If

                    ' A new label closes the running column and starts a new one. For codes A and
                    ' B labelled H, then C labelled R, this gives ((A)) + ((B)) AS [H], then ((C))
                    ' AS [R]. Only adjacent codes merge, so the grouping depends on the row order
                    ' GetTaxCodes returns.
                    If aux_Lname <> tax_lname Then
                        sum_IVA = sum_IVA & " AS [" & UCase(aux_Lname) & "],"
                        aux_Lname = tax_lname
                        ' Each term returns sum(PCH5.WTAmnt) only in rows whose own withholding
                        ' code matches, and 0 elsewhere. The GROUP BY includes PCH5.WTCode, so
                        ' every output row belongs to one code.
                        sum_IVA = sum_IVA & " ((CASE WHEN PCH5.WTcode = '" & tax_type & "' THEN sum(PCH5.WTAmnt)  ELSE 0 END )) "
                        w_tax_codes = w_tax_codes & "'" & tax_type & "',"
                    Else
                        If k = 0 Then
                            sum_IVA = sum_IVA & "  ((CASE WHEN PCH5.WTcode = '" & tax_type & "' THEN sum(PCH5.WTAmnt)  ELSE 0 END))"
                        Else
                            sum_IVA = sum_IVA & " + ((CASE WHEN PCH5.WTcode = '" & tax_type & "' THEN sum(PCH5.WTAmnt)  ELSE 0 END))"
                        End If
                        w_tax_codes = w_tax_codes & "'" & tax_type & "',"
                    End If
                Next

                ' Closes the last open column with the last row's label, upper-cased like the
                ' others.
                sum_IVA = sum_IVA & " AS [" & UCase(tax_lname) & "], "
                w_tax_codes = w_tax_codes.Remove(w_tax_codes.Length - 1, 1)

                ' FECHACON is chosen from the OWHT category of each row's own withholding code.
                ' Category 'P' takes the payment date, and any other category
                ' takes the invoice date. A missing date becomes 2000-01-01.
                TotalGeneral = " (OPCH.BaseAmnt - OPCH.WTsum) AS TOTAL, Indicator AS CLASIF, case when (select OWHT.Category FROM OWHT WHERE WtCode = PCH5.WTCode) = 'P' THEN  ISNULL(OVPM.DocDate, {d'2000-01-01'}) ELSE  ISNULL(OPCH.DocDate,{d'2000-01-01'}) END AS FECHACON, OPCH.DocEntry, OPCH.BPLId FROM  OPCH  " & vbCrLf & _
                    " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OPCH.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                    " JOIN PCH5 ON OPCH.DocEntry = PCH5.AbsEntry AND PCH5.loginstanc = 0 AND OPCH.OBJTYPE = 18  LEFT JOIN OVPM ON OVPM.DocEntry = OPCH.ReceiptNum  WHERE  PCH5.WTcode IN (" & w_tax_codes & ") AND PCH5.BASEABSENT = -1 AND PCH5.ABSENTRY NOT IN " & vbCrLf & _
                    " (SELECT A1.ABSENTRY FROM PCH5 A1 JOIN RPC5 A2 ON A1.ABSENTRY = A2.BASEABSENT OR A2.ABSENTRY = A1.BASEABSENT ) AND " & vbCrLf & _
                    " (OPCH.BaseAmnt - OPCH.WTsum) <> 0 GROUP BY OPCH.DocSubType, OPCH.DocEntry, OPCH.ReceiptNum,  OPCH.DocNum, OPCH.FolioNum, OPCH.taxDate, OVPM.DocDate, OPCH.Lictradnum, " & vbCrLf & _
                    " OPCH.CardCode, OPCH.BaseAmnt, OPCH.WTsum, PCH5.WTCode, OPCH.Indicator, OPCH.Docdate, OPCH.BPLId) AS a ORDER BY " & vbCrLf & _
                    " TIPO, FECHA, NUMERO"

                ' Rows come from OPCH joined to PCH5 at loginstanc 0 and grouped per document and
                ' withholding code, so two listed codes give two rows. Only PCH5 rows with
                ' BASEABSENT -1 and no RPC5 link in either direction are kept, and a zero BaseAmnt
                ' - WTsum drops the row. TOTAL is that difference, e.g. 1000 - 100 = 900.
                wsql = wsql_cab & sum_IVA & TotalGeneral
                wsql = Replace(wsql, "'", "''")

                Try
                    oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    consulta = "EXEC SP_PROCEDIMIENTO_SQL '" & wsql & "'"
                    oRss.DoQuery(consulta)
                    Call LiberarObjetos(oRss)
                Catch ex As Exception
                    i = False
                    MessageBox.Show("error en query Libro Hnorarios", " ", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                    Call LiberarObjetos(oRss)
                End Try
            Else
                MessageBox.Show("No Existen Códigos asociados a Libro de Honorarios", "En ZTAX", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            End If
        End If

        ' This check runs after the first honorarios view and again at the end. Since i is never
        ' reset, one earlier failure shows this warning twice.
        If Not i Then
            MessageBox.Show("Una o más Vistas no fueron Creadas Correctamente", "Verifique...", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End If

        '------------------------------------------------------------------------------- Libro de Honorarios Sistema Y --------------------
        If tch_TipoLibroHonorarios <> "R" Then
            ' Same U_WHType test for the system-currency honorarios view; a value other than R
            ' shows the error again.
            MessageBox.Show("Configuración Erronea. No se Puede Procesar Vista", "Libro de Honorarios", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End If

        If tch_TipoLibroHonorarios = "R" Then
            wsql_cab = "" : sum_IVA = "" : sum_IVA_NC = "" : sum_IVA_Ter = ""
            TotalGeneral = "" : TotalDctoBE = "" : w_tax_codes = ""

            ' System-currency honorarios: BRUTO is BaseAmntSC, and the columns below sum WTAmntSC.
            wsql_cab = "ALTER VIEW Libro_Honorarios_SY as SELECT TOP 100 PERCENT * FROM ( " & vbCrLf & _
                " SELECT CASE WHEN OPCH.docsubtype = 'DN' THEN '3' ELSE '1' END AS TIPO, OPCH.docnum AS DOCUM, " & vbCrLf & _
                " CASE WHEN folionum IS NULL THEN OPCH.docnum ELSE folionum END AS NUMERO,OPCH.taxdate AS FECHA, " & vbCrLf & _
                " OPCH.Lictradnum AS RUT,(select OCRD.CardName from OCRD where OPCH.CardCode = OCRD.CardCode " & _
                "AND OCRD.CardType = 'S') AS DESCRIPCION, " & vbCrLf & _
                " OPCH.BaseAmntSC AS BRUTO,"

            consulta = Nothing
            dt_tax_codes = Nothing
            dt_tax_codes = obj_sql.GetTaxCodes("U_lh_fg = 'Y' ")

            If dt_tax_codes.Rows.Count() <> 0 Then
                ' Same adjacent-label grouping as Libro_Honorarios, starting from the first code's
                ' label.
                aux_Lname = dt_tax_codes.Rows(0).Item("U_Lname").ToString()
                If aux_Lname = "" Then
                    aux_Lname = Replace(dt_tax_codes.Rows(0).Item("code").ToString, "'", "''")
                End If

                For k = 0 To dt_tax_codes.Rows.Count() - 1
                    tax_type = Replace(dt_tax_codes.Rows(k).Item("code").ToString(), "'", "''")

                    If dt_tax_codes.Rows(k).Item("U_Lname").ToString() = "" Then
                        tax_lname = tax_type
                    Else
                        tax_lname = dt_tax_codes.Rows(k).Item("U_Lname").ToString()
                    End If

                    ' A change of label closes the previous column under its upper-cased label;
                    ' equal adjacent labels are added together with '+'.
                    If aux_Lname <> tax_lname Then
                        sum_IVA = sum_IVA & " AS [" & UCase(aux_Lname) & "],"
                        aux_Lname = tax_lname
                        sum_IVA = sum_IVA & " ((CASE WHEN PCH5.WTcode = '" & tax_type & "' THEN sum(PCH5.WTAmntSC)  ELSE 0 END )) "
                        w_tax_codes = w_tax_codes & "'" & tax_type & "',"
                    Else
                        If k = 0 Then
                            sum_IVA = sum_IVA & "  ((CASE WHEN PCH5.WTcode = '" & tax_type & "' THEN sum(PCH5.WTAmntSC)  ELSE 0 END))"
                        Else
                            sum_IVA = sum_IVA & " + ((CASE WHEN PCH5.WTcode = '" & tax_type & "' THEN sum(PCH5.WTAmntSC)  ELSE 0 END))"
                        End If
                        w_tax_codes = w_tax_codes & "'" & tax_type & "',"
                    End If
                Next
                ' The last column is closed with the last row's label, as in the local-currency
                ' view.
                sum_IVA = sum_IVA & " AS [" & UCase(tax_lname) & "], "
                w_tax_codes = w_tax_codes.Remove(w_tax_codes.Length - 1, 1)

                ' Same FECHACON rule as Libro_Honorarios: the category of each row's own code.
                TotalGeneral = " (OPCH.BaseAmntSC - OPCH.WTsumSC) AS TOTAL, Indicator AS CLASIF, case when (select OWHT.Category FROM OWHT WHERE WtCode = PCH5.WTCode) = 'P' THEN  ISNULL(OVPM.DocDate, {d'2000-01-01'}) ELSE  ISNULL(OPCH.DocDate,{d'2000-01-01'}) END AS FECHACON, OPCH.DocEntry, OPCH.BPLId" & vbCrLf & _
                    " FROM  OPCH  " & vbCrLf & _
                    " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OPCH.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf & _
                    " JOIN PCH5 ON OPCH.DocEntry = PCH5.AbsEntry AND PCH5.loginstanc = 0 AND OPCH.OBJTYPE = 18 " & vbCrLf & _
                    " LEFT JOIN OVPM ON OVPM.DocEntry = OPCH.ReceiptNum " & vbCrLf & _
                    " WHERE  PCH5.WTcode IN (" & w_tax_codes & ") AND PCH5.BASEABSENT = -1 AND " & vbCrLf & _
                    " PCH5.ABSENTRY NOT IN(SELECT A1.ABSENTRY FROM PCH5 A1 JOIN RPC5 A2 ON A1.ABSENTRY = A2.BASEABSENT OR A2.ABSENTRY = A1.BASEABSENT ) " & vbCrLf & _
                    " AND (OPCH.BaseAmntSC - OPCH.WTsumSC) <> 0 " & vbCrLf & _
                    " GROUP BY OPCH.DocSubType, OPCH.DocEntry, OPCH.ReceiptNum,  OPCH.DocNum, OPCH.FolioNum, " & vbCrLf & _
                    " OPCH.taxDate, OVPM.DocDate, OPCH.Lictradnum, OPCH.CardCode, " & vbCrLf & _
                    " OPCH.BaseAmntSC, OPCH.WTsumSC, PCH5.WTCode, OPCH.Indicator, " & vbCrLf & _
                    " OPCH.Docdate, OPCH.BPLId) AS a ORDER BY TIPO, FECHA, NUMERO"

                ' TOTAL is BaseAmntSC - WTsumSC, and documents where it is 0 are excluded. The
                ' GROUP BY again gives one row per document and withholding code.
                wsql = wsql_cab & sum_IVA & TotalGeneral

                Try
                    wsql = Replace(wsql, "'", "''")
                    consulta = "EXEC SP_PROCEDIMIENTO_SQL '" & wsql & "'"
                    oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    oRss.DoQuery(consulta)
                    Call LiberarObjetos(oRss)
                Catch ex As Exception
                    i = False
                    MessageBox.Show("error en query Libro Hnorarios SY ", " ", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                    Call LiberarObjetos(oRss)
                End Try
            Else
                MessageBox.Show("No Existen Códigos asociados a Libro de Honorarios", "En ZTAX", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            End If
        End If
        '------------------------- FIN DEL LIBRO DE HONORARIOS-----------------------------------------------

        If Not i Then
            ' Reached after every view has been attempted, so the warning summarises all failed
            ' queries but not the configuration or missing-code messages shown along the way.
            MessageBox.Show("Una o más Vistas no fueron Creadas Correctamente", "Verifique...", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End If
    End Sub

End Class
