Imports System.IO
Imports System.Data.Odbc
''' <summary>
''' Runs lookups and writes against tables in the HANA schema named by Generales.BaseHANA, using the
''' company connection held by Eventos.diCnn. Each query string is built by concatenation, and text
''' values go through EscapeSql first. Reads use either a DI API recordset or
''' OBJSCORE_HANA.DoQueryResultDT, and recordsets are passed to OBJSCORE_HANA.LiberarObjetos after a
''' successful run.
''' </summary>
Public Class OBJSCOREREPORTS_HANA

    ''' <summary>
    ''' Taken once in the constructor from Eventos.diCnn, so that connection must already be set
    ''' when an instance is created. Several methods below call Eventos.diCnn directly instead of
    ''' this field.
    ''' </summary>
    Private SAP As SAPbobsCOM.Company
    ''' <summary>
    ''' One recordset field is shared by every method, and each call replaces it with a new
    ''' recordset. Two calls on the same instance must therefore not overlap.
    ''' </summary>
    Private oRecordSet As SAPbobsCOM.Recordset

    Public Sub New()
        SAP = Eventos.diCnn
    End Sub
    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
    ''' becomes O''Neil. It is applied only to values placed between quotes; integer values are
    ''' concatenated as they are.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal valor As String) As String
        Return Replace(valor, "'", "''")
    End Function
    ''' <summary>
    ''' Reads the U_Showdec flag from the configuration row with key "1", and only the exact value
    ''' "Y" gives True. Any error falls to False, including an empty table where Rows(0) fails.
    ''' </summary>
    Function Imprime_decimales() As Boolean
        Dim dtConfig As New DataTable
        Try
            dtConfig = GetConfig("1")
            If dtConfig.Rows(0)("U_Showdec") = "Y" Then
                Imprime_decimales = True
            Else
                Imprime_decimales = False
            End If
        Catch ex As Exception
            Imprime_decimales = False
        End Try
    End Function
    ''' <summary>
    ''' Works like Imprime_decimales but reads U_ShowInd, so a missing configuration row or a failed
    ''' query yields False rather than an exception.
    ''' </summary>
    Function Imprime_Indicador() As Boolean
        Dim dtConfig As New DataTable
        Try
            dtConfig = GetConfig("1")
            If dtConfig.Rows(0)("U_ShowInd") = "Y" Then
                Imprime_Indicador = True
            Else
                Imprime_Indicador = False
            End If
        Catch ex As Exception
            Imprime_Indicador = False
        End Try

    End Function

    ''' <summary>
    ''' Returns the warehouse name for the code, or the placeholder "** No Registrada **" when the
    ''' query finds no rows.
    ''' </summary>
    Public Function GetDescBodega(ByVal Bodega As String) As String
        Dim descBod As String
        Dim sqlstr As String
        descBod = "** No Registrada **"
        sqlstr = "Select * from """ & Generales.BaseHANA & """.""OWHS"" WHERE ""WhsCode"" = '" & EscapeSql(Bodega) & "'"
        oRecordSet = SAP.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecordSet.DoQuery(sqlstr)
        If oRecordSet.RecordCount > 0 Then descBod = oRecordSet.Fields.Item("WhsName").Value
        OBJSCORE_HANA.LiberarObjetos(oRecordSet)
        Return descBod
    End Function
    ''' <summary>
    ''' Looks up LicTradNum for a business partner by matching both CardCode and CardType, so a code
    ''' stored under a different card type is not matched.
    ''' </summary>
    Public Function GetBPRUT(ByVal Cardtype As String, ByVal CardCode As String) As String
        Dim RUT As String
        Dim sqlstr As String
        sqlstr = "Select ""LicTradNum"" FROM """ & Generales.BaseHANA & """.""OCRD"" WHERE ""CardCode"" = '" & EscapeSql(CardCode) & "' and ""CardType"" = '" & EscapeSql(Cardtype) & "'"
        oRecordSet = SAP.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecordSet.DoQuery(sqlstr)
        RUT = oRecordSet.Fields.Item("LicTradNum").Value
        OBJSCORE_HANA.LiberarObjetos(oRecordSet)
        Return RUT
    End Function
    Public Function GetConfig(ByVal clave As String) As DataTable
        Dim sqlstr As String
        sqlstr = "Select * from """ & Generales.BaseHANA & """.""@ZCON1"" WHERE ""U_Clave"" = '" & EscapeSql(clave) & "'"
        Try
            Dim objrs As New DataTable
            Try
                objrs = OBJSCORE_HANA.DoQueryResultDT(sqlstr)
            Catch ex As Exception
                MessageBox.Show(ex.Message & "  GetConfig ")
            End Try
            Return objrs
        Catch ex As OdbcException
            MessageBox.Show(ex.Message)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Function
    Public Function InsertZHON(ByVal ano As Integer, ByVal rut As String, ByVal nombre As String, ByVal Bruto_01 As Decimal, ByVal Reten_01 As Decimal, ByVal Bruto_02 As Decimal, ByVal Reten_02 As Decimal, ByVal Bruto_03 As Decimal, ByVal Reten_03 As Decimal, ByVal Bruto_04 As Decimal, ByVal Reten_04 As Decimal, ByVal Bruto_05 As Decimal, ByVal Reten_05 As Decimal, ByVal Bruto_06 As Decimal, ByVal Reten_06 As Decimal, ByVal Bruto_07 As Decimal, ByVal Reten_07 As Decimal, ByVal Bruto_08 As Decimal, ByVal Reten_08 As Decimal, ByVal Bruto_09 As Decimal, ByVal Reten_09 As Decimal, ByVal Bruto_10 As Decimal, ByVal Reten_10 As Decimal, ByVal Bruto_11 As Decimal, ByVal Reten_11 As Decimal, ByVal Bruto_12 As Decimal, ByVal Reten_12 As Decimal, ByVal Bruto_Acum As Decimal, ByVal Reten_Acum As Decimal, ByVal certif As Integer) As Integer
        Dim sqlstr As String
        ' The first value joins the four-digit year to the eight-digit certificate, e.g. ano 2023
        ' and certif 15 give 202300000015. The second value is the text '2023-<rut>(<branch>)'.
        ' Decimals are formatted with the current culture and any comma becomes a dot, so 1234,5
        ' is written as 1234.5.
        sqlstr = "INSERT INTO """ & Generales.BaseHANA & """.""@ZHON1"" VALUES (" & Format(ano, "0000") & Format(certif, "00000000") & ",'" & Format(ano, "0000") & "-" & EscapeSql(Trim(rut)) & "(" & Eventos.Branch & ")'," & ano & ",'" & EscapeSql(Trim(rut)) & "','" & EscapeSql(Trim(nombre)) & "'," & Bruto_01.ToString.Replace(",", ".") & "," & Reten_01.ToString.Replace(",", ".") & "," & Bruto_02.ToString.Replace(",", ".") & "," & Reten_02.ToString.Replace(",", ".") & "," & Bruto_03.ToString.Replace(",", ".") & "," & Reten_03.ToString.Replace(",", ".") & "," & Bruto_04.ToString.Replace(",", ".") & "," & Reten_04.ToString.Replace(",", ".") & "," & Bruto_05.ToString.Replace(",", ".") & "," & Reten_05.ToString.Replace(",", ".") & "," & Bruto_06.ToString.Replace(",", ".") & "," & Reten_06.ToString.Replace(",", ".") & "," & Bruto_07.ToString.Replace(",", ".") & "," & Reten_07.ToString.Replace(",", ".") & "," & Bruto_08.ToString.Replace(",", ".") & "," & Reten_08.ToString.Replace(",", ".") & "," & Bruto_09.ToString.Replace(",", ".") & "," & Reten_09.ToString.Replace(",", ".") & "," & Bruto_10.ToString.Replace(",", ".") & "," & Reten_10.ToString.Replace(",", ".") & "," & Bruto_11.ToString.Replace(",", ".") & "," & Reten_11.ToString.Replace(",", ".") & "," & Bruto_12.ToString.Replace(",", ".") & "," & Reten_12.ToString.Replace(",", ".") & "," & Bruto_Acum.ToString.Replace(",", ".") & "," & Reten_Acum.ToString.Replace(",", ".") & "," & certif & "," & Eventos.Branch & ")"
        Try
            oRecordSet = SAP.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet.DoQuery(sqlstr)
            OBJSCORE_HANA.LiberarObjetos(oRecordSet)
            InsertZHON = 1
        Catch ex As Exception
            InsertZHON = 0
        End Try
    End Function
    ''' <summary>
    ''' Condicion is appended after WHERE exactly as given, so the caller supplies the whole
    ''' predicate with its own quoting. True only means the statement ran without an exception.
    ''' </summary>
    Public Function DeleteZHON(ByVal Condicion As String) As Boolean
        Dim sqlstr As String
        sqlstr = "Delete FROM """ & Generales.BaseHANA & """.""@ZHON1"" where " & Condicion
        Try
            oRecordSet = SAP.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet.DoQuery(sqlstr)
            OBJSCORE_HANA.LiberarObjetos(oRecordSet)
            DeleteZHON = True
        Catch ex As Exception
            DeleteZHON = False
        End Try
    End Function
    Public Function GetZIPC(ByVal ano As Integer) As DataTable
        Dim sqlstr As String
        sqlstr = "Select * from """ & Generales.BaseHANA & """.""@ZIPC1"" WHERE ""U_ano"" = " & ano
        Dim objrs As New DataTable
        Try
            objrs = OBJSCORE_HANA.DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZIPC")
        End Try
        Return objrs
    End Function
    Public Function UpdateConfig(ByVal Clave As String, ByVal tipoHon As String, ByVal sig_cert As Integer, ByVal IndNulo As String, ByVal IndNdeb As String, ByVal showdec As String, ByVal showind As String, ByVal IndNDE As String, ByVal IndNCE As String, ByVal str_LibExx As String) As Integer
        Dim sqlstr As String
        Try
            sqlstr = "UPDATE """ & Generales.BaseHANA & """.""@ZCON1"" set ""U_WHType"" = '" & EscapeSql(tipoHon) & "',""U_Sig_Cert"" = " & sig_cert & ", ""U_Ind_Nulo"" = '" & EscapeSql(IndNulo) & "', ""U_Ind_Ndeb"" = '" & EscapeSql(IndNdeb) & "',""U_ShowDec"" = '" & EscapeSql(showdec) & "',""U_ShowInd"" = '" & EscapeSql(showind) & "',""U_Ind_NDE"" = '" & EscapeSql(IndNDE) & "',""U_Ind_NCE"" = '" & EscapeSql(IndNCE) & "' , ""U_LibExx"" = '" & EscapeSql(str_LibExx) & "'  WHERE ""U_Clave"" = '" & EscapeSql(Clave) & "'"
            oRecordSet = SAP.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet.DoQuery(sqlstr)
            OBJSCORE_HANA.LiberarObjetos(oRecordSet)
            UpdateConfig = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            OBJSCORE_HANA.LiberarObjetos(oRecordSet)
            UpdateConfig = 0
            Exit Function
        End Try
        UpdateConfig = 1
    End Function
    ''' <summary>
    ''' Codes whose first three characters are "_SY" are matched against AcctCode, and all other
    ''' codes against FormatCode.
    ''' </summary>
    Public Function GetNombreCuenta(ByVal AcctCode As String, ByVal excel As Boolean) As String
        Dim sqlstr As String
        Dim nombCuent As String
        If Mid(AcctCode, 1, 3) = "_SY" Then
            sqlstr = "Select ""AcctName"" FROM """ & Generales.BaseHANA & """.""OACT"" WHERE ""AcctCode"" = '" & EscapeSql(AcctCode) & "'"
        Else
            sqlstr = "Select ""AcctName"" FROM """ & Generales.BaseHANA & """.""OACT"" WHERE ""FormatCode"" = '" & EscapeSql(AcctCode) & "'"
        End If
        Try
            oRecordSet = SAP.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet.DoQuery(sqlstr)
            nombCuent = oRecordSet.Fields.Item("AcctName").Value
            OBJSCORE_HANA.LiberarObjetos(oRecordSet)
        Catch
            nombCuent = ""
        End Try
        ' For non-Excel output the name is cut to its first 30 characters, while Excel output
        ' keeps the full name. A lookup that throws gives an empty string.
        If Not excel Then
            Return Mid(nombCuent, 1, 30)
        Else
            Return nombCuent
        End If
    End Function
    ''' <summary>
    ''' Reads ExcelPath from the first OADM row and returns an empty string if anything throws.
    ''' </summary>
    Public Function GetExcelPath() As String
        Dim sqlstr As String
        Dim path As String
        sqlstr = "Select TOP 1 ""ExcelPath"" FROM """ & Generales.BaseHANA & """.""OADM"""
        Try
            oRecordSet = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet.DoQuery(sqlstr)

            path = oRecordSet.Fields.Item("ExcelPath").Value
            OBJSCORE_HANA.LiberarObjetos(oRecordSet)
        Catch ex As Exception
            path = ""
            OBJSCORE_HANA.LiberarObjetos(oRecordSet)
        End Try

        Return path
    End Function

    Public Function GetVersion_SQL(ByVal condicion As String) As Boolean
        Dim vers As String
        Dim vers_num As Integer = 0
        vers_num = 9000000


        If vers_num > 8000001 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Maps an internal AcctCode to its FormatCode, returning "" if the lookup throws.
    ''' GetCuenta_Nombre reads the name using the same internal code.
    ''' </summary>
    Public Function GetCuenta_Codigo(ByVal AcctCode As String) As String
        Dim sqlstr As String
        Dim nombCuent As String

        sqlstr = "Select ""FormatCode"" FROM """ & Generales.BaseHANA & """.""OACT"" WHERE ""AcctCode"" = '" & EscapeSql(AcctCode) & "'"
        Try

            oRecordSet = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet.DoQuery(sqlstr)
            nombCuent = oRecordSet.Fields.Item("FormatCode").Value
            OBJSCORE_HANA.LiberarObjetos(oRecordSet)
        Catch
            nombCuent = ""
        End Try
        Return nombCuent
    End Function
    ''' <summary>
    ''' Returns the Balance of the latest KARDEX row for the item with FechaCont strictly before
    ''' fecha_ini. Rows are ordered by FechaDoc, then Numero, both descending, so among rows with
    ''' the same date the highest Numero wins. Returns 0 if the query or the field read throws.
    ''' </summary>
    Public Function Get_balance_inicial(ByVal Articulo As String, ByVal fecha_ini As String) As Double
        Dim value As Double
        Dim sqlstr As String
        oRecordSet = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' fecha_ini is inserted without quotes, so the caller must pass text that is already a
        ' valid SQL date expression or literal.
        sqlstr = "select top 1 ""Balance"" from """ & Generales.BaseHANA & """.""KARDEX"" WHERE ""FechaCont"" < " & fecha_ini & " and ""Articulo"" = '" & EscapeSql(Articulo) & "' order by ""FechaDoc"" DESC  , ""Numero"" DESC"
        Try
            oRecordSet.DoQuery(sqlstr)
            value = oRecordSet.Fields.Item("Balance").Value
            OBJSCORE_HANA.LiberarObjetos(oRecordSet)
        Catch
            value = 0
        End Try
        Return value

    End Function
    ''' <summary>
    ''' Selects the same KARDEX row as Get_balance_inicial but returns its CalcPrice, or 0 if the
    ''' query or read throws.
    ''' </summary>
    Public Function Get_calcprice_inicial(ByVal Articulo As String, ByVal fecha_ini As String) As Double
        Dim value As Double
        Dim sqlstr As String
        oRecordSet = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        sqlstr = "select top 1 ""CalcPrice"" from """ & Generales.BaseHANA & """.""KARDEX"" WHERE ""FechaCont"" < " & fecha_ini & " and ""Articulo"" = '" & EscapeSql(Articulo) & "' order by ""FechaDoc"" DESC  , ""Numero"" DESC"

        Try
            oRecordSet.DoQuery(sqlstr)
            value = oRecordSet.Fields.Item("CalcPrice").Value
            OBJSCORE_HANA.LiberarObjetos(oRecordSet)
        Catch
            value = 0
        End Try
        Return value

    End Function
    ''' <summary>
    ''' Warehouse-level form of Get_balance_inicial: it uses the same latest-row rule but only
    ''' considers rows whose Bodega matches.
    ''' </summary>
    Public Function Get_balance_bod_inicial(ByVal Articulo As String, ByVal fecha_ini As String, ByVal bodega As String) As Double
        Dim value As Double
        Dim sqlstr As String
        oRecordSet = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        sqlstr = "select top 1 ""Balance"" from """ & Generales.BaseHANA & """.""KARDEX"" WHERE ""FechaCont"" < " & fecha_ini & " and ""Articulo"" = '" & EscapeSql(Articulo) & "'  and ""Bodega"" =  '" & EscapeSql(bodega) & "' order by ""FechaDoc"" DESC , ""Numero"" DESC"

        Try
            oRecordSet.DoQuery(sqlstr)
            value = oRecordSet.Fields.Item("Balance").Value
            OBJSCORE_HANA.LiberarObjetos(oRecordSet)
        Catch
            value = 0
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Returns the CalcPrice of the latest KARDEX row before fecha_ini for the item in that Bodega,
    ''' or 0 on error, using the same ordering as the other KARDEX lookups.
    ''' </summary>
    Public Function Get_calcprice_bod_inicial(ByVal Articulo As String, ByVal fecha_ini As String, ByVal bodega As String) As Double
        Dim value As Double
        Dim sqlstr As String
        oRecordSet = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        sqlstr = "select top 1 ""CalcPrice"" from """ & Generales.BaseHANA & """.""KARDEX"" WHERE ""FechaCont"" < " & fecha_ini & " and ""Articulo"" = '" & EscapeSql(Articulo) & "' and ""Bodega"" =  '" & EscapeSql(bodega) & "'  order by ""FechaDoc"" DESC , ""Numero"" DESC"

        Try
            oRecordSet.DoQuery(sqlstr)
            value = oRecordSet.Fields.Item("CalcPrice").Value
            OBJSCORE_HANA.LiberarObjetos(oRecordSet)
        Catch
            value = 0
        End Try
        Return value

    End Function
    ''' <summary>
    ''' Looks up AcctName by internal AcctCode only, never by FormatCode, and returns the name
    ''' without truncation. Returns "" if the lookup throws.
    ''' </summary>
    Public Function GetCuenta_Nombre(ByVal AcctCode As String) As String
        oRecordSet = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim sqlstr As String
        Dim nombCuent As String

        sqlstr = "Select ""AcctName"" FROM """ & Generales.BaseHANA & """.""OACT"" WHERE ""AcctCode"" = '" & EscapeSql(AcctCode) & "'"

        Try
            oRecordSet.DoQuery(sqlstr)
            nombCuent = oRecordSet.Fields.Item("AcctName").Value
            OBJSCORE_HANA.LiberarObjetos(oRecordSet)
        Catch
            nombCuent = ""
        End Try
        Return nombCuent
    End Function
End Class
