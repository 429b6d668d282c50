Imports System.Data.Odbc

Partial Public Class OBJSCORE_HANA

#Region "Libros"
    Public Function GetCompras29(ByVal desde As String, _
                           ByVal hasta As String, ByVal libro As String, _
                           ByVal nro_dec As Short, ByVal total_rzg As String, _
                           ByVal twhere As String) As Data.DataTable
        Dim sSql As String
        Dim oTabla As New Data.DataTable
        Dim strIndicador As String = GetINdicadorNulo()
        ' impdeci picks the rounding: when False, every amount column is rounded to 0 decimals;
        ' when True, to nro_dec places.
        Dim impdeci As Boolean = Imprime_decimales()
        Dim oTaxCode As Data.DataTable
        Dim odtColumn As New Data.DataTable
        Dim i As Integer
        Dim dblRzgs As Double

        ' consulta formateada de las filas   -para etiqueta-
        If total_rzg = "Y" Then
            dblRzgs = 50
        Else
            dblRzgs = 0
        End If

        'Crear Consulta SQL 
        sSql = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND "
        ' twhere is appended right after the VIEW_NAME condition, so it must be empty or begin
        ' with its own connector, such as " AND ...". DocEntry is excluded here so it never
        ' reaches the generated select list.
        sSql += """VIEW_NAME"" = '" & libro & "'" & twhere & " AND ""COLUMN_NAME"" NOT IN ('DocEntry') ORDER BY ""POSITION"" "
        'ejecutar Consulta
        odtColumn = DoQueryResultDT(sSql)
        ' With total_rzg = "Y", a row dated (FECHA) before desde whose TIPO is '1' or '5' gets
        ' class 0 instead of Z.U_Clasif; otherwise the class is taken straight from @ZCLA1.
        If total_rzg = "Y" Then
            sSql = "SELECT CASE WHEN ""FECHA"" < " & desde & " AND ""TIPO"" IN ('1','5') THEN 0 ELSE Z.""U_Clasif"" END AS ""ZCLASIF"",""TIPO"" "
        Else
            sSql = "SELECT Z.""U_Clasif"" AS ""ZCLASIF"",""TIPO"" "
        End If
        Try
            ' The first column returned (index 0) is never added to the select list, because
            ' ZCLASIF and TIPO already open it.
            For i = 0 To odtColumn.Rows.Count - 1
                If i > 0 Then
                    ' CLASIF is read through the view alias L and renamed back to CLASIF, since
                    ' the query also joins Z.
                    If odtColumn.Rows(i).Item(0).ToString = "CLASIF" Then
                        sSql = sSql & ",L." & odtColumn.Rows(i).Item(0).ToString & " as ""CLASIF"" "
                    ElseIf i > 5 And Not (odtColumn.Rows(i).Item(0).ToString.Trim = "FECHACON") Then
                        If impdeci = False Then
                            sSql = sSql & ",ROUND(""" & odtColumn.Rows(i).Item(0) & """, 0) AS """ & odtColumn.Rows(i).Item(0).ToString & """ "
                        Else
                            sSql = sSql & ",ROUND(""" & odtColumn.Rows(i).Item(0) & """," & nro_dec & ") AS """ & odtColumn.Rows(i).Item(0).ToString & """ "
                        End If
                    Else
                        sSql = sSql & ",""" & odtColumn.Rows(i).Item(0).ToString & """ "
                    End If
                End If
            Next

            'ORDENAMIENTO DE LAS FILAS es por BUSQUEDA de RANGO
            If total_rzg = "Y" Then
                ' PCLASIF repeats the adjusted class expression. The ORDER BY in this branch uses
                ' the raw Z.U_Clasif, so rows forced to class 0 still sort within their original
                ' classification.
                sSql = sSql & ",Z.""Name"", CASE WHEN ""FECHA"" < " & desde & " AND ""TIPO"" IN ('1','5') THEN 0 ELSE Z.""U_Clasif"" END AS PCLASIF "
                ' Rows whose CLASIF equals the indicator from GetINdicadorNulo are excluded. The
                ' inner JOIN also drops rows whose CLASIF has no matching Code in @ZCLA1.
                sSql = sSql & " FROM """ & BaseHANA & """.""" & libro & """ L JOIN """ & BaseHANA & """.""@ZCLA1"" Z ON L.""CLASIF"" = Z.""Code"" WHERE L.""FECHACON"" BETWEEN " & desde & " AND " & hasta & " AND L.""CLASIF"" <> '" & strIndicador & "' AND Z.""U_Libro"" = 'C' "
                sSql &= "ORDER BY Z.""U_Clasif"",L.""CLASIF"",""TIPO"", ""FECHA"",""FECHACON"", ""NUMERO"" "
            Else
                sSql = sSql & ",Z.""Name"", Z.""U_Clasif"" AS PCLASIF "
                sSql = sSql & " FROM """ & BaseHANA & """.""" & libro & """ L JOIN """ & BaseHANA & """.""@ZCLA1"" Z ON L.""CLASIF"" = Z.""Code"" WHERE L.""FECHACON"" BETWEEN " & desde & " AND " & hasta & " AND L.""CLASIF"" <> '" & strIndicador & "' AND Z.""U_Libro"" = 'C' "
                ' Here the order follows PCLASIF, then the classification code, type, document
                ' date, accounting date and number.
                sSql &= "ORDER BY PCLASIF,L.""CLASIF"",""TIPO"", ""FECHA"",""FECHACON"", ""NUMERO"" "
            End If

            ' An error while building the text is only shown in a message box; execution goes on
            ' with whatever sSql holds at that point.
            odtColumn = Nothing
        Catch ex As OdbcException
            MessageBox.Show(ex.Message)
        Catch e As Exception
            MessageBox.Show(e.Message)
        End Try

        'Validar que tenga los codigos de impueso
        'o sino tire un Warning 
        oTaxCode = GetTaxCodes("""U_Lc_fg"" = 'Y'")
        ' The purchase tax-code check gates execution: with zero flagged codes the user is
        ' informed and oTabla stays a new empty table.
        If oTaxCode.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Compras", "En ZTAX", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' ACTUALIZAR_TABLA_BRANCH runs before the report query; keep it ahead of
            ' DoQueryResultDT1.
            ACTUALIZAR_TABLA_BRANCH()

            oTabla = DoQueryResultDT1(sSql)

        End If

        Return oTabla
    End Function
    ''' <summary>
    ''' Produces monthly fee totals per RUT for year ano. It first rebuilds the LIBRO_HONO_RESUMEN
    ''' view from a source book, then checks that the view has a TOTAL column and that a fee tax
    ''' code (U_Lh_fg = 'Y') exists, and only then runs the grouped query. If either check fails, an
    ''' empty table with no columns is returned. criterio "D" groups by document date FECHA and "C"
    ''' by accounting date FECHACON; any other value leaves sSql empty.
    ''' </summary>
    Public Function GetHonorarios_certificados(ByVal ano As Integer, ByVal rut As String, _
                                               ByVal criterio As String, ByVal strmone As String) As Data.DataTable
        Dim sSql As String
        Dim odtColumn = New Data.DataTable
        Dim i As Integer
        Dim ifcol As Boolean
        Dim campo_imp As String
        Dim oHono As New Data.DataTable
        Dim strIndicador As String = GetINdicadorNulo()
        Dim str_lib As String


        ' strmone = "Y" selects LIBRO_HONORARIOS; any other value selects the _SY variant.
        If strmone = "Y" Then
            str_lib = "LIBRO_HONORARIOS"
        Else
            str_lib = "LIBRO_HONORARIOS_SY"
        End If

        'Crear Vista Logica 
        Crea_vista_honorarios_3_porciento(str_lib, criterio)
        ' From here on, every read goes to the rebuilt summary view, not to the source book.
        str_lib = "LIBRO_HONO_RESUMEN"

        sSql = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND "
        sSql += """VIEW_NAME"" = '" & str_lib & "' AND ""COLUMN_NAME"" NOT IN ('DocEntry') ORDER BY ""POSITION"" "

        ifcol = False
        odtColumn = DoQueryResultDT(sSql)
        ' A TOTAL column in LIBRO_HONO_RESUMEN shows the view was created with its expected
        ' columns; without it the method stops below with an error message.
        For i = 0 To odtColumn.Rows.Count - 1
            If (odtColumn.Rows(i).Item(0).ToString = "TOTAL") Then
                ifcol = True
            End If
        Next

        sSql = ""
        odtColumn = Nothing
        If ifcol = False Then
            MessageBox.Show("Falta Asignación de Códigos de Impuestos" & vbCrLf _
                            & "para completar vistas lógicas", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Error)
            oHono.Rows.Clear()
            Return oHono
        End If

        'Validar que tenga los codigos de impueso
        'o sino tire un Warning 
        Dim oTaxCode As Data.DataTable = GetTaxCodes("""U_Lh_fg"" = 'Y'")
        If oTaxCode.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Honorarios", "En @ZTAX1", MessageBoxButtons.OK, MessageBoxIcon.Information)
            oHono.Rows.Clear()
            Return oHono
        Else
            ' The retention column comes from the first flagged tax code: its U_Lname if it is not
            ' blank, otherwise its Code, upper-cased in both cases. It is then used as a quoted,
            ' case-sensitive column name, so it must match the view's column exactly.
            If Trim(oTaxCode.Rows(0).Item("U_Lname").ToString) = "" Then
                campo_imp = oTaxCode.Rows(0)("Code").ToString.ToUpper
            Else
                campo_imp = oTaxCode.Rows(0)("U_Lname").ToString.ToUpper
            End If
            Select Case criterio
                Case "D"
                    If rut = "" Then
                        ' The month is built as two-character text by putting '0' before months
                        ' under 10: March gives '03' and November gives '11', so "mes" sorts
                        ' correctly as text.
                        sSql = "SELECT YEAR(""FECHA"") AS ""ano"", CASE WHEN month(""FECHA"") < 10 THEN '0' + TO_VARCHAR(MONTH(""FECHA"")) " & _
                               "ELSE TO_VARCHAR(month(""FECHA"")) END AS ""mes"",""RUT"",""DESCRIPCION"", " & _
                               " SUM(""BRUTO"") AS ""BRUTO"", SUM(""" & campo_imp & """) AS ""RETENCION"", " & _
                               " SUM(""TOTAL"") AS ""TOTAL"" " & _
                               "FROM  """ & BaseHANA & """.""" & str_lib & """ " & _
                               "WHERE (""CLASIF"" <> '" & strIndicador & "' OR ""CLASIF"" IS NULL) " & _
                               "AND YEAR(""FECHA"") =" & (ano) & " " & _
                               "GROUP BY YEAR(""FECHA""), " & _
                               "CASE WHEN MONTH(""FECHA"") < 10 THEN '0' + TO_VARCHAR(month(""FECHA"")) " & _
                               "ELSE TO_VARCHAR(MONTH(""FECHA"")) END,""RUT"",""DESCRIPCION"" " & _
                               "ORDER BY ""RUT"",""ano"",""mes"""
                        ' RETENCION is the str_tax expression spliced in as written, and TOTAL is
                        ' SUM(BRUTO) minus that same expression. If BRUTO sums to 1000000 and
                        ' str_tax evaluates to 100000, TOTAL is 900000. This form has no CLASIF
                        ' filter.
                        sSql = "select YEAR(""FECHA"") AS ""ano"", CASE WHEN month(""FECHA"") < 10 THEN " & _
                              "'0' + TO_VARCHAR(MONTH(""FECHA"")) ELSE TO_VARCHAR(month(""FECHA"")) END " & _
                              "AS ""mes"",""RUT"",""DESCRIPCION"",  SUM(""BRUTO"") AS ""BRUTO"",  (" & str_tax & ") AS ""RETENCION"", " & _
                              " ( SUM(""BRUTO"") -  " & str_tax & ") As ""TOTAL"" " & _
                              "FROM    """ & BaseHANA & """.""" & str_lib & """ " & _
                              "WHERE  YEAR(""FECHA"") = " & (ano) & " " & _
                              "GROUP BY YEAR(""FECHA""), CASE WHEN MONTH(""FECHA"") < 10 THEN " & _
                              "'0' + TO_VARCHAR(month(""FECHA"")) ELSE TO_VARCHAR(MONTH(""FECHA"")) " & _
                              "END,""RUT"",""DESCRIPCION"" ORDER BY ""RUT"",""ano"",""mes"""
                    Else
                        ' rut has its single quotes doubled before it goes inside the literal, so
                        ' a RUT containing a quote cannot end the string early.
                        sSql = "SELECT YEAR(""FECHA"") AS ""ano"", CASE WHEN month(""FECHA"") < 10 THEN '0' + TO_VARCHAR(MONTH(""FECHA"")) ELSE TO_VARCHAR(month(""FECHA"")) END AS ""mes"",""RUT"",""DESCRIPCION"", " & _
                                "SUM(""BRUTO"") AS ""BRUTO"", SUM(""" & campo_imp & """) AS ""RETENCION"",SUM(""TOTAL"") AS ""TOTAL"" " & _
                                "FROM """ & BaseHANA & """.""" & str_lib & """ " & _
                                "WHERE (""CLASIF"" <> '" & strIndicador & "' OR ""CLASIF"" IS NULL) " & _
                                "AND YEAR(""FECHA"") =" & (ano) & " " & _
                                "AND ""RUT"" = '" & rut.Replace("'", "''") & "' " & _
                                "GROUP BY YEAR(""FECHA""), CASE WHEN MONTH(""FECHA"") < 10 THEN '0' + TO_VARCHAR(month(""FECHA"")) ELSE TO_VARCHAR(MONTH(""FECHA"")) END,""RUT"",""DESCRIPCION"" " & _
                                "ORDER BY ""RUT"",""ano"",""mes"""
                        sSql = "select YEAR(""FECHA"") AS ""ano"", CASE WHEN month(""FECHA"") < 10 THEN " & _
                              "'0' + TO_VARCHAR(MONTH(""FECHA"")) ELSE TO_VARCHAR(month(""FECHA"")) END " & _
                              "AS ""mes"",""RUT"",""DESCRIPCION"",  SUM(""BRUTO"") AS ""BRUTO"",  (" & str_tax & ") AS ""RETENCION"", " & _
                              " ( SUM(""BRUTO"") -  " & str_tax & ") As ""TOTAL"" " & _
                              "FROM    """ & BaseHANA & """.""" & str_lib & """ " & _
                              "WHERE  YEAR(""FECHA"") = " & (ano) & " " & _
                              "AND ""RUT"" = '" & rut.Replace("'", "''") & "' " & _
                              "GROUP BY YEAR(""FECHA""), CASE WHEN MONTH(""FECHA"") < 10 THEN " & _
                              "'0' + TO_VARCHAR(month(""FECHA"")) ELSE TO_VARCHAR(MONTH(""FECHA"")) " & _
                              "END,""RUT"",""DESCRIPCION"" ORDER BY ""RUT"",""ano"",""mes"""

                    End If

                ' Same queries as "D", but the year filter, grouping and month text use FECHACON.
                Case "C"
                    If rut = "" Then
                        sSql = "SELECT YEAR(""FECHACON"") AS ""ano"", CASE WHEN month(""FECHACON"") < 10 THEN '0' + TO_VARCHAR(MONTH(""FECHACON"")) ELSE TO_VARCHAR(month(""FECHACON"")) END AS ""mes"",""RUT"",""DESCRIPCION"", " & _
                                "SUM(""BRUTO"") AS ""BRUTO"", SUM(""" & campo_imp & """) AS ""RETENCION"",SUM(""TOTAL"") AS ""TOTAL"" " & _
                                "FROM """ & BaseHANA & """.""" & str_lib & """ " & _
                                "WHERE (""CLASIF"" <> '" & strIndicador & "' OR ""CLASIF"" IS NULL) " & _
                                "AND YEAR(""FECHACON"") =" & (ano) & " " & _
                                "GROUP BY YEAR(""FECHACON""), CASE WHEN MONTH(""FECHACON"") < 10 THEN '0' + TO_VARCHAR(month(""FECHACON"")) ELSE TO_VARCHAR(MONTH(""FECHACON"")) END,""RUT"",""DESCRIPCION"" " & _
                                "ORDER BY ""RUT"",""ano"",""mes"""
                        sSql = "select YEAR(""FECHACON"") AS ""ano"", CASE WHEN month(""FECHACON"") < 10 THEN " & _
                              "'0' + TO_VARCHAR(MONTH(""FECHACON"")) ELSE TO_VARCHAR(month(""FECHACON"")) END " & _
                              "AS ""mes"",""RUT"",""DESCRIPCION"",  SUM(""BRUTO"") AS ""BRUTO"",  (" & str_tax & ") AS ""RETENCION"", " & _
                              " ( SUM(""BRUTO"") -  " & str_tax & ") As ""TOTAL"" " & _
                              "FROM    """ & BaseHANA & """.""" & str_lib & """ " & _
                              "WHERE  YEAR(""FECHACON"") = " & (ano) & " " & _
                              "GROUP BY YEAR(""FECHACON""), CASE WHEN MONTH(""FECHACON"") < 10 THEN " & _
                              "'0' + TO_VARCHAR(month(""FECHACON"")) ELSE TO_VARCHAR(MONTH(""FECHACON"")) " & _
                              "END,""RUT"",""DESCRIPCION"" ORDER BY ""RUT"",""ano"",""mes"""
                    Else
                        sSql = "SELECT YEAR(""FECHACON"") AS ""ano"", CASE WHEN month(""FECHACON"") < 10 THEN '0' + TO_VARCHAR(MONTH(""FECHACON"")) ELSE TO_VARCHAR(month(""FECHACON"")) END AS ""mes"",""RUT"",""DESCRIPCION"", " & _
                                "SUM(""BRUTO"") AS ""BRUTO"", SUM(""" & campo_imp & """) AS ""RETENCION"",SUM(""TOTAL"") AS ""TOTAL"" " & _
                                "FROM """ & BaseHANA & """.""" & str_lib & """ " & _
                                "WHERE (""CLASIF"" <> '" & strIndicador & "' OR ""CLASIF"" IS NULL) " & _
                                "AND YEAR(""FECHACON"") =" & (ano) & " " & _
                                "AND ""RUT"" = '" & rut.Replace("'", "''") & "' " & _
                                "GROUP BY YEAR(""FECHACON""), CASE WHEN MONTH(""FECHACON"") < 10 THEN '0' + TO_VARCHAR(MONTH(""FECHACON"")) ELSE TO_VARCHAR(MONTH(""FECHACON"")) END,""RUT"",""DESCRIPCION"" " & _
                                "ORDER BY ""RUT"",""ano"",""mes"""
                        sSql = "select YEAR(""FECHACON"") AS ""ano"", CASE WHEN month(""FECHACON"") < 10 THEN " & _
                              "'0' + TO_VARCHAR(MONTH(""FECHACON"")) ELSE TO_VARCHAR(month(""FECHACON"")) END " & _
                              "AS ""mes"",""RUT"",""DESCRIPCION"",  SUM(""BRUTO"") AS ""BRUTO"",  (" & str_tax & ") AS ""RETENCION"", " & _
                              " ( SUM(""BRUTO"") -  " & str_tax & ") As ""TOTAL"" " & _
                              "FROM    """ & BaseHANA & """.""" & str_lib & """ " & _
                              "WHERE  YEAR(""FECHACON"") = " & (ano) & " " & _
                              "AND ""RUT"" = '" & rut.Replace("'", "''") & "' " & _
                              "GROUP BY YEAR(""FECHACON""), CASE WHEN MONTH(""FECHACON"") < 10 THEN " & _
                              "'0' + TO_VARCHAR(month(""FECHACON"")) ELSE TO_VARCHAR(MONTH(""FECHACON"")) " & _
                              "END,""RUT"",""DESCRIPCION"" ORDER BY ""RUT"",""ano"",""mes"""
                    End If

            End Select

            ' The branch table is refreshed right before the final query, the same order used in
            ' GetCompras29.
            ACTUALIZAR_TABLA_BRANCH()
            oHono = DoQueryResultDT1(sSql)


        End If

        Return oHono

    End Function
    ''' <summary>
    ''' Recreates LIBRO_HONO_RESUMEN as a grouped summary of the view Libro. The first six columns
    ''' become both select items and GROUP BY keys. Later columns are summed, except TOTAL and
    ''' BRUTO, which take MAX within each group. Both the DROP and the CREATE are sent through the
    ''' SP_PROCEDIMIENTO_HANA procedure, with the statement passed as a quoted string literal.
    ''' </summary>
    Public Sub Crea_vista_honorarios_3_porciento(ByVal Libro As String, ByVal criterio As String)

        Dim sSql As String
        Dim code_borrar As String
        Dim cods As Object
        Dim i As Integer
        Dim strIn As String
        Dim strIndicador As String = GetINdicadorNulo()
        Dim campo As String
        Dim groupby As String

        sSql = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND "
        sSql += """VIEW_NAME"" = '" & Libro & "' AND ""COLUMN_NAME"" NOT IN ('DocEntry') ORDER BY ""POSITION"" "

        Try
            cods = DoQueryResultDT(sSql)
            sSql = "CREATE VIEW """ & BaseHANA & """.""LIBRO_HONO_RESUMEN"" AS "
            sSql &= "SELECT "
            ' The loop stops at Count - 4, so the source view's last three columns are left out. A
            ' 12-column view uses indexes 0 to 8 and skips 9, 10 and 11. With fewer than 4 columns
            ' the loop body never runs.
            For i = 0 To cods.Rows.Count - 4
                ' At i = 0 no comma is added. campo is still Nothing, and concatenating Nothing in
                ' VB adds nothing, so the GROUP BY list begins directly with the first column
                ' name.
                If i = 0 Then
                    sSql = If(sSql Is Nothing, "", sSql)
                    groupby = " GROUP BY "
                Else
                    campo = ", "
                    sSql &= ","
                End If
                ' The first six columns must appear in both the select list and the GROUP BY, or
                ' HANA rejects the non-aggregated columns.
                If i < 6 Then
                    sSql &= """" & cods.Rows(i).Item(0).ToString & """"
                    groupby &= campo & """" & cods.Rows(i).Item(0).ToString & """"
                Else
                    If Not (cods.Rows(i).Item(0).ToString = "TOTAL" Or cods.Rows(i).Item(0).ToString = "BRUTO") Then
                        sSql &= "SUM(""" & cods.Rows(i).Item(0).ToString & """) As """ _
                                & cods.Rows(i).Item(0).ToString & """"
                    Else
                        sSql &= "MAX(""" & cods.Rows(i).Item(0).ToString & """) As """ _
                                & cods.Rows(i).Item(0).ToString & """"
                    End If
                End If
            Next
            ' Rows whose CLASIF equals the null-indicator are excluded, while rows with a NULL
            ' CLASIF are kept.
            sSql &= " from """ & Libro & """ " & _
                    "where  (""CLASIF"" <> '" & strIndicador & "' or ""CLASIF"" IS NULL) "

            sSql &= groupby

            ' For accounting-date grouping, every occurrence of the text FECHA in the statement is
            ' replaced, so the grouping key becomes FECHACON.
            If criterio = "C" Then
                sSql = Replace(sSql, "FECHA", "FECHACON")
            End If

            ' The whole CREATE is embedded as a string literal inside CALL ... ('...'), so its own
            ' quotes, such as those around strIndicador, must be doubled first.
            sSql = sSql.Replace("'", "''")

            'elimina la Vista Logica
            Try
                ' elimina la vista
                code_borrar = "DROP VIEW """ & BaseHANA & """.""LIBRO_HONO_RESUMEN"""
                strIn = "CALL SP_PROCEDIMIENTO_HANA ( '" & code_borrar & "')"

                ' oRss is a shared recordset; it is released after each use, including on the
                ' error path, before being fetched again for the CREATE.
                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(strIn)

                LiberarObjetos(oRss)

            Catch ex As Exception
                LiberarObjetos(oRss)
            End Try

            Try
                'Crea la vista lógica
                strIn = "CALL SP_PROCEDIMIENTO_HANA ('" & sSql & "')"

                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(strIn)

                LiberarObjetos(oRss)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                LiberarObjetos(oRss)
            End Try

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

#End Region


End Class
