Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms

Partial Public Class OBJSCORE_SQL

    Public Sub VerificaZNul()
        Dim existecampo_U_origen As Boolean
        Dim dt As DataTable
        ' Any column whose name contains ORIG is taken to mean U_ORIG_DOC exists, and that flag
        ' picks the column list for both the copy and the reinsert.
        dt = GetCamposTabla("@ZNUL1", "Column_NAme LIKE '%ORIG%'")
        If dt.Rows.Count > 0 Then existecampo_U_origen = True Else existecampo_U_origen = False
        ' The branch column that InsertNulos fills is copied too where the table has it.
        Dim campo_U_BPLId As String = ""
        If GetCamposTabla("@ZNUL1", "Column_NAme = 'U_BPLId'").Rows.Count > 0 Then campo_U_BPLId = ", U_BPLId"

        Dim str As String
        Dim ntotal_registros As Integer
        ' Renumbering happens only when at least one hyphenated code exists; with none the table
        ' is left untouched.
        str = "Select Count(Code) as Valor From [@ZNUL1] where Code Like '%-%'"
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(str)
        ntotal_registros = oRss.Fields.Item("Valor").Value
        LiberarObjetos(oRss)
        If ntotal_registros > 0 Then
            If existecampo_U_origen = False Then
                str = "select identity(int, 1,1) as code, U_TIPO, U_DOCUM, U_NUMERO, U_FECHA, U_RUT, U_DESCRIP, U_FOLIO, U_INDIC" & campo_U_BPLId & " into #t1 from [@znul1]"
            Else
                str = "select identity(int, 1,1) as code, U_TIPO, U_DOCUM, U_NUMERO, U_FECHA, U_RUT, U_DESCRIP, U_FOLIO, U_INDIC, U_ORIG_DOC" & campo_U_BPLId & " into #t1 from [@znul1]"
            End If


            ' The copy runs before the transaction starts; if it fails, the method exits before
            ' the delete, so @ZNUL1 keeps its rows.
            Try
                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(str)
                ntotal_registros = 1
                LiberarObjetos(oRss)
            Catch ex As Exception
                ntotal_registros = 0
                LiberarObjetos(oRss)
            End Try
            If ntotal_registros = 0 Then Exit Sub

            ' The delete and the reinsert share one diCnn transaction, and any error rolls it back
            ' while it is still open, so the table is not left empty. #t1 is dropped only after
            ' the commit.
            Try
                diCnn.StartTransaction()
                str = "Delete from [@znul1]"
                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(str)
                LiberarObjetos(oRss)
                If existecampo_U_origen = False Then
                    ' right('00000000' + convert(varchar(8),code),8) pads the identity with
                    ' leading zeros to eight characters, for example 7 to 00000007.
                    str = "insert into [@znul1] (Code, Name, U_TIPO, U_DOCUM, U_NUMERO, U_FECHA, U_RUT, U_DESCRIP, U_FOLIO, U_INDIC" & campo_U_BPLId & ") select right('00000000' + convert(varchar(8),code),8) as code, right('00000000' + convert(varchar(8),code),8) as name, U_TIPO, U_DOCUM, U_NUMERO, U_FECHA, U_RUT, U_DESCRIP, U_FOLIO, U_INDIC" & campo_U_BPLId & " from #t1"
                Else
                    str = "insert into [@znul1] (Code, Name, U_TIPO, U_DOCUM, U_NUMERO, U_FECHA, U_RUT, U_DESCRIP, U_FOLIO, U_INDIC, U_ORIG_DOC" & campo_U_BPLId & ") select right('00000000' + convert(varchar(8),code),8) as code, right('00000000' + convert(varchar(8),code),8) as name, U_TIPO, U_DOCUM, U_NUMERO, U_FECHA, U_RUT, U_DESCRIP, U_FOLIO, U_INDIC, U_ORIG_DOC" & campo_U_BPLId & " from #t1"
                End If

                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' The statement is passed to SP_PROCEDIMIENTO_SQL as one quoted argument, so its
                ' own quotes are doubled first: '00000000' becomes ''00000000'' inside the wrapper
                ' and reaches the server as the original literal.
                str = Replace(str, "'", "''")
                str = "EXEC SP_PROCEDIMIENTO_SQL '" & str & "'"
                oRss.DoQuery(str)
                LiberarObjetos(oRss)
                diCnn.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                str = "Drop table #t1"
                str = "EXEC SP_PROCEDIMIENTO_SQL '" & str & "'"
                oRss.DoQuery(str)
                LiberarObjetos(oRss)

            Catch ex As Exception
                If diCnn.InTransaction Then
                    diCnn.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                End If
                MessageBox.Show(ex.Message + "  VerificaZNul")
                LiberarObjetos(oRss)
            End Try
        End If

    End Sub


    Public Function GetNulos(ByVal tipo As String, ByVal docum As Integer, ByVal numero As Integer, ByVal desde As String, ByVal hasta As String, ByVal fecha As String, ByVal strorigen As String, Optional ByVal branch As String = "") As DataTable
        Dim strSQL As String
        Dim dt_return As New System.Data.DataTable
        tipo = Replace(tipo, "'", "''")
        ' Three argument combinations get a fixed query; the third matches only with docum = 0 and
        ' then also requires U_DOCUM = '0'.
        If tipo = "" And numero = 0 And docum = 0 And desde = "" And hasta = "" And fecha = "" Then
            strSQL = "Select * from dbo." + Chr(91) + "@ZNUL1" + Chr(93) + " WHERE 1 = 1 "
        End If

        If tipo <> "" And numero = 0 And docum = 0 And desde = "" And hasta = "" And fecha = "" Then
            strSQL = "Select * from dbo." + Chr(91) + "@ZNUL1" + Chr(93) + " WHERE U_TIPO = '" + tipo + "'"
        End If

        If tipo <> "" And numero <> 0 And docum = 0 And desde = "" And hasta = "" And fecha = "" Then
            strSQL = "Select * from dbo." + Chr(91) + "@ZNUL1" + Chr(93) + " WHERE U_TIPO = '" + tipo + "' and U_DOCUM = '" & docum & "' and U_NUMERO = '" & numero & "'"
        End If

        If tipo <> "" And numero = 0 And docum = 0 And desde <> "" And hasta = "" And fecha = "" Then
            strSQL = "Select * from dbo." + Chr(91) + "@ZNUL1" + Chr(93) + " WHERE U_TIPO = '" + tipo + "' and U_FECHA >= " + desde
        End If
        ' strSQL starts as Nothing, and VB evaluates Nothing = "" as True, so this fallback runs
        ' whenever no combination above matched and adds one condition per set argument.
        If strSQL = "" Then
            strSQL = "Select * from dbo." + Chr(91) + "@ZNUL1" + Chr(93) + " WHERE 1 = 1 "
            If tipo <> "" Then strSQL = strSQL & " and U_TIPO = '" + tipo + "'"
            If docum <> 0 Then strSQL = strSQL & " and U_DOCUM = '" & docum & "'"
            If numero <> 0 Then strSQL = strSQL & " and U_NUMERO = '" & numero & "'"
            If desde <> "" Then strSQL = strSQL & " and U_FECHA >= " + desde
            If hasta <> "" Then strSQL = strSQL & " and U_FECHA <= " + hasta
            If fecha <> "" Then strSQL = strSQL & " and U_FECHA = " + fecha
        End If

        ' Any strorigen other than C, an empty one included, selects rows with U_ORIG_DOC <> 'C';
        ' rows whose U_ORIG_DOC is NULL satisfy neither comparison in SQL and are never returned.
        If strorigen = "C" Then
            strSQL = strSQL & " AND U_ORIG_DOC = 'C' "
        Else
            strSQL = strSQL & " AND U_ORIG_DOC <> 'C' "
        End If

        If branch <> "" Then
            strSQL = strSQL & " AND U_BPLId = '" & Replace(branch, "'", "''") & "' "
        End If

        Try
            dt_return = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetNulos")
        End Try

        Return dt_return

    End Function
    Public Function GetNulos(ByVal desde As String, ByVal hasta As String, ByVal tipo_vta_com As String) As DataTable
        Dim strSQL As String
        Dim dt_return As New System.Data.DataTable

        tipo_vta_com = Replace(tipo_vta_com, "'", "''")

        strSQL = "Select U_TIPO AS TIPO, U_DOCUM AS DOCUM, U_NUMERO AS NUMERO," +
            "U_FECHA AS FECHA,U_RUT AS RUT, U_DESCRIP AS DESCRIPCION, U_FOLIO AS FOLIO," +
            "U_INDIC AS CLASIF, U_ORIG_DOC AS ORIGEN " +
            " from dbo.[@ZNUL1] " +
            " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE [@ZNUL1].U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) " +
            "JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " +
            " WHERE U_FECHA BETWEEN " + desde + " AND " + hasta + " AND U_ORIG_DOC = '" + tipo_vta_com + "'" +
            " ORDER BY U_TIPO, U_NUMERO"


        ACTUALIZAR_TABLA_BRANCH()

        Try
            dt_return = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetNulos2")
        End Try

        Return dt_return

    End Function


    Public Function InsertNulos(ByVal tipo As String, ByVal docum As Integer, ByVal numero As Integer, ByVal fecha As String, ByVal rut As String, ByVal glosa As String, ByVal folio As String, ByVal Indicador As String, ByVal strorigen As String, ByVal branch As String) As Integer
        Dim str As String
        Dim nultimo_code As String


        str = "select isnull(max(code),'0') as Valor from [@ZNUL1]"
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str)
            nultimo_code = oRss.Fields.Item("Valor").Value
            LiberarObjetos(oRss)
            Dim somar_code As Integer
            somar_code = CInt(nultimo_code)
            somar_code = somar_code + 1
            nultimo_code = Right("00000000" & somar_code, 8)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " InsertNulos 0")
            LiberarObjetos(oRss)
            Return 0
        End Try


        Dim ocurrioinsert As Integer

        ocurrioinsert = 0

        tipo = Replace(tipo, "'", "''")
        rut = Replace(rut, "'", "''")
        glosa = Replace(glosa, "'", "''")
        folio = Replace(folio, "'", "''")
        Indicador = Replace(Indicador, "'", "''")
        strorigen = Replace(strorigen, "'", "''")

        branch = Replace(branch, "'", "''")
        ' docum, numero and fecha go in unquoted, so fecha must already be an SQL date literal;
        ' the text fields were escaped above.
        str = "INSERT INTO [@ZNUL1]  ([Code],[Name],[U_TIPO],[U_DOCUM],[U_NUMERO] ,[U_FECHA] ,[U_RUT] ,[U_DESCRIP] ,[U_FOLIO],[U_INDIC],[U_ORIG_DOC],[U_BPLId] ) VALUES ('" & nultimo_code & "','" & nultimo_code & "','" & tipo & "'," & docum & "," & numero & "," & fecha & ",'" & rut & "','" & glosa & "','" & folio & "','" & Indicador & "','" & strorigen & "','" & branch & "')"
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' This second doubling is for the SP_PROCEDIMIENTO_SQL wrapper: a single quote in
            ' glosa becomes two after the escape above and four here, and the procedure receives
            ' two again, which store one quote.
            str = Replace(str, "'", "''")
            str = "EXEC SP_PROCEDIMIENTO_SQL '" & str & "'"
            oRss.DoQuery(str)
            LiberarObjetos(oRss)
            ocurrioinsert = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message + " InsertNulos 2 ")
            LiberarObjetos(oRss)
            Return 0
        End Try
        Return ocurrioinsert

    End Function

    ''' <summary>
    ''' Deletes the rows matching all five values, branch included, sending the statement directly
    ''' rather than through SP_PROCEDIMIENTO_SQL. It returns 1 whether or not any row matched, and
    ''' database errors propagate to the caller.
    ''' </summary>
    Public Function DeleteNulos(ByVal tipo As String, ByVal docum As Integer, ByVal numero As Integer, ByVal origen As String, ByVal branch As String) As Integer
        Dim str As String
        origen = Replace(origen, "'", "''")
        tipo = Replace(tipo, "'", "''")
        branch = Replace(branch, "'", "''")
        str = "DELETE [@ZNUL1] WHERE U_ORIG_DOC = '" & origen & "' AND U_TIPO = '" & tipo & "' and U_DOCUM = '" & docum & "' and U_NUMERO = '" & numero & "' AND U_BPLId = '" & branch & "'"
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(str)
        LiberarObjetos(oRss)

        DeleteNulos = 1
    End Function

    ''' <summary>
    ''' Rewrites date, RUT, description, folio, indicator and branch for the rows keyed by tipo,
    ''' docum, numero and origin; unlike DeleteNulos, branch is set here rather than matched.
    ''' Returns 1 regardless of how many rows changed.
    ''' </summary>
    Public Function UpdateNulos(ByVal tipo As String, ByVal docum As Integer, ByVal numero As Integer, ByVal fecha As String, ByVal rut As String, ByVal glosa As String, ByVal folio As String, ByVal Indicador As String, ByVal strorigen As String, ByVal branch As String) As Integer
        Dim str As String
        tipo = Replace(tipo, "'", "''")
        rut = Replace(rut, "'", "''")
        glosa = Replace(glosa, "'", "''")
        folio = Replace(folio, "'", "''")
        Indicador = Replace(Indicador, "'", "''")
        strorigen = Replace(strorigen, "'", "''")
        branch = Replace(branch, "'", "''")
        str = "UPDATE [@ZNUL1] set U_FECHA = " & fecha & ", U_RUT = '" & rut & "', U_DESCRIP = '" & glosa & "', U_FOLIO = '" & folio & "',U_INDIC = '" & Indicador & "',  U_BPLId = '" & branch & "' WHERE U_TIPO = '" & tipo & "' and U_DOCUM = '" & docum & "' and U_NUMERO = '" & numero & "' AND  U_ORIG_DOC = '" & strorigen & "' "
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        str = Replace(str, "'", "''")
        str = "EXEC SP_PROCEDIMIENTO_SQL '" & str & "'"
        oRss.DoQuery(str)
        LiberarObjetos(oRss)
        UpdateNulos = 1
    End Function

    ''' <summary>
    ''' condicion is appended raw as the WHERE clause, and an empty one updates every row. Because
    ''' the whole statement is quote-doubled for the wrapper afterwards, condicion must be written
    ''' with ordinary single quotes.
    ''' </summary>
    Public Function UpdateZNUL_orig_doc(ByVal Orig_Doc As String, ByVal condicion As String) As Integer
        Dim str As String

        Orig_Doc = Replace(Orig_Doc, "'", "''")

        If condicion = "" Then
            str = "UPDATE [@ZNUL1] set U_ORIG_DOC = '" & Orig_Doc & "'"
        Else
            str = "UPDATE [@ZNUL1] set U_ORIG_DOC = '" & Orig_Doc & "' where " & condicion
        End If

        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        str = Replace(str, "'", "''")
        str = "EXEC SP_PROCEDIMIENTO_SQL '" & str & "'"
        oRss.DoQuery(str)
        LiberarObjetos(oRss)

        UpdateZNUL_orig_doc = 1
    End Function


    Public Function UpdateZTAX1_Credito_Null() As Integer
        Dim str As String

        str = "UPDATE [@ZTAX1] set U_Credito = 'N' where U_Credito is null"

        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        str = Replace(str, "'", "''")
        str = "EXEC SP_PROCEDIMIENTO_SQL '" & str & "'"
        oRss.DoQuery(str)
        LiberarObjetos(oRss)
        UpdateZTAX1_Credito_Null = 1
    End Function

    Public Function GetSearchFields(ByVal SearchName As Object) As DataTable
        Dim SQLSearchFields As String
        Dim dt_Result As New System.Data.DataTable
        Try

            SQLSearchFields = "select * from [@ZSCH1]  where U_nombre = '" & Replace(Convert.ToString(SearchName), "'", "''") & "'"
            dt_Result = DoQueryResultDT(SQLSearchFields)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetSearchFields")
        End Try
        Return dt_Result

    End Function

    ''' <summary>
    ''' Builds and runs a SELECT from pieces: filas goes right after Select and the optional
    ''' distinct, then SelectList and FromTable. The WHERE joins WhereCondition, taken raw, with a
    ''' LIKE on the buscapor column whose pattern follows operator compared in lower case: comienza
    ''' con, contiene, termina con, and igual a or any other value matching the whole text. Only
    ''' texto has its quotes escaped, and % or _ inside it still act as wildcards.
    ''' </summary>
    Public Function EnsambleSearchQuery(ByVal SelectList As String, ByVal FromTable As String, ByVal WhereCondition As String, ByVal OrderBy As String, ByVal [operator] As String, ByVal filas As String, ByVal distinct As Boolean, ByVal texto As String, ByVal buscapor As String) As DataTable
        Dim S_Cadena_Consulta As String
        Dim dt_result As New System.Data.DataTable
        S_Cadena_Consulta = "Select "

        If distinct = True Then S_Cadena_Consulta = S_Cadena_Consulta + " distinct "
        If filas <> "" Then S_Cadena_Consulta = S_Cadena_Consulta + filas

        texto = Replace(texto, "'", "''")

        S_Cadena_Consulta = S_Cadena_Consulta + " " + SelectList + " from " + FromTable

        ' WHERE is added only when WhereCondition or texto is set; with both empty the query has
        ' no filter.
        If WhereCondition <> "" Or texto <> "" Then S_Cadena_Consulta = S_Cadena_Consulta + " where "
        If WhereCondition <> "" And texto = "" Then S_Cadena_Consulta = S_Cadena_Consulta + WhereCondition

        ' For example operator Contiene, texto ab and buscapor ItemName give ItemName like '%ab%'.
        If WhereCondition = "" And texto <> "" Then
            Select Case LCase([operator])
                Case "comienza con"
                    S_Cadena_Consulta = S_Cadena_Consulta + buscapor + " like '" + texto + "%'"
                Case "contiene"
                    S_Cadena_Consulta = S_Cadena_Consulta + buscapor + " like '" + "%" + texto + "%'"
                Case "igual a"
                    S_Cadena_Consulta = S_Cadena_Consulta + buscapor + " like '" + texto + "'"
                Case "termina con"
                    S_Cadena_Consulta = S_Cadena_Consulta + buscapor + " like '" + "%" + texto + "'"
                Case Else
                    S_Cadena_Consulta = S_Cadena_Consulta + buscapor + " like '" + texto + "'"
            End Select
        End If

        If WhereCondition <> "" And texto <> "" Then

            Select Case LCase([operator])
                Case "comienza con"
                    S_Cadena_Consulta = S_Cadena_Consulta + WhereCondition + " and " + buscapor + " Like '" + texto + "%'"
                Case "contiene"
                    S_Cadena_Consulta = S_Cadena_Consulta + WhereCondition + " and " + buscapor + " like '" + "%" + texto + "%'"
                Case "igual a"
                    S_Cadena_Consulta = S_Cadena_Consulta + WhereCondition + " and " + buscapor + " like '" + texto + "'"
                Case "termina con"
                    S_Cadena_Consulta = S_Cadena_Consulta + WhereCondition + " and " + buscapor + " like '" + "%" + texto + "'"
                Case Else
                    S_Cadena_Consulta = S_Cadena_Consulta + WhereCondition + " and " + buscapor + " like '" + texto + "'"
            End Select
        End If

        If OrderBy <> "" Then S_Cadena_Consulta = S_Cadena_Consulta + " Order By " + OrderBy

        Try
            dt_result = DoQueryResultDT(S_Cadena_Consulta)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " EnsambleSearchQuery")
        End Try
        Return dt_result

    End Function


    Public Function Getfaccorr(ByVal ano As String, ByVal moneda As String, ByVal situac As String, ByVal Sep As String) As DataTable
        Dim S_SQL As String
        Dim dt_result As New System.Data.DataTable
        moneda = Replace(moneda, "'", "''")
        situac = Replace(situac, "'", "''")
        Sep = Replace(Sep, "'", "''")
        S_SQL = "Select U_ano AS Año, U_moneda AS Moneda, U_Situac AS Situac, replace((convert(decimal(15,6),U_factor,6)),'.','" & Sep & "') as U_Factor from dbo." + Chr(91) + "@ZFAC1" + Chr(93) + " WHERE U_ano = " + ano + " AND U_moneda = '" & moneda & "' AND U_situac = '" & situac & "' "

        Try
            dt_result = DoQueryResultDT(S_SQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " Getfaccorr")
        End Try

        Return dt_result

    End Function
    ''' <summary>
    ''' Returns MainCurncy from the first OADM row.
    ''' </summary>
    Public Function Getmonedacia(ByVal moneda As String) As String
        Dim strmoneda As String

        Dim strSQL As String
        strSQL = "SELECT  TOP 1 MainCurncy FROM  OADM"
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strSQL)

        strmoneda = oRss.Fields.Item("MainCurncy").Value
        LiberarObjetos(oRss)

        Return strmoneda

    End Function

    ''' <summary>
    ''' Returns the currency name for the code; a name equal to CLP after trimming and upper-casing,
    ''' or exactly $, comes back as an empty string.
    ''' </summary>
    Public Function Getmoneda(ByVal moneda As String) As String
        Dim strmoneda As String
        Dim strSQL As String
        Dim strmoneda2 As String
        moneda = Replace(moneda, "'", "''")
        strSQL = "Select CurrName FROM [OCRN] WHERE CurrCode = '" & moneda & "'"
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strSQL)

        strmoneda = oRss.Fields.Item("CurrName").Value
        LiberarObjetos(oRss)

        If Trim(UCase(strmoneda)) = "CLP" Or strmoneda = "$" Then
            strmoneda2 = Trim(UCase(strmoneda))
            strmoneda = ""
        End If

        Return strmoneda

    End Function
    ''' <summary>
    ''' Returns the warehouse name for the code, or an empty string if the query or the field read
    ''' throws.
    ''' </summary>
    Public Function Getbodega(ByVal bodega As String) As String
        Dim strbodega As String
        Dim strSQL As String
        bodega = Replace(bodega, "'", "''")
        strSQL = "Select WhsName FROM [OWHS] WHERE WhsCode = '" & bodega & "'"
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strSQL)
            strbodega = oRss.Fields.Item("WhsName").Value
            LiberarObjetos(oRss)
        Catch ex As Exception
            LiberarObjetos(oRss)
            strbodega = ""
        End Try
        Return strbodega

    End Function
    ''' <summary>
    ''' Same pattern for the item group name, looked up by ItmsGrpCod compared as text.
    ''' </summary>
    Public Function GetGrupo(ByVal grupo As String) As String
        Dim strgrupo As String
        Dim strSQL As String
        grupo = Replace(grupo, "'", "''")
        strSQL = "Select ItmsGrpNam FROM [oitb] WHERE ItmsGrpCod = '" & grupo & "'"
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strSQL)
            strgrupo = oRss.Fields.Item("ItmsGrpNam").Value
            LiberarObjetos(oRss)
        Catch ex As Exception
            LiberarObjetos(oRss)
            strgrupo = ""
        End Try
        Return strgrupo

    End Function
    ''' <summary>
    ''' The argument serves only as a holder overwritten with OADM's Country; any error gives an
    ''' empty string.
    ''' </summary>
    Public Function GetOadmCountry(ByVal country As String) As String

        Dim strSQL As String
        strSQL = "SELECT  TOP 1 country FROM  OADM"
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strSQL)

            country = oRss.Fields.Item("Country").Value
            LiberarObjetos(oRss)
        Catch ex As Exception
            LiberarObjetos(oRss)
            country = ""
        End Try
        Return country

    End Function


    ''' <summary>
    ''' Lists suppliers, CardType S, with at least one CRD1 address in a country other than the one
    ''' given; the GROUP BY yields one row per card code and country, so a supplier with addresses
    ''' in two other countries appears twice.
    ''' </summary>
    Public Function getprovOcrd(ByVal country) As DataTable
        Dim strSQL As String
        Dim dt_result As New System.Data.DataTable
        strSQL = " SELECT  TOP 100 PERCENT dbo.CRD1.CardCode AS CardCode," +
        " dbo.CRD1.Country, dbo.OCRD.CardType " +
        " FROM dbo.CRD1 INNER JOIN" +
        " dbo.OCRD ON dbo.CRD1.CardCode = dbo.OCRD.CardCode " +
        " GROUP BY dbo.CRD1.CardCode, dbo.CRD1.Country, dbo.OCRD.CardType " +
        " HAVING (dbo.OCRD.CardType = 'S') AND (dbo.CRD1.Country <> '" & Replace(Convert.ToString(country), "'", "''") & "') " +
        " ORDER BY dbo.CRD1.CardCode "

        Try
            dt_result = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " getprovOcrd")
        End Try

        Return dt_result

    End Function


    ''' <summary>
    ''' COndicion is inserted raw after WHERE, so it must be a complete SQL condition with its own
    ''' quoting; errors leave an empty DataTable.
    ''' </summary>
    Public Function Getfactores(ByVal COndicion As String) As DataTable
        Dim strSQL As String
        Dim dt_result As New System.Data.DataTable
        strSQL = "Select * FROM [@ZFAC1] WHERE " & COndicion
        Try
            dt_result = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " Getfactores")
        End Try

        Return dt_result

    End Function

    ''' <summary>
    ''' Lists items with a positive stock balance whose validTo is before fecha_hasta, from
    ''' SaldosXBodega when costoporbodega is True and from SaldosXCompañia otherwise. CONVERT with
    ''' style 102 reads fecha_hasta as yyyy.mm.dd, and str_valid_for_Y is appended after that WHERE
    ''' condition, so its text must continue it.
    ''' </summary>
    Public Function GetSdoInvCM_Bloqueado_por_fecha(ByVal costoporbodega As Boolean, ByVal fecha_hasta As String) As DataTable
        Dim str As String
        fecha_hasta = Replace(fecha_hasta, "'", "''")
        If costoporbodega = True Then
            str = " SELECT SaldosXBodega.Saldo, SaldosXBodega.articulo, SaldosXBodega.ItemName, OITM.validFor, OITM.validTo " +
                   " FROM SaldosXBodega INNER JOIN OITM ON SaldosXBodega.articulo = OITM.ItemCode " +
                   " WHERE (SaldosXBodega.Saldo > 0) AND (OITM.validTo < CONVERT(DATETIME,'" & fecha_hasta & "', 102)) "
            str = str + str_valid_for_Y
        Else
            str = " SELECT SaldosXCompañia.Saldo, SaldosXCompañia.articulo, SaldosXCompañia.ItemName, OITM.validFor " +
                  " FROM SaldosXCompañia INNER JOIN OITM ON SaldosXCompañia.articulo = OITM.ItemCode " +
                  " WHERE (SaldosXCompañia.Saldo > 0) AND (OITM.validTo < CONVERT(DATETIME,'" & fecha_hasta & "', 102)) "
            str = str + str_valid_for_Y
        End If

        ACTUALIZAR_TABLA_BRANCH()
        Dim dt_Result As New System.Data.DataTable

        Try
            dt_Result = DoQueryResultDT(str)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetSdoInvCM_Bloqueado_por_fecha")
        End Try
        Return dt_Result
    End Function

End Class
