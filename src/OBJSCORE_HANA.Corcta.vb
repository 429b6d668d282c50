Partial Public Class OBJSCORE_HANA

    Public Function GetZCIN1_frmcorcta_ampliada(ByVal ano As Integer, ByVal cta As String, ByVal costoporbodega As Boolean) As System.Data.DataTable

        Dim condicion As String
        ' When cta is empty, condicion stays Nothing, and VB concatenates Nothing as an empty
        ' string, so no account filter is added.
        If cta <> "" Then
            ' Doubling single quotes keeps the account code inside one SQL string literal.
            condicion = " WHERE ( cuenta_correc = '" + Replace(cta, "'", "''") + "' )"
        End If

        ' Called before Branch is read, so the branch filter below is built after this call.
        ACTUALIZAR_TABLA_BRANCH()
        Dim sucursaxl = ""

        ' Branch "-1" means no branch restriction. Any other value is placed as a number inside
        ' the inner query, ahead of ") AS FINAL".
        If Branch <> "-1" Then
            sucursaxl = " AND  (a.""U_BPLId"" = " + Branch + " ) "
        Else
            sucursaxl = ""
        End If


        Dim Squery As String
        ' In the per-warehouse variant, every join is an inner join on the row's own U_Wh. A row
        ' is dropped when its item-warehouse, item, warehouse or item group record has no match.
        If costoporbodega = True Then
            Squery = "SELECT * FROM ( " _
                  & "SELECT  a.*, ""OITM"".""ItemName"" AS Item_Name, ""OITM"".""GLMethod"" AS ""GLMethod"",  a.""U_StockAct"" AS cuenta_correc, " _
              & " a.""U_StockRvAct"" AS Cta_incremento,  a.""U_StkRvOfAct"" AS Cta_decremento, IFNULL(""OITM"".""SWeight1"",0) AS Peso" _
                  & " FROM """ & Generales.BaseHANA & """.""@ZCIN1"" AS a" _
                & " INNER JOIN  """ & Generales.BaseHANA & """.""OITW"" ON a.""U_ItemCode"" = ""OITW"".""ItemCode"" AND a.""U_Wh"" = ""OITW"".""WhsCode""" _
                & " INNER JOIN  """ & Generales.BaseHANA & """.""OITM"" ON ""OITW"".""ItemCode"" = ""OITM"".""ItemCode"" "
            ' The ZB1 join matches a @ZBPL1 entry whose U_BPLId is -1 or null to every row, and an
            ' entry with a real branch id only to rows of that branch. The inner join to ZB2 then
            ' keeps only rows whose ZB1 user is listed in @ZBPL2, once for each matching pair.
            ' Example: a ZB1 entry with branch 3 matches only rows where U_BPLId = 3.
            Squery += "INNER JOIN  """ & Generales.BaseHANA & """.""OWHS"" ON ""OITW"".""WhsCode"" = ""OWHS"".""WhsCode""" _
                & " INNER JOIN  """ & Generales.BaseHANA & """.""OITB"" ON ""OITM"".""ItmsGrpCod"" = ""OITB"".""ItmsGrpCod"" " _
                & " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL1"") ZB1 ON " _
                & " (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) " _
                & " ELSE a.""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN " _
                & "(SELECT ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"""

            ' Origin 'L' rows, zero quantities and a zero corrected cost are excluded. The cost
            ' difference is compared against the unrounded U_C_UntCst, while the inequality test
            ' uses its value rounded to 2 decimals.
            Squery += "  WHERE (a.""U_Qty"" > 0) " _
                 & " And (""OITM"".""frozenFor"" = 'N') " _
                 & str_valid_for _
                & " AND (a.""U_UnitCost"" <> ROUND(a.""U_C_UntCst"",2))" _
                  & " AND ( a.""U_C_UntCst"" <> 0 ) " _
                  & " AND (a.""U_Origin"" <> 'L') AND (a.""U_Year"" = " & ano & ")" _
                  & " AND ((a.""U_UnitCost"" - a.""U_C_UntCst"") >= 1 OR" _
                  & " (a.""U_UnitCost"" - a.""U_C_UntCst"") <= -1) " _
                  & sucursaxl _
                & " ) AS FINAL " _
                & condicion _
                & "  ORDER BY cuenta_correc, ""U_ItemCode"", ""U_C_UntCst"" "

        Else
            ' Without per-warehouse costing, the query starts from OITM joined to the item's
            ' default warehouse. @ZCIN1 is RIGHT OUTER JOINed to it and OITW is matched on that
            ' default warehouse, not on the row's U_Wh. The frozenFor = 'N' test in the WHERE
            ' clause still removes rows that have no OITM match, because a null does not equal
            ' 'N'.
            Squery = "SELECT * FROM ( SELECT  a.*, ""OITM"".""ItemName"" AS Item_Name, ""OITM"".""ItmsGrpCod"" AS tb_GrpCod, " _
            & " ""OITM"".""GLMethod"" AS ""GLMethod"",  a.""U_StockAct"" AS cuenta_correc, " _
            & " a.""U_StockRvAct"" AS Cta_incremento,  a.""U_StkRvOfAct"" AS Cta_decremento, IFNULL(""OITM"".""SWeight1"",0) AS Peso " _
            & " FROM """ & Generales.BaseHANA & """.""OITM"" LEFT OUTER JOIN " _
            & " """ & Generales.BaseHANA & """.""OWHS"" ON ""OITM"".""DfltWH"" = ""OWHS"".""WhsCode"" RIGHT OUTER JOIN" _
            & " """ & Generales.BaseHANA & """.""@ZCIN1"" AS a ON ""OITM"".""ItemCode"" = a.""U_ItemCode"" LEFT OUTER JOIN " _
            & " """ & Generales.BaseHANA & """.""OITW"" ON ""OITM"".""ItemCode"" = ""OITW"".""ItemCode"" AND ""OWHS"".""WhsCode"" = ""OITW"".""WhsCode"" LEFT OUTER JOIN " _
            & " """ & Generales.BaseHANA & """.""OITB"" ON ""OITM"".""ItmsGrpCod"" = ""OITB"".""ItmsGrpCod"" " _
                & " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL1"") ZB1 ON " _
                & " (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1)" _
                & " ELSE a.""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN " _
                & "(SELECT ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"""

            Squery += "  WHERE (a.""U_Origin"" <> 'L') AND (a.""U_Qty"" > 0)" _
                  & " AND (a.""U_Year"" = " & ano & ") AND " _
                  & " (a.""U_UnitCost"" <> ROUND(a.""U_C_UntCst"",2)) " _
                  & " AND (""OITM"".""frozenFor"" = 'N') " _
                  & str_valid_for _
                  & " AND (a.""U_C_UntCst"" <> 0 ) AND " _
                  & " ((a.""U_UnitCost"" - a.""U_C_UntCst"") >= 1 OR" _
                  & " (a.""U_UnitCost"" - a.""U_C_UntCst"") <= -1) " _
                  & sucursaxl _
                  & " ) AS FINAL " _
          & condicion _
          & "  ORDER BY cuenta_correc, ""U_ItemCode"", ""U_C_UntCst"" "

        End If


        ' The table starts empty, so a failed query shows a message and returns this empty table
        ' instead of throwing.
        Dim oRs As System.Data.DataTable
        oRs = New System.Data.DataTable()

        Try
            oRs = DoQueryResultDT(Squery)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZCIN1_frmcorcta")
        End Try

        Return oRs
    End Function
    ''' <summary>
    ''' Runs the stored procedure SBO_ActualizaCostos_CM_IFRS with the year, 'Y' or 'N' for
    ''' per-warehouse costing, and the posting date as an ODBC date escape. Returns 1 when the call
    ''' succeeds and 0 after showing the error.
    ''' </summary>
    Public Function ActualizaCosto_OITW_OINM_IFRS(ByVal año_proceso As Integer, ByVal CostoPorBodega As Boolean, ByVal fecha_contabilizacion As String) As Integer
        Dim str_IIf As String


        Dim Qfechacomparar As String
        ' Dashes are removed first, then characters 1–4, 5–6 and 7–8 are taken. Input as
        ' YYYY-MM-DD or YYYYMMDD therefore both become {d'YYYY-MM-DD'}, provided the year comes
        ' first with four digits.
        Qfechacomparar = "{d'" + Mid(Replace(fecha_contabilizacion, "-", ""), 1, 4) + "-" + Mid(Replace(fecha_contabilizacion, "-", ""), 5, 2) + "-" + Mid(Replace(fecha_contabilizacion, "-", ""), 7, 2) + "'}"

        Dim Qupdate As String
        Qupdate = "call """ & Generales.BaseHANA & """.SBO_ActualizaCostos_CM_IFRS(" & año_proceso.ToString & ", '" & IIf(CostoPorBodega, "Y", "N") & "'," & Qfechacomparar & " )"
        ' oRss is a class-level recordset that every method here reassigns and releases with
        ' LiberarObjetos. A call made while another method still holds it would replace it.
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            oRss.DoQuery(Qupdate)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " ActualizaCosto_OITW_OINM_IFRS")
            LiberarObjetos(oRss)
            Return 0
        End Try

        LiberarObjetos(oRss)

        Return 1
    End Function
    ''' <summary>
    ''' Sets the corrected unit cost and corrected balance, and zeroes the corrected amount, on
    ''' every ano row for that item and warehouse. Returns 1 on success and 0 on failure.
    ''' </summary>
    Public Function update_costo_iguales(ByVal ano As Integer, ByVal bodega As String, ByVal item As String, ByVal aux_U_UnitCost As Double, ByVal aux_balance As Double) As Integer
        Dim str_query As String
        ' ToString follows the current culture, so a comma decimal separator is swapped for a dot
        ' before the number goes into SQL; for example, 12,5 becomes 12.5.
        str_query = " UPDATE """ & Generales.BaseHANA & """.""@ZCIN1"" SET ""U_C_UntCst"" = " + aux_U_UnitCost.ToString.Replace(",", ".") + ", ""U_C_Balanc"" = " + aux_balance.ToString.Replace(",", ".") + ", ""U_C_Amount"" = 0  WHERE (""@ZCIN1"".""U_Year"" = " & ano & ") AND (""@ZCIN1"".""U_ItemCode"" = '" + Replace(item, "'", "''") + "') AND (""@ZCIN1"".""U_Wh"" = '" + Replace(bodega, "'", "''") + "' )"

        Try


            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str_query)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " update_costo_iguales")
            LiberarObjetos(oRss)
            Return 0
        End Try

        LiberarObjetos(oRss)
        Return 1
    End Function
    ''' <summary>
    ''' Clears U_Status to an empty string on every ano row currently marked 'I'. Rows with any
    ''' other status are left unchanged.
    ''' </summary>
    Public Function update_status_i(ByVal ano As Integer) As Integer
        Dim Squery As String


        Squery = "UPDATE """ & Generales.BaseHANA & """.""@ZCIN1"" SET ""U_Status"" = ''  " _
                & "WHERE (""@ZCIN1"".""U_Year"" = " & ano & ") AND (""@ZCIN1"".""U_Status"" = 'I' )"


        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            oRss.DoQuery(Squery)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " update_status_i")
            LiberarObjetos(oRss)
            Return 0
        End Try

        LiberarObjetos(oRss)
        Return 1
    End Function
    Public Function update_status_graba_i(ByVal ano As Integer, ByVal bodega As String, ByVal item As String) As Integer
        Dim Estado As Integer
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim Squery As String

        Try
            oRss.DoQuery(Squery)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " update_status_graba_i")
        End Try

        LiberarObjetos(oRss)
        Return Estado
    End Function
    ''' <summary>
    ''' Writes Estado into U_Status on every row of year ano, with no other condition.
    ''' </summary>
    Public Function actualiza_estado_ZCIN1(ByVal ano As Integer, ByVal Estado As String) As Integer
        Dim str_query As String
        Dim ireturn As Integer

        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        str_query = "UPDATE """ & Generales.BaseHANA & """.""@ZCIN1"" SET ""U_Status"" = '" + Replace(Estado, "'", "''") + "'  " _
                & "WHERE (""@ZCIN1"".""U_Year"" = " & ano & ")" _
                & ""

        Try
            oRss.DoQuery(str_query)
            ' ireturn is set only after DoQuery succeeds, so a failure returns the Integer default
            ' of 0.
            ireturn = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & " actualiza_estado_ZCIN1")
        End Try

        LiberarObjetos(oRss)
        Return ireturn
    End Function
    ''' <summary>
    ''' Returns the unlocked numbering series (Series and SeriesName) for object code 162 in the
    ''' given branch. oRs is declared without a value, so a failed query returns Nothing rather than
    ''' an empty table.
    ''' </summary>
    Public Function GetNNM1(ByVal Sucursal As String) As System.Data.DataTable

        Dim str_query As String
        Dim oRs As Object
        str_query = "Select  ""Series"", ""SeriesName"" FROM  """ & Generales.BaseHANA & """.""NNM1"" WHERE " _
        & " ""ObjectCode"" = 162 And ""BPLId"" = '" + Replace(Sucursal, "'", "''") + "'" _
        & " AND ""Locked"" = 'N'"
        Try
            oRs = DoQueryResultDT(str_query)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getcompra_analisis")
        End Try
        Return oRs
    End Function
    ''' <summary>
    ''' condicion is appended verbatim after WHERE, so it must already be valid SQL with any
    ''' literals escaped. An empty condicion returns the whole table.
    ''' </summary>
    Public Function GetZCIN1(ByVal condicion As String) As System.Data.DataTable
        Dim Squery As String

        '@ZCIn1 nombre de la tabla 
        '@ condicsion de la consulta del Where
        If condicion = "" Then
            Squery = "SELECT * FROM """ & Generales.BaseHANA & """.""@ZCIN1"""
        Else
            Squery = "SELECT * FROM """ & Generales.BaseHANA & """.""@ZCIN1"" WHERE " & condicion
        End If

        Dim oRs As System.Data.DataTable = New System.Data.DataTable()

        Try
            oRs = DoQueryResultDT(Squery)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZCIN1")
        End Try

        Return oRs
    End Function

    ''' <summary>
    ''' Returns origin 'P' items whose summed Saldo over warehouses with U_InRev_fg = 'Y' is exactly
    ''' zero, with the average company Price. Example: Saldo 5 in one flagged warehouse and -5 in
    ''' another sum to 0, so the item is returned.
    ''' </summary>
    Public Function GetZCIN1_P_EN_CERO(ByVal costoxbodega As Boolean) As System.Data.DataTable
        Dim str_query As String

        Dim sucursax2 As String

        ' This variant has no WHERE clause of its own, so the branch filter is written as a WHERE
        ' here. The other variant rebuilds it as an AND.
        If Branch <> "-1" Then
            sucursax2 = " WHERE  (a.""BPLid"" = " + Branch + " ) "
        Else
            sucursax2 = ""
        End If

        If costoxbodega = False Then
            ' Grouping also by origin, flag and company Price applies those filters in HAVING. An
            ' item is split into one group per distinct Price value, and a nonzero company Price
            ' is required.
            str_query = " SELECT a.""articulo"" as ItemCode, avg(b.""Price"") as ""Price"" " _
            & " FROM  """ & Generales.BaseHANA & """.""SALDOSXBODEGA"" a INNER JOIN " _
            & " """ & Generales.BaseHANA & """.""SALDOSXCOMPANIA"" b ON a.""articulo"" = b.""articulo"" INNER JOIN " _
            & " """ & Generales.BaseHANA & """.""OWHS"" c ON a.""Bodega"" = c.""WhsCode"" " _
            & sucursax2 _
            & " GROUP BY a.""articulo"", b.""origin"", c.""U_InRev_fg"", b.""Price"" " _
            & " HAVING (b.""origin"" = 'P') AND (SUM(a.""Saldo"") = 0) AND (c.""U_InRev_fg"" = 'Y') AND (b.""Price"" <> 0) "
        Else


            If Branch <> "-1" Then
                sucursax2 = " AND  (a.""BPLid"" = " + Branch + " ) "
            Else
                sucursax2 = ""
            End If
            ' This variant filters in WHERE on the warehouse-level Price being positive, groups
            ' only by item, and averages the company Price.
            str_query = " SELECT  a.""articulo"" as ItemCode , avg(b.""Price"") as ""Price"" " _
                                & " FROM """ & BaseHANA & """.""SALDOSXBODEGA"" a INNER JOIN" _
                                & " """ & Generales.BaseHANA & """.""SALDOSXCOMPANIA"" b ON a.""articulo"" = b.""articulo"" INNER JOIN " _
                                & " """ & Generales.BaseHANA & """.""OWHS"" c ON a.""Bodega"" = c.""WhsCode""" _
                                & " where a.""Price"" > 0 and b.""origin"" = 'P' AND c.""U_InRev_fg"" = 'Y' " + sucursax2 _
                                & " GROUP BY a.""articulo""  HAVING  SUM(a.""Saldo"") = 0 "
        End If

        Dim oRs As System.Data.DataTable = New System.Data.DataTable()


        Try
            oRs = DoQueryResultDT(str_query)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZCIN1_P_EN_CERO")
            Return oRs
        End Try

        Return oRs
    End Function

    ''' <summary>
    ''' Returns the codes, in code order, of origin 'P' items whose summed Saldo over warehouses
    ''' with U_InRev_fg = 'Y' in the branch is above zero. Without per-warehouse costing it requires
    ''' a nonzero company Price; with it, a positive warehouse Price.
    ''' </summary>
    Public Function GetZCIN1_P_CON_STOCK(ByVal costoxbodega As Boolean) As System.Data.DataTable

        Dim str_query As String

        Dim sucursax2 As String

        ' The branch is matched on the warehouse table's BPLid and always follows an existing
        ' WHERE, so it is written as an AND.
        If Branch <> "-1" Then
            sucursax2 = " AND  (c.""BPLid"" = " + Branch + " ) "
        Else
            sucursax2 = ""
        End If


        If costoxbodega = False Then
            str_query = " SELECT a.""articulo"" as ""ItemCode""" _
                & " FROM  """ & Generales.BaseHANA & """.""SALDOSXBODEGA"" a INNER JOIN " _
                & " """ & Generales.BaseHANA & """.""SALDOSXCOMPANIA"" b ON a.""articulo"" = b.""articulo"" INNER JOIN " _
                & " """ & Generales.BaseHANA & """.""OWHS"" c ON a.""Bodega"" = c.""WhsCode""" _
                & " WHERE b.""origin"" = 'P' " _
                & "   AND c.""U_InRev_fg"" = 'Y' AND B.""Price"" <> 0 " + sucursax2 _
                & " GROUP BY a.""articulo""  HAVING (SUM(a.""Saldo"") > 0) " _
                & " ORDER BY a.""articulo"" "
        Else
            str_query = " SELECT a.""articulo"" as ""ItemCode""" _
                            & " FROM  """ & Generales.BaseHANA & """.""SALDOSXBODEGA"" a INNER JOIN " _
                            & " """ & Generales.BaseHANA & """.""SALDOSXCOMPANIA"" b " _
                            & " ON  a.""articulo"" = b.""articulo"" INNER JOIN " _
                            & " """ & Generales.BaseHANA & """.""OWHS"" c ON a.""Bodega"" = c.""WhsCode""" _
                            & "  where b.""origin"" = 'P' AND " _
                            & " c.""U_InRev_fg"" = 'Y' AND a.""Price"" > 0 " + sucursax2 _
                            & " GROUP BY a.""articulo""  HAVING(SUM(a.""Saldo"") > 0) " _
                            & " ORDER BY a.""articulo"" "
        End If


        ' Runs after str_query is built, so the branch filter above uses Branch as it stood before
        ' this call.
        ACTUALIZAR_TABLA_BRANCH()
        Dim oRs As System.Data.DataTable = New System.Data.DataTable()

        Try
            oRs = DoQueryResultDT(str_query)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZCIN1_P_CON_STOCK")
            Return oRs
        End Try

        Return oRs
    End Function
    ''' <summary>
    ''' For document docum and item codigo with U_Origin 'L', returns the IGE1 lines whose BaseEntry
    ''' and BaseLine point at that item's WOR1 line. Each line comes with the warehouse average
    ''' price (bodega_costo) and the item average price (company_costo).
    ''' </summary>
    Public Function GetLabor(ByVal codigo As String, ByVal docum As Integer) As System.Data.DataTable
        Dim Squery As String

        Squery = " SELECT b.""DocEntry"", c.""ItemCode"", c.""Quantity"", c.""Price"", c.""DocEntry"" AS Ige1_DocEntry, b.""DocNum"", d.""U_Origin"", " _
                & " e.""AvgPrice"" AS ""bodega_costo"", d.""AvgPrice"" AS ""company_costo"", a.""wareHouse"" " _
                & " FROM """ & Generales.BaseHANA & """.""WOR1"" a INNER JOIN """ & Generales.BaseHANA & """.""OWOR"" b ON a.""DocEntry"" = b.""DocEntry"" INNER JOIN " _
                & " """ & Generales.BaseHANA & """.""IGE1"" c ON b.""DocEntry"" = c.""BaseEntry"" AND a.""ItemCode"" = c.""ItemCode"" AND a.""LineNum"" = c.""BaseLine"" INNER JOIN" _
                & " """ & Generales.BaseHANA & """.""OITM"" d ON a.""ItemCode"" = d.""ItemCode"" INNER JOIN " _
                & " """ & Generales.BaseHANA & """.""OITW"" e ON a.""ItemCode"" = e.""ItemCode"" AND a.""wareHouse"" = e.""WhsCode"" WHERE (b.""DocEntry"" = " & docum & ") AND (d.""U_Origin"" = 'L') AND a.""ItemCode"" = '" & Replace(codigo, "'", "''") & "' "

        Dim oRs As System.Data.DataTable = New System.Data.DataTable()

        Try
            oRs = DoQueryResultDT(Squery)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetLabor")
            Return oRs
        End Try

        Return oRs
    End Function

    'actualizar__balance____________________________________________________________________________________________________________________________
    Public Function InsertZCIN1(ByVal ano As Integer, ByVal mes As Integer, ByVal codigo As String,
                                ByVal bodega As String, ByVal saldo_unidades As Double, ByVal costo_unitario As String,
                                ByVal costo_total As String, ByVal origen As String, ByVal nro_remision As Long, ByVal N_date As String, ByVal N_Currency As String, ByVal N_qty As String, ByVal N_Unitcost As String, ByVal N_Percent As String, ByVal N_Situac As Integer, ByVal F_Rcp_No As Long, ByVal F_Date As String, ByVal F_Currency As String, ByVal F_Qty As String, ByVal F_UnitCost As String, ByVal F_Percent As String, ByVal F_Situac As Integer, ByVal C_Unitcost As String, ByVal C_Balance As String, ByVal C_Amount As String, ByVal Status As String, ByVal Version As String) As Integer
        ' Inserts one @ZCIN1 row whose Code and Name are both the next 8-digit sequence number.
        ' Returns 1 on success and 0 after showing the error.
        Dim strQuery As String
        Dim aux_ny As String = ""
        Dim code_str = ""
        Dim cod_aux = ""
        Dim numero As Long
        code_str = Right("00000000" & numero, 8)
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            ' The next code is the current maximum Code plus 1, left-padded to 8 digits. Example:
            ' a maximum of 00000041 gives 42, stored as 00000042, and an empty table gives
            ' 00000001. The padding keeps text MAX in numeric order as long as every Code has 8
            ' digits.
            cod_aux = "SELECT IFNULL(MAX(""Code""),0) as ""Code"" FROM """ & Generales.BaseHANA & """.""@ZCIN1"""

            oRss.DoQuery(cod_aux)
            If oRss.RecordCount > 0 Then
                aux_ny = oRss.Fields.Item("Code").Value.ToString.Trim
                numero = CLng(aux_ny) + 1
            End If
            code_str = Right("00000000" & numero, 8)
            ' The lookup recordset is released and a fresh one obtained before the INSERT runs.
            LiberarObjetos(oRss)
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            '@ZCIN1
            strQuery = "INSERT INTO """ & Generales.BaseHANA & """.""@ZCIN1""(""Code"", ""Name"", ""U_Year"", ""U_Month"", ""U_ItemCode"", ""U_Wh"", ""U_Qty"", ""U_UnitCost"", ""U_Balance"", ""U_Origin"", " _
                & """U_N_Rcp_No"", ""U_N_date"", ""U_N_Currcy"", ""U_N_Qty"", ""U_N_UniCst"", ""U_N_Percnt"", ""U_N_Situac"", ""U_F_Rcp_No"", ""U_F_date"", ""U_F_Currcy"", ""U_F_Qty"", ""U_F_UntCst"", ""U_F_Percnt"", ""U_F_Situac"", ""U_C_UntCst"", ""U_C_Balanc"", ""U_C_Amount"", ""U_Status"", " _
                & " ""U_Version_ll"", ""U_TrnsType_N"", ""U_TrnsType_I"", ""U_CreatedByN"", ""U_CreatedByI"", ""U_BPLId"", ""U_StockAct"",""U_StockRvAct"", ""U_StkRvOfAct"")"

            ' Text values are quoted with doubled single quotes, and numeric strings have any
            ' comma changed to a dot. N_date and F_Date are inserted unquoted, so they must
            ' already be SQL date expressions such as {d'YYYY-MM-DD'}.
            strQuery = strQuery & " VALUES ( '" & code_str & "','" & code_str & "'," & ano & "," & mes & ",'" & Replace(codigo, "'", "''") & "','" & Replace(bodega, "'", "''") & "'," _
                & saldo_unidades.ToString.Replace(",", ".") & "," & costo_unitario.ToString.Replace(",", ".") & "," & costo_total.ToString.Replace(",", ".") & ",'" & Replace(origen, "'", "''") & "'," & nro_remision & "," _
                & N_date & ",'" & Replace(N_Currency, "'", "''") & "'," & N_qty.ToString.Replace(",", ".") & "," & N_Unitcost.ToString.Replace(",", ".") & "," & N_Percent.ToString.Replace(",", ".") & ",'" & N_Situac & "'," & F_Rcp_No & "," _
                & F_Date & ",'" & Replace(F_Currency, "'", "''") & "'," & F_Qty.ToString.Replace(",", ".") & "," & F_UnitCost.ToString.Replace(",", ".") & "," & F_Percent.ToString.Replace(",", ".") & "," & F_Situac.ToString.Replace(",", ".") & "," & C_Unitcost.ToString.Replace(",", ".") & "," & C_Balance.ToString.Replace(",", ".") & _
                "," & C_Amount.ToString.Replace(",", ".") & ",'" & Replace(Status, "'", "''") & "','" & Replace(Version, "'", "''") & "', 0,0,0,0,0,0,0,0 )"
            oRss.DoQuery(strQuery)
            LiberarObjetos(oRss)

            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & " InsertZCIN1")
            LiberarObjetos(oRss)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns the next numeric Code (MAX(Code) plus 1, unpadded), using the same lookup as
    ''' InsertZCIN1. A failed query leaves numero at 0.
    ''' </summary>
    Public Function Get_max_code_ZCIN1(ByVal ano As Integer) As Long
        Dim str_query As String
        Dim cod_aux As String
        Dim numero As Long
        Dim codigo As String
        Dim aux_ny As String = ""
        Dim code_str = ""


        code_str = Right("00000000" & numero, 8)
        Dim aux_codigo As New System.Data.Odbc.OdbcCommand
        Dim icodigo As Integer

        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            str_query = "SELECT IFNULL(MAX(""Code""),0) AS ""Code"" FROM """ & Generales.BaseHANA & """.""@ZCIN1"""
            oRss.DoQuery(str_query)

            If oRss.RecordCount > 0 Then
                aux_ny = oRss.Fields.Item("Code").Value.ToString.Trim
                numero = CLng(aux_ny) + 1
            Else
                numero = 1
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message & " Get_max_code_ZCIN1")
        End Try

        LiberarObjetos(oRss)
        Return numero

    End Function
    Public Function Get_count_ZCIN1(ByVal ano As Integer) As Long
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim Squery As String
        Dim aux_ny As String = "" ' temporal para pasar a codigo
        Dim Code_m As Long
        Try
            Squery = "SELECT COUNT(*) as ""Contador"" FROM """ & Generales.BaseHANA & """.""@ZCIN1""  LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL1"") ZB1 ON " _
                                                        & "(CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) " _
                                                        & "ELSE ""@ZCIN1"".""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN " _
                                                        & "(SELECT ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " _
                                        & " WHERE" _
                                        & " ""U_Year"" = " & ano & ""

            oRss.DoQuery(Squery)

            If oRss.RecordCount > 0 Then
                aux_ny = oRss.Fields.Item("Contador").Value.ToString.Trim
                Code_m = CLng(aux_ny)
                Code_m = Code_m + 1
            Else

                Code_m = 1
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message & "  Get_count_ZCIN1")
        End Try

        LiberarObjetos(oRss)
        Return Code_m

    End Function
    ''' <summary>
    ''' For every ano row, sets U_Balance to U_Qty times U_UnitCost, writes str_fecha into both
    ''' U_N_date and U_F_date, sets U_N_Currcy to moneda_local and sets both situation fields to 1.
    ''' Example: Qty 4 at UnitCost 2.5 gives Balance 10.
    ''' </summary>
    Public Function Act_fecha_N_I(ByVal ano As Integer, ByVal str_fecha As String, ByVal moneda_local As String) As Long
        '  declara variables
        Dim str_query As String

        'establece la variable del proceso
        Dim n_act_Fec As Long

        Dim auxs_fecha As String

        Dim fecha_n_n As String = ""

        Try

            ' str_fecha is inserted unquoted, so it must already be an SQL date expression such as
            ' {d'YYYY-MM-DD'}.
            str_query = "UPDATE """ & Generales.BaseHANA & """.""@ZCIN1"" SET ""U_Balance"" = ""U_Qty"" * ""U_UnitCost"", ""U_N_date"" = " & str_fecha & ", ""U_N_Currcy"" = '" & Replace(moneda_local, "'", "''") & "', ""U_F_date"" = " & str_fecha & ", ""U_N_Situac"" = 1, ""U_F_Situac"" = 1" _
                        & " WHERE ""U_Year"" = " & ano & " "
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str_query)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  Get_count_ZCIN1")
            LiberarObjetos(oRss)
            Return 0
        End Try


        LiberarObjetos(oRss)
        ' Returns 1 on success and 0 after the error has been shown.
        Return 1
    End Function
End Class
