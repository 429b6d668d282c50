Imports System.Data.SqlClient
Imports SAPbobsCOM
Partial Public Class OBJSCORE_SQL
    ''' <summary>
    ''' Rebuilds the LIBRO_HONO_RESUMEN view from the chosen honorarios book, then returns rows per
    ''' year, month, rut and descripcion with BRUTO, RETENCION and TOTAL. When the TOTAL column is
    ''' missing, no honorarios tax code exists, or the query throws, it shows a message box and
    ''' returns an empty DataTable rather than Nothing.
    ''' </summary>
    Function GetHonorarios_certificados(ByVal ano As Integer, ByVal rut As String, ByVal criterio As String, ByVal strmone As String) As DataTable
        Dim dt As New DataTable
        Dim i As Integer
        Dim sql As String
        Dim dt1 As New DataTable, sSql As String

        Dim strlibro As String
        Dim INdicador As String
        INdicador = GetINdicadorNulo()
        ' A strmone of "Y" selects LIBRO_HONORARIOS; any other value, including empty, selects
        ' LIBRO_HONORARIOS_SY. The view must be recreated first because the column check below
        ' reads the view's columns, not the book's.
        If strmone = "Y" Then
            strlibro = "LIBRO_HONORARIOS"
        Else
            strlibro = "LIBRO_HONORARIOS_SY"
        End If
        Crea_vista_honorarios_3_porciento(strlibro, criterio)

        ' From here strlibro names the view just rebuilt, so the column check and the final query
        ' both read the summary rather than the book.
        strlibro = "LIBRO_HONO_RESUMEN"
        If strmone = "Y" Then
            sSql = "select Column_Name from information_schema.columns where TABLE_NAME = 'LIBRO_HONO_RESUMEN' AND Column_Name NOT IN ('DocEntry') order by ORDINAL_POSITION"
        Else
            sSql = "select Column_Name from information_schema.columns where TABLE_NAME = 'LIBRO_HONO_RESUMEN' AND Column_Name NOT IN ('DocEntry') order by ORDINAL_POSITION"
        End If

        Dim res As Boolean = False
        Dim strcodi As String
        Try
            dt = DoQueryResultDT(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        ' res becomes True only when the view exposes a column named exactly TOTAL. If the column
        ' query threw, dt is still the empty table created at the start, so the loop does not run
        ' and res stays False.
        For i = 0 To dt.Rows.Count - 1
            If dt.Rows(i).Item(0).ToString = "TOTAL" Then
                res = True
            End If
        Next
        sSql = ""
        dt = Nothing

        If res = False Then
            MessageBox.Show("Falta Asignación de Códigos de Impuestos" & vbCrLf & "para completar vistas lógicas", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Error)
            dt1.Rows.Clear()
            Return dt1
        End If

        Dim dt3 As DataTable
        dt3 = GetTaxCodes("U_lh_fg = 'Y'")
        If dt3.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Honorarios", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
            dt1.Rows.Clear()
            Return dt1
        Else
            ' Only the first tax code returned for U_lh_fg = 'Y' is read: its U_Lname when that is
            ' not blank after Trim, otherwise its code.
            If Trim(dt3.Rows(0).Item("U_Lname").ToString) = "" Then
                strcodi = dt3.Rows(0).Item("code").ToString
            Else
                strcodi = dt3.Rows(0).Item("U_Lname").ToString
            End If
        End If
        ' Doubling single quotes lets a rut that contains a quote sit inside the quoted literal of
        ' the where clause. An empty rut selects every rut.
        rut = Replace(rut, "'", "''")
        ' D groups by fecha and C by FECHACON. The mes expression pads months below 10, so month 3
        ' becomes '03' and 11 stays '11', which keeps the text ordering by mes chronological. Any
        ' other criterio leaves sSql as the empty string assigned above.
        Select Case criterio
            Case "D"

                If rut = "" Then
                    sSql = "select year(fecha) as ano,case when month(fecha) < 10 then '0' + convert(varchar,month(fecha)) else convert(varchar,month(fecha))end as mes,rut,descripcion,sum(BRUTO) as BRUTO,sum(" & strcodi & ") AS RETENCION,sum(total) AS TOTAL from " & _
                     strlibro & " where (CLASIF <> '" & INdicador & "' or CLASIF IS NULL) AND year(fecha) =" & ano & _
                    " group by year(fecha),case when month(fecha) < 10 then '0' + convert(varchar,month(fecha))else convert(varchar,month(fecha))end,rut,descripcion order by rut,ano,mes"

                    ' This assignment replaces the one above, so the query that runs takes
                    ' RETENCION from the str_tax expression and TOTAL as sum(bruto) minus it; for
                    ' example, bruto 1000 with a retention of 100 gives TOTAL 900. It has no
                    ' CLASIF filter of its own and relies on the view's where clause.
                    sSql = "select year(fecha) as ano,case when month(fecha) < 10 then '0' + convert(varchar,month(fecha)) else convert(varchar,month(fecha))end as mes,rut,descripcion,sum(BRUTO) as BRUTO, " & _
                         " (" & str_tax & ") AS RETENCION, ( sum(bruto) -  " & str_tax & ") As TOTAL " & _
                         " from " & strlibro & " where  year(fecha) = " & ano & " group by year(fecha),case when month(fecha) < 10 then '0' + convert(varchar,month(fecha))else convert(varchar,month(fecha))end,rut,descripcion order by rut,ano,mes"


                Else
                    sSql = "select year(fecha) as ano,case when month(fecha) < 10 then '0' + convert(varchar,month(fecha)) else convert(varchar,month(fecha))end as mes,rut,descripcion,sum(BRUTO) as BRUTO,sum(" & strcodi & ") AS RETENCION,sum(total) AS TOTAL from " & _
                    strlibro & " where (CLASIF <> '" & INdicador & "' or CLASIF IS NULL) AND year(fecha) = " & ano & " and rut = '" & rut & "' group by year(fecha),case when month(fecha) < 10 then '0' + convert(varchar,month(fecha))else convert(varchar,month(fecha))end,rut,descripcion order by rut,ano,mes"

                    ' This is the all-ruts query with an added rut filter, and it likewise
                    ' replaces the preceding assignment.
                    sSql = "select year(fecha) as ano,case when month(fecha) < 10 then '0' + convert(varchar,month(fecha)) else convert(varchar,month(fecha))end as mes,rut,descripcion,sum(BRUTO) as BRUTO, " & _
                        " (" & str_tax & ") AS RETENCION, ( sum(bruto) -  " & str_tax & ") As TOTAL " & _
                         " from " & strlibro & " where  year(fecha) = " & ano & "  and rut = '" & rut & "' group by year(fecha),case when month(fecha) < 10 then '0' + convert(varchar,month(fecha))else convert(varchar,month(fecha))end,rut,descripcion order by rut,ano,mes"

                End If

            Case "C"
                If rut = "" Then
                    sSql = "select year(FECHACON) as ano,case when month(FECHACON) < 10 then '0' + convert(varchar,month(FECHACON)) else convert(varchar,month(FECHACON)) end as mes,rut,descripcion,sum(BRUTO) as BRUTO,sum(" & strcodi & ") AS RETENCION,sum(total) AS TOTAL from " & _
                     strlibro & " where (CLASIF <> '" & INdicador & "' or CLASIF IS NULL) AND year(FECHACON) =" & ano & _
                    " group by year(FECHACON),case when month(FECHACON) < 10 then '0' + convert(varchar,month(FECHACON))else convert(varchar,month(FECHACON))end,rut,descripcion order by rut,ano,mes"

                    ' FECHACON exists in the view only because Crea_vista_honorarios_3_porciento
                    ' was called with the same criterio, which renamed FECHA to FECHACON in the
                    ' view text. This assignment replaces the one above.
                    sSql = "select year(FECHACON) as ano,case when  month(FECHACON) < 10 then '0' + convert(varchar, month(FECHACON)) else convert(varchar, month(FECHACON)) end as mes,rut,descripcion,sum(BRUTO) as BRUTO, " & _
                        " (" & str_tax & ") AS RETENCION, ( sum(bruto) -  " & str_tax & ") As TOTAL " & _
                        " from " & strlibro & " where year(FECHACON) = " & ano & " group by year(FECHACON),case when month(FECHACON) < 10 then '0' + convert(varchar,month(FECHACON))else convert(varchar,month(FECHACON))end,rut,descripcion order by rut,ano,mes"

                Else
                    sSql = "select year(FECHACON) as ano,case when month(FECHACON) < 10 then '0' + convert(varchar,month(FECHACON)) else convert(varchar,month(FECHACON)) end as mes,rut,descripcion,sum(BRUTO) as BRUTO,sum(" & strcodi & ") AS RETENCION,sum(total) AS TOTAL from " & _
                    strlibro & " where (CLASIF <> '" & INdicador & "' or CLASIF IS NULL) AND year(FECHACON) =" & ano & " and rut = '" & rut & "' group by year(FECHACON),case when month(FECHACON) < 10 then '0' + convert(varchar,month(FECHACON))else convert(varchar,month(FECHACON))end,rut,descripcion order by rut,ano,mes"

                    sSql = "select year(FECHACON) as ano,case when  month(FECHACON) < 10 then '0' + convert(varchar, month(FECHACON)) else convert(varchar, month(FECHACON)) end as mes,rut,descripcion,sum(BRUTO) as BRUTO, " & _
                        " (" & str_tax & ") AS RETENCION, ( sum(bruto) -  " & str_tax & ") As TOTAL " & _
                        " from " & strlibro & " where  year(FECHACON) = " & ano & " and rut = '" & rut & "' group by year(FECHACON),case when month(FECHACON) < 10 then '0' + convert(varchar,month(FECHACON))else convert(varchar,month(FECHACON))end,rut,descripcion order by rut,ano,mes"

                End If


        End Select
        Try
            ' ACTUALIZAR_TABLA_BRANCH runs immediately before the query. An exception from either
            ' one is shown, and dt1 stays the empty table.
            ACTUALIZAR_TABLA_BRANCH()

            dt1 = DoQueryResultDT1(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Return dt1
    End Function
    ''' <summary>
    ''' Recreates LIBRO_HONO_RESUMEN over Libro, with the column order from information_schema
    ''' setting its shape. Columns at positions 0–5 are selected and grouped as they are; later
    ''' columns use MAX for TOTAL and BRUTO and SUM for the rest; the last three columns are left
    ''' out. With 10 columns, i runs 0..6, giving six group columns, one aggregate, and omitting
    ''' columns 7–9.
    ''' </summary>
    Public Sub Crea_vista_honorarios_3_porciento(ByVal Libro As String, ByVal criterio As String)
        Dim dt As Object, sql As String
        sql = "select Column_Name from information_schema.columns where TABLE_NAME = '" & Libro & "' AND Column_Name NOT IN ('DocEntry') order by ORDINAL_POSITION"


        Dim i As Integer
        Dim cadena As String, groupby As String
        Dim res As Boolean = False
        Dim INDICADORNULO As String
        INDICADORNULO = GetINdicadorNulo()
        Try
            dt = DoQueryResultDT(sql)
            sql = "CREATE VIEW LIBRO_HONO_RESUMEN AS "

            sql = sql & "SELECT "

            ' With fewer than four columns the loop does not run, and the statement stays "SELECT
            ' " with no column list.
            For i = 0 To (dt.Rows.Count - 4)
                ' cadena is still Nothing on the first pass, so the first group-by column is
                ' appended without a leading comma.
                If i = 0 Then
                    sql = sql & ""
                    groupby = " GROUP BY "
                Else
                    cadena = ", "
                    sql = sql & ","

                End If

                If i < 6 Then
                    sql = sql & dt.Rows(i).Item(0).ToString & " "
                    groupby = groupby & cadena & dt.Rows(i).Item(0).ToString & " "

                Else
                    If dt.Rows(i).Item(0).ToString = "TOTAL" Or dt.Rows(i).Item(0).ToString = "BRUTO" Then
                        sql = sql & "MAX(" & dt.Rows(i).Item(0).ToString & ") AS " & dt.Rows(i).Item(0).ToString
                    Else
                        sql = sql & "SUM(" & dt.Rows(i).Item(0).ToString & ") AS " & dt.Rows(i).Item(0).ToString
                    End If

                End If

            Next
            ' Only rows whose CLASIF is null or differs from GetINdicadorNulo's value enter the
            ' view.
            sql = sql & " from " & Libro & " where  (CLASIF <> '" & INDICADORNULO & "' or CLASIF IS NULL) "
            sql = sql & groupby
            ' Replace changes every occurrence of the text FECHA in the statement, so the date
            ' column switches to FECHACON in both the select list and the group by. Callers must
            ' then query FECHACON against the view.
            If criterio = "C" Then
                sql = Replace(sql, "FECHA", "FECHACON")
            End If

            ' The statement travels as a quoted literal to SP_PROCEDIMIENTO_SQL, so its single
            ' quotes, such as those around the null indicator, must be doubled.
            sql = sql.Replace("'", "''")
            Dim str As String
            Try

                ' The old view is dropped first because CREATE VIEW cannot replace an existing
                ' view. A failed drop, for example on a first run with no view, is swallowed so
                ' that creation still proceeds.
                str = "EXEC SP_PROCEDIMIENTO_SQL ' DROP VIEW LIBRO_HONO_RESUMEN ' "
                ' oRss is released after each DoQuery, whether the call succeeds or throws.
                oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss.DoQuery(str)
                LiberarObjetos(oRss)
            Catch ex As Exception

                LiberarObjetos(oRss)

            End Try

            Try

                str = "EXEC SP_PROCEDIMIENTO_SQL '" & sql & "'"

                oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)

                oRss.DoQuery(str)
                LiberarObjetos(oRss)
            Catch ex As Exception
                MessageBox.Show(ex.Message)

                LiberarObjetos(oRss)

            End Try
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Summarises libro over a date range with the same column rules as the view builder: the first
    ''' six columns are grouped, later ones use MAX for TOTAL and BRUTO and SUM otherwise, and the
    ''' last three are omitted. desde and hasta are concatenated raw, so they must already be SQL
    ''' literals with their quotes. It returns an empty table when no honorarios tax code exists, on
    ''' a query error, or when TOTAL is not among the selected columns.
    ''' </summary>
    Function GetHonorarios(ByVal desde As String, ByVal hasta As String, ByVal criterio As String, ByVal libro As String) As DataTable
        Dim dt As New DataTable
        Dim i As Integer
        Dim cadena As String, groupby As String, sql As String
        groupby = " "
        cadena = ""
        sql = "select Column_Name from information_schema.columns where TABLE_NAME = '" & libro & "' AND Column_Name NOT IN ('DocEntry') order by ORDINAL_POSITION"
        Dim res As Boolean = False
        Dim INDICADOR As String
        INDICADOR = GetINdicadorNulo()
        Try
            dt = DoQueryResultDT(sql)
            sql = ""
            sql = "SELECT "
            For i = 0 To dt.Rows.Count - 4
                If i = 0 Then
                    sql = sql & ""
                    groupby = " GROUP BY "
                Else
                    cadena = ", "
                    sql = sql & ","
                End If
                If i < 6 Then
                    sql = sql & dt.Rows(i).Item(0).ToString & " "
                    groupby = groupby & cadena & dt.Rows(i).Item(0).ToString & " "
                Else
                    If dt.Rows(i).Item(0).ToString = "TOTAL" Or dt.Rows(i).Item(0).ToString = "BRUTO" Then
                        sql = sql & "MAX(" & dt.Rows(i).Item(0).ToString & ") AS " & dt.Rows(i).Item(0).ToString
                    Else
                        sql = sql & "SUM(" & dt.Rows(i).Item(0).ToString & ") AS " & dt.Rows(i).Item(0).ToString
                    End If
                End If
                ' res records whether TOTAL falls within the selected range; a TOTAL among the
                ' last three columns does not count.
                If dt.Rows(i).Item(0).ToString = "TOTAL" Then
                    res = True
                End If
            Next
            ' Only D (on FECHA) and C (on FECHACON) append the FROM clause, the date range and the
            ' CLASIF filter. BETWEEN includes both endpoints.
            Select Case criterio
                Case "D"
                    sql = sql & " from " & libro & " where FECHA BETWEEN " & desde & " and " & hasta & " and (CLASIF <> '" & INDICADOR & "' or CLASIF IS NULL) " & groupby
                Case "C"
                    sql = sql & " from " & libro & " where FECHACON BETWEEN " & desde & " and " & hasta & " and (CLASIF <> '" & INDICADOR & "' OR CLASIF IS NULL) " & groupby
            End Select
            dt = Nothing
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Dim dt3 As DataTable
        dt3 = GetTaxCodes("U_lh_fg = 'Y'")
        Dim dt1 As New DataTable
        ' The query runs only when at least one tax code has U_lh_fg = 'Y'. The TOTAL check comes
        ' afterwards, so a book without TOTAL is still queried and its rows are then cleared.
        If dt3.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Honorarios", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ACTUALIZAR_TABLA_BRANCH()
            Dim da As New SqlClient.SqlDataAdapter(sql, cnn)
            Try
                dt1 = DoQueryResultDT1(sql)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End If
        If res = False Then
            MessageBox.Show("Falta Asignación de Códigos de Impuestos" & vbCrLf & "para completar vistas lógicas", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Error)
            dt1.Rows.Clear()
        End If
        Return dt1
    End Function


    Function GetHonorarios62(ByVal desde As String, ByVal hasta As String, ByVal criterio As String, ByVal libro As String) As DataTable
        Dim cliente As String, strClasif As String
        Dim dtTmp As New DataTable
        Dim i As Integer
        Dim cadena As String, groupby As String, sql As String

        groupby = " "
        ' CLASIF is left out of the column list because the query selects Z.U_CLASIF under that
        ' name instead.
        sql = "select Column_Name from information_schema.columns where TABLE_NAME = '" & libro & "' AND Column_Name NOT IN ('DocEntry', 'CLASIF') order by ORDINAL_POSITION"

        Dim res As Boolean = False

        Dim INDICADORNULO As String
        INDICADORNULO = GetINdicadorNulo()

        strClasif = ""
        Try

            dtTmp = DoQueryResultDT(sql)
            sql = ""
            sql = "SELECT "
            strClasif = ",Z.U_CLASIF as CLASIF"
            groupby = " GROUP BY Z.U_CLASIF, "
            ' Only the last column is dropped here. Columns 0–5 are plain and grouped; from
            ' position 6, columns are aggregated until TOTAL has been seen, and columns after
            ' TOTAL are plain and grouped. With ten columns and TOTAL at 7: column 6 is SUM, 7 is
            ' MAX, 8 is grouped and 9 is left out.
            For i = 0 To dtTmp.Rows.Count - 2
                If i = 0 Then
                    sql = sql & dtTmp.Rows(i).Item(0).ToString
                    groupby = groupby & dtTmp.Rows(i).Item(0).ToString
                Else
                    If i < 6 Then
                        sql = sql & "," & dtTmp.Rows(i).Item(0).ToString & " "
                        groupby = groupby & "," & dtTmp.Rows(i).Item(0).ToString
                    Else
                        If res = False Then
                            If dtTmp.Rows(i).Item(0).ToString = "TOTAL" Or dtTmp.Rows(i).Item(0).ToString = "BRUTO" Then
                                sql = sql & ", MAX(" & dtTmp.Rows(i).Item(0).ToString & ") AS  " & dtTmp.Rows(i).Item(0).ToString
                            Else
                                sql = sql & ", SUM(" & dtTmp.Rows(i).Item(0).ToString & ") AS  " & dtTmp.Rows(i).Item(0).ToString
                            End If
                        Else
                            sql = sql & "," & dtTmp.Rows(i).Item(0).ToString & " "
                            groupby = groupby & "," & dtTmp.Rows(i).Item(0).ToString
                        End If

                    End If

                End If
                ' res is set after the column has been written, so TOTAL itself is aggregated and
                ' only the columns after it switch to grouping.
                If dtTmp.Rows(i).Item(0).ToString = "TOTAL" Then
                    res = True
                End If
            Next
            Select Case criterio
                Case "D"
                    sql = sql & ",Z.NAME " & strClasif & " from " & libro & " H JOIN [@ZCLA1] Z ON H.CLASIF = Z.CODE where H.FECHA BETWEEN " & desde & " and " & hasta & " AND Z.U_Libro = 'H' AND H.CLASIF <> '" & INDICADORNULO & "'"
                    sql = sql & groupby & ", Z.NAME"
                    sql = sql & " ORDER BY Z.U_CLASIF,TIPO, FECHA, NUMERO "
                Case "C"
                    sql = sql & ",Z.NAME " & strClasif & " from " & libro & " H JOIN [@ZCLA1] Z ON H.CLASIF = Z.CODE where H.FECHACON BETWEEN " & desde & " and " & hasta & " AND Z.U_Libro = 'H' AND H.CLASIF <> '" & INDICADORNULO & "'"
                    sql = sql & groupby & ", Z.NAME"
                    sql = sql & " ORDER BY Z.U_CLASIF,TIPO, FECHA, NUMERO"

            End Select
            dtTmp = Nothing
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Dim dt3 As DataTable
        dt3 = GetTaxCodes("U_lh_fg = 'Y'")
        Dim dt1 As New DataTable
        If dt3.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Honorarios", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' When a tax code exists, a missing TOTAL returns an empty table before any query
            ' runs. The check below covers a missing TOTAL when no tax code exists.
            If res = False Then
                MessageBox.Show("Falta Asignación de Códigos de Impuestos" & vbCrLf & "para completar vistas lógicas", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Error)
                dt1.Rows.Clear()
                Return dt1
            End If

            ACTUALIZAR_TABLA_BRANCH()

            Try

                dt1 = DoQueryResultDT1(sql)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End If
        If res = False Then
            MessageBox.Show("Falta Asignación de Códigos de Impuestos" & vbCrLf & "para completar vistas lógicas", "En ZTAX", MessageBoxButtons.OK, MessageBoxIcon.Error)
            dt1.Rows.Clear()
        End If
        Return dt1
    End Function

End Class
