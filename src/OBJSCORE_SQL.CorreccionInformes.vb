' Builds SQL text for cost-correction reports and runs it through DoQueryResultDT, returning the
' rows as a DataTable. The reports cover production orders, the [@ZCIN1] cost rows, the [@ZFAC1]
' factors, purchase documents, NNM1 series and stock balances. Most methods add a BPLid filter
' when Eventos.Branch is not "-1", using the table alias that the particular query has. Text
' arguments have their single quotes doubled before they go inside SQL literals, and a warehouse
' value of "Todas" means no warehouse filter. The costoXbodega flag switches between one cost per
' item and one cost per item and warehouse. GetZCIN1_INF and Getvalidasaldoinv call
' ACTUALIZAR_TABLA_BRANCH before they run their query.
Partial Public Class OBJSCORE_SQL

    ''' <summary>
    ''' Picks one of four queries, depending on costoXbodega and on whether codigo is empty. An
    ''' empty codigo lists every production-order line closed in year ano. A non-empty codigo keeps
    ''' only the orders whose produced item (Ow_ItemCode) equals it.
    ''' </summary>
    Public Function GetZCIN1_INF_PT(ByVal codigo As String, ByVal ano As Integer, costoXbodega As Boolean) As DataTable
        Dim str As String
        Dim str_Filtro_Branch As String

        ' The alias d is the OWHS join on the order warehouse, so this filter applies to the
        ' order's warehouse branch. The per-warehouse query with a code uses t1 instead and
        ' rebuilds this text below.
        If Eventos.Branch <> "-1" Then
            str_Filtro_Branch = " AND ( d.BPLid = " + Eventos.Branch + " ) "
        Else
            str_Filtro_Branch = ""
        End If

        ' Doubling quotes keeps a code such as O'B inside the literal as 'O''B'.
        codigo = Replace(codigo, "'", "''")
        If costoXbodega = False Then
            ' The CM_Agrupa_Ord_Produc join with U_Year = ano keeps only orders that have a
            ' grouping row for that year, besides the close-date year check.
            If codigo = "" Then
                ' Costo and C_UntCst follow the same rule. Inventory items ('Y') with origin 'L'
                ' take OITM.AvgPrice. Other inventory items take the year's [@ZCIN1] U_UnitCost or
                ' U_C_UntCst. Non-inventory items fall back to AvgPrice. The subquery must yield
                ' at most one row per item and year, or SQL Server raises an error, which the
                ' catch below reports.
                str = " select top 100 PERCENT a.*, " +
                                "b.U_Origin as Origen," +
                                        "b.InvntItem, " +
                                            "(select ItemName from oitm where OITM.ItemCode =  a.ItemCode) as Item_Name, " +
                                            " case b.InvntItem " +
                                                    "when 'Y' THEN  " +
                                                         " case b.U_Origin when 'L' THEN " +
                                                         " b.AvgPrice" +
                                                         "   else (SELECT [@ZCIN1].U_UnitCost FROM [@ZCIN1] WHERE U_ItemCode = a.ItemCode AND U_Year = " + ano.ToString + ")  End " +
                                             "ELSE b.AvgPrice END  AS Costo," +
                                             " case b.InvntItem " +
                                                    "when 'Y' THEN " +
                                                         " case b.U_Origin when 'L' THEN " +
                                                         " b.AvgPrice  " +
                                                         " else (SELECT [@ZCIN1].U_C_UntCst FROM [@ZCIN1] WHERE U_ItemCode = a.ItemCode AND U_Year = " + ano.ToString + ") " +
                                                         " End else  " +
                                                         " b.AvgPrice end as C_UntCst " +
                               " from Ord_Prod_Correc as a " +
                               " INNER JOIN OITM as b ON a.ItemCode = b.ItemCode  " +
                               " INNER JOIN  dbo.CM_Agrupa_Ord_Produc ON a.OW_DocEntry = dbo.CM_Agrupa_Ord_Produc.U_N_Rcp_No " +
                               " INNER JOIN dbo.OWHS d ON d.WhsCode = a.Ow_Warehouse " +
                               " where Year(ow_CloseDate) = " + ano.ToString + " " +
                                " AND (dbo.CM_Agrupa_Ord_Produc.U_Year = " + ano.ToString + ") " +
                                 str_Filtro_Branch +
                              " order by  a.Ow_CloseDate DESC, OW_DocEntry, LineNum "
            Else
                ' Joins [@ZCIN1] on U_N_Rcp_No = order DocEntry instead of looking costs up per
                ' line. Rows with U_N_Rcp_No 0 are excluded, and costo here is always
                ' OITM.AvgPrice.
                str = " SELECT    " +
                               "TOP 100 PERCENT a.OW_DocEntry AS Ow_DocEntry, a.Ow_DocNum, a.Ow_ItemCode, a.ord_ItemName, " +
                               "a.Ow_PlannedQt, a.Ow_CmpltQty,  " +
                               " a.Ow_CloseDate, a.Ow_RlsDate, a.Ow_Warehouse, dbo.OITM.ItemName AS Item_Name, a.ItemCode, " +
                               "a.BaseQty, a.PlannedQty, a.IssuedQty, " +
                               " a.wareHouse, dbo.OITM.U_Origin, b.U_C_UntCst, b.U_Origin AS Expr1, b.U_UnitCost, " +
                               " OITM.AvgPrice as costo " +
                               " FROM dbo.Ord_Prod_Correc AS a INNER JOIN  " +
                               " dbo.[@ZCIN1] AS b ON a.OW_DocEntry = b.U_N_Rcp_No  " +
                               " INNER JOIN dbo.OITM ON b.U_ItemCode = dbo.OITM.ItemCode " +
                               " INNER JOIN dbo.OWHS d ON d.WhsCode = a.Ow_Warehouse " +
                               " WHERE (YEAR(a.Ow_CloseDate) = " + ano.ToString + ") " +
                                " AND  Ow_ItemCode = '" + codigo + "' AND (b.U_N_Rcp_No <> 0) " +
                                 str_Filtro_Branch +
                               " ORDER BY a.Ow_CloseDate DESC, a.Ow_DocNum, b.U_ItemCode"
            End If
        Else
            ' The per-warehouse variant of the listing above. Origin 'L' costs come from OITW for
            ' the line's warehouse, and [@ZCIN1] costs must also match U_Wh to that warehouse.
            If codigo = "" Then
                str = " select top 100 PERCENT a.*, " +
                                "b.U_Origin as Origen, " +
                               " b.InvntItem, " +
                                " (select ItemName from oitm where OITM.ItemCode =  a.ItemCode) as Item_Name, " +
                               " case b.InvntItem " +
                                    "when 'Y' THEN  " +
                                        " case b.U_Origin when 'L' THEN " +
                                        " (SELECT OITW.AvgPrice FROM OITW WHERE WhsCode =  a.wareHouse AND OITW.ItemCode = a.ItemCode)  " +
                                        " else (SELECT [@ZCIN1].U_UnitCost FROM [@ZCIN1] WHERE U_ItemCode = a.ItemCode AND U_Year = " + ano.ToString + " AND U_Wh = a.Warehouse)  " +
                                    " End ELSE b.AvgPrice END  AS Costo, " +
                                    " case b.InvntItem " +
                                        "when 'Y' THEN  " +
                                        " case b.U_Origin when 'L' THEN " +
                                        " (SELECT OITW.AvgPrice FROM OITW WHERE WhsCode =  a.wareHouse AND OITW.ItemCode = a.ItemCode)  " +
                                        "   else (SELECT [@ZCIN1].U_C_UntCst FROM [@ZCIN1] WHERE U_ItemCode = a.ItemCode AND U_Year = " + ano.ToString + " AND U_Wh = a.Warehouse)  " +
                                    " End else  " +
                                    " b.AvgPrice end as C_UntCst  " +
                               " from Ord_Prod_Correc as a  " +
                               " INNER JOIN OITM as b ON a.ItemCode = b.ItemCode  " +
                               " INNER JOIN dbo.OWHS d ON d.WhsCode = a.Ow_Warehouse  " +
                               " INNER JOIN  dbo.CM_Agrupa_Ord_Produc ON a.OW_DocEntry = dbo.CM_Agrupa_Ord_Produc.U_N_Rcp_No  " +
                               " where Year(ow_CloseDate) = " + ano.ToString + " " +
                                " AND (dbo.CM_Agrupa_Ord_Produc.U_Year = " + ano.ToString + ")" + str_Filtro_Branch +
                               " order by  a.Ow_CloseDate DESC, OW_DocEntry, LineNum "
            Else
                ' This query has no d alias, so the branch filter is rebuilt on t1, the
                ' Ord_Prodxbodega_detalle row.
                If Eventos.Branch <> "-1" Then
                    str_Filtro_Branch = " AND ( t1.BPLid = " + Eventos.Branch + " ) "
                Else
                    str_Filtro_Branch = ""
                End If

                ' The nested join first pairs Ord_Prod_Correc a with Ord_Prodxbodega b on the
                ' order number, then joins that pair to t1 by ItemCode. t1 rows are restricted to
                ' year ano in the OITM join. costo uses OITW for origin 'L' and t1.UnitCost
                ' otherwise.
                str = " SELECT     " +
                    "TOP 100 PERCENT a.OW_DocEntry AS Ow_DocEntry, a.Ow_DocNum AS Ow_DocNum, a.Ow_ItemCode AS Ow_ItemCode, " +
                                "a.ord_ItemName AS ord_ItemName, a.Ow_PlannedQt AS Ow_PlannedQt, a.Ow_CmpltQty AS Ow_CmpltQty, " +
                                "a.Ow_CloseDate AS Ow_CloseDate, " +
                                "a.Ow_RlsDate AS Ow_RlsDate, a.Ow_Warehouse AS Ow_Warehouse, dbo.OITM.ItemName AS Item_Name, " +
                                " a.BaseQty AS BaseQty, " +
                                "a.PlannedQty AS PlannedQty, a.IssuedQty AS IssuedQty, a.wareHouse AS wareHouse, " +
                                "dbo.OITM.U_Origin as Origen, " +
                                "case OITM.U_Origin " +
                                    "when 'L' THEN (SELECT OITW.AvgPrice FROM OITW WHERE WhsCode =  a.wareHouse AND OITW.ItemCode = OITM.ItemCode) " +
                                " else T1.UnitCost end as costo, " +
                                " t1.* " +
                                " FROM dbo.Ord_Prodxbodega_detalle t1" +
                                " INNER JOIN  dbo.OITM ON t1.ItemCode = dbo.OITM.ItemCode " +
                                " and t1.U_Year = " + ano.ToString +
                                " INNER JOIN dbo.Ord_Prod_Correc a" +
                                " INNER JOIN  dbo.Ord_Prodxbodega b" +
                                " ON a.OW_DocEntry = b.Nro_Rcp_No" +
                                " ON t1.ItemCode = a.ItemCode" +
                                " WHERE     (YEAR(a.Ow_CloseDate) = " + ano.ToString + ")" +
                                " AND Ow_ItemCode = '" + codigo + "' " + str_Filtro_Branch +
                                " ORDER BY a.Ow_CloseDate DESC, a.Ow_DocNum, a.Ow_ItemCode "
            End If
        End If

        ' Starting with an empty table means a failed query still returns a DataTable with no rows
        ' and no columns.
        Dim rs As New DataTable
        Try
            rs = DoQueryResultDT(str)
        Catch ex As Exception

            ' The method name is appended so that the message identifies which report failed.
            MessageBox.Show(ex.Message + " GetZCIN1_INF_PT")
        End Try
        Return rs
    End Function
    ''' <summary>
    ''' Returns the lines of one production order (OW_DocEntry = Nro_produc) closed in year ano,
    ''' with the same cost rules as GetZCIN1_INF_PT. The item name comes straight from the OITM join
    ''' instead of a subquery.
    ''' </summary>
    Public Function GetZCIN1_INF_PT_por_ORDEN(Nro_produc As Integer, costoXbodega As Boolean, ano As Integer) As DataTable

        Dim str_Filtro_Branch As String
        If Eventos.Branch <> "-1" Then
            str_Filtro_Branch = " AND ( d.BPLid = " + Eventos.Branch + " ) "
        Else
            str_Filtro_Branch = ""
        End If

        Dim str As String

        ' In this branch, InvntItem decides the cost. Non-inventory items always get AvgPrice,
        ' whatever their origin.
        If costoXbodega = False Then
            str = " select top 100 PERCENT a.*, " +
                    "b.U_Origin as Origen,b.InvntItem, " +
                     "b.ItemName as Item_Name, " +
                     " case b.InvntItem " +
                           "when 'Y' THEN  " +
                                " case b.U_Origin when 'L' THEN " +
                                " b.AvgPrice" +
                                "   else (SELECT [@ZCIN1].U_UnitCost FROM [@ZCIN1] WHERE U_ItemCode = a.ItemCode AND U_Year = " + ano.ToString + ")  End " +
                              "ELSE b.AvgPrice END  AS Costo, " +
                              " case b.InvntItem " +
                                    "when 'Y' THEN  " +
                                         " case b.U_Origin when 'L' THEN " +
                                         " b.AvgPrice  " +
                                         " else (SELECT [@ZCIN1].U_C_UntCst FROM [@ZCIN1] WHERE U_ItemCode = a.ItemCode AND U_Year = " + ano.ToString + ")  " +
                                         " End else  " +
                                         " b.AvgPrice end as C_UntCst " +
                   " from Ord_Prod_Correc as a  " +
                   " INNER JOIN OITM as b ON a.ItemCode = b.ItemCode  " +
                   " INNER JOIN dbo.OWHS d ON d.WhsCode = a.Ow_Warehouse " +
                   " where Year(ow_CloseDate) = " + ano.ToString + " AND  " +
                    " a.OW_DocEntry = " + Nro_produc.ToString + str_Filtro_Branch +
                   " order by  OW_DocEntry, LineNum "
        Else
            ' The per-warehouse branch ignores InvntItem. Origin 'L' reads the warehouse's
            ' OITW.AvgPrice, and any other origin reads [@ZCIN1] for the same warehouse, item and
            ' year. With no matching row, the subquery gives NULL.
            str = " select top 100 PERCENT a.*, " +
                    "b.U_Origin as Origen,b.InvntItem, " +
             "b.ItemName as Item_Name, " +
             " case b.U_Origin " +
                    "when 'L' THEN  " +
                         " (SELECT OITW.AvgPrice FROM OITW WHERE WhsCode =  a.wareHouse AND OITW.ItemCode = a.ItemCode) " +
                         " else (SELECT [@ZCIN1].U_UnitCost FROM [@ZCIN1] WHERE U_Wh =  a.wareHouse AND U_ItemCode = a.ItemCode AND U_Year = " + ano.ToString + ")" +
                            "    end as costo,  " +
                    " case b.U_Origin " +
                                "when 'L' THEN  " +
                "   (SELECT OITW.AvgPrice FROM OITW WHERE WhsCode =  a.wareHouse AND OITW.ItemCode = a.ItemCode)" +
                  " else (SELECT [@ZCIN1].U_C_UntCst " +
              " FROM [@ZCIN1] WHERE U_Wh =  a.wareHouse AND U_ItemCode = a.ItemCode AND U_Year = " + ano.ToString + ") end as C_UntCst " +
                    " from Ord_Prod_Correc as a  " +
                   " INNER JOIN OITM as b ON a.ItemCode = b.ItemCode  " +
                   " INNER JOIN dbo.OWHS d ON d.WhsCode = a.Ow_Warehouse " +
                   " where Year(ow_CloseDate) = " + ano.ToString + " AND    " +
                    " a.OW_DocEntry = " + Nro_produc.ToString + str_Filtro_Branch +
                   " order by  OW_DocEntry, LineNum "
        End If

        Dim rs As New DataTable
        Try
            rs = DoQueryResultDT(str)
            Return rs

        Catch ex As Exception

            MessageBox.Show(ex.Message + " GetZCIN1_INF_PT_por_ORDEN")
        End Try
    End Function
    Public Function GetZFACTORES(ByVal ano As Integer) As DataTable
        Dim str As String

        str = " SELECT * FROM [@ZFAC1] WHERE U_ano = " + ano.ToString + " "


        Dim rs As New DataTable
        Try
            rs = DoQueryResultDT(str)
        Catch ex As Exception

            MessageBox.Show(ex.Message + " GetZFACTORES")
        End Try
        Return rs
    End Function
    ''' <summary>
    ''' Returns the lines of one purchase document together with the business partner's name and
    ''' type. The header is aliased D in both queries, so the same branch filter text fits either
    ''' one.
    ''' </summary>
    Public Function Getcompra_analisis(ByVal nrodoc As Integer, origen_type As Integer) As DataTable
        Dim str As String
        Dim str_Filtro_Branch As String

        If Eventos.Branch <> "-1" Then
            str_Filtro_Branch = " AND (D.BPLid = " + Eventos.Branch + " ) "
        Else
            str_Filtro_Branch = ""
        End If

        ' An origen_type of 20 reads PDN1 lines with OPDN headers. Any other value reads PCH1 with
        ' OPCH.
        If origen_type = 20 Then
            str = " SELECT  D.DocEntry, D.DocNum, D.DocDate, D.CardCode, dbo.PDN1.BaseRef, dbo.PDN1.BaseEntry, dbo.PDN1.ItemCode, " _
                    + " dbo.PDN1.Quantity, dbo.PDN1.Price, dbo.PDN1.Currency, dbo.PDN1.Rate , dbo.OCRD.CardName, dbo.OCRD.CardType" _
                    + " FROM dbo.PDN1 " _
                + " INNER JOIN dbo.OPDN D ON dbo.PDN1.DocEntry = D.DocEntry" _
             + " INNER JOIN dbo.OCRD ON D.CardCode = dbo.OCRD.CardCode" _
             + " WHERE (D.DocEntry = " + nrodoc.ToString + ")" + str_Filtro_Branch
        Else
            str = " SELECT  D.DocEntry, D.DocNum, D.DocDate, D.CardCode, " _
                + " dbo.PCH1.BaseRef, dbo.PCH1.BaseEntry, dbo.PCH1.ItemCode, " _
                + " dbo.PCH1.Quantity,  dbo.PCH1.Price, dbo.PCH1.Currency, dbo.PCH1.Rate, dbo.OCRD.CardName,  dbo.OCRD.CardType" _
                + " FROM dbo.PCH1 INNER JOIN dbo.OPCH D ON dbo.PCH1.DocEntry = D.DocEntry " _
                + " INNER JOIN dbo.OCRD ON D.CardCode = dbo.OCRD.CardCode" _
                + " WHERE (D.DocEntry = " + nrodoc.ToString + " )" + str_Filtro_Branch
        End If

        Dim rs As New DataTable
        Try
            rs = DoQueryResultDT(str)
        Catch ex As Exception

            MessageBox.Show(ex.Message + " Getcompra_analisis")
        End Try
        Return rs
    End Function
    ''' <summary>
    ''' Lists the unlocked NNM1 series for ObjectCode 162 in the given branch. The branch is
    ''' compared as a quoted literal, so its quotes are doubled first.
    ''' </summary>
    Public Function GetNNM1(ByVal Sucursal As String) As DataTable
        Dim rs

        Dim str As String

        Sucursal = Replace(Sucursal, "'", "''")
        str = "Select  Series, SeriesName FROM  NNM1 WHERE  ObjectCode = 162 And BPLId = '" + Sucursal + "' AND Locked = 'N'"

        Try
            rs = DoQueryResultDT(str)

        Catch ex As Exception

            MessageBox.Show(ex.Message + " Getcompra_analisis")
        End Try
        Return rs
    End Function
    ''' <summary>
    ''' Finds inventory items whose item-level ONHAND differs from the sum of their warehouse ONHAND
    ''' rows. There is no Try here, so query errors reach the caller.
    ''' </summary>
    Public Function Getvalidasaldoinv() As DataTable
        Dim str As String, str1 As String, str2 As String
        Dim str_Filtro_Branch As String
        Dim rs As New DataTable

        If Eventos.Branch <> "-1" Then
            ' With a branch set, EXISTS limits the items to those that have a warehouse row in
            ' that branch. The SUM still adds up every OITW row of the item, because the OWHS join
            ' itself is not filtered by branch.
            str_Filtro_Branch = " WHERE InvntItem = 'Y' AND EXISTS (SELECT 1 FROM OITW W2 INNER JOIN OWHS D2 ON W2.WhsCode = D2.WhsCode WHERE W2.ItemCode = OITM.ItemCode AND D2.BPLid = " + Eventos.Branch + " ) "
        Else
            str_Filtro_Branch = " WHERE InvntItem = 'Y' "
        End If


        ' The derived columns give both gaps. Take ONHAND 10, warehouse total 7, AvgPrice 5 and
        ' StockValue 50. Then RESTA is 3, OITWSTVALUE is 35 and RESTAVALOR is 15.
        str1 = " SELECT OITM.itemcode, " _
             + "OITM.ONHAND, " _
             + "SUM (OITW.ONHAND) AS ONHAND2, " _
             + "OITM.ONHAND - SUM (OITW.ONHAND) AS RESTA, " _
             + "OITM.StoCKVALUE AS  OITMSTVALUE, " _
             + "SUM(OITW.ONHAND) * OITM.AVGPRICE AS OITWSTVALUE, " _
             + "OITM.SToCKVALUE - SUM(OITW.ONHAND) * OITM.AVGPRICE AS RESTAVALOR " _
             + " FROM OITM JOIN OITW INNER JOIN OWHS D ON OITW.WhsCode = D.WhsCode"


        ' This ON closes the outer join of OITM with the OITW–OWHS pair opened in str1, so str2
        ' must follow str1 directly. HAVING keeps only items whose RESTA is not 0.
        str2 = " ON OITM.ITEMCODE = OITW.ITEMCODE " + str_Filtro_Branch + " GROUP BY OITM.ITEMCODE,OITW.ITEMCODE,OITM.ONHAND, OITM.STOCKVALUE, OITM.AVGPRICE " _
            + " HAVING (OITM.ONHAND - SUM (OITW.ONHAND) <> 0 )"

        str = str1 + str2

        ' Runs before the query is executed. The same call appears in GetZCIN1_INF.
        ACTUALIZAR_TABLA_BRANCH()
        rs = DoQueryResultDT(str)
        Return rs
    End Function
    Public Function GetZCIN1_INF(ByVal codigo As String, ByVal bodega As String, ByVal ano As Integer, costoXbodega As Boolean, imprime_tipo As String, Optional concorreccion As String = "") As DataTable
        Dim str As String, str_order_by As String = "", str_No_frozen As String
        Dim rs As New DataTable

        Dim str_Filtro_Branch As String
        If Eventos.Branch <> "-1" Then
            str_Filtro_Branch = " AND (a.U_BPLid = " + Eventos.Branch + " ) "
        Else
            str_Filtro_Branch = ""
        End If

        codigo = Replace(codigo, "'", "''")
        bodega = Replace(bodega, "'", "''")

        ' Per-warehouse costing sorts by warehouse before item, and the other setting sorts by
        ' item before warehouse.
        Select Case costoXbodega
            Case False
                str_order_by = " ORDER BY U_Year,U_Itemcode,U_wh "
            Case True
                str_order_by = " ORDER BY U_Year,U_wh,U_Itemcode "
            Case Else
                str_order_by = " ORDER BY U_Year,U_wh,U_Itemcode "
        End Select

        str = str_order_by


        ' imprime_tipo "1" excludes origin 'P', and "2" keeps only 'P'. Any other value adds no
        ' origin filter. The result is prefixed to the ORDER BY so it stays within the WHERE
        ' clause.
        If imprime_tipo = "1" Then
            str = " AND  a.U_Origin <> 'P'" + str_order_by
        ElseIf imprime_tipo = "2" Then
            str = " AND  a.U_Origin = 'P'" + str_order_by
        End If
        ' From here on, str_order_by holds the optional origin filter as well as the ORDER BY, and
        ' it is appended last.
        str_order_by = str

        ' "Todas" is turned into an empty warehouse so that the branches below treat it as all
        ' warehouses.
        If bodega = "Todas" Then
            bodega = ""
        End If

        ACTUALIZAR_TABLA_BRANCH()

        ' With "Y", only rows whose stored and corrected unit costs differ by at least 1 either
        ' way are kept. For example, 10.5 against 9.8 (a difference of 0.7) is dropped, and 12
        ' against 10 is kept.
        If concorreccion = "Y" Then
            str_No_frozen = "  " _
                               + " AND  a.U_Origin <> 'L' AND a.U_Qty > 0 AND b.frozenFor = 'N' " _
                               + " AND  ((a.U_UnitCost - a.U_C_UntCst) >= 1 OR (a.U_UnitCost - a.U_C_UntCst) <= -1)" _
                               + str_Filtro_Branch
        Else
            str_No_frozen = "  " _
                               + " AND  a.U_Origin <> 'L' AND a.U_Qty > 0 AND b.frozenFor = 'N'" _
                               + str_Filtro_Branch
        End If


        ' The four conditions cover every mix of empty and non-empty codigo and bodega, so exactly
        ' one of them sets str. They differ only in the U_Wh and U_Itemcode filters.
        If codigo = "" And bodega = "" Then
            str = " SELECT   a.*, " _
                + " CASE WHEN  b.ItemName IS NULL THEN 'SIN DESCRIPCION' ELSE b.ItemName end  AS Item_Name " _
                            + " FROM [@ZCIN1] a  " _
                             + "  INNER JOIN  OITM b ON a.U_ItemCode = b.ItemCode " _
                            + "WHERE a.U_Year = " + ano.ToString _
                            + str_No_frozen _
                            + str_order_by

        End If
        If codigo = "" And bodega <> "" Then
            str = " SELECT   a.*, " _
                + " CASE WHEN  b.ItemName IS NULL THEN 'SIN DESCRIPCION' ELSE b.ItemName end  AS Item_Name " _
                            + " FROM [@ZCIN1] a " _
                             + "  INNER JOIN  OITM b ON a.U_ItemCode = b.ItemCode " _
                            + "WHERE a.U_Year = " + ano.ToString _
                            + " AND U_Wh = '" + bodega + "'" _
                            + str_No_frozen _
                            + str_order_by
        End If
        If codigo <> "" And bodega = "" Then
            str = " SELECT   a.*, " _
                + " CASE WHEN  b.ItemName IS NULL THEN 'SIN DESCRIPCION' ELSE b.ItemName end  AS Item_Name " _
                            + " FROM [@ZCIN1] a  " _
                             + "  INNER JOIN  OITM b ON a.U_ItemCode = b.ItemCode " _
                            + "WHERE a.U_Year = " + ano.ToString _
                            + " AND U_Itemcode = '" + codigo + "'" _
                            + str_No_frozen _
                            + str_order_by
        End If

        If codigo <> "" And bodega <> "" Then
            str = " SELECT   a.*, " _
                + " CASE WHEN  b.ItemName IS NULL THEN 'SIN DESCRIPCION' ELSE b.ItemName end  AS Item_Name " _
                            + " FROM [@ZCIN1] a " _
                             + "  INNER JOIN  OITM b ON a.U_ItemCode = b.ItemCode " _
                            + "WHERE a.U_Year = " + ano.ToString _
                            + " AND U_Wh = '" + bodega + "' AND U_Itemcode = '" + codigo + "' " _
                            + str_No_frozen _
                            + str_order_by

        End If
        ' On failure the message is shown and rs stays the empty table created above.
        Try
            rs = DoQueryResultDT(str)
        Catch ex As Exception

            MessageBox.Show(ex.Message + " GetZCIN1_INF")
        End Try
        Return rs
    End Function
    Public Function GetZCIN1_INF_INCONSIS(ByVal codigo As String, ByVal bodega As String, ByVal ano As Integer, costoXbodega As Boolean, ByVal Estado As String) As DataTable
        Dim str As String, str_order_by As String
        Dim rs As New DataTable


        Dim str_Filtro_Branch As String
        If Eventos.Branch <> "-1" Then
            str_Filtro_Branch = " AND  (a.U_BPLid = " + Eventos.Branch + " ) "
        Else
            str_Filtro_Branch = ""
        End If

        codigo = Replace(codigo, "'", "''")
        bodega = Replace(bodega, "'", "''")

        Select Case costoXbodega
            Case False
                str_order_by = " ORDER BY U_Year,U_Itemcode,U_wh "
            Case True
                str_order_by = " ORDER BY U_Year,U_wh,U_Itemcode "
            Case Else
                str_order_by = " ORDER BY U_Year,U_wh,U_Itemcode "
        End Select

        If bodega = "Todas" Then
            bodega = ""
        End If

        ' Each branch appends str_valid_for and then the same status rule. Status 'I' or 'A'
        ' always qualifies, and 'M' qualifies only when U_F_Currcy equals U_N_Currcy.
        If codigo = "" And bodega = "" Then
            str = " SELECT   a.*, b.ItemName AS Item_Name FROM [@ZCIN1] a " _
                             + "  INNER JOIN  OITM b ON a.U_ItemCode = b.ItemCode  " _
                             + "WHERE a.U_Year = " + ano.ToString + " AND a.U_Origin <> 'L' AND b.frozenFor = 'N' "
            str = str + str_valid_for

            str = str + " and ((U_status = 'I' or U_Status = 'A' ) OR (U_Status = 'M' and a.U_F_Currcy = a.U_N_Currcy))"
        End If
        If codigo = "" And bodega <> "" Then
            str = " SELECT   a.*, b.ItemName AS Item_Name FROM [@ZCIN1] a " _
                          + " INNER JOIN  OITM b ON a.U_ItemCode = b.ItemCode " _
                            + "WHERE a.U_Year = " + ano.ToString _
                            + " AND U_Wh = '" + bodega + "' " _
                            + " AND a.U_Origin <> 'L' " _
                            + " AND b.frozenFor = 'N'"
            str = str + str_valid_for

            str = str + "  and ((U_status = 'I' or U_Status = 'A' ) OR (U_Status = 'M' and a.U_F_Currcy = a.U_N_Currcy)) "

        End If
        If codigo <> "" And bodega = "" Then
            str = " SELECT   a.*, b.ItemName AS Item_Name FROM [@ZCIN1] a " _
                             + "  INNER JOIN  OITM b ON a.U_ItemCode = b.ItemCode " _
                            + "WHERE a.U_Year = " + ano.ToString _
                            + " AND U_Itemcode = '" + codigo + "' " _
                           + " AND a.U_Origin <> 'L' " _
                           + " AND b.frozenFor = 'N' "
            str = str + str_valid_for

            str = str + " and ((U_status = 'I' or U_Status = 'A' ) OR (U_Status = 'M' and a.U_F_Currcy = a.U_N_Currcy)) "

        End If
        If codigo <> "" And bodega <> "" Then
            str = " SELECT   a.*, b.ItemName AS Item_Name FROM [@ZCIN1] a  " _
                            + "  INNER JOIN  OITM b ON a.U_ItemCode = b.ItemCode " _
                            + "WHERE a.U_Year = " + ano.ToString _
                            + " AND U_Wh = '" + bodega + "' AND U_Itemcode = '" + codigo + "' " _
                            + " AND a.U_Origin <> 'L' " _
                            + " AND b.frozenFor = 'N' "
            str = str + str_valid_for

            str = str + " and  ((U_status = 'I' or U_Status = 'A' ) OR (U_Status = 'M' and a.U_F_Currcy = a.U_N_Currcy)) "

        End If
        ' The branch filter and the ordering are appended once here, after whichever branch built
        ' the base query.
        str = str + str_Filtro_Branch + str_order_by
        Try
            rs = DoQueryResultDT(str)
        Catch ex As Exception

            MessageBox.Show(ex.Message + " GetZCIN1_INF_INCONSIS")
        End Try
        Return rs
    End Function
    Public Function GetZCIN1_MNT(ByVal ano As Integer, ByVal codigo As String, ByVal Bodega As String, Sep As String) As DataTable
        codigo = Replace(codigo, "'", "''")
        Bodega = Replace(Bodega, "'", "''")
        Sep = Replace(Sep, "'", "''")
        Dim str As String
        Dim rs As New DataTable

        ' REPLACE on a numeric column yields text. With Sep "," a U_Qty of 12.5 comes back as
        ' "12,5". The two Tot columns are products of quantity and unit cost, cast to
        ' decimal(19,4) before the mark is swapped. A situation value of 0 is shown as 1.
        str = "Select U_year, U_ItemCode, U_Wh, replace(U_Qty,'.','" + Sep + "') as U_Qty, " _
                  + "U_Origin, U_Status, replace(U_UnitCost,'.','" + Sep + "') AS U_UnitCost," _
                  + "replace(U_Balance,'.','" + Sep + "') AS U_Balance, " _
                  + "replace(U_C_Amount,'.','" + Sep + "') AS U_C_Amount, " _
                  + "replace(U_C_UntCst,'.','" + Sep + "') AS U_C_UntCst, " _
                  + "replace(U_C_Balanc,'.','" + Sep + "') AS U_C_Balanc, " _
                  + "replace(U_F_Rcp_No,'.','" + Sep + "') AS U_F_Rcp_No, " _
                  + "replace(U_F_Qty,'.','" + Sep + "') AS U_F_Qty, " _
                  + "replace(U_F_UntCst,'.','" + Sep + "') AS U_F_UntCst," _
                  + "replace((convert(decimal(19,4),U_F_Qty * U_F_UntCst,6)),'.','" + Sep + "')  as Tot_remi_imp, " _
                  + "replace(U_F_Percnt,'.','" + Sep + "') AS U_F_Percnt, " _
                  + " U_F_Currcy, U_F_date, CASE U_F_Situac WHEN 0 THEN 1 ELSE U_F_Situac END AS U_F_Situac, " _
                  + "replace(U_N_Rcp_No,'.','" + Sep + "') AS U_N_Rcp_No, replace(U_CreatedByI,'.','" + Sep + "') AS U_CreatedByI, " _
                  + "replace(U_CreatedByN,'.','" + Sep + "') AS U_CreatedByN, replace(U_N_Qty,'.','" + Sep + "') AS U_N_Qty, " _
                  + "replace(U_N_UniCst,'.','" + Sep + "') AS U_N_UniCst, " _
                  + "replace((convert(decimal(19,4),U_N_Qty * U_N_UniCst)),'.','" + Sep + "') as Tot_remi_nac," _
                  + "replace(U_N_Percnt,'.','" + Sep + "') AS U_N_Percnt, U_N_Currcy, U_N_date," _
                  + " CASE U_N_Situac WHEN 0 THEN 1 ELSE U_N_Situac END AS U_N_Situac  , U_TrnsType_N, U_TrnsType_I" _
                  + " From dbo.[@ZCIN1] "


        ' "Todas" becomes empty, so the WHERE chain below skips the warehouse filter.
        If Bodega = "Todas" Then
            Bodega = ""
        End If

        ' The WHERE chain checks both values empty first, then an empty code, then an empty
        ' warehouse. Only the last case filters on both item and warehouse.
        If codigo = "" And Bodega = "" Then
            str = str + " WHERE U_Year = " + ano.ToString + " "
        ElseIf codigo = "" Then
            str = str + " WHERE U_Year = " + ano.ToString + " And U_Wh = '" + Bodega + "' "
        ElseIf Bodega = "" Then
            str = str + " WHERE U_ItemCode = '" + codigo + "'" _
             + " And U_Year = " + ano.ToString + "  "
        Else
            str = str + " WHERE U_ItemCode = '" + codigo + "'" _
                 + " And U_Year = " + ano.ToString + " And U_Wh = '" + Bodega + "' "
        End If

        ' As in the other report methods, an error is shown and the empty table created above is
        ' returned.
        Try
            rs = DoQueryResultDT(str)
        Catch ex As Exception

            MessageBox.Show(ex.Message + " GetZCIN1_MNT")
        End Try
        Return rs
    End Function
End Class
