Imports System.Data.SqlClient

Partial Public Class OBJSCORE_SQL


#Region "MAYOR"

    ''' <summary>
    ''' Produces the general-ledger listing for an account range and period. It runs
    ''' SBO_SP_LIBROMAYOR_LOCAL or SBO_SP_LIBROMAYOR_SISTEMA and reads, through ##t1, the global
    ''' temporary table the procedure leaves (##TMAYOR or ##TMAYOR1). Each statement uses its own
    ''' Recordset from Eventos.diCnn, released at once by Consultas.LiberarObjetos. Errors are shown
    ''' and rethrown rather than turned into an empty table.
    ''' </summary>
    Public Function GetMayor(ByVal TipoLibro As String, ByVal CuentaDesde As String, ByVal CuentaHasta As String, ByVal desde As String, ByVal hasta As String, ByVal impr_ctas_sinmvto As String, ByVal moneda_mayor_local As Boolean, ByVal nro_dec As Integer) As DataTable

        ' desde and hasta must be SQL date literals whose date text starts at the fourth
        ' character, converted under the current culture. fecD becomes the day before desde and
        ' reaches the procedure as desdeanterior.
        Dim fec As String = Mid(desde, 4, 10)
        Dim fecD As DateTime = fec
        Dim fecD2 As DateTime = fec
        Dim fecDohasta As DateTime = fec
        Dim hastasinasiento As String
        Dim rec As Integer = 2
        Dim versionSQL As String = GetVersion_SQL_2000("")
        fecD = fecD.AddDays(-1)

        fec = Mid(hasta, 4, 10)
        Dim fechasta As DateTime = fec
        fechasta = fechasta.AddDays(-1)
        hastasinasiento = Getfecha(fechasta)
        fecDohasta = DateSerial(fecDohasta.Year, 1, 1).AddDays(-1)
        Dim asientosini As String = Getfecha(CStr(fecDohasta))
        Dim desdeanterior As String = Getfecha(CStr(fecD))
        Dim asiento As String
        asiento = " ((refdate >= " & desde & " and refdate <= " & hastasinasiento & ")"
        asiento = asiento & " OR ( refdate = " & hasta & "  and TransType <> -3))"

        Dim ctamenor As String, ctamayor As String
        ctamenor = GetCuenta_libromayor("ctamenor")
        ctamayor = GetCuenta_libromayor("ctamayor")
        Dim ult_cta_anio As String
        Dim ult_anio As String
        Dim desdeinicio As String
        Dim tiene_apertura As Boolean
        ' If Getapertura reports an opening for desde, desdeinicio is the first day of desde's
        ' year, read with Val from Mid(desde, 4, 4). Otherwise it is the first day of the year
        ' from Getapertura_ult_año_con_apertura. The result is an ODBC {d'...-01-01'} literal
        ' passed as the seventh argument.
        tiene_apertura = Getapertura(desde)
        If tiene_apertura = True Then
            desdeinicio = "{d'" & Microsoft.VisualBasic.Val(Mid(desde, 4, 4)) & "-01-01'}"
        Else
            ult_anio = Getapertura_ult_año_con_apertura()
            desdeinicio = "{d'" & ult_anio & "-01-01'}"
        End If
        ' Version "8.00" forces the ##TMAYOR path, but only after desdeinicio is chosen, so that
        ' value still follows Getapertura.
        If versionSQL = "8.00" Then tiene_apertura = False
        ' "Inicio" and "Final" mark an open lower or upper bound and are replaced by the lowest
        ' and highest accounts from GetCuenta_libromayor. Explicit bounds pass through unchanged.
        If CuentaDesde = "Inicio" And CuentaHasta = "Final" Then
            CuentaDesde = ctamenor
            CuentaHasta = ctamayor
        ElseIf CuentaDesde <> "Inicio" And CuentaHasta = "Final" Then
            CuentaHasta = ctamayor
        ElseIf CuentaDesde = "Inicio" And CuentaHasta <> "Final" Then
            CuentaDesde = ctamenor
        ElseIf CuentaDesde <> "Inicio" And CuentaHasta <> "Final" Then

        End If
        CuentaDesde = "'" & Replace(CuentaDesde, "'", "''") & "'"
        CuentaHasta = "'" & Replace(CuentaHasta, "'", "''") & "'"

        Dim segmento_1 As String = ""
        Dim segmento_2 As String = ""
        ' TipoLibro "IF" and "TR" choose the two segment codes handed to the procedure; any other
        ' value passes two empty strings.
        Select Case TipoLibro
            Case "IF"
                segmento_1 = "02CM"
                segmento_2 = "03IF"
            Case "TR"
                segmento_1 = "01TR"
                segmento_2 = "02CM"
        End Select


        Dim strQuery As String
        ACTUALIZAR_TABLA_BRANCH()
        ' Both procedures take the same nine arguments in the same order; moneda_mayor_local only
        ' picks the name.
        If moneda_mayor_local = True Then
            strQuery = " EXEC SBO_SP_LIBROMAYOR_LOCAL   " & CuentaDesde & "," & CuentaHasta & "," & desde & "," & hasta & "," & desdeanterior & "," & CStr(nro_dec) & "," & desdeinicio & ",'" & segmento_1 & "','" & segmento_2 & "'"
        Else
            strQuery = " EXEC SBO_SP_LIBROMAYOR_SISTEMA " & CuentaDesde & "," & CuentaHasta & "," & desde & "," & hasta & "," & desdeanterior & "," & CStr(nro_dec) & "," & desdeinicio & ",'" & segmento_1 & "','" & segmento_2 & "'"
        End If
        ACTUALIZAR_TABLA_BRANCH()
        Dim listadorecord As New DataTable
        Dim listadorcuentas As DataTable

        Try

            Dim strQuery_1, strQuery_2, strQuery_3, strQuery_4 As String

            ' tiene_apertura picks ##TMAYOR1 when true and ##TMAYOR otherwise, for the copy and
            ' the delete. The same test drives both later drops, so all four choices must stay in
            ' step.
            If tiene_apertura = False Then
                strQuery_1 = "select * into ##t1 from ##TMAYOR  "
                strQuery_4 = " delete from ##TMAYOR where Comprob = 0 AND Débito = 0 and  Crédito = 0 "
            Else
                strQuery_1 = "select * into ##t1 from ##TMAYOR1 "
                strQuery_4 = " delete from ##TMAYOR1 where Comprob = 0 AND Débito = 0 and  Crédito = 0 "
            End If

            ' ##t2 receives Comprob 0 rows with a non-zero net and ##t3 every row with a non-zero
            ' Comprob, both copied from ##t1.
            strQuery_2 = "select * into ##t2 from ##t1 where Comprob = 0 AND (Débito - Crédito) <> 0 "
            strQuery_3 = "select * into ##t3 from ##t1 where Comprob <> 0"

            If impr_ctas_sinmvto = "N" Then
            End If

            ' Sorting is by column position (first, fifth, third), so it depends on the column
            ' layout the procedure gives its table.
            Dim strQuery_2111 As String = "select * from ##t1 order by 1,5,3  "
            Dim strQuery_5 As String = "drop table ##t1 "
            Dim strQuery_6 As String = "drop table ##t2 "
            Dim strQuery_7 As String = "drop table ##t3 "
            ' Global ## tables are shared by name across sessions, and SELECT INTO fails when the
            ' target exists. Tables left by an earlier run are therefore dropped first, each drop
            ' swallowing its error because the table may be absent. Statements travel inside
            ' single quotes to SP_PROCEDIMIENTO_SQL, so their text must contain no apostrophes.
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            strQuery_5 = "EXEC SP_PROCEDIMIENTO_SQL '" & strQuery_5 & "'"
            Try
                oRss.DoQuery(strQuery_5)
            Catch ex As Exception
                strQuery_5 = ""
            End Try

            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            strQuery_6 = "EXEC SP_PROCEDIMIENTO_SQL '" & strQuery_6 & "'"
            Try
                oRss.DoQuery(strQuery_6)
            Catch ex As Exception
                strQuery_6 = ""
            End Try

            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            strQuery_7 = "EXEC SP_PROCEDIMIENTO_SQL '" & strQuery_7 & "'"
            Try
                oRss.DoQuery(strQuery_7)
            Catch ex As Exception
                strQuery_7 = ""
            End Try

            Consultas.LiberarObjetos(oRss)
            If tiene_apertura = False Then
                strQuery_7 = "drop table ##TMAYOR"
            Else
                strQuery_7 = "drop table ##TMAYOR1"
            End If
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            strQuery_7 = "EXEC SP_PROCEDIMIENTO_SQL '" & strQuery_7 & "'"
            Try
                oRss.DoQuery(strQuery_7)
            Catch ex As Exception
                strQuery_7 = ""
            End Try

            Consultas.LiberarObjetos(oRss)

            ' After the clean-up the procedure runs, then the delete, the copy into ##t1 and the
            ' ##t2/##t3 splits, each reading what the previous step produced. These calls are
            ' unwrapped, so any failure goes to the outer Catch.
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strQuery)
            Consultas.LiberarObjetos(oRss)


            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            strQuery_4 = "EXEC SP_PROCEDIMIENTO_SQL '" & strQuery_4 & "'"
            oRss.DoQuery(strQuery_4)
            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            strQuery_1 = "EXEC SP_PROCEDIMIENTO_SQL '" & strQuery_1 & "'"
            oRss.DoQuery(strQuery_1)
            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            strQuery_2 = "EXEC SP_PROCEDIMIENTO_SQL '" & strQuery_2 & "'"
            oRss.DoQuery(strQuery_2)
            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            strQuery_3 = "EXEC SP_PROCEDIMIENTO_SQL '" & strQuery_3 & "'"
            oRss.DoQuery(strQuery_3)
            Consultas.LiberarObjetos(oRss)

            If impr_ctas_sinmvto = "N" Then
            End If
            ' Rows are read before the tables are dropped again. The final drop of ##TMAYOR or
            ' ##TMAYOR1 is unwrapped, so an error there reaches the outer Catch and the listing is
            ' never returned.
            listadorecord = DoQueryResultDT1(strQuery_2111)
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            strQuery_5 = "EXEC SP_PROCEDIMIENTO_SQL 'drop table ##t1 '"
            Try
                oRss.DoQuery(strQuery_5)
            Catch ex As Exception
                strQuery_5 = ""
            End Try

            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            strQuery_6 = "EXEC SP_PROCEDIMIENTO_SQL 'drop table ##t2 '"
            Try
                oRss.DoQuery(strQuery_6)
            Catch ex As Exception
                strQuery_6 = ""
            End Try

            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            strQuery_7 = "EXEC SP_PROCEDIMIENTO_SQL 'drop table ##t3 '"
            Try
                oRss.DoQuery(strQuery_7)
            Catch ex As Exception
                strQuery_7 = ""
            End Try

            Consultas.LiberarObjetos(oRss)

            If tiene_apertura = False Then
                strQuery_7 = "drop table ##TMAYOR"
            Else
                strQuery_7 = "drop table ##TMAYOR1"
            End If

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            strQuery_7 = "EXEC SP_PROCEDIMIENTO_SQL '" & strQuery_7 & "'"
            oRss.DoQuery(strQuery_7)
            Consultas.LiberarObjetos(oRss)
            Return listadorecord


        Catch ex As SqlException
            ' Both catches rethrow with Throw, keeping the original stack. Global tables created
            ' before the failure stay behind until the leading drops of the next run remove them.
            MessageBox.Show(ex.Message)
            Throw
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Builds the ledger query in code over Comprobantes and OACT instead of a stored procedure.
    ''' Each postable account gets one balance row (Comprob 0) followed by its movements, where
    ''' Comprob carries the TransID. Columns are Cuenta, Nombre, Comprob, Glosa, Fecha, Débito and
    ''' Crédito.
    ''' </summary>
    Public Function GetMayor_sql2000(ByVal CuentaDesde As String, ByVal CuentaHasta As String, ByVal desde As String, ByVal hasta As String, ByVal impr_ctas_sinmvto As String, ByVal moneda_mayor_local As Boolean, ByVal nro_dec As Integer) As DataTable

        Dim Querys As String
        Dim fec As String = Mid(desde, 4, 10)
        Dim fecD As DateTime = fec
        Dim fecD2 As DateTime = fec
        Dim fecDohasta As DateTime = fec
        Dim hastasinasiento As String
        Dim rec As Integer = 2
        fecD = fecD.AddDays(-1)

        fec = Mid(hasta, 4, 10)
        Dim fechasta As DateTime = fec
        fechasta = fechasta.AddDays(-1)
        hastasinasiento = Getfecha(fechasta)
        ' asientosini is the last day of the year before desde's year. For desde in year Y, the
        ' balance sums Refdate after the last day of Y−1 and before desde, so earlier years are
        ' not carried in.
        fecDohasta = DateSerial(fecDohasta.Year, 1, 1).AddDays(-1)
        Dim asientosini As String = Getfecha(CStr(fecDohasta))
        Dim desdeanterior As String = Getfecha(CStr(fecD))
        Dim asiento As String
        ' Movements cover desde through the day before hasta in full, and on hasta only rows whose
        ' TransType is not -3.
        asiento = " ((refdate >= " & desde & " and refdate <= " & hastasinasiento & ")"
        asiento = asiento & " OR ( refdate = " & hasta & "  and TransType <> -3))"


        Dim limite As Boolean = False
        ' Apostrophes are doubled before the sentinel tests; "Inicio" and "Final" contain none, so
        ' the tests are unaffected.
        CuentaDesde = Replace(CuentaDesde, "'", "''")
        CuentaHasta = Replace(CuentaHasta, "'", "''")
        ' An open bound here drops that side of the FormatCode comparison in both the OACT part
        ' and the movement part. The four branches cover every combination, so Querys is always
        ' set.
        If CuentaDesde = "Inicio" And CuentaHasta = "Final" Then
            ' The RIGHT JOIN keeps every postable account with a FormatCode. isnull supplies the
            ' 'Saldo Anterior' label, the desdeanterior date and zero amounts when an account has
            ' no earlier lines, so every account in range gets a balance row.
            Querys = "(Select OACT.FormatCode as Cuenta, OACT.AcctName As Nombre, 00 as Comprob, isnull(Comprobantes.LineMemo,'Saldo Anterior') as Glosa, isnull(Comprobantes.Refdate, " & desdeanterior & ") as Fecha, sum(isnull(debit,0)) as Débito,sum(isnull(credit,0)) as Crédito from " &
"(select FOrmatCode,AcctName,'Saldo Anterior' as LineMemo, " & desdeanterior & " as refdate,sum(debit)as Debit,sum(credit)as Credit from Comprobantes where  Refdate > " & asientosini & " and Refdate < " & desde & " and formatcode is not null group by FOrmatCode,AcctName)as Comprobantes right join OACT on Comprobantes.FOrmatcode = OACT.formatcode where OACT.Postable = 'Y' AND OACT.formatcode is not null  group by  OACT.Formatcode,OACT.AcctName,Comprobantes.Refdate,Comprobantes.LineMemo  " &
                "UNION ALL Select FormatCode,AcctName,TransID,LineMemo,refdate,debit, credit  From Comprobantes where " & asiento & ")"

        ElseIf CuentaDesde <> "Inicio" And CuentaHasta = "Final" Then
            Querys = "(Select OACT.FormatCode as Cuenta, OACT.AcctName As Nombre, 00 as Comprob, isnull(Comprobantes.LineMemo,'Saldo Anterior') as Glosa, isnull(Comprobantes.Refdate, " & desdeanterior & ") as Fecha, sum(isnull(debit,0)) as Débito,sum(isnull(credit,0)) as Crédito from " &
"(select FOrmatCode,AcctName,'Saldo Anterior' as LineMemo, " & desdeanterior & " as refdate,sum(debit)as Debit,sum(credit)as Credit from Comprobantes where  Refdate > " & asientosini & " and Refdate < " & desde & " and formatcode is not null group by FOrmatCode,AcctName)as Comprobantes right join OACT on Comprobantes.FOrmatcode = OACT.formatcode where OACT.Postable = 'Y' AND OACT.formatcode is not null and OACT.formatcode >= '" & CuentaDesde & "' group by  OACT.Formatcode,OACT.AcctName,Comprobantes.Refdate,Comprobantes.LineMemo  " &
                "UNION ALL Select FormatCode,AcctName,TransID,LineMemo,refdate,debit, credit  From Comprobantes where " & asiento & " and ( formatcode >= '" & CuentaDesde & "'))"
        ElseIf CuentaDesde = "Inicio" And CuentaHasta <> "Final" Then


            Querys = "(Select OACT.FormatCode as Cuenta, OACT.AcctName As Nombre, 00 as Comprob, isnull(Comprobantes.LineMemo,'Saldo Anterior') as Glosa, isnull(Comprobantes.Refdate, " & desdeanterior & ") as Fecha, sum(isnull(debit,0)) as Débito,sum(isnull(credit,0)) as Crédito from " &
"(select FOrmatCode,AcctName,'Saldo Anterior' as LineMemo, " & desdeanterior & " as refdate,sum(debit)as Debit,sum(credit)as Credit from Comprobantes where Refdate > " & asientosini & " and Refdate < " & desde & " and formatcode is not null group by FOrmatCode,AcctName)as Comprobantes right join OACT on Comprobantes.FOrmatcode = OACT.formatcode where OACT.Postable = 'Y' AND OACT.formatcode is not null and OACT.formatcode <= '" & CuentaHasta & "' group by  OACT.Formatcode,OACT.AcctName,Comprobantes.Refdate,Comprobantes.LineMemo  " &
                "UNION ALL Select FormatCode,AcctName,TransID,LineMemo,refdate,debit, credit  From Comprobantes where " & asiento & " and ( formatcode <= '" & CuentaHasta & "'))"

        ElseIf CuentaDesde <> "Inicio" And CuentaHasta <> "Final" Then

            Querys = "(Select OACT.FormatCode as Cuenta, OACT.AcctName As Nombre, 00 as Comprob, isnull(Comprobantes.LineMemo,'Saldo Anterior') as Glosa, isnull(Comprobantes.Refdate, " & desdeanterior & ") as Fecha, sum(isnull(debit,0)) as Débito,sum(isnull(credit,0)) as Crédito from " &
            "(select FOrmatCode,AcctName,'Saldo Anterior' as LineMemo, " & desdeanterior & " as refdate,sum(debit)as Debit,sum(credit)as Credit from Comprobantes where  Refdate > " & asientosini & " and Refdate < " & desde & " and formatcode is not null group by FOrmatCode,AcctName)as Comprobantes right join OACT on Comprobantes.FOrmatcode = OACT.formatcode where OACT.Postable = 'Y' AND OACT.formatcode is not null and OACT.formatcode BETWEEN '" & CuentaDesde & "' and  '" & CuentaHasta & "' group by  OACT.Formatcode,OACT.AcctName,Comprobantes.Refdate,Comprobantes.LineMemo  " &
                "UNION ALL Select FormatCode,AcctName,TransID,LineMemo,refdate,debit, credit  From Comprobantes where " & asiento & " and ( formatcode BETWEEN '" & CuentaDesde & "' and  '" & CuentaHasta & "'))"
        End If
        Dim listadorecord As New DataTable
        Dim listadorcuentas As DataTable

        Try
            ' With "N", every #t1 row of an account that appears in #t2 (balance rows) but not in
            ' #t3 (movement rows) is deleted. An account with a balance of 500 and no movements
            ' disappears; one with a single movement keeps its balance row. Local # tables belong
            ' to their creating session, so DoQueryResultDT must read #t1 on that session.
            If impr_ctas_sinmvto = "N" Then
                Dim strQuery_1111, strQuery_2, strQuery_3, strQuery_4 As String
                strQuery_1111 = "select * into #t1 from (" & Querys & ") as a  order by 1,3,4"
                strQuery_2 = "select * into #t2 from #t1 where Comprob = 0"
                strQuery_3 = "select * into #t3 from #t1 where Comprob <> 0"
                strQuery_4 = "delete from #t1 where cuenta in (select a.cuenta from #t2 a left join #t3 b on a.cuenta = b.Cuenta where b.cuenta is null)"
                ' Sorting by Cuenta, Comprob and Glosa puts each account's balance row ahead of
                ' its movements when TransID values are positive.
                Dim strQuery_1 As String = "select * from #t1 order by 1,3,4"
                Dim strQuery_5 As String = "drop table #t1 "
                Dim strQuery_6 As String = "drop table #t2 "
                Dim strQuery_7 As String = "drop table #t3 "
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(strQuery_1111)
                Consultas.LiberarObjetos(oRss)

                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(strQuery_2)

                Consultas.LiberarObjetos(oRss)
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(strQuery_3)
                Consultas.LiberarObjetos(oRss)

                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(strQuery_4)
                Consultas.LiberarObjetos(oRss)

                listadorecord = DoQueryResultDT(strQuery_1)

                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                strQuery_5 = "EXEC SP_PROCEDIMIENTO_SQL '" & strQuery_5 & "'"
                oRss.DoQuery(strQuery_5)
                Consultas.LiberarObjetos(oRss)

                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                strQuery_6 = "EXEC SP_PROCEDIMIENTO_SQL '" & strQuery_6 & "'"
                oRss.DoQuery(strQuery_6)
                Consultas.LiberarObjetos(oRss)
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                strQuery_7 = "EXEC SP_PROCEDIMIENTO_SQL '" & strQuery_7 & "'"
                oRss.DoQuery(strQuery_7)
                Consultas.LiberarObjetos(oRss)

            Else
                ' Any other impr_ctas_sinmvto returns the combined query directly, sorted the same
                ' way, including accounts without movements.
                Querys = Querys & "  ORDER BY 1,3,4"
                listadorecord = DoQueryResultDT(Querys)
            End If

            Return listadorecord
        Catch ex As SqlException
            ' BorrarTemporales_sql2000 runs before the rethrow, so a failure partway through the
            ' #t1 to #t3 steps still reaches the caller.
            MessageBox.Show(ex.Message)
            BorrarTemporales_sql2000()
            Throw
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            BorrarTemporales_sql2000()
            Throw
        End Try

    End Function

#End Region



End Class
