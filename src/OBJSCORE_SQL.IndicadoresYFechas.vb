' Reads company settings and reference data from an SAP Business One database through DI API
' recordsets, and turns date text typed in the company's date layout into ODBC date literals. Most
' query methods follow the same steps: get a recordset from Eventos.diCnn into the class's shared
' oRss field, run DoQuery, read one column of the current row, then release it with
' Consultas.LiberarObjetos. Because oRss is one shared field, overlapping calls would overwrite
' the same reference. Methods that return tables go through DoQueryResultDT instead. Getfecha and
' Getfecha_1 call GetFormatoFechaSAP to choose how to slice their input.
Imports System.Globalization

Partial Public Class OBJSCORE_SQL
    Public Function GetSiTipoKardexEsIFRS() As Boolean
        Dim str As String = ""
        str = "select isnull(U_Kardex, 'T') as Kardex from dbo.[@ZCON1] where Code = '1'"
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str)
            str = oRss.Fields.Item("Kardex").Value
            Consultas.LiberarObjetos(oRss)
            ' The comparison is case-sensitive, so a stored 'i' also returns False.
            If str.ToString = "I" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Consultas.LiberarObjetos(oRss)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Unlike GetSiTipoKardexEsIFRS, this filters on U_clave rather than Code. It returns U_Ind_BRV
    ''' as text, or an empty string when the query throws.
    ''' </summary>
    Public Function GetINdicadorBoletaReserv() As String
        Dim str As String = "Select U_Ind_BRV FROM [@ZCON1] WHERE U_clave = '1'"
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str)
            str = oRss.Fields.Item("U_Ind_BRV").Value
            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            str = ""
            Consultas.LiberarObjetos(oRss)
        End Try
        Return str
    End Function

    Public Function GetZOIDCSII() As System.Data.DataTable
        Dim str As String = " select a.Code, a.Name, a.U_TIPO , a.U_CODSII , a.U_DEPCRIPSII , a.U_INDICADOR , b.Name Descripcion  from dbo.[@ZOIDCSII] a inner join dbo.OIDC b on a.U_INDICADOR = b.Code "
        Dim dtResultados As New System.Data.DataTable
        Try
            dtResultados = DoQueryResultDT(str)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZOIDCSII")
        End Try
        Return dtResultados
    End Function

    Public Function GetOIDC() As System.Data.DataTable
        ' ISNULL(Name, Code) falls back to the code, so the Name column is never NULL.
        Dim str As String = " select Code,  ISNULL(Name,Code) as 'Name'  from dbo.OIDC"
        Dim dtResultados As New System.Data.DataTable
        Try
            dtResultados = DoQueryResultDT(str)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetOIDC")
        End Try
        Return dtResultados
    End Function
    Public Function DeleteZOIDCSII() As Boolean
        Dim result As Boolean = True
        Dim noHayReg As Integer = 0
        ' No WHERE clause, so the statement empties the whole table. The method returns False
        ' after showing the message if it throws.
        Dim str As String = " delete from dbo.[@ZOIDCSII] "
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str)
            Consultas.LiberarObjetos(oRss)
            Return result
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Consultas.LiberarObjetos(oRss)
            Return False
        End Try
    End Function
    Public Function InsertZOIDCSII(ByVal Tipo As String, CodSii As String, DescripcionSii As String, Indicador As String) As Boolean
        Dim result As Boolean = True
        Dim noHayReg As Integer = 0
        ' Code and Name both get the next number: the highest Code read as int, plus one,
        ' left-padded to 8 digits. For example, a maximum of '00000041' becomes 41, then 42, then
        ' '00000042'; on an empty table isnull yields 0, giving '00000001'. convert(int, Code)
        ' needs every existing Code to be numeric. Each argument has its single quotes doubled.
        Dim str As String = " insert into dbo.[@ZOIDCSII] (Code, Name, U_TIPO , U_CODSII , U_DEPCRIPSII , U_INDICADOR )" &
                            "select right('00000000' + convert(varchar(8), isnull(max(convert(int, Code)), 0) + 1), 8) , right('00000000' + convert(varchar(8), isnull(max(convert(int, Code)), 0) + 1), 8) , '" & Replace(Tipo, "'", "''") & "', '" & Replace(CodSii, "'", "''") & "', '" & Replace(DescripcionSii, "'", "''") & "', '" & Replace(Indicador, "'", "''") & "' " &
                            "from dbo.[@ZOIDCSII]  "
        Try
            ' The finished statement is quoted a second time because it travels as a string
            ' literal argument to SP_PROCEDIMIENTO_SQL. Without this, the quotes around the values
            ' would end that literal. An apostrophe in Tipo goes from one quote, to two quotes in
            ' the INSERT, to four in the EXEC text.
            str = Replace(str, "'", "''")
            str = "EXEC SP_PROCEDIMIENTO_SQL '" & str & "'"
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str)
            Consultas.LiberarObjetos(oRss)
            Return result
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Consultas.LiberarObjetos(oRss)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns OSTC.Rate for the given code. There is no Try, so query errors reach the caller.
    ''' </summary>
    Function GetTasa(codigo As String) As Double
        Dim str As String
        GetTasa = 0
        str = " select Rate from ostc where code = '" & Replace(codigo, "'", "''") & "' "
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(str)
        GetTasa = oRss.Fields.Item("Rate").Value
        Consultas.LiberarObjetos(oRss)
        Return GetTasa
    End Function
    ''' <summary>
    ''' Gives the number of decimals for the local currency (MainCurncy) or the system currency
    ''' (SysCurrncy). It uses that currency's OCRN.Decimals unless the value is -1, in which case it
    ''' falls back to OADM.SumDec. For example, Decimals -1 with SumDec 2 returns 2. No error
    ''' handling.
    ''' </summary>
    Function Getdecimales(moneda_local As Boolean) As Integer
        Dim str As String
        If moneda_local Then
            str = "select  CASE WHEN (Select Decimals from OCRN WHERE MainCurncy = CurrCode) <> -1 THEN (Select Decimals from OCRN WHERE MainCurncy = CurrCode) ELSE SumDec END as decimales FROM OADM "
        Else
            str = "select  CASE WHEN (Select Decimals from OCRN WHERE SysCurrncy = CurrCode) <> -1 THEN (Select Decimals from OCRN WHERE SysCurrncy = CurrCode) ELSE SumDec END as decimales FROM OADM "
        End If
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(str)
        Dim decimales As Integer = oRss.Fields.Item("decimales").Value
        Consultas.LiberarObjetos(oRss)
        Return decimales
    End Function
    ''' <summary>
    ''' Returns the local or system currency code from OADM, blanked when it is CLP (after trimming
    ''' and uppercasing) or exactly "$" after trimming. For example, " clp " gives "". Any other
    ''' code is returned untrimmed.
    ''' </summary>
    Function MonedaImpresion(moneda_local As Boolean) As String
        Dim str As String
        Dim moneda, moneda1 As String
        Dim dt As New DataTable
        If moneda_local Then
            str = "select  MainCurncy as Moneda FROM OADM "
        Else
            str = "select  SysCurrncy as Moneda FROM OADM "
        End If
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(str)
        moneda = (oRss.Fields.Item("Moneda").Value)
        Consultas.LiberarObjetos(oRss)
        If Trim(UCase(moneda)) = "CLP" Or Trim(moneda) = "$" Then
            moneda1 = Trim(UCase(moneda))
            moneda = ""
        End If
        Return moneda
    End Function
    ''' <summary>
    ''' True reads OADM.DateSep and False reads OADM.DateFormat; both come back trimmed and
    ''' uppercased. Getfecha compares the False result with "0" to "6".
    ''' </summary>
    Public Function GetFormatoFechaSAP(ByVal separador As Boolean) As String
        Dim str As String
        Dim Formato As String
        If separador Then
            str = "SELECT DateSep AS FORMATO FROM OADM "
        Else
            str = "SELECT DateFormat AS FORMATO FROM OADM "
        End If

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(str)
        Dim Fecha As String = oRss.Fields.Item("FORMATO").Value

        Consultas.LiberarObjetos(oRss)
        Formato = Trim(UCase(Fecha))
        Return Formato
    End Function

    ''' <summary>
    ''' Accepts Spanish or English month names in any case, ignoring surrounding spaces. An
    ''' unrecognised name leaves valor at its Integer default of 0.
    ''' </summary>
    Public Function MesPalabraToInteger(ByVal mes As String) As Integer
        Dim vmes As String = UCase(Trim(mes))
        Dim valor As Integer
        Select Case vmes
            Case "ENERO", "JANUARY"
                valor = 1
            Case "FEBRERO", "FEBRUARY"
                valor = 2
            Case "MARZO", "MARCH"
                valor = 3
            Case "ABRIL", "APRIL"
                valor = 4
            Case "MAYO", "MAY"
                valor = 5
            Case "JUNIO", "JUNE"
                valor = 6
            Case "JULIO", "JULY"
                valor = 7
            Case "AGOSTO", "AUGUST"
                valor = 8
            Case "SEPTIEMBRE", "SEPTEMBER"
                valor = 9
            Case "OCTUBRE", "OCTOBER"
                valor = 10
            Case "NOVIEMBRE", "NOVEMBER"
                valor = 11
            Case "DICIEMBRE", "DECEMBER"
                valor = 12
        End Select
        Return valor
    End Function
    ''' <summary>
    ''' Parses fecha by fixed character positions chosen by the DateFormat code and returns an ODBC
    ''' literal {d'yyyy-MM-dd'}. The separator characters are skipped by position and never checked.
    ''' Digit substrings reach DateSerial as strings and are converted implicitly to Integer.
    ''' </summary>
    Public Function Getfecha(fecha As String) As String
        Dim varfecha As Date
        Dim Region As String = RegionInfo.CurrentRegion.DisplayName
        Dim Dtf As DateTimeFormatInfo = DateTimeFormatInfo.CurrentInfo
        Dim formato_Fecha As String = GetFormatoFechaSAP(False)
        Dim Separador_fecha As String = GetFormatoFechaSAP(True)
        Dim fecha_date() As String
        Dim numero_patron As Integer
        Dim dia, mes, anio As String
        Try

            Select Case formato_Fecha
                Case "0"
                    ' Layout 0 is day, month, two-digit year at offsets 0, 3, 6. DateSerial
                    ' expands the two-digit year to a full year.
                    varfecha = DateSerial(fecha.Substring(6, 2), fecha.Substring(3, 2), fecha.Substring(0, 2))
                Case "1"
                    ' An 8-character value is taken as compact digits with no separators: year
                    ' from positions 1–4, month 5–6, day 7–8 (Mid is 1-based). Longer text is read
                    ' as day, month, four-digit year.
                    If fecha.Length = 8 Then
                        dia = Mid(fecha, 7, 2)
                        mes = Mid(fecha, 5, 2)
                        anio = Mid(fecha, 1, 4)
                        varfecha = DateSerial(anio, mes, dia)
                    Else
                        varfecha = DateSerial(fecha.Substring(6, 4), fecha.Substring(3, 2), fecha.Substring(0, 2))
                    End If
                Case "2"
                    ' Layouts 2 and 3 put the month first at offset 0 and the day at offset 3.
                    ' They differ only in a two-digit or four-digit year.
                    varfecha = DateSerial(fecha.Substring(6, 2), fecha.Substring(0, 2), fecha.Substring(3, 2))
                Case "3"
                    varfecha = DateSerial(fecha.Substring(6, 4), fecha.Substring(0, 2), fecha.Substring(3, 2))
                Case "4"
                    ' Layout 4 is year first: four-digit year at 0, month at 5, day at 8.
                    varfecha = DateSerial(fecha.Substring(0, 4), fecha.Substring(5, 2), fecha.Substring(8, 2))
                Case "5"
                    ' The year is the last 4 characters and the day the first 2. The month name
                    ' runs from offset 3 with length Length-8, between the day plus separator and
                    ' the separator plus year. For example, "dd-MAYO-yyyy" has length 12, so
                    ' Substring(3, 4) is "MAYO". An unknown name gives month 0, which DateSerial
                    ' rolls back to December of the previous year.
                    varfecha = DateSerial(fecha.Substring((fecha.Length - 4), 4), MesPalabraToInteger(fecha.Substring(3, fecha.Length - 4 - 4)), fecha.Substring(0, 2))
                Case "6"
                    varfecha = DateSerial(fecha.Substring(0, 2), fecha.Substring(3, 2), fecha.Substring(6, 2))
                ' Any unlisted code is parsed like layout 1 with a four-digit year.
                Case Else
                    varfecha = DateSerial(fecha.Substring(6, 4), fecha.Substring(3, 2), fecha.Substring(0, 2))

            End Select
        Catch ex As Exception
            ' After this message, execution continues with varfecha at its default Date value, and
            ' that value is still formatted and returned.
            App.MessageBox("Problemas con la configuración Regional..puede causar problemas en proceso en ejecución", 1, "Ok", "", "")
        End Try
        Dim esquema_ano, esquema_mes, esquema_dia As String
        Dim esquema_fecha As String
        ' Right keeps the last digits of the zero-prefixed number. For example, month 3 becomes
        ' "003" and then "03", and a four-digit year "00"+yyyy keeps yyyy.
        esquema_ano = Right("00" & varfecha.Year, 4)
        esquema_mes = Right("00" & varfecha.Month, 2)
        esquema_dia = Right("00" & varfecha.Day, 2)
        esquema_fecha = "{d'" & esquema_ano & "-" & esquema_mes & "-" & esquema_dia & "'}"
        Return esquema_fecha
    End Function

    ''' <summary>
    ''' Uses the same position rules as Getfecha, except layout 1 has no compact 8-character branch,
    ''' and it subtracts one day before formatting. AddDays carries across month and year
    ''' boundaries, so the literal is the day before the parsed date.
    ''' </summary>
    Public Function Getfecha_1(fecha As String) As String
        Dim varfecha As Date
        Dim Region As String = RegionInfo.CurrentRegion.DisplayName
        Dim Dtf As DateTimeFormatInfo = DateTimeFormatInfo.CurrentInfo
        Dim formato_Fecha As String = GetFormatoFechaSAP(False)
        Dim Separador_fecha As String = GetFormatoFechaSAP(True)
        Dim fecha_date() As String
        Dim numero_patron As Integer
        Try

            Select Case formato_Fecha
                Case "0"
                    varfecha = DateSerial(fecha.Substring(6, 2), fecha.Substring(3, 2), fecha.Substring(0, 2))
                Case "1"
                    varfecha = DateSerial(fecha.Substring(6, 4), fecha.Substring(3, 2), fecha.Substring(0, 2))
                Case "2"
                    varfecha = DateSerial(fecha.Substring(6, 2), fecha.Substring(0, 2), fecha.Substring(3, 2))
                Case "3"
                    varfecha = DateSerial(fecha.Substring(6, 4), fecha.Substring(0, 2), fecha.Substring(3, 2))
                Case "4"
                    varfecha = DateSerial(fecha.Substring(0, 4), fecha.Substring(5, 2), fecha.Substring(8, 2))
                Case "5"
                    varfecha = DateSerial(fecha.Substring((fecha.Length - 4), 4), MesPalabraToInteger(fecha.Substring(3, fecha.Length - 4 - 4)), fecha.Substring(0, 2))
                Case "6"
                    varfecha = DateSerial(fecha.Substring(0, 2), fecha.Substring(3, 2), fecha.Substring(6, 2))

                Case Else
                    varfecha = DateSerial(fecha.Substring(6, 4), fecha.Substring(3, 2), fecha.Substring(0, 2))
            End Select
            'previa
            varfecha = varfecha.AddDays(-1)
        Catch ex As Exception
            ' On a parse failure the subtraction is skipped, and varfecha is formatted as it
            ' stands.
            App.MessageBox("Problemas con la configuración Regional..puede causar problemas en proceso en ejecución", 1, "Ok", "", "")
        End Try

        Dim esquema_ano, esquema_mes, esquema_dia As String
        Dim esquema_fecha As String
        esquema_ano = Right("00" & varfecha.Year, 4)
        esquema_mes = Right("00" & varfecha.Month, 2)
        esquema_dia = Right("00" & varfecha.Day, 2)
        esquema_fecha = "{d'" & esquema_ano & "-" & esquema_mes & "-" & esquema_dia & "'}"
        Return esquema_fecha
    End Function
    ''' <summary>
    ''' Returns the table's column names in ORDINAL_POSITION order from information_schema.columns.
    ''' A non-empty condicion is appended verbatim after "and", so it must be a valid predicate over
    ''' that view. An empty one filters by table name only. On error an empty table is returned
    ''' after the message.
    ''' </summary>
    Public Function GetCamposTabla(ByVal tabla As String, condicion As String) As System.Data.DataTable
        Dim sql As String
        If condicion = "" Then
            sql = "select Column_NAme from information_schema.columns where TABLE_NAME = " & "'" & Replace(tabla, "'", "''") & "'" & " order by ORDINAL_POSITION"
        Else
            sql = "select Column_NAme from information_schema.columns where TABLE_NAME = " & "'" & Replace(tabla, "'", "''") & "'" & " and " & condicion & " order by ORDINAL_POSITION"
        End If
        Dim i As Integer
        Dim dtResultados As New System.Data.DataTable
        Try
            dtResultados = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetCamposTabla")
        End Try
        Return dtResultados
    End Function
End Class
