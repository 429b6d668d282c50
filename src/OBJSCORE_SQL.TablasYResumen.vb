Imports System.Text.RegularExpressions

Partial Public Class OBJSCORE_SQL

    ''' <summary>
    ''' tabla is inserted as given, so it may be bracketed or schema-qualified, and a non-empty
    ''' condicion follows WHERE. On error the message is shown and an empty table is returned.
    ''' </summary>
    Public Function GetUnaTabla(ByVal tabla As String, ByVal condicion As String) As System.Data.DataTable
        Dim str As String
        Dim oDT As New System.Data.DataTable
        If condicion = "" Then
            str = "select * from " & tabla & ""
        Else
            str = "select * from " & tabla & " where " & condicion
        End If
        Try
            oDT = DoQueryResultDT(str)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetUnaTabla")
        End Try
        Return oDT
    End Function

    ''' <summary>
    ''' Looks up by tax number when CardCode is empty, otherwise by card code, with the CardType
    ''' filter in both cases. Only the first returned row is read, so partners sharing a Lictradnum
    ''' yield whichever comes first. Any error returns "".
    ''' </summary>
    Public Function GetBPName(ByVal CardType As String, ByVal CardCode As String, ByVal Lictradnum As String) As String
        Dim str As String
        Dim strname As String
        If CardCode = "" Then
            strname = "Select CardName FROM OCRD WHERE Lictradnum = '" & Replace(Lictradnum, "'", "''") & "' and Cardtype = '" & Replace(CardType, "'", "''") & "'"
        Else
            strname = "Select CardName FROM OCRD WHERE Cardcode = '" & Replace(CardCode, "'", "''") & "' and Cardtype = '" & Replace(CardType, "'", "''") & "'"
        End If

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strname)

            str = oRss.Fields.Item("CardName").Value
            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            Consultas.LiberarObjetos(oRss)
            str = ""
        End Try
        Return str
    End Function

    ''' <summary>
    ''' Returns LicTradNum from the first row for the given card code and type, or "" when the query
    ''' raises an error.
    ''' </summary>
    Public Function GetBPRUT(ByVal CardType As String, ByVal CardCode As String) As String
        Dim str As String
        Dim str1 As String
        str1 = "Select LicTradNum FROM OCRD WHERE Cardcode = '" & Replace(CardCode, "'", "''") & "' and Cardtype = '" & Replace(CardType, "'", "''") & "'"
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str1)
            str = oRss.Fields.Item("LicTradNum").Value
            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            str = ""
            Consultas.LiberarObjetos(oRss)
        End Try
        Return str
    End Function

    ''' <summary>
    ''' The DROP runs through SP_PROCEDIMIENTO_SQL with the table name placed inside the quoted
    ''' argument without doubling, so the name must contain no apostrophe. Returns 1 on success, and
    ''' -1 after showing the error.
    ''' </summary>
    Public Function DropTabla(ByVal tabla As String) As Integer
        Dim strsql As String
        strsql = "DROP TABLE " & tabla
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            strsql = "EXEC SP_PROCEDIMIENTO_SQL '" & strsql & "'"
            oRss.DoQuery(strsql)
            Consultas.LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Consultas.LiberarObjetos(oRss)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 without touching the database.
    ''' </summary>
    Public Function Drop_Temporary_Table(ByVal tabla As String) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Runs any SQL text and returns its rows. Errors are shown with the suffix " DoQueryDATA", and
    ''' an empty table is returned.
    ''' </summary>
    Public Function DoQueryDATA(ByVal str As String) As System.Data.DataTable
        Dim oDT As New System.Data.DataTable

        Try
            oDT = DoQueryResultDT(str)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " DoQueryDATA")
        End Try
        Return oDT
    End Function

    ''' <summary>
    ''' The query must return a column named Numero, and its first-row value is read into a Long.
    ''' That value is narrowed to Integer at the Return, which lies outside the Try, so a value
    ''' beyond Integer range raises OverflowException to the caller. Any query error returns 0, the
    ''' same as a genuine zero.
    ''' </summary>
    Public Function DoQueryValor(ByVal str As String) As Integer
        Dim resultado As Long
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str)

            resultado = oRss.Fields.Item("Numero").Value
            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            Consultas.LiberarObjetos(oRss)
            Return 0
        End Try
        Return resultado

    End Function

    ''' <summary>
    ''' Returns the fixed value 9000000 whatever condicion holds, without querying the server.
    ''' </summary>
    Public Function GetVersion_SQL(ByVal condicion As String) As Integer
        Dim Num_sql As Integer
        Num_sql = 9000000
        Return (Num_sql)
    End Function

    ''' <summary>
    ''' The result comes from the fixed literal, not from the server: Mid keeps its first four
    ''' characters, "13.0".
    ''' </summary>
    Public Function GetVersion_SQL_2000(ByVal condicion As String) As String
        Dim str As String = "SELECT SERVERPROPERTY('productversion') as version_sql"
        Dim Version As String

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Version = "13.0.4001.0"
        Consultas.LiberarObjetos(oRss)

        Return Mid(Version, 1, 4)
    End Function

    ''' <summary>
    ''' Returns the character length of the largest Series value in NNM1, so a maximum of 153 gives
    ''' 3. There is no Try, so query errors reach the caller.
    ''' </summary>
    Public Function GetLargo_serie(ByVal condicion As String) As Integer
        Dim Str As String = "select LEN(max(series)) AS LARGO from NNM1"
        Dim Num_sql As Integer

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(Str)
        Num_sql = oRss.Fields.Item("LARGO").Value
        Consultas.LiberarObjetos(oRss)

        Return (Num_sql)

    End Function

    Public Function verifica_zcon1() As Integer
        Dim Str As String = "select count(*) AS A from dbo.[@ZCON1]"
        Dim Num_sql As Integer

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(Str)
        Num_sql = oRss.Fields.Item("A").Value
        Consultas.LiberarObjetos(oRss)

        Return (Num_sql)

    End Function

    ''' <summary>
    ''' Each tax code is turned into a column expression of the book tables and summed per rut.
    ''' Sales rows come from LIBRO_VENTAS and purchase rows from libro_compras, joined by UNION ALL.
    ''' A rut present in both books therefore appears as two rows, not one merged row.
    ''' </summary>
    Public Function GetResumenVentasCompras(ByVal IDF As String, _
                                            ByVal IDFret As String, _
                                            ByVal ICF As String, _
                                            ByVal ICFret As String, _
                                            ByVal tipofecha As String, _
                                            ByVal desde As String, _
                                            ByVal hasta As String, _
                                            ByVal condicion As String) As System.Data.DataTable

        Dim str As String
        Dim oDT As New System.Data.DataTable
        Dim strdocVent As String
        Dim strdocCom As String
        Dim strDocVentRet As String
        Dim strDocComRet As String
        ' Imprime_decimales decides whether IVA amounts are rounded to 0 or 2 decimals in both
        ' halves of the query.
        Dim decimales As Boolean = Imprime_decimales()

        If IDF <> "" Then


            ' The tax code's U_lname names the book column to sum, and a blank or missing U_lname
            ' falls back to the code itself. So IDF "X" with U_lname "IVA_DF" sums IVA_DF, and
            ' with no matching row sums X. The same mapping is repeated below for ICF, IDFret and
            ' ICFret.
            oDT = GetTaxCode(IDF)
            If oDT.Rows.Count <> 0 AndAlso Trim(oDT.Rows(0).Item("U_lname").ToString) <> "" Then
                strdocVent = Trim(oDT.Rows(0).Item("U_lname").ToString)
            Else
                strdocVent = IDF
            End If
            oDT.Clear()
        Else

            ' An empty IDF leaves nothing inside the ROUND(sum( )) below, so IDF and ICF must be
            ' supplied for the query to parse. Empty retention codes instead produce constant 0
            ' columns.
            strdocVent = ""
        End If

        If ICF <> "" Then


            oDT = GetTaxCode(ICF)
            If oDT.Rows.Count <> 0 AndAlso Trim(oDT.Rows(0).Item("U_lname").ToString) <> "" Then
                strdocCom = Trim(oDT.Rows(0).Item("U_lname").ToString)
            Else
                strdocCom = ICF
            End If
            oDT.Clear()
        Else

            strdocCom = ""
        End If

        If IDFret <> "" Then


            oDT = GetTaxCode(IDFret)
            If oDT.Rows.Count <> 0 AndAlso Trim(oDT.Rows(0).Item("U_lname").ToString) <> "" Then
                strDocVentRet = Trim(oDT.Rows(0).Item("U_lname").ToString)
            Else
                strDocVentRet = IDFret
            End If
            oDT.Clear()
        Else

            strDocVentRet = ""
        End If

        If ICFret <> "" Then


            oDT = GetTaxCode(ICFret)
            If oDT.Rows.Count <> 0 AndAlso Trim(oDT.Rows(0).Item("U_lname").ToString) <> "" Then
                strDocComRet = Trim(oDT.Rows(0).Item("U_lname").ToString)
            Else
                strDocComRet = ICFret
            End If
            oDT.Clear()
        Else

            strDocComRet = ""
        End If

        str = ""

        ' The rut is normalized by removing dots, prefixing nine zeros and keeping the right 12
        ' characters. "1.234.567-8" becomes "1234567-8", then "0000000001234567-8", then
        ' "0001234567-8", so the final ORDER BY compares equal-length text.
        str = str & "Select  RIGHT('000000000' + replace(rut,'.',space(0)),12) as rut, ROUND(sum(" & strdocVent
        If decimales = False Then
            str = str & "),0) AS IVA_Ventas, 0 as IVA_Compras"
        Else
            str = str & "),2) AS IVA_Ventas, 0 as IVA_Compras"
        End If

        If strDocVentRet <> "" Then
            str = str & ", SUM(" & strDocVentRet & ") AS Retencion_Ventas"
        Else
            str = str & ", 0 AS Retencion_Ventas"
        End If

        If strDocComRet <> "" Then
            str = str & ", 0 AS retencion_Compras"
        Else
            str = str & ", 0 AS retencion_Compras"
        End If


        str = str & " FROM LIBRO_VENTAS where "
        ' desde and hasta are inserted unquoted, so they must arrive as SQL date literals.
        ' tipofecha "E" filters on FECHA; any other value filters on FECHACON.
        If tipofecha = "E" Then
            str = str & "FECHA between " & desde & " and " & hasta
        Else
            str = str & "FECHACON between " & desde & " and " & hasta
        End If

        ' The purchase half must list columns in the same order and number as the sales half,
        ' because UNION ALL matches them by position.
        str = str & " group by rut UNION ALL SELECT  RIGHT('000000000' + replace(rut,'.',space(0)),12), 0 as IVA_Ventas,"
        If decimales = False Then
            str = str & "ROUND(sum(" & strdocCom & "),0) AS IVA_Compras"
        Else
            str = str & "ROUND(sum(" & strdocCom & "),2) AS IVA_Compras"
        End If

        If strDocVentRet <> "" Then
            str = str & ", 0 as Retencion_Ventas"
        Else
            str = str & ", 0 as Retencion_Ventas"
        End If

        If strDocComRet <> "" Then
            str = str & ", sum(" & strDocComRet & ") as Retencion_Compras"
        Else
            str = str & ", 0  as Retencion_Compras "
        End If

        str = str & " From libro_compras  where "
        If tipofecha = "E" Then
            ' The ORDER BY after the second SELECT sorts the whole union by the normalized rut.
            str = str & "FECHA between " & desde & " and " & hasta & " group by rut ORDER BY RUT"
        Else
            str = str & "FECHACON between " & desde & " and " & hasta & " group by rut ORDER BY RUT"

        End If

        Dim _DT As New System.Data.DataTable
        Try
            _DT = DoQueryResultDT(str)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetResumenVentasCompras")
        End Try
        Return _DT

    End Function

    ''' <summary>
    ''' Builds a per-rut summary in the session temp table #T1. str1 creates it from sales, str2 to
    ''' str4 append purchases and credit notes, str5 aggregates, and str6 drops it. Every step goes
    ''' through the same diCnn connection, because #T1 exists only in that session.
    ''' </summary>
    Public Function GetResumenVentasCompras2006(ByVal IDF As String, _
                                                ByVal IDFret As String, _
                                                ByVal ICF As String, _
                                                ByVal ICFret As String, _
                                                ByVal tipofecha As String, _
                                                ByVal desde As String, _
                                                ByVal hasta As String, _
                                                ByVal condicion As String, _
                                                ByVal FECHA As String) As System.Data.DataTable

        Dim str As String
        Dim oDT As New System.Data.DataTable
        Dim strdocVent As String
        Dim strdocCom As String
        Dim strDocVentRet As String
        Dim strDocComRet As String
        Dim sqlComm As New System.Data.SqlClient.SqlCommand
        ' Rows whose CLASIF equals the null indicator are excluded. Each filter also keeps CLASIF
        ' IS NULL explicitly, because a <> comparison with NULL is never true.
        Dim Imprime_Indicador_nulos As Boolean = Imprime_Indicador()
        Dim decimales As Boolean = Imprime_decimales()
        Dim Indicador_vacio As String = GetINdicadorNulo()

        If IDF <> "" Then


            oDT = GetTaxCode(IDF)
            If oDT.Rows.Count <> 0 AndAlso Trim(oDT.Rows(0).Item("U_lname").ToString) <> "" Then
                strdocVent = Trim(oDT.Rows(0).Item("U_lname").ToString)
            Else
                strdocVent = IDF
            End If
            oDT.Clear()
        Else

            strdocVent = ""
        End If

        If ICF <> "" Then


            oDT = GetTaxCode(ICF)
            If oDT.Rows.Count <> 0 AndAlso Trim(oDT.Rows(0).Item("U_lname").ToString) <> "" Then
                strdocCom = Trim(oDT.Rows(0).Item("U_lname").ToString)
            Else
                strdocCom = ICF
            End If
            oDT.Clear()
        Else

            strdocCom = ""
        End If

        If IDFret <> "" Then


            oDT = GetTaxCode(IDFret)
            If oDT.Rows.Count <> 0 AndAlso Trim(oDT.Rows(0).Item("U_lname").ToString) <> "" Then
                strDocVentRet = Trim(oDT.Rows(0).Item("U_lname").ToString)
            Else
                strDocVentRet = IDFret
            End If
            oDT.Clear()
        Else

            strDocVentRet = ""
        End If

        If ICFret <> "" Then


            oDT = GetTaxCode(ICFret)
            If oDT.Rows.Count <> 0 AndAlso Trim(oDT.Rows(0).Item("U_lname").ToString) <> "" Then
                strDocComRet = Trim(oDT.Rows(0).Item("U_lname").ToString)
            Else
                strDocComRet = ICFret
            End If
            oDT.Clear()
        Else

            strDocComRet = ""
        End If

        str = ""


        ' SELECT INTO fixes the column types of #T1, which is why amounts are cast to
        ' DECIMAL(18,0) or DECIMAL(18,2) here. Later INSERTs of plain 0 or sums are converted into
        ' these types, so this statement must run first.
        Dim str1 As String = "Select  RIGHT('000000000' + replace(rut,'.',space(0)),12) as rut, COUNT(*) as DocVentas,0 as DocCompras, CONVERT(DECIMAL(18," & If(decimales, "2", "0") & "),ROUND(sum(" & strdocVent & ""
        If decimales = False Then
            str1 = str1 & "),0)) AS IVA_Ventas, CONVERT(DECIMAL(18,0),0) as IVA_Compras"
        Else
            str1 = str1 & "),2)) AS IVA_Ventas, CONVERT(DECIMAL(18,2),0) as IVA_Compras"
        End If

        If strDocVentRet <> "" Then
            str1 = str1 & ",CONVERT(DECIMAL(18,0),SUM(" & strDocVentRet & ")) AS Retencion_Ventas"
        Else
            str1 = str1 & ",CONVERT(DECIMAL(18,0),0) AS Retencion_Ventas"
        End If

        If strDocComRet <> "" Then
            str1 = str1 & ",CONVERT(DECIMAL(18,0),0) AS retencion_Compras"
        Else
            str1 = str1 & ",CONVERT(DECIMAL(18,0),0) AS retencion_Compras"
        End If

        str1 = str1 & ",CONVERT(DECIMAL(18," & If(decimales, "2", "0") & "),0) AS CreditoVentas,CONVERT(DECIMAL(18,0),0) As DocCreditoVtas,CONVERT(DECIMAL(18," & If(decimales, "2", "0") & "),0) as CreditoCompras,CONVERT(DECIMAL(18,0),0) As DocCreditoCompras  INTO #T1 FROM LIBRO_VENTAS  WHERE "
        ' A sales document counts only with non-zero IVA, a folio, and Tipo other than 2, 6 or 7.
        ' Tipo 2 rows are taken separately by str3 as credits.
        If tipofecha = "E" Then
            str1 = str1 & " IVA <> 0 AND FECHA between " & desde & " and " & hasta & " and FOLIO IS NOT NULL  " & _
                       " AND (CLASIF IS NULL OR CLASIF <> '" & Indicador_vacio & "' ) AND (Tipo <> '2' AND TIPO <> '6' AND TIPO <> '7') "
        Else
            str1 = str1 & " IVA <> 0 AND FECHACON between " & desde & " and " & hasta & " and FOLIO IS NOT NULL AND (CLASIF IS NULL OR CLASIF <> '" & Indicador_vacio & "' ) AND (Tipo <> '2' AND TIPO <> '6' AND TIPO <> '7')   "
        End If
        str1 = str1 & " group by rut"


        ' INSERT #T1 without a column list relies on the eleven values appearing in the same order
        ' as the columns created by str1.
        Dim str2 As String = " INSERT #T1 SELECT RIGHT('000000000' + replace(rut,'.',space(0)),12),0 as DocVentas,COUNT(*) as DocCompras, 0 as IVA_Ventas,"
        If decimales = False Then
            str2 = str2 & "ROUND(sum(" & strdocCom & "),0) AS IVA_Compras"
        Else
            str2 = str2 & "ROUND(sum(" & strdocCom & "),2) AS IVA_Compras"
        End If

        If strDocVentRet <> "" Then
            str2 = str2 & ", 0 as Retencion_Ventas"
        Else
            str2 = str2 & ", 0 as Retencion_Ventas"
        End If

        If strDocComRet <> "" Then
            str2 = str2 & ", sum(" & strDocComRet & ") as Retencion_Compras"
        Else
            str2 = str2 & ", 0  as Retencion_Compras "
        End If

        str2 = str2 & ", 0 AS CreditoVentas,0 As DocCreditoVtas,0 as CreditoCompras,0 As DocCreditoCompras From libro_compras  where "
        If tipofecha = "E" Then
            str2 = str2 & "(  IVA <> 0 AND FECHA between " & desde & " and " & hasta & "  and ( CLASIF <> '" & Indicador_vacio & "' or CLASIF IS NULL)  AND (TIPO <> '2'))"
        Else

            ' In accounting-date mode, a purchase counts in either of two cases. In the first,
            ' FECHACON is in range and FECHA is on or after desde. In the second, FECHA is in
            ' range and FECHACON is later than the FECHA argument. The IVA <> 0 test applies only
            ' to the first case.
            str2 = str2 & "( IVA <> 0 AND FECHACON between " & desde & " and " & hasta & " and (CLASIF <> '" & Indicador_vacio & "' or CLASIF IS NULL) AND (TIPO <> '2') AND FECHA >= " & desde & " ) or (( FECHA BETWEEN " & desde & "  AND " & hasta & " AND FECHACON > " & FECHA & ") and (CLASIF <> '" & Indicador_vacio & "' or CLASIF IS NULL) AND (TIPO <> '2'))"
        End If
        str2 = str2 & " group by rut "


        Dim str3 As String = " INSERT #T1 SELECT RIGHT('000000000' + replace(rut,'.',space(0)),12), 0 as DocVentas, 0 as DocCompras, 0 as IVA_Ventas, 0 AS IVA_Compras, 0 as Retencion_Ventas, 0 as Retencion_Compras ,"
        If decimales = False Then
            ' Credit notes are negated so that the final SUM offsets them. For example, credit
            ' notes totalling 1500 for a rut store -1500 in CreditoVentas.
            str3 = str3 & "ROUND(sum(" & strdocVent & "),0) * -1 AS CreditoVentas"
        Else
            str3 = str3 & "ROUND(sum(" & strdocVent & "),2) * -1 AS CreditoVentas"
        End If


        str3 = str3 & ", Count (*) As DocCreditoVtas,0 as CreditoCompras,0 As DocCreditoCompras From Libro_Ventas WHERE tipo = '2' AND "
        If tipofecha = "E" Then
            str3 = str3 & " IVA <> 0 AND ( FECHA between " & desde & " and " & hasta & "  and FOLIO IS NOT NULL AND (CLASIF IS NULL OR CLASIF <> '" & Indicador_vacio & "'))  "
        Else
            str3 = str3 & " IVA <> 0 AND ( FECHACON between " & desde & " and " & hasta & "  and FOLIO IS NOT NULL AND (CLASIF IS NULL OR CLASIF <> '" & Indicador_vacio & "')) "
        End If
        str3 = str3 & " group by rut "


        Dim str4 As String = " INSERT #T1 SELECT RIGHT('000000000' + replace(rut,'.',space(0)),12), 0 as DocVentas, 0 as DocCompras, 0 as IVA_Ventas, 0 AS IVA_Compras, 0 as Retencion_Ventas, 0 as Retencion_Compras , 0 AS CreditoVentas, 0 As DocCreditoVtas,"
        If decimales = False Then
            str4 = str4 & "ROUND(sum(" & strdocCom & "),0) * -1 AS CreditoCompras"
        Else
            str4 = str4 & "ROUND(sum(" & strdocCom & "),2) * -1 AS CreditoCompras"
        End If
        str4 = str4 & ", count(*) As DocCreditoCompras From libro_Compras WHERE ( tipo = '2' AND "
        If tipofecha = "E" Then
            str4 = str4 & " IVA <> 0 AND  FECHA between " & desde & " and " & hasta & " and (CLASIF <> '" & Indicador_vacio & "' or CLASIF IS NULL)) "
        Else
            ' AND binds tighter than OR, so the trailing CLASIF test attaches only to the second
            ' group, while the first group already carries its own. Only the first group requires
            ' IVA <> 0.
            str4 = str4 & " IVA <> 0 AND FECHACON between " & desde & " and " & hasta & " and (CLASIF <> '" & Indicador_vacio & "' or CLASIF IS NULL) AND FECHA >= " & desde & " )  OR ( tipo = '2' AND FECHA BETWEEN " & desde & "  AND " & hasta & " AND FECHACON > " & FECHA & ") and (CLASIF <> '" & Indicador_vacio & "' or CLASIF IS NULL)"
        End If

        str4 = str4 & " group by rut  "


        ' Sums the rows from all four inserts into one row per rut. HAVING drops ruts whose IVA
        ' and credit totals are all zero, so a rut with only retentions is left out.
        Dim str5 As String = "select top 100 percent  rut, SUM(DocVentas) AS Docventas, SUM(DocCompras) as Doccompras, SUM(IVA_Ventas) as Iva_Ventas, SUM(IVA_Compras) as Iva_Compras, SUM(Retencion_Ventas)as Retencion_Ventas, SUM(retencion_Compras) as Retencion_Compras, SUM(CreditoVentas)as CreditoVentas, SUM(DocCreditoVtas)as DocCreditoVtas, SUM(CreditoCompras) as CreditoCompras, SUM(DocCreditoCompras) as DocCreditoCompras from #T1 "

        str5 = str5 & " group by rut HAVING SUM(IVA_Ventas) <> 0 OR SUM(IVA_Compras) <> 0 OR SUM(CreditoVentas) <> 0 OR SUM(CreditoCompras) <> 0  "

        str5 = str5 & " order by rut"


        Dim str6 As String = " DROP TABLE #T1 "

        Try

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str1)
            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str2)
            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str3)
            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str4)
            Consultas.LiberarObjetos(oRss)

            Dim oDT_1 As New System.Data.DataTable
            oDT_1 = DoQueryResultDT(str5)


            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The DROP is routed through SP_PROCEDIMIENTO_SQL, as in DropTabla. The str5 result is
            ' already in oDT_1 before #T1 is removed.
            str6 = "EXEC SP_PROCEDIMIENTO_SQL '" & str6 & "'"
            oRss.DoQuery(str6)
            Consultas.LiberarObjetos(oRss)

            Return oDT_1

        Catch ex As Exception
            ' After the error is shown, #T1 is dropped so that the next call's SELECT INTO does
            ' not fail on an existing table in the same session. A failure here, such as #T1 never
            ' having been created, is swallowed, and an empty table is returned.
            MessageBox.Show(ex.Message)
            Consultas.LiberarObjetos(oRss)
            Try
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery("EXEC SP_PROCEDIMIENTO_SQL ' DROP TABLE #T1 '")
                Consultas.LiberarObjetos(oRss)
            Catch
                Consultas.LiberarObjetos(oRss)
            End Try
            Return New System.Data.DataTable

        End Try

    End Function

    ''' <summary>
    ''' Lists every purchase-book row in the date range that is not marked with the null indicator.
    ''' Each row gets the SII code mapped from CLASIF for type 'C' (empty when unmapped) and dias,
    ''' the days from FECHA to FechaCon. For example, a document dated on day 3 and booked on day 13
    ''' of one month gives 10.
    ''' </summary>
    Public Function GetCompras3327(ByVal IDF As String, _
                                                ByVal IDFret As String, _
                                                ByVal ICF As String, _
                                                ByVal ICFret As String, _
                                                ByVal tipofecha As String, _
                                                ByVal desde As String, _
                                                ByVal hasta As String, _
                                                ByVal condicion As String, _
                                                ByVal FECHA As String) As System.Data.DataTable

        Dim str As String
        Dim str1 As String = GetINdicadorNulo()

        ' The CLASIF IS NULL branch keeps unclassified rows, which the <> test alone would drop.
        ' ORDER BY 1, 2, 3 sorts by the first three columns of Libro_Compras.
        Dim str2 As String = " select a.*   , isnull(b.u_codsii, '') CodSII , a.FechaCon , DATEDIFF ( day, a.FECHA , a.FechaCon ) dias  from Libro_Compras a left join dbo.[@ZOIDCSII] b on a.CLASIF = b.u_indicador and b.u_tipo = 'C'  where ( a.clasif <> '" & str1 & "' or a.CLASIF IS NULL ) and ( "
        If tipofecha = "E" Then
            str2 = str2 & " a.FECHA between " & desde & " and " & hasta
        Else
            str2 = str2 & " a.FECHACON between " & desde & " and " & hasta
        End If
        str2 = str2 & " ) ORDER BY 1, 2, 3  "

        Dim oDT As New System.Data.DataTable

        Try
            oDT = DoQueryResultDT(str2)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetCompras3327")
        End Try
        Return oDT
    End Function

End Class
