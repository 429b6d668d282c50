Imports System.Data.SqlClient
Imports System.Windows.Forms

Partial Public Class OBJSCORE_SQL

#Region "Report DLL201_Balance8"


    ''' <summary>
    ''' Creates or alters the view Comprobantes_BALANCE over journal lines (JDT1) joined to accounts
    ''' (OACT) and journal headers (OJDT), limited by the date filter. fecha_desde and fecha_hasta
    ''' are concatenated raw and must be SQL date literals. The DDL runs through
    ''' SP_PROCEDIMIENTO_SQL.
    ''' </summary>
    Public Function Get_altera_Balance8(ano As Integer, fecha_desde As String, fecha_hasta As String) As Integer

        Dim sql_filtro As String

        ' The filter keeps lines dated from fecha_desde up to, but not including, fecha_hasta,
        ' plus lines dated exactly fecha_hasta whose TransType is not -3. It ends with one more
        ' closing parenthesis than it opens, and that extra one closes the "(SELECT" derived table
        ' in the view text below, just before its alias A.
        sql_filtro = " ((J.refdate >= " & fecha_desde & " and J.refdate <" & fecha_hasta & ")"
        sql_filtro = sql_filtro & " or ( J.refdate = " & fecha_hasta & " and J.TransType <> -3)))"

        Dim sSql_contar As String
        Dim sSql As String

        sSql_contar = "Select COUNT(*) AS A " & _
                 " from Information_Schema.tables where table_name = 'Comprobantes_BALANCE'"

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRss.DoQuery(sSql_contar)

        ' A COUNT(*) of 0 means the view does not exist yet, so CREATE is used; otherwise ALTER is
        ' used, letting the same body serve both cases.
        If oRss.Fields.Item("A").Value = 0 Then
            sSql_contar = "CREATE View "
        Else
            sSql_contar = "ALTER View "
        End If

        LiberarObjetos(oRss)

        Dim crear_vista_1 As String


        ' This is the text of Balance8 over Comprobantes_BALANCE. Per year, month, tipo, account,
        ' Libro and branch, it sums debits and credits and puts the net in Deudor when it is
        ' positive, otherwise in acreedor negated. Debits 100 and credits 150 give Deudor 0 and
        ' acreedor 50. A null BPLId shows as -1.
        crear_vista_1 = "ALTER   View  [dbo].[Balance8] as " & vbCrLf &
