Imports System.IO.Path

Partial Public Class OBJSCORE_SQL


    ''' <summary>
    ''' Produces a trial balance for months desde through hasta of year ano in four ordered steps.
    ''' First it computes the first day of month desde and the last day of month hasta. Next, a DI
    ''' API recordset runs a balance procedure that fills the global temporary table ##BALANCE. The
    ''' method then reads ##BALANCE back with DoQueryResultDT, and finally drops it. Because ##
    ''' tables are visible to every SQL Server session, the second connection can read what the
    ''' procedure wrote.
    ''' </summary>
    Public Function GetBalance8(ByVal TipoLibro As String, ByVal ano As Integer, ByVal desde As Integer, ByVal hasta As Integer, ByVal Moneda_Balance_local As Boolean, ByVal Nro_dec As Integer) As DataTable



        Dim dfecha As Date
        Dim dfecha_2 As String
        ' The text ano-hasta-01 is converted to Date implicitly, so parsing depends on the current
        ' culture settings. For example, ano with month 4 gives the first day of April.
        dfecha = ano & "-" & hasta & "-01"

        Dim imprime_dec As Boolean = Imprime_decimales()

        Dim consultas_sap As New SqlClient.SqlCommand

        Dim opcion_escogida As Integer = 0

        Dim Diario_Pasivo, Diario_Activo As String

        Diario_Pasivo = ""
        Diario_Activo = ""
        ' TipoLibro picks the two journal codes passed to the procedure. Any value other than "IF"
        ' or "TR" sends two empty strings.
        Select Case TipoLibro
            Case "IF"
                Diario_Pasivo = "02CM"
                Diario_Activo = "03IF"
            Case "TR"
                Diario_Pasivo = "01TR"
                Diario_Activo = "02CM"
        End Select

        ' Adding a month and then subtracting a day lands on the last day of month hasta. Month 4
        ' gives day 30, and month 2 gives day 28 or 29 depending on the year.
        Dim dfechafinal As Date
        dfechafinal = dfecha.AddMonths(1)
        dfechafinal = dfechafinal.AddDays(-1)

        Dim ano_pas As String
        ' Right after prefixing "00" pads to a fixed width. Month 7 becomes "07", and a four-digit
        ' year stays unchanged.
        ano_pas = Right("00" & dfechafinal.Year, 4)
        Dim mes_pas As String
        mes_pas = Right("00" & dfechafinal.Month, 2)
        Dim dia_pas As String
        dia_pas = Right("00" & dfechafinal.Day, 2)
        ' dia_alt is one less than the month's last day, for example 31 becomes 30. It feeds only
        ' fecha_3.
        Dim dia_alt As Integer = dfechafinal.Day
        dia_alt = dia_alt - 1
        Dim dia_alt1 As String
        dia_alt1 = Right("00" & dia_alt, 2)

        ' Month desde padded to two digits, for example 3 becomes "03". This assumes desde is 1 to
        ' 12.
        Dim Desde_s As String = Right("00" & desde, 2)

        Dim fecha_1, fecha_2, fecha_3, fecha_4, fecha_5 As String

        ' fecha_1 is the period end and fecha_2 the period start. Both are ODBC date escapes in
        ' the year of dfechafinal, which equals ano because dfechafinal stays in month hasta.
        fecha_1 = "{d'" & ano_pas & "-" & mes_pas & "-" & dia_pas & "'}"
        fecha_2 = "{d'" & ano_pas & "-" & Desde_s & "-01'}"
        fecha_3 = "{d'" & ano_pas & "-" & mes_pas & "-" & dia_alt & "'}"

        Dim query_balance As String
        Dim query_balance_final As String
        Dim query_balance_imprimir As String

        Dim apertura As Boolean = Getapertura(fecha_2)


        Dim query_insert_asiento As String

        Dim tabla_excel_balance As String

        ' The name must match the global temporary table the balance procedure creates, since the
        ' read and the drop both use it.
        tabla_excel_balance = "##BALANCE"


        ' Local currency and system currency use separate procedures with the same arguments:
        ' start, end, the two journal codes, and the number of decimals.
        If Moneda_Balance_local Then
            query_balance = " EXEC SBO_SP_BALANCE_MONEDA_LOCAL " & fecha_2 & "," & fecha_1 & ",'" & Diario_Pasivo & "','" & Diario_Activo & "'," & Nro_dec
        Else
            query_balance = " EXEC SBO_SP_BALANCE_MONEDA_SISTEMA " & fecha_2 & "," & fecha_1 & ",'" & Diario_Pasivo & "','" & Diario_Activo & "'," & Nro_dec
        End If

        ' Net equals debits minus credits per tipo, account and name. A positive net goes to
        ' Deudor and a zero or negative net goes to Acreedor as a positive figure. Tipo 1 to 3
        ' split the same way into Activo or Pasivo, and tipo 4 and above into Perdida or Ganancia.
        ' For example, tipo 2 with debits 300 and credits 500 gives Acreedor 200 and Pasivo 200,
        ' with the other columns 0.
        query_balance_imprimir = " select Tipo,Cuenta,Nombre,sum(debitos) as Débitos, " _
                                                    & " sum(creditos) as Créditos," _
                                                & "case WHEN Sum(Debitos) - Sum(Creditos) > 0 " _
                                                & " THEN Sum(Debitos) - Sum(Creditos) else 0 end as Deudor, " _
                                                & " case WHEN Sum(Debitos) - Sum(Creditos) <= 0  " _
                                                & " THEN (Sum(Debitos) - Sum(Creditos))* -1 else 0 end as Acreedor, " _
                                                & " case WHEN (tipo = 1 or tipo = 2 or tipo = 3) and Sum(Debitos) - Sum(Creditos) > 0 " _
                                                & " THEN (Sum(Debitos) - Sum(Creditos)) else 0 end as Activo, " _
                                                & " case WHEN (tipo = 1 or tipo = 2 or tipo = 3) and Sum(Debitos) - Sum(Creditos) <= 0  " _
                                                & " THEN (Sum(Debitos) - Sum(Creditos))* -1 else 0 end as Pasivo, " _
                                                & " case WHEN (tipo = 4 or tipo = 5 or tipo = 6 or tipo = 7 or tipo >= 8) and " _
                                                & " Sum(Debitos) - Sum(Creditos) > 0 " _
                                                & " THEN (Sum(Debitos) - Sum(Creditos)) else 0 end as Perdida, " _
                                                & " case WHEN (tipo = 4 or tipo = 5 or tipo = 6 or tipo = 7 or tipo >= 8)  and Sum(Debitos) - Sum(Creditos) <= 0" _
                                                & " THEN (Sum(Debitos) - Sum(Creditos)) * -1 " _
                                                & " else 0 end as Ganancia " _
                                                & "from " & tabla_excel_balance _
                                                & " group by tipo,cuenta,nombre " _
                                                & " ORDER BY tipo, cuenta, nombre "

        ' Runs before the balance procedure executes.
        ACTUALIZAR_TABLA_BRANCH()

        Dim dataset_sap As New DataTable

        Try
            ' The procedure runs on the DI API connection, and the recordset is released right
            ' after. The results are read separately through ##BALANCE.
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(query_balance)
            LiberarObjetos(oRss)

            dataset_sap = DoQueryResultDT(query_balance_imprimir)
            ' Guards against DoQueryResultDT returning Nothing, so the caller always gets a
            ' DataTable here.
            If dataset_sap Is Nothing Then dataset_sap = New DataTable

            query_balance_final = "drop table " & tabla_excel_balance
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The drop statement is passed inside single quotes to SP_PROCEDIMIENTO_SQL, so it
            ' must not contain a single quote itself.
            query_balance_final = "EXEC SP_PROCEDIMIENTO_SQL '" & query_balance_final & "'"
            oRss.DoQuery(query_balance_final)
            LiberarObjetos(oRss)

            ' Normal exit. On an exception, the drop is skipped, the recordset is released, and a
            ' message is shown. Control then reaches the final Return with whatever table was
            ' obtained.
            Return dataset_sap
        Catch ex As Exception
            LiberarObjetos(oRss)
            MessageBox.Show(ex.Message)
        Finally

        End Try

        Return dataset_sap

    End Function

    ''' <summary>
    ''' Same flow as GetBalance8, but desde and hasta arrive as ready SQL date literals and are
    ''' passed to the procedure unchanged. There is no month arithmetic.
    ''' </summary>
    Public Function GetBalance8_Tipo(ByVal TipoLibro As String, ByVal ano As Integer, ByVal desde As String, ByVal hasta As String, ByVal Moneda_Balance_local As Boolean, ByVal Nro_dec As Integer) As DataTable
        Dim fecha_alt, fecha_alt1, fecha_alt2, fecha_alt3, fecha_alt4, fecha_alt5, fecha_alt6, fecha_alt7, Diario_Pasivo, Diario_Activo As String

        Dim decimales As Boolean = Imprime_decimales()

        Dim consultas_sap As New SqlClient.SqlCommand

        Dim opcion_escogida As Integer = 0

        Dim seleccion1, seleccion2 As String

        seleccion1 = ""
        seleccion2 = ""
        ' "IF" and "TR" select the journal code pair; any other TipoLibro sends empty codes.
        Select Case TipoLibro
            Case "IF"
                seleccion1 = "02CM"
                seleccion2 = "03IF"
            Case "TR"
                seleccion1 = "01TR"
                seleccion2 = "02CM"
        End Select


        fecha_alt = hasta

        fecha_alt1 = desde

        Dim query_balance, query_balance_imprimir, query_balance_final As String

        Dim Balance_Temporal As String

        Balance_Temporal = "##BALANCE"

        If Moneda_Balance_local Then
            query_balance = " EXEC SBO_SP_BALANCE_MONEDA_LOCAL " & fecha_alt1 & "," & fecha_alt & ",'" & seleccion1 & "','" & seleccion2 & "'," & Nro_dec
        Else
            query_balance = " EXEC SBO_SP_BALANCE_MONEDA_SISTEMA " & fecha_alt1 & "," & fecha_alt & ",'" & seleccion1 & "','" & seleccion2 & "'," & Nro_dec
        End If

        ' Same net-based split as GetBalance8: Deudor/Acreedor by sign, tipo 1 to 3 into
        ' Activo/Pasivo, and tipo 4 and above into Perdida/Ganancia.
        query_balance_imprimir = " select Tipo,Cuenta,Nombre,sum(debitos) as Débitos, " _
                                                    & " sum(creditos) as Créditos," _
                                                & "case WHEN Sum(Debitos) - Sum(Creditos) > 0 " _
                                                & " THEN Sum(Debitos) - Sum(Creditos) else 0 end as Deudor, " _
                                                & " case WHEN Sum(Debitos) - Sum(Creditos) <= 0  " _
                                                & " THEN (Sum(Debitos) - Sum(Creditos))* -1 else 0 end as Acreedor, " _
                                                & " case WHEN (tipo = 1 or tipo = 2 or tipo = 3) and Sum(Debitos) - Sum(Creditos) > 0 " _
                                                & " THEN (Sum(Debitos) - Sum(Creditos)) else 0 end as Activo, " _
                                                & " case WHEN (tipo = 1 or tipo = 2 or tipo = 3) and Sum(Debitos) - Sum(Creditos) <= 0  " _
                                                & " THEN (Sum(Debitos) - Sum(Creditos))* -1 else 0 end as Pasivo, " _
                                                & " case WHEN (tipo = 4 or tipo = 5 or tipo = 6 or tipo = 7 or tipo >= 8) and " _
                                                & " Sum(Debitos) - Sum(Creditos) > 0 " _
                                                & " THEN (Sum(Debitos) - Sum(Creditos)) else 0 end as Perdida, " _
                                                & " case WHEN (tipo = 4 or tipo = 5 or tipo = 6 or tipo = 7 or tipo >= 8)  and Sum(Debitos) - Sum(Creditos) <= 0" _
                                                & " THEN (Sum(Debitos) - Sum(Creditos)) * -1 " _
                                                & " else 0 end as Ganancia " _
                                                & "from " & Balance_Temporal _
                                                & " group by tipo,cuenta,nombre " _
                                                & " ORDER BY tipo, cuenta, nombre "

        ACTUALIZAR_TABLA_BRANCH()

        Dim dataset_sap As New DataTable

        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(query_balance)
            LiberarObjetos(oRss)

            ' Reads ##BALANCE on a separate connection. This relies on the procedure having run
            ' first, and on the table being global.
            dataset_sap = DoQueryResultDT(query_balance_imprimir)
            If dataset_sap Is Nothing Then dataset_sap = New DataTable

            ' The table is dropped only after the read, and only on the success path.
            query_balance_final = "drop table " & Balance_Temporal
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            query_balance_final = "EXEC SP_PROCEDIMIENTO_SQL '" & query_balance_final & "'"
            oRss.DoQuery(query_balance_final)
            LiberarObjetos(oRss)

            Return dataset_sap
        Catch ex As Exception
            LiberarObjetos(oRss)
            MessageBox.Show(ex.Message)
        Finally

        End Try

        Return dataset_sap

    End Function

    ''' <summary>
    ''' Lists journal lines from Comprobantes between desde and hasta inclusive, joined to OJDT for
    ''' the Number shown as Serie. Rows are ordered by date, then transaction. desde and hasta must
    ''' be SQL date literals.
    ''' </summary>
    Public Function GetComprobantes(ByVal desde As String, ByVal hasta As String) As DataTable
        Dim query_selection As String
        query_selection = "Select a.RefDate as Fecha, a.Formatcode as Cuenta, a.AcctName as Nombre, b.Number as Serie, " _
                            & " a.TransID as Comprobante, a.LineMemo as Glosa, " _
                            & " a.Debit as Débito, a.Credit as Crédito" _
                            & " from Comprobantes a " _
                            & " INNER JOIN dbo.OJDT b " _
                            & " ON a.TransId = b.TransId " _
                            & " Where a.Refdate between " & desde & " and " & hasta _
                            & " order By a.Refdate, a.TransID"

        ' On failure, the message is shown and an empty table is returned.
        Dim dataset_sap As New DataTable
        Try
            dataset_sap = DoQueryResultDT(query_selection)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetComprobantes")
        End Try

        Return dataset_sap

    End Function

    ''' <summary>
    ''' Journal book in four ordered steps. It first drops any leftover ##TDIARIO, then runs
    ''' SBO_SP_LIBRO_DIARIO to fill it for the configured account range and the desde..hasta dates.
    ''' Next it reads the table back joined to OJDT, and finally drops it again. Both currency
    ''' branches send the same procedure call; currency only changes which amount columns the read
    ''' rounds.
    ''' </summary>
    Public Function GetComprobantes_DIARIO(ByVal TipoLibro As String, ByVal desde As String, ByVal hasta As String, ByVal hasta_1 As String, ByVal Moneda_Diario_local As Boolean, ByVal nro_dec As Integer) As DataTable
        Dim query_selection, query_insert_asiento, st1, st2, st3, st4 As String
        Dim tabla_consolidada_diario As String
        Dim query_consolidado_diario, query_consolidado_diario_imprimir, query_consolidado_diario_delete, query_cuentas As String
        st1 = " ((a.refdate >= " & desde & " and a.refdate <= " & hasta_1 & ") "
        st1 = st1 & " OR  (a.refdate = " & hasta & " and a.TransType <> -3))"
        Dim consultas_sap As New SqlClient.SqlCommand
        Dim dataset_sap As New DataTable

        Dim data_asiento As New SqlClient.SqlDataAdapter

        Dim st5, st6 As String

        st5 = ""
        st6 = ""
        ' "IF" and "TR" choose the two journal codes passed as the procedure's last arguments.
        Select Case TipoLibro
            Case "IF"
                st5 = "02CM"
                st6 = "03IF"
            Case "TR"
                st5 = "01TR"
                st6 = "02CM"
        End Select



        ' The leading drop clears a table left by an earlier run. Any error, such as the table not
        ' existing, is swallowed.
        Try
            query_consolidado_diario_delete = "drop table ##TDIARIO"
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            query_consolidado_diario_delete = "EXEC SP_PROCEDIMIENTO_SQL '" & query_consolidado_diario_delete & "'"
            oRss.DoQuery(query_consolidado_diario_delete)
        Catch ex As Exception

        End Try

        LiberarObjetos(oRss)

        ' The lower account bound (st4) is passed first and the upper bound (st3) second, both
        ' quoted.
        st3 = "'" & GetCuenta_libromayor("ctamayor") & "'"
        st4 = "'" & GetCuenta_libromayor("ctamenor") & "'"

        If Moneda_Diario_local Then
            query_consolidado_diario = " EXEC SBO_SP_LIBRO_DIARIO " & st4 & "," & st3 & "," & desde & "," & hasta & "," & nro_dec & ",'" & st5 & "','" & st6 & "'"
        Else
            query_consolidado_diario = " EXEC SBO_SP_LIBRO_DIARIO " & st4 & "," & st3 & "," & desde & "," & hasta & "," & nro_dec & ",'" & st5 & "','" & st6 & "'"
        End If


        ' The system currency read uses SYSDebit and SYSCredit and keeps every line. The local
        ' read uses Debit and Credit and keeps only lines with a positive amount on either side.
        ' Style 103 formats the date as dd/mm/yyyy.
        If Not Moneda_Diario_local Then
            query_consolidado_diario_imprimir = "Select (CONVERT(VARCHAR(10), a.RefDate, 103)) as fecha , a.Formatcode as Cuenta, a.AcctName as Nombre, Number as Serie, " _
                                                & " a.TransID as Comprobante, " _
                                                & " a.LineMemo as Glosa, " _
                                                & " round(a.SYSDebit," & nro_dec & ") as Débito, round(a.SYSCredit," & nro_dec & ") as Crédito , a.TransType" _
                                                & " from ##TDIARIO a " _
                                                & " INNER JOIN dbo.OJDT b " _
                                                & " ON a.TransId = b.TransId" _
                                                & " order By a.Refdate, a.TransID"

        Else
            query_consolidado_diario_imprimir = "Select (CONVERT(VARCHAR(10), a.RefDate, 103)) as fecha , a.Formatcode as Cuenta, a.AcctName as Nombre, Number as Serie, " _
                                       & " a.TransID as Comprobante, " _
                                                & " a.LineMemo as Glosa, " _
                                                                                 & " round(a.Debit, " & nro_dec & ") as Débito, round(a.Credit, " & nro_dec & ") as Crédito, a.TransType" _
                                                & " from ##TDIARIO a " _
                                                & " INNER JOIN dbo.OJDT b " _
                                                & " ON a.TransId = b.TransId" _
                                                & " WHERE (a.Credit>0 Or a.Debit>0)  " _
                                                & " order By a.Refdate, a.TransID"

        End If

        ACTUALIZAR_TABLA_BRANCH()
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Finally releases the recordset even when the procedure fails. The exception then reaches
        ' the caller before the read and the closing drop.
        Try
            oRss.DoQuery(query_consolidado_diario)
        Finally
            LiberarObjetos(oRss)
        End Try

        ' A failed read is reported, but execution continues so the temporary table is still
        ' dropped.
        Try
            dataset_sap = DoQueryResultDT(query_consolidado_diario_imprimir)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetComprobantes_DIARIO")
        End Try


        query_consolidado_diario_delete = "drop table ##TDIARIO"
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        query_consolidado_diario_delete = "EXEC SP_PROCEDIMIENTO_SQL '" & query_consolidado_diario_delete & "'"
        ' This closing drop has no Try, so an error here propagates to the caller.
        oRss.DoQuery(query_consolidado_diario_delete)
        LiberarObjetos(oRss)

        Return dataset_sap

    End Function

    ''' <summary>
    ''' Same flow as GetComprobantes_DIARIO, with extra columns in the read. It adds the OJDT folio,
    ''' BaseRef, a rut looked up per line, and a Tipo label derived from TransType.
    ''' </summary>
    Public Function GetComprobantes_DIARIO_TIPO(ByVal TipoLibro As String, ByVal desde As String, ByVal hasta As String, ByVal hasta_1 As String, ByVal Moneda_Diario_local As Boolean, ByVal nro_dec As Integer) As DataTable


        Dim query_selection As String
        Dim tabla_consolidada_diario As String
        Dim query_consolidado_diario, query_consolidado_diario_imprimir, query_consolidado_diario_delete, query_cuentas As String
        Dim st1, st2, st3, st4 As String
        Dim vartipo As Object
        Dim carrier As String
        st1 = " ((a.refdate >= " & desde & " and a.refdate <= " & hasta_1 & ") "
        st1 = st1 & " OR  (a.refdate = " & hasta & " and a.TransType <> -3))"
        Dim consultas_sap As New SqlClient.SqlCommand
        Dim dataset_sap As New DataTable

        Dim data_asiento As New SqlClient.SqlDataAdapter

        Dim st5, st6 As String

        st5 = ""
        st6 = ""
        ' Journal code pair for "IF" or "TR"; otherwise empty strings are sent.
        Select Case TipoLibro
            Case "IF"
                st5 = "02CM"
                st6 = "03IF"
            Case "TR"
                st5 = "01TR"
                st6 = "02CM"
        End Select


        ' Clears any leftover ##TDIARIO and ignores errors when the table is absent.
        Try
            query_consolidado_diario_delete = "drop table ##TDIARIO"
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            query_consolidado_diario_delete = "EXEC SP_PROCEDIMIENTO_SQL '" & query_consolidado_diario_delete & "'"
            oRss.DoQuery(query_consolidado_diario_delete)
        Catch ex As Exception

        End Try

        LiberarObjetos(oRss)

        ' Account range bounds for the procedure: lower bound first, upper bound second.
        st3 = "'" & GetCuenta_libromayor("ctamayor") & "'"
        st4 = "'" & GetCuenta_libromayor("ctamenor") & "'"

        If Moneda_Diario_local Then
            query_consolidado_diario = " EXEC SBO_SP_LIBRO_DIARIO " & st4 & "," & st3 & "," & desde & "," & hasta & "," & nro_dec & ",'" & st5 & "','" & st6 & "'"
        Else
            query_consolidado_diario = " EXEC SBO_SP_LIBRO_DIARIO " & st4 & "," & st3 & "," & desde & "," & hasta & "," & nro_dec & ",'" & st5 & "','" & st6 & "'"
        End If

        ' Label appended to the select list: TransType 24 gives 'Ingreso', 46 gives 'Egreso', and
        ' any other type gives 'Traspaso'.
        vartipo = ", Case when a.TransType = 24 then 'Ingreso' " _
            & " WHEN a.TransType = 46 Then 'Egreso'" _
            & " else 'Traspaso' END AS 'Tipo'"

        If Not Moneda_Diario_local Then
            ' For type 24, rut is the partner Lictradnum of the ORCT document whose Docnum equals
            ' the entry's BaseRef. Type 46 does the same through OVPM. Any other type takes the
            ' first non-empty Lictradnum among the JDT1 lines of the same transaction, or '' when
            ' there is none. For 24 and 46, no matching document yields NULL.
            query_consolidado_diario_imprimir = "Select (CONVERT(VARCHAR(10), a.RefDate, 103)) as fecha , a.Formatcode as Cuenta, a.AcctName as Nombre, ISNULL(b.FolioNum,'') as Folio, " _
                                                & " a.TransID as Comprobante, " _
                                                & " a.LineMemo as Glosa, BaseRef," _
                                                & " CASE when a.TransType = 24 THEN  " _
                                                & " (SELECT TOP 1 ISNULL(OC.LicTradNum,'') FROM ORCT OT " _
                                                & " INNER JOIN OCRD OC ON OC.CardCode = OT.CardCode WHERE OT.Docnum = b.BaseRef ) " _
                                                & " WHEN  a.TransType = 46 THEN   " _
                                                & "  (SELECT TOP 1 ISNULL(OC.LicTradNum,'') FROM OVPM OT " _
                                                & " INNER JOIN OCRD OC ON OC.CardCode = OT.CardCode WHERE OT.Docnum = b.BaseRef )        " _
                                                & " Else ISNULL((SELECT TOP 1 c.Lictradnum from JDT1 c WHERE c.TransId = b.TransId     " _
                                                & " And ISNULL(C.LicTradNum,'') <> ''),'') END as rut ," _
                                                & " round(a.SYSDebit," & nro_dec & ") as Débito, round(a.SYSCredit," & nro_dec & ") as Crédito " & vartipo & ", a.TransType" _
                                                & " from ##TDIARIO a " _
                                                & " INNER JOIN dbo.OJDT b " _
                                                & " ON a.TransId = b.TransId" _
                                                & " order By a.Refdate, a.TransID"

        Else
            ' Local currency variant: Debit and Credit amounts, keeping only lines with a positive
            ' amount on either side.
            query_consolidado_diario_imprimir = "Select (CONVERT(VARCHAR(10), a.RefDate, 103)) as fecha , a.Formatcode as Cuenta, a.AcctName as Nombre, ISNULL(b.FolioNum,'') as Folio, " _
                                                & " a.TransID as Comprobante, " _
                                                & " a.LineMemo as Glosa, BaseRef, " _
                                                & " CASE when a.TransType = 24 THEN  " _
                                                & " (SELECT TOP 1 ISNULL(OC.LicTradNum,'') FROM ORCT OT " _
                                                & " INNER JOIN OCRD OC ON OC.CardCode = OT.CardCode WHERE OT.Docnum = b.BaseRef ) " _
                                                & " WHEN  a.TransType = 46 THEN   " _
                                                & "  (SELECT TOP 1 ISNULL(OC.LicTradNum,'') FROM OVPM OT " _
                                                & " INNER JOIN OCRD OC ON OC.CardCode = OT.CardCode WHERE OT.Docnum = b.BaseRef )        " _
                                                & " Else ISNULL((SELECT TOP 1 c.Lictradnum from JDT1 c WHERE c.TransId = b.TransId     " _
                                                & " And ISNULL(C.LicTradNum,'') <> ''),'') END as rut ," _
                                                & " round(a.Debit, " & nro_dec & ") as Débito, round(a.Credit, " & nro_dec & ") as Crédito" & vartipo & ", a.TransType" _
                                                & " from ##TDIARIO a " _
                                                & " INNER JOIN dbo.OJDT b " _
                                                & " ON a.TransId = b.TransId" _
                                                & " WHERE (a.Credit>0 Or a.Debit>0)  " _
                                                & " order By a.Refdate, a.TransID"

        End If

        ACTUALIZAR_TABLA_BRANCH()
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Here the procedure call has no Try, so a failure propagates to the caller before the
        ' read and the closing drop.
        oRss.DoQuery(query_consolidado_diario)
        LiberarObjetos(oRss)

        Try
            ' A failed read shows the message, and the table is still dropped afterwards.
            dataset_sap = DoQueryResultDT(query_consolidado_diario_imprimir)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetComprobantes_DIARIO")
        End Try


        ' Drops ##TDIARIO after the read; this drop is not wrapped in a Try.
        query_consolidado_diario_delete = "drop table ##TDIARIO"
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        query_consolidado_diario_delete = "EXEC SP_PROCEDIMIENTO_SQL '" & query_consolidado_diario_delete & "'"
        oRss.DoQuery(query_consolidado_diario_delete)
        LiberarObjetos(oRss)

        Return dataset_sap

    End Function

End Class
