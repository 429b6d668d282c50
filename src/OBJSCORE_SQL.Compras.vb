Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports SAPbouiCOM
Imports SAPbobsCOM
Partial Public Class OBJSCORE_SQL
    ''' <summary>
    ''' Returns the sales-book rows for the warehouses checked in the ListView. It builds a
    ''' four-part UNION, runs it as a temporary view through SP_PROCEDIMIENTO_SQL, reads the view
    ''' back sorted, then drops the view. An empty table comes back when no sales tax code is
    ''' flagged or the view cannot be created; Nothing comes back when reading the view fails.
    ''' </summary>
    Public Function GetVentas_Vinculados(lv As System.Windows.Forms.ListView, desde As String, hasta As String, tipo_informe As Integer, incl_boletas As String) As System.Data.DataTable
        Dim where As String
        Dim IMP_DEC As Boolean = Imprime_decimales()
        Dim imp_ind As Boolean = Imprime_Indicador()
        Dim sql As String
        ' Each checked item's text becomes a quoted entry of an IN list, with inner quotes
        ' doubled, so checking A and B gives ('A','B'). where starts as Nothing, which VB treats
        ' as equal to "", so the first checked item opens the parenthesis.
        For i As Integer = 0 To lv.Items.Count - 1 Step 1
            If lv.Items.Item(i).Checked = True Then
                If where = "" Then
                    where = where & "('" & Replace(lv.Items.Item(i).Text, "'", "''") & "'"
                Else
                    where = where & ",'" & Replace(lv.Items.Item(i).Text, "'", "''") & "'"
                End If
            End If
        Next
        where = where & ")"
        Dim dt As New System.Data.DataTable
        Dim INDICADOR_NULO As String
        INDICADOR_NULO = GetINdicadorNulo()
        Dim INDICADOR_BOL As String
        INDICADOR_BOL = GetINdicadorBoletaReserv()
        Dim dt_taxes As System.Data.DataTable
        dt_taxes = GetTaxCodes("U_lv_fg = 'Y'")
        Dim coluimnas As New System.Data.DataTable
        ' Column names come in ordinal order with DocEntry excluded, so the SELECT list follows
        ' the table's own layout.
        sql = "Select Column_NAme from information_schema.columns where TABLE_NAME = 'Libro_Ventas' AND Column_Name NOT IN ('DocEntry') order by ORDINAL_POSITION"
        coluimnas = DoQueryResultDT(sql)
        Dim columnas As String
        Try
            columnas = ""

            ' The loop stops at Count - 3, so the last two columns are left out. For example, with
            ' 10 columns, indices 0 to 7 are used. Index 0 gets no leading comma, indices 1 to 5
            ' are copied as they are, and from index 6 on each value is rounded to 0 or 2 decimals
            ' according to Imprime_decimales.
            For i = 0 To coluimnas.Rows.Count - 3 Step 1
                If i = 0 Then
                    columnas = columnas & coluimnas.Rows(i).Item(0).ToString & " "
                Else
                    If i > 5 Then
                        ' CLASIF is dropped at its own position. It is put back just before FOLIO
                        ' only when Imprime_Indicador is true.
                        If coluimnas.Rows(i).Item(0).ToString.Trim = "CLASIF" Then
                        ElseIf coluimnas.Rows(i).Item(0).ToString.Trim = "FOLIO" Then
                            If imp_ind = True Then
                                columnas = columnas & ",ISNULL(CLASIF,' ') AS CLASIF," & coluimnas.Rows(i).Item(0).ToString & " "
                            Else
                                columnas = columnas & "," & coluimnas.Rows(i).Item(0).ToString & " "

                            End If
                        Else
                            If IMP_DEC = False Then
                                columnas = columnas & ",ROUND(" & coluimnas.Rows(i).Item(0) & ", 0) AS " & coluimnas.Rows(i).Item(0).ToString & " "
                            Else
                                columnas = columnas & ",ROUND(" & coluimnas.Rows(i).Item(0) & ", 2) AS " & coluimnas.Rows(i).Item(0).ToString & " "
                            End If
                        End If

                    Else
                        columnas = columnas & "," & coluimnas.Rows(i).Item(0).ToString & " "
                    End If
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        coluimnas = Nothing

        ' The tax-code check runs after the column list is built. If no code is flagged, the empty
        ' table is returned before any query runs.
        If dt_taxes.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Ventas", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return dt
        End If

        ACTUALIZAR_TABLA_BRANCH()

        ' The derived table opened here is closed by the " ) AS A " added to sql_nc, the last
        ' UNION part, so it wraps every part.
        sql = " SELECT * FROM ( SELECT " & columnas
        ' The Replace only matches when the first column is TIPO, giving the text "SELECT TIPO ,".
        ' It then maps TIPO '8' to '1'. sql_bol does not go through this replacement.
        If tipo_informe = 1 Then
            sql = Replace(sql, "SELECT TIPO ,", "SELECT CASE WHEN TIPO = '8' THEN  '1' ELSE TIPO END AS TIPO ,")
        End If

        ' BODEGA is looked up in [@ZFOL1] by folio, type and series. The same subquery is repeated
        ' in the WHERE clause, so a row is kept only if its warehouse is in the checked list.
        ' desde and hasta are inserted as they are, so they must already be SQL date expressions.
        sql = sql & ",(SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F where LV.FOLIO = F.U_folpref and LV.TIPO = F.U_TIPO    And F.U_Series=LV.Series)  as BODEGA FROM  Libro_Ventas LV  where (CLASIF Is NULL Or CLASIF <> '" & INDICADOR_NULO & "') AND fecha BETWEEN " & desde & " and " & hasta & " and  (SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F  where LV.FOLIO = F.U_folpref And LV.TIPO = F.U_TIPO And F.U_Series=LV.Series) in " & where & " "
        ' With incl_boletas "N", rows with TIPO 6 or 7 are excluded from this part and from the
        ' parts built below.
        If incl_boletas = "N" Then
            sql = sql & " And (TIPO <> '6' AND TIPO <> '7') "
        End If

        Dim sql_bol, sql_and As String
        sql_bol = "SELECT " & columnas
        ' For this part the warehouse is matched by folio alone, and only when the row's CLASIF
        ' equals the reserved-boleta indicator and TIPO is '6'.
        sql_bol = sql_bol & ",(SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F where LV.FOLIO = F.U_folpref and   LV.CLASIF = '" & INDICADOR_BOL & "' AND TIPO = '6' ) as BODEGA FROM Libro_Ventas LV  where (CLASIF IS NULL OR CLASIF <> '" & INDICADOR_NULO & "') AND fecha BETWEEN " & desde & " and " & hasta & " and  (SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F where LV.FOLIO = F.U_folpref and   LV.CLASIF = '" & INDICADOR_BOL & "' AND TIPO = '6' ) in " & where & " "

        sql_and = "SELECT " & columnas
        If tipo_informe = 1 Then
            sql_and = Replace(sql_and, "SELECT TIPO ,", "SELECT CASE WHEN TIPO = '8' THEN  '1' ELSE TIPO END AS TIPO ,")
        End If
        ' For rows of TIPO '9' the warehouse is found by folio only, with no series match.
        sql_and = sql_and & ",(SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F where LV.FOLIO = F.U_folpref and LV.TIPO = '9' ) as BODEGA FROM Libro_Ventas LV  where (CLASIF IS NULL OR CLASIF <> '" & INDICADOR_NULO & "') AND fecha BETWEEN " & desde & " and " & hasta & "  and (SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F where LV.FOLIO = F.U_folpref and LV.TIPO = '9' ) in " & where & " "
        If incl_boletas = "N" Then
            sql_and = sql_and & " AND (TIPO <> '6' AND TIPO <> '7') "
        End If

        Dim sql_nc As String
        sql_nc = "SELECT " & columnas
        If tipo_informe = 1 Then
            sql_nc = Replace(sql_nc, "SELECT TIPO ,", "SELECT CASE WHEN TIPO = '8' THEN  '1' ELSE TIPO END AS TIPO ,")
        End If
        ' Rows of TIPO 'A' use the same folio-only warehouse lookup.
        sql_nc = sql_nc & ",(SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F where LV.FOLIO = F.U_folpref and LV.TIPO = 'A' ) as BODEGA  FROM Libro_Ventas LV  where (CLASIF IS NULL OR CLASIF <> '" & INDICADOR_NULO & "') AND fecha  BETWEEN " & desde & " and " & hasta & " and (SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F where LV.FOLIO = F.U_folpref and LV.TIPO = 'A' ) in " & where & " "
        If incl_boletas = "N" Then
            sql_nc = sql_nc & " AND (TIPO <> '6' AND TIPO <> '7') "
        End If
        sql_nc = sql_nc & " ) AS A "

        ' UNION removes rows that are identical across the parts, so a row matched by two parts
        ' appears once.
        If incl_boletas = "Y" Then
            sql = sql & " UNION " & sql_bol & " UNION " & sql_and & " UNION " & sql_nc
        Else
            sql = sql & " UNION " & sql_and & " UNION " & sql_nc

        End If
        ' Every single quote is doubled because the whole CREATE VIEW text is passed as one string
        ' literal to SP_PROCEDIMIENTO_SQL. For example, CLASIF <> 'X' becomes CLASIF <> ''X''.
        sql = Replace(sql, "'", "''")
        Dim sqlrq As String
        ' The view name carries the current time to the second, in the form LVBOD_yyyyMMdd_HHmmss.
        Dim vista As String = "LVBOD_" & Format(System.DateTime.Now, "yyyyMMdd_HHmmss")
        sqlrq = "CREATE VIEW " & vista & " AS " & sql
        sql = "EXEC SP_PROCEDIMIENTO_SQL '" & sqlrq & "'"
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            ' If the view cannot be created, the still-empty table is returned and the select and
            ' drop steps are skipped.
            oRss.DoQuery(sql)
        Catch ex As Exception
            App.MessageBox("Error al crear vista " & vista & "", 1, "Ok", "", "")

            Consultas.LiberarObjetos(oRss)
            Return dt
        End Try

        Try
            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The select text contains no quotes, so it can be wrapped in SP_PROCEDIMIENTO_SQL
            ' without doubling.
            sql = " SELECT * FROM " & vista & " order by BODEGA,TIPO,FECHA,NUMERO "
            sql = "EXEC SP_PROCEDIMIENTO_SQL '" & sql & "'"
            dt = DoQueryResultDT(sql)
            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Catch ex As Exception
            App.MessageBox("Error en select  " & vista & "", 1, "Ok", "", "")

            Consultas.LiberarObjetos(oRss)
            ' After a failed read dt is set to Nothing, so callers must handle Nothing as well as
            ' an empty table.
            dt = Nothing
        End Try
        ' The drop runs whether or not the read succeeded. A failed drop only shows a message, and
        ' dt is still returned.
        Try
            Consultas.LiberarObjetos(oRss)
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            sqlrq = "DROP VIEW  " & vista
            sql = "EXEC SP_PROCEDIMIENTO_SQL '" & sqlrq & "'"
            oRss.DoQuery(sql)
            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            App.MessageBox("Error al eliminar vista " & vista & "", 1, "Ok", "", "")
            Consultas.LiberarObjetos(oRss)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Reads the purchase book, from Libro_compras or Libro_compras_SY according to
    ''' Moneda_lv_local. It builds the SELECT from column metadata and runs it with DoQueryResultDT1
    ''' once sales tax codes are confirmed.
    ''' </summary>
    Public Function GetCompras(desde As String, hasta As String, tipo As String, Moneda_lv_local As Boolean, nro_dec As Integer, twhere As String) As System.Data.DataTable
        Dim dt As New System.Data.DataTable
        Dim IMP_DEC As Boolean = Imprime_decimales()
        Dim imp_ind As Boolean = Imprime_Indicador()
        Dim sql As String
        Dim columnas As String
        Dim INDICADOR_NULO As String
        INDICADOR_NULO = GetINdicadorNulo()

        Dim coluimnas As New System.Data.DataTable
        Dim LIBRO As String
        If Moneda_lv_local = True Then
            LIBRO = "Libro_compras"
        Else
            LIBRO = "Libro_compras_SY"

        End If

        ' twhere is appended right after the table-name test, so it must be empty or begin with a
        ' connective such as AND.
        sql = "select Column_NAme from information_schema.columns where TABLE_NAME = '" & LIBRO & "'" & twhere & " AND Column_Name NOT IN ('DocEntry') order by ORDINAL_POSITION "
        coluimnas = DoQueryResultDT(sql)
        Try
            sql = "SELECT "
            ' Count - 4 leaves out the last three columns. Index 0 is always replaced by the
            ' computed TIPO expression, whatever that column is named.
            For i = 0 To coluimnas.Rows.Count - 4 Step 1
                If i = 0 Then
                    If tipo = "1" Then
                        ' TIPO '6' is tested first, so it becomes '1' even when dated before
                        ' desde. A TIPO '1' row with FECHA before desde becomes 0.
                        sql = sql & "CASE WHEN TIPO = '6' THEN '1' ELSE CASE WHEN FECHA < " & desde & " and TIPO = '1' THEN 0 ELSE TIPO END END AS TIPO"
                    Else
                        sql = sql & "CASE WHEN FECHA < " & desde & " and TIPO = '1' THEN 0 ELSE  TIPO END AS TIPO "
                    End If
                Else
                    ' From index 6 on, NULLs become 0 before rounding to 0 or nro_dec decimals.
                    If i > 5 Then
                        If IMP_DEC = False Then
                            sql = sql & ",ROUND(ISNULL(" & coluimnas.Rows(i).Item(0) & ", 0),0) AS " & coluimnas.Rows(i).Item(0).ToString & " "
                        Else
                            sql = sql & ",ROUND(ISNULL(" & coluimnas.Rows(i).Item(0) & ", 0)," & nro_dec & ") AS " & coluimnas.Rows(i).Item(0).ToString & " "
                        End If
                    Else
                        sql = sql & "," & coluimnas.Rows(i).Item(0).ToString & " "
                    End If
                End If
            Next
            ' When indicator printing is on, CLASIF is added at the end with NULL shown as a
            ' blank.
            If imp_ind = True Then
                sql = sql & ",ISNULL(CLASIF,' ')as CLASIF "
            End If
            ' Rows are filtered on FECHACON while the TIPO expression compares FECHA. This is how
            ' a document dated before the period but booked inside it gets TIPO 0. Rows with a
            ' NULL CLASIF are kept explicitly.
            sql = sql & " from " & LIBRO & " where FECHACON BETWEEN " & desde & " and " & hasta & " and (CLASIF <> '" & INDICADOR_NULO & "' or CLASIF IS NULL)"
            ' Sorting on LEN(NUMERO) before NUMERO puts numeric text in numeric order, so '9'
            ' comes before '10'.
            If tipo = "1" Then
                sql = sql & " ORDER BY TIPO, FECHA, LEN(NUMERO), NUMERO "
            End If
            coluimnas = Nothing
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Dim dt_taxes As System.Data.DataTable
        dt_taxes = GetTaxCodes("U_lc_fg = 'Y'")


        If dt_taxes.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Compras", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return dt
        End If

        ACTUALIZAR_TABLA_BRANCH()
        dt = DoQueryResultDT1(sql)

        Return dt

    End Function
    Public Function GetCompras29(desde As String, hasta As String, libro As String, nro_dec As Int16, total_rzg As String, twhere As String) As System.Data.DataTable
        Dim dt As New System.Data.DataTable
        Dim sql As String
        Dim columnas As String
        Dim INDICADOR_NULO As String
        INDICADOR_NULO = GetINdicadorNulo()
        Dim IMP_DEC As Boolean = Imprime_decimales()
        Dim coluimnas As New System.Data.DataTable
        Dim TotalCOMP As Double
        If total_rzg = "Y" Then
            TotalCOMP = 50
        Else
            TotalCOMP = 0
        End If
        Dim groupby, sql2 As String
        groupby = ""
        sql2 = "select Column_NAme from information_schema.columns where TABLE_NAME = '" & libro & "'" & twhere & " AND Column_Name NOT IN ('DocEntry') order by ORDINAL_POSITION "
        coluimnas = DoQueryResultDT(sql2)
        ' With total_rzg "Y", CLASIF is 0 for rows of TIPO 1 or 5 dated before desde; otherwise
        ' U_CLASIF is returned as ZCLASIF.
        If total_rzg = "Y" Then
            sql = "SELECT  CASE WHEN FECHA < " & desde & " AND TIPO IN ('1','5') THEN 0 ELSE Z.U_CLASIF END AS CLASIF,TIPO "
        Else
            sql = "select  Z.U_CLASIF AS ZCLASIF,TIPO "
        End If

        Try


            ' Index 0 is skipped because TIPO is already selected. CLASIF is aliased JCLASIF.
            ' Columns past index 5, other than FECHACON, are summed. The remaining columns are
            ' listed plainly and added to groupby so the aggregate stays valid.
            For i = 0 To coluimnas.Rows.Count - 1 Step 1
                If i > 0 Then

                    If coluimnas.Rows(i).Item(0).ToString = "CLASIF" Then
                        sql = sql & ",L." & coluimnas.Rows(i).Item(0).ToString & " AS JCLASIF "
                    Else
                        If i > 5 And coluimnas.Rows(i).Item(0).ToString.Trim <> "FECHACON" Then
                            If IMP_DEC = False Then
                                sql = sql & ",ROUND(SUM(" & coluimnas.Rows(i).Item(0) & "), 0) AS " & coluimnas.Rows(i).Item(0).ToString & " "
                            Else
                                sql = sql & ",ROUND(SUM(" & coluimnas.Rows(i).Item(0) & ")," & nro_dec & ") AS " & coluimnas.Rows(i).Item(0).ToString & " "
                            End If
                        Else
                            sql = sql & "," & coluimnas.Rows(i).Item(0).ToString & " "

                            ' groupby is comma-separated, for example FECHA,NUMERO ,FECHACON with
                            ' trailing spaces.
                            If groupby = "" Then
                                groupby = coluimnas.Rows(i).Item(0).ToString
                            Else
                                groupby = groupby & "," & coluimnas.Rows(i).Item(0).ToString & " "
                            End If
                        End If
                    End If
                End If
            Next
            If total_rzg = "Y" Then
                sql = sql & ",Z.NAME, CASE WHEN FECHA < " & desde & " AND TIPO IN ('1','5') THEN 0 ELSE Z.U_CLASIF END AS PCLASIF "

                ' The inner join and the <> test drop rows whose CLASIF is NULL or has no Code in
                ' [@ZCLA1]. Only classifications with U_Libro 'C' are kept.
                sql = sql & "  from " & libro & " L JOIN [@ZCLA1] Z ON L.CLASIF = Z.CODE  where L.FECHACON BETWEEN " & desde & " and " & hasta & " and L.CLASIF <> '" & INDICADOR_NULO & "' AND Z.U_Libro = 'C' "

                ' NAME, U_CLASIF, TIPO and CLASIF are added to the grouping because they appear in
                ' the SELECT list outside any SUM.
                sql = sql & "GROUP BY " & groupby & ",Z.NAME, Z.U_CLASIF, TIPO, L.CLASIF "

                sql = sql & "ORDER BY Z.U_CLASIF,L.CLASIF,TIPO, FECHA,FECHACON, NUMERO "
            Else
                sql = sql & ",Z.NAME, Z.U_CLASIF AS PCLASIF "

                sql = sql & "  from " & libro & " L JOIN [@ZCLA1] Z ON L.CLASIF = Z.CODE  where L.FECHACON BETWEEN " & desde & " and " & hasta & " and L.CLASIF <> '" & INDICADOR_NULO & "' AND Z.U_Libro = 'C' "

                sql = sql & "GROUP BY " & groupby & ",Z.NAME, Z.U_CLASIF, TIPO, L.CLASIF "
                ' ORDER BY can use the PCLASIF alias because SQL Server resolves SELECT aliases in
                ' ORDER BY.
                sql = sql & "ORDER BY PCLASIF,L.CLASIF,TIPO, FECHA,FECHACON, NUMERO "

            End If
            coluimnas = Nothing
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Dim dt_taxes As System.Data.DataTable
        dt_taxes = GetTaxCodes("U_lc_fg = 'Y'")

        ' If no purchase tax code is flagged, the empty table is returned before the query runs.
        If dt_taxes.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Compras", "En ZTAX", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return dt

        End If

        ACTUALIZAR_TABLA_BRANCH()
        ' A failing query only shows its message, and the empty table created at the start is
        ' returned.
        Try
            dt = DoQueryResultDT1(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Return dt

    End Function
End Class
