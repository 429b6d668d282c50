' Reads and writes company data for the add-in through SAP Business One DI API recordsets, running
' HANA SQL built as strings and qualified by the schema name in BaseHANA. It keeps configuration
' rows in the user table @ZCON1 and lists a user's branches. It works out chart-of-accounts
' display width and segmented account codes, counts lines on purchase documents, and checks
' user-defined fields and tables. It also validates RUT check digits: Rut_Validate calls
' Rut_DigVer, which calls ValidateStructure. Most query methods get a new recordset from diCnn
' into the shared oRss, run one query, read a field of the current row and release it with
' LiberarObjetos. Text values are embedded after doubling single quotes.
Partial Public Class OBJSCORE_HANA

    Private App As SAPbouiCOM.Application
    Private str_valid_for As String = " "
    Private str_valid_for_Y As String = " "
    Private bRownumber As Boolean = True

    ''' <summary>
    ''' Shared by every instance and reassigned by almost every method, so it only holds the
    ''' recordset of the most recent call and must not be relied on between calls.
    ''' </summary>
    Public Shared oRss As SAPbobsCOM.Recordset

    Private VERIFICACATALOGO_HANA As VERIFICACATALOGO_HANA

#Region "Constructor"
    Sub New()
        App = EVENTOS.App1
    End Sub
#End Region