"SELECT  YEAR(RefDate) AS ano, MONTH(RefDate) AS mes, tipo, FormatCode AS cuenta, " & vbCrLf &
"AcctName AS nombre, SUM(Debit) AS debitos, SUM(Credit) AS creditos, " & vbCrLf &
"CASE WHEN SUM(Debit) - SUM(Credit) > 0 THEN  SUM(Debit) - SUM(Credit) ELSE 0 END AS Deudor, " & vbCrLf &
"CASE WHEN SUM(Debit) - SUM(Credit) <= 0  THEN (SUM(Debit) - SUM(Credit)) * - 1 ELSE 0 END AS acreedor, " & vbCrLf &
" Libro, isnull(BPLId,-1) as BPLId " &
" FROM Comprobantes_BALANCE " &
"  GROUP BY " &
" FormatCode, " &
" AcctName, " &
" Year(RefDate), " &
" Month(RefDate), " &
"  tipo, Libro, BPLId"

        ' Each line is normalised so that a negative amount moves to the opposite side as a
        ' positive one. Debit 0 with credit -40 becomes debit 40, credit 0; debit -25 with credit
        ' 0 becomes debit 0, credit 25. SYSDeb and SYSCred get the same treatment, with nulls read
        ' as 0. Headers without a U_Libro are classed as '02CM', a null BPLId becomes -1, and TOP
        ' 100 PERCENT is what allows the ORDER BY inside the view.
        sSql_contar &= " dbo.Comprobantes_BALANCE " & _
                "AS SELECT  TOP 100 PERCENT * FROM " & vbCrLf &
 "(SELECT O.GroupMask AS tipo, O.AcctCode AS Account, O.FormatCode, O.AcctName, J.TransId, J.RefDate, " & vbCrLf &
 " CASE WHEN J.credit < 0 THEN J.credit * - 1 " & vbCrLf &
 "  ELSE CASE WHEN J.debit < 0 THEN 0 " & vbCrLf &
 "        ELSE j.debit " & vbCrLf &
 "       END " & vbCrLf &
 " END AS debit, " & vbCrLf &
 " CASE WHEN J.Debit < 0 THEN J.debit * - 1 " & vbCrLf &
 "  ELSE CASE WHEN J.credit < 0 THEN 0 " & vbCrLf &
 "        ELSE j.credit " & vbCrLf &
 "        END " & vbCrLf &
 " END AS credit, " & vbCrLf &
 " CASE WHEN isnull(J.SYSCred,0) < 0 THEN isnull(J.SYSCred,0) * - 1 " & vbCrLf &
 "  ELSE CASE WHEN isnull(J.SYSDeb,0) < 0 THEN 0 " & vbCrLf &
 "        ELSE J.SYSDeb " & vbCrLf &
 "       End " & vbCrLf &
 "  END AS SYSDeb, " & vbCrLf &
 " CASE WHEN isnull(J.SYSDeb,0) < 0 THEN isnull(J.SYSDeb,0) * - 1 " & vbCrLf &
 "  ELSE CASE WHEN isnull(J.SYSCred,0)  < 0 THEN 0 " & vbCrLf &
 "        ELSE J.SYSCred " & vbCrLf &
 "       End " & vbCrLf &
 " END AS SYSCred, " & vbCrLf &
 " J.LineMemo, J.Transtype, ISNULL(JO.U_Libro,'02CM') AS Libro, ISNULL(J.BPLId, -1) AS BPLId  " & vbCrLf &
 " FROM  " & vbCrLf &
 " dbo.JDT1 J " & _
 " INNER JOIN " & vbCrLf &
 " dbo.OACT O ON J.Account = O.AcctCode JOIN " & vbCrLf &
 " dbo.OJDT JO ON J.TransId = JO.TransId  " & vbCrLf &
 " Where " & sql_filtro & " " &
                " AS A " &
                " order By tipo, formatcode"

        ACTUALIZAR_TABLA_BRANCH()

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The whole DDL goes to SP_PROCEDIMIENTO_SQL as a quoted literal, so its quotes are
            ' doubled first. Errors are shown, and oRss is released either way.
            sSql_contar = Replace(sSql_contar, "'", "''")
            sSql_contar = "EXEC SP_PROCEDIMIENTO_SQL '" & sSql_contar & "'"
            oRss.DoQuery(sSql_contar)

        Catch ex As Exception
            App.MessageBox(ex.Message)
        End Try

        LiberarObjetos(oRss)

    End Function

#End Region

