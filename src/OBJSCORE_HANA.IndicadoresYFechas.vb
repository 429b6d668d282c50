' Reads company settings and lookup data from an SAP Business One HANA database, and maintains the
' @ZOIDCSII table that maps SII codes to indicators from OIDC. Every SQL string names its tables
' under the schema in Generales.BaseHANA. Most lookups share the oRss field: each takes a
' recordset from diCnn, runs one query, reads one field and passes it to LiberarObjetos. Getfecha
' chains GetFormatoFechaSAP and MesPalabraToInteger to parse a date string in the company's
' configured format into an ODBC date literal.
Imports SAPbobsCOM
Imports System.Globalization
Imports System.Data
Imports SAPbobsCOM.BoGLMethod
Imports System.Type

Partial Public Class OBJSCORE_HANA

    ''' <summary>
    ''' Reads the first row of GetConfig("1") and returns True only when U_ShowInd equals "Y". Any
    ''' exception gives False, so a missing row or a failed comparison reads as "don't show".
    ''' </summary>
    Public Function Imprime_Indicador() As Boolean
        Dim indica As New DataTable

        Try
            indica = Me.GetConfig("1")
            If indica.Rows(0)("U_ShowInd") = "Y" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Works the same way as Imprime_Indicador but tests U_Showdec.
    ''' </summary>
    Public Function Imprime_decimales() As Boolean
        Dim decima As New DataTable
        Try
            decima = Me.GetConfig("1")

            If decima.Rows(0)("U_Showdec") = "Y" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function GetINdicadorNulo() As String
        Dim ret As String = ""
        Dim sSQL As String = "SELECT ""U_Ind_Nulo"" FROM """ & Generales.BaseHANA & """.""@ZCON1"" WHERE ""U_Clave"" = '1'"
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sSQL)
            ret = CStr(oRss.Fields.Item("U_Ind_Nulo").Value)
            LiberarObjetos(oRss)
        Catch ex As Exception
            ret = ""
        End Try
        Return ret
    End Function

    Public Function GetIva_Exe() As String

        Dim ret As String = ""
        ' IFNULL turns a null U_Ivaexe into an empty string before CStr reads it.
        Dim sSQL As String = "SELECT IFNULL(""U_Ivaexe"", '') AS  ""IVAEXE"" FROM """ & Generales.BaseHANA & """.""@ZCON1"" WHERE ""Code"" = '1'"
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sSQL)
            ret = CStr(oRss.Fields.Item("IVAEXE").Value)
            LiberarObjetos(oRss)
        Catch ex As Exception
            ret = ""
        End Try
        Return ret

    End Function
    Public Function GetSiTipoKardexEsIFRS() As Boolean

        Dim ret As String = ""
        Dim sSQL As String = ""
        ' A null U_Kardex defaults to 'T', which returns False. Only the exact value "I" returns
        ' True.
        sSQL = "SELECT IFNULL(""U_Kardex"", 'T') AS ""Kardex"" FROM """ & Generales.BaseHANA & """.""@ZCON1"" where ""Code"" = '1'"
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sSQL)
            ret = CStr(oRss.Fields.Item("Kardex").Value)
            LiberarObjetos(oRss)
            If ret.ToString = "I" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function GetINdicadorBoletaReserv() As String
        Dim ret As String = ""
        ' Uses the same U_Clave filter and empty-string fallback as GetINdicadorNulo, but reads
        ' U_Ind_BRV.
        Dim sSQL As String = "SELECT ""U_Ind_BRV"" FROM """ & Generales.BaseHANA & """.""@ZCON1"" WHERE ""U_Clave"" = '1'"
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sSQL)
            ret = CStr(oRss.Fields.Item("U_Ind_BRV").Value)
            LiberarObjetos(oRss)
        Catch ex As Exception
            ret = ""
        End Try
        Return ret
    End Function

    Public Function GetZOIDCSII() As DataTable
        ' The inner join adds the OIDC Name as Descripcion. A mapping row whose U_INDICADOR has no
        ' matching OIDC Code is left out. On error a message is shown and an empty DataTable is
        ' returned.
        Dim SSQL As String = " SELECT a.""Code"", a.""Name"", a.""U_TIPO"" , a.""U_CODSII"" , a.""U_DEPCRIPSII"" , a.""U_INDICADOR"" , b.""Name"" Descripcion " & _
                             " FROM """ & Generales.BaseHANA & """.""@ZOIDCSII"" a INNER JOIN """ & Generales.BaseHANA & """.""OIDC"" b ON a.""U_INDICADOR"" = b.""Code"" "

        Dim Dtabble As New DataTable
        Try

            Dtabble = DoQueryResultDT(SSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZOIDCSII")
        End Try
        Return Dtabble
    End Function

    Public Function GetOIDC() As DataTable
        ' Falls back to the Code when an OIDC row has no Name, so every row has a display text.
        Dim SSQL As String = " SELECT a.""Code"", IFNULL(a.""Name"", a.""Code"") as ""Name"" " & _
                             " FROM """ & Generales.BaseHANA & """.""OIDC"" a  "

        Dim Dtabble As New DataTable
        Try

            Dtabble = DoQueryResultDT(SSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetOIDC")
        End Try
        Return Dtabble
    End Function

    Public Function DeleteZOIDCSII() As Boolean
        Dim ret As Boolean = True
        Dim code As Integer = 0
        ' No WHERE clause, so every row of @ZOIDCSII is removed. ret stays True, and the result is
        ' False only if the query throws.
        Dim sSQL As String = "DELETE FROM """ & Generales.BaseHANA & """.""@ZOIDCSII"" "
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sSQL)
            LiberarObjetos(oRss)

            Return ret
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            LiberarObjetos(oRss)
            Return False
        End Try

    End Function

    Public Function InsertZOIDCSII(ByVal Tipo As String, ByVal CodSii As String, ByVal DescripcionSii As String, ByVal Indicador As String) As Boolean
        Dim ret As Boolean = True
        Dim code As Integer = 0
        ' Code and Name both get the next sequence number: the highest numeric Code plus one,
        ' left-padded with zeros to 8 characters. For example, a highest Code of 41 gives
        ' '00000042', and an empty table gives IFNULL 0 + 1 = '00000001'. TO_INT requires every
        ' existing Code to be numeric. Each text value has its single quotes doubled so an
        ' apostrophe can't end the SQL literal.
        Dim sSQL As String = " INSERT INTO """ & Generales.BaseHANA & """.""@ZOIDCSII"" (""Code"", ""Name"", ""U_TIPO"" , ""U_CODSII"" , ""U_DEPCRIPSII"" , ""U_INDICADOR"" )" & _
            " SELECT RIGHT('00000000' || TO_VARCHAR(IFNULL(MAX(TO_INT(""Code"")), 0) + 1), 8)" & _
            " , RIGHT('00000000' || TO_VARCHAR(IFNULL(MAX(TO_INT(""Code"")), 0) + 1), 8)" & _
            " , '" & Replace(Tipo, "'", "''") & "', '" & Replace(CodSii, "'", "''") & "', '" & Replace(DescripcionSii, "'", "''") & "', '" & Replace(Indicador, "'", "''") & "'" & _
            " FROM """ & Generales.BaseHANA & """.""@ZOIDCSII""  "
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sSQL)
            LiberarObjetos(oRss)

            Return ret
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Looks up the OSTC Rate for a tax code, doubling quotes in the code. This method has no Try
    ''' block, so a query or read error goes to the caller.
    ''' </summary>
    Public Function GetTasa(ByVal codigo As String) As Double
        Dim sSQL As String
        Dim Tasa As Double = 0
        sSQL = " SELECT ""Rate"" FROM """ & Generales.BaseHANA & """.""OSTC"" WHERE ""Code"" = '" & Replace(codigo, "'", "''") & "' "
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(sSQL)
        Tasa = oRss.Fields.Item("Rate").Value
        LiberarObjetos(oRss)
        Return Tasa
    End Function
    Public Function Getdecimales(ByVal moneda_local As Boolean) As Integer
        Dim sSQL As String

        If moneda_local = True Then

            ' When the currency's Decimals in OCRN is -1, the company-wide OADM SumDec is used
            ' instead. For example, a local currency with Decimals -1 and SumDec 2 returns 2,
            ' while Decimals 0 returns 0. The Else branch does the same for the system currency.
            sSQL = "SELECT CASE WHEN (SELECT ""Decimals"" FROM """ & Generales.BaseHANA & """.""OCRN"" WHERE ""MainCurncy"" = ""CurrCode"") <> -1 THEN (SELECT ""Decimals"" FROM """ & Generales.BaseHANA & """.""OCRN"" WHERE ""MainCurncy"" = ""CurrCode"") ELSE ""SumDec"" END AS ""decimales"" FROM """ & Generales.BaseHANA & """.""OADM"" "
        Else

            sSQL = "SELECT CASE WHEN (SELECT ""Decimals"" FROM """ & Generales.BaseHANA & """.""OCRN"" WHERE ""SysCurrncy"" = ""CurrCode"") <> -1 THEN (SELECT ""Decimals"" FROM """ & Generales.BaseHANA & """.""OCRN"" WHERE ""SysCurrncy"" = ""CurrCode"") ELSE ""SumDec"" END AS ""decimales"" FROM """ & Generales.BaseHANA & """.""OADM"" "

        End If
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(sSQL)
        Dim rdeci As Integer = oRss.Fields.Item("decimales").Value
        LiberarObjetos(oRss)
        Return rdeci
    End Function

    ''' <summary>
    ''' Returns OADM's local currency when moneda_local is True, otherwise the system currency.
    ''' </summary>
    Public Function MonedaImpresion(ByVal moneda_local As Boolean) As String
        Dim sSQL As String
        Dim Tasa As Double
        Dim Moneda As String
        Dim aux_moneda As String


        If moneda_local = True Then
            sSQL = "SELECT ""MainCurncy"" AS ""Moneda"" FROM """ & Generales.BaseHANA & """.""OADM"" "
        Else
            sSQL = "SELECT ""SysCurrncy"" AS ""Moneda"" FROM """ & Generales.BaseHANA & """.""OADM"" "
        End If

        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(sSQL)
        Moneda = CStr(oRss.Fields.Item("Moneda").Value)
        LiberarObjetos(oRss)

        ' The test ignores case and surrounding spaces, so "clp " or "$" make the result an empty
        ' string. Any other code comes back exactly as stored, untrimmed.
        If Trim(UCase(Moneda)) = "CLP" Or Trim(Moneda) = "$" Then
            aux_moneda = Trim(UCase(Moneda))
            Moneda = ""
        End If
        Return Moneda

    End Function

    ''' <summary>
    ''' With separador True this returns OADM's DateSep character, otherwise the DateFormat code
    ''' that Getfecha switches on. The result is trimmed and upper-cased.
    ''' </summary>
    Public Function GetFormatoFechaSAP(ByVal separador As Boolean) As String
        Dim sSQL As String
        Dim Formato As String

        If separador = True Then
            sSQL = "SELECT ""DateSep"" AS ""FORMATO"" FROM """ & Generales.BaseHANA & """.""OADM"" "
        Else
            sSQL = "SELECT ""DateFormat"" AS ""FORMATO"" FROM """ & Generales.BaseHANA & """.""OADM"" "
        End If

        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(sSQL)
        Formato = CStr(oRss.Fields.Item("FORMATO").Value)
        LiberarObjetos(oRss)

        GetFormatoFechaSAP = Trim(UCase(Formato))
    End Function
    ''' <summary>
    ''' Accepts full Spanish or English month names, ignoring case and outer spaces. An unrecognised
    ''' name matches no Case, so the function returns Integer's default of 0.
    ''' </summary>
    Public Function MesPalabraToInteger(ByVal mes As String) As Integer
        Dim aux_mes As String
        aux_mes = UCase(Trim(mes))
        Select Case aux_mes
            Case "ENERO", "JANUARY"
                MesPalabraToInteger = 1
            Case "FEBRERO", "FEBRUARY"
                MesPalabraToInteger = 2
            Case "MARZO", "MARCH"
                MesPalabraToInteger = 3
            Case "ABRIL", "APRIL"
                MesPalabraToInteger = 4
            Case "MAYO", "MAY"
                MesPalabraToInteger = 5
            Case "JUNIO", "JUNE"
                MesPalabraToInteger = 6
            Case "JULIO", "JULY"
                MesPalabraToInteger = 7
            Case "AGOSTO", "AUGUST"
                MesPalabraToInteger = 8
            Case "SEPTIEMBRE", "SEPTEMBER"
                MesPalabraToInteger = 9
            Case "OCTUBRE", "OCTOBER"
                MesPalabraToInteger = 10
            Case "NOVIEMBRE", "NOVEMBER"
                MesPalabraToInteger = 11
            Case "DICIEMBRE", "DECEMBER"
                MesPalabraToInteger = 12
        End Select
    End Function

    ''' <summary>
    ''' Parses fecha with fixed character positions chosen by the OADM DateFormat code, then
    ''' rebuilds it as an ODBC escape literal {d'yyyy-mm-dd'}. Each call makes two database queries
    ''' for the format and separator.
    ''' </summary>
    Public Function Getfecha(ByVal fecha As String) As String
        Dim regionName As String
        Dim PaisConfigurado As String
        Dim FormatoConfigurado As System.Globalization.DateTimeFormatInfo
        Dim dateValue As Date
        Dim FormatoSeparador As String
        Dim formato_fecha As String

        regionName = System.Globalization.RegionInfo.CurrentRegion.DisplayName
        FormatoConfigurado = System.Globalization.DateTimeFormatInfo.CurrentInfo

        formato_fecha = Me.GetFormatoFechaSAP(False)
        FormatoSeparador = Me.GetFormatoFechaSAP(True)
        Try
            ' Every fixed-width case assumes two-digit day and month fields and one-character
            ' separators. For example, "dd?mm?yyyy" under code "1" takes the year at index 6, the
            ' month at 3 and the day at 0.
            Select Case formato_fecha
                ' The year here is only two digits, and it goes straight to DateSerial.
                Case "0"
                    'd-m-y
                    dateValue = DateSerial(CInt(fecha.Substring(6, 2)), CInt(fecha.Substring(3, 2)), CInt(fecha.Substring(0, 2)))
                Case "1"
                    'd-m-Y  
                    dateValue = DateSerial(CInt(fecha.Substring(6, 4)), CInt(fecha.Substring(3, 2)), CInt(fecha.Substring(0, 2)))
                Case "2"
                    'm-d-y 
                    dateValue = DateSerial(CInt(fecha.Substring(6, 2)), CInt(fecha.Substring(0, 2)), CInt(fecha.Substring(3, 2)))
                Case "3"
                    'm-d-Y  
                    dateValue = DateSerial(CInt(fecha.Substring(6, 4)), CInt(fecha.Substring(0, 2)), CInt(fecha.Substring(3, 2)))
                Case "4"
                    'Y-m-d 
                    dateValue = DateSerial(CInt(fecha.Substring(0, 4)), CInt(fecha.Substring(5, 2)), CInt(fecha.Substring(8, 2)))
                Case "5"
                    'd-M-Y
                    dateValue = DateSerial(CInt(fecha.Substring(fecha.Length - 4, 4)), MesPalabraToInteger(fecha.Substring(3, fecha.Length - 4 - 4) _
                    ), CInt(fecha.Substring(0, 2)))
                Case "6"
                    'Y-M-d
                    dateValue = DateSerial(CInt(fecha.Substring(0, 2)), CInt(fecha.Substring(3, 2)), CInt(fecha.Substring(6, 2)))
                Case Else
                    ' Any unlisted format code is parsed like code "1" (day, month, four-digit
                    ' year).
                    dateValue = DateSerial(CInt(fecha.Substring(6, 4)), CInt(fecha.Substring(3, 2)), CInt(fecha.Substring(0, 2)))

            End Select
        Catch ex As Exception
            ' After the message, execution continues with dateValue still at Date's default, which
            ' is year 1, January 1.
            App.MessageBox("Problemas con la configuración Regional..puede causar problemas en proceso en ejecución", 1, "Ok")
        End Try

        Dim aux_year As String
        Dim aux_month As String
        Dim aux_day As String
        ' Each part gets "00" in front and keeps its rightmost digits. Month 3 becomes "003" and
        ' then "03". Year 2024 becomes "002024" and then "2024". After a failed parse, year 1
        ' becomes "001", so the literal is {d'001-01-01'}.
        aux_year = "00" & dateValue.Year
        aux_year = Right(aux_year, 4)
        aux_month = "00" & dateValue.Month
        aux_month = Right(aux_month, 2)
        aux_day = "00" & dateValue.Day
        aux_day = Right(aux_day, 2)
        Getfecha = "{d'" & aux_year & "-" & aux_month & "-" & aux_day & "'}"

    End Function

End Class
