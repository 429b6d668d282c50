Option Explicit On
Imports System.Data.Odbc

Partial Public Class OBJSCORE_HANA

    ''' <summary>
    ''' Builds the general ledger as one DataTable: an opening row for each postable account, then
    ''' each journal line of the period, optionally without accounts that had no movement. desde and
    ''' hasta are ODBC date literals as Getfecha returns them, such as "{d'2024-03-05'}". They go
    ''' into the SQL as they are and are also parsed back into dates. CuentaDesde "Inicio" and
    ''' CuentaHasta "Final" mean no lower or upper account bound.
    ''' </summary>
    Public Function GetMayor_sql2000(ByVal CuentaDesde As String, ByVal CuentaHasta As String, ByVal desde As String, ByVal hasta As String, ByVal impr_ctas_sinmvto As String, ByVal moneda_mayor_local As Boolean, ByVal nro_dec As Integer) As DataTable
        'Esta Funcón Obtiene el Libro Mayor

        Dim fecha_desde As Date
        Dim fecha_hasta As Date
        Dim fecha_hasta_menos_un_dia As Date
        Dim fecha_primer_dia_del_año As Date
        Dim fecha_primer_dia_del_año_menos_un_dia As Date
        Dim fecha_desde_menos_un_dia As Date

        Dim fh1_menos_un_dia As String
        Dim fhhactual_menos_un_dia As String
        Dim fecha_max_comprobante As String

        Dim nro_decimales As Integer

        ' Ends up holding one of four SQL texts, chosen by which account bounds were given.
        Dim Saldos_Iniciales_Comprob As String

        Dim fecha_desde_txt As String

        nro_decimales = 2

        ' Mid is one-based, so position 4 skips "{d'" and ten characters keep the date:
        ' "{d'2024-03-05'}" gives "2024-03-05", which the next lines convert to Date.
        fecha_desde_txt = Mid(desde, 4, 10)

        fecha_desde = fecha_desde_txt
        fecha_hasta = fecha_desde_txt
        fecha_primer_dia_del_año = fecha_desde_txt

        'Cargo fechas con un dia mas de lo debido para dar manejor cuando voy al grid
        fecha_desde_menos_un_dia = fecha_desde.AddDays(-1)

        ' The same slicing is applied to hasta. The day before hasta becomes the last date for
        ' ordinary journal lines, because hasta itself is handled separately in
        ' strWhere_Comprobantes_Hasta.
        fecha_desde_txt = Mid(hasta, 4, 10)
        fecha_hasta_menos_un_dia = fecha_desde_txt
        fecha_hasta_menos_un_dia = fecha_hasta_menos_un_dia.AddDays(-1)
        ' The Date is turned into text in the current culture's format, and Getfecha reads it back
        ' by the positions of the SAP date format code, so both formats have to put day, month and
        ' year in the same places.
        fecha_max_comprobante = Getfecha(fecha_hasta_menos_un_dia)

        ' Takes January 1 of desde's year, then goes one day back: desde 2024-03-05 gives
        ' 2023-12-31. The opening balance therefore sums lines dated 2024-01-01 through
        ' 2024-03-04.
        fecha_primer_dia_del_año_menos_un_dia = DateSerial(fecha_primer_dia_del_año.Year, 1, 1)
        fecha_primer_dia_del_año_menos_un_dia = fecha_primer_dia_del_año_menos_un_dia.AddDays(-1)

        fh1_menos_un_dia = Getfecha(fecha_primer_dia_del_año_menos_un_dia)

        ' The day before desde, shown as the date of each opening-balance row: desde 2024-03-05
        ' gives "{d'2024-03-04'}".
        fhhactual_menos_un_dia = Getfecha(fecha_desde_menos_un_dia)

        ' Detail lines run from desde to the day before hasta, both inclusive. On the hasta day
        ' itself, only lines whose TransType is not -3 are taken.
        Dim strWhere_Comprobantes_Hasta As String
        'Para ver los saldos iniciales
        strWhere_Comprobantes_Hasta = " ((""RefDate"" >= " & desde & " AND ""RefDate"" <= " & fecha_max_comprobante & ")"
        strWhere_Comprobantes_Hasta = strWhere_Comprobantes_Hasta & " OR ( ""RefDate"" = " & hasta & " AND ""TransType"" <> -3))"

        ' Quotes in the account codes are doubled before they are placed in SQL literals. "Inicio"
        ' and "Final" contain no quotes, so the comparisons below still match.
        CuentaDesde = Replace(CuentaDesde, "'", "''")
        CuentaHasta = Replace(CuentaHasta, "'", "''")

        '----------------------------------------------------------
        Saldos_Iniciales_Comprob = ""

        'Saldos Iniciales de los Comprobantes
        If (CuentaDesde = "Inicio" And CuentaHasta = "Final") Then
            ' The inner query sums Debit and Credit per account for the year up to desde. The
            ' RIGHT JOIN to OACT keeps every postable account that has a FormatCode, so an account
            ' with no earlier lines still gets an opening row, with IFNULL turning its sums into
            ' 0. Opening rows carry Comprob 0, and UNION ALL appends each period line with its
            ' TransId as Comprob.
            Saldos_Iniciales_Comprob = "(SELECT """ & BaseHANA & """.""OACT"".""FormatCode"" AS ""cuenta"", """ & BaseHANA & """.""OACT"".""AcctName"" AS ""nombre"", 00 AS Comprob, IFNULL(""" & BaseHANA & """.""COMPROBANTES"".""LineMemo"",'""Saldo"" Anterior') AS ""Glosa"", IFNULL(""" & BaseHANA & """.""COMPROBANTES"".""RefDate"", " & fhhactual_menos_un_dia & ") AS ""FECHA"", SUM(IFNULL(""Debit"",0)) AS Débito,SUM(IFNULL(""Credit"",0)) AS Crédito FROM (SELECT ""FormatCode"", ""AcctName"",'""Saldo"" Anterior' AS ""LineMemo"", " & fhhactual_menos_un_dia & " AS ""RefDate"",SUM(""Debit"") AS ""Debit"",SUM(""Credit"") AS ""Credit"" FROM """ & BaseHANA & """.""COMPROBANTES"" WHERE ""RefDate"" > " & fh1_menos_un_dia & " AND ""RefDate"" < " & desde & " AND ""FormatCode"" IS NOT NULL GROUP BY ""FormatCode"", ""AcctName"") AS """ & BaseHANA & """.""COMPROBANTES"" RIGHT JOIN """ & BaseHANA & """.""OACT"" ON """ & BaseHANA & """.""COMPROBANTES"".""FormatCode"" = """ & BaseHANA & """.""OACT"".""FormatCode"" WHERE """ & BaseHANA & """.""OACT"".Postable = 'Y' AND """ & BaseHANA & """.""OACT"".""FormatCode"" IS NOT NULL  GROUP BY  """ & BaseHANA & """.""OACT"".""FormatCode"", """ & BaseHANA & """.""OACT"".""AcctName"",""" & BaseHANA & """.""COMPROBANTES"".""RefDate"",""" & BaseHANA & """.""COMPROBANTES"".""LineMemo""  UNION ALL SELECT ""FormatCode"", ""AcctName"", ""TransId"", ""LineMemo"", ""RefDate"", ""Debit"", ""Credit"" FROM """ & BaseHANA & """.""COMPROBANTES"" WHERE " & strWhere_Comprobantes_Hasta & ")"
        End If

        'Saldo entre dos cuentas
        If (CuentaDesde <> "Inicio" And CuentaHasta = "Final") Then
            ' Same query with only a lower bound, FormatCode >= CuentaDesde, applied both to the
            ' OACT opening rows and to the detail lines. FormatCode is compared as text, so "10"
            ' sorts before "9".
            Saldos_Iniciales_Comprob = "(SELECT """ & BaseHANA & """.""OACT"".""FormatCode"" AS ""cuenta"", """ & BaseHANA & """.""OACT"".""AcctName"" AS ""nombre"", 00 AS Comprob, IFNULL(""" & BaseHANA & """.""COMPROBANTES"".""LineMemo"",'""Saldo"" Anterior') AS ""Glosa"", IFNULL(""" & BaseHANA & """.""COMPROBANTES"".""RefDate"", " & fhhactual_menos_un_dia & ") AS ""FECHA"", SUM(IFNULL(""Debit"",0)) AS Débito,SUM(IFNULL(""Credit"",0)) AS Crédito FROM (SELECT ""FormatCode"", ""AcctName"",'""Saldo"" Anterior' AS ""LineMemo"", " & fhhactual_menos_un_dia & " AS ""RefDate"",SUM(""Debit"") AS ""Debit"",SUM(""Credit"") AS ""Credit"" FROM """ & BaseHANA & """.""COMPROBANTES"" WHERE ""RefDate"" > " & fh1_menos_un_dia & " AND ""RefDate"" < " & desde & " AND ""FormatCode"" IS NOT NULL GROUP BY ""FormatCode"", ""AcctName"") AS """ & BaseHANA & """.""COMPROBANTES"" RIGHT JOIN """ & BaseHANA & """.""OACT"" ON """ & BaseHANA & """.""COMPROBANTES"".""FormatCode"" = """ & BaseHANA & """.""OACT"".""FormatCode"" WHERE """ & BaseHANA & """.""OACT"".Postable = 'Y' AND """ & BaseHANA & """.""OACT"".""FormatCode"" IS NOT NULL AND """ & BaseHANA & """.""OACT"".""FormatCode"" >= '" & CuentaDesde & "' GROUP BY  """ & BaseHANA & """.""OACT"".""FormatCode"", """ & BaseHANA & """.""OACT"".""AcctName"",""" & BaseHANA & """.""COMPROBANTES"".""RefDate"",""" & BaseHANA & """.""COMPROBANTES"".""LineMemo""  UNION ALL SELECT ""FormatCode"", ""AcctName"", ""TransId"", ""LineMemo"", ""RefDate"", ""Debit"", ""Credit"" FROM """ & BaseHANA & """.""COMPROBANTES"" WHERE " & strWhere_Comprobantes_Hasta & " AND ( ""FormatCode"" >= '" & CuentaDesde & "'))"

        ElseIf (CuentaDesde = "Inicio" And CuentaHasta <> "Final") Then
            ' Only an upper bound, FormatCode <= CuentaHasta, on both halves of the union.
            Saldos_Iniciales_Comprob = "(SELECT """ & BaseHANA & """.""OACT"".""FormatCode"" AS ""cuenta"", """ & BaseHANA & """.""OACT"".""AcctName"" AS ""nombre"", 00 AS Comprob, IFNULL(""" & BaseHANA & """.""COMPROBANTES"".""LineMemo"",'""Saldo"" Anterior') AS ""Glosa"", IFNULL(""" & BaseHANA & """.""COMPROBANTES"".""RefDate"", " & fhhactual_menos_un_dia & ") AS ""FECHA"", SUM(IFNULL(""Debit"",0)) AS Débito,SUM(IFNULL(""Credit"",0)) AS Crédito FROM (SELECT ""FormatCode"", ""AcctName"",'""Saldo"" Anterior' AS ""LineMemo"", " & fhhactual_menos_un_dia & " AS ""RefDate"",SUM(""Debit"") AS ""Debit"",SUM(""Credit"")as ""Credit"" FROM """ & BaseHANA & """.""COMPROBANTES"" WHERE ""RefDate"" > " & fh1_menos_un_dia & " AND ""RefDate"" < " & desde & " AND ""FormatCode"" IS NOT NULL GROUP BY ""FormatCode"", ""AcctName"") AS """ & BaseHANA & """.""COMPROBANTES"" RIGHT JOIN """ & BaseHANA & """.""OACT"" ON """ & BaseHANA & """.""COMPROBANTES"".""FormatCode"" = """ & BaseHANA & """.""OACT"".""FormatCode"" WHERE """ & BaseHANA & """.""OACT"".Postable = 'Y' AND """ & BaseHANA & """.""OACT"".""FormatCode"" IS NOT NULL AND """ & BaseHANA & """.""OACT"".""FormatCode"" <= '" & CuentaHasta & "' GROUP BY  """ & BaseHANA & """.""OACT"".""FormatCode"", """ & BaseHANA & """.""OACT"".""AcctName"",""" & BaseHANA & """.""COMPROBANTES"".""RefDate"",""" & BaseHANA & """.""COMPROBANTES"".""LineMemo""  UNION ALL SELECT ""FormatCode"", ""AcctName"", ""TransId"", ""LineMemo"", ""RefDate"", ""Debit"", ""Credit"" FROM """ & BaseHANA & """.""COMPROBANTES"" WHERE " & strWhere_Comprobantes_Hasta & " AND ( ""FormatCode"" <= '" & CuentaHasta & "'))"
        End If

        ' The four account cases exclude one another, so exactly one of them sets
        ' Saldos_Iniciales_Comprob.
        If (CuentaDesde <> "Inicio" And CuentaHasta <> "Final") Then
            ' Both bounds, inclusive through BETWEEN, on both halves of the union.
            Saldos_Iniciales_Comprob = "(SELECT """ & BaseHANA & """.""OACT"".""FormatCode"" AS ""cuenta"", """ & BaseHANA & """.""OACT"".""AcctName"" AS ""nombre"", 00 AS Comprob, IFNULL(""" & BaseHANA & """.""COMPROBANTES"".""LineMemo"",'""Saldo"" Anterior') AS ""Glosa"", IFNULL(""" & BaseHANA & """.""COMPROBANTES"".""RefDate"", " & fhhactual_menos_un_dia & ") AS ""FECHA"", SUM(IFNULL(""Debit"",0)) AS Débito,SUM(IFNULL(""Credit"",0)) AS Crédito FROM (SELECT ""FormatCode"", ""AcctName"",'""Saldo"" Anterior' AS ""LineMemo"", " & fhhactual_menos_un_dia & " AS ""RefDate"",SUM(""Debit"") AS ""Debit"",SUM(""Credit"")as ""Credit"" FROM """ & BaseHANA & """.""COMPROBANTES"" WHERE ""RefDate"" > " & fh1_menos_un_dia & " AND ""RefDate"" < " & desde & " AND ""FormatCode"" IS NOT NULL GROUP BY ""FormatCode"", ""AcctName"") AS """ & BaseHANA & """.""COMPROBANTES"" RIGHT JOIN """ & BaseHANA & """.""OACT"" ON """ & BaseHANA & """.""COMPROBANTES"".""FormatCode"" = """ & BaseHANA & """.""OACT"".""FormatCode"" WHERE """ & BaseHANA & """.""OACT"".Postable = 'Y' AND """ & BaseHANA & """.""OACT"".""FormatCode"" IS NOT NULL AND """ & BaseHANA & """.""OACT"".""FormatCode"" BETWEEN '" & CuentaDesde & "' AND '" & CuentaHasta & "' GROUP BY  """ & BaseHANA & """.""OACT"".""FormatCode"", """ & BaseHANA & """.""OACT"".""AcctName"",""" & BaseHANA & """.""COMPROBANTES"".""RefDate"",""" & BaseHANA & """.""COMPROBANTES"".""LineMemo""  UNION ALL SELECT ""FormatCode"", ""AcctName"", ""TransId"", ""LineMemo"", ""RefDate"", ""Debit"", ""Credit"" FROM """ & BaseHANA & """.""COMPROBANTES"" WHERE " & strWhere_Comprobantes_Hasta & " AND ( ""FormatCode"" BETWEEN '" & CuentaDesde & "' AND '" & CuentaHasta & "'))"
        End If

        Dim dt_resultado As New DataTable

        Try
            'Si quiero imprimir cuentas sin movimiento debo crear 
            'Temporales (se borrar las temporales antes de salir)
            'Y en lugar de borrar los registros de cuentas sin movimiento del
            'dt_resultado lo afecto antes que se me pierdan los datos de las cuentas
            If impr_ctas_sinmvto = "N" Then
                'Creo Tabla temporal 
                'Primero pongo todo
                Dim strQuery_Temp1 As String
                ' #t1 takes the whole ledger. ORDER BY 1,3,4 is account, Comprob, Glosa, but the
                ' final read in dt14 sorts again.
                strQuery_Temp1 = "SELECT * INTO """ & BaseHANA & """.""#t1"" FROM (" & Saldos_Iniciales_Comprob & ") AS a ORDER BY 1,3,4"
                Dim strQuery_Temp2 As String
                ' #t2 keeps only the opening rows, those with Comprob 0.
                strQuery_Temp2 = "SELECT * INTO """ & BaseHANA & """.""#t2"" FROM """ & BaseHANA & """.""#t1"" WHERE ""Comprob"" = 0"

                Dim strQuery_Temp3 As String
                ' #t3 keeps only detail rows, so an account appears here only if it had a line in
                ' the period.
                strQuery_Temp3 = "SELECT * INTO """ & BaseHANA & """.""#t3"" FROM """ & BaseHANA & """.""#t1"" WHERE ""Comprob"" <> 0"

                Dim strQuery_Temp4 As String
                ' Deletes every row of each account that has an opening row but no detail row. An
                ' account with an opening row and two journal lines stays; an account with only
                ' its opening row disappears, even if that row carries a balance.
                strQuery_Temp4 = "DELETE FROM """ & BaseHANA & """.""#t1"" WHERE ""cuenta"" IN (SELECT a.""cuenta"" FROM """ & BaseHANA & """.""#t2"" a LEFT JOIN """ & BaseHANA & """.""#t3"" b ON a.""cuenta"" = b.""cuenta"" WHERE b.""cuenta"" IS NULL)"
                Dim dt14 As String
                ' Reads the filtered #t1 sorted by account and then Comprob, so each account's
                ' opening row (Comprob 0) comes ahead of its lines as long as TransId values are
                ' positive.
                dt14 = "SELECT * FROM """ & BaseHANA & """.""#t1"" ORDER BY 1,3,4"

                Dim strQuery_Temp5 As String
                strQuery_Temp5 = "DROP TABLE """ & BaseHANA & """.""#t1"" "

                Dim strQuery_Temp6 As String
                strQuery_Temp6 = "DROP TABLE """ & BaseHANA & """.""#t2"" "

                Dim strQuery_Temp7 As String
                strQuery_Temp7 = "DROP TABLE """ & BaseHANA & """.""#t3"" "
                'Hay que ejecutar el drop antes del select en el recordset
                'no se soporta Multiples Statements como en el otro.
                'Si lo hago en el select final no trae el DT14

                'Creo primera tabla temporal
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' Each step gets its own recordset, released right after it runs. The steps must
                ' run in this order because #t2, #t3 and the DELETE all read #t1.
                oRss.DoQuery(strQuery_Temp1)
                Consultas.LiberarObjetos(oRss)
                'Creo 2da tabla temporal
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(strQuery_Temp2)
                Consultas.LiberarObjetos(oRss)
                'Creo 3ra tabla temporal
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(strQuery_Temp3)
                Consultas.LiberarObjetos(oRss)

                'Borro los registros de cuentas sin movimiento de dt14
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' The DELETE can only run after #t2 and #t3 exist, since it reads both of them.
                oRss.DoQuery(strQuery_Temp4)
                Consultas.LiberarObjetos(oRss)

                'Guardo el resultado final en la tabla de resultado
                dt_resultado = DoQueryResultDT(dt14)

                'Drop 1
                'Ejecuto el procedimiento que elimina tablas solo si son especificamente temporales,
                'Es un paliativo al error 220422 en que se tranforman solas en tablas de sistema
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' The DROP text is passed as a single-quoted string argument to
                ' SP_PROCEDIMIENTO_HANA. It contains only double quotes, so no doubling is needed.
                ' The drops run after dt14 has already been read into dt_resultado.
                strQuery_Temp5 = "CALL SP_PROCEDIMIENTO_HANA ('" & strQuery_Temp5 & "')"
                oRss.DoQuery(strQuery_Temp5)
                Consultas.LiberarObjetos(oRss)


                'Drop 2
                'Ejecuto el procedimiento que elimina tablas solo si son especificamente temporales,
                'Es un paliativo al error 220422 en que se tranforman solas en tablas de sistema
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' Second drop, for #t2, through the same procedure.
                strQuery_Temp6 = "CALL SP_PROCEDIMIENTO_HANA ('" & strQuery_Temp6 & "')"
                oRss.DoQuery(strQuery_Temp6)
                Consultas.LiberarObjetos(oRss)

                'Drop 3
                'Ejecuto el procedimiento que elimina tablas solo si son especificamente temporales,
                'Es un paliativo al error 220422 en que se tranforman solas en tablas de sistema
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' Third drop, for #t3, through the same procedure.
                strQuery_Temp7 = "CALL SP_PROCEDIMIENTO_HANA ('" & strQuery_Temp7 & "')"
                oRss.DoQuery(strQuery_Temp7)
                Consultas.LiberarObjetos(oRss)
            Else

                ' When accounts without movement are kept, the union is simply ordered by account,
                ' Comprob and Glosa and runs as a single query, with no temporary tables.
                Saldos_Iniciales_Comprob = Saldos_Iniciales_Comprob & "  ORDER BY 1,3,4"
                dt_resultado = DoQueryResultDT(Saldos_Iniciales_Comprob)
            End If

            'Retorno los Saldos
            GetMayor_sql2000 = dt_resultado

        Catch ex As Odbc.OdbcException
            ' On an error the message is shown and the function name is never assigned, so the
            ' caller gets Nothing rather than an empty table.
            MessageBox.Show(ex.Message)
            ' If the temporary-table path was taken, the three table names are passed to
            ' LimpiarTemporalesMayor, whichever step failed.
            If impr_ctas_sinmvto = "N" Then LimpiarTemporalesMayor("#t1", "#t2", "#t3")
        Catch ex As Exception
            ' Any non-ODBC error takes the same path as the ODBC one.
            MessageBox.Show(ex.Message)
            If impr_ctas_sinmvto = "N" Then LimpiarTemporalesMayor("#t1", "#t2", "#t3")
        End Try

    End Function
    ''' <summary>
    ''' Builds an inventory movement report from the KARDEX view: one opening-balance row per item
    ''' (or per item and warehouse), followed by each movement in the range. desde and hasta are
    ''' ODBC date literals. fecctble "Y" dates rows by FechaCont, and any other value dates them by
    ''' CreateDate. An empty Bodega, Articulo or Grupo means no filter on that field.
    ''' </summary>
    Public Function GetKardex(ByVal desde As String, ByVal hasta As String, ByVal Bodega As String, ByVal Articulo As String, ByVal CostoPorBodega As Boolean, ByVal Grupo As String, ByVal fecctble As String) As DataTable

        Dim SaldoInicial As String
        Dim InvTransaction As String
        Dim CondArticulo As String
        Dim GroupBy As String
        Dim Order As String
        Dim GrupoIn As String

        Dim CondBodega As String

        Dim fecha_desde_txt As String

        Dim fecha_desde As Date
        Dim fecha_desde_menos_un_dia As Date
        Dim fhhactual_menos_un_dia As String
        Dim CondFechaSaldo As String
        Dim CondFechaTraz As String

        ' "{d'2024-03-05'}" gives "2024-03-05", which is converted to Date next.
        fecha_desde_txt = Mid(desde, 4, 10)

        fecha_desde = fecha_desde_txt
        'Cargo fechas con un dia mas de lo debido para dar manejor cuando voy al grid
        fecha_desde_menos_un_dia = fecha_desde.AddDays(-1)

        ' The day before desde, used as FechaCont and FecCreac of the opening rows.
        fhhactual_menos_un_dia = Getfecha(fecha_desde_menos_un_dia)

        ' Opening rows take everything strictly before desde, and movements take desde through
        ' hasta, both ends included by BETWEEN. Both use the same date column, so no row is
        ' counted twice.
        If fecctble = "Y" Then
            CondFechaSaldo = " ""FechaCont"" < " & desde
            CondFechaTraz = " ""FechaCont"" BETWEEN " & desde & " AND " & hasta
        Else
            CondFechaSaldo = " ""CreateDate"" < " & desde
            CondFechaTraz = " ""CreateDate"" BETWEEN " & desde & " AND " & hasta
        End If

        ' When CostoPorBodega is False, the constant 'SI' is selected as "Bodega", so all
        ' warehouses of an item fall into one opening row. When it is True, the real Bodega column
        ' is selected and grouped.
        SaldoInicial = " SELECT " & IIf(CostoPorBodega, "", " 'SI' AS ") & " ""Bodega"", ""Articulo"", ""Descripcion"",0 AS ""Numero"",0 ""TipoTrans"", " &
                                                  " 'SI' AS ""Tipo"",'Saldo Inicial' AS ""Desc_Trans"", 0 AS ""Docum"","
        SaldoInicial = SaldoInicial & desde & " AS ""FechaDoc"", "
        SaldoInicial = SaldoInicial & fhhactual_menos_un_dia & " AS ""FechaCont"","
        ' The opening row averages Balance and CalcPrice but sums quantities, prices and
        ' TransValue over all earlier rows. The glosa reads, for example, 'Saldo inicial al
        ' 2024-03-05'.
        SaldoInicial = SaldoInicial & " AVG(""Balance"") AS ""Saldo"", 'Saldo inicial al " & Mid(fecha_desde_txt, 1, 10) & "' AS ""Glosa"", " &
                                                  " SUM(""Cantidad"") AS ""Cantidad"", SUM(""Precio"") AS ""Precio"", AVG(""CalcPrice"") AS ""Costo"", SUM(""TransValue"") AS ""TransValue"", 0 AS ""Balance"", 0 AS ""CalcPrice"", " &
                                                  fhhactual_menos_un_dia & " AS ""FecCreac"", 0 AS ""TransNum"" " &
                          " FROM """ & BaseHANA & """.""KARDEX"" WHERE" & CondFechaSaldo

        ' UNION ALL matches columns by position, so this list must keep the same count and order
        ' as the opening SELECT. Cost is aliased Costo and CreateDate is aliased FecCreac so they
        ' line up.
        InvTransaction = " UNION ALL SELECT ""Bodega"", ""Articulo"", ""Descripcion"", ""Numero"",""TipoTrans"",""Tipo"",""Desc_Trans"",""Docum"",""FechaDoc"",""FechaCont"",""Saldo"",""Glosa"",""Cantidad"",""Precio"",""Cost"" AS ""Costo"", ""TransValue"", ""Balance"", ""CalcPrice"", ""CreateDate"" AS ""FecCreac"", ""TransNum"" FROM """ & BaseHANA & """.""KARDEX"" WHERE " & CondFechaTraz

        ' Quotes are doubled before the emptiness tests below; doubling never turns empty text
        ' into non-empty text or the reverse.
        Articulo = Replace(Articulo, "'", "''")
        ' CondArticulo starts with AND, so it can follow either WHERE clause.
        CondArticulo = " AND ""Articulo"" = '" & Articulo & "'"

        GroupBy = " "

        If fecctble = "Y" Then
            Order = " ORDER BY ""Bodega"", ""Articulo"", ""FechaCont"", ""TransNum"""
        Else
            Order = " ORDER BY ""Bodega"", ""Articulo"", ""TransNum"", ""FechaDoc"""
        End If

        ' Grupo is matched against ItmsGrpCod as text, with its quotes doubled.
        GrupoIn = " AND ""ItmsGrpCod"" = '" & Replace(Grupo, "'", "''") & "' "

        CondBodega = " AND ""Bodega"" = '" & Replace(Bodega, "'", "''") & "' "

        ' Ordering starts with Bodega only when costs are kept per warehouse. Otherwise all
        ' warehouses of an item interleave by date or TransNum.
        If CostoPorBodega Then
            If fecctble = "Y" Then
                Order = " ORDER BY ""Bodega"", ""Articulo"", ""FechaCont"", ""TransNum"""
            Else
                Order = " ORDER BY ""Bodega"", ""Articulo"", ""TransNum"", ""FechaDoc"""
            End If

            ' The grouping must match the non-aggregated columns that are selected, so Bodega is
            ' grouped only when the real column is selected.
            GroupBy = " GROUP BY ""Bodega"", ""Articulo"", ""Descripcion"""
        Else

            If fecctble = "Y" Then
                ' When sorting by FechaCont, the opening row, dated the day before desde, comes
                ' ahead of the item's movements.
                Order = " ORDER BY ""Articulo"", ""FechaCont"", ""TransNum"""
            Else
                ' When sorting by CreateDate, TransNum comes first, and the opening row has
                ' TransNum 0.
                Order = " ORDER BY ""Articulo"", ""TransNum"", ""FechaDoc"""
            End If

            GroupBy = " GROUP BY ""Articulo"", ""Descripcion"""
        End If

        ' The eight blocks cover every combination of empty and non-empty Bodega, Articulo and
        ' Grupo, so exactly one of them appends. Each filter goes in twice, before GROUP BY for
        ' the opening rows and after the movement WHERE, so both halves see the same items.
        If Bodega = "" And Articulo = "" And Grupo = "" Then
            SaldoInicial = SaldoInicial & GroupBy & InvTransaction & Order
        End If

        If Bodega = "" And Articulo <> "" And Grupo = "" Then
            ' For example, Articulo "A1" alone gives "... WHERE FechaCont < desde AND Articulo =
            ' 'A1' GROUP BY ... UNION ALL ... WHERE FechaCont BETWEEN ... AND Articulo = 'A1'
            ' ORDER BY ...".
            SaldoInicial = SaldoInicial & CondArticulo & GroupBy & InvTransaction & CondArticulo & Order
        End If

        If Bodega = "" And Articulo <> "" And Grupo <> "" Then
            SaldoInicial = SaldoInicial & CondArticulo & GrupoIn & GroupBy & InvTransaction & CondArticulo & GrupoIn & Order
        End If

        If Bodega = "" And Articulo = "" And Grupo <> "" Then
            SaldoInicial = SaldoInicial & GrupoIn & GroupBy & InvTransaction & GrupoIn & Order
        End If

        If Bodega <> "" And Articulo = "" And Grupo = "" Then
            SaldoInicial = SaldoInicial & CondBodega & GroupBy & InvTransaction & CondBodega & Order
        End If

        If Bodega <> "" And Articulo <> "" And Grupo = "" Then
            SaldoInicial = SaldoInicial & CondArticulo & CondBodega & GroupBy & InvTransaction & CondArticulo & CondBodega & Order
        End If

        If Bodega <> "" And Articulo <> "" And Grupo <> "" Then
            SaldoInicial = SaldoInicial & CondArticulo & CondBodega & GrupoIn & GroupBy & InvTransaction & CondArticulo & CondBodega & GrupoIn & Order
        End If

        If Bodega <> "" And Articulo = "" And Grupo <> "" Then
            SaldoInicial = SaldoInicial & CondBodega & GrupoIn & GroupBy & InvTransaction & CondBodega & GrupoIn & Order
        End If

        ' Runs on every call before the query and outside the Try, so an error from it reaches the
        ' caller instead of the message box.
        ACTUALIZAR_TABLA_BRANCH()

        Dim dt_resultado As New DataTable

        Try
            ' On failure the message is shown and the empty table created above is returned.
            dt_resultado = DoQueryResultDT(SaldoInicial)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetKardex")
        End Try

        'Retorno los Saldos
        GetKardex = dt_resultado

    End Function

    ''' <summary>
    ''' Returns opening balances from GLANATRX_V1: one row per account, summing MontoDoc, Debit,
    ''' Credit and DocTotal over entries dated before "al", which is an ODBC date literal. The other
    ''' columns are constants so the row has the shape of a detail row.
    ''' </summary>
    Public Function GetSaldosGLANATRX_V2007(ByVal criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal al As String, ByVal condicion As String) As DataTable

        Dim strConsulta As String
        Dim Saldo_Ini_DO As String
        Dim dt1 As DataTable

        ' A fixed date given as TaxDate and DueDate of the opening rows, while RefDate gets al.
        Saldo_Ini_DO = "{d'1900-01-01'}"

        strConsulta = "SELECT 0 AS ""IntrnMatch"", NULL AS ""MthDate"", 0 AS ""TransType"",0 AS ""FolioNum"",' ' AS ""FolioPref"", " & al & " AS ""RefDate"", " & Saldo_Ini_DO & " AS ""TaxDate"", " & Saldo_Ini_DO & " AS ""DueDate"", 0 AS ""TransId"", ""Account"" AS ""Account"", ""FormatCode"" AS ""FormatCode"", ""AcctName"" AS ""AcctName"", 'Saldo Inicial' AS ""Memo"", SUM(""MontoDoc"") AS ""MontoDoc"", SUM(""Debit"") AS ""Debit"", SUM(""Credit"") AS ""Credit"", SUM(""DocTotal"") AS ""DocTotal"", 0 AS ""SysTotal"", 0 AS ""FcTotal"", ' ' AS ""FCcurrency"", 0 AS ""BaseRef"", 0 AS ""CreatedBy"", ' ' AS ""CardCode"", ' ' AS ""LicTradNum"", ' ' AS ""CardName"" FROM """ & BaseHANA & """.""GLANATRX_V1"" WHERE "

        ' criterio "D" filters on TaxDate and "C" on RefDate. Any other value leaves WHERE with no
        ' condition, so the query fails, and the Try turns that into a message and an empty table.
        Select Case criterio
            Case "D"
                strConsulta = strConsulta & " ""TaxDate"" < " & al
            Case "C"
                strConsulta = strConsulta & " ""RefDate"" < " & al
        End Select

        ' Only Informe "GL" applies the account filter and the extra condition; any other value
        ' ignores Cuenta and condicion.
        Select Case Informe
            Case "GL"
                If (Cuenta) <> "" Then
                    strConsulta = strConsulta & " AND ""FormatCode"" = '" & Replace(Cuenta, "'", "''") & "'"
                End If
                If (condicion) <> "" Then
                    ' condicion is appended as raw SQL, so it must be a complete boolean
                    ' expression with its own quoting.
                    strConsulta = strConsulta & " AND " & condicion
                End If
        End Select

        'Preferible utilizar el Account en lugar del Formatcode para evitar 'cruces' por coincidencia entre varios formatcode
        strConsulta = strConsulta & "GROUP BY ""Account"", ""FormatCode"", ""AcctName"""

        ' Called before each query, outside the Try, so its errors reach the caller.
        ACTUALIZAR_TABLA_BRANCH()
        ' Created before the Try, so a failed query still returns an empty table rather than
        ' Nothing.
        dt1 = New DataTable

        Try
            ' Uses DoQueryResultDT1 rather than DoQueryResultDT.
            dt1 = DoQueryResultDT1(strConsulta)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSaldosGLANATRX_V2007")
        End Try

        GetSaldosGLANATRX_V2007 = dt1

    End Function

End Class
