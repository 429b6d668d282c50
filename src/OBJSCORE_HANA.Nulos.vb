Imports SAPbobsCOM
Partial Public Class OBJSCORE_HANA

    ''' <summary>
    ''' Copies the ADO1 rows of one document's log instance back into ADO1 as a new instance
    ''' numbered LogInstanc + 1. The column list is read from the HANA catalog, so the statement
    ''' follows whatever columns the table has. Returns 1 when the statement runs and 0, after a
    ''' message, when the catalog read or the insert fails.
    ''' </summary>
    Function Update_ADO1_Log(ByVal Objtype As Integer, ByVal Docentry As Integer, ByVal LogInstanc As Integer) As Integer

        Dim strsql As String
        Dim dtCampos As DataTable = New DataTable
        Dim TotalCampos As Integer
        Dim x As Integer
        Dim oCommandF As New Odbc.OdbcCommand


        ' ORDER BY POSITION returns the columns in table order, so the INSERT column list and the
        ' SELECT list built below line up column for column.
        strsql = "SELECT ""COLUMN_NAME"" FROM ""SYS"".""COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND ""TABLE_NAME"" = 'ADO1' ORDER BY ""POSITION"" "

        Dim tablaADO1 As New DataTable
        Try
            tablaADO1 = DoQueryResultDT(strsql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Update_ADO1_Log")
            Return 0
        End Try

        ' Each name is quoted and followed by a comma, and the last one closes the parenthesis
        ' instead. For columns DocEntry, ObjType and LogInstanc this gives INSERT INTO
        ' "schema"."ADO1" ("DocEntry", "ObjType", "LogInstanc").
        strsql = "INSERT INTO """ & BaseHANA & """.""ADO1"" ("
        For x = 0 To tablaADO1.Rows.Count - 1
            If x = tablaADO1.Rows.Count - 1 Then
                strsql &= """" & tablaADO1.Rows(x).Item("Column_Name").ToString & """) "
            Else
                strsql &= """" & tablaADO1.Rows(x).Item("Column_Name").ToString & """, "
            End If
        Next

        ' Each column in the SELECT list is read by name from the source row, except LogInstanc,
        ' which is replaced by the literal LogInstanc + 1. For columns DocEntry, LogInstanc and
        ' ObjType with LogInstanc = 2, this gives SELECT "DocEntry", 3, "ObjType".
        strsql &= " SELECT "
        For x = 0 To tablaADO1.Rows.Count - 1
            If x = tablaADO1.Rows.Count - 1 Then
                strsql &= """" & tablaADO1.Rows(x).Item("Column_Name").ToString & """ "
            Else
                Select Case tablaADO1.Rows(x).Item("Column_Name").ToString
                    Case "LogInstanc"
                        strsql &= CStr(LogInstanc + 1) & ", "
                    Case Else
                        strsql &= """" & tablaADO1.Rows(x).Item("Column_Name").ToString & """, "
                End Select
            End If
        Next
        ' The source rows are those of the given document, object type and instance. If no rows
        ' match, the INSERT adds nothing and the method still returns 1.
        strsql &= "FROM """ & BaseHANA & """.""ADO1"" WHERE ""DocEntry"" = " & Docentry & " AND ""ObjType"" = " & Objtype & " AND ""LogInstanc"" = " & LogInstanc


        'Ejecuta la sentencia sql
        Try
            ' The recordset is kept in the shared oRss field and released in both the success path
            ' and the failure path.
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsql)
            LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            LiberarObjetos(oRss)
            MessageBox.Show(ex.Message & " Update_ADO1_Log")
            Return 0
        End Try
    End Function


    Sub VerificaZNul()
        Dim hasOrig As Boolean

        ' U_ORIG_DOC appears in the copy statements only when @ZNUL1 has a field whose alias
        ' contains ORIG, so the SQL never names a column the table lacks.
        Dim tablacamposZNul As DataTable = GetCamposTabla("@ZNUL1", " ""AliasID"" LIKE  '%ORIG%' ")

        If tablacamposZNul.Rows.Count > 0 Then
            hasOrig = True
        Else
            hasOrig = False
        End If

        ' The branch column that InsertNulos fills is copied too where the table has it.
        Dim campoBPLId As String = IIf(GetCamposTabla("@ZNUL1", " ""AliasID"" = 'BPLId' ").Rows.Count > 0, ", ""U_BPLId"" ", "")

        Dim oTrans As Odbc.OdbcTransaction
        Dim vExisteConExiste As Integer
        Dim strSql As String

        ' Counts the Codes that contain "-". When the count is zero, the codes are left as they
        ' are and the method does nothing.
        strSql = "SELECT COUNT(""Code"") AS ""Valor"" FROM """ & BaseHANA & """.""@ZNUL1"" WHERE ""Code"" LIKE '%-%'"


        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strSql)
        vExisteConExiste = oRss.Fields.Item("Valor").Value

        LiberarObjetos(oRss)

        ' Cambiando Codigos
        If vExisteConExiste > 0 Then
            'Obtenemos data en una tabla temporal
            strSql = "CREATE LOCAL TEMPORARY TABLE """ & BaseHANA & """.""#t1"" AS (SELECT ROW_NUMBER() OVER (ORDER BY ""Code"") AS ""Code"", ""U_TIPO"", ""U_DOCUM"", ""U_NUMERO"", ""U_FECHA"", ""U_RUT"", ""U_DESCRIP"", ""U_FOLIO"", ""U_INDIC"" " & IIf(hasOrig = False, "", ", ""U_ORIG_DOC"" ") & campoBPLId & " FROM """ & BaseHANA & """.""@ZNUL1"")"
            ' ROW_NUMBER ordered by the old Code becomes the new Code, so the rows keep their
            ' relative order. For example, three rows get the numbers 1, 2 and 3.
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strSql)
            vExisteConExiste = 1
            LiberarObjetos(oRss)

            If vExisteConExiste = 0 Then
                Exit Sub
            End If

            Try
                ' The DELETE and the reinsert run in one DI transaction, so a failure in either
                ' step is rolled back and @ZNUL1 is not left empty.
                diCnn.StartTransaction()
                'Borramos los datos
                strSql = "DELETE FROM """ & BaseHANA & """.""@ZNUL1"""
                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(strSql)
                LiberarObjetos(oRss)

                'Ingresamos los datos
                strSql = "INSERT INTO """ & BaseHANA & """.""@ZNUL1"" (""Code"", ""Name"", ""U_TIPO"", ""U_DOCUM"", ""U_NUMERO"", ""U_FECHA"", ""U_RUT"", ""U_DESCRIP"", ""U_FOLIO"", ""U_INDIC"" " & IIf(hasOrig = False, "", ", ""U_ORIG_DOC"" ") & campoBPLId & ") SELECT RIGHT('00000000' || TO_VARCHAR(""Code""),8) AS ""Code"", RIGHT('00000000' || TO_VARCHAR(""Code""),8) AS ""Name"", ""U_TIPO"", ""U_DOCUM"", ""U_NUMERO"", ""U_FECHA"", ""U_RUT"", ""U_DESCRIP"", ""U_FOLIO"", ""U_INDIC"" " & IIf(hasOrig = False, "", ", ""U_ORIG_DOC"" ") & campoBPLId & " FROM """ & BaseHANA & """.""#t1"""
                ' RIGHT('00000000' || n, 8) pads the number to eight digits, so 12 becomes
                ' "00000012". This is the same format InsertNulos produces, and it keeps text
                ' order equal to numeric order for its MAX(Code) lookup.
                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(strSql)
                LiberarObjetos(oRss)
                diCnn.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

                'Se borra la tabla temporal
                strSql = "DROP TABLE """ & BaseHANA & """.""#t1"""
                oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' The DROP statement is passed as a string argument to SP_PROCEDIMIENTO_HANA. It
                ' runs after the commit, so it is outside the transaction.
                strSql = "CALL SP_PROCEDIMIENTO_HANA ('" & strSql & "')"
                oRss.DoQuery(strSql)
                LiberarObjetos(oRss)

            Catch ex As Exception
                ' A rollback happens only while the transaction is still open. A failure in the
                ' DROP step comes after the commit and leaves the renumbered rows in place.
                If diCnn.InTransaction Then
                    diCnn.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                End If
                MessageBox.Show(ex.Message & "  VerificaZNul")
                LiberarObjetos(oRss)
            End Try
        End If
    End Sub

    Public Function GetNulos(ByVal tipo As String, ByVal docum As Integer, ByVal numero As Integer, ByVal desde As String, ByVal hasta As String, ByVal fecha As String, ByVal strorigen As String, Optional ByVal branch As String = "") As DataTable

        Dim strsql As String

        tipo = Replace(tipo, "'", "''")

        If tipo = "" And numero = 0 And docum = 0 And desde = "" And hasta = "" And fecha = "" Then
            strsql = "SELECT * FROM """ & BaseHANA & """.""@ZNUL1"" WHERE 1 = 1 "
        End If
        If tipo <> "" And numero = 0 And docum = 0 And desde = "" And hasta = "" And fecha = "" Then
            strsql = "SELECT * FROM """ & BaseHANA & """.""@ZNUL1"" WHERE ""U_TIPO"" = '" & tipo & "'"
        End If
        ' This branch fires when docum is 0 but numero is not, so it still adds U_DOCUM = '0'. For
        ' example, tipo "A", numero 5 and docum 0 yield U_DOCUM = '0' AND U_NUMERO = '5'.
        If tipo <> "" And numero <> 0 And docum = 0 And desde = "" And hasta = "" And fecha = "" Then
            strsql = "SELECT * FROM """ & BaseHANA & """.""@ZNUL1"" WHERE ""U_TIPO"" = '" & tipo & "' AND ""U_DOCUM"" = '" & docum & "' AND ""U_NUMERO"" = '" & numero & "'"
        End If
        If tipo <> "" And numero = 0 And docum = 0 And desde <> "" And hasta = "" And fecha = "" Then
            strsql = "SELECT * FROM """ & BaseHANA & """.""@ZNUL1"" WHERE ""U_TIPO"" = '" & tipo & "' AND ""U_FECHA"" >= " & desde & ""
        End If
        ' When none of the fixed-shape branches above match, strsql is still Nothing. VB's "="
        ' treats Nothing as equal to "", so this generic path runs and adds one condition for each
        ' non-empty or non-zero argument.
        If strsql = "" Then
            strsql = "SELECT * FROM """ & BaseHANA & """.""@ZNUL1"" WHERE 1 = 1 "
            If tipo <> "" Then strsql &= " AND ""U_TIPO"" = '" & tipo & "'"
            If docum <> 0 Then strsql &= " AND ""U_DOCUM"" = '" & docum & "'"
            If numero <> 0 Then strsql &= " AND ""U_NUMERO"" = '" & numero & "'"
            If desde <> "" Then strsql &= " AND ""U_FECHA"" >= " & desde
            If hasta <> "" Then strsql &= " AND ""U_FECHA"" <= " & hasta
            If fecha <> "" Then strsql &= " AND ""U_FECHA"" = " & fecha
        End If

        ' An origin filter is always appended: "C" selects only rows with that origin, and any
        ' other value excludes them. Rows whose U_ORIG_DOC is NULL satisfy neither comparison.
        If strorigen = "C" Then
            strsql &= " AND ""U_ORIG_DOC"" = 'C' "
        Else
            strsql &= " AND ""U_ORIG_DOC"" <> 'C' "
        End If

        ' branch is appended unquoted, so it must be numeric text. An empty branch adds no filter.
        If branch <> "" Then
            strsql = strsql & " AND ""U_BPLId"" = " & branch & " "
        End If


        Dim dt_NULOS As New DataTable

        Try
            dt_NULOS = DoQueryResultDT(strsql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetNulos")
        End Try


        Return dt_NULOS

    End Function
    Public Function GetNulos(ByVal desde As String, ByVal hasta As String, ByVal tipo_vta_com As String) As DataTable

        Dim strsql As String

        tipo_vta_com = Replace(tipo_vta_com, "'", "''")

        ' A @ZBPL1 row with a NULL U_BPLId maps both sides of the join to -1, so it matches every
        ' @ZNUL1 row. A row with a branch matches only @ZNUL1 rows of that branch. The inner join
        ' on U_BPLUsr then keeps only pairs whose user is in @ZBPL2, so a row can appear once for
        ' each matching pair.
        strsql = "SELECT ""U_TIPO"" AS ""TIPO"", ""U_DOCUM"" AS ""Docum"", ""U_NUMERO"" AS ""NUMERO"",""U_FECHA"" AS ""FECHA"",""U_RUT"" AS ""RUT"", ""U_DESCRIP"" AS ""Descripcion"", ""U_FOLIO"" AS ""FOLIO"",""U_INDIC"" AS ""CLASIF"", ""U_ORIG_DOC"" AS ""ORIGEN""  FROM """ & BaseHANA & """.""@ZNUL1""  LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""@ZNUL1"".""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr""  WHERE ""U_FECHA"" BETWEEN " & desde & " AND " & hasta & " AND ""U_ORIG_DOC"" = '" & tipo_vta_com & "' ORDER BY ""U_TIPO"", ""U_NUMERO"""

        ' ACTUALIZAR_TABLA_BRANCH is called after the SQL text is built and before the query runs.
        ACTUALIZAR_TABLA_BRANCH()

        Dim dt_NULOS As New DataTable

        Try
            dt_NULOS = DoQueryResultDT(strsql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetNulos2")
        End Try

        Return dt_NULOS

    End Function
    Public Function InsertNulos(ByVal tipo As String, ByVal docum As Integer, ByVal numero As Integer, ByVal fecha As String, ByVal rut As String, ByVal glosa As String, ByVal folio As String, ByVal Indicador As String, ByVal strorigen As String, ByVal branch As String) As Integer

        Dim strsql As String
        ' MAX works on text here. It gives the numeric maximum only because every Code has the
        ' same zero-padded width. An empty table yields '0'.
        strsql = "SELECT IFNULL(MAX(""Code""),'0') AS ""Valor"" FROM """ & BaseHANA & """.""@ZNUL1"""

        Dim sCorrelativo As String
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsql)
            sCorrelativo = oRss.Fields.Item("Valor").Value
            LiberarObjetos(oRss)

            ' CInt throws when the maximum Code is not numeric, for example when it contains a
            ' hyphen; the Catch then returns 0. When the maximum is "00000041", the next Code is
            ' 42, padded to "00000042".
            Dim nCorrelativo As Integer = CInt(sCorrelativo)
            nCorrelativo = nCorrelativo + 1
            sCorrelativo = Right("00000000" & CStr(nCorrelativo), 8)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " InsertNulos 0")
            Return 0
        End Try

        Dim respuesta As Integer = 0

        tipo = Replace(tipo, "'", "''")
        rut = Replace(rut, "'", "''")
        glosa = Replace(glosa, "'", "''")
        folio = Replace(folio, "'", "''")
        Indicador = Replace(Indicador, "'", "''")
        strorigen = Replace(strorigen, "'", "''")

        ' docum, numero and branch are written unquoted as numbers, and fecha must already be an
        ' SQL date literal. Only the text fields were quote-doubled above.
        strsql = "INSERT INTO """ & BaseHANA & """.""@ZNUL1""  (""Code"", ""Name"", ""U_TIPO"", ""U_DOCUM"", ""U_NUMERO"" ,""U_FECHA"" ,""U_RUT"" ,""U_DESCRIP"" ,""U_FOLIO"", ""U_INDIC"", ""U_ORIG_DOC"", ""U_BPLId"" ) VALUES ('" & sCorrelativo & "','" & sCorrelativo & "','" & tipo & "'," & docum & "," & numero & "," & fecha & ",'" & rut & "','" & glosa & "','" & folio & "','" & Indicador & "','" & strorigen & "'," & branch & ")"
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsql)
            LiberarObjetos(oRss)
            respuesta = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & " InsertNulos 2 ")
            Return 0
        End Try

        Return respuesta

    End Function
    ''' <summary>
    ''' Deletes the rows that match origin, type, document, number and branch. Errors are not caught
    ''' here, so they reach the caller. The method returns 1 whenever the statement completes.
    ''' </summary>
    Public Function DeleteNulos(ByVal tipo As String, ByVal docum As Integer, ByVal numero As Integer, ByVal origen As String, ByVal branch As String) As Integer

        Dim strsql As String
        tipo = Replace(tipo, "'", "''")
        origen = Replace(origen, "'", "''")
        strsql = "DELETE FROM """ & BaseHANA & """.""@ZNUL1"" WHERE ""U_ORIG_DOC"" = '" & origen & "' AND ""U_TIPO"" = '" & tipo & "' AND ""U_DOCUM"" = '" & docum & "' AND ""U_NUMERO"" = '" & numero & "' AND ""U_BPLId"" = " & branch & ""

        Dim respuesta As Integer = 0

        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strsql)
        LiberarObjetos(oRss)
        respuesta = 1

        Return respuesta

    End Function
    ''' <summary>
    ''' Rows are matched on type, document, number and origin. The date, RUT, description, folio,
    ''' indicator and branch are overwritten, and the branch is written as a quoted literal.
    ''' </summary>
    Public Function UpdateNulos(ByVal tipo As String, ByVal docum As Integer, ByVal numero As Integer, ByVal fecha As String, ByVal rut As String, ByVal glosa As String, ByVal folio As String, ByVal Indicador As String, ByVal strorigen As String, ByVal branch As String) As Integer

        Dim strsql As String
        tipo = Replace(tipo, "'", "''")
        rut = Replace(rut, "'", "''")
        glosa = Replace(glosa, "'", "''")
        folio = Replace(folio, "'", "''")
        Indicador = Replace(Indicador, "'", "''")
        strorigen = Replace(strorigen, "'", "''")
        branch = Replace(branch, "'", "''")
        strsql = "UPDATE """ & BaseHANA & """.""@ZNUL1"" SET ""U_FECHA"" = " & fecha & ", ""U_RUT"" = '" & rut & "', ""U_DESCRIP"" = '" & glosa & "', ""U_FOLIO"" = '" & folio & "',""U_INDIC"" = '" & Indicador & "',""U_BPLId"" = '" & branch & "' WHERE ""U_TIPO"" = '" & tipo & "' AND ""U_DOCUM"" = '" & docum & "' AND ""U_NUMERO"" = '" & numero & "' AND ""U_ORIG_DOC"" = '" & strorigen & "' "

        ' respuesta keeps its default of 0 when the update fails, so the caller gets 0 after the
        ' message.
        Dim respuesta As Integer

        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsql)
            LiberarObjetos(oRss)
            respuesta = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & " UpdateNulos")
        End Try

        Return respuesta

    End Function
    Public Function UpdateZNUL_orig_doc(ByVal Orig_Doc As String, ByVal condicion As String) As Integer

        Dim strsql As String

        Orig_Doc = Replace(Orig_Doc, "'", "''")

        If condicion = "" Then
            strsql = "UPDATE """ & BaseHANA & """.""@ZNUL1"" SET ""U_ORIG_DOC"" = '" & Orig_Doc & "'"
        Else
            strsql = "UPDATE """ & BaseHANA & """.""@ZNUL1"" SET ""U_ORIG_DOC"" = '" & Orig_Doc & "' WHERE " & condicion
        End If

        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsql)
            LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  UpdateZNUL_orig_doc")
            Return 0
        End Try

    End Function
    Public Function UpdateZTAX1_Credito_Null() As Integer

        Dim strsql As String
        strsql = "UPDATE """ & BaseHANA & """.""@ZTAX1"" SET ""U_Credito"" = 'N' WHERE ""U_Credito"" IS NULL"

        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsql)
            LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  UpdateZTAX1_Credito_Null")
            Return 0
        End Try

    End Function
    Public Function GetSearchFields(SearchName) As DataTable

        Dim Strsql As String
        SearchName = Replace(SearchName, "'", "''")
        Strsql = "SELECT * FROM  """ & BaseHANA & """.""@ZSCH1"" WHERE ""U_Nombre"" = '" & SearchName & "'"

        Dim dt_Result As New DataTable

        Try
            dt_Result = DoQueryResultDT(Strsql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSearchFields")
        End Try

        Return dt_Result

    End Function
    ''' <summary>
    ''' Assembles SELECT [DISTINCT] [filas] SelectList FROM FromTable, with an optional WHERE and
    ''' ORDER BY. filas is placed before the select list, for example "TOP 50". Only texto is
    ''' quote-doubled. All the other arguments are inserted as raw SQL.
    ''' </summary>
    Function EnsambleSearchQuery(ByVal SelectList As String, ByVal FromTable As String, ByVal WhereCondition As String, ByVal OrderBy As String, ByVal [operator] As String, ByVal filas As String, ByVal distinct As Boolean, ByVal texto As String, ByVal buscapor As String) As DataTable

        Dim dtSearchOption As New DataTable
        Dim strsql As String

        strsql = "SELECT "

        If distinct Then
            strsql &= " DISTINCT "
        End If

        If filas <> "" Then
            strsql &= filas
        End If

        texto = Replace(texto, "'", "''")

        strsql &= " " & SelectList & " FROM """ & BaseHANA & """.""" & FromTable & """"

        ' WHERE is added when either a condition or a search text exists. Exactly one of the three
        ' blocks below then appends its predicate.
        If WhereCondition <> "" Or texto <> "" Then
            strsql &= " WHERE "
        End If

        ' Si existe condicion y NO existe texto de busqueda
        If WhereCondition <> "" And texto = "" Then
            strsql &= WhereCondition
        End If

        'Si no existe una condicion del search pero si existe texto
        If WhereCondition = "" And texto <> "" Then

            ' The operator is compared in lower case. "igual a" and any unknown operator use LIKE
            ' with no added wildcards, so % or _ inside texto still act as patterns. For example,
            ' "contiene" with "ab" gives buscapor LIKE '%ab%'.
            Select Case LCase([operator])
                Case "comienza con"
                    strsql = strsql & buscapor & " LIKE '" & texto & "%'"
                Case "contiene"
                    strsql = strsql & buscapor & " LIKE '%" & texto & "%'"
                Case "igual a"
                    strsql = strsql & buscapor & " LIKE '" & texto & "'"
                Case "termina con"
                    strsql = strsql & buscapor & " LIKE '%" & texto & "'"
                Case Else
                    strsql = strsql & buscapor & " LIKE '" & texto & "'"
            End Select

        End If

        'si existe una condicion y tambien texto de busqueda
        If WhereCondition <> "" And texto <> "" Then

            Select Case LCase([operator])
                Case "comienza con"
                    strsql = strsql & WhereCondition & " AND " & buscapor & " LIKE '" & texto & "%'"
                Case "contiene"
                    strsql = strsql & WhereCondition & " AND " & buscapor & " LIKE '%" & texto & "%'"
                Case "igual a"
                    strsql = strsql & WhereCondition & " AND " & buscapor & " LIKE '" & texto & "'"
                Case "termina con"
                    strsql = strsql & WhereCondition & " AND " & buscapor & " LIKE '%" & texto & "'"
                Case Else
                    strsql = strsql & WhereCondition & " AND " & buscapor & " LIKE '" & texto & "'"
            End Select

        End If

        If OrderBy <> "" Then
            strsql = strsql & " ORDER BY " & OrderBy
        End If

        dtSearchOption = New DataTable

        Try
            dtSearchOption = DoQueryResultDT(strsql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " EnsambleSearchQuery")
        End Try

        Return dtSearchOption

    End Function
    Function Getfaccorr(ByVal ano As String, ByVal moneda As String, ByVal situac As String, ByVal Sep As String) As DataTable

        Dim strsql As String
        moneda = Replace(moneda, "'", "''")
        situac = Replace(situac, "'", "''")
        Sep = Replace(Sep, "'", "''")
        ' The factor is cast to DECIMAL(15,6) and its '.' is replaced by Sep. For example, 1.025
        ' becomes "1.025000", which turns into "1,025000" when Sep is ",". ano is pasted unquoted.
        strsql = "SELECT ""U_ano"" AS ""Año"", ""U_moneda"" AS ""Moneda"", ""U_situac"" AS ""Situac"", REPLACE((TO_DECIMAL(""U_factor"",15,6)),'.','" & Sep & "') AS ""U_factor"" FROM """ & BaseHANA & """.""@ZFAC1"" WHERE ""U_ano"" = " & ano & " AND ""U_moneda"" = '" & moneda & "' AND ""U_situac"" = '" & situac & "' "

        Dim dtFactor As New DataTable

        Try
            dtFactor = DoQueryResultDT(strsql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getfaccorr")
        End Try

        Return dtFactor

    End Function
    ''' <summary>
    ''' The argument is only used as a local holder and never reaches the query. The result is the
    ''' company's main currency taken from OADM.
    ''' </summary>
    Function Getmonedacia(ByVal moneda As String) As String

        Dim strsql As String
        strsql = "SELECT TOP 1 ""MainCurncy"" FROM """ & BaseHANA & """.""OADM"""

        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strsql)
        moneda = oRss.Fields.Item("MainCurncy").Value
        LiberarObjetos(oRss)
        Return moneda

    End Function
    ''' <summary>
    ''' Returns the currency name from OCRN for the given code. A name that reads CLP or $ after
    ''' trimming, in any case, is returned trimmed and in upper case. Any other name is returned
    ''' exactly as stored.
    ''' </summary>
    Function Getmoneda(ByVal moneda As String) As String

        Dim strsql As String
        moneda = Replace(moneda, "'", "''")
        strsql = "SELECT ""CurrName"" FROM """ & BaseHANA & """.""OCRN"" WHERE ""CurrCode"" = '" & moneda & "'"

        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(strsql)
        moneda = oRss.Fields.Item("CurrName").Value
        LiberarObjetos(oRss)
        If Trim(UCase(moneda)) = "CLP" Or Trim(UCase(moneda)) = "$" Then
            moneda = Trim(UCase(moneda))
        End If

        Return moneda

    End Function
End Class