#Region "Reporte 127"
    Public Function GetZIPC(ano As Integer, Sep As String) As DataTable
        Dim DecSep As String = "."
        Dim sSQL As String
        sSQL = "Select " & _
               " replace((convert(decimal(15,6),U_FacAnual,6)),',','" & DecSep & "') as U_FacAnual, " & _
               "  replace((convert(decimal(15,6),U_PrimSem,6)) ,',','" & DecSep & "') as U_PrimSem, " & _
               "  replace((convert(decimal(15,6),U_SegSem,6)) ,',','" & DecSep & "')  as U_SegSem, " & _
               "  replace((convert(decimal(15,6),U_LstYr,6)) ,',','" & DecSep & "')  as U_LstYr, " & _
               "  replace((convert(decimal(15,6),U_FacMen1,6)) ,',','" & DecSep & "')  as U_FacMen1, " & _
               "  replace((convert(decimal(15,6),U_FacMen2,6)) ,',','" & DecSep & "')  as U_FacMen2, " & _
               "  replace((convert(decimal(15,6),U_FacMen3,6)) ,',','" & DecSep & "')  as U_FacMen3, " & _
               "  replace((convert(decimal(15,6),U_FacMen4,6)) ,',','" & DecSep & "')  as U_FacMen4, " & _
               "  replace((convert(decimal(15,6),U_FacMen5,6)) ,',','" & DecSep & "')  as U_FacMen5, " & _
               "  replace((convert(decimal(15,6),U_FacMen6,6)) ,',','" & DecSep & "')  as U_FacMen6, " & _
               "  replace((convert(decimal(15,6),U_FacMen7,6)) ,',','" & DecSep & "')  as U_FacMen7, " & _
               "  replace((convert(decimal(15,6),U_FacMen8,6)) ,',','" & DecSep & "')  as U_FacMen8, " & _
               "  replace((convert(decimal(15,6),U_FacMen9,6)) ,',','" & DecSep & "')  as U_FacMen9, " & _
               "  replace((convert(decimal(15,6),U_FacMen10,6)) ,',','" & DecSep & "')  as U_FacMen10, " & _
               "  replace((convert(decimal(15,6),U_FacMen11,6)) ,',','" & DecSep & "')  as U_FacMen11, " & _
               "  replace((convert(decimal(15,6),U_FacMen12,6)) ,',','" & DecSep & "')  as U_FacMen12 " & _
               "  from dbo.[@ZIPC1] " & _
          " WHERE U_ano = " & ano

        Dim rs As New DataTable

        Try
            rs = DoQueryResultDT(sSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZIPC")
        End Try
        Return rs

    End Function


    ''' <summary>
    ''' Code, Name and U_ano all take the year. Each factor string is quoted with its inner quotes
    ''' doubled, and then the whole statement is doubled again for the SP_PROCEDIMIENTO_SQL literal.
    ''' It returns 1 once the statement has run; on error the message names this method.
    ''' </summary>
    Public Function InsertZIPC(ano As Integer, fact_anual As String, prim_sem As String, seg_sem As String, lst_yr As String, _
                                ene As String, feb As String, mar As String, abr As String, may As String, _
                                jun As String, jul As String, ago As String, sep As String, oct As String, _
                                nov As String, dic As String) As Integer

        Dim sSql As String
        sSql = " INSERT INTO [@ZIPC1] (Code, Name, U_ano, U_FacAnual, U_PrimSem, U_SegSem, U_LstYr, U_FacMen1, " &
                                       "U_FacMen2, U_FacMen3, U_FacMen4, U_FacMen5, U_FacMen6, U_FacMen7, U_FacMen8, " &
                                       "U_FacMen9, U_FacMen10, U_FacMen11, U_FacMen12)  " &
                "VALUES (" & ano & ", " & ano & ", " & ano & ", '" & Replace(fact_anual, "'", "''") & "' , '" & Replace(prim_sem, "'", "''") & "' , '" & Replace(seg_sem, "'", "''") & "' , " &
                        "'" & Replace(lst_yr, "'", "''") & "' , '" & Replace(ene, "'", "''") & "' , '" & Replace(feb, "'", "''") & "' , '" & Replace(mar, "'", "''") & "' , '" & Replace(abr, "'", "''") & "' , '" & Replace(may, "'", "''") & "' , " &
                        "'" & Replace(jun, "'", "''") & "' , '" & Replace(jul, "'", "''") & "' , '" & Replace(ago, "'", "''") & "' , '" & Replace(sep, "'", "''") & "' , '" & Replace(oct, "'", "''") & "' , '" & Replace(nov, "'", "''") & "' , '" & Replace(dic, "'", "''") & "'  )"

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            sSql = Replace(sSql, "'", "''")
            sSql = "EXEC SP_PROCEDIMIENTO_SQL '" & sSql & "'"
            oRss.DoQuery(sSql)
            LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & " InsertZIPC")
            LiberarObjetos(oRss)
        End Try

    End Function
    ''' <summary>
    ''' Rewrites every column of the rows whose U_ano equals ano, including setting Code and Name to
    ''' the year again. It uses the same two rounds of quote doubling as InsertZIPC and returns 1
    ''' after the statement runs.
    ''' </summary>
    Public Function UpdateZIPC(ano As Integer, fact_anual As String, prim_sem As String, seg_sem As String, lst_yr As String, _
                                ene As String, feb As String, mar As String, abr As String, may As String, _
                                jun As String, jul As String, ago As String, sep As String, oct As String, _
                                nov As String, dic As String) As Integer
        Dim sSql As String
        sSql = "UPDATE [@ZIPC1] " & _
                " SET  Code = " & ano & ",  Name = " & ano & ", U_ano = " & ano & ", " & _
                      "U_FacAnual = '" & Replace(fact_anual, "'", "''") & "' , U_PrimSem  = '" & Replace(prim_sem, "'", "''") & "' , U_SegSem  = '" & Replace(seg_sem, "'", "''") & "' , " &
                      "U_LstYr  = '" & Replace(lst_yr, "'", "''") & "' , U_FacMen1  = '" & Replace(ene, "'", "''") & "' , U_FacMen2  = '" & Replace(feb, "'", "''") & "' , " &
                      "U_FacMen3  = '" & Replace(mar, "'", "''") & "' , U_FacMen4  = '" & Replace(abr, "'", "''") & "' , U_FacMen5  = '" & Replace(may, "'", "''") & "' , " &
                      "U_FacMen6  = '" & Replace(jun, "'", "''") & "' , U_FacMen7  = '" & Replace(jul, "'", "''") & "' , U_FacMen8  = '" & Replace(ago, "'", "''") & "' , " &
                      "U_FacMen9  = '" & Replace(sep, "'", "''") & "' , U_FacMen10  = '" & Replace(oct, "'", "''") & "' , U_FacMen11  = '" & Replace(nov, "'", "''") & "' , " &
                      "U_FacMen12  = '" & Replace(dic, "'", "''") & "' " & _
                " WHERE U_ano = " & ano

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            sSql = Replace(sSql, "'", "''")
            sSql = "EXEC SP_PROCEDIMIENTO_SQL '" & sSql & "'"
            oRss.DoQuery(sSql)
            LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  UpdateZIPC")
            LiberarObjetos(oRss)
        End Try

    End Function

    ''' <summary>
    ''' Removes all rows for the year. The statement is sent directly, without SP_PROCEDIMIENTO_SQL,
    ''' and needs no quote doubling because it contains no quotes.
    ''' </summary>
    Public Function DeleteZIPC(ano As Integer) As Integer
        Dim sSql As String

        sSql = "DELETE [@ZIPC1]" & _
               " WHERE  U_ano = " & ano

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(sSql)
            LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & "   DeleteZIPC")
            LiberarObjetos(oRss)
        End Try

    End Function

