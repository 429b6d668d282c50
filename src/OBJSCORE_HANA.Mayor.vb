' Builds the journal and general-ledger reports for a HANA company database. Stored procedures
' fill global temporary tables, the rows are read into a DataTable, and the temporary tables are
' dropped afterwards. GetComprobantes_DIARIO_TIPO calls SBO_SP_LIBRO_DIARIO, which must create
' ##TDIARIO before the detail SELECT joins it to OJDT, and then drops ##TDIARIO. GetMayor first
' drops any leftover ##TMAYOR and ##TMAYOR1, runs one of two ledger procedures, copies the
' relevant global table into local #T1, #T2 and #T3, reads #T1 and drops the local tables. Both
' methods share the oRss recordset, releasing it after each query, and splice date arguments into
' the SQL as ready-made literals.
Imports SAPbobsCOM
Imports System.Data.Odbc

Partial Public Class OBJSCORE_HANA

#Region "Diario Detallado"

    ''' <summary>
    ''' TipoLibro "IF" or "TR" selects the two type codes passed to the procedure; any other value
    ''' leaves both empty, so '' and '' are sent. desde and hasta are concatenated unquoted, so they
    ''' must already be SQL literals, and nro_dec sets the rounding of the debit and credit columns.
    ''' </summary>
    Public Function GetComprobantes_DIARIO_TIPO(ByVal TipoLibro As String, ByVal desde As String, ByVal hasta As String, ByVal hasta_1 As String, ByVal Moneda_Diario_local As Boolean, ByVal nro_dec As Integer) As DataTable
        Dim sq As String
        Dim sqlString As String
        Dim loScript as String =""
        Dim loScript2 As String = ""
        Dim tabl1 As New DataTable
        Dim where_periodo As String
        Dim acct1 As String = ""
        Dim acct2 As String = ""
        where_periodo = " ((a.""REFDATE"" >= " & desde & " AND a.""REFDATE"" <= " & hasta_1 & ") "
        where_periodo = where_periodo & " OR (a.""REFDATE"" = " & hasta & " AND a.""TRANSTYPE"" <> -3))"
        Select Case TipoLibro
            Case "IF" : loScript = "02CM" : loScript2 = "03IF"
            Case "TR" : loScript = "01TR" : loScript2 = "02CM"
        End Select
        ' Apostrophes in the account codes from GetCuenta_libromayor are doubled so each code
        ' stays a single SQL string literal; acct2 (ctamenor) is passed first as the lower bound
        ' and acct1 (ctamayor) second.
        acct1 = "'" & Replace(GetCuenta_libromayor("ctamayor"), "'", "''") & "'"
        acct2 = "'" & Replace(GetCuenta_libromayor("ctamenor"), "'", "''") & "'"

        If Moneda_Diario_local = True Then
            ' Parameter order is lower account, upper account, from date, to date, decimals, then
            ' the two type codes; the procedure call is what makes ##TDIARIO available to the
            ' SELECT built below.
            sqlString = " CALL """ & Generales.BaseHANA & """.""SBO_SP_LIBRO_DIARIO"" (" & acct2 & "," & acct1 & "," & desde & "," & hasta & "," & nro_dec & ",'" & loScript & "','" & loScript2 & "')"
        Else
            sqlString = " CALL """ & Generales.BaseHANA & """.""SBO_SP_LIBRO_DIARIO"" (" & acct2 & "," & acct1 & "," & desde & "," & hasta & "," & nro_dec & ",'" & loScript & "','" & loScript2 & "')"
        End If


        ' Transaction type 24 is labelled Ingreso, 46 Egreso, and every other type Traspaso.
        Dim XHead As String
        'encabezado
        XHead = " Case when a.TransType = 24 then 'Ingreso'  WHEN a.TransType = 46 Then 'Egreso' else 'Traspaso' END AS ""Tipo"" "

        If Moneda_Diario_local = False Then
            ' In this variant debit and credit come from SYSDEBIT and SYSCREDIT. rut is the
            ' business partner's LicTradNum from the incoming payment (ORCT) for type 24 or the
            ' outgoing payment (OVPM) for type 46, matched on DocNum = BaseRef. For other types it
            ' is the highest non-empty LicTradNum among the entry's JDT1 lines, or '' when there
            ' is none. Rows where both CREDIT and DEBIT are zero are excluded.
            sq = "SELECT a.""REFDATE"" as ""FECHA"", a.""FORMATCODE"" AS ""cuenta"", a.""ACCTNAME"" AS ""nombre"",IFNULL(b.""FolioNum"",0) as ""Folio"",  a.""TRANSID"" AS ""Comprobante"", a.""LINEMEMO"" AS ""Glosa"", ""BaseRef"" ,  " _
                & "CASE when a.TransType = 24 THEN   (SELECT MAX(OC.""LicTradNum"") FROM  """ & Generales.BaseHANA & """.""ORCT"" OT  INNER JOIN OCRD OC ON OC.""CardCode"" = OT.""CardCode"" WHERE OT.""DocNum"" = b.""BaseRef"" )  " _
                & "WHEN  a.TransType = 46 THEN     (SELECT MAX(OC.""LicTradNum"") FROM  """ & Generales.BaseHANA & """.""OVPM"" OT  INNER JOIN OCRD OC ON OC.""CardCode"" = OT.""CardCode"" WHERE OT.""DocNum"" = b.""BaseRef"" )         " _
                & "Else IFNULL((SELECT MAX(c.""LicTradNum"") from """ & Generales.BaseHANA & """.""JDT1"" c WHERE c.""TransId"" = b.""TransId""      And IFNULL(C.""LicTradNum"",'') <> ''),'') " _
                & "END as ""rut"" , ROUND(a.""SYSDEBIT""," & nro_dec & ") AS ""Débito"", ROUND(a.""SYSCREDIT""," & nro_dec & ") AS ""Crédito""," & XHead & ", a.""TRANSTYPE""  FROM """ & Generales.BaseHANA & """.""##TDIARIO"" a " _
                & " INNER JOIN """ & Generales.BaseHANA & """.""OJDT"" b ON a.""TRANSID"" = b.""TransId"" " _
                & " WHERE (a.""CREDIT"" > 0 Or a.""DEBIT"" > 0 ) " _
                & " ORDER BY a.""REFDATE"", a.""TRANSID"""
        Else
            ' Same query as the other branch, but it rounds the DEBIT and CREDIT columns instead
            ' of the system-currency ones.
            sq = "SELECT a.""REFDATE"" as ""FECHA"", a.""FORMATCODE"" AS ""cuenta"", a.""ACCTNAME"" AS ""nombre"", IFNULL(b.""FolioNum"",0) as ""Folio"",  a.""TRANSID"" AS ""Comprobante"",  a.""LINEMEMO"" AS ""Glosa"", ""BaseRef"" ,  " _
                & "CASE when a.TransType = 24 THEN   (SELECT MAX(OC.""LicTradNum"") FROM  """ & Generales.BaseHANA & """.""ORCT"" OT  INNER JOIN OCRD OC ON OC.""CardCode"" = OT.""CardCode"" WHERE OT.""DocNum"" = b.""BaseRef"" )  " _
                & "WHEN  a.TransType = 46 THEN     (SELECT MAX(OC.""LicTradNum"") FROM  """ & Generales.BaseHANA & """.""OVPM"" OT  INNER JOIN OCRD OC ON OC.""CardCode"" = OT.""CardCode"" WHERE OT.""DocNum"" = b.""BaseRef"" )         " _
                & "Else IFNULL((SELECT MAX(c.""LicTradNum"") from """ & Generales.BaseHANA & """.""JDT1"" c WHERE c.""TransId"" = b.""TransId""      And IFNULL(C.""LicTradNum"",'') <> ''),'') " _
                & "END as ""rut"" , ROUND(a.""DEBIT"", " & nro_dec & ") AS ""Débito"", ROUND(a.""CREDIT"", " & nro_dec & ") AS ""Crédito"", " & XHead & ", a.""TRANSTYPE""  FROM """ & Generales.BaseHANA & """.""##TDIARIO"" a " _
                & " INNER JOIN """ & Generales.BaseHANA & """.""OJDT"" b On a.""TRANSID"" = b.""TransId"" " _
                & " WHERE (a.""CREDIT"" > 0 Or a.""DEBIT"" > 0 ) " _
                & " ORDER BY a.""REFDATE"", a.""TRANSID"""
        End If

        ACTUALIZAR_TABLA_BRANCH()
        oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        ' The procedure call sits outside any Try, so if it fails the exception reaches the caller
        ' and ##TDIARIO is not dropped here.
        oRss.DoQuery(sqlString)
        Consultas.LiberarObjetos(oRss)
        Try
            ' If the SELECT fails, the message is shown and tabl1 stays an empty DataTable, which
            ' is what the method returns.
            tabl1 = DoQueryResultDT(sq)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetComprobantes_DIARIO")
        End Try

        sq = "DROP TABLE """ & Generales.BaseHANA & """.""##TDIARIO"""

        oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        Try
            ' SP_PROCEDIMIENTO_HANA receives the DROP statement as a quoted string argument; the
            ' statement contains no apostrophes, so nothing needs escaping. If the drop fails,
            ' only a message is shown and the rows are still returned.
            sq = "CALL SP_PROCEDIMIENTO_HANA ('" & sq & "')"
            oRss.DoQuery(sq)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " update_status_i")
        End Try
        Consultas.LiberarObjetos(oRss)
        Return tabl1
    End Function

#End Region

	#Region "Libro Mayor"

    ''' <summary>
    ''' desde must hold a date starting at its fourth character: up to ten characters from there are
    ''' parsed as the start date, and four characters from there as the year. CuentaDesde and
    ''' CuentaHasta accept the sentinels "Inicio" and "Final".
    ''' </summary>
    Public Function GetMayor(ByVal TipoLibro As String, ByVal CuentaDesde As String, ByVal CuentaHasta As String, ByVal desde As String, ByVal hasta As String, ByVal impr_ctas_sinmvto As String, ByVal moneda_mayor_local As Boolean, ByVal nro_dec As Integer) As DataTable
        Dim año As String
        Dim sql As String
        Dim dia1 As String
        Dim Comprobantes As String
        Dim mess As Integer
        Dim SaldoI As String
        Dim CuentasSBO As String
        Dim sdthasta As String
        Dim existeapertura As Boolean
        Dim cta_apertura As String
        Dim saldo_ini_com As Date
        Dim fecha As Date
        Dim fecha1 As Date
        Dim sdthasta1 As Date
        Dim año_apertura As String
        Dim desde_new As String
        Dim sqlString As String
        Dim Comprobantes_global As String
        Dim Compro As String
        Dim ico As String
        Dim tabl1 As DataTable
        Dim queryString As String
        ' Example: if the characters from position 4 read 2024-03-01, fecha and fecha1 both become
        ' 2024-02-29 once a day is subtracted, and dia1 is that date formatted by Getfecha.
        año = Mid(desde, 4, 10)
        fecha = CDate(año)
        saldo_ini_com = CDate(año)
        sdthasta1 = CDate(año)
        mess = 2
        fecha = fecha.AddDays(-1)

        fecha1 = CDate(año)
        fecha1 = fecha1.AddDays(-1)
        dia1 = Getfecha(CStr(fecha1))

        ' sdthasta is first set from the last day of the previous year and then overwritten with
        ' the day before the start date, so with the example above the procedure receives
        ' 2024-02-29.
        sdthasta1 = DateSerial(sdthasta1.Year, 1, 1).AddDays(-1)
        sdthasta = Getfecha(CStr(sdthasta1))
        sdthasta = Getfecha(CStr(fecha))

        Comprobantes = " ((""RefDate"" >= " & desde & " AND ""RefDate"" <= " & dia1 & ")"
        Comprobantes = Comprobantes & " OR ( ""RefDate"" = " & hasta & " AND ""TransType"" <> -3))"
        
        CuentasSBO = GetCuenta_libromayor("ctamenor")
        cta_apertura = GetCuenta_libromayor("ctamayor")
        ' When an opening exists for desde, balances start on January 1 of desde's year. Otherwise
        ' they start on January 1 of the last year that had an opening, or of 2000 when that
        ' lookup returns 0. For example, with no opening this year and 2022 as the last one,
        ' desde_new is '2022-01-01'.
        existeapertura = Getapertura(desde)
        If existeapertura = True Then
            desde_new = "'" & CStr(Val(Mid(desde, 4, 4))) & "-01-01'"
        Else
            año_apertura = Getapertura_ult_año_con_apertura()
            If año_apertura = 0 Then año_apertura = 2000
            desde_new = "'" & año_apertura & "-01-01'"
        End If

        ' "Inicio" is replaced by the lowest account (ctamenor) and "Final" by the highest
        ' (ctamayor); explicit codes are kept as given, and all codes are then quoted with doubled
        ' apostrophes.
        If CuentaDesde = "Inicio" And CuentaHasta = "Final" Then
            CuentaDesde = CuentasSBO
            CuentaHasta = cta_apertura
        Else
            If CuentaDesde <> "Inicio" And CuentaHasta = "Final" Then
                CuentaHasta = cta_apertura
            Else
                If CuentaDesde = "Inicio" And CuentaHasta <> "Final" Then
                    CuentaDesde = CuentasSBO
                Else
                    If CuentaDesde <> "Inicio" And CuentaHasta <> "Final" Then

                    End If
                End If
            End If
        End If
        CuentaDesde = "'" & Replace(CuentaDesde, "'", "''") & "'"
        CuentaHasta = "'" & Replace(CuentaHasta, "'", "''") & "'"
        Dim Compro_IF As String = ""
        Dim Compro_TR As String = ""

        Select Case TipoLibro
            Case "IF" : Compro_IF = "02CM" : Compro_TR = "03IF"
            Case "TR" : Compro_IF = "01TR" : Compro_TR = "02CM"
        End Select

        ' Both procedures take identical arguments: account range, dates, the day before the
        ' start, decimals, the balance start date and the two type codes.
        If moneda_mayor_local = True Then
            sqlString = " CALL """ & Generales.BaseHANA & """.""SBO_SP_LIBROMAYOR_LOCAL"" (" & CuentaDesde & "," & CuentaHasta & "," & desde & "," & hasta & "," & sdthasta & "," & nro_dec & "," & desde_new & ",'" & Compro_IF & "','" & Compro_TR & "')"
        Else
            sqlString = " CALL """ & Generales.BaseHANA & """.""SBO_SP_LIBROMAYOR_SISTEMA"" (" & CuentaDesde & "," & CuentaHasta & "," & desde & "," & hasta & "," & sdthasta & "," & nro_dec & "," & desde_new & ",'" & Compro_IF & "','" & Compro_TR & "')"
        End If

        ACTUALIZAR_TABLA_BRANCH()
        tabl1 = New DataTable
        ' Global tables left over from an earlier run are dropped before the procedure recreates
        ' them; any failure, such as the table not existing, is swallowed after the recordset is
        ' released.
        Dim sql1 As String = "DROP TABLE """ & Generales.BaseHANA & """.""##TMAYOR"" "
        Try
            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            sql1 = "CALL SP_PROCEDIMIENTO_HANA ('" & sql1 & "')"
            oRss.DoQuery(sql1)
            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            Consultas.LiberarObjetos(oRss)
        End Try
        sql1 = "DROP TABLE """ & Generales.BaseHANA & """.""##TMAYOR1"" "
        Try
            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            sql1 = "CALL SP_PROCEDIMIENTO_HANA ('" & sql1 & "')"
            oRss.DoQuery(sql1)
            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            Consultas.LiberarObjetos(oRss)
        End Try

        Try
            Dim sql4 As String
            Dim sql3, sqlT1, sqlDelete, sql2 As String
            Dim sql8 As String
            ' Without an opening the procedure's rows are taken from ##TMAYOR, and with one from
            ' ##TMAYOR1. Rows with Comprob 0 and zero debit and credit are deleted from that table
            ' before #T1 copies it.
            If existeapertura = False Then
                sqlT1 = "CREATE LOCAL TEMPORARY TABLE """ & Generales.BaseHANA & """.""#T1"" AS ("
                sqlT1 = sqlT1 & "SELECT * FROM """ & Generales.BaseHANA & """.""##TMAYOR"")"
                sqlDelete = " DELETE FROM """ & Generales.BaseHANA & """.""##TMAYOR"" WHERE ""Comprob"" = 0 AND ""Débito"" = 0 AND  ""Crédito"" = 0 "

            Else
                sqlT1 = "CREATE LOCAL TEMPORARY TABLE """ & Generales.BaseHANA & """.""#T1"" AS ("
                sqlT1 = sqlT1 & "SELECT * FROM """ & Generales.BaseHANA & """.""##TMAYOR1"")"
                sqlDelete = " DELETE FROM """ & Generales.BaseHANA & """.""##TMAYOR1"" WHERE ""Comprob"" = 0 AND ""Débito"" = 0 AND  ""Crédito"" = 0 "

            End If

            ' #T2 keeps the Comprob 0 rows whose debit minus credit is non-zero, and #T3 keeps the
            ' rows carrying a voucher number.
            sql2 = "CREATE LOCAL TEMPORARY TABLE """ & Generales.BaseHANA & """.""#T2"" AS ("
            sql2 = sql2 & "SELECT * FROM """ & Generales.BaseHANA & """.""#T1"" WHERE ""Comprob"" = 0 AND (""Débito"" - ""Crédito"") <> 0) "
            sql3 = "CREATE LOCAL TEMPORARY TABLE """ & Generales.BaseHANA & """.""#T3"" AS ("
            sql3 = sql3 & "SELECT * FROM """ & Generales.BaseHANA & """.""#T1"" WHERE ""Comprob"" <> 0)"
            ' The ORDER BY uses column positions 1, 5 and 3 of #T1, so it depends on the column
            ' order the procedure produces.
            sql4 = "SELECT * FROM """ & Generales.BaseHANA & """.""#T1"" Order By 1,5,3"
            sql8 = "DROP TABLE """ & Generales.BaseHANA & """.""#T1"" "
            Dim sql5 As String = "DROP TABLE """ & Generales.BaseHANA & """.""#T2"" "
            sql1 = "DROP TABLE """ & Generales.BaseHANA & """.""#T3"" "

            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            ' The order of these steps matters: the procedure fills the global table, the delete
            ' trims it, #T1 copies it, and #T2 and #T3 are derived from #T1.
            oRss.DoQuery(sqlString)
            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlDelete)
            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlT1)
            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql2)
            Consultas.LiberarObjetos(oRss)


            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql3)
            Consultas.LiberarObjetos(oRss)


            If impr_ctas_sinmvto = "N" Then
            End If

            ' #T1 is read before it is dropped. If any step in this block throws, the temporary
            ' tables are dropped, the message is shown and the exception is raised again.
            tabl1 = DoQueryResultDT1(sql4)
            ' The local tables are dropped through SP_PROCEDIMIENTO_HANA, the same way the global
            ' tables are.
            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            sql8 = "CALL SP_PROCEDIMIENTO_HANA ('" & sql8 & "')"
            oRss.DoQuery(sql8)
            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            sql5 = "CALL SP_PROCEDIMIENTO_HANA ('" & sql5 & "')"
            oRss.DoQuery(sql5)
            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            sql1 = "CALL SP_PROCEDIMIENTO_HANA ('" & sql1 & "')"
            oRss.DoQuery(sql1)
            Consultas.LiberarObjetos(oRss)

            Return tabl1
        Catch ee As OdbcException
            ' OdbcException is caught before the general handler because it is the more specific
            ' type; both handlers clean up the same three tables.
            LimpiarTemporalesMayor("#T1", "#T2", "#T3")
            MessageBox.Show(ee.Message)
            Throw
        Catch ex As Exception
            LimpiarTemporalesMayor("#T1", "#T2", "#T3")
            MessageBox.Show(ex.Message)
            Throw
        End Try

    End Function
	
	#End Region
	
End Class
