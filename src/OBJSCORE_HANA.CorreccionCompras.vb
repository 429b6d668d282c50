' Builds HANA SQL text against the schema named by Generales.BaseHANA and runs it, mostly through
' DoQueryResultDT, to feed a purchase-cost correction process with stock balances, kardex totals,
' @ZCIN1 rows for a year, lock and close checks, item lists and the most relevant inventory
' movement per item. Most @ZCIN1 and movement queries narrow to one branch from Eventos.Branch,
' and leave the filter out when it is "-1". The DataTable methods start from a new empty table, so
' when a query throws they show the message with the method name and return that empty table. The
' account lookup uses a SAPbobsCOM Recordset instead and returns an empty string on failure.
Imports SAPbobsCOM

Partial Public Class OBJSCORE_HANA

    ''' <summary>
    ''' Reads every column of the per-warehouse balance object SALDOSXBODEGA when costoporbodega is
    ''' True, otherwise of the per-company SALDOSXCOMPANIA. Identifiers are wrapped in Chr(34) so
    ''' HANA keeps their exact case.
    ''' </summary>
    Function GetSdoInvCM(ByVal costoporbodega As Boolean) As DataTable
        Dim consulta As String = " SELECT * FROM " & IIf(costoporbodega = True, "" & Chr(34) & Generales.BaseHANA & Chr(34) & "." & Chr(34) & "SALDOSXBODEGA" & Chr(34) & "", "" & Chr(34) & Generales.BaseHANA & Chr(34) & "." & Chr(34) & "SALDOSXCOMPANIA" & Chr(34) & "")
        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(consulta)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSdoInvCM")
        End Try
        Return oRs
    End Function

    Function GetkardexCM(ByVal fecha_corte As Date, ByVal costoporbodega As Boolean) As DataTable
        ' The Bodega column is added by the same IIf in both SELECT and GROUP BY. If the two were
        ' changed separately, HANA would reject the query for a non-grouped column.
        Dim consulta As String = "SELECT " & IIf(costoporbodega = True, "a." & Chr(34) & "Bodega" & Chr(34) & ", ", "") & " a." & Chr(34) & "Articulo" & Chr(34) & "," & _
        " c." & Chr(34) & "ItemName" & Chr(34) & ", CASE WHEN c." & Chr(34) & "U_Origin" & Chr(34) & " IS NULL OR c." & Chr(34) & "U_Origin" & Chr(34) & " = '' THEN 'N' ELSE c." & Chr(34) & "U_Origin" & Chr(34) & " END AS " & Chr(34) & "Origin" & Chr(34) & "," & _
        " SUM(a." & Chr(34) & "Cantidad" & Chr(34) & ") AS " & Chr(34) & "Saldo" & Chr(34) & ", AVG(" & Chr(34) & "Precio" & Chr(34) & ") AS " & Chr(34) & "Price" & Chr(34) & ", " & _
        " CASE WHEN (c." & Chr(34) & "U_Currency" & Chr(34) & " IS NULL OR c." & Chr(34) & "U_Currency" & Chr(34) & " = '') THEN (SELECT TOP 1 " & Chr(34) & "MainCurncy" & Chr(34) & " FROM " & Chr(34) & Generales.BaseHANA & Chr(34) & "." & Chr(34) & "OADM" & Chr(34) & ") ELSE c." & Chr(34) & "U_Currency" & Chr(34) & " END AS " & Chr(34) & "Currency" & Chr(34) & _
        " FROM " & Chr(34) & Generales.BaseHANA & Chr(34) & "." & Chr(34) & "KARDEX" & Chr(34) & " a JOIN " & Chr(34) & Generales.BaseHANA & Chr(34) & "." & Chr(34) & "OWHS" & Chr(34) & " b ON a." & Chr(34) & "Bodega" & Chr(34) & " = b." & Chr(34) & "WhsCode" & Chr(34) & " " & _
        " JOIN " & Chr(34) & Generales.BaseHANA & Chr(34) & "." & Chr(34) & "OITM" & Chr(34) & " c ON c." & Chr(34) & "ItemCode" & Chr(34) & " = a." & Chr(34) & "Articulo" & Chr(34) & " LEFT OUTER JOIN " & Chr(34) & Generales.BaseHANA & Chr(34) & "." & Chr(34) & "@ZCIN1" & Chr(34) & " d ON c." & Chr(34) & "ItemCode" & Chr(34) & " = d." & Chr(34) & "U_ItemCode" & Chr(34) & " " & _
        " WHERE a." & Chr(34) & "FechaCont" & Chr(34) & " <= " & Getfecha(fecha_corte.ToShortDateString) & _
        " AND b." & Chr(34) & "U_InRev_fg" & Chr(34) & " = 'Y' " & _
        " AND D." & Chr(34) & "U_ItemCode" & Chr(34) & " IS NULL GROUP BY " & IIf(costoporbodega = True, "a." & Chr(34) & "Bodega" & Chr(34) & ", ", "") & " a." & Chr(34) & "Articulo" & Chr(34) & ", c." & Chr(34) & "ItemName" & Chr(34) & ", c." & Chr(34) & "U_Origin" & Chr(34) & ", c." & Chr(34) & "U_Currency" & Chr(34) & " "

        ' If DoQueryResultDT throws, oRs stays this new empty table, so the caller gets zero rows
        ' instead of an exception.
        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(consulta)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetkardexCM")
        End Try
        Return oRs
    End Function

    Function Getzcin1_MP(ByVal ItemCode As String, ByVal ano As Integer) As DataTable
        Dim consulta As String = "SELECT ""@ZCIN1"".* " & _
                                 "FROM """ & Generales.BaseHANA & """.""@ZCIN1"" " & _
                                 "INNER JOIN """ & Generales.BaseHANA & """.""OITM"" " & _
                                 "ON ""@ZCIN1"".""U_ItemCode"" = ""OITM"".""ItemCode"" " & _
                                 "WHERE ""@ZCIN1"".""U_Origin"" <> 'P' AND ""@ZCIN1"".""U_Origin"" <> 'L' AND ""U_Year"" = " & ano & " AND ""@ZCIN1"".""U_Qty"" <> 0"
        ' Eventos.Branch is appended without quotes, so the condition compares U_BPLId with it as
        ' a number. "-1" means all branches, and no condition is added.
        If Eventos.Branch <> "-1" Then consulta = consulta & " AND """ & "U_BPLId" & Chr(34) & " = " & Eventos.Branch
        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(consulta)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getzcin1_MP")
        End Try
        Return oRs
    End Function

    Function Getzcin1_MP_costo_menor_a_1(ByVal ItemCode As String, ByVal ano As Integer) As DataTable
        Dim consulta As String = "SELECT  a.* FROM " & Chr(34) & "" & Generales.BaseHANA & "" & Chr(34) & "." & Chr(34) & "@ZCIN1" & Chr(34) & " a " & _
                                 "INNER JOIN " & Chr(34) & "" & Generales.BaseHANA & "" & Chr(34) & "." & Chr(34) & "OITM" & Chr(34) & " " & _
                                 "b ON a." & Chr(34) & "U_ItemCode" & Chr(34) & " = b." & Chr(34) & "ItemCode" & Chr(34) & " " & _
                                 "WHERE ((a." & Chr(34) & "U_Origin" & Chr(34) & " <> 'P') AND" & _
                                 " (a." & Chr(34) & "U_Origin" & Chr(34) & " <> 'L')) AND " & _
                                 """U_Year"" = " & ano & " " & _
                                 " AND ((a.""U_UnitCost"" - a.""U_C_UntCst"") > -1 AND (a.""U_UnitCost"" - a.""U_C_UntCst"") < 1 AND (a.""U_UnitCost"" - a.""U_C_UntCst"") <> 0)"
        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(consulta)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getzcin1_MP_costo_menor_a_1")
        End Try
        Return oRs
    End Function

    ''' <summary>
    ''' An empty bodega returns the item's rows for the year in every warehouse, and any other value
    ''' narrows to that U_Wh. Single quotes in ItemCode and bodega are doubled so they stay inside
    ''' the SQL string literal.
    ''' </summary>
    Function Getzcin1_record(ByVal ItemCode As String, ByVal bodega As String, ByVal ano As Integer) As DataTable
        Dim consulta As String = ""
        If bodega = "" Then
            consulta = "SELECT * " & _
                       "FROM """ & Generales.BaseHANA & """.""@ZCIN1"" " & _
                       "WHERE ""U_ItemCode"" = '" & Replace(ItemCode, "'", "''") & "' AND ""U_Year"" = " & ano & ""
        Else
            consulta = "SELECT * " & _
                       "FROM """ & Generales.BaseHANA & """.""@ZCIN1"" " & _
                       "WHERE ""U_ItemCode"" = '" & Replace(ItemCode, "'", "''") & "' AND ""U_Wh"" = '" & Replace(bodega, "'", "''") & "' AND ""U_Year"" = " & ano & ""
        End If
        ' The branch condition goes after either WHERE variant, so it applies the same way whether
        ' or not a warehouse was given.
        If Eventos.Branch <> "-1" Then consulta = consulta & " AND """ & "U_BPLId" & Chr(34) & " = " & Eventos.Branch
        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(consulta)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getzcin1_record")
        End Try
        Return oRs
    End Function

    ''' <summary>
    ''' Returns at most one row, found when some inventory item has U_Lock_fg = 1 in any warehouse.
    ''' An empty table means no lock was found, but it is also what a failed query returns.
    ''' </summary>
    Function GetOITW_valida_Bloqueo() As DataTable

        Dim consulta As String = "SELECT TOP 1 ""OITW"".""U_Lock_fg"" FROM " & Chr(34) & "" & Generales.BaseHANA & "" & Chr(34) & "." & Chr(34) & "OITW" & Chr(34) & " INNER JOIN " & Chr(34) & "" & Generales.BaseHANA & "" & Chr(34) & "." & Chr(34) & "OITM" & Chr(34) & " ON ""OITW"".""ItemCode"" = ""OITM"".""ItemCode"" " & _
                                  " INNER JOIN  " & Chr(34) & "" & Generales.BaseHANA & "" & Chr(34) & "." & Chr(34) & "OWHS" & Chr(34) & " ON  ""OWHS"".""WhsCode"" = ""OITW"".""WhsCode""  " & _
                                  "WHERE (""OITW"".""U_Lock_fg"" = 1)AND (""OITM"".""InvntItem"" = 'Y') "
        ' This branch condition tests the warehouse's BPLid in OWHS, not U_BPLId on @ZCIN1 as the
        ' @ZCIN1 queries do.
        If Eventos.Branch <> "-1" Then consulta = consulta & " AND  ""OWHS"".""BPLid"" = " & Eventos.Branch
        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(consulta)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetOITW_valida_Bloqueo")
        End Try
        Return oRs

    End Function

    Function GetZCIN1_valida_cierre(ByVal ano As Integer) As DataTable
        Dim consulta As String = "SELECT TOP 1 * " & _
                                 "FROM """ & Generales.BaseHANA & """.""@ZCIN1"" " & _
                                 "WHERE """ & "@ZCIN1" & Chr(34) & "." & Chr(34) & "U_Status" & Chr(34) & " = 'P' AND " & _
                                 """U_Year"" = " & ano & " "
        If Eventos.Branch <> "-1" Then consulta = consulta & " AND """ & "U_BPLId" & Chr(34) & " = " & Eventos.Branch
        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(consulta)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZCIN1_valida_cierre")
        End Try
        Return oRs
    End Function

    ''' <summary>
    ''' Translates an account's FormatCode into its internal AcctCode through OACT. Cuenta first
    ''' holds the SQL text and is then overwritten with the result, which becomes "" when the query
    ''' throws.
    ''' </summary>
    Function GetCuenta_ACCTCODE(ByVal AcctCode As String) As String
        Dim Cuenta As String = "SELECT ""AcctCode"" FROM """ & Generales.BaseHANA & """.""OACT"" " & _
                               "WHERE ""FormatCode"" = '" & Replace(AcctCode, "'", "''") & "'"
        Try
            ' The recordset comes from the company connection Eventos.diCnn and is kept in the
            ' class-level oRss. LiberarObjetos is called for it on both the success and the
            ' failure path.
            oRss = CType(Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oRss.DoQuery(Cuenta)
            ' Only the first row of the result is read, so if several accounts shared a
            ' FormatCode, just one AcctCode would come back.
            Cuenta = CStr(oRss.Fields.Item("AcctCode").Value)
            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetCuenta_ACCTCODE")
            Consultas.LiberarObjetos(oRss)
            Cuenta = ""
        End Try

        Return Cuenta
    End Function

    ''' <summary>
    ''' Returns the warehouse stock rows of OITW, joined with their OITM item and OWHS warehouse.
    ''' Only inventory items in warehouses flagged U_InRev_fg = 'Y' are included, and no branch
    ''' condition is applied. Both the Return inside Try and the one after it return oRs, which
    ''' stays empty on failure.
    ''' </summary>
    Function GetOitw() As DataTable

        Dim consulta As String = " SELECT * FROM """ & Generales.BaseHANA & """.""OITW"" " & _
                                 "INNER JOIN """ & Generales.BaseHANA & """.""OITM"" " & _
                                 "ON ""OITW"".""ItemCode"" = ""OITM"".""ItemCode"" " & _
                                 "INNER JOIN  """ & Generales.BaseHANA & """.""OWHS"" " & _
                                 "ON ""OITW"".""WhsCode"" = ""OWHS"".""WhsCode"" " & _
                                 " WHERE ""OITM"".""InvntItem"" = 'Y' AND ""OWHS"".""U_InRev_fg"" = 'Y' "

        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(consulta)
            Return oRs
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetOitw")
        End Try
        Return oRs

    End Function

    ''' <summary>
    ''' Lists every column of all items marked as inventory items (InvntItem = 'Y'), with no branch
    ''' or warehouse restriction.
    ''' </summary>
    Function GetOitm() As DataTable

        Dim consulta As String = " SELECT ""OITM"".* FROM """ & Generales.BaseHANA & """.""OITM"" " & _
                                 "WHERE ""OITM"".""InvntItem"" = 'Y' "

        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(consulta)
            Return oRs
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetOitm")
        End Try
        Return oRs

    End Function

    Function GetCompras(ByVal ano As Integer) As DataTable

        Dim consulta As String = " SELECT  * FROM """ & Generales.BaseHANA & """.""@ZCIN1"" a" & _
                                 " WHERE (""U_Year"" = " & ano & " ) AND (""U_Origin"" <> 'P') AND (""U_Origin"" <> 'L')" & _
                                 " AND (""U_Qty"" <> 0) "
        If Eventos.Branch <> "-1" Then consulta = consulta & " AND """ & "U_BPLId" & Chr(34) & " = " & Eventos.Branch

        ' ORDER BY must come after the optional branch condition, because an AND placed after it
        ' would be invalid SQL. Sorting by U_ItemCode puts each item's rows next to each other.
        consulta = consulta & " ORDER BY ""U_ItemCode"" "
        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(consulta)
            Return oRs
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getcompras")
        End Try
        Return oRs

    End Function

    ''' <summary>
    ''' Returns the single top inventory movement of year ano for Item_Code from OIVL, joined to
    ''' OILM, IVL1, the business partner in OCRD and the warehouse in OWHS. Movements must be of
    ''' type 18 with InQty &gt; 0, or of type 20 or 69. The partner's U_Tipo, with NULL read as 'N',
    ''' must be 'E' when origen is "I" and 'N' otherwise.
    ''' </summary>
    Function Getoinm(ByVal costoporbodega As Boolean, ByVal ano As Integer, ByVal Item_Code As String, ByVal origen As String, ByVal moneda As String) As DataTable
        Dim cardtype As String
        Dim consulta As String
        Dim ffiltro As String
        ' ffiltro is built once and placed before GROUP BY in both query variants, filtering by
        ' the warehouse's BPLid.
        If Eventos.Branch <> "-1" Then ffiltro = " AND D.""BPLid"" = " & Eventos.Branch Else ffiltro = ""
        ' For origen "I" the price is RevalTotal on type 69 rows and the row's own Price
        ' otherwise. Rows are ordered by TaxDate, then by that price, then by TransSeq, all
        ' descending. The result is the latest dated movement, and the highest price on that date.
        ' For example, a 2000 row on the last date beats a 2500 row dated earlier.
        If origen = "I" Then
            cardtype = "E"
            consulta = " SELECT TOP 1 " & _
                       "CASE N.""TransType"" WHEN 69 THEN T1.""RevalTotal""  " & _
                       "ELSE N.""Price""  " & _
                       "END AS ""Price"" ,  " & _
                       "CASE N.""TransType"" WHEN 69 THEN T1.""RevalTotal""  " & _
                       "ELSE N.""Price"" " & _
                       "END AS ""CalcPrice"",  " & _
                       "N.""TransSeq"" AS ""TransNum"", " & _
                       "N.""TransType"", """ & "CreatedBy" & Chr(34) & ",  " & _
                       "N.""BASE_REF"", " & _
                       "N.""DocLineNum"", " & _
                       "MAX(T4.""TaxDate"") AS ""DocDate"", " & _
                       "N.""ItemCode"", """ & "InQty" & Chr(34) & ", """ & "OutQty" & Chr(34) & ",  " & _
                       "N.""LocCode"" AS ""Warehouse"", " & _
                       "T4.""Currency""  " & _
                       "FROM """ & Generales.BaseHANA & """.""OIVL"" N  " & _
                       "INNER JOIN """ & Generales.BaseHANA & """.""OILM"" T4 ON N.""MessageID"" = T4.""MessageID""  " & _
                       "INNER  JOIN """ & Generales.BaseHANA & """.""IVL1"" T1 ON N.""TransSeq"" = T1.""TransSeq""  " & _
                       "INNER JOIN """ & Generales.BaseHANA & """.""OCRD"" C ON C.""CardCode"" = T4.""BPCardCode""  " & _
                       "INNER JOIN """ & Generales.BaseHANA & """.""OWHS"" D ON D.""WhsCode"" = N.""LocCode""  " & _
                       "WHERE IFNULL(C.""U_Tipo"",'N') = '" & cardtype & "' " & _
                       " AND YEAR(T4.""TaxDate"") = " & ano & " AND N.""ItemCode"" = '" & Replace(Item_Code, "'", "''") & "' " & _
                       "AND ((N.""TransType"" = 18 AND N.""InQty"" > 0) OR N.""TransType"" = 20 OR N.""TransType"" = 69  " & _
                       " ) " & ffiltro & _
                       " GROUP BY N.""TransSeq"", N.""TransType"", ""CreatedBy"", " & _
                       "N.""BASE_REF"", N.""DocLineNum"", T4.""TaxDate"", " & _
                       "N.""ItemCode"", ""InQty"", ""OutQty"", N.""LocCode"", T4.""Currency"",  " & _
                       "N.""Price"", T1.""RevalTotal"",  T4.""EffectQty""  " & _
                       "HAVING  YEAR(T4.""TaxDate"") = " & ano & " AND ((N.""TransType"" = 18 AND N.""InQty"" > 0) OR N.""TransType"" = 20 OR N.""TransType"" = 69  " & _
                       " )  " & _
                       "AND N.""ItemCode"" = '" & Replace(Item_Code, "'", "''") & "'  ORDER BY T4.""TaxDate"" DESC, " & _
                       "CASE N.""TransType"" WHEN 69 THEN T1.""RevalTotal""  " & _
                       "ELSE N.""Price"" " & _
                       "END DESC, " & _
                       "N.""TransSeq"" DESC "
        Else
            ' In any other case the date plays no part in the order. The row with the highest
            ' Price in the year wins, and ties go to the higher TransSeq. Because N.Price is also
            ' in GROUP BY, MAX(N.Price) equals that row's own price.
            cardtype = "N"
            consulta = " SELECT  TOP 1  " & _
                       "MAX(N.""Price"") AS ""Price"",  " & _
                       "MAX(N.""Price"") AS ""Calcprice"",  " & _
                       "N.""TransSeq"" AS ""TransNum"", " & _
                       "N.""TransType"", """ & "CreatedBy" & Chr(34) & ",  " & _
                       "N.""BASE_REF"", " & _
                       "N.""DocLineNum"", " & _
                       "T4.""TaxDate"" AS ""DocDate"", " & _
                       "N.""ItemCode"", """ & "InQty" & Chr(34) & ", """ & "OutQty" & Chr(34) & ",  " & _
                       "N.""LocCode"" AS ""Warehouse"", " & _
                       "T4.""Currency""  " & _
                       "FROM """ & Generales.BaseHANA & """.""OIVL"" N  " & _
                       "INNER JOIN """ & Generales.BaseHANA & """.""OILM"" T4 ON N.""MessageID"" = T4.""MessageID""  " & _
                       "INNER  JOIN """ & Generales.BaseHANA & """.""IVL1"" T1 ON N.""TransSeq"" = T1.""TransSeq""  " & _
                       "INNER JOIN """ & Generales.BaseHANA & """.""OCRD"" C ON C.""CardCode"" = T4.""BPCardCode""  " & _
                       "INNER JOIN """ & Generales.BaseHANA & """.""OWHS"" D ON D.""WhsCode"" = N.""LocCode""  " & _
                       "WHERE IFNULL(C.""U_Tipo"",'N') = '" & cardtype & "' " & _
                      " AND YEAR(T4.""TaxDate"") = " & ano & " AND N.""ItemCode"" = '" & Replace(Item_Code, "'", "''") & "' " & _
                      "AND ((N.""TransType"" = 18 AND N.""InQty"" > 0) OR N.""TransType"" = 20 OR N.""TransType"" = 69  " & _
                       " ) " & ffiltro & _
                      " GROUP BY N.""TransSeq"", N.""TransType"", ""CreatedBy"", " & _
                      "N.""BASE_REF"", N.""DocLineNum"", T4.""TaxDate"", " & _
                      "N.""ItemCode"", ""InQty"", ""OutQty"", N.""LocCode"", T4.""Currency"",  " & _
                       "N.""Price"", T1.""RevalTotal"",  T4.""EffectQty""  " & _
                       "HAVING  YEAR(T4.""TaxDate"") = " & ano & " AND ((N.""TransType"" = 18 AND N.""InQty"" > 0) OR N.""TransType"" = 20 OR N.""TransType"" = 69  " & _
                       " )  " & _
                      "AND N.""ItemCode"" = '" & Replace(Item_Code, "'", "''") & "' " & _
                      "ORDER BY N.""Price"" DESC , " & _
                      "N.""TransSeq"" DESC "
        End If

        ' A failed query yields an empty table, which looks the same as an item with no qualifying
        ' movement in that year.
        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(consulta)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getoinm")
        End Try
        Return oRs

    End Function

    ''' <summary>
    ''' Returns the type 69 movement with the highest TransSeq for Item_Code in year ano, where the
    ''' partner's U_Tipo is 'E'. Year is taken from N.DocDate, not from the OILM TaxDate that
    ''' Getoinm uses. The year, type and item tests sit in HAVING on grouped columns, so they drop
    ''' the same rows a WHERE would. Sorting by TransType first changes nothing, because only 69
    ''' remains. BaseCurr is the OILM currency, and CalcPrice repeats Price.
    ''' </summary>
    Function Getoinm_69(ByVal costoporbodega As Boolean, ByVal ano As Integer, ByVal Item_Code As String, ByVal origen As String, ByVal moneda As String) As DataTable
        Dim ffiltro As String
        ' The branch condition here is added to the WHERE part, which only checks the partner
        ' type.
        If Eventos.Branch <> "-1" Then ffiltro = " AND D.""BPLid"" = " & Eventos.Branch Else ffiltro = ""
        Dim consulta As String = " SELECT TOP 1 " & _
                                 " N.""Price"", " & _
                                 """TransSeq"" AS ""TransNum"", " & _
                                 "N.""TransType"", """ & "CreatedBy" & Chr(34) & ", " & _
                                 "N.""BASE_REF"", " & _
                                 "N.""DocLineNum"", " & _
                                 "MAX(N.""DocDate"") AS ""DocDate"",  " & _
                                 "N.""ItemCode"", """ & "InQty" & Chr(34) & ", """ & "OutQty" & Chr(34) & ", T4.""Currency"" AS ""BaseCurr"",  N.""Price"" AS ""CalcPrice"" " & _
                                 " FROM """ & Generales.BaseHANA & """.""OIVL"" N  " & _
                                 "INNER JOIN """ & Generales.BaseHANA & """.""OILM"" T4 ON N.""MessageID"" = T4.""MessageID""  " & _
                                 "INNER JOIN """ & Generales.BaseHANA & """.""OWHS"" D " & _
                                 " ON  N.""LocCode""  = D.""WhsCode"" " & _
                                 " INNER JOIN """ & Generales.BaseHANA & """.""OCRD"" C ON " & _
                                 "C.""CardCode"" = T4.""BPCardCode""" & _
                                 " WHERE IFNULL(C.""U_Tipo"",'N') = 'E' " & _
                                 ffiltro & _
                                 " GROUP BY """ & "TransSeq" & Chr(34) & ", n." & Chr(34) & "TransType" & Chr(34) & ", " & Chr(34) & "CreatedBy" & Chr(34) & ", " & _
                                 "N.""BASE_REF"", N.""DocLineNum"", N.""DocDate"", " & _
                                 "N.""ItemCode"", ""InQty"", """ & "OutQty" & Chr(34) & ", N.""Price"", T4.""Currency""  " & _
                                 "HAVING YEAR(N.""DocDate"") = " & ano & " AND " & _
                                 "(N.""TransType"" = 69 AND N.""ItemCode"" = '" & Replace(Item_Code, "'", "''") & "' ) " & _
                                 "ORDER BY N.""TransType"" DESC, " & Chr(34) & "TransSeq" & Chr(34) & " DESC, N.""DocDate"" DESC "

        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(consulta)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getoinm_69")
        End Try
        Return oRs

    End Function

    ''' <summary>
    ''' Returns the most recent type 18, 20 or 69 movement of year ano for Item_Code whose partner
    ''' U_Tipo is 'N' or NULL. Its date, TransSeq and quantities are returned, but no price. Unlike
    ''' Getoinm, type 18 rows are not limited to a positive InQty. Ordering is by date alone, so
    ''' when several movements share the latest date, which one comes back is not fixed.
    ''' </summary>
    Function Getoinm_Fecha_max_nac(ByVal costoporbodega As Boolean, ByVal ano As Integer, ByVal Item_Code As String, ByVal origen As String, ByVal moneda As String) As DataTable
        Dim ffiltro As String
        If Eventos.Branch <> "-1" Then ffiltro = " AND D.""BPLid"" = " & Eventos.Branch Else ffiltro = ""

        Dim consulta As String = " SELECT TOP 1 " & _
                                 "MAX(N.""DocDate"") AS ""DocDate"", " & _
                                 """TransSeq"" AS ""TransNum"", " & _
                                 "N.""TransType"", """ & "CreatedBy" & Chr(34) & ", " & _
                                 "N.""BASE_REF"", " & _
                                 "N.""DocLineNum"",  " & _
                                 "N.""ItemCode"", """ & "InQty" & Chr(34) & ", """ & "OutQty" & Chr(34) & "  " & _
                                 "FROM """ & Generales.BaseHANA & """.""OIVL"" N  " & _
                                 "INNER JOIN """ & Generales.BaseHANA & """.""OILM"" T4 ON N.""MessageID"" = T4.""MessageID""  " & _
                                 "INNER JOIN """ & Generales.BaseHANA & """.""OWHS"" D " & _
                                 " ON  N.""LocCode""  = D.""WhsCode"" " & _
                                 " INNER JOIN """ & Generales.BaseHANA & """.""OCRD"" C  ON " & _
                                 "C.""CardCode"" = T4.""BPCardCode""" & _
                                 " WHERE IFNULL(C.""U_Tipo"",'N') = 'N' " & ffiltro & _
                                 " GROUP BY """ & "TransSeq" & Chr(34) & ", n." & Chr(34) & "TransType" & Chr(34) & ", " & Chr(34) & "CreatedBy" & Chr(34) & ", " & _
                                 "N.""BASE_REF"", N.""DocLineNum"", N.""DocDate"", " & _
                                 "N.""ItemCode"", ""InQty"", """ & "OutQty" & Chr(34) & "  " & _
                                 "HAVING YEAR(N.""DocDate"") = " & ano & " AND " & _
                                 "(N.""TransType"" = 18 OR N.""TransType"" = 20 OR N.""TransType"" = 69 ) AND N.""ItemCode"" = '" & Replace(Item_Code, "'", "''") & "'  " & _
                                 "ORDER BY MAX(N.""DocDate"") DESC "

        ' On failure the message names this method and the empty table is returned, so a missing
        ' date and a failed query look alike.
        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(consulta)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getoinm_Fecha_max_nac")
        End Try
        Return oRs

    End Function

End Class