#End Region

#Region "ZLIB 273"
    Public Function InsertZLIB(numero As Integer, i As Integer, ano As Integer, cuenta As String,
    AcctCode As String, Documento As String, fecha As String, seq As Integer,
    Analisis As String, AcctName As String, Pkg As String, dbamount As Decimal, cramount As Decimal,
    balance As Decimal, IM_item_no As String, IM_Saldo As Decimal, IM_Avg_cst As Decimal, IM_Warehouse As String, _
    CardCode As String, DocNum As Integer, FolioPref As String, FolioNum As Integer, DocDate As String, _
    Doctype As String, Status As String, Reference As String, BPLId As Integer) As Integer

        numero = DoQueryValor(Carga_ZLIB1())
        ' The new key is that value plus one, padded to eight digits: 41 gives 42 and '00000042'.
        ' The padded text is used for Code and Name, while U_Seq gets the integer 42. Code is
        ' written with a space before the digits.
        Dim newNumero As Integer = numero + 1
        Dim idnumero As String = Format(newNumero, "00000000")
        Dim iname As String = idnumero

        ' Only the first two characters of FolioPref are stored, so 'ABC' becomes 'AB'.
        If Len(FolioPref) > 2 Then
            FolioPref = FolioPref.Substring(0, 2)
        End If

        Dim sSql As String
        Try

            ' Decimal amounts are formatted with the current culture and any comma is turned into
            ' a period, so 1234,5 is written as 1234.5. cuenta and Analisis are stored with a
            ' trailing space, and DocNum is written as a quoted string.
            sSql = "INSERT INTO [@ZLIB1] (Code,Name,U_ano,U_Cuenta,U_AcctCode,U_Docum,U_Dt,U_Seq," &
               "U_Analisis,U_AcctName,U_PkgID,U_GlDBAmt,U_GlCRAmt,U_GlBalAmt,U_ItemCode, " &
               " U_IM_Saldo,U_IMAvgCst,U_IM_Whs,U_CardCode,U_DocNum,U_FolPref,U_FolioNum,U_DocDate,U_DocType,U_Status,U_Refer,U_BPLId) " &
           " VALUES (  ' " & idnumero & "' ,'" & iname & "' ," & ano & ", '" & Replace(cuenta, "'", "''") & " ' , '" & Replace(AcctCode, "'", "''") & "' , '" & Replace(Documento, "'", "''") & "' , " & _
                    "" & fecha & ", " & newNumero & ", '" & Replace(Analisis, "'", "''") & " ' , '" & Replace(AcctName, "'", "''") & "' , '" & Replace(Pkg, "'", "''") & "' , " & _
                    "" & dbamount.ToString.Replace(",", ".") & "," & cramount.ToString.Replace(",", ".") & "," & balance.ToString.Replace(",", ".") & _
                    ", '" & Replace(IM_item_no, "'", "''") & "' ," & IM_Saldo.ToString.Replace(",", ".") & "," & IM_Avg_cst.ToString.Replace(",", ".") & ", '" & Replace(IM_Warehouse, "'", "''") & "' , '" & Replace(CardCode, "'", "''") & "' , '" & DocNum & "' , " & _
                    "'" & Replace(FolioPref, "'", "''") & "' , " & FolioNum & ", " & DocDate & ", '" & Replace(Doctype, "'", "''") & "' , '" & Replace(Status, "'", "''") & "' , '" & Replace(Reference, "'", "''") & "' , " & _
                    "" & BPLId & " )"
            Try
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' Quotes are doubled a second time because the INSERT travels inside the
                ' SP_PROCEDIMIENTO_SQL literal.
                sSql = Replace(sSql, "'", "''")
                sSql = "EXEC SP_PROCEDIMIENTO_SQL '" & sSql & "'"
                oRss.DoQuery(sSql)
                LiberarObjetos(oRss)
                i = 1
            Catch ex As SqlException
                i = 0
            Catch ex As Exception
                i = 0
            End Try

            LiberarObjetos(oRss)

            Return i

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Returns lines for año, optionally for a single account, ordered by year, account, AcctCode,
    ''' document, date and sequence.
    ''' </summary>
    Public Function GetZLIB(año As Integer, Cuenta As String) As DataTable

        Dim strSQL As String
        If Cuenta <> "" Then
            ' This branch filter recurs through the file. A [@ZBPL1] row whose U_BPLId is null or
            ' -1 matches every line; otherwise its U_BPLId must equal the line's branch. The inner
            ' join to [@ZBPL2] then keeps only lines matched through a U_BPLUsr that appears
            ' there. Lines with no matching pair are dropped, and a line matched by several pairs
            ' appears once for each.
            strSQL = "select Z.* from [@ZLIB1] Z " &
                     " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) " &
                     " ELSE Z.U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" &
                     " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                     " WHERE Z.U_ano = " & año & " and Z.U_Cuenta = '" & Replace(Cuenta, "'", "''") & "' ORDER BY Z.U_ano, Z.U_Cuenta, Z.U_AcctCode, Z.U_Docum, Z.U_Dt, Z.U_Seq "
        Else
            strSQL = "select Z.* from [@ZLIB1] Z " & _
                    " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) " & _
                    " ELSE Z.U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" & _
                    " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & _
                    "WHERE Z.U_ano = " & año & " ORDER BY Z.U_ano, Z.U_Cuenta, Z.U_AcctCode, Z.U_Docum, Z.U_Dt, Z.U_Seq"
        End If

        ' ACTUALIZAR_TABLA_BRANCH runs before each query in this file that applies the
        ' [@ZBPL1]/[@ZBPL2] filter.
        ACTUALIZAR_TABLA_BRANCH()

        Dim rs As New DataTable

        Try
            rs = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return rs
    End Function

