' Builds SQL queries over the stock, item, warehouse, inventory-movement and purchasing document
' tables and returns each result as a DataTable from DoQueryResultDT. GetCompras reads a year's
' rows from @ZCIN1, the Getoinm queries each pick one latest or highest-priced inventory movement
' for an item and year, and the remaining queries read the document lines behind a given CreatedBy
' number and transaction type. Most methods read the shared Eventos.Branch value: "-1" adds no
' branch filter, and any other value becomes a numeric literal through BranchIdLiteral and is
' compared with BPLId. Item codes have single quotes doubled before they are embedded, and query
' errors are shown in a message box tagged with the method name instead of being rethrown.
Partial Class OBJSCORE_SQL


    ''' <summary>
    ''' Returns per-warehouse stock rows joined to their item and warehouse, but only for inventory
    ''' items held in warehouses flagged U_InRev_fg = 'Y'. SELECT * over three tables brings the
    ''' join keys ItemCode and WhsCode back more than once.
    ''' </summary>
    Function GetOitw() As DataTable
        Dim SQL As String
        Dim oDt As New DataTable

        SQL = " SELECT * FROM OITW INNER JOIN OITM ON OITW.ItemCode = OITM.ItemCode " & _
              " INNER JOIN  dbo.OWHS ON dbo.OITW.WhsCode = dbo.OWHS.WhsCode     " & _
              " WHERE OITM.InvntItem = 'Y' AND  dbo.OWHS.U_InRev_fg = 'Y' "

        Try
            oDt = DoQueryResultDT(SQL)
            Return oDt
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetOitw")
        End Try

    End Function

    ''' <summary>
    ''' Lists the item master rows marked as inventory items, with no warehouse or branch
    ''' restriction.
    ''' </summary>
    Function GetOitm() As DataTable
        Dim SQL As String
        Dim oDt As New DataTable

        SQL = " SELECT  OITM.* FROM  OITM  WHERE OITM.InvntItem = 'Y' "

        Try
            oDt = DoQueryResultDT(SQL)
            Return oDt
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetOitm")
        End Try

    End Function

    Function GetCompras(ByVal ano As Integer) As DataTable
        Dim SQL As String
        Dim oDt As New DataTable

        SQL = " SELECT  TOP 100 PERCENT * FROM dbo.[@ZCIN1] a WHERE  (U_Year = " & ano & " ) " & _
              " AND (U_Origin <> 'P') AND (U_Origin <> 'L') AND (U_Qty <> 0) "


        ' BranchIdLiteral runs before the Try, so a branch value that is not an integer throws to
        ' the caller instead of reaching the message box.
        If Eventos.Branch <> "-1" Then SQL += " AND U_BPLId = " & BranchIdLiteral()


        SQL += " ORDER BY U_ItemCode "
        Try
            oDt = DoQueryResultDT(SQL)
            Return oDt
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getcompras")
        End Try
    End Function

    ''' <summary>
    ''' Returns at most one movement row from OIVL for the item in the given tax year, limited to
    ''' types 18 (receipts only, InQty &gt; 0), 20 and 69. Partners whose U_Tipo is null count as
    ''' 'N'. If the query fails, the error is shown and an empty DataTable is returned.
    ''' </summary>
    Function Getoinm(ByVal costoporbodega As Boolean, ByVal ano As Integer, ByVal Item_Code As String, ByVal origen As String, ByVal moneda As String) As DataTable
        Dim SQL As String
        Dim cardtype, filtro_branch As String

        ' Doubling quotes keeps the item code a single SQL literal. For example, A'B becomes A''B.
        Item_Code = Replace(Item_Code, "'", "''")

        If Eventos.Branch <> "-1" Then
            filtro_branch = " AND D.BPLid = " & BranchIdLiteral()
        Else
            filtro_branch = ""
        End If

        ' Origin "I" selects 'E' partners and takes the most recent tax date first, breaking ties
        ' by the higher price. Any other origin selects 'N' partners and takes the highest price.
        ' In both cases the higher TransSeq wins remaining ties.
        If origen = "I" Then
            cardtype = "E"

            ' For type 69 rows the price comes from IVL1.RevalTotal instead of OIVL.Price, both in
            ' the output and in the ordering. Style 103 formats DocDate as dd/mm/yyyy.
            SQL = " SELECT  TOP 1 CASE N.TransType when 69 THEN T1.[RevalTotal]          Else  N.Price          END as 'Price' , " & _
                  "        CASE N.TransType when 69 THEN T1.[RevalTotal]  ELSE    N.Price   end as 'Calcprice',  n.TransSeq as TransNum, " & _
                  "  N.TransType, CreatedBy,  N.BASE_REF, N.DocLineNum,  (CONVERT(VARCHAR(10), max(t4.TAXDATE), 103)) as DocDate,  " & _
                  " N.ItemCode, InQty, OutQty, N.[LocCode] AS 'Warehouse', T4.Currency " & _
                  " FROM dbo.OIVL N  INNER JOIN OILM T4 ON  N.[MessageID] = T4.[MessageID]  " & _
                  " INNER  JOIN [dbo].[IVL1] T1  ON  N.[TransSeq] = T1.[TransSeq]  " & _
                  " INNER JOIN OCRD C ON C.Cardcode = T4.[BPCardCode]   " & _
                  " INNER JOIN OWHS D ON D.WhsCode = N.LocCode" & _
                  " WHERE ISNULL(C.U_Tipo,'N') = '" & cardtype & "' " & _
                 " And Year(t4.TAXDATE) = " & ano & " AND N.Itemcode = '" & Item_Code & "' AND ((N.TransType = 18  AND N.InQty > 0)  OR " & _
        " N.TransType = 20 OR  N.TransType = 69   ) " & filtro_branch & _
        " GROUP BY N.TransSeq, n.TransType, CreatedBy, N.BASE_REF, N.DocLineNum," & _
        " t4.Taxdate, N.ItemCode, InQty, OutQty, N.[LocCode], t4.Currency,  " & _
       " N.Price, T1.[RevalTotal],  t4.EffectQty  " & _
        " HAVING  Year(t4.TAXDATE) = " & ano & "  AND ((N.TransType = 18  AND N.InQty > 0)  " & _
        " OR  N.TransType = 20 OR  N.TransType = 69   )  AND N.Itemcode = '" & Item_Code & "' " & _
        " ORDER BY T4.TAXDATE DESC,CASE N.TransType when 69 THEN T1.[RevalTotal]  Else  N.Price end DESC,    N.TransSeq DESC "
        Else
            ' MAX(N.Price) is taken per group, but the grouping includes N.Price, so it equals
            ' that row's price. Ordering by price DESC makes TOP 1 the costliest movement of the
            ' year.
            cardtype = "N"
            SQL = " SELECT  TOP 1  MAX(N.Price) AS Price, max(N.Price) as 'Calcprice',  n.TransSeq as TransNum, N.TransType, CreatedBy,  N.BASE_REF, N.DocLineNum, " & _
                  " (CONVERT(VARCHAR(10), max(t4.TAXDATE), 103)) as DocDate,  " & _
                  " N.ItemCode, InQty, OutQty, N.[LocCode] AS 'Warehouse', T4.Currency " & _
                  " FROM dbo.OIVL N  INNER JOIN OILM T4 ON  N.[MessageID] = T4.[MessageID]  " & _
                  " INNER  JOIN [dbo].[IVL1] T1  ON  N.[TransSeq] = T1.[TransSeq]  " & _
                  " INNER JOIN OCRD C ON C.Cardcode = T4.[BPCardCode]    INNER JOIN OWHS D ON D.WhsCode = N.LocCode" & _
                  " WHERE ISNULL(C.U_Tipo,'N') = '" & cardtype & "'  And Year(t4.TAXDATE) = " & ano & " AND N.Itemcode = '" & Item_Code & "' AND ((N.TransType = 18  AND N.InQty > 0)  OR " & _
        " N.TransType = 20 OR  N.TransType = 69   ) " & filtro_branch & _
        " GROUP BY N.TransSeq, n.TransType, CreatedBy, N.BASE_REF, N.DocLineNum," & _
        " t4.Taxdate, N.ItemCode, InQty, OutQty, N.[LocCode], t4.Currency, " & _
       " N.Price, T1.[RevalTotal],  t4.EffectQty  " & _
        "  HAVING  Year(t4.TAXDATE) = " & ano & "  AND ((N.TransType = 18  AND N.InQty > 0)  " & _
       " OR  N.TransType = 20 OR  N.TransType = 69   ) " & _
        " AND N.Itemcode = '" & Item_Code & "' " & _
        " ORDER BY N.Price DESC,  N.TransSeq DESC "
        End If

        Dim oDt_general As New DataTable

        Try
            oDt_general = DoQueryResultDT(SQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getoinm")
        End Try

        Return oDt_general

    End Function

    ''' <summary>
    ''' Returns the latest type 69 movement of the year for the item, taken only from partners with
    ''' U_Tipo 'E'. Unlike Getoinm, the year comes from N.DocDate and the price from OIVL.Price.
    ''' Only the branch filter sits in WHERE; the year, type and item conditions are applied in
    ''' HAVING.
    ''' </summary>
    Function Getoinm_69(ByVal costoporbodega As Boolean, ByVal ano As Integer, ByVal Item_Code As String, ByVal origen As String, ByVal moneda As String) As DataTable
        Dim SQL As String
        Dim filtro_branch As String

        Item_Code = Replace(Item_Code, "'", "''")

        If Eventos.Branch <> "-1" Then
            filtro_branch = " AND D.BPLid = " & BranchIdLiteral()
        Else
            filtro_branch = ""
        End If

        SQL = " SELECT  TOP 1  N.Price, TransSeq as TransNum, N.TransType, CreatedBy, N.BASE_REF, N.DocLineNum, " & _
            " (CONVERT(VARCHAR(10), max(N.DocDate), 103)) as DocDate,   " & _
             " N.ItemCode, InQty, OutQty, T4.[Currency] AS 'BaseCurr',  N.Price as CalcPrice " & _
        " FROM dbo.OIVL N  INNER JOIN OILM T4 ON  N.[MessageID] = T4.[MessageID] " & _
        " INNER JOIN OWHS D  ON  N.LocCode  = D.WhsCode  INNER JOIN OCRD C  ON C.Cardcode = T4.[BPCardCode] " & _
        "  WHERE ISNULL(C.U_Tipo,'N') = 'E' " & filtro_branch & _
        " GROUP BY TransSeq, n.TransType, CreatedBy, " & _
        "N.BASE_REF, N.DocLineNum, N.DocDate, N.ItemCode, InQty, OutQty, N.price, T4.[Currency] " & _
        " HAVING    Year(N.Docdate) = " & ano & " and  (N.TransType = 69  and N.Itemcode = '" & Item_Code & "' )" & _
        " ORDER BY N.Transtype DESC, TransSeq DESC, N.DocDate DESC "

        Dim oDt_general As New DataTable

        Try
            oDt_general = DoQueryResultDT(SQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getoinm_69")
        End Try

        Return oDt_general

    End Function


    ''' <summary>
    ''' Finds the latest movement date of the year for the item among 'N' partners and types 18, 20
    ''' and 69. No price column is returned, so callers read only the date and document references
    ''' from this row.
    ''' </summary>
    Function Getoinm_Fecha_max_nac(ByVal costoporbodega As Boolean, ByVal ano As Integer, ByVal Item_Code As String, ByVal origen As String, ByVal moneda As String) As DataTable
        Dim SQL As String
        Dim filtro_branch As String

        Item_Code = Replace(Item_Code, "'", "''")

        If Eventos.Branch <> "-1" Then
            filtro_branch = " AND D.BPLid = " & BranchIdLiteral()
        Else
            filtro_branch = ""
        End If

        SQL = " SELECT  TOP 1  (CONVERT(VARCHAR(10), max(N.DocDate), 103)) as DocDate,  TransSeq as TransNum, N.TransType, " & _
            "CreatedBy, N.BASE_REF, N.DocLineNum,  N.ItemCode, InQty, OutQty " & _
        " FROM dbo.OIVL N  INNER JOIN OILM T4 ON  N.[MessageID] = T4.[MessageID] " & _
        " INNER JOIN OWHS D  ON  N.LocCode  = D.WhsCode  INNER JOIN OCRD C  ON C.Cardcode = T4.[BPCardCode] " & _
        "  WHERE ISNULL(C.U_Tipo,'N') = 'N' " & filtro_branch & _
        " GROUP BY TransSeq, n.TransType, CreatedBy, " & _
        "N.BASE_REF, N.DocLineNum, N.DocDate, N.ItemCode, InQty, OutQty " & _
        " HAVING    Year(N.Docdate) = " & ano & " and  (N.TransType = 18 OR N.TransType = 20 OR N.TransType = 69 ) and N.Itemcode = '" & Item_Code & "' " & _
        " ORDER BY MAX(N.DocDate) DESC "

        Dim oDt_general As New DataTable

        Try
            oDt_general = DoQueryResultDT(SQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getoinm_Fecha_max_nac")
        End Try

        Return oDt_general

    End Function
    ''' <summary>
    ''' Reads the lines of one document, whose DocEntry is the CreatedBy value, for the item. Only
    ''' lines with a nonzero price in warehouses flagged U_InRev_fg = 'Y' are returned. Type 18
    ''' reads PCH1 and OPCH; any other type reads PDN1 and OPDN.
    ''' </summary>
    Function GetremPdn1(ByVal CreatedBy As Long, ByVal DocLineNum As Integer, ByVal Item_Code As String, ByVal Trx_tipo As Integer) As DataTable
        Dim SQL As String
        Dim filtro_branch As String

        Item_Code = Replace(Item_Code, "'", "''")

        If Eventos.Branch <> "-1" Then
            filtro_branch = " AND ( b.BPLid = " & BranchIdLiteral() & " ) "
        Else
            filtro_branch = ""
        End If
        If Trx_tipo <> 18 Then


            ' The FULL OUTER JOIN with IPF1 keeps document lines that have no IPF1 line, and
            ' ISNULL turns the missing IPF1 values into 0. The WHERE clause filters on the
            ' document line's own columns, so IPF1 rows with no matching line are dropped.
            SQL = "SELECT a.*, ISNULL(dbo.IPF1.BaseEntry, 0) as doc_ipf1, isnull(dbo.IPF1.ItemCode, 0) as item_ipf1, isnull(dbo.IPF1.CostFC, 0) as costo_impor , isnull(dbo.IPF1.PriceAtWH, 0) AS price_carpeta, " & _
                         " isnull(dbo.IPF1.PricAtWHFC, 0) AS price_dolar, isnull(dbo.IPF1.LineTotal, 0) AS costo_monto_total, isnull(dbo.IPF1.TotalFrgn, 0) AS price_local, " & _
                         "b.WhsCode AS bWhsCode, dbo.OPDN.DocCur AS Currency_hdr, dbo.OCRD.U_Tipo AS Tipo, dbo.OPDN.CardCode AS CardCode " & _
                         " FROM dbo.PDN1 a INNER JOIN  dbo.[OWHS] b  ON a.WhsCode = b.WhsCode" & _
                         " INNER JOIN  dbo.OPDN ON a.DocEntry = dbo.OPDN.DocEntry" & _
                         " INNER JOIN  dbo.OCRD ON dbo.OPDN.CardCode = dbo.OCRD.CardCode  FULL OUTER JOIN  dbo.IPF1" & _
                         " ON   a.DocEntry = dbo.IPF1.BaseEntry  AND a.ItemCode = dbo.IPF1.ItemCode" & _
                         " WHERE  a.DocEntry = " & CreatedBy & " AND b.U_InRev_fg = 'Y' AND (a.ItemCode = '" & Item_Code & "') AND (a.Price <> 0) " & filtro_branch

        Else
            ' For type 18 the IPF1 match also requires the same LineNum, so each PCH1 line pairs
            ' only with its own IPF1 line instead of with every IPF1 line for the item.
            SQL = " SELECT a.*, ISNULL(dbo.IPF1.BaseEntry, 0) as doc_ipf1, isnull(dbo.IPF1.ItemCode, 0) as item_ipf1, isnull(dbo.IPF1.CostFC, 0) as costo_impor , isnull(dbo.IPF1.PriceAtWH, 0) AS price_carpeta, " & _
            " isnull(dbo.IPF1.PricAtWHFC, 0) AS price_dolar, isnull(dbo.IPF1.LineTotal, 0) AS costo_monto_total, isnull(dbo.IPF1.TotalFrgn, 0) AS price_local, " & _
                        "b.WhsCode as bWhsCode, dbo.OPCH.DocCur AS Currency_hdr, dbo.OCRD.U_Tipo AS Tipo, dbo.OPCH.CardCode AS CardCode  " & _
                        "FROM dbo.PCH1 a INNER JOIN  dbo.[OWHS] b  ON a.WhsCode = b.WhsCode " & _
                        "INNER JOIN  dbo.OPCH ON a.DocEntry = dbo.OPCH.DocEntry " & _
                        "INNER JOIN  dbo.OCRD ON dbo.OPCH.CardCode = dbo.OCRD.CardCode " & _
                        " FULL OUTER JOIN  dbo.IPF1  ON a.LineNum = dbo.IPF1.LineNum AND a.DocEntry = dbo.IPF1.BaseEntry " & _
                        " AND a.ItemCode = dbo.IPF1.ItemCode  WHERE " & _
                        " a.DocEntry = " & CreatedBy & " AND b.U_InRev_fg = 'Y' AND (a.ItemCode = '" & Item_Code & "') AND (a.Price <> 0)" & filtro_branch
        End If

        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(SQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetremPdn1")
        End Try

        Return oDt

    End Function

    ''' <summary>
    ''' Returns PCH1 lines for the item whose quantity differs from the IPF1 line quantity, or whose
    ''' price differs from the IPF1 PriceFOB. The IPF1 lines must belong to OIPF document CreatedBy
    ''' and be based on the receipt the PCH1 line targets. An empty table means no difference was
    ''' found, or that the query failed.
    ''' </summary>
    Function verifica_cambios_en_fact_compra(ByVal CreatedBy As Long, ByVal DocLineNum As Integer, ByVal Item_Code As String, ByVal Trx_tipo As Integer, ByVal CreatedBy_20 As Integer) As DataTable
        Dim SQL As String
        Dim filtro_branch As String

        Item_Code = Replace(Item_Code, "'", "''")

        If Eventos.Branch <> "-1" Then
            filtro_branch = " AND ( e.BPLid = " & BranchIdLiteral() & " ) "
        Else
            filtro_branch = ""
        End If

        ' PCH1 is tied to PDN1 through b.TrgetEntry, and only partners with CardType 'S' are kept.
        ' StockPrice is returned twice, the second time as Price_Carpeta, so the result carries
        ' the same column name as GetremPdn1.
        SQL = " select a.currency, a.DocEntry as Doc_ipf1, a.StockPrice, a.StockSum, " & _
              " a.StockPrice as Price_Carpeta, a.LineTotal AS costo_monto_total, f.U_Tipo AS Tipo, " & _
              " f.CardCode AS CardCode FROM PCH1 a INNER JOIN PDN1 b on a.DocEntry = b.TrgetEntry AND a.ItemCode = '" & Item_Code & "'  " & _
              "INNER JOIN IPF1 c on  c.ItemCode = '" & Item_Code & "'  " & _
              "INNER JOIN OIPF d on d.DocEntry  = c.DocEntry and  d.DocEntry  = " & CreatedBy & "  " & _
              "INNER JOIN dbo.OPDN e  ON e.DocEntry  = b.DocEntry  INNER JOIN OCRD f on f.CardCode  = e.CardCode  and f.CardType = 'S' " & _
              " where b.DocEntry = c.BASEENTRY And ( c.Quantity <> a.Quantity or a.Price <> c.PriceFOB) " & filtro_branch

        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(SQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " verifica_cambios_en_fact_compra")
        End Try

        Return oDt

    End Function
    ''' <summary>
    ''' Unlike GetremPdn1, this uses an INNER JOIN with IPF1. Only receipt lines that appear in IPF1
    ''' document CreatedBy, with IPF1.BaseEntry equal to CreatedBy_20, come back. The added
    ''' ipf1_price_69 and ipf1_Qty_69 columns carry that IPF1 line's FOB price and quantity.
    ''' </summary>
    Function GetremPdn1_69(ByVal CreatedBy As Long, ByVal DocLineNum As Integer, ByVal Item_Code As String, ByVal Trx_tipo As Integer, ByVal CreatedBy_20 As Integer) As DataTable
        Dim SQL As String
        Dim filtro_branch As String

        Item_Code = Replace(Item_Code, "'", "''")

        If Eventos.Branch <> "-1" Then
            filtro_branch = " AND ( b.BPLid = " & BranchIdLiteral() & " ) "
        Else
            filtro_branch = ""
        End If


        SQL = "SELECT a.*, ISNULL(dbo.IPF1.BaseEntry, 0) as doc_ipf1, isnull(dbo.IPF1.ItemCode, 0) as item_ipf1, isnull(dbo.IPF1.CostFC, 0) as costo_impor , isnull(dbo.IPF1.PriceAtWH, 0) AS price_carpeta, " & _
                         " ISNULL(dbo.IPF1.DocEntry, 0) as ipf1_DocEntry, isnull(dbo.IPF1.PriceFOB, 0) AS ipf1_price_69, isnull(dbo.IPF1.ItemCode, 0) as item_ipf1_69, " & _
                         "isnull(dbo.IPF1.Quantity, 0) AS ipf1_Qty_69, " & _
                         " isnull(dbo.IPF1.PricAtWHFC, 0) AS price_dolar, isnull(dbo.IPF1.LineTotal, 0) AS costo_monto_total, isnull(dbo.IPF1.TotalFrgn, 0) AS price_local, " & _
                         "b.WhsCode as bWhsCode, dbo.OPDN.DocCur AS Currency_hdr, dbo.OCRD.U_Tipo AS Tipo, dbo.OPDN.CardCode AS CardCode " & _
                         " FROM dbo.PDN1 a INNER JOIN  dbo.[OWHS] b  ON a.WhsCode = b.WhsCode" & _
                         " INNER JOIN  dbo.OPDN ON a.DocEntry = dbo.OPDN.DocEntry" & _
                         " INNER JOIN  dbo.OCRD ON dbo.OPDN.CardCode = dbo.OCRD.CardCode " & _
                         " inner Join  dbo.IPF1  ON  a.DocEntry = dbo.IPF1.BaseEntry  AND a.ItemCode = dbo.IPF1.ItemCode " & _
                         " WHERE  dbo.IPF1.DocEntry = " & CreatedBy & " AND b.U_InRev_fg = 'Y' AND (a.ItemCode = '" & Item_Code & "')" & _
                         " and dbo.IPF1.BaseEntry = " & CreatedBy_20 & filtro_branch

        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(SQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetremPdn1_69")
        End Try

        Return oDt

    End Function
    ''' <summary>
    ''' All three queries return the same column names (factor, Qty, Qty_ped, ItemCode, tot_fact,
    ''' tot_recep, tot_imp), so callers can read any transaction type the same way. Totals a source
    ''' does not provide are returned as literal 0.
    ''' </summary>
    Function getcostoingreso(ByVal CreatedBy As Long, ByVal Item_Code As String, ByVal Trx_tipo As Integer) As DataTable
        Dim SQL As String
        Dim filtro_branch As String

        Item_Code = Replace(Item_Code, "'", "''")

        If Eventos.Branch <> "-1" Then
            filtro_branch = " AND ( d.BPLid = " & BranchIdLiteral() & " ) "
        Else
            filtro_branch = ""
        End If

        ' For type 18, CreatedBy is matched against OPCH.DocNum, not DocEntry. Qty is the line's
        ' OpenQty, and only PCH1 lines with a BaseRef that link to a non-cancelled OIPF are
        ' included.
        If Trx_tipo = 18 Then
            SQL = "select (isnull(e.NumInBuy,0)) as factor, (isnull(a.OpenQty,0)) as Qty, (isnull(a.Quantity,0)) as Qty_ped, a.ItemCode, (isnull(a.LineTotal,0)) as tot_fact, " & _
                  "(ISNULL(b.LineTotal,0)) as tot_recep, (ISNULL(c.LineTotal,0)) as tot_imp  from PCH1 a " & _
                  " Inner JOIN Pdn1 b on a.BaseEntry = b.DocEntry  " & _
                  "AND a.ItemCode = b.ItemCode " & _
                  " Inner Join Ipf1 c on a.BaseEntry = c.BaseEntry  " & _
                  "AND a.ItemCode = c.ItemCode  " & _
                  "Inner Join OPCH d  on a.DocEntry = d.DocEntry  " & _
                  "INNER JOIN OITM e ON a.ItemCode = e.ItemCode  " & _
                  "inner join OIPF f ON f.docentry = c.Docentry and f.Canceled = 'N' " & _
                  "where d.DocNUM = " & CreatedBy & " and a.ItemCode = '" & Item_Code & "'  AND a.BaseRef <> '' " & filtro_branch
        ElseIf Trx_tipo = 69 Then
            ' Type 69 reads the IPF1 line directly with TOP 1 and applies no branch filter. It
            ' also returns DocEntry and the OIPF DocDate.
            SQL = "select top 1 (isnull(b.NumInBuy,0)) as factor, (isnull(a.Quantity,0)) AS Qty, (isnull(a.Quantity,0)) AS Qty_ped , a.ItemCode, 0 as tot_fact, 0 as tot_recep, " & _
                  "(ISNULL(a.LineTotal,0)) as tot_imp, a.DocEntry, c.DocDate as Docdate  from IPF1 a " & _
                  "INNER JOIN OITM b ON a.ItemCode = b.ItemCode " & _
                  "INNER JOIN OIPF c ON c.DocEntry = a.DOCentry  where a.DocEntry = " & CreatedBy & " and a.ItemCode = '" & Item_Code & "' "
        Else
            ' The filter is rebuilt here because alias d exists only in the type 18 query, while
            ' OPDN is aliased b in this one.
            If Eventos.Branch <> "-1" Then
                filtro_branch = " AND ( b.BPLid = " & BranchIdLiteral() & " ) "
            Else
                filtro_branch = ""
            End If

            SQL = " select (isnull(c.NumInBuy,0)) as factor,(isnull(a.Quantity,0)) AS Qty, (isnull(a.Quantity,0)) AS Qty_ped, " & _
                  "a.ItemCode, 0 as tot_fact, (ISNULL(a.LineTotal,0)) as tot_recep, 0 as tot_imp  from PDN1 a " & _
                  "INNER JOIN OPDN b  ON b.DocEntry = a.Docentry " & _
                  "INNER JOIN OITM c ON a.ItemCode = c.ItemCode " & _
                  "where a.DocEntry = " & CreatedBy & " and a.ItemCode = '" & Item_Code & "' " & filtro_branch

        End If

        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(SQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " getcostoingreso")
        End Try

        Return oDt

    End Function

    ''' <summary>
    ''' Parses Eventos.Branch as an invariant-culture integer and formats it back, so only digits
    ''' with an optional sign reach the SQL. For example, "007" becomes "7", and a value such as
    ''' "7;" throws FormatException.
    ''' </summary>
    Private Function BranchIdLiteral() As String
        Return Integer.Parse(Eventos.Branch, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function


End Class
