Imports System.Data.SqlClient
Imports System.Globalization
Imports SAPbobsCOM
Partial Public Class OBJSCORE_HANA
    Public Function Getbodega(bodega As String) As String
        ' The warehouse code is put inside a SQL string literal, so each single quote is doubled
        ' to keep the code inside the literal.
        bodega = Replace(bodega, "'", "''")
        Dim str_q As String = "SELECT ""WhsName"" FROM """ & BaseHANA & """.""OWHS"" WHERE ""WhsCode"" = '" & bodega & "'"
        Try
            ' oRss is a field shared by the methods in this class. Each call replaces it with a
            ' new recordset and releases it before returning, on both the success and the error
            ' path.
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str_q)
            Getbodega = oRss.Fields.Item("WhsName").Value
            Call LiberarObjetos(oRss)
        Catch
            Call LiberarObjetos(oRss)
            ' Any failure in the query or the field read gives an empty warehouse name instead of
            ' raising an error.
            Getbodega = ""
        End Try
    End Function
    Public Function GetGrupo(grupo As String) As String
        ' Quotes are doubled for the same reason as in Getbodega. The group code is compared as a
        ' quoted literal, not as a number.
        grupo = Replace(grupo, "'", "''")
        Dim str_q As String = "SELECT ""ItmsGrpNam"" FROM """ & BaseHANA & """.""OITB"" WHERE ""ItmsGrpCod"" = '" & grupo & "'"
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str_q)
            GetGrupo = oRss.Fields.Item("ItmsGrpNam").Value
            Call LiberarObjetos(oRss)
        Catch
            Call LiberarObjetos(oRss)
            ' Any failure gives an empty group name.
            GetGrupo = ""
        End Try
    End Function
    ''' <summary>
    ''' The value passed in is never read. The result is always the Country of the first OADM row,
    ''' or an empty string if the query fails.
    ''' </summary>
    Public Function GetOadmCountry(ByVal country As String) As String
        Dim sql As String = "SELECT TOP 1 ""Country"" FROM """ & BaseHANA & """.""OADM"""
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql)
            country = oRss.Fields.Item("Country").Value
            Call LiberarObjetos(oRss)
        Catch
            Call LiberarObjetos(oRss)
            country = ""
        End Try
        Return country
    End Function
    Public Function getprovOcrd(country As Object) As DataTable
        ' Concatenating with "" turns the Object argument into text before quotes are doubled, so
        ' the country can be used inside the HAVING literal.
        Dim pais As String = Replace(CStr(country & ""), "'", "''")
        ' Keeps only suppliers (CardType 'S') that have at least one address whose country differs
        ' from the given one. The GROUP BY folds repeated addresses into one row per supplier and
        ' country. For example, a supplier with addresses in the given country and two in another
        ' country returns a single row for the other country.
        Dim sql As String = " SELECT  ""CRD1"".""CardCode"" AS ""CardCode"", ""CRD1"".""Country"", ""OCRD"".""CardType"" " & _
                            " FROM """ & BaseHANA & """.""CRD1"" INNER JOIN """ & BaseHANA & """.""OCRD"" ON ""CRD1"".""CardCode"" = ""OCRD"".""CardCode"" " & _
                            " GROUP BY ""CRD1"".""CardCode"", ""CRD1"".""Country"", ""OCRD"".""CardType"" " & _
                               " HAVING (""OCRD"".""CardType"" = 'S') AND (""CRD1"".""Country"" <> '" & pais & "') " & _
                               " ORDER BY ""CRD1"".""CardCode"" "
        Try
            Dim dtlista As DataTable = New DataTable
            ' If the query fails, the message is shown and the caller gets an empty DataTable with
            ' no columns, never Nothing.
            dtlista = Me.DoQueryResultDT(sql)
            Return dtlista
        Catch ex As Exception
            MessageBox.Show(ex.Message & " getprovOcrd")
        End Try
        Return New DataTable
    End Function
    Public Function Getfactores(COndicion As String) As DataTable
        ' COndicion is appended after WHERE exactly as given. The caller must pass a complete HANA
        ' condition with its own quoting, and an empty string leaves the statement ending in
        ' WHERE.
        Dim strsQLOCRD As String = "SELECT * FROM """ & BaseHANA & """.""@ZFAC1"" WHERE " & COndicion
        Dim dtlista As DataTable = New DataTable
        Try
            dtlista = Me.DoQueryResultDT(strsQLOCRD)
            Return dtlista
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getfactores")
        End Try
        Return New DataTable
    End Function

    Public Function GetSdoInvCM_Bloqueado_por_fecha(costoporbodega As Boolean, fecha_hasta As String) As DataTable
        Dim sql As String
        ' fecha_hasta is placed inside TO_DATE('...'), so its text must be a date that HANA can
        ' read without a format argument.
        fecha_hasta = Replace(fecha_hasta, "'", "''")
        If costoporbodega = True Then
            ' Per-warehouse balances with Saldo > 0 whose item validTo falls before the cut-off
            ' date. This branch also returns validTo, which the company-level branch does not.
            sql = " SELECT ""SALDOSXBODEGA"".""Saldo"", ""SALDOSXBODEGA"".""articulo"",""SALDOSXBODEGA"".""ItemName"", ""OITM"".""validFor"", ""OITM"".""validTo"" " & _
            " FROM """ & BaseHANA & """.""SALDOSXBODEGA"" INNER JOIN """ & BaseHANA & """.""OITM"" ON ""SALDOSXBODEGA"".""articulo"" = ""OITM"".""ItemCode"" " & _
            " WHERE (""SALDOSXBODEGA"".""Saldo"" > 0) AND (""OITM"".""validTo"" < TO_DATE('" & fecha_hasta & "')) "
            ' str_valid_for_Y is appended straight after the WHERE clause, so whatever text it
            ' holds becomes part of this condition. Both branches append it the same way.
            sql += str_valid_for_Y
        Else
            sql = " SELECT ""SALDOSXCOMPANIA"".""Saldo"", ""SALDOSXCOMPANIA"".""articulo"", ""SALDOSXCOMPANIA"".""ItemName"", ""OITM"".""validFor"" " & _
            " FROM """ & BaseHANA & """.""SALDOSXCOMPANIA"" INNER JOIN """ & BaseHANA & """.""OITM"" ON ""SALDOSXCOMPANIA"".""articulo"" = ""OITM"".""ItemCode"" " & _
            " WHERE (""SALDOSXCOMPANIA"".""Saldo"" > 0) AND (""OITM"".""validTo"" < TO_DATE('" & fecha_hasta & "')) "
            sql += str_valid_for_Y
        End If
        ' ACTUALIZAR_TABLA_BRANCH runs after the SQL text is built but before the query executes,
        ' on every call.
        Call ACTUALIZAR_TABLA_BRANCH()
        Dim dtdata As DataTable = New DataTable
        Try
            dtdata = Me.DoQueryResultDT(sql)
            Return dtdata
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSdoInvCM_Bloqueado_por_fecha")
        End Try
        Return New DataTable
    End Function
    Public Function GetSdoInvCM_Bloqueado(costoporbodega As Boolean) As DataTable
        Dim sql As String
        If costoporbodega = True Then
            ' Items that are frozen (frozenFor = 'Y') and still have a positive balance. The two
            ' branches list their columns in a different order, so callers should read the columns
            ' by name.
            sql = " SELECT ""OITM"".""frozenFor"", ""SALDOSXBODEGA"".""Saldo"", ""SALDOSXBODEGA"".""articulo"", ""SALDOSXBODEGA"".""ItemName"" " & _
            " FROM """ & BaseHANA & """.""SALDOSXBODEGA"" INNER JOIN """ & BaseHANA & """.""OITM"" ON ""SALDOSXBODEGA"".""articulo"" = ""OITM"".""ItemCode"" " & _
            " WHERE (""OITM"".""frozenFor"" = 'Y') AND (""SALDOSXBODEGA"".""Saldo"" > 0)"
        Else
            sql = " SELECT ""OITM"".""frozenFor"", ""SALDOSXCOMPANIA"".""articulo"", ""SALDOSXCOMPANIA"".""Saldo"", ""SALDOSXCOMPANIA"".""ItemName""" & _
                    " FROM """ & BaseHANA & """.""SALDOSXCOMPANIA"" INNER JOIN """ & BaseHANA & """.""OITM"" ON ""SALDOSXCOMPANIA"".""articulo"" = ""OITM"".""ItemCode"" " & _
                    " WHERE (""OITM"".""frozenFor"" = 'Y') AND (""SALDOSXCOMPANIA"".""Saldo"" > 0)"
        End If

        ' ACTUALIZAR_TABLA_BRANCH is called before the query here as well, in the same order as in
        ' GetSdoInvCM_Bloqueado_por_fecha.
        Call ACTUALIZAR_TABLA_BRANCH()
        Dim dtdata As DataTable = New DataTable
        Try
            dtdata = Me.DoQueryResultDT(sql)
            Return dtdata
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSdoInvCM_Bloqueado")
        End Try
        Return New DataTable
    End Function
    ' Funcion para traer factor **
    Public Function Getfactores(ano As Integer, moneda As String, situac As Integer, sep As String) As DataTable
        ' The year, currency and situation are the same three values that InsertZFAC1, UpdateZFAC1
        ' and DeleteZFAC1 use to find a factor row.
        moneda = Replace(moneda, "'", "''")
        ' U_factor is read through TO_DECIMAL(…,15,6), so callers get a decimal with six places
        ' rather than the stored value as it is. No row means no factor exists for that year,
        ' currency and situation.
        Dim sql = "SELECT (TO_DECIMAL(""U_factor"",15,6)) AS ""U_factor"" FROM """ & BaseHANA & """.""@ZFAC1"" " & _
            "WHERE ""U_moneda"" = '" & moneda & "' AND ""U_ano"" = " & ano & " AND ""U_situac"" = " & situac & ""
        Dim dtlista As DataTable = New DataTable
        Try
            dtlista = Me.DoQueryResultDT(sql)
            Return dtlista
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getfactores")
        End Try
        Return New DataTable
    End Function
    Public Function GetdetProd(docum As Integer, ano As Integer) As DataTable
        Dim sql As String
        Dim varfix As String = "Y"

        ' varfix is fixed to "Y" just above, so only this query text is built.
        If varfix = "Y" Then
            ' Two costs are worked out for each component line of production order docum. The
            ' result depends on OADM PriceSys and the item's U_Origin. When PriceSys is 'N', an
            ' 'L' item takes the item-level AvgPrice. Any other origin takes U_UnitCost (for
            ' Costo) or U_C_UntCst (for Costo_corr) from the @ZCIN1 row for the item and year,
            ' from any warehouse. For other PriceSys values, the lookups are narrowed to the
            ' line's warehouse: an 'L' item takes the OITW AvgPrice, and other items take the
            ' @ZCIN1 row for the item, warehouse and year. IFNULL turns a missing value into 0.
            sql = " SELECT ""WOR1"".*, T0.""OnHand"", " & _
        " b.""U_Origin"", " & _
        "CASE " & _
        "(SELECT ""PriceSys"" FROM """ & BaseHANA & """.""OADM"") " & _
        " WHEN 'N' " & _
        " THEN CASE b.""U_Origin"" " & _
        "WHEN 'L' " & _
        "THEN IFNULL(b.""AvgPrice"" ,0) " & _
        "        ELSE IFNULL((SELECT ""@ZCIN1"".""U_UnitCost"" FROM """ & BaseHANA & """.""@ZCIN1"" " & _
        " WHERE  ""U_ItemCode"" = ""WOR1"".""ItemCode"" AND ""U_Year"" = " & ano & "),0) End " & _
        " ELSE CASE b.""U_Origin""  WHEN 'L' " & _
        "THEN IFNULL((SELECT ""OITW"".""AvgPrice"" FROM """ & BaseHANA & """.""OITW"" " & _
        "WHERE ""OITW"".""ItemCode"" = ""WOR1"".""ItemCode"" " & _
        "AND ""OITW"".""WhsCode"" = ""WOR1"".""wareHouse"" ),0) " & _
        "  ELSE IFNULL((SELECT ""@ZCIN1"".""U_UnitCost"" FROM """ & BaseHANA & """.""@ZCIN1"" WHERE ""U_ItemCode"" = ""WOR1"".""ItemCode"" " & _
        "AND ""U_Wh"" = ""WOR1"".""wareHouse"" AND ""U_Year"" = " & ano & "),0) " & _
        " END " & _
        " END AS Costo, " & _
        " CASE" & _
        " (SELECT ""PriceSys"" FROM """ & BaseHANA & """.""OADM"")" & _
        " WHEN 'N'  " & _
        "THEN CASE b.""U_Origin""" & _
        "             WHEN 'L' " & _
        " THEN IFNULL((SELECT ""OITM"".""AvgPrice"" FROM """ & BaseHANA & """.""OITM"" " & _
        "WHERE ""OITM"".""ItemCode"" = ""WOR1"".""ItemCode""),0)  " & _
        "     ELSE IFNULL((SELECT ""@ZCIN1"".""U_C_UntCst"" FROM """ & BaseHANA & """.""@ZCIN1"" " & _
        "WHERE ""U_ItemCode"" = ""WOR1"".""ItemCode"" AND ""U_Year"" = " & ano & "),0) " & _
        "       END " & _
        " ELSE " & _
        " CASE b.""U_Origin""" & _
            " WHEN 'L'" & _
            " THEN IFNULL((SELECT ""OITW"".""AvgPrice"" FROM """ & BaseHANA & """.""OITW"" WHERE ""OITW"".""ItemCode"" = ""WOR1"".""ItemCode"" AND ""OITW"".""WhsCode"" = ""WOR1"".""wareHouse"" ),0) " & _
            "                   ELSE IFNULL((SELECT ""@ZCIN1"".""U_C_UntCst"" FROM """ & BaseHANA & """.""@ZCIN1"" WHERE ""U_ItemCode"" = ""WOR1"".""ItemCode"" " & _
                      "AND ""U_Wh"" = ""WOR1"".""wareHouse"" AND ""U_Year"" = " & ano & "),0) " & _
            " END " & _
        " END AS Costo_corr" & _
        " FROM """ & BaseHANA & """.""WOR1"" INNER JOIN """ & BaseHANA & """.""OITM"" b ON ""WOR1"".""ItemCode"" = b.""ItemCode"" " & _
        " INNER JOIN """ & BaseHANA & """.""OITW"" T0 ON ""WOR1"".""ItemCode"" = T0.""ItemCode"" AND ""WOR1"".""wareHouse"" = T0.""WhsCode"" " & _
        " WHERE ""WOR1"".""DocEntry"" = " & docum & " "
        Else
            sql = " SELECT ""WOR1"".*, T0.""OnHand"", " & _
        " b.""U_Origin"", " & _
        "CASE " & _
        "(SELECT TOP 1 ""PriceSys"" FROM """ & BaseHANA & """.""OADM"") " & _
        "WHEN 'N'  " & _
        "THEN CASE b.""U_Origin"" " & _
        "WHEN 'L' " & _
        "THEN IFNULL(b.""AvgPrice"" ,0) " & _
        "ELSE IFNULL((SELECT ""@ZCIN1"".""U_UnitCost"" FROM """ & BaseHANA & """.""@ZCIN1"" " & _
        "WHERE ""U_ItemCode"" = ""WOR1"".""ItemCode"" AND ""U_Year"" = " & ano & "),0) END " & _
        " ELSE CASE b.""U_Origin"" WHEN 'L' " & _
        "THEN IFNULL((SELECT ""OITW"".""AvgPrice"" FROM """ & BaseHANA & """.""OITW"" " & _
        "WHERE ""OITW"".""ItemCode"" = ""WOR1"".""ItemCode"" " & _
        "AND ""OITW"".""WhsCode"" = ""WOR1"".""wareHouse"" ),0) " & _
        "  ELSE IFNULL((SELECT ""@ZCIN1"".""U_UnitCost"" FROM """ & BaseHANA & """.""@ZCIN1"" WHERE ""U_ItemCode"" = ""WOR1"".""ItemCode"" " & _
        "AND ""U_Wh"" = ""WOR1"".""wareHouse"" AND ""U_Year"" = " & ano & "),0) " & _
        " END " & _
        "END AS Costo, " & _
        " CASE " & _
        "(SELECT TOP 1 ""PriceSys"" FROM """ & BaseHANA & """.""OADM"")" & _
        " WHEN 'N' " & _
        "THEN CASE b.""U_Origin"" WHEN 'L' " & _
        "THEN  IFNULL((SELECT ""OITW"".""AvgPrice"" FROM """ & BaseHANA & """.""OITW"" WHERE ""OITW"".""ItemCode"" = ""WOR1"".""ItemCode"" AND ""OITW"".""WhsCode"" = ""WOR1"".""wareHouse"" ),0)  " & _
        "ELSE IFNULL((SELECT ""@ZCIN1"".""U_C_UntCst"" FROM """ & BaseHANA & """.""@ZCIN1"" WHERE ""U_ItemCode"" = ""WOR1"".""ItemCode"" AND ""U_Year"" = " & ano & "),0) " & _
        "END " & _
        "ELSE CASE b.""U_Origin"" WHEN 'L' THEN IFNULL((SELECT ""OITW"".""AvgPrice"" FROM """ & BaseHANA & """.""OITW"" WHERE ""OITW"".""ItemCode"" = ""WOR1"".""ItemCode"" AND ""OITW"".""WhsCode"" = ""WOR1"".""wareHouse"" ),0) " & _
        " ELSE IFNULL((SELECT ""@ZCIN1"".""U_C_UntCst"" FROM """ & BaseHANA & """.""@ZCIN1"" " & _
        "WHERE ""U_ItemCode"" = ""WOR1"".""ItemCode"" AND ""U_Wh"" = ""WOR1"".""wareHouse"" " & _
        " AND ""U_Wh"" = ( SELECT ""DfltWH"" FROM """ & BaseHANA & """.""OITM"" WHERE ""U_ItemCode"" = ""ItemCode"") " & _
        " AND ""U_Year"" = " & ano & "),0) End " & _
        " END AS ""Costo_corr"" FROM """ & BaseHANA & """.""WOR1"" INNER JOIN """ & BaseHANA & """.""OITM"" b ON ""WOR1"".""ItemCode"" = b.""ItemCode"" " & _
        " INNER JOIN """ & BaseHANA & """.""OITW"" T0 ON ""WOR1"".""ItemCode"" = T0.""ItemCode"" AND ""WOR1"".""wareHouse"" = T0.""WhsCode"" " & _
        " WHERE ""WOR1"".""DocEntry"" = " & docum & " "
        End If

        Dim DTDETODR As DataTable = New DataTable
        Try
            ' Each cost subquery is scalar, so HANA raises an error if it finds more than one
            ' matching @ZCIN1 or OITW row. That error ends up here, and the caller gets an empty
            ' DataTable.
            DTDETODR = Me.DoQueryResultDT(sql)
            Return DTDETODR
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetdetProd")
        End Try
        Return New DataTable

    End Function
    Public Function getordwor1(docentry As Integer)
        ' Every line of the order is joined to all @ZCIN1 rows for its item, with no year or
        ' warehouse condition. A line therefore appears once per matching @ZCIN1 record, and lines
        ' with no record are dropped.
        Dim sql = " SELECT a.*, b.*, c.""ItemName"" AS ""ItemName"" FROM """ & BaseHANA & """.""WOR1"" b INNER JOIN " & _
                  " """ & BaseHANA & """.""@ZCIN1"" a" & _
                  " ON b.""ItemCode"" = a.""U_ItemCode"" " & _
                  " INNER JOIN """ & BaseHANA & """.""OITM"" c" & _
                  " ON b.""ItemCode"" = c.""ItemCode"" " & _
                  " WHERE (b.""DocEntry"" = " & docentry & ")"
        Dim dtdata As DataTable = New DataTable
        Try
            dtdata = Me.DoQueryResultDT(sql)
            Return dtdata
        Catch ex As Exception
            MessageBox.Show(ex.Message & " getordwor1")
        End Try
        Return New DataTable
    End Function
    Public Function GetOrdProd(ano As Integer, def_select As Integer, item_p As String) As DataTable
        ' Doubling quotes keeps the item code inside the SQL literal used in both query texts
        ' below.
        item_p = Replace(item_p, "'", "''")
        If item_p = "2600284" Or item_p = "6601002" Then
            item_p = Replace(item_p, "'", "''")
        End If
        Dim sql As String
        If def_select = 0 Then
            ' Returns the latest production order for the item that closed in year ano with a
            ' nonzero completed quantity. It applies only when the item has a @ZCIN1 row with
            ' nonzero U_Qty in that same year. The join can repeat an order once per @ZCIN1 row,
            ' and the GROUP BY folds those repeats. RlsDate equals CloseDate because CloseDate is
            ' a grouping column. Ties on CloseDate go to the higher DocEntry.
            sql = "SELECT TOP 1 " & _
                  " a.""DocEntry"", a.""DocNum"", a.""ItemCode"", a.""CloseDate"", MAX(a.""CloseDate"") AS ""RlsDate"", " & _
                  " a.""PlannedQty"", " & _
                  " a.""CmpltQty"", c.""U_Origin"" " & _
                  " FROM """ & BaseHANA & """.""OWOR"" a INNER JOIN """ & BaseHANA & """.""@ZCIN1"" b ON a.""ItemCode"" = b.""U_ItemCode"" " & _
                  "INNER JOIN " & _
                  " """ & BaseHANA & """.""OITM"" c ON b.""U_ItemCode"" = c.""ItemCode""" & _
                  " WHERE (b.""U_Qty"" <> 0) AND (" & _
                  " b.""U_Year"" = " & ano & ") AND (" & _
                  " YEAR(a.""CloseDate"") = " & ano & ") AND " & _
                  " (" & _
                        " a.""CloseDate"" IS NOT NULL AND a.""CmpltQty"" <> 0) AND (c.""ItemCode"" = '" & item_p & "')" & _
                  " GROUP BY a.""DocEntry"", a.""DocNum"", a.""ItemCode"", a.""CloseDate"", " & _
                  " a.""PlannedQty"", a.""CmpltQty"", c.""U_Origin"" " & _
                  " ORDER BY a.""ItemCode"", a.""CloseDate"" desc , a.""DocEntry"" DESC "
        Else
            ' Takes the order for the item with the highest DocEntry that closed in the year. TOP
            ' 1 then returns just one of its component lines: the one with the smallest component
            ' ItemCode. That line comes with its BaseQty, IssuedQty (as cantidad) and the
            ' component's U_Origin.
            sql = " SELECT TOP 1 MAX(W0.""CloseDate"") AS ""RlsDate"", W0.""DocEntry"", W0.""DocNum"", a.""U_Origin"", " & _
                  " W0.""Warehouse"", W0.""ItemCode"", W0.""CmpltQty"", W1.""ItemCode"" AS ItemDet, W1.""BaseQty"", W1.""IssuedQty"" AS cantidad " & _
                  " FROM """ & BaseHANA & """.""OWOR"" W0 " & _
                  " JOIN """ & BaseHANA & """.""WOR1"" W1 ON W0.""DocEntry"" = W1.""DocEntry"" " & _
                  " JOIN """ & BaseHANA & """.""OITM"" a ON a.""ItemCode"" = W1.""ItemCode"" " & _
                  " WHERE (YEAR(W0.""CloseDate"") = " & ano & ") AND (W0.""ItemCode"" = '" & item_p & "') " & _
                  "  GROUP BY W0.""DocEntry"", W0.""DocNum"", W0.""ItemCode"", W0.""Warehouse"", W1.""ItemCode"",W1.""BaseQty"", W1.""IssuedQty"" , W0.""CmpltQty"", a.""U_Origin"" " & _
                  " ORDER BY W0.""DocEntry"" DESC, " & _
                  " W0.""ItemCode"", W1.""ItemCode"" "
        End If

        Dim DTORD As DataTable = New DataTable
        Try
            DTORD = Me.DoQueryResultDT(sql)
            Return DTORD
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetOrdProd")
        End Try
        Return New DataTable
    End Function
    Public Function GetListOrd(Code_item As String, Ord_Prod As Int64) As DataTable
        ' Only Ord_Prod filters the rows, so every WOR1 line of that order is returned.
        Dim strsQLOCRD As String = "SELECT ""WOR1"".* FROM """ & BaseHANA & """.""WOR1"" WHERE (""DocEntry"" = " & Ord_Prod & ")"
        Dim dtlista As DataTable = New DataTable
        Try
            dtlista = Me.DoQueryResultDT(strsQLOCRD)
            Return dtlista
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetListOrd")
        End Try
        Return New DataTable
    End Function
    Public Function Getfactor_ext(ano As Integer) As DataTable
        ' Finds the year, currency and situation combinations in @ZCIN1 with a nonzero U_F_UntCst
        ' that have no @ZFAC1 factor yet. The LEFT JOIN plus b.U_ano IS NULL does this. For
        ' example, if 2020 records use USD/1 and EUR/2 and @ZFAC1 holds only 2020 USD 1, the
        ' result is the single row 2020, EUR, 2.
        Dim sql = "SELECT a.""U_Year"", a.""U_F_Currcy"", a.""U_F_Situac"" FROM """ & BaseHANA & """.""@ZCIN1"" a LEFT JOIN " & _
        """" & BaseHANA & """.""@ZFAC1"" b ON a.""U_F_Currcy"" = b.""U_moneda"" " & _
        "AND a.""U_Year"" = b.""U_ano"" AND  a.""U_F_Situac"" = b.""U_situac"" WHERE b.""U_ano"" IS NULL AND (a.""U_F_UntCst"" <> 0) " & _
        "AND (a.""U_Year"" = " & ano & ") GROUP BY a.""U_Year"", a.""U_F_Currcy"", a.""U_F_Situac"" "
        Dim dtlista As DataTable = New DataTable
        Try
            dtlista = Me.DoQueryResultDT(sql)
            Return dtlista
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Getfactor_ext")
        End Try
        Return New DataTable
    End Function
    Public Function GetGrupoBodega(grupo As String) As DataTable
        ' Groups @ZWHS1 by U_GrpCorr and keeps only groups whose U_KardexFg is 'Y'. Each group
        ' gets one row, with the alphabetically smallest Name standing for it.
        Dim sql = "SELECT ""U_GrpCorr"" AS Grupo, MIN(DISTINCT ""Name"") AS ""Name"", ""U_KardexFg"" AS ""U_KardexFg"" FROM """ & BaseHANA & """.""@ZWHS1"" " & _
                  "GROUP BY ""U_GrpCorr"", ""U_KardexFg"" HAVING ""U_KardexFg"" = 'Y'"
        Dim dtlista As DataTable = New DataTable
        Try
            dtlista = Me.DoQueryResultDT(sql)
            Return dtlista
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetGrupoBodega")
        End Try
        Return New DataTable
    End Function
    Public Function InsertZFAC1(ano As Integer, moneda As String, situac As Integer, factor As String) As Integer
        moneda = Replace(moneda, "'", "''")
        Try
            ' Code and Name are both built from year, currency and situation in that order. For
            ' 2023, USD and 2 they give '2023USD2', so the same three values always produce the
            ' same Code. The factor is stored as text with a comma turned into a dot, so "1,25" is
            ' saved as '1.25'.
            Dim strsQLINSERT As String = "INSERT INTO """ & _
            BaseHANA & """.""@ZFAC1""(""Code"", ""Name"", ""U_ano"", ""U_moneda"", ""U_situac"", ""U_factor"") " & _
                        " VALUES ( '" & ano & moneda & situac & "' ,'" & ano & moneda & situac & "', " & _
                        "" & ano & " ,'" & moneda & "', '" & situac & " ' , '" & factor.ToString.Replace(",", ".").Replace("'", "''") & "' )"
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsQLINSERT)
            Call LiberarObjetos(oRss)
            ' On success the function returns 1. When an exception is caught, no Return runs, so
            ' Visual Basic returns 0.
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Call LiberarObjetos(oRss)
        End Try
    End Function
    Public Function DeleteZFAC1(ano As Integer, moneda As String, situac As Integer) As Integer
        moneda = Replace(moneda, "'", "''")
        Try
            ' Removes every factor row for the year, currency and situation. Currency is quoted,
            ' while year and situation are numeric.
            Dim strsQlDELETE As String = "DELETE FROM """ & BaseHANA & """.""@ZFAC1"" " & _
            "WHERE ""U_moneda"" = '" & moneda & "' AND ""U_ano"" = " & ano & " AND ""U_situac"" = " & situac & " "
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsQlDELETE)
            Call LiberarObjetos(oRss)
            ' Returns 1 once the statement runs, even when no row matched. When an exception is
            ' caught, it returns 0.
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Call LiberarObjetos(oRss)
        End Try
    End Function
    Public Function UpdateZFAC1(ano As Integer, moneda As String, situac As Integer, factor As String) As Integer
        moneda = Replace(moneda, "'", "''")
        Try
            ' The factor is turned into an invariant number before it is placed unquoted in SQL.
            ' For example, "1,25" becomes "1.25" and "1e-3" becomes "0.001". "1.234,5" becomes
            ' "1.234.5", which fails to parse. That throws, so the message is shown, nothing is
            ' updated, and the function returns 0.
            Dim factorNum As String = Decimal.Parse(factor.ToString.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
            ' Updates U_factor on the rows that match the year, currency and situation. If no row
            ' exists, nothing changes, and the function still returns 1.
            Dim strsqlupdate As String = "UPDATE """ & BaseHANA & """.""@ZFAC1"" SET ""U_factor"" = " & factorNum & " WHERE ""U_moneda"" = '" & moneda & "' AND ""U_ano"" = " & ano & " AND ""U_situac"" = " & situac & ""
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsqlupdate)
            Call LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Call LiberarObjetos(oRss)
        End Try
    End Function
End Class
