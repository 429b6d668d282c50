' Builds and runs HANA SQL queries that fetch cost data for a document and item, returning each
' result as a DataTable. Each method puts together its statement by string concatenation and puts
' the schema name from Generales.BaseHANA in front of every table. When Eventos.Branch is not
' "-1", it adds a BPLid condition on whichever joined table the query aliases for that purpose.
' Item codes have single quotes doubled before they are placed inside SQL literals. Each query
' runs through DoQueryResultDT inside a Try; if that throws, a message box shows the error text
' and the method name, and the method returns an empty DataTable instead of raising.
Option Explicit On
Imports System.Windows.Forms

Partial Public Class OBJSCORE_HANA

    ''' <summary>
    ''' Returns lines of the document whose DocEntry equals CreatedBy for one item. Only lines with
    ''' a nonzero Price and a warehouse flagged U_InRev_fg = 'Y' are kept, and each carries any IPF1
    ''' data for the same base entry and item. Trx_tipo chooses the tables: 18 reads PCH1/OPCH, and
    ''' every other value reads PDN1/OPDN.
    ''' </summary>
    Public Function GetremPdn1(ByVal CreatedBy As Long, ByVal DocLineNum As Integer, Item_Code As String, ByVal Trx_tipo As Integer) As DataTable
        Dim oRecordSet2 As DataTable
        Dim sSqlstr As String
        Dim BranchWH As String
        ' A Branch of "-1" means no branch condition. Any other value is pasted in as a number, so
        ' Branch "3" adds AND b."BPLid" = 3. In both queries b is OWHS, so the filter tests the
        ' warehouse's branch.
        If Eventos.Branch <> "-1" Then
            BranchWH = " AND b.""BPLid"" = " & Eventos.Branch
        Else
            BranchWH = ""
        End If

        ' Doubling quotes keeps the code inside the '...' literal at the item condition, so A'B is
        ' written as 'A''B'.
        Item_Code = Replace(Item_Code, "'", "''")

        If Trx_tipo <> 18 Then
            ' IPF1 columns are null when no IPF1 row matched. The IFNULL defaults turn that into
            ' doc_ipf1 = 0 and item_ipf1 = '', so callers can tell a line without IPF1 data by
            ' those values.
            sSqlstr = "SELECT a.*, IFNULL(""IPF1"".""BaseEntry"", 0) AS doc_ipf1, "
            sSqlstr = sSqlstr & "IFNULL(""IPF1"".""ItemCode"", '') AS item_ipf1, "
            sSqlstr = sSqlstr & "IFNULL(""IPF1"".""CostFC"", 0) AS costo_impor , "
            sSqlstr = sSqlstr & "IFNULL(""IPF1"".""PriceAtWH"", 0) AS price_carpeta,  "
            sSqlstr = sSqlstr & "IFNULL(""IPF1"".""PricAtWHFC"", 0) AS price_dolar, "
            sSqlstr = sSqlstr & "IFNULL(""IPF1"".""LineTotal"", 0) AS costo_monto_total, "
            sSqlstr = sSqlstr & "IFNULL(""IPF1"".""TotalFrgn"", 0) AS price_local, "
            ' The warehouse code is aliased bwhscode because a.* already returns a WhsCode column.
            ' Currency, U_Tipo and CardCode come from the header and the business partner.
            sSqlstr = sSqlstr & "b.""WhsCode"" as ""bwhscode"", ""OPDN"".""DocCur"" AS Currency_hdr, ""OCRD"".""U_Tipo"" AS ""TIPO"", ""OPDN"".""CardCode"" AS ""CardCode"" "

            sSqlstr = sSqlstr & " FROM """ & Generales.BaseHANA & """.""PDN1"" a "
            sSqlstr = sSqlstr & " INNER JOIN  """ & Generales.BaseHANA & """.""OWHS"" b "
            sSqlstr = sSqlstr & " ON a.""WhsCode"" = b.""WhsCode"" "
            sSqlstr = sSqlstr & " INNER JOIN  """ & Generales.BaseHANA & """.""OPDN"" ON a.""DocEntry"" = ""OPDN"".""DocEntry"" "
            sSqlstr = sSqlstr & " INNER JOIN  """ & Generales.BaseHANA & """.""OCRD"" ON ""OPDN"".""CardCode"" = ""OCRD"".""CardCode"" "
            ' The match uses only DocEntry = BaseEntry and ItemCode, so one PDN1 line repeats for
            ' each IPF1 row of that item. The WHERE tests columns of a and b, so rows that exist
            ' only on the IPF1 side are dropped.
            sSqlstr = sSqlstr & " FULL OUTER JOIN  """ & Generales.BaseHANA & """.""IPF1"" ON a.""DocEntry"" = ""IPF1"".""BaseEntry"" "
            sSqlstr = sSqlstr & "And a.""ItemCode"" = ""IPF1"".""ItemCode"" "
            ' CreatedBy is a Long, so it is written as plain digits without quotes.
            sSqlstr = sSqlstr & "WHERE a.""DocEntry"" = " & CreatedBy & " "

            sSqlstr = sSqlstr & "And b.""U_InRev_fg"" = 'Y' "
            sSqlstr = sSqlstr & "AND (a.""ItemCode"" = '" & Item_Code & "') "
            ' The branch condition is added last, after the zero-price exclusion, so it joins the
            ' WHERE with its own leading AND.
            sSqlstr = sSqlstr & "AND (a.""Price"" <> 0) " & BranchWH
        Else
            ' This query has the same column list and aliases as the PDN1 query, so callers read
            ' both results by the same names.
            sSqlstr = " SELECT a.*, IFNULL(""IPF1"".""BaseEntry"", 0) AS doc_ipf1, "
            sSqlstr = sSqlstr & "IFNULL(""IPF1"".""ItemCode"", '') AS item_ipf1, "
            sSqlstr = sSqlstr & "IFNULL(""IPF1"".""CostFC"", 0) AS costo_impor , "
            sSqlstr = sSqlstr & "IFNULL(""IPF1"".""PriceAtWH"", 0) AS price_carpeta,  "
            sSqlstr = sSqlstr & "IFNULL(""IPF1"".""PricAtWHFC"", 0) AS price_dolar, "
            sSqlstr = sSqlstr & "IFNULL(""IPF1"".""LineTotal"", 0) AS costo_monto_total, "
            sSqlstr = sSqlstr & "IFNULL(""IPF1"".""TotalFrgn"", 0) AS price_local, b.""WhsCode"" as ""bwhscode"", ""OPCH"".""DocCur"" As Currency_hdr, ""OCRD"".""U_Tipo"" As ""TIPO"", ""OPCH"".""CardCode"" As ""CardCode"" "

            sSqlstr = sSqlstr & " FROM """ & Generales.BaseHANA & """.""PCH1"" a "
            sSqlstr = sSqlstr & " INNER JOIN  """ & Generales.BaseHANA & """.""OWHS"" b "
            sSqlstr = sSqlstr & " On a.""WhsCode"" = b.""WhsCode"" "
            sSqlstr = sSqlstr & " INNER JOIN  """ & Generales.BaseHANA & """.""OPCH"" On a.""DocEntry"" = ""OPCH"".""DocEntry"" "
            sSqlstr = sSqlstr & " INNER JOIN  """ & Generales.BaseHANA & """.""OCRD"" On ""OPCH"".""CardCode"" = ""OCRD"".""CardCode"" "
            ' Unlike the PDN1 query, the IPF1 match also requires equal LineNum. An IPF1 row
            ' therefore pairs only with the invoice line of the same number.
            sSqlstr = sSqlstr & " FULL OUTER JOIN  """ & Generales.BaseHANA & """.""IPF1"" On a.""LineNum"" = ""IPF1"".""LineNum"" And a.""DocEntry"" = ""IPF1"".""BaseEntry"" And a.""ItemCode"" = ""IPF1"".""ItemCode"" "
            sSqlstr = sSqlstr & " WHERE a.""DocEntry"" = " & CreatedBy & " "
            sSqlstr = sSqlstr & "And b.""U_InRev_fg"" = 'Y' "
            sSqlstr = sSqlstr & "AND (a.""ItemCode"" = '" & Item_Code & "') "
            sSqlstr = sSqlstr & "AND (a.""Price"" <> 0) " & BranchWH
        End If

        ' The empty table is created before the Try. If DoQueryResultDT throws, the caller still
        ' gets a non-null table with no rows or columns.
        oRecordSet2 = New DataTable
        Try
            oRecordSet2 = DoQueryResultDT(sSqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetremPdn1")
        End Try

        Return oRecordSet2
    End Function

    ''' <summary>
    ''' Returns PCH1 lines for Item_Code whose quantity or price differ from the IPF1 data of
    ''' document CreatedBy. An invoice line is linked when a PDN1 line names it as TrgetEntry. IPF1
    ''' rows come from the OIPF document CreatedBy and are tied to that receipt through BaseEntry.
    ''' No rows means no linked pair differs, or the query failed.
    ''' </summary>
    Public Function verifica_cambios_en_fact_compra(ByVal CreatedBy As Long, ByVal DocLineNum As Integer, Item_Code As String, ByVal Trx_tipo As Integer, ByVal CreatedBy_20 As Integer) As DataTable
        Dim oRecordSet2 As DataTable
        Dim sSqlstr As String
        Dim BranchWH As String

        If Eventos.Branch <> "-1" Then
            ' Here the branch condition tests e, the OPDN header of the linked receipt.
            BranchWH = " AND ( e.""BPLid"" = " & Eventos.Branch & " ) "
        Else
            BranchWH = ""
        End If

        Item_Code = Replace(Item_Code, "'", "''")

        ' Doc_ipf1 in this result holds the PCH1 DocEntry, not an IPF1 value. Price_Carpeta is the
        ' invoice line's StockPrice.
        sSqlstr = " SELECT a.""Currency"", a.""DocEntry"" AS Doc_ipf1, a.""StockPrice"", a.""StockSum"", "
        sSqlstr = sSqlstr & " a.""StockPrice"" AS Price_Carpeta, a.""LineTotal"" AS costo_monto_total, f.""U_Tipo"" AS ""TIPO"", "
        sSqlstr = sSqlstr & " f.""CardCode"" AS ""CardCode"" FROM """ & Generales.BaseHANA & """.""PCH1"" a"
        sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""PDN1"" b"
        sSqlstr = sSqlstr & " ON a.""DocEntry"" = b.""TrgetEntry"""
        sSqlstr = sSqlstr & " AND a.""ItemCode"" = '" & Item_Code & "' "
        sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""IPF1"" c"
        ' IPF1 is joined by item code alone at this point. The OIPF join below limits it to
        ' document CreatedBy, and the WHERE ties its BaseEntry to the receipt.
        sSqlstr = sSqlstr & " ON c.""ItemCode"" = '" & Item_Code & "' "
        sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""OIPF"" d"
        sSqlstr = sSqlstr & " ON d.""DocEntry"" = c.""DocEntry"" AND d.""DocEntry"" = " & CreatedBy & " "
        sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""OPDN"" e "
        sSqlstr = sSqlstr & " ON e.""DocEntry"" = b.""DocEntry"" "
        sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""OCRD"" f"
        ' Only business partners with CardType 'S' pass this inner join, so lines from other
        ' partner types are not returned.
        sSqlstr = sSqlstr & " ON f.""CardCode"" = e.""CardCode"" AND f.""CardType"" = 'S' "
        sSqlstr = sSqlstr & " WHERE b.""DocEntry"" = c.""BaseEntry"""
        ' Example: the invoice has Quantity 10 and Price 5, and IPF1 has Quantity 10 and PriceFOB
        ' 4.5, so the row is returned. If both pairs are equal, it is dropped. A null on either
        ' side makes the comparison unknown, so that row is also dropped.
        sSqlstr = sSqlstr & " AND ( c.""Quantity"" <> a.""Quantity"""
        sSqlstr = sSqlstr & " OR a.""Price"" <> c.""PriceFOB"") " & BranchWH

        oRecordSet2 = New DataTable
        Try
            oRecordSet2 = DoQueryResultDT(sSqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " verifica_cambios_en_fact_compra")
        End Try

        Return oRecordSet2
    End Function

    ''' <summary>
    ''' Returns PDN1 lines for one item that have IPF1 rows in document CreatedBy whose BaseEntry
    ''' equals CreatedBy_20. IPF1 is inner joined here, so lines without IPF1 data are absent. There
    ''' is also no zero-price filter, unlike GetremPdn1.
    ''' </summary>
    Public Function GetremPdn1_69(ByVal CreatedBy As Long, ByVal DocLineNum As Integer, Item_Code As String, ByVal Trx_tipo As Integer, ByVal CreatedBy_20 As Integer) As DataTable
        Dim oRecordSet2 As DataTable
        Dim sSqlstr As String
        Dim BranchWH As String
        If Eventos.Branch <> "-1" Then
            ' The branch condition tests b, which is OWHS, the warehouse of each line.
            BranchWH = " AND ( b.""BPLid"" = " & Eventos.Branch & " ) "
        Else
            BranchWH = ""
        End If

        Item_Code = Replace(Item_Code, "'", "''")

        sSqlstr = "SELECT a.*, IFNULL(""IPF1"".""BaseEntry"", 0) AS doc_ipf1, "
        sSqlstr = sSqlstr & "IFNULL(""IPF1"".""ItemCode"", '') AS item_ipf1, "
        sSqlstr = sSqlstr & "IFNULL(""IPF1"".""CostFC"", 0) AS costo_impor , "
        sSqlstr = sSqlstr & "IFNULL(""IPF1"".""PriceAtWH"", 0) AS price_carpeta, "
        ' These extra IPF1 columns give callers IPF1's own document entry, FOB price and quantity
        ' next to the receipt line. The _69 aliases keep them apart from a.* columns.
        sSqlstr = sSqlstr & " IFNULL(""IPF1"".""DocEntry"", 0) AS ipf1_DocEntry, "
        sSqlstr = sSqlstr & "IFNULL(""IPF1"".""PriceFOB"", 0) AS ipf1_price_69, "
        sSqlstr = sSqlstr & "IFNULL(""IPF1"".""ItemCode"", '') AS item_ipf1_69, "
        sSqlstr = sSqlstr & "IFNULL(""IPF1"".""Quantity"", 0) AS ipf1_Qty_69, "

        sSqlstr = sSqlstr & " IFNULL(""IPF1"".""PricAtWHFC"", 0) AS price_dolar, "
        sSqlstr = sSqlstr & "IFNULL(""IPF1"".""LineTotal"", 0) AS costo_monto_total, "
        sSqlstr = sSqlstr & "IFNULL(""IPF1"".""TotalFrgn"", 0) AS price_local, b.""WhsCode"" AS ""bWhsCode"" "
        sSqlstr = sSqlstr & ", ""OPDN"".""DocCur"" AS Currency_hdr, ""OCRD"".""U_Tipo"" AS ""TIPO"", ""OPDN"".""CardCode"" AS ""CardCode"" "

        sSqlstr = sSqlstr & " FROM """ & Generales.BaseHANA & """.""PDN1"" a"
        sSqlstr = sSqlstr & " INNER JOIN  """ & Generales.BaseHANA & """.""OWHS"" b "
        sSqlstr = sSqlstr & " ON a.""WhsCode"" = b.""WhsCode"""
        sSqlstr = sSqlstr & " INNER JOIN  """ & Generales.BaseHANA & """.""OPDN"" ON a.""DocEntry"" = ""OPDN"".""DocEntry"""
        sSqlstr = sSqlstr & " INNER JOIN  """ & Generales.BaseHANA & """.""OCRD"" ON ""OPDN"".""CardCode"" = ""OCRD"".""CardCode"" "

        ' This is an inner join, so the IFNULL defaults above only replace null IPF1 column
        ' values. They are not placeholders for lines that have no IPF1 row.
        sSqlstr = sSqlstr & " INNER JOIN  """ & Generales.BaseHANA & """.""IPF1"" ON a.""DocEntry"" = ""IPF1"".""BaseEntry"" "
        sSqlstr = sSqlstr & " AND a.""ItemCode"" = ""IPF1"".""ItemCode"" "
        ' CreatedBy is compared with IPF1.DocEntry, not the line's DocEntry. The receipt itself is
        ' chosen through CreatedBy_20 below.
        sSqlstr = sSqlstr & " WHERE ""IPF1"".""DocEntry"" = " & CreatedBy & " "
        sSqlstr = sSqlstr & "AND b.""U_InRev_fg"" = 'Y' "
        sSqlstr = sSqlstr & "AND (a.""ItemCode"" = '" & Item_Code & "') "
        sSqlstr = sSqlstr & "AND ""IPF1"".""BaseEntry"" = " & CreatedBy_20 & " "
        sSqlstr = sSqlstr & BranchWH

        oRecordSet2 = New DataTable
        Try
            oRecordSet2 = DoQueryResultDT(sSqlstr)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetremPdn1_69")
        End Try

        Return oRecordSet2
    End Function

    ''' <summary>
    ''' Returns quantity and total columns for one item, shaped by Trx_tipo: 18 reads invoice lines,
    ''' 69 reads one IPF1 row, and anything else reads PDN1 lines. Every shape returns factor, Qty,
    ''' Qty_ped, ItemCode, tot_fact, tot_recep and tot_imp. Totals that do not apply are the
    ''' constant 0, so callers read the same names in every case.
    ''' </summary>
    Public Function getcostoingreso(ByVal CreatedBy As Long, Item_Code As String, ByVal Trx_tipo As Integer) As DataTable
        Dim oRecordSet2 As DataTable
        Dim sSqlstr As String
        Dim BranchWH As String

        If Eventos.Branch <> "-1" Then
            ' Alias d is OPCH, and it exists only in the Trx_tipo = 18 query, which is where this
            ' condition is added.
            BranchWH = " AND ( d.""BPLid"" = " & Eventos.Branch & " ) "
        Else
            BranchWH = ""
        End If

        Item_Code = Replace(Item_Code, "'", "''")

        If Trx_tipo = 18 Then
            ' factor is NumInBuy from OITM, defaulting to 0. Qty is the invoice line's OpenQty,
            ' and Qty_ped is its full Quantity. The three totals take LineTotal from the invoice,
            ' receipt and IPF1 lines.
            sSqlstr = "SELECT (IFNULL(e.""NumInBuy"",0)) AS factor, (IFNULL(a.""OpenQty"",0)) AS ""Qty"", "
            sSqlstr = sSqlstr & "(IFNULL(a.""Quantity"",0)) AS Qty_ped, a.""ItemCode"", (IFNULL(a.""LineTotal"",0)) AS tot_fact, "
            sSqlstr = sSqlstr & "(IFNULL(b.""LineTotal"",0)) AS tot_recep, (IFNULL(c.""LineTotal"",0)) AS tot_imp "
            sSqlstr = sSqlstr & " FROM """ & Generales.BaseHANA & """.""PCH1"" a "
            sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""PDN1"" b"
            ' PDN1 and IPF1 are matched on base entry and item code, not line number. An invoice
            ' line repeats once for each matching receipt line and each IPF1 row of that item.
            sSqlstr = sSqlstr & " ON a.""BaseEntry"" = b.""DocEntry"" "
            sSqlstr = sSqlstr & " AND a.""ItemCode"" = b.""ItemCode"" "
            sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""IPF1"" c"
            sSqlstr = sSqlstr & " ON a.""BaseEntry"" = c.""BaseEntry"" "
            sSqlstr = sSqlstr & " AND a.""ItemCode"" = c.""ItemCode"" "
            sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""OPCH"" d "
            sSqlstr = sSqlstr & " ON a.""DocEntry"" = d.""DocEntry"" "
            sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""OITM"" e"
            sSqlstr = sSqlstr & " ON a.""ItemCode"" = e.""ItemCode"" "

            sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""OIPF"" f"
            sSqlstr = sSqlstr & " ON f.""DocEntry"" = c.""DocEntry"""
            ' Rows from canceled OIPF documents are excluded, so their IPF1 totals never reach
            ' tot_imp.
            sSqlstr = sSqlstr & " AND f.""Canceled"" = 'N'"
            ' In this branch CreatedBy is compared with the invoice's DocNum, while the other
            ' branches compare it with a DocEntry.
            sSqlstr = sSqlstr & " WHERE d.""DocNum"" = " & CreatedBy & " "
            sSqlstr = sSqlstr & "AND a.""ItemCode"" = '" & Item_Code & "' "
            ' Keeps only invoice lines copied from a base document. BaseEntry is matched above to
            ' the receipt DocEntry and to the landed-cost BaseEntry.
            sSqlstr = sSqlstr & " AND a.""BaseRef""<> '' " & BranchWH
        Else
            If Trx_tipo = 69 Then
                ' TOP 1 keeps at most one row. With no ORDER BY, the query does not fix which row
                ' is kept when several IPF1 rows match. tot_fact and tot_recep are fixed at 0, and
                ' Qty and Qty_ped both hold IPF1 Quantity.
                sSqlstr = "SELECT TOP 1 (IFNULL(b.""NumInBuy"",0)) AS factor, (IFNULL(a.""Quantity"",0)) AS ""Qty"", (IFNULL(a.""Quantity"",0)) AS Qty_ped , "
                ' This shape alone adds DocEntry and the OIPF DocDate as extra columns.
                sSqlstr = sSqlstr & "a.""ItemCode"", 0 AS tot_fact, 0 AS tot_recep, (IFNULL(a.""LineTotal"",0)) AS tot_imp, a.""DocEntry"", c.""DocDate"" AS ""DocDate"" "
                sSqlstr = sSqlstr & " FROM """ & Generales.BaseHANA & """.""IPF1"" a INNER JOIN """ & Generales.BaseHANA & """.""OITM"" b"
                sSqlstr = sSqlstr & " ON a.""ItemCode"" = b.""ItemCode"" INNER JOIN """ & Generales.BaseHANA & """.""OIPF"" c"
                sSqlstr = sSqlstr & " ON c.""DocEntry"" = a.""DocEntry"" WHERE a.""DocEntry"" = " & CreatedBy & " AND a.""ItemCode"" = '" & Item_Code & "' "
            Else
                If Eventos.Branch <> "-1" Then
                    BranchWH = " AND ( b.""BPLid"" = " & Eventos.Branch & " ) "
                Else
                    BranchWH = ""
                End If

                ' tot_recep is the PDN1 LineTotal, and both invoice and import totals are fixed at
                ' 0. Qty and Qty_ped both hold the line Quantity, because no open quantity is read
                ' here.
                sSqlstr = " SELECT (IFNULL(c.""NumInBuy"",0)) AS factor,(IFNULL(a.""Quantity"",0)) AS ""Qty"", (IFNULL(a.""Quantity"",0)) AS Qty_ped, "
                sSqlstr = sSqlstr & "a.""ItemCode"", 0 AS tot_fact, (IFNULL(a.""LineTotal"",0)) AS tot_recep, 0 AS tot_imp  FROM """ & Generales.BaseHANA & """.""PDN1"" a"
                sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""OPDN"" b "
                sSqlstr = sSqlstr & " ON b.""DocEntry"" = a.""DocEntry"" INNER JOIN """ & Generales.BaseHANA & """.""OITM"" c"
                sSqlstr = sSqlstr & " ON a.""ItemCode"" = c.""ItemCode"" WHERE a.""DocEntry"" = " & CreatedBy & " AND a.""ItemCode"" = '" & Item_Code & "' "
            End If
        End If

        oRecordSet2 = New DataTable
        Try
            oRecordSet2 = DoQueryResultDT(sSqlstr)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " getcostoingreso")
        End Try
        Return oRecordSet2
    End Function

    ''' <summary>
    ''' Lists ORD_PROD_CORREC rows whose Ow_CloseDate falls in year ano, each with a cost.
    ''' costoXbodega chooses company-wide costs or per-warehouse costs, and an empty codigo lists
    ''' every item instead of one Ow_ItemCode. That gives four distinct queries, all joined to OWHS
    ''' on Ow_Warehouse for the branch filter.
    ''' </summary>
    Public Function GetZCIN1_INF_PT(ByVal codigo As String, ByVal ano As Integer, ByVal costoXbodega As Boolean) As DataTable
        Dim oRecordSet2 As DataTable
        Dim sSqlstr As String
        Dim sSqlstr2 As String
        Dim sSqlstr3 As String
        Dim BranchWH As String
        If Eventos.Branch <> "-1" Then
            ' All four queries alias OWHS as d, so this one condition fits whichever query is
            ' built.
            BranchWH = " AND ( d.""BPLid"" = " & Eventos.Branch & " ) "
        Else
            BranchWH = ""
        End If

        ' Quotes are doubled before the empty test, and an empty string stays empty, so the blank
        ' check below still works.
        codigo = Replace(codigo, "'", "''")

        If costoXbodega = False Then
            If codigo = "" Then
                sSqlstr = " SELECT  a.*, b.""U_Origin"" AS Origen,b.""InvntItem"","
                ' Item_Name is looked up with a subquery on a.ItemCode in this variant. The
                ' per-warehouse variant looks it up on a.Ow_ItemCode instead.
                sSqlstr = sSqlstr & " (SELECT ""ItemName"" FROM """ & Generales.BaseHANA & """.""OITM"" WHERE ""OITM"".""ItemCode"" = a.""ItemCode"") AS Item_Name, "

                ' An inventory item (InvntItem 'Y') with U_Origin 'L' takes OITM AvgPrice. Other
                ' origins take @ZCIN1 U_UnitCost for the item and year. A non-inventory item
                ' always takes AvgPrice, whatever its origin. If no @ZCIN1 row exists, the cost is
                ' null. If more than one exists, the scalar subquery raises an error, which ends
                ' in the message box and an empty table.
                sSqlstr = sSqlstr & " CASE b.""InvntItem"" WHEN 'Y' THEN CASE b.""U_Origin"""
                sSqlstr = sSqlstr & " WHEN 'L' THEN b.""AvgPrice""  "
                sSqlstr = sSqlstr & " ELSE (SELECT ""@ZCIN1"".""U_UnitCost"" FROM """ & Generales.BaseHANA & """.""@ZCIN1"" WHERE ""U_ItemCode"" = a.""ItemCode"" AND ""U_Year"" = " & ano & ")  End ELSE b.""AvgPrice"" END AS Costo,"

                ' C_UntCst follows the same branching as Costo but reads @ZCIN1 U_C_UntCst.
                sSqlstr = sSqlstr & " CASE b.""InvntItem"" WHEN 'Y' THEN CASE b.""U_Origin"""
                sSqlstr = sSqlstr & " WHEN 'L' THEN b.""AvgPrice""  "
                sSqlstr = sSqlstr & " ELSE (SELECT ""@ZCIN1"".""U_C_UntCst"" FROM """ & Generales.BaseHANA & """.""@ZCIN1"" WHERE ""U_ItemCode"" = a.""ItemCode"" AND ""U_Year"" = " & ano & ")  End ELSE b.""AvgPrice"" end AS C_UntCst  FROM """ & Generales.BaseHANA & """.""ORD_PROD_CORREC"" AS a"

                sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""OITM"" AS b"
                sSqlstr = sSqlstr & " ON a.""ItemCode"" = b.""ItemCode"" "
                ' Only orders with a CM_AGRUPA_ORD_PRODUC row for the same year, linked through
                ' U_N_Rcp_No, are listed.
                sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""CM_AGRUPA_ORD_PRODUC"""
                sSqlstr = sSqlstr & " ON a.""OW_DocEntry"" = ""CM_AGRUPA_ORD_PRODUC"".""U_N_Rcp_No"" "
                sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""OWHS"" d"
                sSqlstr = sSqlstr & " ON d.""WhsCode"" = a.""Ow_Warehouse"" "
                sSqlstr = sSqlstr & " WHERE YEAR(""Ow_CloseDate"") = " & ano & " AND (""CM_AGRUPA_ORD_PRODUC"".""U_Year"" = " & ano & ")  " & BranchWH
                ' Newest close date comes first, then order entry and line number within a date.
                sSqlstr = sSqlstr & " ORDER BY a.""Ow_CloseDate"" DESC, ""OW_DocEntry"", ""LineNum"" "

            Else
                ' No CASE is used here. The raw @ZCIN1 U_C_UntCst and U_UnitCost come back next to
                ' OITM AvgPrice as costo, and the caller chooses between them.
                sSqlstr = " SELECT  a.""OW_DocEntry"" AS ""OW_DocEntry"", a.""Ow_DocNum"", a.""Ow_ItemCode"", a.""ord_ItemName"", a.""Ow_PlannedQt"", a.""Ow_CmpltQty"",  "
                sSqlstr = sSqlstr & " a.""Ow_CloseDate"", a.""Ow_RlsDate"", a.""Ow_Warehouse"", ""OITM"".""ItemName"" AS Item_Name, a.""ItemCode"", a.""BaseQty"", a.""PlannedQty"", a.""IssuedQty"", "
                sSqlstr = sSqlstr & " a.""Ow_Warehouse"", ""OITM"".""U_Origin"", b.""U_C_UntCst"", b.""U_Origin"" AS Expr1, b.""U_UnitCost"", "
                sSqlstr = sSqlstr & " ""OITM"".""AvgPrice"" AS costo "
                sSqlstr = sSqlstr & " FROM """ & Generales.BaseHANA & """.""ORD_PROD_CORREC"" AS a INNER JOIN "
                sSqlstr = sSqlstr & " """ & Generales.BaseHANA & """.""@ZCIN1"" AS b"
                sSqlstr = sSqlstr & " ON a.""OW_DocEntry"" = b.""U_N_Rcp_No"""
                sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""OITM"""
                sSqlstr = sSqlstr & " ON b.""U_ItemCode"" = ""OITM"".""ItemCode"""
                sSqlstr = sSqlstr & " INNER JOIN  """ & Generales.BaseHANA & """.""OWHS"" d"
                sSqlstr = sSqlstr & " ON d.""WhsCode"" = a.""Ow_Warehouse"" "
                ' Rows whose @ZCIN1 U_N_Rcp_No is 0 are excluded, so only @ZCIN1 rows tied to an
                ' order remain.
                sSqlstr = sSqlstr & " WHERE (YEAR(a.""Ow_CloseDate"") = " & ano & ") AND ""Ow_ItemCode"" = '" & codigo & "' AND (b.""U_N_Rcp_No"" <> 0)  " & BranchWH
                sSqlstr = sSqlstr & " ORDER BY a.""Ow_CloseDate"" DESC, a.""Ow_DocNum"", b.""U_ItemCode"""
            End If
        Else
            If codigo = "" Then
                ' In the per-warehouse queries, OITM is joined on Ow_ItemCode, the order's item,
                ' rather than the line ItemCode used by the company-wide list.
                sSqlstr = " SELECT  a.*, b.""U_Origin"" AS Origen, b.""InvntItem"","

                sSqlstr = sSqlstr & " (SELECT ""ItemName"" FROM """ & Generales.BaseHANA & """.""OITM"" WHERE ""OITM"".""ItemCode"" = a.""Ow_ItemCode"") AS Item_Name, "

                sSqlstr = sSqlstr & " CASE b.""InvntItem"" WHEN 'Y' THEN CASE b.""U_Origin"""
                ' For origin 'L' the cost is the OITW AvgPrice of the order's own warehouse
                ' instead of the company-wide OITM AvgPrice.
                sSqlstr = sSqlstr & " WHEN 'L' THEN (SELECT ""OITW"".""AvgPrice"" FROM """ & Generales.BaseHANA & """.""OITW"" WHERE ""WhsCode"" = a.""Ow_Warehouse"" AND ""OITW"".""ItemCode"" = a.""Ow_ItemCode"")  "

                ' The @ZCIN1 lookup also requires U_Wh to equal the order's warehouse, so each
                ' warehouse has its own yearly cost row.
                sSqlstr = sSqlstr & " ELSE (SELECT ""@ZCIN1"".""U_UnitCost"" FROM """ & Generales.BaseHANA & """.""@ZCIN1"" WHERE ""U_ItemCode"" = a.""Ow_ItemCode"" AND ""U_Year"" = " & ano & " AND ""U_Wh"" = a.""Ow_Warehouse"")  End ELSE b.""AvgPrice"" END AS Costo,"

                sSqlstr = sSqlstr & " CASE b.""InvntItem"" WHEN 'Y' THEN CASE b.""U_Origin"""
                sSqlstr = sSqlstr & " WHEN 'L' THEN (SELECT ""OITW"".""AvgPrice"" FROM """ & Generales.BaseHANA & """.""OITW"" WHERE ""WhsCode"" = a.""Ow_Warehouse"" AND ""OITW"".""ItemCode"" = a.""Ow_ItemCode"")  "

                sSqlstr = sSqlstr & " ELSE (SELECT ""@ZCIN1"".""U_C_UntCst"" FROM """ & Generales.BaseHANA & """.""@ZCIN1"" WHERE ""U_ItemCode"" = a.""Ow_ItemCode"" AND ""U_Year"" = " & ano & " AND ""U_Wh"" = a.""Ow_Warehouse"")  End ELSE b.""AvgPrice"" end AS C_UntCst  FROM """ & Generales.BaseHANA & """.""ORD_PROD_CORREC"" AS a"

                sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""OITM"" AS b"
                sSqlstr = sSqlstr & " ON a.""Ow_ItemCode"" = b.""ItemCode"" "
                sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""CM_AGRUPA_ORD_PRODUC"""
                sSqlstr = sSqlstr & " ON a.""OW_DocEntry"" = ""CM_AGRUPA_ORD_PRODUC"".""U_N_Rcp_No"" "
                sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""OWHS"" d"
                sSqlstr = sSqlstr & " ON d.""WhsCode"" = a.""Ow_Warehouse"" "
                sSqlstr = sSqlstr & " WHERE YEAR(""Ow_CloseDate"") = " & ano & " AND (""CM_AGRUPA_ORD_PRODUC"".""U_Year"" = " & ano & ")" & BranchWH

                sSqlstr = sSqlstr & " ORDER BY a.""Ow_CloseDate"" DESC, ""OW_DocEntry"", ""LineNum"" "
            Else
                ' One item per warehouse: origin 'L' reads OITW AvgPrice for the order's
                ' warehouse, and any other origin reads UnitCost from ORD_PRODXBODEGA_DETALLE.
                ' InvntItem is not checked in this query.
                sSqlstr = " SELECT  a.""OW_DocEntry"" AS ""OW_DocEntry"", a.""Ow_DocNum"" AS ""Ow_DocNum"", a.""Ow_ItemCode"" AS ""Ow_ItemCode"", "
                sSqlstr = sSqlstr & " a.""ord_ItemName"" AS ""ord_ItemName"", a.""Ow_PlannedQt"" AS ""Ow_PlannedQt"", a.""Ow_CmpltQty"" AS ""Ow_CmpltQty"", a.""Ow_CloseDate"" AS ""Ow_CloseDate"", "
                sSqlstr = sSqlstr & " a.""Ow_RlsDate"" AS ""Ow_RlsDate"", a.""Ow_Warehouse"" AS ""Ow_Warehouse"", ""OITM"".""ItemName"" AS Item_Name, a.""BaseQty"" AS ""BaseQty"", "
                sSqlstr = sSqlstr & " a.""PlannedQty"" AS ""PlannedQty"", a.""IssuedQty"" AS ""IssuedQty"", a.""Ow_Warehouse"" AS ""Warehouse"", ""OITM"".""U_Origin"" AS Origen,"
                sSqlstr = sSqlstr & " CASE ""OITM"".""U_Origin"" WHEN 'L' THEN (SELECT ""OITW"".""AvgPrice"" FROM """ & Generales.BaseHANA & """.""OITW"" WHERE ""WhsCode"" =  a.""Ow_Warehouse"" AND ""OITW"".""ItemCode"" = ""OITM"".""ItemCode"") "
                sSqlstr = sSqlstr & " ELSE ""ORD_PRODXBODEGA_DETALLE"".""UnitCost"" end AS costo, "
                sSqlstr = sSqlstr & " ""ORD_PRODXBODEGA_DETALLE"".* "
                sSqlstr = sSqlstr & " FROM """ & Generales.BaseHANA & """.""ORD_PRODXBODEGA_DETALLE"" INNER JOIN "
                sSqlstr = sSqlstr & " """ & Generales.BaseHANA & """.""OITM"" ON """ & Generales.BaseHANA & """.""ORD_PRODXBODEGA_DETALLE"".""ItemCode"" = ""OITM"".""ItemCode"" "
                ' Under standard SQL join nesting, a, d and ORD_PRODXBODEGA are joined first. The
                ' ON clause that follows ORD_PRODXBODEGA's own ON then joins that group to the
                ' detail rows.
                sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""ORD_PROD_CORREC"" a "
                sSqlstr = sSqlstr & " INNER JOIN """ & Generales.BaseHANA & """.""OWHS"" d"
                sSqlstr = sSqlstr & " ON d.""WhsCode"" = a.""Ow_Warehouse"""
                sSqlstr = sSqlstr & " INNER JOIN  """ & Generales.BaseHANA & """.""ORD_PRODXBODEGA"" ON a.""OW_DocEntry"" = ""ORD_PRODXBODEGA"".""Nro_Rcp_No"""
                ' Detail rows are matched to orders by item code only, so each detail row of that
                ' item repeats for every matching order.
                sSqlstr = sSqlstr & " ON ""ORD_PRODXBODEGA_DETALLE"".""ItemCode"" = a.""Ow_ItemCode"" "
                ' Filters on the order's close year and item code. The item code is the
                ' quote-doubled codigo inside the literal.
                sSqlstr = sSqlstr & " WHERE (YEAR(a.""Ow_CloseDate"") = " & ano & ") AND a.""Ow_ItemCode"" = '" & codigo & "' " & BranchWH
                sSqlstr = sSqlstr & " ORDER BY a.""Ow_CloseDate"" DESC, a.""Ow_DocNum"", a.""Ow_ItemCode"" "
            End If
        End If

        ' If DoQueryResultDT throws, the empty table created here is what the caller receives.
        oRecordSet2 = New DataTable
        Try
            oRecordSet2 = DoQueryResultDT(sSqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZCIN1_INF_PT")
        End Try
        Return oRecordSet2
    End Function

End Class
