Imports SAPbobsCOM
Imports System.Data.SqlClient

Partial Public Class OBJSCORE_SQL


    ''' <summary>
    ''' Produces the ledger rows by running a stored procedure that must leave its result in the
    ''' global temporary table ##TMAYOR, or in ##TMAYOR1 when tiene_apertura is True. It then trims
    ''' and copies that table and reads it back with document details. desde and hasta are
    ''' concatenated into SQL unquoted, so they must arrive as ODBC date literals shaped
    ''' {d'yyyy-mm-dd'}, and the Mid calls below rely on that shape. Before the final read, each
    ''' statement uses a fresh recordset released right after, and the global temporary tables carry
    ''' data between those separate calls.
    ''' </summary>
    Public Function GetMayor_TIPO(ByVal TipoLibro As String, ByVal CuentaDesde As String, ByVal CuentaHasta As String, ByVal desde As String, ByVal hasta As String, ByVal impr_ctas_sinmvto As String, ByVal moneda_mayor_local As Boolean, ByVal nro_dec As Integer) As DataTable

        Dim hasta1, desde1, ano_ant As Date
        Dim fecha_print, fecha_print1 As String
        Dim ano As Integer = 2
        Dim v_str_select, v_str_select01, v_desde, otmp, desde2 As String
        Dim resta As Integer
        Dim v_ano_desde(), v_ano_hasta() As String
        Dim Version As String = GetVersion_SQL_2000("")

        ' Mid from position 4 skips the three characters {d' and takes the ten-character date,
        ' which VB converts to a Date implicitly; a desde in any other shape fails here with a
        ' cast error, outside any Try.
        desde1 = Mid(desde, 4, 10)
        hasta1 = Mid(desde, 4, 10)
        hasta1 = desde1
        ano_ant = Mid(desde, 4, 10)
        ano_ant = desde1
        ' v_desde, the day before the range start, is what the procedure receives; for a range
        ' starting on the first of a month it is the last day of the previous month.
        desde1 = desde1.AddDays(-1)
        ' hasta1 ends up one day before hasta and is formatted into fecha_print.
        hasta1 = Mid(hasta, 4, 10)
        hasta1 = hasta1.AddDays(-1)
        fecha_print = Getfecha(hasta1)
        ' DateSerial to January 1 of desde's year minus one day gives December 31 of the previous
        ' year, so a desde in year N yields the last day of N-1.
        ano_ant = DateSerial(ano_ant.Year, 1, 1).AddDays(-1)
        fecha_print1 = Getfecha(ano_ant)
        v_desde = Getfecha(desde1)
        Dim v_where As String
        v_where = " ((refdate >= " & desde & " and refdate <= " & fecha_print & ")"
        v_where = v_where + " OR ( refdate = " & hasta & "  and TransType <> -3))"

        Dim v_menor, v_mayor As String, tiene_apertura As Boolean
        ' Lowest and highest ledger accounts, used below in place of the sentinel values Inicio
        ' and Final.
        v_menor = GetCuenta_libromayor("ctamenor")
        v_mayor = GetCuenta_libromayor("ctamayor")
        ' tiene_apertura decides both the start-of-year date passed to the procedure and which
        ' global table, ##TMAYOR1 or ##TMAYOR, is read afterwards.
        tiene_apertura = Getapertura(desde)

        Dim desde_año As String
        Dim d_ap As String
        ' With an opening, the year comes from characters 4 to 7 of desde, the four-digit year in
        ' a {d'yyyy-mm-dd'} literal; otherwise the year returned by
        ' Getapertura_ult_año_con_apertura is spliced in as is, so it must be bare digits for the
        ' literal to parse.
        If tiene_apertura = True Then
            desde_año = "{d'" & Val(Mid(desde, 4, 4)) & "-01-01'}"
        Else
            d_ap = Getapertura_ult_año_con_apertura()
            desde_año = "{d'" & d_ap & "-01-01'}"
        End If

        ' This override runs after desde_año is fixed, so under version 8.00 the start year still
        ' follows the opening check while the table read switches to ##TMAYOR.
        If Version = "8.00" Then
            tiene_apertura = False
        End If

        ' Inicio and Final stand for the open ends of the account range; an explicit code on
        ' either side is kept unchanged.
        If CuentaDesde = "Inicio" And CuentaHasta = "Final" Then
            CuentaDesde = v_menor
            CuentaHasta = v_mayor
        ElseIf CuentaDesde <> "Inicio" And CuentaHasta = "Final" Then
            CuentaHasta = v_mayor
        ElseIf CuentaDesde = "Inicio" And CuentaHasta <> "Final" Then
            CuentaDesde = v_menor
        ElseIf CuentaDesde <> "Inicio" And CuentaHasta <> "Final" Then
            'Mantener los valores
        End If

        ' Doubling embedded quotes and wrapping in quotes turns each account code into an SQL
        ' string literal, since both are appended bare to the EXEC text.
        CuentaDesde = "'" & Replace(CuentaDesde, "'", "''") & "'"
        CuentaHasta = "'" & Replace(CuentaHasta, "'", "''") & "'"

        Dim nombre_caja As String = ""
        Dim nombre_cm_caja As String = ""

        ' The book type picks two codes passed as the last two procedure arguments; any value
        ' other than IF or TR sends two empty strings.
        If TipoLibro = "IF" Then
            nombre_caja = "02CM"
            nombre_cm_caja = "03IF"
        ElseIf TipoLibro = "TR" Then
            nombre_caja = "01TR"
            nombre_cm_caja = "02CM"
        End If



        Dim str_dato As String
        ACTUALIZAR_TABLA_BRANCH()
        ' Both procedures take the same arguments in the same order: account range, desde, hasta,
        ' the day before desde, decimal places, start-of-year date and the two book codes.
        If moneda_mayor_local = True Then
            str_dato = " EXEC SBO_SP_LIBROMAYOR_LOCAL   " & CuentaDesde & "," & CuentaHasta & "," & desde & "," & hasta & "," & v_desde & "," & nro_dec & "," & desde_año & ",'" & nombre_caja & "','" & nombre_cm_caja & "'"
        Else
            str_dato = " EXEC SBO_SP_LIBROMAYOR_SISTEMA " & CuentaDesde & "," & CuentaHasta & "," & desde & "," & hasta & "," & v_desde & "," & nro_dec & "," & desde_año & ",'" & nombre_caja & "','" & nombre_cm_caja & "'"
        End If
        ACTUALIZAR_TABLA_BRANCH()

        Dim TMAYOR1 As New DataTable
        Dim sql_t1, sql_t2, sql_t3, sql_print, sql_print_elim, sql_elim, sql_borrar, sql_borrar_t1, sql_borrar_t2 As String
        sql_borrar = "drop table ##TMAYOR"
        Dim Query As String

        ' Global temporary tables live until the session that made them ends, so tables left by an
        ' earlier run on the same connection are dropped first. Each drop has its own empty Catch
        ' because dropping a table that does not exist fails, and that must not stop the report.
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            ' Statements go through SP_PROCEDIMIENTO_SQL as one quoted argument; the drop texts
            ' here contain no single quotes and so need no doubling, unlike statements with
            ' literals elsewhere in the class.
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & "drop table ##TMAYOR" & "'"
            oRss.DoQuery(Query)
        Catch ex As Exception
        End Try
        LiberarObjetos(oRss)

        ' Any exception in this block is shown in a message box and rethrown, so callers still see
        ' the failure; tables created before it stay and are cleared by the opening drops of the
        ' next call.
        Try

            sql_borrar = "drop table ##TMAYOR1"
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                Query = "EXEC SP_PROCEDIMIENTO_SQL '" & "drop table ##TMAYOR1" & "'"
                oRss.DoQuery(Query)
            Catch ex As Exception
            End Try
            LiberarObjetos(oRss)

            sql_borrar = "drop table #TMAYOR1"
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                Query = "EXEC SP_PROCEDIMIENTO_SQL '" & "drop table #TMAYOR1" & "'"
                oRss.DoQuery(Query)
            Catch ex As Exception
            End Try
            LiberarObjetos(oRss)

            sql_borrar = "drop table #TMAYOR"
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                Query = "EXEC SP_PROCEDIMIENTO_SQL '" & "drop table #TMAYOR" & "'"
                oRss.DoQuery(Query)
            Catch ex As Exception
            End Try
            LiberarObjetos(oRss)

            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                sql_borrar = "drop table ##t1 "
                Query = "EXEC SP_PROCEDIMIENTO_SQL '" & sql_borrar & "'"
                oRss.DoQuery(Query)
            Catch ex As Exception
            End Try
            LiberarObjetos(oRss)

            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                sql_borrar = "drop table ##t2 "
                Query = "EXEC SP_PROCEDIMIENTO_SQL '" & sql_borrar & "'"
                oRss.DoQuery(Query)
            Catch ex As Exception
            End Try
            LiberarObjetos(oRss)


            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                sql_borrar = "drop table ##t3 "
                Query = "EXEC SP_PROCEDIMIENTO_SQL '" & sql_borrar & "'"
                oRss.DoQuery(Query)
            Catch ex As Exception
            End Try
            LiberarObjetos(oRss)

            ' Opening-balance rows carry Comprob = 0; those with both Débito and Crédito at zero
            ' are deleted from the source before it is copied into ##t1.
            If tiene_apertura = False Then
                sql_t1 = "select * into ##t1 from ##TMAYOR  "
                sql_elim = " delete from ##TMAYOR where Comprob = 0 AND Débito = 0 and  Crédito = 0 "
            Else
                sql_t1 = "select * into ##t1 from ##TMAYOR1 "
                sql_elim = " delete from ##TMAYOR1 where Comprob = 0 AND Débito = 0 and  Crédito = 0 "
            End If

            ' ##t2 takes the opening-balance rows with a nonzero net and ##t3 the movement rows,
            ' both split from ##t1.
            sql_t2 = "select * into ##t2 from ##t1 where Comprob = 0 AND (Débito - Crédito) <> 0 "
            sql_t3 = "select * into ##t3 from ##t1 where Comprob <> 0"
            If impr_ctas_sinmvto = "N" Then
            End If

            ' The LEFT JOIN on Comprob = OJDT.TransId keeps opening-balance rows, whose OJDT
            ' columns come back null. rut takes the tax id of the partner on the ORCT document for
            ' type 24 or the OVPM document for type 46, matched by DocNum = BaseRef, else the
            ' first non-empty LicTradNum among the JDT1 lines of the same transaction; for an
            ' opening row TransId is null, that subquery finds nothing and rut is empty.
            sql_print = "select a.*,  b.BaseRef, ISNULL(CONVERT(VARCHAR(10),b.FolioNum),'') AS FolioNum, " _
                      & "CASE when a.TransType = 24 THEN (SELECT TOP 1 ISNULL(OC.LicTradNum,'') FROM ORCT OT " _
                      & " INNER JOIN OCRD OC ON OC.CardCode = OT.CardCode WHERE OT.Docnum = b.BaseRef )" _
                      & "        WHEN a.TransType = 46 THEN (SELECT TOP 1 ISNULL(OC.LicTradNum,'') FROM OVPM OT " _
                      & " INNER JOIN OCRD OC ON OC.CardCode = OT.CardCode WHERE OT.Docnum = b.BaseRef )" _
                      & "   Else      ISNULL((SELECT TOP 1 c.Lictradnum from JDT1 c WHERE c.TransId = b.TransId" _
                      & "      And ISNULL(C.LicTradNum,'') <> ''),'') END  as rut , " & vbTab _
                      & " Case when a.TransType = 24 then 'Ingreso' " _
                      & " WHEN a.TransType = 46 Then 'Egreso' else 'Traspaso' END AS 'Tipo' " _
                      & "from ##t1 a LEFT JOIN dbo.OJDT b  ON a.Comprob = b.TransId order by 1,5,3  "


            sql_borrar_t1 = "drop table ##t1 "
            sql_borrar_t2 = "drop table ##t2 "
            sql_borrar = "drop table ##t3 "

            ' The order matters: the procedure fills the source table, zero rows are removed, ##t1
            ' is copied from it and split into ##t2 and ##t3, then the source is dropped before
            ' ##t1 is read; ##t3 stays until the drops at the start of the next call.
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str_dato)
            LiberarObjetos(oRss)
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & sql_elim & "'"
            oRss.DoQuery(Query)
            LiberarObjetos(oRss)
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & sql_t1 & "'"
            oRss.DoQuery(Query)
            LiberarObjetos(oRss)
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & sql_t2 & "'"
            oRss.DoQuery(Query)
            LiberarObjetos(oRss)
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & sql_t3 & "'"
            oRss.DoQuery(Query)
            LiberarObjetos(oRss)
            If impr_ctas_sinmvto = "N" Then
            End If
            ' From here on, a failed drop only shows the query text, and the report is still
            ' returned.
            If tiene_apertura = False Then
                sql_borrar = "drop table ##TMAYOR"
            Else
                sql_borrar = "drop table ##TMAYOR1"
            End If
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & sql_borrar & "'"
            Try
                oRss.DoQuery(Query)
            Catch ex As Exception
                MessageBox.Show("error query : " & Query)
            End Try

            LiberarObjetos(oRss)

            ' The final read runs the plain SELECT through DoQueryResultDT1 rather than the
            ' SP_PROCEDIMIENTO_SQL wrapper, and its DataTable is what the method returns.
            TMAYOR1 = DoQueryResultDT1(sql_print)
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & sql_borrar_t1 & "'"
            Try
                oRss.DoQuery(Query)
            Catch ex As Exception
                MessageBox.Show("error query : " & Query)
            End Try

            LiberarObjetos(oRss)
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & sql_borrar_t2 & "'"
            Try
                oRss.DoQuery(Query)
            Catch ex As Exception
                MessageBox.Show("error query : " & Query)
            End Try

            LiberarObjetos(oRss)
            If tiene_apertura = False Then
                sql_borrar = "drop table ##TMAYOR"
            Else
                sql_borrar = "drop table ##TMAYOR1"
            End If
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & sql_borrar & "'"
            Try
                oRss.DoQuery(Query)
            Catch ex As Exception
            End Try

            LiberarObjetos(oRss)
            Return TMAYOR1

        Catch ex As SqlException
            MessageBox.Show(ex.Message)
            Throw
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Builds the same kind of ledger directly in SQL over Comprobantes and OACT, without stored
    ''' procedures. Each postable account gets one Saldo Anterior row with Comprob 0, dated the day
    ''' before desde, that sums its movements from January 1 of desde's year up to the day before
    ''' desde. The individual movements inside the period follow through UNION ALL. desde and hasta
    ''' must be {d'yyyy-mm-dd'} literals, as in GetMayor_TIPO.
    ''' </summary>
    Public Function GetMayor_sql2000_TIPO(ByVal CuentaDesde As String, ByVal CuentaHasta As String, ByVal desde As String, ByVal hasta As String, ByVal impr_ctas_sinmvto As String, ByVal moneda_mayor_local As Boolean, ByVal nro_dec As Integer) As DataTable

        Dim hasta1, desde1, ano_ant As Date
        Dim fecha_print, fecha_print1 As String
        Dim ano As Integer = 2
        Dim v_str_select As String
        Dim otmp As String
        Dim TMAYOR As DataTable
        Dim SQLQuery, v_desde As String
        Dim resta As Integer
        Dim v_ano_desde(), v_ano_hasta() As String


        desde1 = Mid(desde, 4, 10)
        hasta1 = Mid(desde, 4, 10)
        hasta1 = desde1
        ano_ant = Mid(desde, 4, 10)
        ano_ant = desde1
        desde1 = desde1.AddDays(-1)
        hasta1 = Mid(hasta, 4, 10)
        hasta1 = hasta1.AddDays(-1)
        fecha_print = Getfecha(hasta1)
        ' fecha_print1 is December 31 of the previous year, so Refdate > fecha_print1 and Refdate
        ' < desde limit the opening balance to the current year; a desde in March sums January and
        ' February.
        ano_ant = DateSerial(ano_ant.Year, 1, 1).AddDays(-1)
        fecha_print1 = Getfecha(ano_ant)
        v_desde = Getfecha(desde1)
        Dim v_where As String

        ' Period movements run from desde through the day before hasta, plus the entries dated
        ' hasta itself except those with TransType -3.
        v_where = " ((refdate >= " & desde & " and refdate <= " & fecha_print & ")"
        v_where = v_where + " OR ( refdate = " & hasta & "  and TransType <> -3))"

        ' Quotes are doubled before the sentinel comparisons below; Inicio and Final contain none,
        ' so the comparisons still hold, and the doubled codes are wrapped in quotes inside each
        ' SELECT.
        CuentaDesde = Replace(CuentaDesde, "'", "''")
        CuentaHasta = Replace(CuentaHasta, "'", "''")

        ' The four branches build the same query and differ only in the account filter (none, >=,
        ' <= or BETWEEN), which each applies to both halves of the UNION. The RIGHT JOIN on OACT
        ' keeps postable accounts without earlier movements, and isnull turns their sums into 0
        ' with the default Glosa and date.
        If CuentaDesde = "Inicio" And CuentaHasta = "Final" Then
            v_str_select = "(Select OACT.FormatCode as Cuenta, OACT.AcctName As Nombre, 00 as Comprob, isnull(Comprobantes.LineMemo,'Saldo Anterior') as Glosa, " _
                        & "isnull(Comprobantes.Refdate, " & v_desde & ") as Fecha, " _
                        & "sum(isnull(debit,0)) as Débito,sum(isnull(credit,0)) as Crédito from " _
                        & "(select FOrmatCode,AcctName,'Saldo Anterior' as LineMemo, " & v_desde & " as refdate,sum(debit)as Debit,sum(credit)as Credit from Comprobantes " _
                    & "where  Refdate > " & fecha_print1 & " and Refdate < " & desde & " and formatcode is not null group by FOrmatCode,AcctName" _
                    & ")as Comprobantes right join OACT on Comprobantes.FOrmatcode = OACT.formatcode where OACT.Postable = 'Y' AND OACT.formatcode is not null " _
                    & " group by  OACT.Formatcode,OACT.AcctName,Comprobantes.Refdate,Comprobantes.LineMemo " _
                    & " UNION ALL Select FormatCode,AcctName,TransID,LineMemo,refdate,debit, credit  From Comprobantes " _
                    & "where " & v_where & ")"
        ElseIf CuentaDesde <> "Inicio" And CuentaHasta = "Final" Then
            v_str_select = "(Select OACT.FormatCode as Cuenta, OACT.AcctName As Nombre, 00 as Comprob, isnull(Comprobantes.LineMemo,'Saldo Anterior') as Glosa, " _
                        & "isnull(Comprobantes.Refdate, " & v_desde & ") as Fecha, " _
                        & "sum(isnull(debit,0)) as Débito,sum(isnull(credit,0)) as Crédito from " _
                        & "(select FOrmatCode,AcctName,'Saldo Anterior' as LineMemo, " & v_desde & " as refdate,sum(debit)as Debit,sum(credit)as Credit from Comprobantes " _
                    & "where  Refdate > " & fecha_print1 & " and Refdate < " & desde & " and formatcode is not null group by FOrmatCode,AcctName" _
                    & ")as Comprobantes right join OACT on Comprobantes.FOrmatcode = OACT.formatcode where OACT.Postable = 'Y' AND OACT.formatcode is not null and OACT.formatcode >= '" & CuentaDesde & "' group by  OACT.Formatcode,OACT.AcctName,Comprobantes.Refdate,Comprobantes.LineMemo " _
                    & " UNION ALL Select FormatCode,AcctName,TransID,LineMemo,refdate,debit, credit  From Comprobantes " _
                    & "where " & v_where & " and ( formatcode >= '" & CuentaDesde & "'))"
        ElseIf CuentaDesde = "Inicio" And CuentaHasta <> "Final" Then
            v_str_select = "(Select OACT.FormatCode as Cuenta, OACT.AcctName As Nombre, 00 as Comprob, isnull(Comprobantes.LineMemo,'Saldo Anterior') as Glosa, " _
                    & "isnull(Comprobantes.Refdate, " & v_desde & ") as Fecha, " _
                    & "sum(isnull(debit,0)) as Débito,sum(isnull(credit,0)) as Crédito from " _
                    & "(select FOrmatCode,AcctName,'Saldo Anterior' as LineMemo, " & v_desde & " as refdate,sum(debit)as Debit,sum(credit)as Credit from Comprobantes " _
                & "where Refdate > " & fecha_print1 & " and Refdate < " & desde & " and formatcode is not null group by FOrmatCode,AcctName" _
                & ")as Comprobantes right join OACT on Comprobantes.FOrmatcode = OACT.formatcode where OACT.Postable = 'Y' AND OACT.formatcode is not null and OACT.formatcode <= '" & CuentaHasta & "' group by  OACT.Formatcode,OACT.AcctName,Comprobantes.Refdate,Comprobantes.LineMemo " _
                & " UNION ALL Select FormatCode,AcctName,TransID,LineMemo,refdate,debit, credit  From Comprobantes " _
                & "where " & v_where & " and ( formatcode <= '" & CuentaHasta & "'))"
        ElseIf CuentaDesde <> "Inicio" And CuentaHasta <> "Final" Then
            v_str_select = "(Select OACT.FormatCode as Cuenta, OACT.AcctName As Nombre, 00 as Comprob, isnull(Comprobantes.LineMemo,'Saldo Anterior') as Glosa, " _
           & "isnull(Comprobantes.Refdate, " & v_desde & ") as Fecha, " _
           & "sum(isnull(debit,0)) as Débito,sum(isnull(credit,0)) as Crédito from " _
           & "(select FOrmatCode,AcctName,'Saldo Anterior' as LineMemo, " & v_desde & " as refdate,sum(debit)as Debit,sum(credit)as Credit from Comprobantes " _
           & "where  Refdate > " & fecha_print1 & " and Refdate < " & desde & " and formatcode is not null group by FOrmatCode,AcctName" _
           & ")as Comprobantes right join OACT on Comprobantes.FOrmatcode = OACT.formatcode where OACT.Postable = 'Y' AND OACT.formatcode is not null and OACT.formatcode BETWEEN '" & CuentaDesde & "' and  '" & CuentaHasta & "' group by  OACT.Formatcode,OACT.AcctName,Comprobantes.Refdate,Comprobantes.LineMemo " _
           & " UNION ALL Select FormatCode,AcctName,TransID,LineMemo,refdate,debit, credit  From Comprobantes " _
           & "where " & v_where & " and ( formatcode BETWEEN '" & CuentaDesde & "' and  '" & CuentaHasta & "'))"
        End If

        Dim TMAYOR1 As New DataTable
        Dim sql_borrar, sql_print, sql_borrar_t1, sql_borrar_t2 As String
        ' On failure the temporary tables are dropped through BorrarTemporales_sql2000 before
        ' rethrowing, because a leftover #t1 would make the SELECT INTO of a later call on this
        ' session fail.
        Try

            ' With N, accounts without period movements are removed. The local temporary tables
            ' #t1 to #t3 are made and read by separate recordset calls, so all of them must run on
            ' the same database session.
            If impr_ctas_sinmvto = "N" Then
                Dim str1 As String = "select * into #t1 from (" & v_str_select & ") as a  order by 1,3,4"
                Dim str2 As String = "select * into #t2 from #t1 where Comprob = 0"

                Dim str4 As String = "select * into #t3 from #t1 where Comprob <> 0"
                ' An account whose opening row in #t2 has no match in #t3 gets b.cuenta null from
                ' the left join and loses all its rows from #t1, even with a nonzero opening
                ' balance.
                Dim str5 As String = "delete from #t1 where cuenta in (select a.cuenta from #t2 a left join #t3 b on a.cuenta = b.Cuenta where b.cuenta is null)"
                Dim str6 As String = "select * from #t1 order by 1,3,4"
                sql_borrar = "drop table #t1 "
                sql_borrar_t1 = "drop table #t2 "
                sql_borrar_t2 = "drop table #t3 "
                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(str1)
                LiberarObjetos(oRss)
                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(str2)
                LiberarObjetos(oRss)
                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(str4)
                LiberarObjetos(oRss)
                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(str5)
                LiberarObjetos(oRss)
                TMAYOR1 = DoQueryResultDT(str6)
                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                sql_borrar = "EXEC SP_PROCEDIMIENTO_SQL '" & sql_borrar & "'"
                oRss.DoQuery(sql_borrar)
                LiberarObjetos(oRss)
                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                sql_borrar_t1 = "EXEC SP_PROCEDIMIENTO_SQL '" & sql_borrar_t1 & "'"
                oRss.DoQuery(sql_borrar_t1)
                LiberarObjetos(oRss)
                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                sql_borrar_t2 = "EXEC SP_PROCEDIMIENTO_SQL '" & sql_borrar_t2 & "'"
                oRss.DoQuery(sql_borrar_t2)
                LiberarObjetos(oRss)
            Else
                ' Without the filter the union is returned whole, ordered by Cuenta, Comprob and
                ' Glosa, the same order #t1 is read in.
                v_str_select = v_str_select & "  ORDER BY 1,3,4"
                TMAYOR1 = DoQueryResultDT(v_str_select)

            End If

            Return TMAYOR1

        Catch ex As SqlException
            MessageBox.Show(ex.Message)
            BorrarTemporales_sql2000()
            Throw

        Catch ex As Exception
            MessageBox.Show(ex.Message)
            BorrarTemporales_sql2000()
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Releases whatever recordset oRss still holds, ignoring errors since it may already be
    ''' released, then drops #t1, #t2 and #t3 one by one, ignoring failures for tables the failed
    ''' call never created.
    ''' </summary>
    Private Sub BorrarTemporales_sql2000()
        Try
            LiberarObjetos(oRss)
        Catch
        End Try
        For Each tabla As String In New String() {"#t1", "#t2", "#t3"}
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                oRss.DoQuery("EXEC SP_PROCEDIMIENTO_SQL 'drop table " & tabla & "'")
            Catch
            End Try
            LiberarObjetos(oRss)
        Next
    End Sub

End Class
