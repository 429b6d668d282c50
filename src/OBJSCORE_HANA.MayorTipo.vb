Imports System.Data.Odbc
Imports SAPbobsCOM


Partial Public Class OBJSCORE_HANA

    ''' <summary>
    ''' Builds the general ledger for an account range, like GetMayor, but returns each row with its
    ''' journal entry's BaseRef, folio, tax number and movement type added. The balance start date
    ''' and the temporary table read both depend on whether an opening entry exists for the start
    ''' date.
    ''' </summary>
    Public Function GetMayor_TIPO(ByVal TipoLibro As String, ByVal CuentaDesde As String, ByVal CuentaHasta As String, ByVal desde As String, ByVal hasta As String, ByVal impr_ctas_sinmvto As String, ByVal moneda_mayor_local As Boolean, ByVal nro_dec As Integer) As System.Data.DataTable
        ' Characters 4 to 13 of desde must parse as a date, and characters 4 to 7 must be its
        ' year. Otherwise CDate throws before any query runs.
        Dim aa As String = Mid(desde, 4, 10)
        Dim fecha_saldo_inicial As Date
        Dim fecha_saldos_cta_queda As String
        Dim fecha_anterior_saldo_inicial As Date
        Dim fecha_anterior_saldo_inicial1 As Date
        Dim nro_decimales As Integer = 2
        Dim desde_ci As String
        Dim dato_apertura As Boolean
        Dim ano_apertura As String

        fecha_saldo_inicial = CDate(aa)
        fecha_anterior_saldo_inicial = CDate(aa)
        fecha_anterior_saldo_inicial = fecha_anterior_saldo_inicial.AddDays(-1)
        fecha_anterior_saldo_inicial1 = CDate(aa)
        fecha_anterior_saldo_inicial1 = fecha_anterior_saldo_inicial1.AddDays(-1)
        fecha_saldos_cta_queda = GetFecha(CStr(fecha_anterior_saldo_inicial1))
        fecha_saldo_inicial = DateSerial(fecha_saldo_inicial.Year, 1, 1)
        fecha_saldo_inicial = fecha_saldo_inicial.AddDays(-1)
        Dim Fecha_hasta_anterior1 As String = GetFecha(CStr(fecha_saldo_inicial))
        ' This is the day before the start date, and it is the value the procedure receives. For
        ' example, a period starting on 1 March gives the last day of February.
        Dim Fecha_Hasta_anterior As String = GetFecha(CStr(fecha_anterior_saldo_inicial))
        Dim rango_fecha As String
        Dim Compro_IF As String
        rango_fecha = " ((""RefDate"" >= " + desde + " AND ""RefDate"" <= " + fecha_saldos_cta_queda + ")"
        rango_fecha &= " OR ( ""RefDate"" = " + hasta + " AND ""TransType"" <> -3))"
        Dim cta_menor As String
        Dim cta_menor_name As String
        Dim cta_mayor As String
        Dim cta_mayor_name As String
        cta_menor = GetCuenta_libromayor("ctamenor")
        cta_mayor = GetCuenta_libromayor("ctamayor")
        dato_apertura = GetApertura(desde)
        ' With an opening entry, balances accumulate from the first of January of the start year,
        ' taken from characters 4 to 7 of desde.
        If dato_apertura = True Then
            ano_apertura = "'" + CStr(Val(Mid(desde, 4, 4))) + "-01-01'"
        Else
            ' The string result is compared numerically with 0, which means no year with an
            ' opening was found. Balances then accumulate from the start of 2000.
            desde_ci = GetApertura_ult_año_con_apertura()
            If desde_ci = 0 Then
                desde_ci = 2000
            End If
            ano_apertura = "'" + desde_ci + "-01-01'"
        End If

        ' "Inicio" and "Final" stand for the two ends of the account range. Explicit account codes
        ' pass through unchanged apart from quoting.
        If CuentaDesde = "Inicio" And CuentaHasta = "Final" Then
            CuentaDesde = cta_menor
            CuentaHasta = cta_mayor
        ElseIf CuentaDesde <> "Inicio" And CuentaHasta = "Final" Then
            CuentaHasta = cta_mayor
        ElseIf CuentaDesde = "Inicio" And CuentaHasta <> "Final" Then
            CuentaDesde = cta_menor
        ElseIf CuentaDesde <> "Inicio" And CuentaHasta <> "Final" Then

        End If
        'FILTRO DE CUENTA Y PERIODO

        CuentaDesde = "'" + Replace(CuentaDesde, "'", "''") + "'"
        ' Single quotes are doubled so the account codes stay valid inside the SQL string
        ' literals.
        CuentaHasta = "'" + Replace(CuentaHasta, "'", "''") + "'"

        Dim Compro_TR As String
        Compro_IF = ""
        Compro_TR = ""
        ' Any other TipoLibro leaves both codes empty, and the procedure then receives them as ''.
        Select Case TipoLibro
            Case "IF"
                Compro_IF = "02CM"
                Compro_TR = "03IF"
            Case "TR"
                Compro_IF = "01TR"
                Compro_TR = "02CM"

        End Select

        Dim consulta_s As String

        ' Both procedures take the same arguments in the same order; only the currency differs.
        If moneda_mayor_local = True Then
            consulta_s = " CALL """ & BaseHANA & """.""SBO_SP_LIBROMAYOR_LOCAL"" " & "(" & CuentaDesde & "," & CuentaHasta & "," & desde & "," & hasta & "," & Fecha_Hasta_anterior & "," & CStr(nro_dec) & "," & ano_apertura & ",'" & Compro_IF & "','" & Compro_TR & "')"
        Else
            consulta_s = " CALL """ & BaseHANA & """.""SBO_SP_LIBROMAYOR_SISTEMA"" " & "(" & CuentaDesde & "," & CuentaHasta & "," & desde & "," & hasta & "," & Fecha_Hasta_anterior & "," & CStr(nro_dec) & "," & ano_apertura & ",'" & Compro_IF & "','" & Compro_TR & "')"
        End If


        ACTUALIZAR_TABLA_BRANCH()

        Dim dt_mayor_sin_cta_sldantes As New DataTable

        Dim Mc_sq As String
        Dim sq_crear_temporal_cta_sin_saldosantes As String
        Dim ssql_cta_sin_movimiento As String
        Dim sq_saldo_anterior_con_mvto_periodo As String
        Dim ssql_orden_final As String
        Dim ssql_eliminar_t1 As String
        Dim ssql_eliminar_t2 As String
        Dim ssql_eliminar_t3 As String
        Dim mayor_general As String
        mayor_general = "DROP TABLE """ & BaseHANA & """.""##TMAYOR"" "


        ' Drops any ##TMAYOR and ##TMAYOR1 left over from an earlier run. Errors, such as the
        ' table not existing, are ignored so the report still runs.
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            mayor_general = "CALL SP_PROCEDIMIENTO_HANA ('" & mayor_general & "')"
            oRss.DoQuery(mayor_general)
            LiberarObjetos(oRss)
        Catch ex As Exception
            LiberarObjetos(oRss)
        End Try

        mayor_general = "DROP TABLE """ & BaseHANA & """.""##TMAYOR1"" "
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            mayor_general = "CALL SP_PROCEDIMIENTO_HANA ('" & mayor_general & "')"
            oRss.DoQuery(mayor_general)
            LiberarObjetos(oRss)
        Catch ex As Exception
            LiberarObjetos(oRss)
        End Try

        Try

            Dim t1 As String
            Dim t2 As String
            Dim t3 As String
            Dim ssql_eliminar_COMP As String
            Dim Qry_Detalle As String

            ' Without an opening entry the rows come from ##TMAYOR, with one they come from
            ' ##TMAYOR1. The delete runs before the copy, so #T1 never contains rows with Comprob
            ' 0 and zero debit and credit.
            If dato_apertura = False Then
                t1 = "CREATE LOCAL TEMPORARY TABLE """ & BaseHANA & """.""#T1"" AS ("
                t1 &= "SELECT * FROM """ & BaseHANA & """.""##TMAYOR"")"
                ssql_eliminar_COMP = " DELETE FROM """ & BaseHANA & """.""##TMAYOR"" WHERE ""Comprob"" = 0 AND ""Débito"" = 0 AND  ""Crédito"" = 0 "
            Else
                t1 = "CREATE LOCAL TEMPORARY TABLE """ & BaseHANA & """.""#T1"" AS ("
                t1 &= "SELECT * FROM """ & BaseHANA & """.""##TMAYOR1"")"
                ssql_eliminar_COMP = " DELETE FROM """ & BaseHANA & """.""##TMAYOR1"" WHERE ""Comprob"" = 0 AND ""Débito"" = 0 AND  ""Crédito"" = 0 "
            End If

            ' #T2 keeps the Comprob 0 rows whose debit minus credit is not zero. #T3 keeps the
            ' rows tied to a journal entry.
            t2 = "CREATE LOCAL TEMPORARY TABLE """ & BaseHANA & """.""#T2"" AS ("
            t2 &= "SELECT * FROM """ & BaseHANA & """.""#T1"" WHERE ""Comprob"" = 0 AND (""Débito"" - ""Crédito"") <> 0) "
            t3 = "CREATE LOCAL TEMPORARY TABLE """ & BaseHANA & """.""#T3"" AS ("
            t3 &= "SELECT * FROM """ & BaseHANA & """.""#T1"" WHERE ""Comprob"" <> 0)"
            ' The LEFT JOIN keeps #T1 rows with no matching entry, such as Comprob 0 rows; they
            ' get a null BaseRef and FolioNum 0. For payments (24 and 46) rut comes from the
            ' payment's business partner. Otherwise it is any non-empty LicTradNum on the entry's
            ' lines, or an empty string. Because a.* comes first, Order By 1,5,3 sorts on #T1's
            ' own column positions.
            Qry_Detalle = "SELECT a.* ,  b.""BaseRef"", IFNULL(b.""FolioNum"",0) AS ""FolioNum"", Case When a.""TransType"" = 24 Then (Select max(OC.""LicTradNum"") FROM """ & BaseHANA & """.""ORCT"" OT  INNER JOIN """ & BaseHANA & """.""OCRD"" OC On OC.""CardCode"" = OT.""CardCode"" WHERE OT.""DocNum"" = b.""BaseRef"" )         When a.""TransType"" = 46 Then (Select max(OC.""LicTradNum"") FROM """ & BaseHANA & """.""OVPM"" OT  INNER JOIN """ & BaseHANA & """.""OCRD"" OC On OC.""CardCode"" = OT.""CardCode"" WHERE OT.""DocNum"" = b.""BaseRef"" )   Else    " &
                 "  IFNULL((Select max(c.""LicTradNum"") from """ & BaseHANA & """.""JDT1"" c WHERE c.""TransId"" = b.""TransId"" " &
                   "     And IFNULL(C.""LicTradNum"",'') <> ''),'') END  as ""rut"" , " &
                    vbTab & " Case when a.""TransType"" = 24 then 'Ingreso'  WHEN a.""TransType"" = 46 Then 'Egreso' else 'Traspaso' END AS ""Tipo""  FROM """ & BaseHANA & """.""#T1"" a  LEFT JOIN """ & BaseHANA & """.""OJDT"" b  ON a.""Comprob"" = b.""TransId""  Order By 1,5,3"

            ssql_eliminar_t1 = "DROP TABLE """ & BaseHANA & """.""#T1"" "
            ssql_eliminar_t2 = "DROP TABLE """ & BaseHANA & """.""#T2"" "
            ssql_eliminar_t3 = "DROP TABLE """ & BaseHANA & """.""#T3"" "

            ' The order is fixed. The procedure fills the source table, then the delete runs, then
            ' #T1 copies what is left. #T2 and #T3 are built from #T1.
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(consulta_s)
            LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(ssql_eliminar_COMP)
            LiberarObjetos(oRss)


            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(t1)
            LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(t2)
            LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(t3)
            LiberarObjetos(oRss)

            If impr_ctas_sinmvto = "N" Then

            End If

            ' #T1 is read here, before the drops that follow.
            dt_mayor_sin_cta_sldantes = DoQueryResultDT1(Qry_Detalle)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ssql_eliminar_t1 = "CALL SP_PROCEDIMIENTO_HANA ('" & ssql_eliminar_t1 & "')"
            oRss.DoQuery(ssql_eliminar_t1)
            LiberarObjetos(oRss)


            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ssql_eliminar_t2 = "CALL SP_PROCEDIMIENTO_HANA ('" & ssql_eliminar_t2 & "')"
            oRss.DoQuery(ssql_eliminar_t2)
            LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ssql_eliminar_t3 = "CALL SP_PROCEDIMIENTO_HANA ('" & ssql_eliminar_t3 & "')"
            oRss.DoQuery(ssql_eliminar_t3)
            LiberarObjetos(oRss)


            ' The result is returned by assigning to the function name, so this runs only when
            ' every step above succeeded.
            GetMayor_TIPO = dt_mayor_sin_cta_sldantes
        Catch ex As OdbcException
            LimpiarTemporalesMayor("#T1", "#T2", "#T3")
            MessageBox.Show(ex.Message)
            Throw
        Catch ex As Exception
            LimpiarTemporalesMayor("#T1", "#T2", "#T3")
            MessageBox.Show(ex.Message)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Releases whatever recordset oRss still holds, then drops each named table through
    ''' SP_PROCEDIMIENTO_HANA. Each drop has its own error handling, so a table that does not exist
    ''' does not stop the remaining drops.
    ''' </summary>
    Private Sub LimpiarTemporalesMayor(ByVal ParamArray tablas() As String)
        Try
            LiberarObjetos(oRss)
        Catch ex As Exception
        End Try
        For Each tabla As String In tablas
            Try
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' The table name goes inside double quotes within the procedure's single-quoted
                ' literal. It therefore must not contain either quote character.
                oRss.DoQuery("CALL SP_PROCEDIMIENTO_HANA ('DROP TABLE """ & BaseHANA & """.""" & tabla & """ ')")
                LiberarObjetos(oRss)
            Catch ex As Exception
                Try
                    LiberarObjetos(oRss)
                Catch ex2 As Exception
                End Try
            End Try
        Next
    End Sub


End Class
