Imports SAPbobsCOM

''' <summary>
''' Read-side and write-side SQL helpers for report configuration and lookups. Each method builds a
''' query string and runs it through a Recordset from diCnn, or through DoQueryResultDT, and returns
''' scalar or tabular results.
''' </summary>
Public Class OBJSCOREREPORTS_SQL

    ''' <summary>
    ''' Recordset shared by most methods, so it is shared across all instances too. Each call
    ''' replaces it and then releases it with LiberarObjetos, so two calls must not run at the same
    ''' time.
    ''' </summary>
    Public Shared oRss1 As SAPbobsCOM.Recordset

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal. For example,
    ''' a'b becomes a''b. Every string argument placed between quotes in this class passes through
    ''' here first.
    ''' </summary>
    Private Shared Function Texto(ByVal valor As String) As String
        Return Replace(valor, "'", "''")
    End Function

    ''' <summary>
    ''' Reads the config row with key "1" and returns True only when U_Showdec is "Y". GetConfig
    ''' returns an empty table on error, so Rows(0) then throws and this falls to False, as does any
    ''' other exception.
    ''' </summary>
    Public Function Imprime_decimales() As Boolean
        Dim dt_config As New DataTable
        Try
            dt_config = Me.GetConfig("1")
            If dt_config.Rows(0).Item("U_Showdec") = "Y" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as Imprime_decimales, but tests U_ShowInd on the key "1" row. A missing row or
    ''' failed read gives False.
    ''' </summary>
    Public Function Imprime_Indicador() As Boolean
        Dim dt_config As New DataTable
        Try
            dt_config = Me.GetConfig("1")
            If dt_config.Rows(0).Item("U_ShowInd") = "Y" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function GetDescBodega(ByVal Bodega As String) As String
        Dim Query As String = "Select * from dbo.OWHS WHERE WhsCode = '" + Texto(Bodega) + "'"
        Dim oRss As SAPbobsCOM.Recordset
        ' Placeholder returned when the EoF check finds no matching warehouse.
        Dim NombreBodega As String = "** No Registrada **"
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(Query)
        If Not oRss.EoF Then NombreBodega = oRss.Fields.Item("WhsName").Value
        LiberarObjetos(oRss)
        Return NombreBodega
    End Function

    ''' <summary>
    ''' Returns LicTradNum of the partner matching both code and type. Unlike GetDescBodega, it
    ''' reads the field without an EoF check, so the placeholder set below is always overwritten by
    ''' the field read.
    ''' </summary>
    Public Function GetBPRUT(ByVal Cardtype As String, ByVal CardCode As String) As String
        Dim Query As String = "Select LicTradNum FROM OCRD WHERE Cardcode = '" + Texto(CardCode) + "' and Cardtype = '" + Texto(Cardtype) + "'"
        Dim strRut As String = "** No Registrada **"

        oRss1 = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss1.DoQuery(Query)
        strRut = oRss1.Fields.Item("LicTradNum").Value
        LiberarObjetos(oRss1)

        Return strRut
    End Function

    Public Function GetConfig(ByVal clave As String) As System.Data.DataTable
        Dim strSQL As String = "Select * from dbo.[@ZCON1] WHERE U_Clave = '" + Texto(clave) + "'"
        Dim dtResultado As New System.Data.DataTable
        Try
            dtResultado = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetConfig")
        End Try
        Return dtResultado
    End Function

    Public Function InsertZHON(ByVal ano As Integer, ByVal rut As String, ByVal nombre As String, ByVal Bruto_01 As Decimal, ByVal Reten_01 As Decimal, _
                               ByVal Bruto_02 As Decimal, ByVal Reten_02 As Decimal, ByVal Bruto_03 As Decimal, ByVal Reten_03 As Decimal, ByVal Bruto_04 As Decimal, _
                               ByVal Reten_04 As Decimal, ByVal Bruto_05 As Decimal, ByVal Reten_05 As Decimal, ByVal Bruto_06 As Decimal, ByVal Reten_06 As Decimal, _
                               ByVal Bruto_07 As Decimal, ByVal Reten_07 As Decimal, ByVal Bruto_08 As Decimal, ByVal Reten_08 As Decimal, ByVal Bruto_09 As Decimal, _
                               ByVal Reten_09 As Decimal, ByVal Bruto_10 As Decimal, ByVal Reten_10 As Decimal, ByVal Bruto_11 As Decimal, ByVal Reten_11 As Decimal, _
                               ByVal Bruto_12 As Decimal, ByVal Reten_12 As Decimal, ByVal Bruto_Acum As Decimal, ByVal Reten_Acum As Decimal, ByVal certif As Integer) As Integer

        ' The first value joins ano as 4 digits with certif as 8 digits. For example, ano 42 and
        ' certif 7 give 004200000007. The second is "0042-" plus the trimmed rut and Branch in
        ' parentheses. Decimals are formatted with the current culture, so any comma separator is
        ' turned into a dot for SQL.
        Dim strSQL As String = "INSERT INTO [@ZHON1] VALUES (" & Format(ano, "0000") & Format(certif, "00000000") & ",'" & _
                                Format(ano, "0000") & "-" & Trim(Texto(rut)) & "(" & Branch & ")'," & _
                                ano & ",'" & Trim(Texto(rut)) & "','" & Trim(Texto(nombre)) & "'," & _
                                Bruto_01.ToString.Replace(",", ".") & "," & Reten_01.ToString.Replace(",", ".") & "," & Bruto_02.ToString.Replace(",", ".") & "," & Reten_02.ToString.Replace(",", ".") & "," & Bruto_03.ToString.Replace(",", ".") & "," & Reten_03.ToString.Replace(",", ".") & "," & _
                                Bruto_04.ToString.Replace(",", ".") & "," & Reten_04.ToString.Replace(",", ".") & "," & Bruto_05.ToString.Replace(",", ".") & "," & Reten_05.ToString.Replace(",", ".") & "," & Bruto_06.ToString.Replace(",", ".") & "," & Reten_06.ToString.Replace(",", ".") & "," & _
                                Bruto_07.ToString.Replace(",", ".") & "," & Reten_07.ToString.Replace(",", ".") & "," & Bruto_08.ToString.Replace(",", ".") & "," & Reten_08.ToString.Replace(",", ".") & "," & Bruto_09.ToString.Replace(",", ".") & "," & Reten_09.ToString.Replace(",", ".") & "," & _
                                Bruto_10.ToString.Replace(",", ".") & "," & Reten_10.ToString.Replace(",", ".") & "," & Bruto_11.ToString.Replace(",", ".") & "," & Reten_11.ToString.Replace(",", ".") & "," & Bruto_12.ToString.Replace(",", ".") & "," & Reten_12.ToString.Replace(",", ".") & "," & Bruto_Acum.ToString.Replace(",", ".") & "," & Reten_Acum.ToString.Replace(",", ".") & "," & certif & "," & Branch & ")"

        oRss1 = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss1.DoQuery(strSQL)
        InsertZHON = 1
        LiberarObjetos(oRss1)
    End Function

    ''' <summary>
    ''' Condicion is appended verbatim as the WHERE clause. The caller must pass complete SQL with
    ''' its own quoting. Returns True whenever DoQuery does not throw.
    ''' </summary>
    Public Function DeleteZHON(ByVal Condicion As String) As Boolean
        Dim Query As String = "Delete FROM [@ZHON1] where " & Condicion

        oRss1 = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss1.DoQuery(Query)
        LiberarObjetos(oRss1)

        Return True
    End Function

    Public Function GetZIPC(ByVal ano As Integer) As System.Data.DataTable
        Dim strSQL As String = "Select * from dbo.[@ZIPC1] WHERE U_ano = " & ano
        Dim dtResultado As New System.Data.DataTable
        Try
            dtResultado = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetConfig")
        End Try
        Return dtResultado
    End Function

    Public Function UpdateConfig(ByVal Clave As String, ByVal tipoHon As String, ByVal sig_cert As Integer, ByVal IndNulo As String, _
                                 ByVal IndNdeb As String, ByVal showdec As String, ByVal showind As String, ByVal IndNDE As String, _
                                 ByVal IndNCE As String, ByVal str_LibExx As String) As Integer
        Try
            Dim strSQL As String = "UPDATE [@ZCON1] set U_WHType = '" + Texto(tipoHon) + "',U_sig_cert = " & sig_cert & ", U_Ind_Nulo = '" & Texto(IndNulo) & "', " & _
                                   "U_Ind_NDeb = '" & Texto(IndNdeb) & "',U_ShowDec = '" & Texto(showdec) & "',U_ShowInd = '" & Texto(showind) & "',U_Ind_NDE = '" & Texto(IndNDE) & "'," & _
                                   "U_Ind_NCE = '" & Texto(IndNCE) & "',U_LibExx = '" & Texto(str_LibExx) & "' WHERE U_clave = '" & Texto(Clave) & "'"
            oRss1 = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss1.DoQuery(strSQL)
            LiberarObjetos(oRss1)
            UpdateConfig = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message + " en  UpdateConfig")
            LiberarObjetos(oRss1)
            GoTo salir
        End Try
salir:
    End Function

    Public Function GetNombreCuenta(ByVal AcctCode As String, ByVal excel As Boolean) As String
        Dim NombreCuenta As String
        Dim Query As String

        ' Codes beginning with "_SY" are internal account codes and are matched on AcctCode. Any
        ' other value is treated as a display code and matched on FormatCode.
        If Mid(AcctCode, 1, 3) = "_SY" Then
            Query = "Select AcctName FROM OACT WHERE AcctCode = '" + Texto(AcctCode) + "'"
        Else
            Query = "Select AcctName FROM OACT WHERE FormatCode = '" + Texto(AcctCode) + "'"
        End If

        oRss1 = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss1.DoQuery(Query)
        NombreCuenta = oRss1.Fields.Item("AcctName").Value
        LiberarObjetos(oRss1)

        ' When excel is False the name is cut to its first 30 characters; a shorter name comes
        ' back whole.
        If excel = False Then
            Return Mid(NombreCuenta, 1, 30)
        Else
            Return NombreCuenta
        End If

    End Function

    Public Function GetExcelPath() As String
        Dim ExcelPath As String
        ' Only the first company row of OADM is read.
        Dim Query As String = "Select TOP 1 ExcelPath FROM OADM"

        oRss1 = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss1.DoQuery(Query)
        ExcelPath = oRss1.Fields.Item("ExcelPath").Value
        LiberarObjetos(oRss1)

        Return ExcelPath
    End Function

    ''' <summary>
    ''' The comparison uses a local value fixed just above, so the function returns True on every
    ''' call whatever condicion holds.
    ''' </summary>
    Public Function GetVersion_SQL(ByVal condicion As String) As Boolean
        Dim Version As Integer = 9000000

        If Version > 8000001 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Maps an internal AcctCode to its FormatCode, reusing Query to hold the result. Any failure
    ''' returns "".
    ''' </summary>
    Public Function GetCuenta_Codigo(ByVal AcctCode As String) As String
        Dim Query As String = "Select FormatCode FROM OACT WHERE AcctCode = '" + Texto(AcctCode) + "'"

        Try
            oRss1 = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss1.DoQuery(Query)
            Query = oRss1.Fields.Item("FormatCode").Value
            LiberarObjetos(oRss1)
        Catch
            Query = ""
            LiberarObjetos(oRss1)
        End Try

        Return Query
    End Function

    ''' <summary>
    ''' Returns Balance from the latest Kardex movement strictly before fecha_ini, ordered by
    ''' FechaDoc then numero descending. fecha_ini is concatenated without quotes, so the caller
    ''' must pass a ready SQL date expression or literal. Any error returns 0.
    ''' </summary>
    Public Function Get_balance_inicial(ByVal Articulo As String, ByVal fecha_ini As String) As Double
        Dim query As String
        query = "select top 1 Balance from Kardex WHERE fechacont < " & fecha_ini & " and Articulo = '" & Texto(Articulo) & "' order by FechaDoc DESC  , numero DESC"
        Dim balance As Double

        Try
            oRss1 = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss1.DoQuery(query)
            balance = oRss1.Fields.Item("Balance").Value
            LiberarObjetos(oRss1)
        Catch
            balance = 0
            LiberarObjetos(oRss1)
        End Try

        Return balance
    End Function

    ''' <summary>
    ''' Same lookup as Get_balance_inicial, but returns CalcPrice. Any error returns 0.
    ''' </summary>
    Public Function Get_calcprice_inicial(ByVal Articulo As String, ByVal fecha_ini As String) As Double
        Dim query As String
        query = "select top 1 CalcPrice from Kardex WHERE fechacont < " & fecha_ini & " and Articulo = '" & Texto(Articulo) & "' order by FechaDoc DESC  , numero DESC"
        Dim balance As Double

        Try
            oRss1 = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss1.DoQuery(query)
            balance = oRss1.Fields.Item("CalcPrice").Value
            LiberarObjetos(oRss1)
        Catch
            balance = 0
            LiberarObjetos(oRss1)
        End Try

        Return balance
    End Function

    ''' <summary>
    ''' Same lookup as Get_balance_inicial, narrowed to one Bodega.
    ''' </summary>
    Public Function Get_balance_bod_inicial(ByVal Articulo As String, ByVal fecha_ini As String, ByVal bodega As String) As Double
        Dim query As String
        query = "select top 1 Balance from Kardex WHERE fechacont < " & fecha_ini & " and Articulo = '" & Texto(Articulo) & "'  and Bodega =  '" & Texto(bodega) & "' order by FechaDoc DESC , numero DESC"
        Dim balance As Double

        Try
            oRss1 = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss1.DoQuery(query)
            balance = oRss1.Fields.Item("Balance").Value
            LiberarObjetos(oRss1)
        Catch
            balance = 0
            LiberarObjetos(oRss1)
        End Try

        Return balance
    End Function

    ''' <summary>
    ''' Same per-warehouse lookup, returning CalcPrice. The value comes from the Recordset path
    ''' below, not from the SqlCommand built next.
    ''' </summary>
    Public Function Get_calcprice_bod_inicial(ByVal Articulo As String, ByVal fecha_ini As String, ByVal bodega As String) As Double
        Dim query As String
        query = "select top 1 CalcPrice from Kardex WHERE fechacont < " & fecha_ini & " and Articulo = '" & Texto(Articulo) & "' and Bodega =  '" & Texto(bodega) & "'  order by FechaDoc DESC , numero DESC"
        Dim cmd As New SqlClient.SqlCommand(query, cnn)
        Dim balance As Double

        Try
            oRss1 = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss1.DoQuery(query)
            balance = oRss1.Fields.Item("CalcPrice").Value
            LiberarObjetos(oRss1)
        Catch
            balance = 0
            LiberarObjetos(oRss1)
        End Try

        Return balance
    End Function

    ''' <summary>
    ''' Returns AcctName for an exact AcctCode with no prefix rule, unlike GetNombreCuenta. Any
    ''' failure returns "".
    ''' </summary>
    Public Function GetCuenta_Nombre(ByVal AcctCode As String) As String
        Dim Query As String = "Select AcctName FROM OACT WHERE AcctCode = '" + Texto(AcctCode) + "'"

        Try
            oRss1 = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss1.DoQuery(Query)
            Query = oRss1.Fields.Item("AcctName").Value
            LiberarObjetos(oRss1)
        Catch
            Query = ""
            LiberarObjetos(oRss1)
        End Try

        Return Query
    End Function

End Class
