Imports System.Data.SqlClient

Partial Public Class OBJSCORE_SQL

    ''' <summary>
    ''' Returns the rows of Libro_Boletas_Resumen whose warehouse (BODEGA) is ticked in lv and whose
    ''' FECHA lies between desde and hasta. desde and hasta are concatenated into the SQL unchanged,
    ''' so callers must pass complete SQL date expressions. Any error is shown in a message box, and
    ''' the caller then gets an empty table.
    ''' </summary>
    Function GetBoletas(ByVal lv As ListView, ByVal desde As String, ByVal hasta As String) As DataTable
        Dim Consulta As String
        Dim Join As String = ""
        Dim i As Integer
        ' Builds a SQL IN list from the text of every checked item, doubling single quotes inside
        ' each value. For example, checked items A and B'1 give ('A','B''1').
        For i = 0 To lv.Items.Count - 1
            If lv.Items.Item(i).Checked Then
                If Join = "" Then
                    Join = Join & "('" & Replace(lv.Items.Item(i).Text, "'", "''") & "'"
                Else
                    Join = Join & ",'" & Replace(lv.Items.Item(i).Text, "'", "''") & "'"
                End If
            End If
        Next
        Join = Join & ")"

        Dim DT_boletas As New DataTable
        Dim ClasifNull As String

        ClasifNull = GetINdicadorNulo()


        Dim dt_campos As New DataTable
        ' The select list is read from the table's live schema in ordinal order, so the query
        ' follows whatever columns Libro_Boletas_Resumen currently has.
        Consulta = "select Column_NAme from information_schema.columns where TABLE_NAME = 'Libro_Boletas_Resumen' order by ORDINAL_POSITION"
        dt_campos = DoQueryResultDT(Consulta)

        Dim Columnas As String = ""

        Try
            ' The loop stops at Count - 3, so the last two columns in ordinal order are never
            ' selected. With 10 columns, i runs 0..7 and eight LV.-prefixed names are emitted.
            For i = 0 To dt_campos.Rows.Count - 3
                If i = 0 Then
                    Columnas = Columnas & _
                    "LV." & dt_campos.Rows(i).Item(0).ToString & " "
                Else
                    Columnas = Columnas & _
                    ",LV." & dt_campos.Rows(i).Item(0).ToString & " "
                End If
            Next
        Catch ex As SqlException
            MessageBox.Show(ex.Message)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        dt_campos = Nothing
        ' The main query only runs when at least one tax code has U_lv_fg = 'Y'. Otherwise a
        ' message is shown and the empty DT_boletas is returned.
        Dim dt_codigos As DataTable = GetTaxCodes("U_lv_fg = 'Y'")
        If dt_codigos.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Ventas", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' Every sales read in this file calls ACTUALIZAR_TABLA_BRANCH immediately before its
            ' main query.
            ACTUALIZAR_TABLA_BRANCH()
            ' Rows without FOLIO are dropped. Ordering by BODEGA first keeps each warehouse's
            ' documents together, then by TIPO, FECHA and NUMERO.
            Consulta = "Select " & Columnas & "  from Libro_Boletas_Resumen LV" & _
                         "  where   LV.FOLIO IS NOT NULL and fecha BETWEEN " & desde & " and " & hasta & " and LV.BODEGA in " & Join & _
                         " order by LV.BODEGA,LV.TIPO,LV.FECHA,LV.NUMERO"
            Try
                DT_boletas = DoQueryResultDT1(Consulta)
            Catch ex As Exception
                MessageBox.Show(ex.Message & " GetBoletas_00001")
            End Try
            Return DT_boletas
        End If
        Return DT_boletas
    End Function

    ''' <summary>
    ''' Condicion is appended after WHERE exactly as given, so it must be a complete SQL boolean
    ''' expression. Nothing else filters the rows.
    ''' </summary>
    Function GetVentas(ByVal Condicion As String) As DataTable

        Dim consulta As String
        Dim dt_Ventas As New DataTable
        Dim dt_codigos As DataTable = GetTaxCodes("U_lv_fg = 'Y'")

        Dim Imprimir_decimales As Boolean = Imprime_decimales()
        Dim Imprimir_Indicador As Boolean = Imprime_Indicador()

        Dim dt_campos As New DataTable
        consulta = "select Column_NAme from information_schema.columns where TABLE_NAME = 'Libro_Ventas' AND Column_Name NOT IN ('DocEntry') order by ORDINAL_POSITION "
        dt_campos = DoQueryResultDT(consulta)

        Try
            consulta = "SELECT "
            ' Count - 3 skips the last two ordinal columns. The first six columns (index 0 to 5)
            ' and FOLIO are copied as they are. Every later column is wrapped in ROUND to 0 or 2
            ' decimals and keeps its name through AS. For example, a column X at index 7 with
            ' decimals off becomes ",ROUND(X, 0) AS X".
            For i As Integer = 0 To dt_campos.Rows.Count - 3

                If i = 0 Then
                    consulta = consulta & dt_campos.Rows(i).Item(0).ToString & " "
                Else
                    If i > 5 And Not dt_campos.Rows(i).Item(0).ToString.Trim = "FOLIO" Then
                        If Not Imprimir_decimales Then
                            consulta = consulta & ",ROUND(" & dt_campos.Rows(i).Item(0) & ", 0) AS " & dt_campos.Rows(i).Item(0).ToString & " "
                        Else
                            consulta = consulta & ",ROUND(" & dt_campos.Rows(i).Item(0) & ", 2) AS " & dt_campos.Rows(i).Item(0).ToString & " "
                        End If
                    Else
                        consulta = consulta & "," & dt_campos.Rows(i).Item(0).ToString & " "
                    End If
                End If
            Next
            ' CLASIF is added as the last column, with NULL shown as a single space, only when
            ' Imprime_Indicador is true.
            If Imprimir_Indicador Then
                consulta = consulta & ",ISNULL(CLASIF,' ')as CLASIF "
            End If
            consulta = consulta & " from Libro_Ventas where  " & Condicion
            dt_campos = Nothing
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        ' The column discovery above always runs; only the final data query depends on tax codes
        ' existing.
        If dt_codigos.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Ventas", "En ZTAX", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ACTUALIZAR_TABLA_BRANCH()
            Try
                dt_Ventas = DoQueryResultDT(consulta)
            Catch ex As Exception
                MessageBox.Show(ex.Message & " GetVentas")
            End Try
        End If
        Return dt_Ventas
    End Function


    ''' <summary>
    ''' Moneda_lv_local selects Libro_Ventas or Libro_Ventas_SY. twhere is inserted into the schema
    ''' query right after the table-name test, so it must be empty or begin with a connector such as
    ''' AND.
    ''' </summary>
    Function GetVentas(ByVal desde As String, ByVal hasta As String, ByVal bol As String, ByVal tipo_informe As Integer, ByVal Moneda_lv_local As Boolean, ByVal nro_dec As Integer,
                       ByVal twhere As String) As DataTable

        Dim Consulta As String
        Dim Imprimir_decimales As Boolean = Imprime_decimales()
        Dim Imprimir_Indicador As Boolean = Imprime_Indicador()
        Dim ClasifNull As String = GetINdicadorNulo()

        Dim dt_Ventas As New DataTable
        Dim dt_codigos As DataTable = GetTaxCodes("U_lv_fg = 'Y'")

        Dim dt_campos As New DataTable
        Dim NomTabla As String

        If Moneda_lv_local Then
            NomTabla = "Libro_Ventas"
        Else
            NomTabla = "Libro_Ventas_SY"
        End If

        Consulta = "select Column_NAme from information_schema.columns where TABLE_NAME = '" & NomTabla & "'" & twhere & " AND Column_Name NOT IN ('DocEntry') order by ORDINAL_POSITION "
        dt_campos = DoQueryResultDT(Consulta)

        Try
            Consulta = "SELECT "
            ' Count - 4 leaves out the last three ordinal columns. From index 6 on, every column,
            ' FOLIO included, is rounded. The number of decimals is 0 when decimals are off and
            ' nro_dec otherwise.
            For i As Integer = 0 To dt_campos.Rows.Count - 4

                If i = 0 Then
                    Consulta = Consulta & dt_campos.Rows(i).Item(0).ToString & " "
                Else
                    If i > 5 Then
                        If Not Imprimir_decimales Then
                            Consulta = Consulta & ",ROUND(" & dt_campos.Rows(i).Item(0) & ", 0) AS " & dt_campos.Rows(i).Item(0).ToString & " "
                        Else
                            Consulta = Consulta & ",ROUND(" & dt_campos.Rows(i).Item(0) & ", " & nro_dec & ") AS " & dt_campos.Rows(i).Item(0).ToString & " "
                        End If
                    Else
                        Consulta = Consulta & "," & dt_campos.Rows(i).Item(0).ToString & " "
                    End If
                End If
            Next
            If Imprimir_Indicador Then
                Consulta = Consulta & ",ISNULL(CLASIF,' ')as CLASIF "
            End If

            ' With bol = "Y", TIPO 6 and 7 are kept; any other value excludes them. Both branches
            ' drop rows whose CLASIF equals the null indicator, while rows with a NULL CLASIF are
            ' kept.
            If bol = "Y" Then
                Consulta = Consulta & " from " & NomTabla & " where FOLIO IS NOT NULL AND FECHA BETWEEN " & desde & " and " & hasta & " and (CLASIF IS NULL OR CLASIF <> '" & ClasifNull & "')"
            Else
                Consulta = Consulta & " from " & NomTabla & " where FOLIO IS NOT NULL AND FECHA BETWEEN " & desde & " and " & hasta & " and (CLASIF IS NULL OR CLASIF <> '" & ClasifNull & "') AND ( TIPO <> '6' AND TIPO <> '7')"
            End If
            ' For tipo_informe 1, TIPO '8' is reported as '1'. The text only matches when TIPO is
            ' the first column, because the loop emits "TIPO " followed by ",". The ORDER BY is
            ' added only in this mode, so other modes return rows unordered.
            If tipo_informe = 1 Then
                Consulta = Replace(Consulta, "SELECT TIPO ,", "SELECT CASE WHEN TIPO = '8' THEN  '1' ELSE TIPO END AS TIPO ,", 1, -1)
                Consulta = Consulta & " ORDER BY TIPO, FECHA, NUMERO"
            End If

            dt_campos = Nothing
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        If dt_codigos.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Ventas", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ACTUALIZAR_TABLA_BRANCH()
            Try
                dt_Ventas = DoQueryResultDT1(Consulta)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End If

        Return dt_Ventas
    End Function

    Function GetVentas(ByVal lv As ListView, ByVal desde As String, ByVal hasta As String, ByVal tipo_informe As Integer, ByVal incl_boletas As String) As DataTable
        Dim Consulta As String
        ' Join starts as Nothing. VB treats Nothing = "" as True, so the first checked item still
        ' opens the list with "(".
        Dim Join As String

        Dim Imprimir_decimales As Boolean = Imprime_decimales()
        Dim Imprimir_Indicador As Boolean = Imprime_Indicador()

        Dim i As Integer
        For i = 0 To lv.Items.Count - 1
            If lv.Items.Item(i).Checked Then
                If Join = "" Then
                    Join = Join & "('" & Replace(lv.Items.Item(i).Text, "'", "''") & "'"
                Else
                    Join = Join & ",'" & Replace(lv.Items.Item(i).Text, "'", "''") & "'"
                End If
            End If
        Next
        Join = Join & ")"
        Dim DT_ventas As New DataTable
        Dim ClasifNull As String
        Dim Indic_Boletas_Res As String
        ClasifNull = GetINdicadorNulo()
        Indic_Boletas_Res = GetINdicadorBoletaReserv()

        Dim dt_codigos As DataTable = GetTaxCodes("U_lv_fg = 'Y'")

        Dim dt_campos As New DataTable
        Consulta = "Select Column_NAme from information_schema.columns where TABLE_NAME = 'Libro_Ventas' AND Column_Name NOT IN ('DocEntry') order by ORDINAL_POSITION"
        dt_campos = DoQueryResultDT(Consulta)

        Dim Columnas As String
        Try
            Columnas = ""
            ' From index 6 on, CLASIF is skipped where it stands. When the indicator is printed,
            ' it is re-emitted immediately before FOLIO as ISNULL(CLASIF,' '), so its position in
            ' the output changes. All other later columns except FOLIO are rounded to 0 or 2
            ' decimals.
            For i = 0 To dt_campos.Rows.Count - 3
                If i = 0 Then
                    Columnas = Columnas & dt_campos.Rows(i).Item(0).ToString & " "
                Else
                    If i > 5 Then
                        If Not dt_campos.Rows(i).Item(0).ToString.Trim = "CLASIF" Then
                            If dt_campos.Rows(i).Item(0).ToString.Trim = "FOLIO" Then
                                If Imprimir_Indicador Then
                                    Columnas = Columnas & ",ISNULL(CLASIF,' ') AS CLASIF," & dt_campos.Rows(i).Item(0).ToString & " "
                                Else
                                    Columnas = Columnas & "," & dt_campos.Rows(i).Item(0).ToString & " "
                                End If
                            Else
                                If Not Imprimir_decimales Then
                                    Columnas = Columnas & ",ROUND(" & dt_campos.Rows(i).Item(0) & ", 0) AS " & dt_campos.Rows(i).Item(0).ToString & " "
                                Else
                                    Columnas = Columnas & ",ROUND(" & dt_campos.Rows(i).Item(0) & ", 2) AS " & dt_campos.Rows(i).Item(0).ToString & " "
                                End If
                            End If
                        End If
                    Else
                        Columnas = Columnas & "," & dt_campos.Rows(i).Item(0).ToString & " "
                    End If
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        dt_campos = Nothing
        If dt_codigos.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Ventas", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ACTUALIZAR_TABLA_BRANCH()

            ' SelectM opens a derived table, and the ") AS A" appended to SelectA closes it. The
            ' query built later puts SelectM first and SelectA last, so every branch between them
            ' ends up inside that derived table.
            Dim SelectM = " SELECT * FROM ( SELECT " & Columnas
            If tipo_informe = 1 Then
                SelectM = Replace(SelectM, "SELECT TIPO ,", "SELECT CASE WHEN TIPO = '8' THEN  '1' ELSE TIPO END AS TIPO ,", 1, -1)
            End If

            ' BODEGA is U_WHSCODE from the first [@ZFOL1] row whose U_folpref equals FOLIO and
            ' whose U_TIPO equals TIPO, or 'XX' when that code is null. The same subquery is
            ' repeated in the WHERE clause to keep only the ticked warehouses.
            SelectM = SelectM & ",(SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F" & _
                              " where LV.FOLIO = F.U_folpref and LV.TIPO = F.U_TIPO ) as BODEGA" & _
                              " FROM  Libro_Ventas LV where (CLASIF IS NULL OR CLASIF <> '" & ClasifNull & "') AND fecha BETWEEN " & desde & " and " & hasta & " and " & _
                              " (SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F" & _
                              " where LV.FOLIO = F.U_folpref and LV.TIPO = F.U_TIPO ) in " & Join & " "

            If incl_boletas = "N" Then
                SelectM = SelectM & " AND (TIPO <> '6' AND TIPO <> '7') "
            End If

            ' The SelectBL branch links through [@ZFOL1] only for rows whose CLASIF is the
            ' reserved ticket indicator with TIPO 6. It never gets the TIPO '8' rewrite, and it is
            ' used only when incl_boletas is "Y".
            Dim SelectBL = "SELECT " & Columnas

            SelectBL = SelectBL & ",(SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F" & _
                     " where LV.FOLIO = F.U_folpref and   LV.CLASIF = '" & Indic_Boletas_Res & "' AND TIPO = '6' ) as BODEGA" & _
                    " FROM Libro_Ventas LV  where (CLASIF IS NULL OR CLASIF <> '" & ClasifNull & "') AND fecha BETWEEN " & desde & " and " & hasta & " and " & _
                     " (SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F" & _
                     " where LV.FOLIO = F.U_folpref and   LV.CLASIF = '" & Indic_Boletas_Res & "' AND TIPO = '6' ) in " & Join & " "

            Dim SelectT As String = "SELECT " & Columnas
            If tipo_informe = 1 Then
                SelectT = Replace(SelectT, "SELECT TIPO ,", "SELECT CASE WHEN TIPO = '8' THEN  '1' ELSE TIPO END AS TIPO ,", 1, -1)
            End If
            ' The SelectT branch looks up the warehouse only when the row's TIPO is '9'. For other
            ' rows the subquery yields NULL, so they fail the IN test.
            SelectT = SelectT & ",(SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F" & _
                             " where LV.FOLIO = F.U_folpref and LV.TIPO = '9' ) as BODEGA" & _
                             " FROM Libro_Ventas LV  where (CLASIF IS NULL OR CLASIF <> '" & ClasifNull & "')" & _
                             " AND fecha BETWEEN " & desde & " and " & hasta & "  and (SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F" & _
                             " where LV.FOLIO = F.U_folpref and LV.TIPO = '9' ) in " & Join & " "
            If incl_boletas = "N" Then
                SelectT = SelectT & " AND (TIPO <> '6' AND TIPO <> '7') "
            End If

            Dim SelectA = "SELECT " & Columnas
            If tipo_informe = 1 Then
                SelectA = Replace(SelectA, "SELECT TIPO ,", "SELECT CASE WHEN TIPO = '8' THEN  '1' ELSE TIPO END AS TIPO ,", 1, -1)
            End If
            ' The SelectA branch does the same lookup for TIPO 'A'. It is always the last branch,
            ' which is why the derived-table alias is appended here.
            SelectA = SelectA & ",(SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F" & _
                             " where LV.FOLIO = F.U_folpref and LV.TIPO = 'A' ) as BODEGA " & _
                             " FROM Libro_Ventas LV  where (CLASIF IS NULL OR CLASIF <> '" & ClasifNull & "')" & _
                             " AND fecha  BETWEEN " & desde & " and " & hasta & " and (SELECT TOP 1 isnull(F.U_WHSCODE,'XX') from [@ZFOL1] F" & _
                             " where LV.FOLIO = F.U_folpref and LV.TIPO = 'A' ) in " & Join & " "

            If incl_boletas = "N" Then
                SelectA = SelectA & " AND (TIPO <> '6' AND TIPO <> '7') "
            End If
            SelectA = SelectA & " ) AS A "

            Dim Consulta_todas As String
            If incl_boletas = "Y" Then
                ' UNION, rather than UNION ALL, drops identical rows produced by more than one
                ' branch.
                Consulta_todas = SelectM & " UNION " & SelectBL & " UNION " & SelectT & " UNION " & SelectA
            Else
                Consulta_todas = SelectM & " UNION " & SelectT & " UNION " & SelectA
            End If

            ' Quotes are doubled because the whole statement travels as a single string literal
            ' inside the EXEC of SP_PROCEDIMIENTO_SQL.
            Consulta_todas = Replace(Consulta_todas, "'", "''")
            ' The view name carries a timestamp to the second, for example LVBOD_ followed by
            ' yyyyMMdd_HHmmss, so runs in different seconds create different views.
            Dim View_LV As String = "LVBOD_" & Format(Date.Now, "yyyyMMdd_HHmmss")

            Dim Consulta_vista As String = "CREATE VIEW " & View_LV & " AS " & Consulta_todas

            Consulta = "EXEC SP_PROCEDIMIENTO_SQL '" & Consulta_vista & "'"

            ' oRss is released through Consultas.LiberarObjetos and fetched again from
            ' Eventos.diCnn before each of the three steps: create, select and drop.
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                oRss.DoQuery(Consulta)
            Catch ex As Exception
                ' If the view cannot be created, the method returns the empty table immediately
                ' and does not attempt the DROP.
                App.MessageBox("Error al crear vista " & View_LV & "")
                Consultas.LiberarObjetos(oRss)
                Return DT_ventas
            End Try

            Try
                Consultas.LiberarObjetos(oRss)
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' The rows are read back through the view in BODEGA, TIPO, FECHA, NUMERO order
                ' using DoQueryResultDT. The recordset is not used for this read.
                Consulta_todas = " SELECT * FROM " & View_LV & " order by BODEGA,TIPO,FECHA,NUMERO "
                Consulta = "EXEC SP_PROCEDIMIENTO_SQL '" & Consulta_todas & "'"
                DT_ventas = DoQueryResultDT(Consulta)
                Consultas.LiberarObjetos(oRss)
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Catch ex As Exception
                App.MessageBox("Error en select  " & View_LV & "")
                Consultas.LiberarObjetos(oRss)
                ' When the read fails, the method returns Nothing instead of an empty table, so
                ' callers must handle Nothing.
                DT_ventas = Nothing
            End Try

            ' The DROP runs whether or not the read succeeded. Any error from it is swallowed
            ' after releasing the recordset.
            Try
                Consultas.LiberarObjetos(oRss)
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Consulta_vista = "DROP VIEW  " & View_LV
                Consulta = "EXEC SP_PROCEDIMIENTO_SQL '" & Consulta_vista & "'"
                oRss.DoQuery(Consulta)
                Consultas.LiberarObjetos(oRss)
            Catch ex As Exception
                Consultas.LiberarObjetos(oRss)
            End Try

        End If
        Return DT_ventas
    End Function

End Class
