' Runs SQL against the SAP Business One company database. It covers the add-on's configuration
' table [@ZCON1], branch lists and the multi-branch flag, account-code length and formatting,
' user-table and user-field metadata, and counts of document lines; it also computes and checks
' RUT check digits. Each query method builds its text by concatenation, escaping string arguments
' with SqlTexto. It then either calls DoQueryResultDT for a DataTable, or puts a new Recordset
' into the shared oRss field, reads one field of the current row and hands oRss to LiberarObjetos.
' Writes to [@ZCON1] are quoted a second time and sent through the stored procedure
' SP_PROCEDIMIENTO_SQL. Rut_Validate depends on Rut_DigVer, which depends on ValidateStructure;
' several query methods have no Try and let exceptions reach the caller.
Partial Public Class OBJSCORE_SQL

    Private App As SAPbouiCOM.Application
    ''' <summary>
    ''' Shared, so every instance and every method writes the same field; each method creates, uses
    ''' and passes it to LiberarObjetos before returning, so a caller should not keep a reference to
    ''' it across calls.
    ''' </summary>
    Public Shared oRss As SAPbobsCOM.Recordset ' 16-04-2014 SE TRASPASO A PUBLIC
    Private str_valid_for As String = " "
    Private str_valid_for_Y As String = " "
    ''' <summary>
    ''' Set only by GetMultiBranchActivo; the local variables of the same name in
    ''' GetMultiBranchActivo and GetNombreSucursal shadow it.
    ''' </summary>
    Private flag_branch As String
    Public aux_Lname As String = ""

    Sub New()
        ' Takes the UI application object from Eventos.App1, so Eventos must already hold it when
        ' an instance is created.
        Me.App = Eventos.App1
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a T-SQL string literal, e.g. O'Brien
    ''' becomes O''Brien; every string argument concatenated into SQL below goes through it.
    ''' </summary>
    Private Shared Function SqlTexto(ByVal valor As String) As String
        Return Replace(valor, "'", "''")
    End Function

    Public Function GetConfig(ByVal clave As String) As DataTable

        Dim strSQL As String = "Select * from dbo.[@ZCON1] WHERE U_Clave = '" & SqlTexto(clave) & "'"
        Dim dtResultado As New DataTable

        Try
            dtResultado = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return dtResultado
    End Function

    ''' <summary>
    ''' The same Clave is written to Code, Name and U_Clave, so a row added here can be found by
    ''' either Code or U_Clave (GetIva_Exe looks up by Code, the other readers by U_Clave). Returns
    ''' 1 when the query raised no exception, 0 after showing the error.
    ''' </summary>
    Public Function InsertConfig(ByVal Clave As String, ByVal tipoHON As String, ByVal sig_cert As Integer, ByVal IndNulo As String, ByVal IndNdeb As String, ByVal showdec As String, ByVal showind As String, ByVal IndNDE As String, ByVal IndNCE As String, ByVal IndBRV As String, ByVal UbcBol As String, ByVal Ind_Factcom As String, ByVal strivaexe As String, ByVal striva As String, ByVal TipoKardex As String, ByVal StrDi As String, ByVal str_LibExx As String) As Integer

        Dim Str_SQL As String

        Try

            Str_SQL = "INSERT INTO [@ZCON1] " & _
            " ( [Code],[Name],[U_Clave] ,[U_WHType],[U_Sig_Cert],[U_Ind_Nulo] ,[U_Ind_Ndeb],[U_ShowDec],[U_ShowInd],[U_Ind_NDE] ,[U_Ind_NCE],[U_Ind_BRV],[U_Ubc_Bol],[U_Ind_Fcom],[U_Ivaexe],[U_Iva],[U_Kardex],[U_Indic_Di],[U_LibExx] " & _
            " ) " & _
            " VALUES ('" & SqlTexto(Clave) & "','" & SqlTexto(Clave) & "','" & SqlTexto(Clave) & "','" & SqlTexto(tipoHON) & "'," & sig_cert & ",'" & SqlTexto(IndNulo) & "','" & SqlTexto(IndNdeb) & "','" & SqlTexto(showdec) & "','" & SqlTexto(showind) & "','" & SqlTexto(IndNDE) & "','" & SqlTexto(IndNCE) & "','" & SqlTexto(IndBRV) & "','" & SqlTexto(UbcBol) & "','" & SqlTexto(Ind_Factcom) & "','" & SqlTexto(strivaexe) & "','" & SqlTexto(striva) & "','" & SqlTexto(TipoKardex) & "','" & SqlTexto(StrDi) & "','" & SqlTexto(str_LibExx) & "') "

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Quotes are doubled a second time so the whole INSERT fits in one literal passed to
            ' the procedure. A value such as O'Brien is O''Brien after SqlTexto and O''''Brien
            ' here; the outer literal turns it back into O''Brien, which the inner INSERT reads as
            ' O'Brien.
            Str_SQL = Replace(Str_SQL, "'", "''")
            Str_SQL = "EXEC SP_PROCEDIMIENTO_SQL '" & Str_SQL & "'"
            oRss.DoQuery(Str_SQL)

            LiberarObjetos(oRss)

            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            LiberarObjetos(oRss)
            Return 0
        End Try

    End Function

    Public Function UpdateConfig(ByVal Clave As String, ByVal tipoHon As String, ByVal sig_cert As Integer, ByVal IndNulo As String, ByVal IndNdeb As String, ByVal showdec As String, ByVal showind As String, ByVal IndNDE As String, ByVal IndNCE As String, ByVal IndBRV As String, ByVal UbcBol As String, ByVal Ind_Factcom As String, ByVal strivaexe As String, ByVal striva As String, ByVal TipoKardex As String, ByVal StrDi As String, ByVal str_LibExx As String) As Integer

        Dim Str_SQL As String

        Try


            Str_SQL = "UPDATE [@ZCON1] " & _
            " Set U_WHType = '" & SqlTexto(tipoHon) & "',U_sig_cert = " & sig_cert & ", U_Ind_Nulo = '" & SqlTexto(IndNulo) & "', U_Ind_NDeb = '" & SqlTexto(IndNdeb) & "',U_ShowDec = '" & SqlTexto(showdec) & "',U_ShowInd = '" & SqlTexto(showind) & "',U_Ind_NDE = '" & SqlTexto(IndNDE) & "',U_Ind_NCE = '" & SqlTexto(IndNCE) & "',U_Ind_BRV = '" & SqlTexto(IndBRV) & "',U_Ubc_Bol = '" & SqlTexto(UbcBol) & "',U_Ind_Fcom = '" & SqlTexto(Ind_Factcom) & "', U_Ivaexe = '" & SqlTexto(strivaexe) & "',U_Iva = '" & SqlTexto(striva) & "', U_Kardex = '" & SqlTexto(TipoKardex) & "', U_Indic_Di = '" & SqlTexto(StrDi) & "',U_LibExx = '" & SqlTexto(str_LibExx) & _
            "'  WHERE U_clave = '" & SqlTexto(Clave) & "'"


            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Str_SQL = Replace(Str_SQL, "'", "''")
            Str_SQL = "EXEC SP_PROCEDIMIENTO_SQL '" & Str_SQL & "'"
            oRss.DoQuery(Str_SQL)

            LiberarObjetos(oRss)

            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            LiberarObjetos(oRss)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Builds the branch list for a user. With sBrActivo "Y" the result has a first row with BPLId
    ''' -1, labelled 'Todas' or left blank depending on bOpcTodas, followed by the user's enabled
    ''' branches. Any other sBrActivo yields a single -1 'Default' row.
    ''' </summary>
    Public Function GetSucursalesUsuario(sUsuario As String, Optional sBrActivo As String = "Y", Optional bOpcTodas As Boolean = True) As DataTable
        Dim Str_SQL As String

        If sBrActivo = "Y" Then
            If bOpcTodas Then
                ' The sentinel row is selected from OADM, which supplies one row per company, and
                ' UNION ALL keeps it even if a branch had the same values.
                Str_SQL = "SELECT -1 AS BPLId, 'Todas' AS NOMBRE FROM OADM " & vbCrLf &
                      "UNION ALL " & vbCrLf
            Else
                Str_SQL = "SELECT -1 AS BPLId, '' AS NOMBRE FROM OADM " & vbCrLf &
                      "UNION ALL " & vbCrLf
            End If

            ' The join to OADM on 1 = 1 only exposes the company's MltpBrnchs flag to the WHERE
            ' clause, so no branch rows come back unless multiple branches are enabled. ORDER BY
            ' applies to the whole union, which puts the -1 row first.
            Str_SQL = Str_SQL & "SELECT OBPL.BPLId, OBPL.BPLName AS NOMBRE FROM OBPL " & vbCrLf &
                      "INNER JOIN USR6 " & vbCrLf &
                      "ON OBPL.BPLId = USR6.BPLId " & vbCrLf &
                      "JOIN OADM " & vbCrLf &
                      "ON 1 = 1 " & vbCrLf &
                      "WHERE " & vbCrLf &
                      "OADM.MltpBrnchs = 'Y' " & vbCrLf &
                      "AND OBPL.Disabled <> 'Y' " & vbCrLf &
                      "AND USR6.UserCode = '" & SqlTexto(sUsuario) & "' " & vbCrLf &
                      "ORDER BY BPLId"
        Else
            ' Querys que se utilizan cuando las sucursales NO están activadas
            Str_SQL = "SELECT -1 AS BPLId, 'Default' AS NOMBRE FROM OADM "
        End If


        Dim dt_Resultado As New DataTable
        Try
            dt_Resultado = DoQueryResultDT(Str_SQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSucursalesUsuario")
        End Try

        ' On a query error this is the empty table created above, not Nothing.
        Return dt_Resultado

    End Function

    ''' <summary>
    ''' ISNULL maps a missing flag to 'N', so callers get "Y" or "N" (or whatever else the column
    ''' holds). The value is also cached in the flag_branch field. There is no Try, so database
    ''' errors propagate.
    ''' </summary>
    Public Function GetMultiBranchActivo() As String

        Dim flag_branch As String
        Dim dt_Resultado As New DataTable

        Dim strSQL As String = "SELECT ISNULL(MltpBrnchs,'N') AS MltpBrnchs FROM OADM"

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strSQL)

        flag_branch = oRss.Fields.Item("MltpBrnchs").Value

        LiberarObjetos(oRss)

        Me.flag_branch = flag_branch

        Return flag_branch

    End Function

    Public Function GetNombreSucursal(sSucursal As String) As String

        Dim flag_branch As String

        Dim strSQL As String = "SELECT U_BPLName FROM [@ZBPL1] WHERE U_BPLId = '" & SqlTexto(sSucursal) & "'"

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strSQL)

        flag_branch = oRss.Fields.Item("U_BPLName").Value

        LiberarObjetos(oRss)

        Return flag_branch

    End Function

    Public Sub ACTUALIZAR_TABLA_BRANCH()
        Dim query As String

        Try
            ' Passes the current branch and SAP user from Eventos to the stored procedure
            ' SBO_SP_ACTUALIZA_BRANCH, so both must be set before this is called.
            query = " EXEC SBO_SP_ACTUALIZA_BRANCH '" & SqlTexto(Eventos.Branch) & "','" & SqlTexto(Eventos.UsuarioSap) & "'"

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(query)
            LiberarObjetos(oRss)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            LiberarObjetos(oRss)
        End Try
    End Sub

    ''' <summary>
    ''' Counts lines of the A/P credit memo with this DocNum and FolioNum that have a non-zero
    ''' BaseRef and BaseType 18, i.e. lines copied from a purchase invoice. A query error also
    ''' returns 0, so 0 means either none or failure.
    ''' </summary>
    Public Function GetNotaCreditoCompra(Docnum As Integer, FolioNum As Integer) As Integer
        Dim strSql As String

        strSql = " select count(b.docentry) Cantidad  " & _
                "from ORPC a inner join rpc1 b on a.DocEntry = b.DocEntry  " & _
                "where a.DocNum = " & Docnum & " And a.FolioNum = " & FolioNum & _
                "and ISNULL(b.baseref, 0) <> 0 and b.BaseType = 18 "

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strSql)

            Dim Cantidad As Integer = oRss.Fields.Item("Cantidad").Value()
            LiberarObjetos(oRss)
            Return Cantidad

        Catch ex As Exception
            LiberarObjetos(oRss)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Counts item lines of the purchase invoice matched by DocNum and FolioNum whose item master
    ''' marks the item as a fixed asset; service-type invoices (DocType other than 'I') always count
    ''' 0. Errors also return 0.
    ''' </summary>
    Public Function GetActivoFijo(Docnum As Integer, FolioNum As Integer) As Integer
        Dim strSql As String

        strSql = " SELECT COUNT(*) Cantidad FROM OPCH a inner join pch1 b on a.DocEntry = b.DocEntry " & _
                 " inner join OITM c on b.ItemCode = c.ItemCode " & _
                 " WHERE a.DocNum = " & Docnum & " And a.FolioNum = " & FolioNum & _
                 " AND a.DocType = 'I' and c.AssetItem = 'Y'"

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strSql)

            Dim Cantidad As Integer = oRss.Fields.Item("Cantidad").Value()
            LiberarObjetos(oRss)
            Return Cantidad

        Catch ex As Exception
            LiberarObjetos(oRss)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Estimates a display width for account codes. With segmentation enabled, the character count
    ''' is the sum of segment sizes plus one per segment plus one, e.g. three segments of 4, 2 and 3
    ''' give 9 + 3 + 1 = 13. Otherwise it is the longest FormatCode in OACT. The result is that
    ''' count times 6, so 13 becomes 78.
    ''' </summary>
    Public Function LargoCta(ByVal str1 As String) As Integer
        Dim strSql As String
        Dim largo As Integer

        strSql = " select CASE WHEN (SELECT EnbSgmnAct from CINF) = 'Y' " & _
                 " THEN ( SELECT ((COUNT(*) + SUM(Size)) + 1) from OASG) " & _
                 " ELSE (select max(len(FormatCode)) as largo " & _
                 " from OACT) END  AS Size  "

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strSql)

            largo = CType(oRss.Fields.Item("Size").Value(), Integer)

            LiberarObjetos(oRss)
        Catch ex As Exception
            ' Fallback when the query fails, which makes the returned width 120.
            largo = 20
            LiberarObjetos(oRss)
        End Try

        Return largo * 6

    End Function

    ''' <summary>
    ''' Formats an account given by FormatCode. With segmentation enabled, it joins Segment_0 to
    ''' Segment_n-1 with hyphens, where n is the number of rows in OASG. Otherwise, or with more
    ''' than 10 segments, it returns FormatCode unchanged. A query error returns an empty string.
    ''' </summary>
    Public Function Getcta_formateada(ByVal val1 As String) As String

        Dim strSql As String
        Dim cuenta As String

        ' The inner CASE fixes the number of segments concatenated, e.g. with 3 rows in OASG the
        ' result is Segment_0-Segment_1-Segment_2.
        strSql = " select " & vbCrLf & _
                 " CASE WHEN (SELECT EnbSgmnAct from CINF) = 'Y' " & vbCrLf & _
                 "  THEN " & vbCrLf & _
                 " CASE (select COUNT(*) from OASG )" & vbCrLf & _
                 " when  1  then Segment_0 " & vbCrLf & _
                 " when  2  then Segment_0 + '-' + Segment_1 " & vbCrLf & _
                 " when  3  then Segment_0 + '-' + Segment_1 + '-' + Segment_2 " & vbCrLf & _
                 " when  4  then Segment_0 + '-' + Segment_1 + '-' + Segment_2 + '-' + Segment_3 " & vbCrLf & _
                 " when  5  then Segment_0 + '-' + Segment_1 + '-' + Segment_2 + '-' + Segment_3 + '-' + Segment_4 " & vbCrLf & _
                 " when  6  then Segment_0 + '-' + Segment_1 + '-' + Segment_2 + '-' + Segment_3 + '-' + Segment_4 + '-' + Segment_5 " & vbCrLf & _
                 " when  7  then Segment_0 + '-' + Segment_1 + '-' + Segment_2 + '-' + Segment_3 + '-' + Segment_4 + '-' + Segment_5 + '-' + Segment_6 " & vbCrLf & _
                 " when  8  then Segment_0 + '-' + Segment_1 + '-' + Segment_2 + '-' + Segment_3 + '-' + Segment_4 + '-' + Segment_5 + '-' + Segment_6 + '-' + Segment_7 " & vbCrLf & _
                 " when  9  then Segment_0 + '-' + Segment_1 + '-' + Segment_2 + '-' + Segment_3 + '-' + Segment_4 + '-' + Segment_5 + '-' + Segment_6 + '-' + Segment_7 + '-' + Segment_8 " & vbCrLf & _
                 " when  10 then Segment_0 + '-' + Segment_1 + '-' + Segment_2 + '-' + Segment_3 + '-' + Segment_4 + '-' + Segment_5 + '-' + Segment_6 + '-' + Segment_7 + '-' + Segment_8 + '-' + Segment_9 " & vbCrLf & _
                 " else FormatCode" & vbCrLf & _
                 " END " & vbCrLf & _
                 "ELSE " & vbCrLf & _
                 " FormatCode " & vbCrLf & _
                 " end as cuenta  from oact WHERE FormatCode = '" & SqlTexto(val1) & "' "

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRss.DoQuery(strSql)

            cuenta = oRss.Fields.Item("cuenta").Value()

            LiberarObjetos(oRss)
        Catch ex As Exception
            cuenta = ""
            LiberarObjetos(oRss)
        End Try

        Return cuenta

    End Function

    ''' <summary>
    ''' Returns True only when CINF.EnbSgmnAct is exactly "Y"; a query error sets the result to an
    ''' empty string and therefore returns False. The argument does not affect the query.
    ''' </summary>
    Public Function GetCta_EnbSgmnAct(ByVal val1 As String) As Boolean

        Dim strSql As String
        Dim Resultado As String

        strSql = " SELECT EnbSgmnAct from CINF "
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRss.DoQuery(strSql)

            Resultado = oRss.Fields.Item("EnbSgmnAct").Value()

            LiberarObjetos(oRss)
        Catch ex As Exception
            Resultado = ""
            LiberarObjetos(oRss)
        End Try

        If Resultado = "Y" Then Return True Else Return False

    End Function

    Public Function GetDescripción(ByVal Tabla As String, ByVal Campo As String, ByVal Condicion As String) As String
        Dim CodiArt As String
        Dim strSql As String
        If Condicion = "" Then
            strSql = "Select '" & SqlTexto(Campo) & "' AS A FROM '" & SqlTexto(Tabla) & "'"
        Else
            strSql = "Select '" & SqlTexto(Campo) & "' AS A FROM '" & SqlTexto(Tabla) & "' WHERE '" & SqlTexto(Condicion) & "'"

        End If
        Try

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strSql)

            CodiArt = oRss.Fields.Item("A").Value()
            LiberarObjetos(oRss)
        Catch ex As Exception
            CodiArt = ""
            LiberarObjetos(oRss)
        End Try
        ' An empty string is returned whenever the query or the read of column A fails.
        Return CodiArt
    End Function
    ''' <summary>
    ''' Compares the last character of the trimmed, dot-free RUT, upper-cased, with the digit
    ''' computed by Rut_DigVer. When the structure is invalid, Rut_DigVer returns a whole phrase,
    ''' which can never equal one character, so the result is False.
    ''' </summary>
    Public Function Rut_Validate(ByVal Rut As String) As Boolean

        Dim R1 As String = Trim(Rut) 'Elimina espacios de inicio y fin de cadena
        R1 = (Replace(R1, ".", "")) 'Elimina todos los "."
        Dim DV1 As String 'Para guardar el digito verificador contenido en la cadena
        Dim DV2 As String 'Para guardar el Digito verificador calculado por el modulo 11

        DV1 = Right(R1, 1) 'rescata ultimo digito (Verificador) en Rut

        DV2 = Rut_DigVer(R1) 'Calcula DV

        'COMPARAR RUT CALCULADO CON EL EXTRAIDO DE LA CADENA

        If DV2 = UCase(DV1) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Computes the modulo-11 check digit of a RUT written as digits, hyphen and one check
    ''' character, with dots allowed. It returns "0" to "9", "K", or the text "Error en Estructura"
    ''' when ValidateStructure rejects the input.
    ''' </summary>
    Public Function Rut_DigVer(ByVal Rut As String) As String
        Dim DV As String 'Almacena el Digito verificador
        Dim R1 As String = Trim(Rut) 'Elimina espacios de inicio y fin de cadena
        R1 = (Replace(R1, ".", "")) 'Elimina todos los "."
        Dim RutNum As String
        Dim Total As Long
        Dim K As Integer, m As Integer

        'Estructura -> 12345678-1

        'Que la estructura del rut (12.345.678-1) sea la Correcta
        If ValidateStructure(R1) Then

            ' Drops the hyphen and the check character, e.g. "12345678-5" leaves "12345678".
            RutNum = Mid(R1, 1, Len(R1) - 2) ' se rescatan los numeros de Rut

            'se multiplica por 2, 3, 4, 5, 6, 7 cada uno de sus digitos( tomados de derecha a izquierda)
            'hasta ocupar todos los digitos del numero

            m = 2

            ' Digits are read right to left. K 0 to 5 uses weights 2 to 7; from K = 6 the weight
            ' is K - 4, so the cycle restarts at 2 and repeats 2 to 7 for numbers up to 12 digits
            ' long.
            For K = 0 To Len(RutNum) - 1
                If K <= 5 Then
                    m = 2 + K
                Else
                    m = K - 4
                End If
                ' For 12345678 the digits 8,7,6,5,4,3,2,1 take weights 2,3,4,5,6,7,2,3, giving
                ' 16+21+24+25+24+21+4+3 = 138.
                Total = Total + m * CDbl(Mid(RutNum, Len(RutNum) - K, 1))
            Next

            'obtiene el modulo de total con 11 (resto de la division de total por 11)

            K = Total Mod 11

            ' 138 Mod 11 is 6 and 11 - 6 = 5, so the check digit is "5". A remainder of 0 gives
            ' 11, mapped to "0", and a remainder of 1 gives 10, mapped to "K".
            Select Case 11 - K
                Case 11
                    DV = "0"
                Case 10
                    DV = "K"
                Case Else
                    DV = CStr(11 - K)
            End Select

        Else
            DV = "Error en Estructura"
        End If

        Return DV


    End Function
    ''' <summary>
    ''' Requires a hyphen as the second-to-last character, digits before it, and 0-9 or K last.
    ''' Input shorter than two characters returns False.
    ''' </summary>
    Private Function ValidateStructure(ByVal Rut As String) As Boolean
        Dim LargoRut As Integer = Len(Rut)
        If LargoRut < 2 Then Return False
        ' All three checks run even after one fails; the result is True only if none of them
        ' cleared it.
        Dim Resultado As Boolean = True 'Se parte de la base que la estructura es válida
        'Para que la estructura sea válida el penúltimo carácter debe ser el guion

        'mid = la funcion mid es para extraer caracteres

        If Not Mid(Rut, LargoRut - 1, 1) = "-" Then
            Resultado = False
        End If
        '.    Los caracteres anteriores al guion deben ser números
        If Not IsNumeric(Mid(Rut, 1, LargoRut - 2)) Then
            Resultado = False
        End If

        ' solo ultimo caracter puede ser numero o K

        If Not ((Mid(Rut, LargoRut, 1) >= "0" And Mid(Rut, LargoRut, 1) <= "9") Or UCase(Mid(Rut, LargoRut, 1)) = "K") Then
            Resultado = False
        End If

        Return Resultado

    End Function

    ''' <summary>
    ''' Returns the highest FieldId in CUFD for this table and field alias, or -1 when there is
    ''' none, since MAX over no rows yields NULL and ISNULL replaces it. After an error it shows a
    ''' message box and returns 0.
    ''' </summary>
    Public Function Verifica_Existe_Campo(ByVal tabla As String, ByVal Campo As String) As Integer
        Dim strsql As String = ""
        Try
            Dim SEQ As Integer = -1
            strsql = "Select ISNULL(max(FieldId), -1) AS SEQ from CUFD where TableID = '" & SqlTexto(tabla) & "' AND AliasId = '" & SqlTexto(Campo) & "'"

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsql)

            SEQ = CType(oRss.Fields.Item("SEQ").Value(), Integer)

            LiberarObjetos(oRss)
            Return SEQ
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Verifica_Existe_Campo")
            LiberarObjetos(oRss)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reads max_length of the column called Name in the SQL Server catalog for the given table.
    ''' For nvarchar columns this value is in bytes, twice the character count. Nothing catches
    ''' errors here.
    ''' </summary>
    Public Function largo_name_tabla(tabla As String) As Integer

        Dim strsql As String = "SELECT max_length From sys.columns c Join sys.tables t  On c.object_id = t.object_id WHERE t.name = '" & SqlTexto(tabla) & "' and C.Name = 'Name' "

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strsql)

        Dim i As Integer = CType(oRss.Fields.Item("max_length").Value(), Integer)

        LiberarObjetos(oRss)
        Return i
    End Function

    ''' <summary>
    ''' Reports whether OUTB holds a user table with this name and a TblNum above zero. If an
    ''' exception occurs, the message is shown and the function returns its default value, False.
    ''' </summary>
    Public Function Verifica_Existe_Tabla_Usuario(ByVal tabla As String) As Boolean
        ' FUNCION CHEQUEA SI EXISTE UNA TABLA DE USUARIO.
        Dim strsql As String = ""
        Dim YN As Integer = -1
        Try
            strsql = "Select ISNULL(TblNum,-1) as I from OUTB where TableName = '" & SqlTexto(tabla) & "'"

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsql)

            YN = CType(oRss.Fields.Item("I").Value(), Integer)
            LiberarObjetos(oRss)

            If YN > 0 Then
                Verifica_Existe_Tabla_Usuario = True
            Else
                Verifica_Existe_Tabla_Usuario = False
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message & "  Verifica_Existe_Tabla_Usuario")
            LiberarObjetos(oRss)
        End Try
    End Function

    ''' <summary>
    ''' Counts the UKD1 rows registered for the table; there is no Try, so database errors
    ''' propagate.
    ''' </summary>
    Public Function Verifica_Elementos_Indice_en_UKD1(ByVal tabla As String) As Integer

        Dim strsql As String
        Dim Cantidad As Integer
        Dim dtSQL2 As New DataTable

        strsql = "Select count(*) AS A FROM UKD1 where TableName = '" & SqlTexto(tabla) & "'"
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        oRss.DoQuery(strsql)

        Cantidad = CType(oRss.Fields.Item("A").Value(), Integer)

        LiberarObjetos(oRss)
        Return Cantidad

    End Function

    ''' <summary>
    ''' Returns the highest FieldId in CUFD for the table, or 0 when it has no fields; unlike
    ''' Verifica_Existe_Campo, the empty case is 0 rather than -1.
    ''' </summary>
    Public Function Rescata_ultima_Secuencia(ByVal tabla As String) As Integer
        Dim strsql As String
        Dim SEQ As Integer

        strsql = "Select ISNULL(max(FieldId), 0) AS SEQ from CUFD where TableID = '" & SqlTexto(tabla) & "'"

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strsql)

        SEQ = CType(oRss.Fields.Item("SEQ").Value(), Integer)

        LiberarObjetos(oRss)
        Return SEQ

    End Function

    ''' <summary>
    ''' Reads U_ShowInd from the configuration row with key "1". A missing row makes Rows(0) throw,
    ''' which the Catch turns into False, as does any value other than "Y".
    ''' </summary>
    Public Function Imprime_Indicador() As Boolean
        Dim Resultado As Boolean
        Dim dtResultado As New DataTable
        Try

            dtResultado = GetConfig("1")


            If dtResultado.Rows(0)("U_ShowInd") = "Y" Then
                Resultado = True
            Else
                Resultado = False
            End If
        Catch
            Resultado = False

        End Try

        Return Resultado


    End Function

    ''' <summary>
    ''' Same pattern as Imprime_Indicador for U_ShowDec: True only when the key-"1" row exists and
    ''' the flag is "Y".
    ''' </summary>
    Public Function Imprime_decimales() As Boolean
        Dim Resultado As Boolean
        Dim dtResultado As New DataTable
        Try

            dtResultado = GetConfig("1")


            If dtResultado.Rows(0)("U_Showdec") = "Y" Then
                Resultado = True
            Else
                Resultado = False
            End If
        Catch
            Resultado = False

        End Try

        Return Resultado


    End Function

    ''' <summary>
    ''' Reads U_Ind_Nulo for U_clave '1', reusing strSql to hold the result; an error returns an
    ''' empty string.
    ''' </summary>
    Public Function GetINdicadorNulo() As String
        Dim strSql As String = "Select U_Ind_Nulo FROM [@ZCON1] WHERE U_clave = '1'"
        Try

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strSql)

            strSql = oRss.Fields.Item("U_Ind_Nulo").Value()
            LiberarObjetos(oRss)
        Catch ex As Exception
            strSql = ""
            LiberarObjetos(oRss)
        End Try
        Return strSql
    End Function

    ''' <summary>
    ''' Looks the row up by Code = '1', not U_Clave. ISNULL turns a null column into an empty
    ''' string, and a query error also returns an empty string.
    ''' </summary>
    Public Function GetIva_Exe() As String
        Dim strSql As String = ""
        strSql = "select isnull(u_ivaexe, '') IVAEXE from dbo.[@ZCON1] where Code = '1'"
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strSql)

            strSql = oRss.Fields.Item("IVAEXE").Value()
            LiberarObjetos(oRss)
        Catch ex As Exception
            strSql = ""
            LiberarObjetos(oRss)
        End Try
        Return strSql
    End Function

End Class
