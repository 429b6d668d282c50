Imports System.Data.sqlclient

Partial Public Class OBJSCORE_HANA

    ''' <summary>
    ''' Reads fecha in the layout named by the date format code from GetFormatoFechaSAP(False),
    ''' moves it one day back, and returns it as an ODBC date escape {d'yyyy-mm-dd'}. That is a
    ''' complete SQL literal that can be inserted unquoted, the way GetResumenVentasCompras inserts
    ''' desde and hasta.
    ''' </summary>
    Public Function Getfecha_1(fecha As String) As String
        Dim dateValue As Date
        Dim regionName As String
        Dim dateInfo As System.Globalization.DateTimeFormatInfo

        regionName = System.Globalization.RegionInfo.CurrentRegion.DisplayName
        dateInfo = System.Globalization.DateTimeFormatInfo.CurrentInfo

        Dim formato_fecha As String = GetFormatoFechaSAP(False)
        Dim FormatoSeparador As String = GetFormatoFechaSAP(True)

        Try
            Select Case formato_fecha
                Case "0"
                    ' Each case reads day, month and year from fixed offsets in the text. Here the
                    ' day is at 0, the month at 3 and a two-digit year at 6, and the separator
                    ' characters between them are not checked.
                    dateValue = DateSerial(CInt(fecha.Substring(6, 2)), CInt(fecha.Substring(3, 2)), CInt(fecha.Substring(0, 2)))
                Case "1"
                    dateValue = DateSerial(CInt(fecha.Substring(6, 4)), CInt(fecha.Substring(3, 2)), CInt(fecha.Substring(0, 2)))
                Case "2"
                    dateValue = DateSerial(CInt(fecha.Substring(6, 2)), CInt(fecha.Substring(0, 2)), CInt(fecha.Substring(3, 2)))
                Case "3"
                    dateValue = DateSerial(CInt(fecha.Substring(6, 4)), CInt(fecha.Substring(0, 2)), CInt(fecha.Substring(3, 2)))
                Case "4"
                    ' Year first: four digits at 0, then the month at 5 and the day at 8.
                    dateValue = DateSerial(CInt(fecha.Substring(0, 4)), CInt(fecha.Substring(5, 2)), CInt(fecha.Substring(8, 2)))
                Case "5"
                    ' The day is at 0 and the four-digit year is in the last four characters, with
                    ' the month word between them. The word starts at 3 and is Length minus 8
                    ' long, because day, two separators and year take 8 characters.
                    ' MesPalabraToInteger turns the word into a month number.
                    dateValue = DateSerial(CInt(fecha.Substring(fecha.Length - 4, 4)), MesPalabraToInteger(fecha.Substring(3, fecha.Length - 4 - 4)), CInt(fecha.Substring(0, 2)))
                Case "6"
                    dateValue = DateSerial(CInt(fecha.Substring(0, 2)), CInt(fecha.Substring(3, 2)), CInt(fecha.Substring(6, 2)))
                Case Else
                    ' Any unlisted format code is read like code 1: day, month, then a four-digit
                    ' year.
                    dateValue = DateSerial(CInt(fecha.Substring(6, 4)), CInt(fecha.Substring(3, 2)), CInt(fecha.Substring(0, 2)))
            End Select
            ' The day before the parsed date is returned. For example, the first of a month yields
            ' the last day of the previous month, since AddDays rolls over month and year.
            dateValue = dateValue.AddDays(-1)
        Catch ex As Exception
            ' On a parse error the message is shown and dateValue keeps the Date default, because
            ' the AddDays above is skipped. The literal is still built from that value.
            App.MessageBox("Problemas con la configuración Regional..puede causar problemas en proceso en ejecución", 1, "Ok")
        End Try
        ' Prefixing "00" and taking the right-hand characters pads month and day to two digits;
        ' for example, month 3 gives "003" and then "03". A four-digit year passes through
        ' unchanged.
        Dim ano As String = Right("00" & dateValue.Year, 4)
        Dim mes As String = Right("00" & dateValue.Month, 2)
        Dim dia As String = Right("00" & dateValue.Day, 2)
        Return "{d'" & ano & "-" & mes & "-" & dia & "'}"
    End Function
    Public Function GetCamposTabla(tabla As String, condicion As String) As DataTable
        Dim str_Otabla As String
        ' Single quotes are doubled because the name is compared as a string literal against the
        ' catalog. The @ZNUL1 test below uses the unescaped name.
        Dim tablaSegura As String = Replace(tabla, "'", "''")
        If tabla <> "@ZNUL1" Then
            If condicion = "" Then
                ' For any name other than @ZNUL1, the columns come from SYS.VIEW_COLUMNS in the
                ' BaseHANA schema, so tabla must name a view there. condicion, when given, is raw
                ' SQL joined with AND.
                str_Otabla = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND ""VIEW_NAME"" = '" & tablaSegura & "' ORDER BY ""POSITION"""
            Else
                str_Otabla = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND ""VIEW_NAME"" = '" & tablaSegura & "' AND " & condicion & " ORDER BY ""POSITION"""
            End If

        Else
            If condicion = "" Then
                str_Otabla = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND ""TABLE_NAME"" = '" & tablaSegura & "' ORDER BY ""POSITION"""
                ' For @ZNUL1 the query that runs lists the CUFD AliasID values for TableID,
                ' renamed COLUMN_NAME so callers read the same column as in the view branch, in
                ' FieldID order.
                str_Otabla = "Select  ""AliasID"" AS ""COLUMN_NAME"" FROM """ & BaseHANA & """.CUFD WHERE ""TableID"" = '" & tablaSegura & "'   ORDER BY ""FieldID"" "
            Else
                str_Otabla = "Select ""COLUMN_NAME"" FROM ""SYS"".""COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND ""TABLE_NAME"" = '" & tablaSegura & "' AND " & condicion & " ORDER BY ""POSITION"""
                str_Otabla = "Select  ""AliasID"" AS ""COLUMN_NAME"" FROM """ & BaseHANA & """.CUFD WHERE ""TableID"" = '" & tablaSegura & "'  AND " & condicion & "  ORDER BY ""FieldID"" "
            End If
        End If


        Dim dt_Tabla As New DataTable
        Try
            dt_Tabla = DoQueryResultDT(str_Otabla)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetCamposTabla")
        End Try

        Return dt_Tabla
    End Function
    Public Function GetUnaTabla(tabla As String, condicion As String) As DataTable
        Dim strSQL As String
        ' Double quotes in the name are doubled so it stays one quoted identifier. Because it is
        ' quoted, it must match the table name exactly, case included.
        Dim tablaId As String = Replace(tabla, """", """""")
        If condicion = "" Then
            strSQL = "SELECT * FROM """ & BaseHANA & """.""" & tablaId & """"
        Else
            strSQL = "SELECT * FROM """ & BaseHANA & """.""" & tablaId & """ WHERE " & condicion
        End If
        Dim dt_Tabla As New DataTable
        Try
            dt_Tabla = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetUnaTabla")
        End Try

        Return dt_Tabla
    End Function
    Public Function GetBPName(CardType As String, CardCode As String, Lictradnum As String) As String
        Dim CardName As String
        Dim strSQL As String

        ' With an empty CardCode, the partner is found by LicTradNum and CardType instead of by
        ' CardCode.
        If CardCode = "" Then
            strSQL = "SELECT ""CardName"" FROM """ & BaseHANA & """.""OCRD"" " &
"WHERE ""LicTradNum"" = '" & Replace(Lictradnum, "'", "''") & "' AND ""CardType"" = '" & Replace(CardType, "'", "''") & "'"
        Else
            strSQL = "SELECT ""CardName"" FROM """ & BaseHANA & """.""OCRD"" " &
"WHERE ""CardCode"" = '" & Replace(CardCode, "'", "''") & "' AND ""CardType"" = '" & Replace(CardType, "'", "''") & "'"
        End If


        ' oRss is not assigned here, so the query runs on whatever recordset the shared field
        ' holds. Any failure, including the field being Nothing, gives String.Empty.
        Try
            oRss.DoQuery(strSQL)
            ' Only the first row is read, so when several cards of that type share a LicTradNum,
            ' the first one returned names the result.
            CardName = oRss.Fields.Item("CardName").Value
            LiberarObjetos(oRss)
        Catch ex As Exception
            CardName = String.Empty
        End Try

        Return CardName
    End Function
    Public Function GetBPRUT(CardType As String, CardCode As String) As String
        Dim LicTradNum As String
        Dim strSQL As String

        strSQL = "SELECT ""LicTradNum"" FROM """ & BaseHANA & """.""OCRD"" " &
"WHERE ""CardCode"" = '" & Replace(CardCode, "'", "''") & "' AND ""CardType"" = '" & Replace(CardType, "'", "''") & "'"

        ' Like GetBPName, this runs on the recordset already held in oRss, and any failure gives
        ' String.Empty.
        Try
            oRss.DoQuery(strSQL)
            LicTradNum = oRss.Fields.Item("LicTradNum").Value
            LiberarObjetos(oRss)
        Catch ex As Exception
            LicTradNum = String.Empty
        End Try

        Return LicTradNum
    End Function
    Public Function DropTabla(tabla As String) As Integer
        Dim strSQL As String

        strSQL = "DROP TABLE """ & BaseHANA & """.""" & Replace(tabla, """", """""") & """"
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' The DROP text is sent as a string argument of SP_PROCEDIMIENTO_HANA, so its single
            ' quotes are doubled to keep it one literal. The method returns 0 when the call runs
            ' and -1 after showing the error.
            strSQL = "CALL SP_PROCEDIMIENTO_HANA ('" & Replace(strSQL, "'", "''") & "')"
            oRss.DoQuery(strSQL)

            LiberarObjetos(oRss)

        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return -1
        End Try

        Return 0
    End Function
    Public Function Drop_Temporary_Table(tabla As String) As Integer
        Dim strSQL As String

        ' Passes the table name and the schema to EXISTSTABLE in BaseHANA. No row of the call is
        ' read: the result is 0 when the call runs and -1 after the message.
        strSQL = "call """ & BaseHANA & """.EXISTSTABLE('" & Replace(tabla, "'", "''") & "','" & BaseHANA & "')"
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strSQL)
            LiberarObjetos(oRss)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return -1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Runs caller-supplied SQL as given. A failure shows a message and yields an empty DataTable.
    ''' </summary>
    Public Function DoQueryDATA(str As String) As DataTable
        Dim dt_data As New DataTable
        Try
            dt_data = DoQueryResultDT(str)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " DoQueryDATA")
        End Try
        Return dt_data
    End Function
    ''' <summary>
    ''' The query must return a column aliased Numero, and its first-row value is returned. Any
    ''' failure returns 0, the same as a real zero.
    ''' </summary>
    Public Function DoQueryValor(str As String) As Integer
        Dim Resp As Long


        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str)
            Resp = oRss.Fields.Item("Numero").Value
            LiberarObjetos(oRss)
        Catch ex As Exception
            LiberarObjetos(oRss)
            Resp = 0
            Exit Function
        End Try

        ' Resp is a Long returned as Integer, so a value outside the Integer range raises
        ' OverflowException here, outside the Try.
        Return Resp

    End Function
    Public Function GetVersion_SQL(condicion As String) As Integer
        'Versión SQL instalada.
        '900000.0000
        '800000.0000
        Return 900000
    End Function
    Public Function GetVersion_SQL_2000(condicion As String) As String
        'Versión SQL instalada.
        '900000.0000
        '800000.0000
        Return "10.00"

    End Function
    ''' <summary>
    ''' condicion is not used. Returns the length of the largest Series in NNM1; for example, a
    ''' largest series of 245 gives 3. There is no Try, so a failed query reaches the caller.
    ''' </summary>
    Public Function GetLargo_serie(condicion As String) As Integer
        Dim strSQL As String = String.Empty
        strSQL = "SELECT LENGTH(MAX(""Series"")) AS ""LARGO"" FROM """ & BaseHANA & """.""NNM1"""
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strSQL)
        Dim Respuesta As Integer = oRss.Fields.Item("LARGO").Value
        LiberarObjetos(oRss)
        Return Respuesta
    End Function
    Public Function verifica_zcon1() As Integer
        Dim strSQL As String
        strSQL = "SELECT COUNT(*) AS ""A"" FROM """ & BaseHANA & """.""@ZCON1"""
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strSQL)
        Dim valor As Integer = oRss.Fields.Item("A").Value
        LiberarObjetos(oRss)
        Return valor
    End Function
    Public Function GetResumenVentasCompras(IDF As String, IDFret As String, ICF As String, ICFret As String, tipofecha As String,
                          desde As String, hasta As String, condicion As String) As DataTable

        Dim strSQL As String
        Dim dtDatos As New DataTable
        Dim campoIDF, campoICF, campoIDFret, campoICFret As String
        Dim decimales As Boolean
        ' Totals are rounded to 0 decimals when Imprime_decimales is False and to 2 otherwise.
        ' Retention sums are not rounded.
        decimales = Imprime_decimales()
        If IDF <> "" Then
            dtDatos = GetTaxCode(IDF)
            If dtDatos.Rows.Count <> 0 AndAlso Trim(dtDatos.Rows(0)("U_lname").ToString()) <> "" Then
                campoIDF = Trim(dtDatos.Rows(0)("U_lname").ToString())
            Else
                campoIDF = IDF.ToUpper
            End If
            dtDatos.Clear()
        Else
            campoIDF = ""
        End If

        If ICF <> "" Then

            dtDatos = GetTaxCode(ICF)
            If dtDatos.Rows.Count <> 0 AndAlso Trim(dtDatos.Rows(0)("U_lname").ToString()) <> "" Then
                campoICF = Trim(dtDatos.Rows(0)("U_lname").ToString())
            Else
                campoICF = ICF.ToUpper()
            End If
            dtDatos.Clear()

        Else
            campoICF = ""
        End If
        If IDFret <> "" Then

            dtDatos = GetTaxCode(IDFret)
            If dtDatos.Rows.Count <> 0 AndAlso Trim(dtDatos.Rows(0)("U_lname").ToString()) <> "" Then
                campoIDFret = Trim(dtDatos.Rows(0)("U_lname").ToString())
            Else
                campoIDFret = IDFret.ToUpper()
            End If
            dtDatos.Clear()

        Else
            campoIDFret = ""
        End If
        If ICFret <> "" Then

            dtDatos = GetTaxCode(ICFret)
            If dtDatos.Rows.Count <> 0 AndAlso Trim(dtDatos.Rows(0)("U_lname").ToString()) <> "" Then
                campoICFret = Trim(dtDatos.Rows(0)("U_lname").ToString())
            Else
                campoICFret = ICFret.ToUpper()
            End If
            dtDatos.Clear()

        Else
            campoICFret = ""
        End If
        strSQL = ""
        ' The RUT has its dots removed, nine zeros prefixed, and the last 12 characters kept. For
        ' example, 1.234.567-8 becomes 0001234567-8, so RUTs compare as equal-length text.
        strSQL = strSQL & "SELECT RIGHT('000000000' || REPLACE(""RUT"",'.',''),12) AS ""RUT"", ROUND(SUM(" & campoIDF
        If Not decimales Then
            strSQL = strSQL & "),0) AS IVA_Ventas, 0 AS IVA_Compras"
        Else
            strSQL = strSQL & "),2) AS IVA_Ventas, 0 AS IVA_Compras"
        End If

        ' An empty retention code puts 0 in that column instead of a SUM.
        If campoIDFret <> "" Then
            strSQL = strSQL & ", SUM(" & campoIDFret & ") AS Retencion_Ventas"
        Else
            strSQL = strSQL & ", 0 AS Retencion_Ventas"

        End If
        ' The sales half emits 0 for purchase retention in either branch, and the purchase half
        ' emits 0 for sales retention. This gives both halves of the UNION ALL the same five
        ' columns.
        If campoICFret <> "" Then

            strSQL = strSQL & ", 0 AS retencion_Compras"

        Else
            strSQL = strSQL & ", 0 AS retencion_Compras"
        End If
        strSQL = strSQL & " FROM """ & BaseHANA & """.""LIBRO_VENTAS"" WHERE "
        ' tipofecha E filters on FECHA and any other value filters on FECHACON. desde and hasta
        ' are inserted unquoted, and BETWEEN includes both ends.
        If tipofecha = "E" Then
            strSQL = strSQL & """FECHA"" BETWEEN " & desde & " AND " & hasta
        Else
            strSQL = strSQL & """FECHACON"" BETWEEN " & desde & " AND " & hasta
        End If
        ' Grouping is by the raw RUT, so one RUT written with and without dots gives two rows with
        ' the same normalized RUT. UNION ALL keeps sales and purchase rows apart, so a RUT found
        ' in both books appears twice.
        strSQL = strSQL & " GROUP BY ""RUT"" UNION ALL SELECT RIGHT('000000000' || replace(""RUT"",'.',''),12), 0 AS IVA_Ventas,"
        If Not decimales Then
            strSQL = strSQL & "ROUND(SUM(" & campoICF & "),0) AS IVA_Compras"
        Else
            strSQL = strSQL & "ROUND(SUM(" & campoICF & "),2) AS IVA_Compras"
        End If

        If campoIDFret <> "" Then

            strSQL = strSQL & ", 0 as Retencion_Ventas"
        Else
            strSQL = strSQL & ", 0 as Retencion_Ventas"
        End If
        If campoICFret <> "" Then
            strSQL = strSQL & ", SUM(" & campoICFret & ") AS Retencion_Compras"
        Else
            strSQL = strSQL & ", 0 AS Retencion_Compras "
        End If

        strSQL = strSQL & " FROM """ & BaseHANA & """.""LIBRO_COMPRAS"" WHERE "
        If tipofecha = "E" Then
            ' This ORDER BY sorts the whole union, not only the purchase half.
            strSQL = strSQL & """FECHA"" BETWEEN " & desde & " AND " & hasta & " GROUP BY ""RUT"" ORDER BY ""RUT"""
        Else
            strSQL = strSQL & """FECHACON"" BETWEEN " & desde & " AND " & hasta & " GROUP BY ""RUT"" ORDER BY ""RUT"""
        End If
        Dim dtLista As New DataTable
        Try
            dtLista = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetResumenVentasCompras")
        End Try
        Return dtLista
    End Function

End Class
