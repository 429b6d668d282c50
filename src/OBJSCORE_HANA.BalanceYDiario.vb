Imports System.Data.SqlClient
Imports SAPbobsCOM
Imports System.Text.RegularExpressions
Imports System.Security
Imports System.Security.Cryptography
Imports System.Data.Odbc


Partial Public Class OBJSCORE_HANA

    ''' <summary>
    ''' Funcion para obtener Comprobantes de Honorarios, en dataTable
    ''' </summary>
    Function GetHonorarios(ByVal desde As String, ByVal hasta As String, ByVal criterio As String, ByVal libro As String) As System.Data.DataTable
        ' Builds a grouped SELECT over the HANA view named by libro, using that view's own column
        ' list. It runs the query only when at least one tax code has U_Lh_fg = 'Y'. The result is
        ' emptied when the columns it reads include no TOTAL column. It returns an empty table
        ' when the query is not run.
        Dim dtTemp As New System.Data.DataTable
        Dim i As Integer

        Dim cadena As String = ""
        Dim Query As String

        Dim dtPV As New System.Data.DataTable
        Dim IVA_Existe As Boolean = False
        Dim ValorNulo As String
        ValorNulo = GetINdicadorNulo()
        Dim groupby As String = " "

        ' Reads the view's column names from the HANA catalog in their defined order, without
        ' DocEntry. The SELECT below is built entirely from this list, so its shape follows the
        ' view's definition.
        Query = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND " &
               """VIEW_NAME"" = '" & libro & "' AND ""COLUMN_NAME"" NOT IN ('DocEntry') " &
            "ORDER BY ""POSITION"" "

        dtTemp = DoQueryResultDT(Query)


        Try
            Query = ""

            Query = "SELECT "

            ' The loop stops three short of the end, so the last three columns are never selected.
            ' For example, 10 columns give i = 0 to 6: columns 0–5 are grouped, column 6 is
            ' aggregated and columns 7–9 are left out.
            For i = 0 To dtTemp.Rows.Count - 4
                If i = 0 Then
                    Query = Query & ""
                    ' On the first pass cadena is still empty, so GROUP BY starts with the bare
                    ' first column. Every later grouped column is prefixed with ", ".
                    groupby = " GROUP BY "

                Else
                    cadena = ", "
                    Query = Query & ","

                End If

                ' The first six columns are the grouping keys and appear unaggregated in both the
                ' select list and GROUP BY. Every column after them is aggregated.
                If i < 6 Then
                    Query = Query + """" & dtTemp.Rows(i)(0).ToString() & """ "
                    groupby = groupby + cadena + """" & dtTemp.Rows(i)(0).ToString() & """ "
                Else
                    ' TOTAL and BRUTO take MAX, while the other amount columns are summed. Within
                    ' one group, MAX returns a single value of the column rather than adding it up
                    ' across rows.
                    If dtTemp.Rows(i)(0).ToString() = "TOTAL" Or dtTemp.Rows(i)(0).ToString() = "BRUTO" Then
                        Query = Query & "MAX(""" & dtTemp.Rows(i)(0).ToString() & """) AS """ & dtTemp.Rows(i)(0).ToString & """"

                    Else
                        Query = Query & "SUM(""" & dtTemp.Rows(i)(0).ToString() & """) AS """ & dtTemp.Rows(i)(0).ToString & """"
                    End If
                End If


                ' IVA_Existe only becomes true if TOTAL is among the columns the loop actually
                ' reaches. A TOTAL column in the last three positions does not count.
                If dtTemp.Rows(i)(0).ToString() = "TOTAL" Then

                    IVA_Existe = True
                End If


            Next
            ' desde and hasta are concatenated as they are, so callers must pass ready-made SQL
            ' date literals including quotes. "D" filters on FECHA and "C" on FECHACON. Rows whose
            ' CLASIF equals the GetINdicadorNulo value are excluded, and rows with a null CLASIF
            ' are kept.
            Select Case criterio
                Case "D"
                    Query = Query & " FROM """ + BaseHANA + """.""" + libro + """ WHERE """ & "FECHA" & """ BETWEEN " & desde & " AND " & hasta & " AND (""CLASIF"" <> '" & ValorNulo & "' OR ""CLASIF"" IS NULL) "
                    Query = Query + groupby

                Case "C"
                    Query = Query & " FROM """ + BaseHANA + """.""" + libro + """ WHERE """ & "FECHACON" & """ BETWEEN " & desde & " AND " & hasta & " AND (""CLASIF"" <> '" & ValorNulo & "' OR ""CLASIF"" IS NULL) "
                    Query = Query + groupby


            End Select

            dtTemp = Nothing
        Catch ex As Odbc.OdbcException
            MessageBox.Show(ex.Message)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Dim DTIMPUESTO As System.Data.DataTable
        ' The query only runs when GetTaxCodes finds at least one code flagged U_Lh_fg = 'Y'.
        ' Otherwise a message is shown and dtPV stays the empty table created above.
        DTIMPUESTO = GetTaxCodes("""U_Lh_fg"" = 'Y'")

        If DTIMPUESTO.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Honorarios", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else

            ' ACTUALIZAR_TABLA_BRANCH is called immediately before the view is queried, every time
            ' the query runs.
            ACTUALIZAR_TABLA_BRANCH()

            dtPV = DoQueryResultDT1(Query)

        End If


        ' This check runs whether or not the query ran. Without a TOTAL column the caller gets a
        ' table with no rows but, if the query ran, with its columns.
        If IVA_Existe = False Then
            MessageBox.Show("Falta Asignación de Códigos de Impuestos" & vbNewLine & "para completar vistas lógicas", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Error)
            dtPV.Rows.Clear()

        End If


        Return dtPV

    End Function

    Function GetHonorarios62(ByVal desde As String, ByVal hasta As String, ByVal criterio As String, ByVal libro As String) As System.Data.DataTable

        Dim dtTemp As System.Data.DataTable
        dtTemp = New System.Data.DataTable
        Dim i As Integer
        Dim Query As String
        Dim IVA_Existe As Boolean = False
        Dim ValorNulo As String
        ValorNulo = GetINdicadorNulo()

        Dim columnas As Object
        Dim dtPV As New System.Data.DataTable
        Dim Codigo_Clasificacion As String = ""

        ' CLASIF is removed from the column list as well as DocEntry. The classification is added
        ' back from @ZCLA1 as Z.U_Clasif AS CLASIF after the loop.
        Query = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND " &
              """VIEW_NAME"" = '" & libro & "' AND ""COLUMN_NAME""  Not IN ('DocEntry','CLASIF') " &
           "ORDER BY ""POSITION"" "

        dtTemp = DoQueryResultDT(Query)

        Dim CLASIFICACION As String
        Try
            Query = ""

            Codigo_Clasificacion = ", Z.""U_Clasif"" AS ""CLASIF"" "
            CLASIFICACION = " , Z.""U_Clasif"" "
            Query = "SELECT "
            columnas = " GROUP BY "
            ' Only the last column is skipped here, unlike the three skipped in GetHonorarios.
            For i = 0 To dtTemp.Rows.Count - 2
                If i = 0 Then
                    Query = Query + """" & dtTemp.Rows(i)(0).ToString() & """"
                    columnas = columnas & """" & dtTemp.Rows(i)(0).ToString() & """"
                Else
                    If i < 6 Then
                        Query = Query + ",""" & dtTemp.Rows(i)(0).ToString() & """ "
                        columnas = columnas & ",""" & dtTemp.Rows(i)(0).ToString() & """"
                    Else
                        ' Columns after the first six are aggregated only until TOTAL has been
                        ' handled; IVA_Existe is set at the end of that pass. Every column after
                        ' TOTAL is then selected plainly and added to GROUP BY. For example, with
                        ' columns TOTAL, BRUTO, X at positions 6–8, TOTAL becomes MAX and BRUTO
                        ' becomes a grouped column, while X, as the last column, is skipped.
                        If IVA_Existe = False Then
                            If dtTemp.Rows(i)(0).ToString = "TOTAL" Or dtTemp.Rows(i)(0).ToString = "BRUTO" Then
                                Query = Query & ", MAX(""" & dtTemp.Rows(i)(0).ToString() & """) AS  """ & dtTemp.Rows(i)(0).ToString() & """"
                            Else
                                Query = Query & ", SUM(""" & dtTemp.Rows(i)(0).ToString() & """) AS  """ & dtTemp.Rows(i)(0).ToString() & """"

                            End If

                        Else
                            Query = Query + ",""" & dtTemp.Rows(i)(0).ToString() & """ "
                            columnas = columnas & ",""" & dtTemp.Rows(i)(0).ToString() & """"
                        End If

                    End If
                End If

                If dtTemp.Rows(i)(0).ToString() = "TOTAL" Then

                    IVA_Existe = True
                End If


            Next
            ' U_Clasif must be in GROUP BY because it is selected unaggregated. Z.Name is appended
            ' to both the select list and GROUP BY in the Select Case below.
            columnas = columnas & CLASIFICACION    ' agregamos la clasificacion
            Query = Query + Codigo_Clasificacion

            Select Case criterio
                Case "D"
                    ' The inner join drops any row whose CLASIF has no matching @ZCLA1 Code, and
                    ' with it any row whose CLASIF is null. Z.U_Libro = 'H' limits matches to
                    ' honorarios classifications.
                    Query = Query & ",Z.""Name"" FROM """ + BaseHANA + """.""" + libro + """ H JOIN """ + BaseHANA + """.""@ZCLA1"" Z ON H.""CLASIF"" = Z.""Code"" " &
        "WHERE H.""FECHA"" BETWEEN " + desde + " AND " + hasta + " AND Z.""U_Libro"" = 'H' AND H.""CLASIF"" <> '" & ValorNulo & "' "

                    Query &= columnas & ", Z.""Name"" "
                    ' ORDER BY names TIPO, FECHA and NUMERO directly, so the view must expose them
                    ' as grouped columns for the grouped query to be valid.
                    Query = Query & " ORDER BY Z.""U_Clasif"",""TIPO"", ""FECHA"", ""NUMERO"""
                Case "C"
                    Query = Query & ",Z.""Name"" FROM """ + BaseHANA + """.""" + libro + """ H JOIN """ + BaseHANA + """.""@ZCLA1"" Z ON H.""CLASIF"" = Z.""Code"" " &
              "WHERE H.""FECHACON"" BETWEEN " + desde + " And " + hasta + " And Z.""U_Libro"" = 'H' AND H.""CLASIF"" <> '" & ValorNulo & "' "
                    Query &= columnas & ", Z.""Name"""
                    Query = Query & " ORDER BY Z.""U_Clasif"",""TIPO"", ""FECHA"", ""NUMERO"""

            End Select
            dtTemp = Nothing
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Dim DTIMPUESTO As System.Data.DataTable
        DTIMPUESTO = GetTaxCodes("""U_Lh_fg"" = 'Y'")

        If DTIMPUESTO.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Honorarios", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else

            ' When tax codes exist but TOTAL was not found, the method returns the empty table
            ' here without calling ACTUALIZAR_TABLA_BRANCH or running the query.
            If IVA_Existe = False Then
                MessageBox.Show("Falta Asignación de Códigos de Impuestos" & vbNewLine & "para completar vistas lógicas", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Error)
                dtPV.Rows.Clear()
                Return dtPV
            End If

            ACTUALIZAR_TABLA_BRANCH()

            dtPV = DoQueryResultDT1(Query)
        End If
        ' This block can only still be reached with IVA_Existe false when no tax code was found,
        ' so the table being cleared is the empty one from the start.
        If IVA_Existe = False Then
            MessageBox.Show("Falta Asignación de Códigos de Impuestos" & vbNewLine & "para completar vistas lógicas", "En ZTAX", MessageBoxButtons.OK, MessageBoxIcon.Error)
            dtPV.Rows.Clear()
        End If


        Return dtPV

    End Function


    ''' <summary>
    ''' Computes a trial balance for one year, from month desde to the last day of month hasta. It
    ''' drops ##BALANCE, calls a HANA balance procedure in local or system currency, then reads and
    ''' totals ##BALANCE per account, and finally drops the table again.
    ''' </summary>
    Public Function GetBalance8(ByVal TipoLibro As String, ByVal ano As Integer, ByVal desde As Integer, ByVal hasta As Integer, ByVal Moneda_Balance_local As Boolean, ByVal Nro_dec As Integer) As System.Data.DataTable

        Dim fi_consulta As String
        Dim FechaInicio As String
        Dim FechaCierre As String

        Dim FI As Date
        ' FI is the first day of month hasta, converted implicitly from a "year-month-01" string.
        FI = CStr(ano) & "-" & CStr(hasta) & "-01"

        Dim decimales As Boolean
        decimales = Imprime_decimales()
        Dim cmd As New Odbc.OdbcCommand
        Dim n_i As Integer = 0
        Dim loScript As String = ""
        Dim loScript2 As String = ""

        Select Case TipoLibro

            Case "IF"
                loScript = "02CM"
                loScript2 = "03IF"

            Case "TR"

                loScript = "01TR"
                loScript2 = "02CM"
        End Select

        Dim fe_temp As Date
        ' Adding one month and then subtracting one day gives the last day of month hasta. For
        ' example, hasta = 4 gives day 30 and hasta = 12 gives day 31.
        fe_temp = FI.AddMonths(1)
        fe_temp = fe_temp.AddDays(-1)

        Dim ani As String
        Dim mes As String
        Dim dia As String

        ani = Right("00" & fe_temp.Year, 4)
        mes = Right("00" & fe_temp.Month, 2)
        dia = Right("00" & fe_temp.Day, 2)

        Dim diac As Integer
        diac = fe_temp.Day
        diac = diac - 1
        Dim diacB As String
        diacB = Right("00" & diac, 2)

        Dim mesp As String
        Dim aniv As String

        ' The start date is day 01 of month desde in the same year as the closing date. The month
        ' is padded to two digits, so desde = 3 yields "-03-01".
        aniv = Right("00" & desde, 2)
        FechaCierre = "'" & ani & "-" & mes & "-" & dia & "'"
        FechaInicio = "'" & ani & "-" & aniv & "-01'"
        fi_consulta = "'" & ani & "-" & mes & "-" & diac & "'"
        Dim Query As String

        Dim s_apertura As Boolean

        s_apertura = Getapertura(FechaInicio)

        Try

            ' ##BALANCE is dropped before the procedure runs. Any error, such as the table not
            ' existing yet, is ignored so that the run can continue.
            Query = "DROP TABLE """ + BaseHANA + """.""##BALANCE"""

            oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            Query = "CALL SP_PROCEDIMIENTO_HANA ('" & Query & "')" : oRss.DoQuery(Query)
        Catch ex As Exception

        End Try

        Consultas.LiberarObjetos(oRss)

        Dim proc_Balance As String
        Dim LimiteTabla_Balance As String = "##BALANCE"

        ' The currency flag only chooses between the local-currency and system-currency
        ' procedures. Both get the same dates, script codes and decimal count.
        If Moneda_Balance_local = True Then
            proc_Balance = " CALL """ + BaseHANA + """.""SBO_SP_BALANCE_MONEDA_LOCAL"" (" & FechaInicio & "," & FechaCierre & ",'" & loScript & "','" & loScript2 & "'," & Nro_dec & ")"
        Else
            proc_Balance = " CALL """ + BaseHANA + """.""SBO_SP_BALANCE_MONEDA_SISTEMA"" (" & FechaInicio & "," & FechaCierre & ",'" & loScript & "','" & loScript2 & "'," & Nro_dec & ")"
        End If

        ' Groups ##BALANCE by Tipo, cuenta and nombre. A positive debit-minus-credit balance goes
        ' to Deudor, and anything else goes to Acreedor as a positive amount. Tipo 1–3 splits the
        ' same way into Activo or Pasivo, and Tipo 4 and above into Perdida or Ganancia. For
        ' example, Tipo 1 with debits 500 and credits 200 gives Deudor 300, Activo 300 and zero
        ' elsewhere. A zero balance falls on the credit side with 0.
        Query = " SELECT ""Tipo"",""cuenta"",""nombre"", SUM(""debitos"") AS ""Débitos"",  " &
            "SUM(""creditos"") AS ""Créditos"", " &
            "CASE WHEN SUM(""debitos"") - SUM(""creditos"") > 0  THEN SUM(""debitos"") - SUM(""creditos"") " &
            "ELSE 0 END AS ""Deudor"",  " &
            "CASE WHEN SUM(""debitos"") - SUM(""creditos"") <= 0   THEN (SUM(""debitos"") - SUM(""creditos""))* -1 " &
            "ELSE 0 END AS ""Acreedor"",  " &
            "CASE WHEN (""Tipo"" = 1 OR ""Tipo"" = 2 OR ""Tipo"" = 3) AND SUM(""debitos"") " &
            "- SUM(""creditos"") > 0  THEN (SUM(""debitos"") - SUM(""creditos"")) ELSE 0 " &
            "END AS ""Activo"",  " &
             "CASE WHEN (""Tipo"" = 1 OR ""Tipo"" = 2 OR ""Tipo"" = 3) AND SUM(""debitos"") " &
             "- SUM(""creditos"") <= 0   THEN (SUM(""debitos"") - SUM(""creditos""))* -1 " &
             "ELSE 0 END AS ""Pasivo"",  " &
            "CASE WHEN (""Tipo"" = 4 OR ""Tipo"" = 5 OR ""Tipo"" = 6 OR ""Tipo"" = 7 OR ""Tipo"" >= 8) AND  SUM(""debitos"") " &
            "- SUM(""creditos"") > 0  THEN (SUM(""debitos"") - SUM(""creditos"")) ELSE 0 " &
            "END AS ""Perdida"",  CASE WHEN (""Tipo"" = 4 OR ""Tipo"" = 5 OR ""Tipo"" = 6 OR ""Tipo"" = 7 OR ""Tipo"" >= 8)  AND SUM(""debitos"") " &
            "- SUM(""creditos"") <= 0 THEN (SUM(""debitos"") - SUM(""creditos"")) * -1  " &
            "ELSE 0 END AS ""Ganancia"" " &
            "FROM """ + BaseHANA + """.""" & LimiteTabla_Balance & """  " &
            "GROUP BY ""Tipo"",""cuenta"",""nombre"" ORDER BY ""Tipo"", ""cuenta"", ""nombre"" "

        ACTUALIZAR_TABLA_BRANCH()

        cmd = New Odbc.OdbcCommand
        Dim odAdapter As New Odbc.OdbcDataAdapter
        Dim dt_res As New System.Data.DataTable

        Try

            oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            Try
                ' ##BALANCE was dropped above and is read right after, so this procedure call is
                ' what fills it. The recordset is released even if the call throws.
                oRss.DoQuery(proc_Balance)
            Finally
                Consultas.LiberarObjetos(oRss)
            End Try

            dt_res = DoQueryResultDT(Query) ' ejecuto la consulta

            ' The working table is dropped after it has been read, so the next call starts without
            ' it. This drop is skipped if an earlier step throws.
            Query = "DROP TABLE """ + BaseHANA + """.""##BALANCE"""

            oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            Query = "CALL SP_PROCEDIMIENTO_HANA ('" & Query & "')" : oRss.DoQuery(Query)

            Consultas.LiberarObjetos(oRss)
            GetBalance8 = dt_res

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        ' If an exception occurs before dt_res is reassigned, the empty table created earlier is
        ' returned. The If() coalesce also turns a Nothing result into a new empty table.
        Return If(dt_res, New System.Data.DataTable)

    End Function
    ''' <summary>
    ''' Same balance as GetBalance8, except that the caller supplies the start and end dates
    ''' directly instead of a year and months.
    ''' </summary>
    Public Function GetBalance8_Tipo(ByVal TipoLibro As String, ByVal ano As Integer, ByVal desde As String, ByVal hasta As String, ByVal Moneda_Balance_local As Boolean, ByVal Nro_dec As Integer) As System.Data.DataTable


        Dim fi_consulta As String
        Dim FechaInicio As String
        Dim FechaCierre As String
        Dim Query As String
        Dim LimiteTabla_Balance As String
        Dim proc_Balance As String
        Dim decimales As Boolean
        decimales = Imprime_decimales()
        Dim cmd As New Odbc.OdbcCommand
        Dim n_i As Integer = 0
        Dim loScript As String = ""
        Dim loScript2 As String = ""
        Dim odAdapter As Odbc.OdbcDataAdapter
        Dim dt_res As System.Data.DataTable

        Select Case TipoLibro

            Case "IF"
                loScript = "02CM"
                loScript2 = "03IF"

            Case "TR"

                loScript = "01TR"
                loScript2 = "02CM"
        End Select
        ' desde and hasta are placed in the procedure call as they are, so they must already be
        ' quoted SQL date literals.
        FechaInicio = desde
        FechaCierre = hasta

        Try
            Query = "DROP TABLE """ + BaseHANA + """.""##BALANCE"""

            oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            Query = "CALL SP_PROCEDIMIENTO_HANA ('" & Query & "')" : oRss.DoQuery(Query)
        Catch ex As Exception
        End Try

        Consultas.LiberarObjetos(oRss)

        LimiteTabla_Balance = "##BALANCE"

        If Moneda_Balance_local = True Then
            proc_Balance = " CALL """ + BaseHANA + """.""SBO_SP_BALANCE_MONEDA_LOCAL"" (" & FechaInicio & "," & FechaCierre & ",'" & loScript & "','" & loScript2 & "'," & Nro_dec & ")"
        Else
            proc_Balance = " CALL """ + BaseHANA + """.""SBO_SP_BALANCE_MONEDA_SISTEMA"" (" & FechaInicio & "," & FechaCierre & ",'" & loScript & "','" & loScript2 & "'," & Nro_dec & ")"
        End If

        Query = " SELECT ""Tipo"",""cuenta"",""nombre"", SUM(""debitos"") AS ""Débitos"",  " &
            "SUM(""creditos"") AS ""Créditos"", " &
            "CASE WHEN SUM(""debitos"") - SUM(""creditos"") > 0  THEN SUM(""debitos"") - SUM(""creditos"") " &
            "ELSE 0 END AS ""Deudor"",  " &
            "CASE WHEN SUM(""debitos"") - SUM(""creditos"") <= 0   THEN (SUM(""debitos"") - SUM(""creditos""))* -1 " &
            "ELSE 0 END AS ""Acreedor"",  " &
            "CASE WHEN (""Tipo"" = 1 OR ""Tipo"" = 2 OR ""Tipo"" = 3) AND SUM(""debitos"") " &
            "- SUM(""creditos"") > 0  THEN (SUM(""debitos"") - SUM(""creditos"")) ELSE 0 " &
            "END AS ""Activo"",  " &
             "CASE WHEN (""Tipo"" = 1 OR ""Tipo"" = 2 OR ""Tipo"" = 3) AND SUM(""debitos"") " &
             "- SUM(""creditos"") <= 0   THEN (SUM(""debitos"") - SUM(""creditos""))* -1 " &
             "ELSE 0 END AS ""Pasivo"",  " &
            "CASE WHEN (""Tipo"" = 4 OR ""Tipo"" = 5 OR ""Tipo"" = 6 OR ""Tipo"" = 7 OR ""Tipo"" >= 8) AND  SUM(""debitos"") " &
            "- SUM(""creditos"") > 0  THEN (SUM(""debitos"") - SUM(""creditos"")) ELSE 0 " &
            "END AS ""Perdida"",  CASE WHEN (""Tipo"" = 4 OR ""Tipo"" = 5 OR ""Tipo"" = 6 OR ""Tipo"" = 7 OR ""Tipo"" >= 8)  AND SUM(""debitos"") " &
            "- SUM(""creditos"") <= 0 THEN (SUM(""debitos"") - SUM(""creditos"")) * -1  " &
            "ELSE 0 END AS ""Ganancia"" " &
            "FROM """ + BaseHANA + """.""" & LimiteTabla_Balance & """  " &
            "GROUP BY ""Tipo"",""cuenta"",""nombre"" ORDER BY ""Tipo"", ""cuenta"", ""nombre"" "

        ACTUALIZAR_TABLA_BRANCH()

        cmd = New Odbc.OdbcCommand
        odAdapter = New Odbc.OdbcDataAdapter
        dt_res = New System.Data.DataTable

        Try

            oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            Try
                oRss.DoQuery(proc_Balance)
            Finally
                Consultas.LiberarObjetos(oRss)
            End Try

            dt_res = DoQueryResultDT(Query) ' ejecuto la consulta

            Query = "DROP TABLE """ + BaseHANA + """.""##BALANCE"""

            oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            Query = "CALL SP_PROCEDIMIENTO_HANA ('" & Query & "')" : oRss.DoQuery(Query)
            Consultas.LiberarObjetos(oRss)
            GetBalance8_Tipo = dt_res

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Return If(dt_res, New System.Data.DataTable)


    End Function
    ''' <summary>
    ''' Reads journal lines from the COMPROBANTES view between two dates, adding the Number field
    ''' from OJDT as Serie. desde and hasta must be quoted SQL date literals.
    ''' </summary>
    Public Function GetComprobantes(ByVal desde As String, ByVal hasta As String) As System.Data.DataTable

        Dim Query As String
        Query = "SELECT a.""RefDate"" AS ""FECHA"", a.""FormatCode"" AS ""cuenta"", a.""AcctName"" AS ""nombre"", b.""Number"" AS Serie, " &
                        " a.""TransId"" AS Comprobante, a.""LineMemo"" AS ""Glosa"", " &
                        " a.""Debit"" AS Débito, a.""Credit"" AS Crédito " &
                        "FROM """ + BaseHANA + """.""COMPROBANTES"" a " &
                        " INNER JOIN """ + BaseHANA + """.""OJDT"" b ON a.""TransId"" = b.""TransId"" " &
                        " WHERE a.""RefDate"" BETWEEN " + desde + " AND " + hasta + " ORDER BY a.""RefDate"", a.""TransId"""

        Dim dt As New System.Data.DataTable
        Try
            ' On a query error the message is shown and the empty table created above is returned.
            dt = DoQueryResultDT(Query) ' ejecuto la consulta

        Catch ex As Exception
            MessageBox.Show(ex.Message + "  GetComprobantes")

        End Try
        GetComprobantes = dt


    End Function
    ''' <summary>
    ''' Produces the journal book. It calls SBO_SP_LIBRO_DIARIO for the configured account range and
    ''' dates, which fills ##TDIARIO. It then reads its lines joined to OJDT for the Serie number
    ''' and drops ##TDIARIO afterwards.
    ''' </summary>
    Public Function GetComprobantes_DIARIO(ByVal TipoLibro As String, ByVal desde As String, ByVal hasta As String, ByVal hasta_1 As String, ByVal Moneda_Diario_local As Boolean, ByVal nro_dec As Integer) As System.Data.DataTable

        Dim Query As String
        Dim dt As New System.Data.DataTable
        Dim Where As String
        Dim CtaMayor, CtaMenor As String
        Dim loScript, loScript2 As String
        Dim proc As String

        loScript = ""
        loScript2 = ""

        Where = " ((a.""REFDATE"" >= " & desde & " AND a.""REFDATE"" <= " & hasta_1 & ") "
        Where = Where + " OR (a.""REFDATE"" = " & hasta & " AND a.""TRANSTYPE"" <> -3))"

        ' "IF" and "TR" pick the pair of script codes passed to the procedure. Any other TipoLibro
        ' passes two empty strings.
        Select Case TipoLibro
            Case "IF"
                loScript = "02CM"
                loScript2 = "03IF"
            Case "TR"
                loScript = "01TR"
                loScript2 = "02CM"
        End Select

        ' The lower and upper account limits come from GetCuenta_libromayor and are wrapped in
        ' quotes for the procedure call.
        CtaMayor = "'" & GetCuenta_libromayor("ctamayor") & "'"
        CtaMenor = "'" & GetCuenta_libromayor("ctamenor") & "'"

        If Moneda_Diario_local = True Then
            proc = " CALL """ + BaseHANA + """.""SBO_SP_LIBRO_DIARIO"" (" & CtaMenor & "," & CtaMayor & "," & desde & "," & hasta & "," & nro_dec & ",'" & loScript & "','" & loScript2 & "')"
        Else
            proc = " CALL """ + BaseHANA + """.""SBO_SP_LIBRO_DIARIO"" (" & CtaMenor & "," & CtaMayor & "," & desde & "," & hasta & "," & nro_dec & ",'" & loScript & "','" & loScript2 & "')"

        End If

        ' The procedure call is the same for both currencies, and only the selected amounts
        ' differ. System currency reads SYSDEBIT/SYSCREDIT and local currency reads DEBIT/CREDIT,
        ' each rounded to nro_dec. In both cases the row filter tests the local DEBIT and CREDIT
        ' columns.
        If Moneda_Diario_local = False Then
            Query = "SELECT a.""REFDATE"" as ""FECHA"", a.""FORMATCODE"" AS ""cuenta"", a.""ACCTNAME"" AS ""nombre"", b.""Number"" AS ""Serie"", " &
        " a.""TRANSID"" AS ""Comprobante"", a.""LINEMEMO"" AS ""Glosa"", " &
        " ROUND(a.""SYSDEBIT""," & nro_dec & ") AS ""Débito"", ROUND(a.""SYSCREDIT""," & nro_dec & ") AS ""Crédito"", a.""TRANSTYPE"" " &
                    "FROM """ + BaseHANA + """.""##TDIARIO"" a " &
                    " INNER JOIN """ + BaseHANA + """.""OJDT"" b ON a.""TRANSID"" = b.""TransId""" &
                   " WHERE (a.""CREDIT"" > 0 OR a.""DEBIT"" > 0 ) " &
                    " ORDER BY a.""REFDATE"", a.""TRANSID"""
        Else
            Query = "SELECT a.""REFDATE"" as ""FECHA"", a.""FORMATCODE"" AS ""cuenta"", a.""ACCTNAME"" AS ""nombre"", b.""Number"" AS ""Serie"", " &
                " a.""TRANSID"" AS ""Comprobante"", a.""LINEMEMO"" AS ""Glosa"", " &
                " ROUND(a.""DEBIT"", " & nro_dec & ") AS ""Débito"", ROUND(a.""CREDIT"", " & nro_dec & ") AS ""Crédito"", a.""TRANSTYPE"" " &
                "FROM """ + BaseHANA + """.""##TDIARIO"" a " &
                " INNER JOIN """ + BaseHANA + """.""OJDT"" b ON a.""TRANSID"" = b.""TransId"" " &
                " WHERE (a.""CREDIT"" > 0 OR a.""DEBIT"" > 0 ) " &
                " ORDER BY a.""REFDATE"", a.""TRANSID"""
        End If

        ACTUALIZAR_TABLA_BRANCH()

        oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        Try
            ' This Try has no Catch, so a procedure error propagates to the caller after the
            ' recordset is released. In that case the query and the drop below do not run.
            oRss.DoQuery(proc)
        Finally
            Consultas.LiberarObjetos(oRss)
        End Try

        Try

            dt = DoQueryResultDT(Query) ' ejecuto la consulta
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetComprobantes_DIARIO")
        End Try

        ' ##TDIARIO is dropped even when the read failed, and a failed drop is only reported in a
        ' message box.
        Query = "DROP TABLE """ + BaseHANA + """.""##TDIARIO"""
        oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        Try
            Query = "CALL SP_PROCEDIMIENTO_HANA ('" & Query & "')"
            oRss.DoQuery(Query)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " update_status_i")
        End Try
        Consultas.LiberarObjetos(oRss)

        Return dt

    End Function

End Class