#Region "Config"
    Function GetConfig(ByVal clave As String) As System.Data.DataTable
        ' Doubling single quotes keeps a key containing an apostrophe inside the SQL literal
        ' instead of ending it.
        Dim sqlstr As String = "SELECT * FROM """ + BaseHANA + """.""@ZCON1"" WHERE ""U_Clave"" = '" + Replace(clave, "'", "''") + "'"
        Dim otabl As New System.Data.DataTable
        Try
            ' If the query fails, the message is shown and the new, empty DataTable is returned,
            ' so callers should check the row count rather than expect an exception.
            otabl = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetConfig")
        End Try
        Return otabl
    End Function
    Function GetDocVinculados() As Boolean
        ' IFNULL turns a missing setting into 'N', and TOP 1 means only one row is read even if
        ' CINF held more.
        Dim sqlstr As String = "SELECT TOP 1 IFNULL(""DocNmMtd"",'N') AS ""DocNmMtd"" FROM """ + BaseHANA + """.""CINF"" "
        Dim DocNmMtd As String
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlstr)
            DocNmMtd = oRss.Fields.Item("DocNmMtd").Value
        Catch ex As Exception
            MessageBox.Show(ex.Message + "  GetDocVinculados")
            ' A failed query is treated like a disabled setting, so the function returns False
            ' after showing the error.
            DocNmMtd = "N"
        End Try
        LiberarObjetos(oRss)
        ' Only an exact upper-case "Y" counts as enabled; "y", "N" or an empty value all give
        ' False.
        If DocNmMtd = "Y" Then
            Return True
        End If

        Return False
    End Function
    Function super_usuario(sUsuario As String) As Boolean
        ' Unlike most lookups here, there is no Try, so a database error reaches the caller; a
        ' NULL SUPERUSER is read as 'N'.
        Dim strsql As String = "SELECT IFNULL(""SUPERUSER"",'N') AS ""SUPER""  FROM """ + BaseHANA + """.""OUSR""   WHERE ""USER_CODE"" = '" & Replace(sUsuario, "'", "''") & "'"
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strsql)
        Dim superu As String = oRss.Fields.Item("SUPER").Value
        LiberarObjetos(oRss)
        If superu = "Y" Then
            Return True
        End If
        Return False
    End Function
    Function InsertConfig(ByVal Clave As String, ByVal tipoHON As String, ByVal sig_cert As Integer, ByVal IndNulo As String,
                          ByVal IndNdeb As String, ByVal showdec As String, ByVal showind As String, ByVal IndNDE As String,
                          ByVal IndNCE As String, ByVal IndBRV As String, ByVal UbcBol As String, ByVal Ind_Factcom As String,
                          ByVal strivaexe As String, ByVal striva As String,
                          ByVal TipoKardex As String, ByVal StrDi As String, ByVal str_LibExx As String) As Integer
        Dim strSQL As String
        Try
            ' Clave fills Code, Name and U_Clave alike, so a second insert with the same key
            ' collides on Code. sig_cert is concatenated unquoted because it is an Integer, while
            ' every text value has its quotes doubled.
            strSQL = "INSERT INTO """ + BaseHANA + """.""@ZCON1""  " _
                & "( ""Code"", ""Name"", ""U_Clave"" ,""U_WHType"", ""U_Sig_Cert"", ""U_Ind_Nulo"" ,""U_Ind_Ndeb"", ""U_ShowDec"", ""U_ShowInd"", ""U_Ind_NDE"" ,""U_Ind_NCE"", ""U_Ind_BRV"", ""U_Ubc_Bol"", ""U_Ind_Fcom"", ""U_Ivaexe"", ""U_Iva"", ""U_Kardex"", ""U_Indic_Di"", ""U_LibExx"" )" _
                & " VALUES ('" + Replace(Clave, "'", "''") + "','" + Replace(Clave, "'", "''") + "','" + Replace(Clave, "'", "''") + "','" & Replace(tipoHON, "'", "''") & "'," & sig_cert & ",'" & Replace(IndNulo, "'", "''") & "','" & Replace(IndNdeb, "'", "''") & "','" & Replace(showdec, "'", "''") & "','" & Replace(showind, "'", "''") &
                "','" & Replace(IndNDE, "'", "''") & "','" & Replace(IndNCE, "'", "''") & "','" & Replace(IndBRV, "'", "''") & "','" & Replace(UbcBol, "'", "''") & "','" & Replace(Ind_Factcom, "'", "''") & "','" & Replace(strivaexe, "'", "''") & "','" & Replace(striva, "'", "''") & "','" & Replace(TipoKardex, "'", "''") & "','" & Replace(StrDi, "'", "''") & "','" & Replace(str_LibExx, "'", "''") & "')"

            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strSQL)
            LiberarObjetos(oRss)
            ' 1 is returned only after the insert ran without an exception.
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message + " InsertConfig")
        End Try

    End Function
    Function UpdateConfig(ByVal Clave As String, ByVal tipoHon As String, ByVal sig_cert As Integer, ByVal IndNulo As String,
                          ByVal IndNdeb As String, ByVal showdec As String, ByVal showind As String, ByVal IndNDE As String,
                          ByVal IndNCE As String, ByVal IndBRV As String, ByVal UbcBol As String, ByVal Ind_Factcom As String,
                          ByVal strivaexe As String, ByVal striva As String,
                          ByVal TipoKardex As String, ByVal StrDi As String,
                          ByVal str_filler As String) As Integer
        Dim strSQL As String
        Try

            ' The row is found by U_Clave, not Code. The str_filler argument is what ends up in
            ' U_LibExx, and an update that matches no row still returns 1.
            strSQL = "UPDATE """ + BaseHANA + """.""@ZCON1"" SET ""U_WHType"" = '" + Replace(tipoHon, "'", "''") + "'," _
                & """U_Sig_Cert"" = " & sig_cert & ", ""U_Ind_Nulo"" = '" + Replace(IndNulo, "'", "''") + "', ""U_Ind_Ndeb"" = '" + Replace(IndNdeb, "'", "''") + "'," _
                & """U_ShowDec"" = '" + Replace(showdec, "'", "''") + "'," _
                & """U_ShowInd"" = '" + Replace(showind, "'", "''") + "'," _
                & """U_Ind_NDE"" = '" + Replace(IndNDE, "'", "''") + "'," _
                & """U_Ind_NCE"" = '" + Replace(IndNCE, "'", "''") + "'," _
                & """U_Ind_BRV"" = '" + Replace(IndBRV, "'", "''") + "'," _
                & """U_Ubc_Bol"" = '" + Replace(UbcBol, "'", "''") + "'," _
                & """U_Ind_Fcom"" = '" + Replace(Ind_Factcom, "'", "''") + "'," _
                & """U_Ivaexe"" = '" + Replace(strivaexe, "'", "''") + "'," _
                & """U_Iva"" = '" + Replace(striva, "'", "''") + "', ""U_Kardex"" = '" + Replace(TipoKardex, "'", "''") + "' " _
                & ", ""U_Indic_Di"" = '" + Replace(StrDi, "'", "''") + "' , ""U_LibExx"" = '" + Replace(str_filler, "'", "''") + "' " _
                & " WHERE ""U_Clave"" = '" + Replace(Clave, "'", "''") + "'"

            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strSQL)
            LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message + " UpdateConfig")
            ' 0 signals that the update threw; the error text has already been shown to the user.
            Return 0
        End Try

    End Function
#End Region

#Region "Branchs (Sucursales en Agentes / Emisores)"
    Function GetSucursalesUsuario(sUsuario As String, Optional sBrActivo As String = "Y", Optional bOpcTodas As Boolean = True) As System.Data.DataTable
        Dim sqlstr As String
        ' When branches are not active, only the single "Default" row below is produced.
        If sBrActivo = "Y" Then
            If bOpcTodas Then
                ' The -1 row is a placeholder on top of the list: "Todas" when an all-branches
                ' choice is wanted, otherwise a blank entry.
                sqlstr = "SELECT -1 AS ""BPLId"", 'Todas' AS ""NOMBRE"" FROM """ & BaseHANA & """.""OADM"" " & vbNewLine _
                    & "UNION ALL " & vbNewLine
            Else
                sqlstr = "SELECT -1 AS ""BPLId"", '' AS ""NOMBRE"" FROM """ & BaseHANA & """.""OADM"" " & vbNewLine _
                    & "UNION ALL " & vbNewLine
            End If
            ' The join to OADM on 1 = 1 only lets the WHERE test the company-wide MltpBrnchs flag,
            ' so the user's enabled branches from USR6 appear only when multiple branches are on.
            ' ORDER BY BPLId applies to the whole union, so the -1 placeholder sorts before
            ' non-negative branch ids.
            sqlstr = sqlstr & "SELECT ""OBPL"".""BPLId"", ""OBPL"".""BPLName"" AS ""NOMBRE"" FROM """ & BaseHANA & """.""OBPL"" " & vbNewLine _
                    & "INNER JOIN """ & BaseHANA & """.""USR6"" " & vbNewLine _
                    & "ON ""OBPL"".""BPLId"" = ""USR6"".""BPLId"" " & vbNewLine _
                    & "JOIN """ & BaseHANA & """.""OADM"" " & vbNewLine _
                    & "ON 1 = 1 " & vbNewLine _
                    & "WHERE " & vbNewLine _
                    & """OADM"".""MltpBrnchs"" = 'Y' " & vbNewLine _
                    & "AND ""OBPL"".""Disabled"" <> 'Y' " & vbNewLine _
                    & "AND ""USR6"".""UserCode"" = '" & Replace(sUsuario, "'", "''") & "' " & vbNewLine _
                    & "ORDER BY ""BPLId"""
        Else
            ' With sBrActivo other than "Y", the list is a single -1 "Default" entry and the user
            ' is not consulted.
            sqlstr = "SELECT -1 AS ""BPLId"", 'Default' AS ""NOMBRE"" FROM """ & BaseHANA & """.""OADM"" "
        End If

        Dim otabl As New System.Data.DataTable
        Try
            ' On a query error the user sees the message and gets an empty table back.
            otabl = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetSucursalesUsuario")
        End Try

        Return otabl
    End Function

    Function GetMultiBranchActivo() As String
        Dim strsql As String
        Dim otabl As New System.Data.DataTable
        ' A NULL flag is reported as 'N'; there is no Try here, so errors propagate.
        strsql = "SELECT IFNULL(""MltpBrnchs"",'N') AS ""MltpBrnchs"" FROM """ + BaseHANA + """.""OADM"""
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strsql)
        Dim MultiBranchActivo = oRss.Fields.Item("MltpBrnchs").Value
        LiberarObjetos(oRss)
        Return MultiBranchActivo

    End Function
    Function GetNombreSucursal(sSucursal As String) As String
        Dim strsql As String
        Dim otabl As New System.Data.DataTable
        ' The branch id is compared as a quoted text value against U_BPLId in the user table
        ' @ZBPL1, not against OBPL.
        strsql = "SELECT ""U_BPLName"" FROM """ + BaseHANA + """.""@ZBPL1"" WHERE ""U_BPLId"" = '" + Replace(sSucursal, "'", "''") + "'"
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strsql)
        Dim sNombreSucursal = oRss.Fields.Item("U_BPLName").Value
        LiberarObjetos(oRss)
        Return sNombreSucursal
    End Function

#End Region
#Region "ACTUALIZAR_TABLA_BRANCH"
    Public Sub ACTUALIZAR_TABLA_BRANCH()
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim strsql As String
        ' Passes the current values of Branch and UsuarioSap to the stored procedure, both
        ' quote-escaped.
        strsql = " CALL """ + BaseHANA + """.""SBO_SP_ACTUALIZA_BRANCH"" ('" + Replace(Branch, "'", "''") + "','" + Replace(UsuarioSap, "'", "''") + "')"
        Try
            oRss.DoQuery(strsql)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " ACTUALIZAR_TABLA_BRANCH()")
        End Try
        ' Released after the Try, so the recordset is freed whether or not the call failed.
        LiberarObjetos(oRss)
    End Sub

#End Region

#Region "Verificaciones"
    Public Function GetNotaCreditoCompra(ByVal Docnum As Integer, ByVal FolioNum As Integer) As Integer
        Dim Cant As Integer
        ' Counts the lines of the credit note identified by both DocNum and FolioNum that have a
        ' non-zero BaseRef and a BaseType of 18. A result above 0 means at least one such line
        ' exists.
        Dim sql As String = " SELECT COUNT(b.""DocEntry"") ""Cantidad"" " & _
                            " FROM """ + BaseHANA + """.""ORPC"" a " & _
                            "INNER JOIN """ + BaseHANA + """.""RPC1"" b ON a.""DocEntry"" = b.""DocEntry"" " & _
                            " WHERE a.""DocNum"" = " & Docnum & " AND a.""FolioNum"" = " & _
                            FolioNum & " AND IFNULL(b.""BaseRef"", 0) <> 0 AND b.""BaseType"" = 18 "
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql)
            Cant = oRss.Fields.Item("Cantidad").Value
            LiberarObjetos(oRss)
        Catch ex As Exception
            Cant = 0
            MessageBox.Show(ex.Message + " GetNotaCreditoCompra")
        End Try
        Return Cant
    End Function
    Function GetActivoFijo(ByVal Docnum As Integer, ByVal FolioNum As Integer) As Integer
        Dim Cant As Integer
        ' Counts item-type invoice lines whose item master has AssetItem = 'Y', for the invoice
        ' matching both DocNum and FolioNum.
        Dim sql As String = " SELECT COUNT(*) Cantidad FROM """ + BaseHANA + """.""OPCH"" a " & _
                            "INNER JOIN """ + BaseHANA + """.""PCH1"" b ON a.""DocEntry"" = b.""DocEntry"" " & _
                            " INNER JOIN """ + BaseHANA + """.""OITM"" c ON b.""ItemCode"" = c.""ItemCode"" " & _
                            " WHERE a.""DocNum"" = " & Docnum & " AND a.""FolioNum"" = " & FolioNum _
                            & " AND a.""DocType"" = 'I' AND c.""AssetItem"" = 'Y'"
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql)
            Cant = oRss.Fields.Item("Cantidad").Value
            LiberarObjetos(oRss)
        Catch
            ' Errors are swallowed without a message, so a failure reads the same as "no asset
            ' lines".
            Cant = 0
        End Try
        Return Cant
    End Function
    Function LargoCta(ByVal str As String) As Integer
        Dim val As Integer
        ' With account segmentation on, the length is the number of segments plus the sum of their
        ' sizes plus 1. Otherwise it is the longest FormatCode in OACT. For example, three
        ' segments of sizes 3, 2 and 4 give 3 + 9 + 1 = 13.
        Dim sql As String = " SELECT CASE" & _
                " WHEN (SELECT ""EnbSgmnAct"" FROM """ + BaseHANA + """.""CINF"") = 'Y' " & _
                " THEN ( SELECT ((COUNT(*) + SUM(""Size"")) + 1) FROM """ + BaseHANA + """.""OASG"")" & _
                " ELSE (SELECT MAX(LENGTH(""FormatCode"")) AS largo FROM """ + BaseHANA + """.""OACT"") END AS ""Size"" " & _
                " "
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql)
            val = oRss.Fields.Item("Size").Value
            LiberarObjetos(oRss)
        Catch
            val = 20
        End Try
        ' The length is scaled by 6: 13 becomes 78, and a failed query falls back to 20, returning
        ' 120.
        Return val * 6
    End Function
    Function Getcta_formateada(ByVal val1 As String) As String
        Dim val2 As String
        ' Under segmentation, the CASE on the segment count picks an expression that joins
        ' Segment_0 to Segment_(n-1) with '-'. For example, two segments "110" and "01" give
        ' "110-01". More than 10 segments, or segmentation off, return FormatCode unchanged. The
        ' row is found by its FormatCode.
        Dim sql As String = " SELECT " & vbNewLine & _
                " CASE WHEN (SELECT ""EnbSgmnAct"" FROM """ + BaseHANA + """.""CINF"") = 'Y' " & vbNewLine & _
                " THEN " & vbNewLine & _
                " CASE (SELECT COUNT(*) FROM """ + BaseHANA + """.""OASG"")" & vbNewLine & _
                " WHEN 1 THEN ""Segment_0"" " & vbNewLine & _
                " WHEN 2 THEN ""Segment_0"" + '-' + ""Segment_1"" " & vbNewLine & _
                " WHEN 3 THEN ""Segment_0"" + '-' + ""Segment_1"" + '-' + ""Segment_2"" " & vbNewLine & _
                " WHEN 4 THEN ""Segment_0"" + '-' + ""Segment_1"" + '-' + ""Segment_2"" + '-' + ""Segment_3"" " & vbNewLine & _
                " WHEN 5 THEN ""Segment_0"" + '-' + ""Segment_1"" + '-' + ""Segment_2"" + '-' + ""Segment_3"" + '-' + ""Segment_4"" " & vbNewLine & _
                " WHEN 6 THEN ""Segment_0"" + '-' + ""Segment_1"" + '-' + ""Segment_2"" + '-' + ""Segment_3"" + '-' + ""Segment_4"" + '-' + ""Segment_5"" " & vbNewLine & _
                " WHEN 7 THEN ""Segment_0"" + '-' + ""Segment_1"" + '-' + ""Segment_2"" + '-' + ""Segment_3"" + '-' + ""Segment_4"" + '-' + ""Segment_5"" + '-' + ""Segment_6"" " & vbNewLine & _
                " WHEN 8 THEN ""Segment_0"" + '-' + ""Segment_1"" + '-' + ""Segment_2"" + '-' + ""Segment_3"" + '-' + ""Segment_4"" + '-' + ""Segment_5"" + '-' + ""Segment_6"" + '-' + ""Segment_7"" " & vbNewLine & _
                " WHEN 9 THEN ""Segment_0"" + '-' + ""Segment_1"" + '-' + ""Segment_2"" + '-' + ""Segment_3"" + '-' + ""Segment_4"" + '-' + ""Segment_5"" + '-' + ""Segment_6"" + '-' + ""Segment_7"" + '-' + ""Segment_8"" " & vbNewLine & _
                " WHEN 10 THEN ""Segment_0"" + '-' + ""Segment_1"" + '-' + ""Segment_2"" + '-' + ""Segment_3"" + '-' + ""Segment_4"" + '-' + ""Segment_5"" + '-' + ""Segment_6"" + '-' + ""Segment_7"" + '-' + ""Segment_8"" + '-' + ""Segment_9"" " & vbNewLine & _
                " ELSE ""FormatCode""" & vbNewLine & _
                " END " & vbNewLine & _
                " ELSE " & vbNewLine & _
                " ""FormatCode"" " & vbNewLine & _
                " END AS ""cuenta""" & " FROM """ + BaseHANA + """.""OACT"" WHERE ""FormatCode"" = '" & Replace(val1, "'", "''") & "' "

        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql)
            val2 = oRss.Fields.Item("cuenta").Value
            LiberarObjetos(oRss)
        Catch
            ' Any error, including a missing account, yields an empty string, and the recordset is
            ' still released.
            val2 = ""
            LiberarObjetos(oRss)
        End Try
        Return val2
    End Function
    Function GetCta_EnbSgmnAct(ByVal val1 As String) As Boolean
        Dim res As String
        ' The val1 argument does not take part in the query; only the company's EnbSgmnAct flag
        ' decides the result.
        Dim sql As String = " SELECT ""EnbSgmnAct"" FROM """ + BaseHANA + """.""CINF"" "
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql)
            res = oRss.Fields.Item("EnbSgmnAct").Value
            LiberarObjetos(oRss)
        Catch
            res = ""
            LiberarObjetos(oRss)
        End Try
        If res = "Y" Then
            Return True
        Else
            Return False
        End If

    End Function

    Function GetDescripción(Tabla As String, Campo As String, Condicion As String) As String
        Dim sql As String
        Dim des As String
        ' Doubling double quotes lets the column and table names sit inside quoted identifiers
        ' without breaking them.
        Dim sCampo As String = Replace(Campo, """", """""")
        Dim sTabla As String = Replace(Tabla, """", """""")
        If Condicion = "" Then
            sql = "SELECT """ + sCampo + """ AS ""A"" FROM """ + BaseHANA + """.""" + sTabla + """ "
        Else
            ' Condicion is appended as-is after WHERE, so the caller must pass a complete
            ' predicate with its own literals already quoted and escaped.
            sql = "SELECT """ + sCampo + """ AS ""A"" " & _
                  " FROM """ + BaseHANA + """.""" + sTabla + """ WHERE " + Condicion + ""
        End If

        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql)
            des = oRss.Fields.Item("A").Value
            LiberarObjetos(oRss)
        Catch
            des = ""
            LiberarObjetos(oRss)
        End Try
        Return des
    End Function
    Function Rut_Validate(ByVal Rut As String) As Boolean
        Dim Pos As Boolean
        Dim DigitoVerificador As String
        Dim ssrut As String
        Dim d As String
        ' Este procedimiento Valida o De-Valida un Digito Verificador ingresado
        ' Devuelve True or False

        ssrut = Replace(Trim(Rut), ".", "")
        ' Takes the last character as the entered check digit, compared in upper case so "k"
        ' matches "K".
        d = Right(ssrut, 1)
        Pos = True
        ' Rut_DigVer returns "Error en Estructura" when the structure check fails, and that never
        ' equals a single character, so a malformed RUT makes this False.
        DigitoVerificador = Rut_DigVer(ssrut)

        ' Only the entered digit is upper-cased; Rut_DigVer already returns "K" in upper case.
        If DigitoVerificador = UCase(d) Then

            Pos = True

        Else

            Pos = False

        End If

        Rut_Validate = Pos

    End Function
    Function Rut_DigVer(ByVal Rut As String) As String
        Dim i As Integer
        Dim Rutt As String
        Dim Ponderador As Integer
        Dim Total As Long
        Dim Multiplicador As Long
        Dim Mult As String
        Dim DigVer As String
        Dim ssrut As String

        ' Esta Funcion Retorna el Digito Verificador

        Total = 0
        ' Dots are stripped, so "12.345.678-5" and "12345678-5" are handled the same.
        ssrut = Replace(Trim(Rut), ".", "")
        If ValidateStructure(ssrut) Then

            ' Dropping the last two characters removes the hyphen and the entered check digit,
            ' leaving only the body digits.
            Rutt = Mid(ssrut, 1, Len(ssrut) - 2)

            Ponderador = 2

            ' Digits are weighted from the rightmost one: weights 2 to 7 for the first six, then
            ' 2, 3 and upward from the seventh.
            For i = 0 To Len(Rutt) - 1
                If i <= 5 Then

                    Ponderador = 2 + i

                Else

                    Ponderador = i - 4

                End If
                ' Len(Rutt) - i walks the body from right to left. For "1-9" the body is "1", so
                ' the total is 1 × 2 = 2.
                Total = Total + (CDbl(Mid(Rutt, Len(Rutt) - i, 1)) * Ponderador)

            Next i


            ' With total 2, the remainder is 2, and the Case Else gives (2 - 11) × -1 = 9, so
            ' "1-9" is valid.
            Multiplicador = Total Mod 11
            ' Subtracting 11 maps remainder 0 to -11, giving "0", and remainder 1 to -10, giving
            ' "K". Every other remainder r becomes the digit 11 - r.
            Select Case Multiplicador - 11

                Case -11
                    Mult = "0"
                Case -10
                    Mult = "K"
                Case Else
                    Mult = CStr((Multiplicador - 11) * -1)
            End Select

            DigVer = Mult

        Else

            ' This sentinel text is returned instead of a digit, so callers that compare against
            ' one character treat it as a mismatch.
            DigVer = "Error en Estructura"

        End If

        Rut_DigVer = DigVer
    End Function
    ''' <summary>
    ''' A RUT shorter than 2 characters gives False. With exactly 2 characters the body is empty
    ''' and the result is False.
    ''' </summary>
    Private Function ValidateStructure(ByVal Rut As String) As Boolean

        ' Devuelve un Booleano que indica si la estructura del RUT es aceptable.

        Dim Largo As Integer
        Dim Pos As Boolean

        Largo = Len(Rut)
        If Largo < 2 Then Return False
        Pos = True

        ' The character before the check digit must be a hyphen.
        If Mid(Rut, Largo - 1, 1) <> "-" Then Pos = False
        ' Everything before the hyphen must pass IsNumeric; dots have already been removed by the
        ' callers.
        If Not IsNumeric(Mid(Rut, 1, Largo - 2)) Then Pos = False
        ' The check digit must be 0 to 9 or K in either case.
        If Not ((Mid(Rut, Largo, 1) >= "0" And Mid(Rut, Largo, 1) <= "9") Or (UCase(Mid(Rut, Largo, 1)) = "K")) Then Pos = False

        ValidateStructure = Pos
    End Function
#End Region
#Region "Funciones generales de verificación"

    Function Verifica_Existe_Campo(ByVal tabla As String, ByVal Campo As String) As Integer
        Dim val As String = ""
        Try
            Dim nVal As Integer = -1
            ' MAX over the matching rows gives the field's FieldID, and IFNULL turns "no such
            ' field" into -1.
            val = "SELECT IFNULL(MAX(""FieldID""), -1) AS ""SEQ"" FROM """ + BaseHANA + """.""CUFD"" WHERE ""TableID"" = '" + Replace(tabla, "'", "''") + "' AND ""AliasID"" = '" + Replace(Campo, "'", "''") + "'"
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(val)
            nVal = oRss.Fields.Item("SEQ").Value
            LiberarObjetos(oRss)
            Return nVal
        Catch ex As Exception
            MessageBox.Show(ex.Message + " Verifica_Existe_Campo")
            LiberarObjetos(oRss)
            ' After an error the function shows the message and returns 0.
            Return 0
        End Try

    End Function

    Function Verifica_Existe_Tabla_Usuario(ByVal tabla As String) As Boolean
        Dim val As String = ""
        Try
            Dim nVal As Integer = -1
            ' The table is reported as existing only when its TblNum is greater than 0.
            val = "SELECT IFNULL(""TblNum"",-1) AS ""T"" FROM """ + BaseHANA + """.""OUTB"" WHERE ""TableName"" = '" + Replace(tabla, "'", "''") + "'"
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(val)
            nVal = oRss.Fields.Item("T").Value
            LiberarObjetos(oRss)
            If nVal > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message + "  Verifica_Existe_Tabla_Usuario")
        End Try
        Return False
    End Function

    Function Verifica_Elementos_Indice_en_UKD1(ByVal tabla As String) As Integer
        Dim sqlstr As String
        ' Counts every UKD1 row for the table; there is no Try, so errors reach the caller.
        sqlstr = "SELECT COUNT(*) as ""T"" FROM """ + BaseHANA + """.""UKD1"" WHERE ""TableName"" = '" + Replace(tabla, "'", "''") + "'"
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(sqlstr)
        Dim Cantidad As Integer = oRss.Fields.Item("T").Value
        LiberarObjetos(oRss)
        Return Cantidad

    End Function

    Public Function Rescata_ultima_Secuencia(ByVal tabla As String) As Integer
        Dim strsql As String
        ' Returns the highest FieldID defined for the table, or 0 when the table has no user
        ' fields yet.
        strsql = "SELECT IFNULL(MAX(""FieldID""), 0) AS ""SEQ"" FROM """ + BaseHANA + """.""CUFD"" WHERE ""TableID"" = '" + Replace(tabla, "'", "''") + "'"
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strsql)
        Dim SEQ As Integer = oRss.Fields.Item("SEQ").Value
        LiberarObjetos(oRss)
        Return SEQ
    End Function

#End Region

End Class
