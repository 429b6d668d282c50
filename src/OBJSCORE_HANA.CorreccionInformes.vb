Imports System.Data.SqlClient

Partial Public Class OBJSCORE_HANA

    ''' <summary>
    ''' Builds one query over ORD_PROD_CORREC for a single order (OW_DocEntry = Nro_produc) whose
    ''' Ow_CloseDate falls in year ano. It joins OITM for item data and OWHS on Ow_Warehouse for the
    ''' branch check. It returns the rows ordered by document and LineNum, with two computed cost
    ''' columns, Costo and C_UntCst.
    ''' </summary>
    Public Function GetZCIN1_INF_PT_por_ORDEN(ByVal Nro_produc As Integer, ByVal costoXbodega As Boolean, ByVal ano As Integer) As DataTable
        Dim queryString As String
        Dim queryString2 As String
        Dim queryString3 As String

        ' A Branch of "-1" adds no branch condition. Any other value keeps only rows whose
        ' Ow_Warehouse belongs to that BPLid, through the OWHS alias d.
        If Eventos.Branch = "-1" Then
            queryString3 = ""
        Else
            queryString3 = " AND ( d.""BPLid"" = " & Eventos.Branch & " ) "
        End If

        ' Item-level costing applies only to inventory items (InvntItem 'Y'). Origin 'L' takes
        ' OITM.AvgPrice, and every other origin reads U_UnitCost or U_C_UntCst from the @ZCIN1 row
        ' for the same item and year. Non-inventory items get AvgPrice in both columns. If no
        ' @ZCIN1 row exists, the subquery yields NULL for that column.
        If costoXbodega = False Then
            queryString =
                " select  a.*, b.""U_Origin"" as ""Origen"",  b.""InvntItem"",   b.""ItemName"" as ""Item_Name"", " &
                " case b.""InvntItem"" when 'Y' THEN   case b.""U_Origin"" when 'L' THEN  b.""AvgPrice""   else " &
                "(SELECT ""@ZCIN1"".""U_UnitCost""  FROM """ & BaseHANA & """.""@ZCIN1"" WHERE ""U_ItemCode"" = a.""ItemCode"" AND ""U_Year"" = " & ano & " )  " &
                "End ELSE b.""AvgPrice"" END  AS ""Costo"",   " &
                "case b.""InvntItem"" when 'Y' THEN  case b.""U_Origin"" when 'L' THEN  b.""AvgPrice""  " &
                " else (SELECT ""@ZCIN1"".""U_C_UntCst"" FROM """ & BaseHANA & """.""@ZCIN1""   WHERE ""U_ItemCode"" = a.""ItemCode"" AND ""U_Year"" = " & ano & " )  End else  b.""AvgPrice"" end as ""C_UntCst"" " &
                "   from """ & BaseHANA & """.""ORD_PROD_CORREC"" AS a " &
                " INNER JOIN """ & BaseHANA & """.""OITM"" as b ON a.""ItemCode"" = b.""ItemCode"" " &
                "  INNER JOIN """ & BaseHANA & """.""OWHS"" d ON d.""WhsCode"" = a.""Ow_Warehouse"" " &
                " where Year(""Ow_CloseDate"") = " & ano & " AND   a.""OW_DocEntry"" = " & Nro_produc & "  " & queryString3 &
                " order by  ""OW_DocEntry"", ""LineNum"" "
        Else
            ' Warehouse-level costing is keyed on a.wareHouse, not on Ow_Warehouse, which the
            ' branch filter uses. Origin 'L' reads OITW.AvgPrice for that warehouse. Other origins
            ' read the @ZCIN1 row that matches warehouse, item and year. InvntItem is not checked
            ' in this branch.
            queryString =
                " SELECT  a.*, b.""U_Origin"" AS ""Origen"",b.""InvntItem"", b.""ItemName"" AS ""Item_Name"", " &
                "CASE b.""U_Origin"" WHEN 'L' THEN (SELECT ""OITW"".""AvgPrice"" FROM """ & BaseHANA & """.""OITW"" WHERE ""WhsCode"" = a.""wareHouse"" AND ""OITW"".""ItemCode"" = a.""ItemCode"") " &
                " ELSE (SELECT ""@ZCIN1"".""U_UnitCost"" FROM """ & BaseHANA & """.""@ZCIN1"" WHERE ""U_Wh"" = a.""wareHouse"" AND ""U_ItemCode"" = a.""ItemCode"" AND " &
                """U_Year"" = " & ano & ") end AS ""Costo"", " &
                " CASE b.""U_Origin"" WHEN 'L' THEN (SELECT ""OITW"".""AvgPrice"" FROM """ & BaseHANA & """.""OITW"" WHERE ""WhsCode"" = a.""wareHouse"" AND ""OITW"".""ItemCode"" = a.""ItemCode"") " &
                " ELSE (SELECT ""@ZCIN1"".""U_C_UntCst"" FROM """ & BaseHANA & """.""@ZCIN1"" WHERE ""U_Wh"" = a.""wareHouse"" AND ""U_ItemCode"" = a.""ItemCode"" AND " &
                """U_Year"" = " & ano & ") end AS ""C_UntCst"" " &
                " FROM """ & BaseHANA & """.""ORD_PROD_CORREC"" AS a " &
                "INNER JOIN """ & BaseHANA & """.""OITM"" AS b ON a.""ItemCode"" = b.""ItemCode"" " &
                " INNER JOIN """ & BaseHANA & """.""OWHS"" d ON d.""WhsCode"" = a.""Ow_Warehouse"" " &
                "  WHERE YEAR(""Ow_CloseDate"") = " & ano & " AND a.""OW_DocEntry"" = " & Nro_produc & "  " & queryString3 &
                " ORDER BY ""OW_DocEntry"", ""LineNum"" "

        End If


        Dim ds As New DataTable

        ' On success the table is returned from inside the Try. If the query throws, the message
        ' names this method and the empty table created above is returned instead.
        Try
            ds = DoQueryResultDT(queryString)
            Return ds
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZCIN1_INF_PT_por_ORDEN")
        End Try
        Return ds

    End Function

    Public Function GetZFACTORES(ByVal ano As Integer) As DataTable
        Dim queryString As String

        queryString = " SELECT * FROM """ & BaseHANA & """.""@ZFAC1"" WHERE ""U_ano"" = " & ano & " "

        Dim ds As New DataTable

        Try
            ds = DoQueryResultDT(queryString)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZFACTORES")
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Reads header, line and business-partner data for one document (DocEntry = nrodoc), drawing
    ''' either from OPDN/PDN1 or from OPCH/PCH1. Both variants return the same column list, so
    ''' callers can treat the result identically.
    ''' </summary>
    Public Function Getcompra_analisis(ByVal nrodoc As Integer, ByVal origen_type As Integer) As DataTable
        Dim queryString As String
        Dim queryString2 As String

        If Eventos.Branch = "-1" Then
            queryString2 = ""
        Else
            ' The branch condition is applied to the document header's BPLid. The alias D names
            ' OPDN in one variant and OPCH in the other, so one fragment serves both queries.
            queryString2 = " AND ( D.""BPLid"" = " & Eventos.Branch & " ) "
        End If

        ' Only the exact value 20 selects the PDN1/OPDN tables. Every other origen_type, including
        ' 0 or negative values, falls through to PCH1/OPCH.
        If origen_type = 20 Then
            queryString =
            " SELECT D.""DocEntry"", D.""DocNum"", D.""DocDate"", D.""CardCode"", """ &
            "PDN1"".""BaseRef"", ""PDN1"".""BaseEntry"", ""PDN1"".""ItemCode"", " &
            " ""PDN1"".""Quantity"", ""PDN1"".""Price"", ""PDN1"".""Currency"", ""PDN1"".""Rate"" , """ &
            "OCRD"".""CardName"", ""OCRD"".""CardType"" FROM """ & BaseHANA & """.""PDN1"" INNER JOIN  """ &
            BaseHANA & """.""OPDN"" D ON ""PDN1"".""DocEntry"" = D.""DocEntry"" INNER JOIN  """ &
            BaseHANA & """.""OCRD"" ON D.""CardCode"" = ""OCRD"".""CardCode""  WHERE (D.""DocEntry"" = " &
            nrodoc & ")" & queryString2

        Else
            queryString =
            " SELECT D.""DocEntry"", D.""DocNum"", D.""DocDate"", D.""CardCode"", " &
            " ""PCH1"".""BaseRef"", ""PCH1"".""BaseEntry"", ""PCH1"".""ItemCode"", " &
            " ""PCH1"".""Quantity"",  ""PCH1"".""Price"", ""PCH1"".""Currency"", ""PCH1"".""Rate"", ""OCRD"".""CardName"", " &
            " ""OCRD"".""CardType"" FROM """ & BaseHANA & """.""PCH1"" INNER JOIN """ & BaseHANA &
            """.""OPCH"" D ON ""PCH1"".""DocEntry"" = D.""DocEntry"" " &
            " INNER JOIN """ & BaseHANA & """.""OCRD"" ON D.""CardCode"" = ""OCRD"".""CardCode"" WHERE (D.""DocEntry"" = " &
            nrodoc & " ) " & queryString2
        End If

        Dim ds As New DataTable

        Try
            ds = DoQueryResultDT(queryString)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getcompra_analisis")
        End Try
        Return ds

    End Function


    ''' <summary>
    ''' Lists inventory items whose OITM.OnHand differs from the sum of their OITW.OnHand rows.
    ''' Example: OnHand 10 with warehouse rows 4 and 5 gives ONHAND2 9 and RESTA 1, so the item is
    ''' kept; equal totals give RESTA 0 and HAVING drops it. RESTAVALOR compares StockValue with
    ''' that warehouse sum times AvgPrice.
    ''' </summary>
    Public Function Getvalidasaldoinv() As DataTable

        Dim queryString As String
        Dim queryString3 As String

        ' With a branch selected, an item qualifies if any of its warehouses belongs to that
        ' branch. The main join is not branch-filtered, though, so the sums still cover all of the
        ' item's warehouses.
        If Eventos.Branch = "-1" Then
            queryString3 = " WHERE  ""OITM"".""InvntItem"" = 'Y' "
        Else
            queryString3 = " WHERE ""OITM"".""InvntItem"" = 'Y' AND EXISTS (SELECT 1 FROM """ & BaseHANA & """.""OITW"" W2 INNER JOIN """ & BaseHANA & """.""OWHS"" D2 ON W2.""WhsCode"" = D2.""WhsCode"" WHERE W2.""ItemCode"" = ""OITM"".""ItemCode"" AND D2.""BPLid"" = " & Eventos.Branch & " ) "
        End If

        queryString =
            " SELECT ""OITM"".""ItemCode"", ""OITM"".""OnHand"", SUM (""OITW"".""OnHand"") AS ONHAND2, " &
            """OITM"".""OnHand"" - SUM (""OITW"".""OnHand"") AS RESTA, " &
            " ""OITM"".""StockValue"" AS OITMSTVALUE, SUM(""OITW"".""OnHand"") * ""OITM"".""AvgPrice"" AS OITWSTVALUE, " &
            """OITM"".""StockValue"" - SUM(""OITW"".""OnHand"") * ""OITM"".""AvgPrice"" AS RESTAVALOR " &
            " FROM """ & BaseHANA & """.""OITM"" JOIN """ & BaseHANA & """.""OITW"" " &
            " ON ""OITM"".""ItemCode"" = ""OITW"".""ItemCode"" " &
            " INNER JOIN  """ & BaseHANA & """.""OWHS"" D ON ""OITW"".""WhsCode"" = D.""WhsCode"" " &
            queryString3 &
            " GROUP BY ""OITM"".""ItemCode"", ""OITW"".""ItemCode"", ""OITM"".""OnHand"", ""OITM"".""StockValue"", ""OITM"".""AvgPrice"" " &
            " HAVING (""OITM"".""OnHand"" - SUM (""OITW"".""OnHand"") <> 0 )"

        ' ACTUALIZAR_TABLA_BRANCH runs before the query. No Try surrounds this query, so an
        ' exception from DoQueryResultDT reaches the caller rather than a message box.
        ACTUALIZAR_TABLA_BRANCH()

        Dim ds As New DataTable

        ds = DoQueryResultDT(queryString)
        Return ds

    End Function


    Public Function GetZCIN1_INF(codigo As String, bodega As String, ano As Integer, costoXbodega As Boolean,
                                 imprime_tipo As String, Optional concorreccion As String = "") As DataTable

        Dim bandera As Boolean = True
        Dim queryString As String
        Dim queryString2 As String
        Dim queryString3 As String
        Dim queryString4 As String

        ' Both values are embedded as SQL string literals, so each single quote is doubled; for
        ' example O'B becomes O''B.
        codigo = Replace(codigo, "'", "''")
        bodega = Replace(bodega, "'", "''")

        If Eventos.Branch = "-1" Then
            queryString3 = ""
        Else
            queryString3 = " AND (a.""U_BPLId"" = " & Eventos.Branch & " ) "
        End If

        ACTUALIZAR_TABLA_BRANCH()

        ' True orders by warehouse before item. False matches neither the first case nor the
        ' second, because bandera is True, so it reaches Case Else, which orders by item before
        ' warehouse.
        Select Case costoXbodega
            Case Is = True
                queryString4 = " ORDER BY ""U_Year"", ""U_Wh"", ""U_ItemCode"" "
            Case Is = bandera
                queryString4 = " ORDER BY ""U_Year"", ""U_Wh"", ""U_ItemCode"" "
            Case Else
                queryString4 = " ORDER BY ""U_Year"", ""U_ItemCode"", ""U_Wh"" "
        End Select

        ' queryString serves as scratch space here. imprime_tipo "1" excludes origin 'P', "2"
        ' keeps only 'P', and any other value adds no origin filter. For example, "2" with
        ' costoXbodega True yields " AND a."U_Origin" = 'P' ORDER BY "U_Year", "U_Wh",
        ' "U_ItemCode" ", which is then copied back into queryString4.
        queryString = queryString4
        If imprime_tipo = "1" Then
            queryString = " AND a.""U_Origin"" <> 'P'" & queryString4
        ElseIf imprime_tipo = "2" Then
            queryString = " AND a.""U_Origin"" = 'P'" & queryString4
        End If

        queryString4 = queryString

        ' The literal "Todas" is treated as no warehouse filter, in the same way as an empty
        ' bodega.
        If bodega = "Todas" Then
            bodega = ""
        End If

        'SI SE QUIERE VER CON RECTIFICACION
        If concorreccion = "Y" Then
            ' Both variants exclude origin 'L', quantities of zero or less and items whose
            ' frozenFor is not 'N'. With "Y", a row is kept only if U_UnitCost and U_C_UntCst
            ' differ by at least 1 either way. For example, 10 against 9.5 is dropped, while 10
            ' against 8.7 is kept.
            queryString2 = " AND a.""U_Origin"" <> 'L' AND a.""U_Qty"" > 0 AND b.""frozenFor"" = 'N' AND ((a.""U_UnitCost"" - a.""U_C_UntCst"") >= 1 OR (a.""U_UnitCost"" - a.""U_C_UntCst"") <= -1)" &
                           queryString3
        Else
            queryString2 = " AND a.""U_Origin"" <> 'L' AND a.""U_Qty"" > 0 AND b.""frozenFor"" = 'N'" &
                           queryString3
        End If
        ' The four If blocks are mutually exclusive, so exactly one sets queryString. Only this
        ' no-filter case joins @ZBPL1 and @ZBPL2. A ZB1 row with a null or -1 U_BPLId matches
        ' every @ZCIN1 row, and any other ZB1 row matches only its own U_BPLId. The inner join to
        ' ZB2 then keeps pairs whose U_BPLUsr appears in @ZBPL2, so each @ZCIN1 row is returned
        ' once per matching pair.
        If codigo = "" And bodega = "" Then
            queryString =
                " SELECT a.*, CASE WHEN b.""ItemName"" IS NULL THEN 'SIN DESCRIPCION' ELSE b.""ItemName"" END AS Item_Name " &
                " FROM """ & BaseHANA & """.""@ZCIN1"" a INNER JOIN  """ & BaseHANA &
                """.""OITM"" b ON a.""U_ItemCode"" = b.""ItemCode"" " &
                " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL1"") ZB1 ON " &
                " (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) " &
                " ELSE a.""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN " &
                "(SELECT ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL2"") ZB2  " &
                " ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " &
                " WHERE a.""U_Year"" = " & ano & queryString2 & queryString4
        End If

        ' Filters on warehouse alone. The unqualified U_Wh resolves to @ZCIN1, because OITM is the
        ' only other table joined.
        If codigo = "" And bodega <> "" Then
            queryString =
                " SELECT a.*, CASE WHEN b.""ItemName"" Is NULL THEN 'SIN DESCRIPCION' ELSE b.""ItemName"" END AS Item_Name " &
                " FROM """ & BaseHANA & """.""@ZCIN1"" a INNER JOIN  """ & BaseHANA &
                """.""OITM"" b ON a.""U_ItemCode"" = b.""ItemCode"" " &
                "WHERE a.""U_Year"" = " & ano & " And ""U_Wh"" = '" & bodega & "'" & queryString2 & queryString4
        End If

        ' Filters on item code alone. This case and the next use the same base filters and
        ' trailing ORDER BY as the no-filter case, but without the @ZBPL joins.
        If codigo <> "" And bodega = "" Then
            queryString =
                " SELECT a.*, CASE WHEN b.""ItemName"" IS NULL THEN 'SIN DESCRIPCION' ELSE b.""ItemName"" END AS Item_Name " &
                "FROM  """ & BaseHANA & """.""@ZCIN1"" a INNER JOIN  """ & BaseHANA & """.""OITM"" b ON a.""U_ItemCode"" = b.""ItemCode"" " &
                " WHERE a.""U_Year"" = " & ano & " And ""U_ItemCode"" = '" & codigo & "'" & queryString2 &
                queryString4
        End If

        If codigo <> "" And bodega <> "" Then
            queryString =
                " SELECT a.*, CASE WHEN b.""ItemName"" IS NULL THEN 'SIN DESCRIPCION' ELSE b.""ItemName"" END AS Item_Name " &
                " FROM """ & BaseHANA & """.""@ZCIN1"" a INNER JOIN  """ & BaseHANA & """.""OITM"" b ON a.""U_ItemCode"" = b.""ItemCode"" " &
                " WHERE a.""U_Year"" = " & ano & _
                " And ""U_Wh"" = '" & bodega & "' AND ""U_ItemCode"" = '" & codigo & "' " & queryString2 & queryString4
        End If

        ' If the query fails, an error message is shown and an empty table is returned.
        Dim ds As New DataTable

        Try
            ds = DoQueryResultDT(queryString)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZCIN1_INF")
        End Try
        Return ds

    End Function

    Public Function GetZCIN1_INF_INCONSIS(codigo As String, bodega As String, ano As Integer, costoXbodega As Boolean,
                                          Estado As String) As DataTable

        Dim bandera As Boolean = True

        Dim queryString As String
        Dim queryString2 As String
        Dim queryString3 As String

        codigo = Replace(codigo, "'", "''")
        bodega = Replace(bodega, "'", "''")

        If Eventos.Branch = "-1" Then
            queryString3 = ""
        Else
            queryString3 = " AND (a.""U_BPLId"" = " & Eventos.Branch & " ) "
        End If

        ' The ordering rule is the same as in GetZCIN1_INF: True sorts warehouse before item, and
        ' False reaches Case Else and sorts item before warehouse.
        Select Case costoXbodega
            Case Is = True
                queryString2 = " ORDER BY ""U_Year"", ""U_Wh"", ""U_ItemCode"" "
            Case Is = bandera
                queryString2 = " ORDER BY ""U_Year"", ""U_Wh"", ""U_ItemCode"" "
            Case Else
                queryString2 = " ORDER BY ""U_Year"", ""U_ItemCode"", ""U_Wh"" "
        End Select

        If bodega = "Todas" Then
            bodega = ""
        End If

        If codigo = "" And bodega = "" Then
            queryString =
                " SELECT a.*, b.""ItemName"" AS Item_Name" &
                " FROM """ & BaseHANA & """.""@ZCIN1"" a INNER JOIN  """ & BaseHANA & """.""OITM"" b ON a.""U_ItemCode"" = b.""ItemCode""" &
                " WHERE a.""U_Year"" = " & ano & " AND a.""U_Origin"" <> 'L' AND b.""frozenFor"" = 'N' "

            ' str_valid_for is spliced in as-is between the base WHERE conditions and the status
            ' clause. It must therefore be empty or a fragment that can follow an existing WHERE
            ' condition.
            queryString = queryString & str_valid_for & _
            " AND ((""U_Status"" = 'I' OR ""U_Status"" = 'A' ) OR (""U_Status"" = 'M' AND a.""U_F_Currcy"" = a.""U_N_Currcy""))"
        End If
        If codigo = "" And bodega <> "" Then
            queryString =
                " SELECT a.*, b.""ItemName"" AS Item_Name" &
                " FROM """ & BaseHANA & """.""@ZCIN1"" a INNER JOIN  """ & BaseHANA & """.""OITM"" b ON a.""U_ItemCode"" = b.""ItemCode""" &
                " WHERE a.""U_Year"" = " & ano & " AND ""U_Wh"" = '" & bodega & "' AND a.""U_Origin"" <> 'L' AND b.""frozenFor"" = 'N'"
            queryString = queryString & str_valid_for & _
            " AND ((""U_Status"" = 'I' OR ""U_Status"" = 'A' ) OR (""U_Status"" = 'M' AND a.""U_F_Currcy"" = a.""U_N_Currcy"")) "
        End If
        If codigo <> "" And bodega = "" Then
            queryString =
                " SELECT a.*, b.""ItemName"" AS Item_Name" &
                " FROM """ & BaseHANA & """.""@ZCIN1"" a INNER JOIN  """ & BaseHANA & """.""OITM"" b ON a.""U_ItemCode"" = b.""ItemCode""" &
                " WHERE a.""U_Year"" = " & ano & " AND ""U_ItemCode"" = '" & codigo & "' AND a.""U_Origin"" <> 'L' AND b.""frozenFor"" = 'N' "
            queryString = queryString & str_valid_for & _
            " AND ((""U_Status"" = 'I' OR ""U_Status"" = 'A' ) OR (""U_Status"" = 'M' AND a.""U_F_Currcy"" = a.""U_N_Currcy"")) "
        End If


        If codigo <> "" And bodega <> "" Then
            queryString =
                " SELECT a.*, b.""ItemName"" AS Item_Name" &
                " FROM """ & BaseHANA & """.""@ZCIN1"" a INNER JOIN  """ & BaseHANA & """.""OITM"" b ON a.""U_ItemCode"" = b.""ItemCode""" &
                " WHERE a.""U_Year"" = " & ano & " AND ""U_Wh"" = '" & bodega & "' AND ""U_ItemCode"" = '" & codigo & "' AND a.""U_Origin"" <> 'L' AND b.""frozenFor"" = 'N' "

            queryString = queryString & str_valid_for & _
            " AND ((""U_Status"" = 'I' OR ""U_Status"" = 'A' ) OR (""U_Status"" = 'M' AND a.""U_F_Currcy"" = a.""U_N_Currcy"")) "
        End If

        ' Branch filter and ORDER BY are appended once, after whichever case ran, so ORDER BY ends
        ' the statement. If codigo and bodega matched none of the cases, queryString would be
        ' unassigned at this point.
        queryString = queryString & queryString3 & queryString2


        Dim ds As New DataTable

        Try
            ds = DoQueryResultDT(queryString)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZCIN1_INF_INCONSIS")
        End Try
        Return ds

    End Function

    Public Function GetZCIN1_MNT(ano As Integer, codigo As String, Bodega As String, Sep As String) As DataTable

        Dim queryString As String

        codigo = Replace(codigo, "'", "''")
        Bodega = Replace(Bodega, "'", "''")
        ' Sep is doubled like the filters because it is placed inside the REPLACE string literal.
        Sep = Replace(Sep, "'", "''")

        ' A Situac value of 0 is reported as 1, and all other values pass through unchanged.
        queryString =
            "SELECT ""U_Year"", ""U_ItemCode"", ""U_Wh"", REPLACE(""U_Qty"",'.','" & Sep & "') AS ""U_Qty"", " &
            """U_Origin"", ""U_Status"", REPLACE(""U_UnitCost"",'.','" & Sep &
            "') AS ""U_UnitCost"",REPLACE(""U_Balance"",'.','" & Sep & "') AS ""U_Balance"", REPLACE(""U_C_Amount"",'.','" & Sep & "') AS ""U_C_Amount"", REPLACE(""U_C_UntCst"",'.','" & Sep & "') AS ""U_C_UntCst"", REPLACE(""U_C_Balanc"",'.','" & Sep & "') AS ""U_C_Balanc"", REPLACE(""U_F_Rcp_No"",'.','" & Sep & "') AS ""U_F_Rcp_No"", REPLACE(""U_F_Qty"",'.','" & Sep & "') AS ""U_F_Qty"", REPLACE(""U_F_UntCst"",'.','" & Sep & "') AS ""U_F_UntCst"",REPLACE(TO_DECIMAL((""U_F_Qty"" * ""U_F_UntCst""),19,4),'.','" & Sep & "') AS ""Tot_remi_imp"", REPLACE(""U_F_Percnt"",'.','" & Sep & "') AS ""U_F_Percnt"", " &
            " ""U_F_Currcy"", ""U_F_date"", CASE ""U_F_Situac"" WHEN 0 THEN 1 ELSE ""U_F_Situac"" END AS ""U_F_Situac"", REPLACE(""U_N_Rcp_No"",'.','" & Sep & "') AS ""U_N_Rcp_No"", " & _
            "REPLACE(""U_CreatedByI"",'.','" & Sep & "') AS ""U_CreatedByI"", REPLACE(""U_CreatedByN"",'.','" & Sep & "') AS ""U_CreatedByN"", REPLACE(""U_N_Qty"",'.','" & Sep & "') AS ""U_N_Qty"", REPLACE(""U_N_UniCst"",'.','" & Sep & "') AS ""U_N_UniCst"", REPLACE(TO_DECIMAL((""U_N_Qty"" * ""U_N_UniCst""),19,4),'.','" & Sep & "') AS ""Tot_remi_nac"",REPLACE(""U_N_Percnt"",'.','" & Sep & "') AS ""U_N_Percnt"", ""U_N_Currcy"", ""U_N_date"", " &
            "CASE ""U_N_Situac"" WHEN 0 THEN 1 ELSE ""U_N_Situac"" END AS ""U_N_Situac"", " &
            """U_TrnsType_N"", ""U_TrnsType_I"" FROM """ & BaseHANA & """.""@ZCIN1"" "

        If Bodega = "Todas" Then
            Bodega = ""
        End If

        ' No branch, origin or status filter applies here. The WHERE clause only narrows by year,
        ' and by item and/or warehouse when those are given, with "Todas" counted as no warehouse.
        If codigo = "" And Bodega = "" Then
            queryString = queryString & " WHERE ""U_Year"" = " & ano & " "
        Else
            If Bodega = "" Then
                queryString = queryString & " WHERE ""U_ItemCode"" = '" & codigo & "' AND ""U_Year"" = " & ano & "  "
            ElseIf codigo = "" Then
                queryString = queryString & " WHERE ""U_Year"" = " & ano & " AND ""U_Wh"" = '" & Bodega & "' "
            Else
                queryString = queryString & " WHERE ""U_ItemCode"" = '" & codigo & "' AND ""U_Year"" = " & ano & " AND ""U_Wh"" = '" & Bodega & "' "
            End If
        End If

        Dim ds As New DataTable

        ' If the query fails, an error message is shown and an empty table is returned.
        Try
            ds = DoQueryResultDT(queryString)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZCIN1_MNT")
        End Try
        Return ds

    End Function

End Class