#End Region

#Region "CONSULTAS PARA ASIENTO DEL ASIENTO"

    ''' <summary>
    ''' Returns cumulative balances per account and branch from Balance8 for ano, covering months 1
    ''' through mes; mes 3 covers January to March. Only tipo 1, 2 and 3 are included, and only
    ''' accounts with a non-zero Saldo, which is debitos minus creditos.
    ''' </summary>
    Public Function GetSaldosGL(ano As Integer, mes As Integer, tipoLibro As String) As DataTable

        Dim strSQL As String


        Dim sCondicion As String
        ' TR keeps books 01TR and 02CM, and IF keeps 03IF and 02CM, so 02CM is common to both. For
        ' any other tipoLibro, sCondicion stays Nothing and concatenates as empty text, so no book
        ' filter applies.
        Select Case tipoLibro
            Case "TR"
                sCondicion = "(B.Libro = '01TR' OR B.Libro = '02CM') AND"
            Case "IF"
                sCondicion = "(B.Libro = '03IF' OR B.Libro = '02CM') AND"
        End Select

        strSQL = "select B.ano,B.cuenta,O.AcctCode,O.AcctName,O.LocManTran as Analisis," &
                    "sum(debitos)as Debitos, sum(creditos) as Creditos,sum(debitos - creditos) as Saldo, " &
                    "ISNULL(B.BPLId,-1) AS BPLId " &
                    " from balance8 B " &
                    " JOIN OACT O ON B.cuenta = O.FormatCode " &
                    " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) " &
                    " ELSE B.BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" &
                    " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                    " where " & sCondicion & " mes  <= " & mes & " and ano = " & ano & " " &
                     " and Tipo IN ('1','2','3') " &
                    "GROUP BY B.ano,B.cuenta,O.AcctCode,O.AcctName,O.LocMantran, B.BPLId " &
                    " HAVING sum(debitos - creditos) <> 0 "


        ACTUALIZAR_TABLA_BRANCH()

        Dim rs As New DataTable

        Try
            rs = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return rs
    End Function

    Public Function GetSaldosIM(ano As Integer, desde As String, hasta As String) As System.Data.DataTable

        Dim strSQL As String

        strSQL = "SELECT K.Bodega,K.Articulo,K.InvntAct as StockAct,sum(K.cantidad) as SaldoUnidades, " &
                       " sum(K.TransValue) as SALDO,sum(K.TransValue) / case when sum(K.cantidad) = 0 THEN 1 else sum(K.cantidad) end AS CostoUnit, " &
                       " K.BPLid " &
                       " INTO #T1 FROM Kardex K RIGHT JOIN [@ZLIB1] L ON L.U_AcctCode = K.InvntAct and " &
                        " L.U_PkgID = 'GL' AND L.U_ano = " & ano & "" &
                       "LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) " &
                       " ELSE  L.U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" &
                       " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                       " where K.Fechacont < " & desde & "  group by k.bodega,k.articulo,K.InvntAct, K.BPLid HAVING sum(K.TransValue) <> 0 order by k.InvntAct,K.Articulo,K.Bodega  "

        strSQL += "SELECT K.Bodega,K.Articulo,K.InvntAct as StockAct,sum(K.cantidad) as SaldoUnidades, " &
                " sum(K.TransValue) as SALDO,sum(K.TransValue) / case when sum(K.cantidad) = 0 THEN 1 else sum(K.cantidad) end AS CostoUnit, " &
                " K.BPLid  " &
                " INTO #T2" &
                " FROM Kardex K RIGHT JOIN [@ZLIB1] L ON L.U_AcctCode = K.InvntAct and " &
                 " L.U_PkgID = 'GL' " &
                 " AND L.U_ano = " & ano & "" &
                 "LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) " &
                 " ELSE  L.U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" &
                 " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                 " where K.fechacont >= " & desde & " AND K.FECHACONT <= " & hasta & " group by k.bodega,k.articulo,K.InvntAct,  K.BPLid " &
                   " HAVING sum(K.TransValue) <> 0 order by k.InvntAct,K.Articulo,K.Bodega  "

        ' Rows from either period are summed with nulls counted as 0, and combinations that net to
        ' zero value are dropped. Unit cost divides value by quantity, using 1 when quantity nets
        ' to zero: value 500 over quantity 0 gives 500, and 500 over 20 gives 25.
        strSQL += " SELECT A.BODEGA,A.ARTICULO,A.STOCKACT,SUM(ISNULL(A.SALDOUNIDADES,0)) AS SALDOUNIDADES," &
                 "SUM(ISNULL(A.SALDO,0)) AS SALDO, SUM(ISNULL(A.SALDO,0)) / CASE WHEN SUM(ISNULL(A.SALDOUNIDADES,0))= 0 THEN 1" &
                 " ELSE SUM(ISNULL(A.SALDOUNIDADES,0))END AS COSTOUNIT, " &
                 " A.BPLid FROM (SELECT * FROM #T1 UNION ALL SELECT * FROM #T2 ) AS A GROUP BY A.BODEGA,A.ARTICULO,A.STOCKACT, A.BPLid HAVING SUM(ISNULL(A.SALDO,0)) <> 0 "


        ACTUALIZAR_TABLA_BRANCH()

        Dim rs As New DataTable

        Try
            rs = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try
        ' The temporary tables are dropped afterwards through a separate recordset. Errors there
        ' are ignored, and oRss is released in Finally.
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery("EXEC SP_PROCEDIMIENTO_SQL 'drop table #T1'")
            oRss.DoQuery("EXEC SP_PROCEDIMIENTO_SQL 'drop table #T2'")
        Catch ex As Exception
        Finally
            LiberarObjetos(oRss)
        End Try

        Return rs
    End Function


    Public Function GetCuentasAnalisis(Condicion As String) As DataTable

        Dim strSQL As String
        If Condicion <> "" Then
            strSQL = "select Z.* from [@ZLIB1] Z " &
                     " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) " &
                     " ELSE Z.U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" &
                     " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                     "WHERE " & Condicion & " ORDER BY  Z.U_ano, Z.U_Cuenta, Z.U_Acctcode, Z.U_Docum, Z.U_Dt,U_Seq "
        Else
            strSQL = "select Z.* from [@ZLIB1] Z" &
                  " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) " &
                  " ELSE Z.U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" &
                  " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                  " ORDER BY  Z.U_ano, Z.U_Cuenta, Z.U_Acctcode, Z.U_Docum, Z.U_Dt,U_Seq "
        End If


        ACTUALIZAR_TABLA_BRANCH()

        Dim rs As New DataTable

        Try
            rs = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return rs
    End Function

    ''' <summary>
    ''' Condicion is raw SQL. Because of select *, the U_BPLId and U_BPLUsr columns of the two
    ''' branch subqueries come back alongside the JDT1 columns.
    ''' </summary>
    Public Function GetJDT1(Condicion As String) As DataTable

        Dim strSQL As String
        If Condicion <> "" Then
            strSQL = "select * from JDT1 " & _
                     " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) " & _
                     " ELSE  JDT1.BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" & _
                     " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & _
                     " WHERE " & _
                  Condicion
        Else
            strSQL = "select * from JDT1 " & _
                      " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) " & _
                      " ELSE  JDT1.BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" & _
                      " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr "
        End If


        ACTUALIZAR_TABLA_BRANCH()

        Dim rs As New DataTable

        Try
            rs = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return rs
    End Function

    ''' <summary>
    ''' Reads the Analisis table with the same book mapping as GetSaldosGL (TR: 01TR or 02CM; IF:
    ''' 03IF or 02CM), combined with AND with Condicion when one is given.
    ''' </summary>
    Public Function GetAnalisis(Condicion As String, tipoLibro As String) As DataTable

        Dim strSQL As String

        Dim sCondicion As String
        Select Case tipoLibro
            Case "TR"
                sCondicion = "(U_Libro = '01TR' OR U_Libro = '02CM')"
            Case "IF"
                sCondicion = "(U_Libro = '03IF' OR U_Libro = '02CM')"
        End Select

        If Condicion <> "" Then
            strSQL = "SELECT * FROM Analisis WHERE " & Condicion & " AND " & sCondicion
        Else
            strSQL = "SELECT * FROM Analisis WHERE " & sCondicion
        End If

        ACTUALIZAR_TABLA_BRANCH()

        Dim rs As New DataTable

        Try
            rs = DoQueryResultDT(strSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return rs
    End Function

#End Region

End Class
