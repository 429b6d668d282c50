Imports SAPbobsCOM
Imports System.Data.Odbc

Partial Public Class OBJSCORE_HANA
    ''' <summary>
    ''' Builds and runs one aggregated query over AROPNFIL_V1. It sums DocTotal for the rows dated
    ''' before the cut-off al, giving one opening-balance row per group. Informe picks the grouping
    ''' ("AR" by account and card, "ARR1"/"ARR2" by account and tax ID), and Criterio picks the date
    ''' column ("D" TaxDate, "C" RefDate). Cuenta, rut and al are spliced into the SQL text, so al
    ''' must already be a valid SQL date expression.
    ''' </summary>
    Function GetSaldoAROPNFIL(Criterio As String, Informe As String, Cuenta As String, rut As String, al As String, condicion As String, version_bd_2007 As Boolean) As DataTable
        Dim SQL_str As String
        Dim FechaCero = "'1900-01-01'"
        Dim SALDO_INICIAL = " AND (""BalDueDeb"" <> 0 OR ""BalDueCred"" <> 0 OR ""BalFcDeb"" <> 0 OR BalFcD) "
        Dim sq As String = String.Empty

        ' The three identity columns are always selected together so the result shape matches
        ' across report types. "AR" fills card code and name and blanks the tax ID, while "ARR1"
        ' and "ARR2" do the reverse. Any other Informe leaves sq empty, and no identity columns
        ' are selected.
        If Informe = "AR" Then
            sq = ", Cardcode AS ""CardCode"", ""Cardname"" AS ""CardName"", ' ' AS ""Lictradnum"" "
        Else
            If Informe = "ARR1" Then
                sq = ", ' ' AS ""CardCode"",' ' AS ""CardName"", ""Lictradnum"" AS ""Lictradnum"" "
            Else
                If Informe = "ARR2" Then
                    sq = ", ' ' AS ""CardCode"",' ' AS ""CardName"", ""Lictradnum"" AS ""Lictradnum"" "
                End If
            End If
        End If
        ' Every per-document column is a constant placeholder (zeros, blanks, the 1900 date, memo
        ' 'Saldo Inicial'), so the row carries the same column names as the detail rows from
        ' GetAROPNFIL. Only DocTotal is summed, and RefDate reports the cut-off value al itself.
        SQL_str = "SELECT 'AR'as Modulo, 'aSaldo' AS ""TIPO"", 0 AS ""IntrnMatch"", 0 AS ""TransType"", 0 AS ""TransId"", 0 AS ""DocNum"", " &
                    "0 AS ""CreatedBy"", '  ' AS ""FolioPref"", 0 AS ""FolioNum"", " & FechaCero & " AS ""TaxDate"", " & FechaCero &
           " AS ""DocDueDate"", 0 AS dias_Pago, 0 AS dias_doc, '' AS Edad, 0 AS ""GroupCode"", '' AS GroupName, 'Saldo Inicial' AS ""Memo"", " &
                    "SUM(""DocTotal"") AS ""DocTotal"", 0 AS ""SysTotal"", " &
                    "0 AS ""FcTotal"", '' AS ""DocCur"", '' AS ""MainCurncy"", '' AS ""SysCurrncy"", 0 AS ""DocRate"", ""FormatCode"", ""AcctName"" AS " &
                    """AcctName"", " & al & " AS ""RefDate"" " & sq & " FROM """ & BaseHANA & """.""AROPNFIL_V1"" WHERE "
        Dim DT_0 As DataTable
        Select Case Informe
            Case "AR"
                Select Case Criterio
                    Case "D"
                        ' The test is strictly less than al, so a document dated exactly on al is
                        ' not counted in this opening balance.
                        SQL_str = SQL_str & " ""TaxDate"" < " & al
                    Case "C"
                        SQL_str = SQL_str & " ""RefDate"" < " & al
                End Select
                ' When the 2007-version flag is set, only rows with no MthDate take part in the
                ' sum.
                If version_bd_2007 Then SQL_str = SQL_str & " AND ""MthDate"" IS NULL "
                If Not Cuenta = "" Then
                    ' Single quotes are doubled before splicing, so a value like O'Hara ends up as
                    ' 'O''Hara' inside the literal.
                    SQL_str = SQL_str & " AND ""FormatCode"" = '" & Replace(Cuenta, "'", "''") & "'"
                End If
                If Not rut = "" Then
                    SQL_str = SQL_str & " AND ""CardCode"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    SQL_str = SQL_str & " AND " & condicion
                End If
                ' HAVING drops groups whose sum nets to zero. For example, a customer with +500
                ' and -500 before al produces no row.
                SQL_str = SQL_str & "GROUP BY ""FormatCode"", ""CardCode"", ""CardName"", ""AcctName"", ""Lictradnum"" HAVING SUM(""DocTotal"") <> 0"

            Case "ARR1"
                Select Case Criterio
                    Case "D"
                        SQL_str = SQL_str & " ""TaxDate"" < " & al
                    Case "C"
                        SQL_str = SQL_str & " ""RefDate"" < " & al
                End Select
                If version_bd_2007 Then SQL_str = SQL_str & " AND ""MthDate"" IS NULL "
                If Not rut = "" Then
                    SQL_str = SQL_str & " AND ""Lictradnum"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    ' In this branch the caller's condition is concatenated directly after the
                    ' previous clause with no connector added, so the condition text itself has to
                    ' start with whatever joins it.
                    SQL_str = SQL_str & condicion
                End If
                SQL_str = SQL_str & " GROUP BY ""FormatCode"", ""AcctName"", ""Lictradnum"" HAVING SUM(""DocTotal"") <> 0"

            Case "ARR2"
                Select Case Criterio
                    Case "D"
                        SQL_str = SQL_str & " ""TaxDate"" < " & al
                    Case "C"
                        SQL_str = SQL_str & " ""RefDate"" < " & al
                End Select
                If version_bd_2007 Then SQL_str = SQL_str & " AND ""MthDate"" IS NULL "
                If Not rut = "" Then
                    SQL_str = SQL_str & " AND ""Lictradnum"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    SQL_str = SQL_str & " AND " & condicion
                End If
                SQL_str = SQL_str & " GROUP BY ""FormatCode"", ""AcctName"", ""Lictradnum"" HAVING SUM(""DocTotal"") <> 0 "
        End Select

        ' The table is created before the Try. If the query throws, the user sees the message and
        ' the caller still receives an empty DataTable rather than Nothing.
        DT_0 = New DataTable
        Try
            DT_0 = DoQueryResultDT(SQL_str)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetSaldoAROPNFI")
        End Try

        Return DT_0
    End Function
    ''' <summary>
    ''' Returns the detail rows of AROPNFIL_V1 whose TaxDate ("D") or RefDate ("C") falls between
    ''' desde and hasta inclusive. Both ends are SQL date expressions spliced as-is. Informe decides
    ''' which filters apply, as in GetSaldoAROPNFIL, but no grouping is done.
    ''' </summary>
    Function GetAROPNFIL(Criterio As String, Informe As String, Cuenta As String, rut As String, desde As String, hasta As String, condicion As String, decimales As Boolean) As DataTable
        Dim SQL_str As String

        SQL_str = "SELECT ""Modulo"", ""Tipo"", ""IntrnMatch"", ""TransType"", ""TransID"", ""Docnum"", ""CreatedBy"", ""FolioPref"", ""FolioNum"", ""TaxDate"", " &
                """DocDUeDate"", ""dias_Pago"", ""dias_doc"", ""Edad"", ""Cardcode"", ""CardName"", ""GroupCOde"", ""GroupName"", " &
                                """memo"", ""DocTotal"", ""SysTotal"", ""FCTotal"", ""Doccur"", ""MainCurncy"", ""SysCurrncy"", ""DocRate"", ""FormatCode"", ""AcctName"", " &
                """RefDate"", ""LictradNum"" FROM """ & BaseHANA & """.""AROPNFIL_V1"" WHERE "

        If decimales = False Then
            ' Replace with count 1 rewrites only the first "DocTotal", the one in the select list,
            ' into Round("DocTotal",0) AS "DocTotal". For example, 1234.56 comes back as 1235. The
            ' column name is kept, so callers read the same field either way.
            SQL_str = Replace(SQL_str, """DocTotal""", "Round(""DocTotal"",0) AS ""DocTotal""", 1)
        End If

        Select Case Criterio
            Case "D"
                SQL_str = SQL_str & " ""TaxDate"" BETWEEN " & desde & " AND " & hasta
            Case "C"
                SQL_str = SQL_str & " ""RefDate"" BETWEEN " & desde & " AND " & hasta
        End Select

        Select Case Informe
            Case "AR"
                If Not Cuenta = "" Then
                    SQL_str = SQL_str & " AND ""FormatCode"" = '" & Replace(Cuenta, "'", "''") & "'"
                End If
                If Not rut = "" Then
                    SQL_str = SQL_str & " AND ""Cardcode"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    SQL_str = SQL_str & " AND " & condicion
                End If
            Case "ARR1"
                If Not rut = "" Then
                    SQL_str = SQL_str & " AND ""Lictradnum"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    SQL_str = SQL_str & condicion
                End If
            Case "ARR2"
                If Not rut = "" Then
                    SQL_str = SQL_str & " AND ""Lictradnum"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    SQL_str = SQL_str & " AND " & condicion
                End If
        End Select
        Dim DT_0 As New DataTable
        Try
            DT_0 = DoQueryResultDT(SQL_str)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetAROPNFIL")
        End Try

        Return DT_0
    End Function
    Function GetConsolidado(ano As Integer) As DataTable
        Dim SQL_str As String
        SQL_str = "SELECT * FROM """ & BaseHANA & """.""@ZHON1"" WHERE ""U_ano"" = " & ano & " AND ""U_BPLId"" = " & Eventos.Branch & " ORDER BY ""U_rut"" "
        ACTUALIZAR_TABLA_BRANCH()
        Dim DT_0 As New DataTable
        Try
            DT_0 = DoQueryResultDT(SQL_str)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConsolidado")
        End Try

        Return DT_0
    End Function
    ''' <summary>
    ''' An empty condition returns the whole CERTIFICADOS view unsorted. Otherwise the condition
    ''' becomes the WHERE clause, and rows are ordered by rut then mes.
    ''' </summary>
    Function GetCertificados(condicion As String) As DataTable
        Dim SQL_str As String

        If condicion = "" Then
            SQL_str = "SELECT * FROM """ & BaseHANA & """.""CERTIFICADOS"""
        Else
            SQL_str = "SELECT * FROM """ & BaseHANA & """.""CERTIFICADOS"" WHERE " & condicion & " ORDER BY ""rut"", ""mes"""
        End If

        ACTUALIZAR_TABLA_BRANCH()
        Dim DT_0 As New DataTable
        Try
            DT_0 = DoQueryResultDT(SQL_str)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetCertificados")
        End Try

        Return DT_0
    End Function
    ''' <summary>
    ''' Two queries run in sequence. The first reads the column names of LIBRO_BOLETAS_RESUMEN from
    ''' the HANA catalog in view order; the second selects those columns explicitly for FECHA
    ''' between desde and hasta. The data query runs only when at least one tax code has U_Lv_fg =
    ''' 'Y'; otherwise a notice is shown and an empty table is returned.
    ''' </summary>
    Function GetBoletas(desde As String, hasta As String) As DataTable
        Dim DT_0 As New DataTable
        Dim SQL_0 As String
        Dim DT_1 As New DataTable
        Dim DT_2 As New DataTable

        Dim i As Integer
        Dim Ind_Nulo = GetINdicadorNulo()
        Dim DT_Ventas = GetTaxCodes("""U_Lv_fg"" = 'Y'")
        SQL_0 = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND " &
                                                                            """VIEW_NAME"" = 'LIBRO_BOLETAS_RESUMEN' ORDER BY ""POSITION"""
        DT_2 = DoQueryResultDT(SQL_0)

        Try
            SQL_0 = "SELECT "
            ' Example: catalog rows TIPO, FECHA, NUMERO give SELECT "TIPO","FECHA","NUMERO". Each
            ' name is wrapped in double quotes so its exact case is kept.
            For i = 0 To DT_2.Rows.Count - 1
                If i = 0 Then
                    SQL_0 = SQL_0 & """" & DT_2.Rows(i)(0).ToString & """"
                Else
                    SQL_0 = SQL_0 & ",""" & DT_2.Rows(i)(0).ToString & """"
                End If
            Next

            SQL_0 = SQL_0 & "FROM """ & BaseHANA & """.""LIBRO_BOLETAS_RESUMEN"" WHERE ""FECHA"" BETWEEN " & desde & " AND " &
                                                    hasta & " ORDER BY ""TIPO"",""FECHA"""
            DT_2 = Nothing
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        If DT_Ventas.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Ventas", "En ZTAX", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ACTUALIZAR_TABLA_BRANCH()
            Try
                DT_1 = DoQueryResultDT1(SQL_0)
            Catch ex As Exception
                MessageBox.Show(ex.Message & "  GetBoletas")
            End Try
            DT_0 = DT_1
        End If
        Return DT_0
    End Function
    ''' <summary>
    ''' This variant limits the boletas to the warehouses checked in the ListView, whose item text
    ''' is compared with BODEGA, and it also leaves out rows with a null FOLIO.
    ''' </summary>
    Function GetBoletas(lv As ListView, desde As String, hasta As String) As DataTable
        Dim DT_0 As New DataTable
        Dim SQL_0 As String
        Dim i, cont As Integer
        Dim t_where As String
        cont = lv.Items.Count - 1

        ' t_where starts as Nothing, which VB compares as equal to "", so the first checked item
        ' opens the list. Example: checked items B1 and B'2 produce ('B1','B''2').
        For i = 0 To cont
            If lv.Items(i).Checked = True Then
                If t_where = "" Then
                    t_where &= "('" & Replace(lv.Items(i).Text, "'", "''") & "'"
                Else
                    t_where &= ",'" & Replace(lv.Items(i).Text, "'", "''") & "'"
                End If
            End If
        Next

        t_where &= ")"

        Dim DT_1 As New DataTable
        Dim Ind_Nulo = GetINdicadorNulo()
        Dim DT_2 As DataTable
        DT_2 = New DataTable

        SQL_0 = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND " &
                """VIEW_NAME"" = 'LIBRO_BOLETAS_RESUMEN' ORDER BY ""POSITION"""
        DT_2 = DoQueryResultDT(SQL_0)
        Dim twhere As String = ""
        ' The loop stops at Count - 3, so the last two columns by position are not selected; with
        ' 10 view columns only the first 8 are read. Each name gets the LV alias used in the FROM
        ' clause.
        For i = 0 To DT_2.Rows.Count - 3
            If i = 0 Then
                twhere &= "LV.""" & DT_2.Rows(i)(0).ToString & """ "
            Else
                twhere &= ",LV.""" & DT_2.Rows(i)(0).ToString & """ "
            End If
        Next
        DT_2 = Nothing

        Dim DT_Ventas As DataTable = GetTaxCodes("""U_Lv_fg"" = 'Y'")

        If DT_Ventas.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Ventas", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ACTUALIZAR_TABLA_BRANCH()
            SQL_0 = "SELECT " & twhere & " FROM """ & BaseHANA & """.""LIBRO_BOLETAS_RESUMEN"" LV WHERE " &
            "LV.""FOLIO"" IS NOT NULL AND ""FECHA"" BETWEEN " & desde & " AND " &
            hasta & " AND LV.BODEGA IN " & t_where & " ORDER BY LV.""BODEGA"", " &
            "LV.""TIPO"", LV.""FECHA"", LV.""NUMERO"""
            Try
                DT_1 = DoQueryResultDT1(SQL_0)
            Catch ex As Exception
                MessageBox.Show(ex.Message & " GetBoletas_00001")
            End Try
            DT_0 = DT_1
        End If
        Return DT_0
    End Function
    ''' <summary>
    ''' Builds the LIBRO_VENTAS select from the catalog column list, rounding amount columns to 0 or
    ''' 2 decimals depending on Imprime_decimales. Condicion is appended after WHERE unchanged, so
    ''' it must be a non-empty predicate.
    ''' </summary>
    Function GetVentas(Condicion As String) As DataTable

        Dim SQL_0 As String

        Dim DT_0 As New DataTable
        Dim DT_Ventas As DataTable = GetTaxCodes("""U_Lv_fg"" = 'Y'")
        Dim decimales As Boolean = Imprime_decimales()
        Dim Ind_Clasif As Boolean = Imprime_Indicador()

        Dim DT_1 As New DataTable
        Dim i As Integer
        SQL_0 = "SELECT ""COLUMN_NAME"" from ""SYS"".""VIEW_COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND """ &
            "VIEW_NAME"" = 'LIBRO_VENTAS' AND ""COLUMN_NAME"" NOT IN ('DocEntry') ORDER BY POSITION"
        DT_1 = DoQueryResultDT(SQL_0)

        SQL_0 = "SELECT "
        ' Count - 3 leaves out the last two columns; DocEntry is already excluded by the catalog
        ' query. Index 0 and indexes 1 to 5 are copied as-is. From index 6 on, each column except
        ' FOLIO is rounded; with decimals off, a column X at index 6 becomes ROUND("X", 0) AS "X".
        For i = 0 To DT_1.Rows.Count - 3
            If i = 0 Then
                SQL_0 = SQL_0 & """" & DT_1.Rows(i)(0).ToString & """"
            Else
                If i > 5 And Not DT_1.Rows(i)(0).ToString.Trim = "FOLIO" Then
                    If decimales = False Then
                        SQL_0 = SQL_0 & ",ROUND(""" & DT_1.Rows(i)(0) & """, 0) AS """ & DT_1.Rows(i)(0).ToString & """ "
                    Else
                        SQL_0 = SQL_0 & ",ROUND(""" & DT_1.Rows(i)(0) & """, 2) AS """ & DT_1.Rows(i)(0).ToString & """ "
                    End If
                Else
                    SQL_0 = SQL_0 & ", """ & DT_1.Rows(i)(0).ToString & """ "
                End If

            End If
        Next
        ' CLASIF is added separately, with null mapped to a single space, and only when
        ' Imprime_Indicador returns true.
        If Ind_Clasif = True Then
            SQL_0 = SQL_0 & ",IFNULL(""CLASIF"",' ') AS ""CLASIF"" "
        End If

        SQL_0 = SQL_0 & " FROM """ & BaseHANA & """.""LIBRO_VENTAS"" WHERE " & Condicion
        DT_1 = Nothing
        If DT_Ventas.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Ventas", "En ZTAX", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ACTUALIZAR_TABLA_BRANCH()
            Try
                DT_0 = DoQueryResultDT(SQL_0)
            Catch ex As Exception
                MessageBox.Show(ex.Message & " GetVentas")
            End Try
        End If


        Return DT_0
    End Function
    ''' <summary>
    ''' Column names always come from the LIBRO_VENTAS catalog entry, even when Moneda_lv_local is
    ''' false and the data is read from LIBRO_VENTAS_SY. Both views therefore have to expose those
    ''' column names. twhere is spliced into the catalog query right after the VIEW_NAME test, so it
    ''' must carry its own leading connector.
    ''' </summary>
    Function GetVentas(desde As String, hasta As String, bol As String, tipo_informe As Integer, Moneda_lv_local As Boolean, nro_dec As Integer, twhere As String) As DataTable
        Dim SQL_0 As String
        Dim decimales As Boolean = Imprime_decimales()
        Dim Ind_Clasif As Boolean = Imprime_Indicador()
        Dim Ind_Nulo = GetINdicadorNulo()
        Dim DT_0 As New DataTable
        Dim DT_1 As New DataTable
        Dim i As Integer
        Dim DT_Ventas As DataTable = GetTaxCodes("""U_Lv_fg"" = 'Y'")
        Dim Libro As String
        If Moneda_lv_local = True Then
            Libro = "LIBRO_VENTAS"
        Else
            Libro = "LIBRO_VENTAS_SY"
        End If

        SQL_0 = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & BaseHANA &
            "' AND ""VIEW_NAME"" = 'LIBRO_VENTAS'" & twhere & "  AND ""COLUMN_NAME"" NOT IN ('DocEntry') ORDER BY ""POSITION"""
        DT_1 = DoQueryResultDT(SQL_0)
        Try
            SQL_0 = "SELECT "
            ' Count - 4 drops the last three columns by position. From index 6 on, columns are
            ' rounded to 0 decimals or, when decimals are on, to nro_dec, which is written as a
            ' quoted literal such as ROUND("X", '2').
            For i = 0 To DT_1.Rows.Count - 4
                If i = 0 Then
                    SQL_0 = SQL_0 & """" & DT_1.Rows(i)(0).ToString & """"
                Else
                    If i > 5 Then
                        If decimales = False Then
                            SQL_0 = SQL_0 & ", ROUND(""" & DT_1.Rows(i)(0) & """, 0) AS """ & DT_1.Rows(i)(0).ToString & """ "
                        Else
                            SQL_0 = SQL_0 & ", ROUND(""" & DT_1.Rows(i)(0) & """, '" & nro_dec & "') AS """ & DT_1.Rows(i)(0).ToString & """ "
                        End If
                    Else
                        SQL_0 = SQL_0 & ", """ & DT_1.Rows(i)(0).ToString & """ "
                    End If

                End If
            Next
            If Ind_Clasif = True Then
                SQL_0 = SQL_0 & ",IFNULL(""CLASIF"",' ') AS ""CLASIF"" "
            End If
            ' Both branches keep only rows that have a FOLIO, a FECHA in range, and a CLASIF that
            ' is either null or different from the null indicator. When bol is not "Y", TIPO
            ' values '6' and '7' are excluded as well.
            If bol = "Y" Then
                SQL_0 = SQL_0 & " FROM """ & BaseHANA & """.""" & Libro & """ WHERE ""FOLIO"" IS NOT NULL AND ""FECHA"" BETWEEN " & desde & " AND " & hasta &
                            " AND (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & Ind_Nulo & "')"
            Else
                SQL_0 = SQL_0 & " FROM """ & BaseHANA & """.""" & Libro & """ WHERE ""FOLIO"" IS NOT NULL AND ""FECHA"" BETWEEN " & desde & " AND " & hasta &
                            " AND (""CLASIF"" IS NULL OR ""CLASIF"" <> '" & Ind_Nulo & "') AND ( ""TIPO"" <> '6' AND ""TIPO"" <> '7')"
            End If

            ' The replacement matches only when TIPO is the first catalog column: the first name
            ' is written with no trailing space, and the next one starts with a comma. TIPO '8' is
            ' then reported as '1'. ORDER BY is added only for this report type.
            If tipo_informe = 1 Then 'Compra_Venta
                SQL_0 = Replace(SQL_0, "SELECT ""TIPO"",", "SELECT CASE WHEN ""TIPO"" = '8' THEN '1' ELSE ""TIPO"" END AS ""TIPO"" ,", 1)
                SQL_0 = SQL_0 & " ORDER BY ""TIPO"", ""FECHA"", ""NUMERO"""
            End If
            DT_1 = Nothing

        Catch ex As OdbcException
            MessageBox.Show(ex.Message)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        ' The catalog read above and this final query sit outside any Try, so their exceptions
        ' reach the caller; only errors while composing the select text are caught and shown.
        If DT_Ventas.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Ventas", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ACTUALIZAR_TABLA_BRANCH()
            DT_0 = DoQueryResultDT1(SQL_0)
        End If

        Return DT_0
    End Function

End Class
