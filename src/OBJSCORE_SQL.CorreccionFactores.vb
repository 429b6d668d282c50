' Reads and writes cost data for an SAP Business One company. The tables involved are the item,
' warehouse, production order, company, account and kardex tables, plus the user tables [@ZCIN1]
' (yearly item cost records), [@ZFAC1] (factors keyed by year, currency and situation) and
' [@ZWHS1]. Read methods build SQL text and run it through DoQueryResultDT. If that call throws,
' they show a message box and return a new empty DataTable, so callers see zero rows rather than
' an exception. The insert, update and delete methods for [@ZFAC1], and the account lookup, work
' through the class-level DI API recordset oRss, obtained from diCnn and released with
' LiberarObjetos on both the success and exception paths. Several [@ZCIN1] and warehouse queries
' are narrowed to the class-level Branch value unless it is "-1".
Imports SAPbobsCOM

Partial Public Class OBJSCORE_SQL

    ''' <summary>
    ''' Returns items whose master record has frozenFor = 'Y' but still show a positive Saldo, taken
    ''' per warehouse from SaldosXBodega when costoporbodega is True, otherwise from
    ''' SaldosXCompañia. The two branches list columns in different orders, so callers should read
    ''' columns by name.
    ''' </summary>
    Public Function GetSdoInvCM_Bloqueado(ByVal costoporbodega As Boolean) As DataTable
        Dim sql As String

        'consulta qué insumos poseen saldo 
        If costoporbodega Then
            sql = " SELECT OITM.frozenFor, SaldosXBodega.Saldo, SaldosXBodega.articulo, SaldosXBodega.ItemName " & _
                  " FROM dbo.SaldosXBodega INNER JOIN OITM ON SaldosXBodega.articulo = OITM.ItemCode " & _
                  " WHERE (OITM.frozenFor = 'Y') AND (SaldosXBodega.Saldo > 0)"
        Else
            sql = " SELECT OITM.frozenFor, SaldosXCompañia.articulo, SaldosXCompañia.Saldo, SaldosXCompañia.ItemName" & _
                  " FROM SaldosXCompañia INNER JOIN OITM ON SaldosXCompañia.articulo = OITM.ItemCode " & _
                  " WHERE (OITM.frozenFor = 'Y') AND (SaldosXCompañia.Saldo > 0)"
        End If
        ' Called after the SQL text is chosen and before it runs.
        ACTUALIZAR_TABLA_BRANCH()

        Dim dt As New DataTable
        ' An exception is not rethrown: the message gets the method name appended and the empty
        ' table created above is returned, so an empty result can mean either no rows or a failed
        ' query.
        Try
            dt = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSdoInvCM_Bloqueado")
        End Try
        Return dt
    End Function
    Function Getfactores(ano As Integer, moneda As String, situac As Integer, sep As String) As DataTable
        ' Single quotes are doubled so the currency fits inside the quoted literal, while ano and
        ' situac are integers and are pasted unquoted.
        moneda = Replace(moneda, "'", "''")
        Dim sqlStr = "Select (convert(decimal(15,6),U_Factor,6)) as U_Factor FROM [@ZFAC1] " &
                     "WHERE U_moneda = '" & moneda & "' and U_ano = " & ano & " and U_situac = " & situac
        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sqlStr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getfactores")
        End Try
        Return dt
    End Function
    Public Function GetdetProd(ByVal docum As Integer, ByVal ano As Integer) As DataTable
        Dim sqlstr As String

        ' Because this is fixed to "Y", the per-warehouse query below is the one built; the
        ' per-company text in the Else branch is not reached.
        Dim costo_por_bodega As String = "Y"


        If costo_por_bodega = "Y" Then
            ' OADM.Pricesys picks the cost source: 'N' uses item-level values, and anything else
            ' uses the line's warehouse (OITW average price, or the [@ZCIN1] row with a matching
            ' U_Wh). Each scalar subquery must match at most one row, or SQL Server raises an
            ' error that the catch turns into an empty table. ISNULL makes a missing cost 0. The
            ' inner join to OITW drops lines whose item has no record for that warehouse.
            sqlstr = " SELECT wor1.*, T0.OnHand, " & _
                " b.U_Origin, " & _
                " CASE" & _
                " (Select TOP 1 Pricesys from OADM)" & _
                " WHEN 'N'" & _
                "       THEN CASE b.U_Origin" & _
                " when 'L'" & _
                " THEN  isnull(b.AvgPrice ,0) " & _
                "           ELSE isnull((SELECT [@ZCIN1].U_UnitCost FROM [@ZCIN1] WHERE U_ItemCode = wor1.ItemCode AND U_Year = " & ano & "),0) End " & _
                " ELSE CASE b.U_Origin when 'L' THEN isnull((SELECT OITW.AvgPrice FROM OITW WHERE OITW.ItemCode = wor1.ItemCode and OITW.WhsCode = wor1.Warehouse ),0) " & _
                "  ELSE  isnull((SELECT [@ZCIN1].U_UnitCost FROM [@ZCIN1] WHERE U_ItemCode = wor1.ItemCode and U_Wh = wor1.Warehouse AND U_Year = " & ano & "),0) " & _
                " End " & _
                " END " & _
                " AS " & _
                " Costo, " & _
                " Case" & _
                " (Select TOP 1 Pricesys from OADM)" & _
                " when 'N'" & _
                "     THEN CASE b.U_Origin " & _
                "              when 'L'" & _
                "               THEN isnull((SELECT OITM.AvgPrice FROM OITM WHERE OITM.ItemCode = wor1.ItemCode),0)          ELSE isnull((SELECT [@ZCIN1].U_C_UntCst  FROM [@ZCIN1] WHERE U_ItemCode = wor1.ItemCode AND U_Year = " & ano & "),0) " & _
                "       End " & _
                " ELSE " & _
                " CASE b.U_Origin when 'L' THEN isnull((SELECT OITW.AvgPrice FROM OITW WHERE OITW.ItemCode = wor1.ItemCode and OITW.WhsCode = wor1.Warehouse ),0) " & _
                "                      ELSE  isnull((SELECT [@ZCIN1].U_C_UntCst  FROM [@ZCIN1] WHERE U_ItemCode = wor1.ItemCode AND U_Wh = wor1.Warehouse AND U_Year = " & ano & "),0) " & _
                " End " & _
                " END " & _
                " AS " & _
                " Costo_corr" & _
                " from wor1 " & _
                " INNER JOIN " & _
                " dbo.OITM b ON dbo.WOR1.ItemCode = b.ItemCode " & _
                " INNER JOIN " & _
                " dbo.OITW T0 " & _
                " ON " & _
                " dbo.WOR1.ItemCode = T0.ItemCode and dbo.WOR1.wareHouse = T0.WhsCode " & _
                " WHERE wor1.DocEntry = " & docum & " "
        Else
            'consulta de costo por compañia
            sqlstr = " SELECT wor1.*, T0.OnHand, " & _
                " b.U_Origin," & _
                " CASE" & _
                " (Select TOP 1 Pricesys from OADM)" & _
                " WHEN 'N'" & _
                "  THEN CASE b.U_Origin" & _
                " when 'L'" & _
                " THEN  isnull(b.AvgPrice ,0)" & _
                " ELSE isnull((SELECT [@ZCIN1].U_UnitCost FROM [@ZCIN1]" & _
                " WHERE U_ItemCode = wor1.ItemCode AND U_Year = " & ano & "),0) End " & _
                " ELSE CASE b.U_Origin when 'L' THEN isnull((SELECT OITW.AvgPrice FROM OITW WHERE OITW.ItemCode = wor1.ItemCode and OITW.WhsCode = wor1.Warehouse ),0) " & _
                "  ELSE  isnull((SELECT [@ZCIN1].U_UnitCost FROM [@ZCIN1]" & _
                " WHERE U_ItemCode = wor1.ItemCode and U_Wh = wor1.Warehouse AND U_Year = " & ano & "),0) " & _
                " End " & _
                " END " & _
                " AS " & _
                " Costo, " & _
                " Case" & _
                " (Select TOP 1 Pricesys from OADM)" & _
                " when 'N'" & _
                " THEN CASE b.U_Origin" & _
                " when 'L'" & _
                " THEN   isnull((SELECT OITW.AvgPrice FROM OITW WHERE OITW.ItemCode = wor1.ItemCode and OITW.WhsCode = wor1.Warehouse ),0) " & _
                " ELSE isnull((SELECT [@ZCIN1].U_C_UntCst  FROM [@ZCIN1]" & _
                " WHERE U_ItemCode = wor1.ItemCode AND U_Year = " & ano & "),0) End" & _
                " ELSE CASE b.U_Origin when 'L' THEN isnull((SELECT OITW.AvgPrice FROM OITW WHERE OITW.ItemCode = wor1.ItemCode and OITW.WhsCode = wor1.Warehouse ),0) " & _
                " ELSE  isnull((SELECT [@ZCIN1].U_C_UntCst  FROM [@ZCIN1]" & _
                " WHERE U_ItemCode = wor1.ItemCode AND U_Wh = wor1.Warehouse  AND U_Wh = ( SELECT DfltWH from OITM WHERE u_itemcode = ItemCode)  AND U_Year = " & ano & "),0) End " & _
                " END " & _
                " AS " & _
                " Costo_corr" & _
                " from wor1 " & _
                " INNER JOIN " & _
                " dbo.OITM b ON dbo.WOR1.ItemCode = b.ItemCode " & _
                " INNER JOIN " & _
                " dbo.OITW T0 " & _
                " ON " & _
                " dbo.WOR1.ItemCode = T0.ItemCode and dbo.WOR1.wareHouse = T0.WhsCode " & _
                " WHERE wor1.DocEntry = " & docum & " "
        End If
        ' Both query variants end here and share the same error handling.
        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetdetProd")
        End Try
        Return dt
    End Function
    Function getordwor1(ByVal docentry As Integer)
        Dim sql As String


        sql = " SELECT a.*, b.*, c.ItemName AS ItemName FROM dbo.WOR1 b" & _
              " INNER JOIN  dbo.[@ZCIN1] a ON b.ItemCode = a.U_ItemCode " & _
              " INNER JOIN   dbo.OITM c ON b.ItemCode = c.ItemCode " & _
             " WHERE (b.DocEntry = " & docentry & ")"
        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " getordwor1")
        End Try
        Return dt
    End Function
    Public Function GetOrdProd(ByVal ano As Integer, ByVal def_select As Integer, ByVal item_p As String) As DataTable
        Dim sql As String

        ' Quotes are doubled because the item code is embedded in a quoted literal in both
        ' variants.
        item_p = Replace(item_p, "'", "''")

        If def_select = 0 Then
            ' CloseDate is in the GROUP BY, so MAX(CloseDate) as RlsDate equals CloseDate. Sorting
            ' by CloseDate desc, then DocEntry desc, makes TOP 1 the most recently closed order,
            ' with the higher DocEntry winning a tie on the same date.
            sql = "SELECT top 1 " & _
            " a.DocEntry, a.DocNum, a.ItemCode, a.CloseDate, MAX(a.CloseDate) AS RlsDate, " & _
                  " a.PlannedQty, " & _
                  " a.CmpltQty, c.U_Origin " & _
                  " FROM dbo.OWOR a INNER JOIN dbo.[@ZCIN1] b " & _
                  " ON a.ItemCode = b.U_ItemCode INNER JOIN " & _
                  " dbo.OITM c ON b.U_ItemCode = c.ItemCode" & _
                  " where(b.U_Qty <> 0) And ( b.U_Year = " & ano & ") And " & _
                  "( Year(a.CloseDate) = " & ano & ") AND   ( a.CloseDate Is Not null And a.CmpltQty <> 0)" & _
                  " and (c.ItemCode = '" & item_p & "')" & _
                  " GROUP BY a.DocEntry, a.DocNum, a.ItemCode, a.CloseDate, " & _
                  " a.PlannedQty, a.CmpltQty, c.U_Origin " & _
                  " order by" & _
                  "  a.ItemCode, a.CloseDate desc , a.DocEntry Desc "

        Else
            ' TOP 1 applies after the join with WOR1, so the result is a single row: the first
            ' component by component code of the order with the highest DocEntry. Its issued
            ' quantity is aliased as cantidad.
            sql = " SELECT top 1 MAX(w0.CloseDate) AS RlsDate, w0.DocEntry, w0.DocNum, a.U_origin, " & _
          " w0.Warehouse, W0.ItemCode, w0.CmpltQty, w1.itemcode as ItemDet," & _
          " w1.BaseQty, w1.IssuedQty as cantidad" & _
          " FROM OWOR W0 " & _
          " join wor1 w1 on w0.docentry = w1.docentry " & _
          " join OITM a on a.ItemCode = w1.ItemCode " & _
          " WHERE     (YEAR(W0.CloseDate) = " & ano & ")" & _
          " AND (W0.ItemCode = '" & item_p & "')  " & _
          " GROUP BY w0.DocEntry, w0.DocNum, w0.ItemCode, w0.Warehouse, w1.itemcode,w1.BaseQty, w1.IssuedQty , w0.CmpltQty, a.U_Origin " & _
          " ORDER BY w0.DocEntry DESC,  w0.ItemCode, w1.itemcode "
        End If
        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetOrdProd")
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns every component line of the order whose DocEntry is Ord_Prod; the query filters only
    ''' on DocEntry.
    ''' </summary>
    Public Function GetListOrd(ByVal Code_item As String, ByVal Ord_Prod As Long) As DataTable
        Dim sql As String

        sql = "SELECT dbo.WOR1.* FROM  dbo.WOR1 WHERE (DocEntry = " & Ord_Prod & ")"

        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetListOrd")
        End Try
        Return dt
    End Function
    Public Function Getfactor_ext(ByVal ano As Integer) As DataTable
        Dim sql As String

        sql = "SELECT a.U_Year, a.U_F_currcy, a.U_F_Situac" & _
         " FROM dbo.[@ZCIN1]a LEFT JOIN " & _
         " dbo.[@ZFAC1] b ON a.U_F_Currcy = b.U_moneda AND a.U_Year = b.U_ano AND " & _
         " a.U_F_Situac = b.U_situac" & _
         " WHERE b.U_ano is null" & _
         " and (a.U_F_UntCst <> 0) and (a.U_Year = " & ano & ")" & _
         " GROUP BY a.U_Year, a.U_F_Currcy, a.U_F_Situac "

        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getfactor_ext")
        End Try
        Return dt
    End Function
    Public Function GetGrupoBodega(ByVal grupo As String) As DataTable
        Dim sql As String

        sql = "SELECT  U_GrpCorr as Grupo, MIN(DISTINCT Name) AS Name, U_KardexFg as U_kardexFg" & _
        " FROM [@ZWHS1] GROUP BY U_GrpCorr, U_KardexFg" & _
        " HAVING U_KardexFg = 'Y'"

        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetGrupoBodega")
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Inserts one factor row and returns 1 on success or 0 on any exception. Code and Name are
    ''' year, currency and situation run together; for example, ano 7, moneda "USD" and situac 2
    ''' give "7USD2".
    ''' </summary>
    Public Function InsertZFAC1(ByVal ano As Integer, ByVal moneda As String, ByVal situac As Integer, ByVal factor As String) As Integer
        Dim resultado As Integer

        Dim command As New SqlClient.SqlCommand
        Dim sqlStr As String

        moneda = Replace(moneda, "'", "''")
        Try
            ' The factor is written as text with commas turned into dots, so "1,25" is stored as
            ' "1.25".
            sqlStr = "INSERT INTO [@ZFAC1](Code,Name,U_ano,U_moneda,U_situac,U_factor) " & _
                " VALUES ( '" & ano & moneda & situac & "' ,'" & ano & moneda & situac & "', " & ano & " ,'" & moneda & _
                "', '" & situac & " ' , '" & factor.ToString().Replace(",", ".").Replace("'", "''") & "' )"
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The finished statement is embedded as a string literal in an EXEC of
            ' SP_PROCEDIMIENTO_SQL, so every quote is doubled a second time. A currency O'X is
            ' doubled to O''X in the statement and to O''''X in the EXEC text. The procedure then
            ' receives O''X, which its own statement reads back as O'X. This doubling must come
            ' after the statement is complete.
            sqlStr = Replace(sqlStr, "'", "''")
            sqlStr = "EXEC SP_PROCEDIMIENTO_SQL '" & sqlStr & "'"
            oRss.DoQuery(sqlStr)
            LiberarObjetos(oRss)
            resultado = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            LiberarObjetos(oRss)

            resultado = 0
        End Try

        Return resultado
    End Function
    ''' <summary>
    ''' Deletes every factor row for the year, currency and situation, running the statement
    ''' directly rather than through the procedure. It returns 1 on success. After an exception it
    ''' reaches End Function without a Return, so VB yields the Integer default 0.
    ''' </summary>
    Public Function DeleteZFAC1(ByVal ano As Integer, ByVal moneda As String, ByVal situac As Integer) As Integer
        Dim sqlstr As String


        Dim command As New SqlClient.SqlCommand

        moneda = Replace(moneda, "'", "''")
        Try

            sqlstr = "delete [@ZFAC1] WHERE U_moneda = '" & moneda & "' and U_ano = " & ano & " and U_situac = " & situac & " "
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlstr)
            LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            LiberarObjetos(oRss)
        End Try

    End Function
    ''' <summary>
    ''' Overwrites U_factor on all rows matching the key, using the same comma-to-dot conversion and
    ''' the same double quoting for SP_PROCEDIMIENTO_SQL as InsertZFAC1. It returns 1 on success and
    ''' 0 after an exception, because no Return is reached.
    ''' </summary>
    Public Function UpdateZFAC1(ByVal ano As Integer, ByVal moneda As String, ByVal situac As Integer, ByVal factor As String) As Integer
        Dim sqlstr As String

        Dim command As New SqlClient.SqlCommand
        moneda = Replace(moneda, "'", "''")
        Try

            sqlstr = "UPDATE [@ZFAC1] SET U_factor =  '" & factor.ToString().Replace(",", ".").Replace("'", "''") & "'" &
            "   WHERE U_moneda = '" & moneda & "' and U_ano = " & ano & " and U_situac = " & situac

            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            sqlstr = Replace(sqlstr, "'", "''")
            sqlstr = "EXEC SP_PROCEDIMIENTO_SQL '" & sqlstr & "'"
            oRss.DoQuery(sqlstr)
            LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            LiberarObjetos(oRss)
        End Try

    End Function

    ''' <summary>
    ''' Returns the whole balance view: per warehouse when costoporbodega is True, per company
    ''' otherwise.
    ''' </summary>
    Public Function GetSdoInvCM(ByVal costoporbodega As Boolean) As DataTable
        Dim sql As String

        If costoporbodega Then
            sql = " SELECT * FROM SaldosXBodega"
        Else
            sql = " SELECT * FROM SaldosXCompañia"
        End If
        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSdoInvCM")
        End Try
        Return dt
    End Function
    Public Function GetkardexCM(ByVal fecha_corte As DateTime, ByVal costoporbodega As Boolean) As DataTable
        Dim sql As String

        If costoporbodega Then
            ' Grouping includes Bodega here, giving one balance per warehouse and item; the
            ' company variant below drops it and sums over all flagged warehouses.
            sql = " SELECT a.Bodega, a.Articulo, c.ItemName, CASE WHEN c.U_origin IS NULL OR c.U_origin = '' THEN 'N' ELSE c.U_origin END  AS origin, SUM(a.Cantidad) AS Saldo, AVG(Precio) AS Price, " & _
                " CASE WHEN (c.U_Currency IS NULL OR c.U_Currency = '') THEN (Select top 1 MainCurncy FROM OADM) " & _
                " ELSE c.U_Currency END as Currency" & _
                " FROM dbo.Kardex a JOIN [OWHS] b ON a.Bodega = b.Whscode " & _
                " JOIN OITM c ON c.ItemCode = a.Articulo" & _
                " LEFT OUTER JOIN dbo.[@ZCIN1] d ON c.ItemCode = d.U_ItemCode " & _
                " where a.FechaCont <= " & Getfecha(fecha_corte.ToShortDateString()) & " AND b.U_InRev_fg = 'Y' " & _
                " AND D.U_ITEMCODE IS NULL " & _
                " GROUP BY a.Bodega, a.Articulo, c.ItemName, c.U_origin, c.U_Currency "
        Else

            sql = "SELECT a.Articulo, c.ItemName, CASE WHEN c.U_origin IS NULL OR c.U_origin = '' THEN 'N' ELSE c.U_origin END  AS origin, SUM(a.Cantidad) AS Saldo, AVG(Precio) AS Price, " &
                " CASE WHEN (c.U_Currency IS NULL OR c.U_Currency = '') THEN (Select top 1 MainCurncy FROM OADM) " &
                " ELSE c.U_Currency END as Currency " &
                " FROM dbo.Kardex a JOIN [OWHS] b ON a.Bodega = b.Whscode" &
                " JOIN OITM c ON c.ItemCode = a.Articulo" &
                " LEFT OUTER JOIN dbo.[@ZCIN1] d ON c.ItemCode = d.U_ItemCode" &
                " where a.FechaCont <= " & Getfecha(fecha_corte.ToShortDateString()) & " AND b.U_InRev_fg = 'Y' " &
                " AND D.U_ITEMCODE IS NULL " &
                " GROUP BY a.Articulo, c.ItemName, c.U_origin, c.U_Currency "
        End If

        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetkardexCM")
        End Try
        Return dt
    End Function
    Public Function Getzcin1_MP(ByVal ItemCode As String, ByVal ano As Integer) As DataTable
        Dim sqlstr As String

        Dim sql_branch As Integer
        sqlstr = "SELECT   [Code]  ,[Name]  ,[U_Year]  ,[U_Month]  ,[U_ItemCode] ,[U_Wh]  ,[U_Qty] ,[U_UnitCost] ,[U_Balance],dbo.[@ZCIN1].U_Origin ,[U_N_Rcp_No] , (CONVERT(VARCHAR(10), U_N_date, 103)) as U_N_date,  [U_N_Currcy],[U_N_Qty],[U_N_UniCst],  [U_N_Percnt] ,[U_N_Situac] ,[U_F_Rcp_No] ,  (CONVERT(VARCHAR(10), U_F_date, 103)) as U_F_date,  [U_F_Currcy] ,[U_F_Qty] ,[U_F_UntCst] ,[U_F_Percnt]  ,[U_F_Situac]  ,[U_C_UntCst] ,[U_C_Balanc] ,[U_C_Amount] ,[U_Status] ,[U_Version_ll],  [U_TrnsType_N] ,[U_TrnsType_I] ,[U_CreatedByN]  ,[U_CreatedByI]   ,[U_BPLId]" & _
            " FROM dbo.[@ZCIN1] INNER JOIN dbo.OITM ON dbo.[@ZCIN1].U_ItemCode = dbo.OITM.ItemCode " & _
            " WHERE  dbo.[@ZCIN1].U_Origin <> 'P' AND dbo.[@ZCIN1].U_Origin <> 'L' AND U_Year = " & ano & " and dbo.[@ZCIN1].U_Qty <> 0"
        ' "-1" means no branch filter; any other Branch value is appended unquoted as a number.
        If Branch <> "-1" Then
            sqlstr = sqlstr & " AND U_BPLId = " & Branch
        End If

        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getzcin1_MP")
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Same columns and filters as Getzcin1_MP, but keeps only rows where U_UnitCost minus
    ''' U_C_UntCst is strictly between -1 and 1 and not zero. For example, 10.4 against 10 gives 0.4
    ''' and is kept, 11 against 10 gives 1 and is excluded, and equal costs are excluded.
    ''' </summary>
    Public Function Getzcin1_MP_costo_menor_a_1(ByVal ItemCode As String, ByVal ano As Integer) As DataTable
        Dim sqlStr As String

        Dim sql_branch As Integer
        sqlStr = "Select   [Code]  ,[Name]  ,[U_Year]  ,[U_Month]  ,[U_ItemCode] ,[U_Wh]  ,[U_Qty] ,[U_UnitCost] ,[U_Balance], a.U_Origin ,[U_N_Rcp_No] , (CONVERT(VARCHAR(10), U_N_date, 103)) As U_N_date,  [U_N_Currcy],[U_N_Qty],[U_N_UniCst],  [U_N_Percnt] ,[U_N_Situac] ,[U_F_Rcp_No] ,  (CONVERT(VARCHAR(10), U_F_date, 103)) As U_F_date,   [U_F_Currcy] ,[U_F_Qty] ,[U_F_UntCst] ,[U_F_Percnt]  ,[U_F_Situac]  ,[U_C_UntCst] ,[U_C_Balanc] ,[U_C_Amount] ,[U_Status] ,[U_Version_ll],  [U_TrnsType_N] ,[U_TrnsType_I] ,[U_CreatedByN]  ,[U_CreatedByI]   ,[U_BPLId]" & _
        " FROM dbo.[@ZCIN1] a  INNER JOIN dbo.OITM b On a.U_ItemCode = b.ItemCode" & _
        " WHERE  ((a.U_Origin <> 'P') AND (a.U_Origin <> 'L')) AND U_Year = " & ano & _
        "  and ((a.U_UnitCost - a.U_C_UntCst) > -1 and (a.U_UnitCost - a.U_C_UntCst) < 1 and (a.U_UnitCost - a.U_C_UntCst) <> 0)"
        If Branch <> "-1" Then
            sqlStr = sqlStr & " AND U_BPLId = " & Branch
        End If

        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sqlStr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getzcin1_MP_costo_menor_a_1")
        End Try
        Return dt
    End Function
    Public Function Getzcin1_record(ByVal ItemCode As String, ByVal bodega As String, ByVal ano As Integer) As DataTable
        Dim sqlstr As String

        Dim sql_branch As Integer
        ItemCode = Replace(ItemCode, "'", "''")
        bodega = Replace(bodega, "'", "''")
        If bodega = "" Then
            sqlstr = "Select * FROM [@ZCIN1] WHERE U_ItemCode = '" & ItemCode & "' AND U_Year = " & ano & ""
        Else
            sqlstr = "Select * FROM [@ZCIN1] WHERE U_ItemCode = '" & ItemCode & "' AND U_Wh = '" & bodega & "' AND U_Year = " & ano & ""
        End If
        If Branch <> "-1" Then
            sqlstr = sqlstr & " AND U_BPLId = " & Branch
        End If
        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getzcin1_record")
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Works as an existence check: one row if any inventory item has U_Lock_fg = 1 in some
    ''' warehouse, restricted to warehouses of Branch when it is not "-1". Otherwise it returns an
    ''' empty table, which is also what a failed query returns.
    ''' </summary>
    Public Function GetOITW_valida_Bloqueo() As DataTable
        Dim sqlStr As String


        sqlStr = "SELECT TOP 1 dbo.OITW.U_Lock_fg" & _
                " FROM dbo.OITW INNER JOIN dbo.OITM ON dbo.OITW.ItemCode = dbo.OITM.ItemCode " & _
                " INNER JOIN dbo.OWHS ON  dbo.OWHS.WhsCode = dbo.OITW.WhsCode " & _
                " WHERE (dbo.OITW.U_Lock_fg = 1)AND (dbo.OITM.InvntItem = 'Y') "
        If Branch <> "-1" Then
            sqlStr = sqlStr & " AND OWHS.BPLid = " & Branch
        End If
        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sqlStr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetOITW_valida_Bloqueo")
        End Try
        Return dt
    End Function
    Public Function GetZCIN1_valida_cierre(ByVal ano As Integer) As DataTable
        Dim sqlStr As String

        Dim sql_branch As Integer
        sqlStr = "SELECT TOP 1 *  FROM [@ZCIN1] " & _
               "WHERE dbo.[@ZCIN1].U_Status = 'P' and U_Year = " & ano & " "

        If Branch <> "-1" Then
            sqlStr = sqlStr & " AND U_BPLId = " & Branch
        End If
        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sqlStr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZCIN1_valida_cierre")
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Maps an account's FormatCode to its internal AcctCode by reading the field from the first
    ''' row of the recordset, reusing sqlStr to hold the result. It returns an empty string after
    ''' any exception.
    ''' </summary>
    Public Function GetCuenta_ACCTCODE(AcctCode As String) As String
        Dim sqlStr As String

        sqlStr = "Select AcctCode FROM OACT WHERE FormatCode = '" & Replace(AcctCode, "'", "''") & "'"
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlStr)
            sqlStr = oRss.Fields.Item("AcctCode").Value
            LiberarObjetos(oRss)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetCuenta_ACCTCODE")
            LiberarObjetos(oRss)
            sqlStr = ""
        End Try
        Return sqlStr
    End Function
End Class
