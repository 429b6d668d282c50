Partial Public Class OBJSCORE_HANA

#Region "LIBROS DE VENTAS CON IVA VINCULADO"


    ''' <summary>
    ''' Builds the sales ledger for the date range as a view over LIBRO_VENTAS split by warehouse
    ''' (BODEGA), reads it back and returns it. desde and hasta go into the SQL unquoted, so the
    ''' caller passes them already written as SQL date literals. When no tax code has U_Lv_fg = 'Y',
    ''' a message is shown and an empty DataTable is returned without creating any view.
    ''' </summary>
    Public Function GetVentas_vinculados(ByVal lv As ListView, ByVal desde As String, ByVal hasta As String, ByVal tipo_informe As Integer, ByVal incl_boletas As String) As DataTable
        Dim sQuery, str_tipos_ventas As String
        Dim vw As String

        Dim decimales As Boolean = Imprime_decimales()
        Dim Imprimir_Indicador As Boolean = Imprime_Indicador()
        ' Generar los tipos de documentos a elegir
        For i As Integer = 0 To lv.Items.Count - 1
            If lv.Items(i).Checked Then
                If str_tipos_ventas = "" Then
                    str_tipos_ventas = str_tipos_ventas & "('" & lv.Items(i).Text & "'"
                Else
                    str_tipos_ventas = str_tipos_ventas & ",'" & lv.Items(i).Text & "'"
                End If
            End If
        Next i
        str_tipos_ventas = str_tipos_ventas & ")"

        Dim dtResultado As New DataTable
        Dim sTipoNulo As String = GetINdicadorNulo()
        Dim sTipoNBol As String = GetINdicadorBoletaReserv()
        Dim dtTaxCode1 As DataTable = GetTaxCodes("""U_Lv_fg"" = 'Y'")

        Dim DtTable As New DataTable
        ' Construye el query manual para leer el encabezado de la tabla
        Dim strSQLColumns As String
        ' Column names come from the HANA catalog in view order, so the select list follows the
        ' view definition; DocEntry is left out.
        strSQLColumns = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & Generales.BaseHANA & "' AND ""VIEW_NAME"" = 'LIBRO_VENTAS' AND ""COLUMN_NAME"" NOT IN ('DocEntry') ORDER BY ""POSITION"""
        DtTable = DoQueryResultDT(strSQLColumns)

        Dim col As Integer
        Dim select_columns As String

        Try

            select_columns = ""

            ' The loop stops at Count - 3, so the last two catalog columns are never selected.
            ' Index 0 starts the list without a comma, indexes 1 to 5 are copied as they are, and
            ' every later column is rounded to 0 decimals, or to 2 when Imprime_decimales is true.
            ' CLASIF is skipped in its own position; when Imprime_Indicador is true it is put just
            ' before FOLIO with NULL shown as a blank, otherwise it is not selected.
            For col = 0 To DtTable.Rows.Count - 3
                If col = 0 Then
                    select_columns = select_columns & """" & DtTable.Rows(col)(0).ToString & """"
                Else
                    If col > 5 Then
                        If DtTable.Rows(col)(0).ToString.Trim = "CLASIF" Then
                            'nada
                        ElseIf DtTable.Rows(col)(0).ToString.Trim = "FOLIO" Then
                            If Imprimir_Indicador Then
                                select_columns = select_columns & ", IFNULL(""" & "CLASIF" & """," & "' ') AS """ & "CLASIF" & """, """ & DtTable.Rows(col)(0).ToString & """ "
                            Else
                                select_columns = select_columns & ", """ & DtTable.Rows(col)(0).ToString & """ "
                            End If

                        Else
                            If Not decimales Then
                                select_columns = select_columns & ", ROUND(""" & DtTable.Rows(col)(0) & """, 0) AS """ & DtTable.Rows(col)(0).ToString & """ "
                            Else
                                select_columns = select_columns & ", ROUND(""" & DtTable.Rows(col)(0) & """, 2) AS """ & DtTable.Rows(col)(0).ToString & """ "
                            End If
                        End If
                    Else
                        select_columns = select_columns & ", """ & DtTable.Rows(col)(0).ToString & """ "

                    End If
                End If
            Next

        Catch exc As Odbc.OdbcException
            MessageBox.Show(exc.Message)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        DtTable = Nothing

        ' With no sales tax code flagged in @ZTAX1, only the message is shown and dtResultado
        ' stays an empty table.
        If dtTaxCode1.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Ventas", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' armar query que reporte todos los documentos del rango de fecha

            ACTUALIZAR_TABLA_BRANCH()


            sQuery = " SELECT * FROM ( SELECT " & select_columns
            ' When tipo_informe is 1, the text SELECT "TIPO" , is swapped for a CASE that reports
            ' TIPO 8 as 1; Replace changes the query only where that exact text, with the space
            ' before the comma, is present.
            If tipo_informe = 1 Then sQuery = Replace(sQuery, "SELECT ""TIPO"" ,", "SELECT CASE WHEN ""TIPO"" = '8' THEN '1' ELSE ""TIPO"" END AS ""TIPO"" ,")

            ' The warehouse comes from @ZFOL1 matched on folio prefix and document type: with
            ' bRownumber set, through a left join that also matches the series, otherwise through
            ' a TOP 1 correlated subquery. Documents with no match get 'XX', so they stay only if
            ' 'XX' is one of the checked codes. Rows whose CLASIF equals the null indicator are
            ' dropped, while NULL CLASIF is kept.
            sQuery = sQuery & "," & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & Generales.BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = F.""U_Tipo"" )") & " AS ""BODEGA"" FROM " & """" & Generales.BaseHANA & """.""LIBRO_VENTAS"" LV " & _
                    IIf(bRownumber, " LEFT OUTER JOIN """ & Generales.BaseHANA & """.""@ZFOL1"" F  ON LV.""FOLIO"" = F.""U_FolPref""  And LV.""TIPO"" = F.""U_Tipo""  And F.""U_Series"" = LV.""Series"" ", "") & " WHERE (""CLASIF"" Is NULL Or ""CLASIF"" <> '" & sTipoNulo & "') AND ""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND " & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & Generales.BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = F.""U_Tipo"" )") & " IN " & str_tipos_ventas & " "

            ' BOLETAS DE VENTAS
            If incl_boletas = "N" Then
                ' Types 6 and 7 are removed from this branch when boletas are not requested.
                sQuery = sQuery & " AND (""TIPO"" <> '6' AND ""TIPO"" <> '7') "
            End If

            Dim sQuery_BoletasV = "SELECT " & select_columns

            sQuery_BoletasV = sQuery_BoletasV & "," & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & Generales.BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = '6' )") & " AS ""BODEGA"" " & " FROM " & """" & Generales.BaseHANA & """.""LIBRO_VENTAS"" LV " & _
                IIf(bRownumber, " LEFT OUTER JOIN """ & Generales.BaseHANA & """.""@ZFOL1"" F ON LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = F.""U_Tipo"" AND F.""U_Tipo""='6' ", "") & _
                         " WHERE (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & sTipoNulo & "') AND ""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND " & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & Generales.BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = '6' )") & " IN " & str_tipos_ventas & " "


            ' Exempt-boleta branch, built like the main one but with the warehouse lookup limited
            ' to @ZFOL1 rows of type 9.
            Dim sQuery_BoletasExentas = "SELECT " & select_columns
            If tipo_informe = 1 Then sQuery_BoletasExentas = Replace(sQuery_BoletasExentas, "SELECT ""TIPO"" ,", "SELECT CASE WHEN ""TIPO"" = '8' THEN '1' ELSE ""TIPO"" END AS ""TIPO"" ,")

            sQuery_BoletasExentas = sQuery_BoletasExentas & ", " & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & Generales.BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = '9' )") & " AS ""BODEGA"" FROM """ & Generales.BaseHANA & """.""LIBRO_VENTAS"" LV " & _
                        IIf(bRownumber, " LEFT OUTER JOIN """ & Generales.BaseHANA & """.""@ZFOL1"" F ON LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = F.""U_Tipo"" AND F.""U_Tipo""='9' ", "") & " WHERE (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & sTipoNulo & "') AND ""FECHA"" BETWEEN " & desde & " AND " & hasta & " " & _
                        " AND " & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & Generales.BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO""  = '9' )") & " IN " & str_tipos_ventas & " "

            ' BOLETAS DE VENTAS
            If incl_boletas = "N" Then
                sQuery_BoletasExentas = sQuery_BoletasExentas & " AND (""TIPO"" <> '6' AND ""TIPO"" <> '7') "
            End If

            ' Credit-note branch: the join and subquery require LV.TIPO = 'A' instead of matching
            ' F.U_Tipo, so only rows of type A can get a warehouse other than 'XX'.
            Dim sQuery_NC_Cli As String = "SELECT " & select_columns
            If tipo_informe = 1 Then sQuery_NC_Cli = Replace(sQuery_NC_Cli, "SELECT ""TIPO"" ,", "SELECT CASE WHEN ""TIPO"" = '8' THEN '1' ELSE ""TIPO"" END AS ""TIPO"" ,")


            sQuery_NC_Cli = sQuery_NC_Cli & ", " & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & Generales.BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = 'A' )") & " AS ""BODEGA"" " & " FROM """ & Generales.BaseHANA & """.""LIBRO_VENTAS"" LV " & _
                           IIf(bRownumber, " LEFT OUTER JOIN """ & Generales.BaseHANA & """.""@ZFOL1"" F ON LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" ='A' ", "") & " WHERE (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & sTipoNulo & "') AND ""FECHA"" " & " BETWEEN " & desde & " AND " & hasta & " AND " & IIf(bRownumber, " IFNULL(F.""U_WhsCode"",'XX') ", "(SELECT TOP 1 IFNULL(F.""U_WhsCode"",'XX') FROM """ & Generales.BaseHANA & """.""@ZFOL1"" F WHERE LV.""FOLIO"" = F.""U_FolPref"" AND LV.""TIPO"" = 'A' )") & " IN " & str_tipos_ventas & " "

            If incl_boletas = "N" Then
                sQuery_NC_Cli = sQuery_NC_Cli & " AND (""TIPO"" <> '6' AND ""TIPO"" <> '7') "
            End If
            sQuery_NC_Cli = sQuery_NC_Cli & " ) AS A "

            If incl_boletas = "Y" Then
                ' UNION, not UNION ALL, so a row produced by more than one branch appears once.
                vw = sQuery & " UNION " & sQuery_BoletasV & " UNION " & sQuery_BoletasExentas & " UNION " & sQuery_NC_Cli
            Else
                vw = sQuery & " UNION " & sQuery_BoletasExentas & " UNION " & sQuery_NC_Cli
            End If
            ' Every single quote is doubled because the whole CREATE VIEW text travels inside a
            ' quoted string argument of the procedure call.
            vw = Replace(vw, "'", "''")
            ' The view name carries the current date and time to the second, so a run at 14:05:09
            ' ends in _140509, and two runs in the same second build the same name.
            Dim nombreVista As String = "LVBOD_" & Format(System.DateTime.Now, "yyyyMMdd_HHmmss")

            Dim vConsulta As String = "CREATE VIEW """ & Generales.BaseHANA & """.""" & nombreVista & """  As " & vw

            ' If creating the view fails, only a message is shown and the method still goes on to
            ' the select and drop steps.
            sQuery = "CALL SP_PROCEDIMIENTO_HANA ('" & vConsulta & "')"
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                oRss.DoQuery(sQuery)
            Catch ex As Exception
                App.MessageBox("Error al crear vista " & nombreVista & "")
                Consultas.LiberarObjetos(oRss)
            End Try
            Try
                Consultas.LiberarObjetos(oRss)
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' Rows come back ordered by warehouse, then type, date and number.
                vw = " SELECT * FROM """ & Generales.BaseHANA & """.""" & nombreVista & """ order by BODEGA,TIPO,FECHA,NUMERO "


                sQuery = " Call SP_PROCEDIMIENTO_HANA ('" & vw & "')"

                dtResultado = DoQueryResultDT(sQuery)
                Consultas.LiberarObjetos(oRss)
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Catch ex As Exception
                App.MessageBox("Error en select  " & nombreVista & "")
                Consultas.LiberarObjetos(oRss)
                dtResultado = Nothing
            End Try

            ' Errors while dropping the view are swallowed; the catch only fetches a fresh
            ' recordset.
            Try
                Consultas.LiberarObjetos(oRss)
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                vConsulta = "DROP VIEW  """ & Generales.BaseHANA & """.""" & nombreVista & ""


                sQuery = "CALL SP_PROCEDIMIENTO_SQL '" & vConsulta & "'"
                oRss.DoQuery(sQuery)
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Catch ex As Exception
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            End Try

            ' The returned rows are those of this direct run of the ordered select through
            ' DoQueryResultDT1.
            dtResultado = DoQueryResultDT1(vw)

        End If


        Return dtResultado

    End Function

#End Region

#Region "LIBROS DE COMPRAS"

    ''' <summary>
    ''' Returns the purchase ledger for rows whose posting date FECHACON lies between desde and
    ''' hasta, read from LIBRO_COMPRAS when Moneda_lv_local is true and from LIBRO_COMPRAS_SY
    ''' otherwise. twhere is appended as raw SQL to the catalog query after the view-name test, so
    ''' it can narrow which columns are selected. desde and hasta are spliced in unquoted, as ready
    ''' SQL literals.
    ''' </summary>
    Public Function GetCompras(ByVal desde As String, ByVal hasta As String, ByVal tipo As String, ByVal Moneda_lv_local As Boolean, ByVal nro_dec As Integer, ByVal twhere As String) As DataTable
        ' Starting with an empty table means the missing-tax-code path returns no rows instead of
        ' Nothing.
        GetCompras = New DataTable

        Dim decimales As Boolean = Imprime_decimales()
        Dim Imprimir_Indicador As Boolean = Imprime_Indicador()

        Dim sQuery As String

        Dim col As Integer
        Dim select_columns As String
        Dim sTipoNulo As String = GetINdicadorNulo()

        Dim DtTable As New DataTable
        Dim Nomtable As String
        If Moneda_lv_local = True Then
            Nomtable = "LIBRO_COMPRAS"
        Else
            Nomtable = "LIBRO_COMPRAS_SY"
        End If
        ' Construye el query manual para leer el encabezado de la tabla

        sQuery = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & Generales.BaseHANA & "' AND ""VIEW_NAME"" = '" & Nomtable & "'" & twhere & " AND ""COLUMN_NAME"" NOT IN ('DocEntry') ORDER BY ""POSITION"" "


        DtTable = DoQueryResultDT(sQuery)

        Try

            sQuery = "SELECT "

            ' Count - 4 leaves the last three catalog columns out. Whatever the first column is
            ' called, it is replaced by a computed TIPO: a type 1 document dated before desde is
            ' reported as type 0, e.g. an invoice dated last month but posted in this range. In
            ' detailed mode (tipo "1") type 6 is also reported as 1, and that test comes first.
            For col = 0 To DtTable.Rows.Count - 4
                If col = 0 Then
                    If tipo = "1" Then ' Detallado
                        sQuery = sQuery & "CASE WHEN ""TIPO"" = '6' THEN '1' ELSE CASE WHEN ""FECHA"" < " & desde & " AND ""TIPO"" = '1' THEN 0 ELSE ""TIPO"" END END AS ""TIPO"""
                    Else                                                ' Resumido
                        sQuery = sQuery & "CASE WHEN ""FECHA"" < " & desde & " AND ""TIPO"" = '1' THEN 0 ELSE ""TIPO"" END AS ""TIPO"" "
                    End If


                Else

                    ' Columns after index 5 have NULL turned to 0 and are rounded to 0 decimals,
                    ' or to nro_dec when Imprime_decimales is true; indexes 1 to 5 are copied as
                    ' they are.
                    If col > 5 Then
                        If Not decimales Then
                            sQuery = sQuery & ",ROUND(IFNULL(""" & DtTable.Rows(col)(0) & """, 0),0) AS """ & DtTable.Rows(col)(0) & """ "
                        Else
                            sQuery = sQuery & ",ROUND(IFNULL(""" & DtTable.Rows(col)(0) & """, 0)," & nro_dec & ") AS """ & DtTable.Rows(col)(0) & """ "
                        End If

                    Else

                        sQuery = sQuery & ",""" & DtTable.Rows(col)(0).ToString & """ "

                    End If
                End If
            Next
            ' CLASIF is added as the last column, blank when NULL, only when Imprime_Indicador is
            ' true.
            If Imprimir_Indicador Then
                sQuery = sQuery & ",IFNULL(""" & "CLASIF" & """," & "' ') AS """ & "CLASIF" & """ "
            End If

            ' The range is on FECHACON while the TIPO 0 rule above tests FECHA, so earlier-dated
            ' documents posted in range stay in the ledger but apart from the period's own type 1
            ' rows.
            sQuery = sQuery & " FROM """ & Generales.BaseHANA & """.""" & Nomtable & """ WHERE ""FECHACON"" BETWEEN " & desde & " AND " & hasta & " AND (""CLASIF"" <> '" & sTipoNulo & "' OR ""CLASIF"" IS NULL)"

            ' Detailed mode sorts NUMERO by length first, so numeric text sorts as numbers and 9
            ' comes before 10. The summary mode adds no ORDER BY.
            If tipo = "1" Then sQuery = sQuery & " ORDER BY ""TIPO"", ""FECHA"", LENGTH(""NUMERO""), ""NUMERO"" "

            DtTable = Nothing

        Catch exc As Odbc.OdbcException
            MessageBox.Show(exc.Message)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Dim dtTaxCode1 As DataTable

        dtTaxCode1 = GetTaxCodes("""U_Lc_fg"" = 'Y'")

        If dtTaxCode1.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Compras", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else

            ACTUALIZAR_TABLA_BRANCH()

            GetCompras = DoQueryResultDT1(sQuery)

        End If

    End Function
#End Region


End Class
