Imports System.Runtime.InteropServices
Imports SAPbobsCOM
Imports SAPbouiCOM



Partial Public Class OBJSCORE_HANA


#Region "Ventas"
    ''' <summary>
    ''' Builds the sales book for the checked warehouses and a date range by putting a union of
    ''' several selects over the LIBRO_VENTAS view into a temporary view, reading that view back and
    ''' then dropping it. desde and hasta are pasted into the SQL as they are, so the caller passes
    ''' them already in SQL form. incl_boletas is only compared with "Y" and "N". On an early
    ''' failure the empty table created below is returned.
    ''' </summary>
    Public Function GetVentas(ByVal lv As System.Windows.Forms.ListView, ByVal desde As String, ByVal hasta As String, ByVal tipo_informe As Integer, ByVal incl_boletas As String) As System.Data.DataTable

        Dim str_sql As String
        Dim str_where As String = Nothing
        Dim decimales As Boolean = Imprime_decimales()
        Dim Imprimir_Indicador As Boolean = Imprime_Indicador()
        Dim IndNULO As String

        Dim count As Int32
        Dim sql As String, sql_boleta As String, sql_nc As String, sql_er As String
        Dim dt_sql As System.Data.DataTable
        Dim indBoletaRes As String
        Dim dt_Impuestos As System.Data.DataTable
        Dim dt_ColExcluidas As System.Data.DataTable
        Dim ColImpsql As String


        ' Collects the text of each checked ListView item into a quoted SQL IN list and doubles
        ' any single quotes. str_where starts as Nothing, which VB compares equal to "", so the
        ' first checked item opens the parenthesis. For example, checked items 01 and B'2 give
        ' ('01','B''2').
        For count = 0 To lv.Items.Count - 1
            If lv.Items(count).Checked Then
                If str_where = "" Then
                    str_where = str_where & "('" & Replace(lv.Items(count).Text, "'", "''") & "'"
                Else
                    str_where = str_where & ",'" & Replace(lv.Items(count).Text, "'", "''") & "'"
                End If
            End If
        Next
        str_where = str_where & ")"

        dt_sql = New System.Data.DataTable
        IndNULO = GetINdicadorNulo()
        indBoletaRes = GetINdicadorBoletaReserv()
        ' Only the row count of this result is used: when no tax code is flagged U_Lv_fg = 'Y',
        ' the function returns the empty table below.
        dt_Impuestos = GetTaxCodes("""U_Lv_fg"" = 'Y'")
        dt_ColExcluidas = New System.Data.DataTable
        ' Lists the view's columns in their defined order, leaving out DocEntry. This order
        ' decides which columns are passed through, rounded or moved in the loop below.
        Dim vSqlCol As String = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS"" " &
                                    "WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND ""VIEW_NAME"" = 'LIBRO_VENTAS' " &
                                    "AND ""COLUMN_NAME"" NOT IN ('DocEntry') ORDER BY ""POSITION"""

        dt_ColExcluidas = DoQueryResultDT(vSqlCol)

        Try
            ColImpsql = ""
            ' The last two columns in the list are never selected. Position 0 goes in with no
            ' leading comma and positions 1 to 5 go in unchanged. From position 6 on, CLASIF is
            ' dropped from its own place and, when the indicator is printed, put back just before
            ' FOLIO. FOLIO is kept as it is, and every other column is rounded to 0 decimals, or
            ' to 2 when decimals are printed, under its own name. For example, a column NETO at
            ' position 8 with decimals off becomes , ROUND("NETO", 0) AS "NETO".
            For b As Integer = 0 To dt_ColExcluidas.Rows.Count - 3
                If b = 0 Then
                    ColImpsql = ColImpsql & """" & dt_ColExcluidas.Rows(b).Item(0).ToString() & """"
                Else
                    If b > 5 Then

                        If dt_ColExcluidas.Rows(b).Item(0).ToString().Trim() <> "CLASIF" Then
                            If dt_ColExcluidas.Rows(b).Item(0).ToString().Trim() = "FOLIO" Then
                                If Imprimir_Indicador = True Then ' Si indicador es TRUE
                                    ColImpsql = ColImpsql & ", IFNULL(""CLASIF"",' ') AS ""CLASIF"", """ & dt_ColExcluidas.Rows(b).Item(0).ToString() & """ "
                                Else
                                    ColImpsql = ColImpsql & ", """ & dt_ColExcluidas.Rows(b).Item(0).ToString() & """ "
                                End If
                            Else
                                If decimales = False Then
                                    ColImpsql = ColImpsql & ", ROUND(""" & dt_ColExcluidas.Rows(b).Item(0) & """, 0) AS """ & dt_ColExcluidas.Rows(b).Item(0).ToString() & """ "
                                Else ' Si es TRUE
                                    ColImpsql = ColImpsql & ", ROUND(""" & dt_ColExcluidas.Rows(b).Item(0) & """, 2) AS """ & dt_ColExcluidas.Rows(b).Item(0).ToString() & """ "
                                End If
                            End If
                        End If
                    Else
                        ColImpsql = ColImpsql & ", """ & dt_ColExcluidas.Rows(b).Item(0).ToString() & """ "
                    End If
                End If
            Next
        Catch ex As System.Data.Odbc.OdbcException
            MessageBox.Show(ex.Message)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


        dt_ColExcluidas = Nothing

        If dt_Impuestos.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Ventas", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
            GetVentas = dt_sql
            Exit Function
        End If

        ACTUALIZAR_TABLA_BRANCH()

        ' The opening SELECT * FROM ( is closed by ) AS A at the end of the credit-note select, so
        ' the whole union sits inside one derived table.
        sql = " SELECT * FROM ( SELECT " & ColImpsql
        ' This replacement matches only when TIPO is the first view column, because the pattern
        ' depends on position 0 being written with no leading comma. When it matches, type '8' is
        ' reported as '1' in report mode 1.
        If tipo_informe = 1 Then
            sql = Replace(sql, "SELECT ""TIPO"",", "SELECT CASE WHEN ""TIPO"" = '8' THEN '1' ELSE ""TIPO"" END AS ""TIPO"" ,")
        End If
        ' BODEGA is the warehouse of the @ZFOL1 row whose folio and type match the document, or
        ' 'XX' when none matches. With bRownumber set it comes from a left join limited to the
        ' lowest matching U_Tipo; otherwise it comes from a TOP 1 subquery. A row is kept when
        ' CLASIF does not hold the null indicator, the date is within the range and the warehouse
        ' is in the checked list.
        sql = sql & "," & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = F.""U_Tipo"" )") & " AS ""BODEGA"" FROM """ & BaseHANA & """.""LIBRO_VENTAS"" LV " & IIf(bRownumber, " LEFT OUTER JOIN """ & BaseHANA & """.""@ZFOL1"" F ON LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = F.""U_Tipo"" AND F.""U_Tipo""=(SELECT MIN(C.""U_Tipo"") FROM """ & BaseHANA & """.""@ZFOL1"" C WHERE LV.""FOLIO"" = C.""U_FolPref"" AND LV.""TIPO"" = C.""U_Tipo"") ", "") & " WHERE (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & IndNULO & "') AND ""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND " & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = F.""U_Tipo"" )") & " IN " & str_where & " "
        ' With incl_boletas "N", types '6' and '7' are filtered out of this part and also out of
        ' the type '9' and 'A' parts.
        If incl_boletas = "N" Then
            sql = sql & " AND (""TIPO"" <> '6' AND ""TIPO"" <> '7') "
        End If

        ' Same shape as the main select, but the warehouse lookup is tied to folio type '6'. This
        ' part is used only when incl_boletas is "Y", so it has no type filter.
        sql_boleta = "SELECT " & ColImpsql
        sql_boleta = sql_boleta & "," & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = '6' )") & " AS ""BODEGA"" " & " FROM """ & BaseHANA & """.""LIBRO_VENTAS"" LV " & IIf(bRownumber, " LEFT OUTER JOIN """ & BaseHANA & """.""@ZFOL1"" F ON LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = F.""U_Tipo"" AND F.""U_Tipo""='6' ", "") & " WHERE (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & IndNULO & "') AND ""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND " & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = '6' )") & " IN " & str_where & " "

        ' Same shape as the main select, with the warehouse lookup tied to folio type '9' and the
        ' same mode 1 type mapping.
        sql_er = "SELECT " & ColImpsql
        If tipo_informe = 1 Then
            sql_er = Replace(sql_er, "SELECT ""TIPO"",", "SELECT CASE WHEN ""TIPO"" = '8' THEN '1' ELSE ""TIPO"" END AS ""TIPO"" ,")
        End If
        sql_er = sql_er & ", " & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = '9' )") & " AS ""BODEGA"" FROM """ & BaseHANA & """.""LIBRO_VENTAS"" LV " & IIf(bRownumber, " LEFT OUTER JOIN """ & BaseHANA & """.""@ZFOL1"" F ON LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = F.""U_Tipo"" AND F.""U_Tipo""='9' ", "") & " WHERE (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & IndNULO & "') AND ""FECHA"" BETWEEN " & desde & " AND " & hasta & " " & " AND " & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO""  = '9' )") & " IN " & str_where & " "
        If incl_boletas = "N" Then
            sql_er = sql_er & " AND (""TIPO"" <> '6' AND ""TIPO"" <> '7') "
        End If

        ' Same shape again, with the warehouse lookup tied to type 'A'.
        sql_nc = "SELECT " & ColImpsql
        If tipo_informe = 1 Then
            sql_nc = Replace(sql_nc, "SELECT ""TIPO"",", "SELECT CASE WHEN ""TIPO"" = '8' THEN '1' ELSE ""TIPO"" END AS ""TIPO"" ,")
        End If
        sql_nc = sql_nc & ", " & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = 'A' )") & " AS ""BODEGA"" " & " FROM """ & BaseHANA & """.""LIBRO_VENTAS"" LV " & IIf(bRownumber, " LEFT OUTER JOIN """ & BaseHANA & """.""@ZFOL1"" F ON LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" ='A' ", "") & " WHERE (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & IndNULO & "') AND ""FECHA"" " & " BETWEEN " & desde & " AND " & hasta & " AND " & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = 'A' )") & " IN " & str_where & " "
        If incl_boletas = "N" Then
            sql_nc = sql_nc & " AND (""TIPO"" <> '6' AND ""TIPO"" <> '7') "
        End If

        sql_nc = sql_nc & " ) AS A "

        Dim sql_union As String

        ' UNION rather than UNION ALL, so a row produced by more than one part appears only once.
        If incl_boletas = "Y" Then
            sql_union = sql & " UNION " & sql_boleta & " UNION " & sql_er & " UNION " & sql_nc
        Else
            sql_union = sql & " UNION " & sql_er & " UNION " & sql_nc
        End If
        ' The whole statement is passed as a string literal argument to SP_PROCEDIMIENTO_HANA, so
        ' every single quote inside it is doubled; a literal such as '6' goes in as ''6''.
        sql_union = Replace(sql_union, "'", "''")

        ' The view name is LVBOD_ followed by the current date and time down to the second, so
        ' each run gets its own view.
        Dim strView As String = "LVBOD_" & Format(Date.Now, "yyyyMMdd_HHmmss")
        Dim vConsulta As String = "CREATE VIEW """ & BaseHANA & """.""" & strView & """  As " & sql_union

        str_sql = "CALL SP_PROCEDIMIENTO_HANA ('" & vConsulta & "')"
        oRss = CType(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        ' If the view cannot be created, the user is told and the empty table is returned.
        Try
            oRss.DoQuery(str_sql)
        Catch ex As Exception
            App.MessageBox("Error al crear vista " & strView & "", 1, "Ok", "", "")
            LiberarObjetos(oRss)
            GetVentas = dt_sql
            Exit Function
        End Try

        ' Reads the view through the procedure, ordered by warehouse, type, date and number; on
        ' failure dt_sql is set to Nothing.
        Try
            LiberarObjetos(oRss)
            oRss = CType(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            sql_union = " SELECT * FROM """ & BaseHANA & """.""" & strView & """ order by BODEGA,TIPO,FECHA,NUMERO "
            str_sql = " Call SP_PROCEDIMIENTO_HANA ('" & sql_union & "')"
            dt_sql = DoQueryResultDT(str_sql)

            LiberarObjetos(oRss)
            oRss = CType(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Catch ex As Exception
            App.MessageBox("Error en select  " & strView & "", 1, "Ok", "", "")
            LiberarObjetos(oRss)
            dt_sql = Nothing
        End Try

        ' This direct read of the view replaces whatever the procedure call above produced, and
        ' its table is what the function returns. It runs even when that call failed.
        dt_sql = DoQueryResultDT1(sql_union)

        ' The view is dropped after it is read; a failure here only releases the recordset.
        Try
            LiberarObjetos(oRss)
            oRss = CType(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            vConsulta = "DROP VIEW  """ & BaseHANA & """.""" & strView & """"
            str_sql = "CALL SP_PROCEDIMIENTO_HANA ('" & vConsulta & "')"
            oRss.DoQuery(str_sql)
            LiberarObjetos(oRss)
        Catch ex As Exception
            LiberarObjetos(oRss)
        End Try

        GetVentas = dt_sql

    End Function

#End Region

End Class
