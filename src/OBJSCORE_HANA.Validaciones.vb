' Runs a set of validation queries against the HANA schema named by BaseHANA and returns each
' result as a DataTable listing the items, warehouses, suppliers, currencies, years or item groups
' that a check flags. Most methods build one SQL string, with the year or other parameters
' concatenated in, and run it through DoQueryResultDT; on an exception they show the message plus
' the method name in a MessageBox and return whatever table they hold. GetInconsistenciaSaldos is
' the exception to the single-query pattern: it drops, creates, reads and drops again three
' temporary tables, taking a new recordset from diCnn into the shared oRss field for each
' statement and releasing it with LiberarObjetos. GetItemSinBodg takes a pricesys flag compared
' with "Y", the same form of value that GetPriceSys reads.
Partial Public Class OBJSCORE_HANA

    Public Function GetAnosZCIN1() As DataTable
        Dim sSql As String = " SELECT IFNULL(""U_Year"",0) ""U_Year"" FROM """ & BaseHANA & """.""@ZCIN1"" GROUP BY ""U_Year"" ORDER BY ""U_Year"" DESC "
        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(sSql)
            ' On success the method returns here. On failure control falls through to the final
            ' assignment, which returns the empty table created above.
            GetAnosZCIN1 = oDt
            Exit Function
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetAnosZCIN1")
        End Try

        GetAnosZCIN1 = oDt
    End Function

    Public Function GetPriceSys() As DataTable
        ' TOP 1 keeps the result to a single row. A null PriceSys is returned as 'N', so a caller
        ' that tests for "Y" treats a missing value as not set.
        Dim sSql As String = " SELECT TOP 1 IFNULL(""PriceSys"", 'N') ""PriceSys"" FROM """ & BaseHANA & """.""OADM"" "
        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetPriceSys")
        End Try

        GetPriceSys = oDt
    End Function

    Public Function GetItemSinBodg(ano As Integer, pricesys As String) As DataTable
        Dim sSql As String

        ' With pricesys "Y", an item is flagged when its DfltWH matches no OWHS code, with null
        ' compared as ''. Otherwise it is flagged only when DfltWH is blank or null and GLMethod
        ' is 'W'. In both branches GROUP BY removes the duplicates that several @ZCIN1 rows for
        ' one item would produce.
        If pricesys = "Y" Then
            sSql = " SELECT a.""ItemCode"" , a.""ItemName"" " _
                         & "FROM """ & BaseHANA & """.""@ZCIN1"" c , """ & BaseHANA & """.""OITM"" a  " _
                         & "WHERE c.""U_Qty"" > 0 AND c.""U_Year"" = " & ano _
                         & " AND c.""U_ItemCode"" = a.""ItemCode"" AND a.""InvntItem"" = 'Y' " _
                         & " AND NOT EXISTS( SELECT b.""WhsCode"" FROM """ & BaseHANA & """.""OWHS"" b WHERE b.""WhsCode"" = IFNULL(a.""DfltWH"",'')) " _
                         & " GROUP BY a.""ItemCode"" , a.""ItemName"" "
        Else
            sSql = " SELECT a.""ItemCode"" , a.""ItemName"" " _
                    & "FROM """ & BaseHANA & """.""@ZCIN1"" c , """ & BaseHANA & """.""OITM"" a  " _
                    & "WHERE c.""U_Qty"" > 0 AND c.""U_Year"" = " & ano _
                    & " AND c.""U_ItemCode"" = a.""ItemCode"" AND a.""InvntItem"" = 'Y' " _
                    & " AND IFNULL(a.""DfltWH"",'') = '' AND a.""GLMethod"" = 'W' " _
                    & " GROUP BY a.""ItemCode"" , a.""ItemName"" "
        End If

        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetItemSinBodg")
            ' Exit Function here leaves the return value unassigned, so on error the caller
            ' receives Nothing instead of an empty DataTable.
            Exit Function
        End Try

        GetItemSinBodg = oDt
    End Function

    Public Function GetItemSinOrigen(ano As Integer) As DataTable
        Dim sSql As String = " SELECT b.""ItemCode"" , b.""ItemName"" " _
                                    & "FROM """ & BaseHANA & """.""@ZCIN1"" a, """ & BaseHANA & """.""OITM"" b  " _
                                    & "WHERE a.""U_Qty"" > 0 AND a.""U_Year"" = " & ano _
                                    & " AND a.""U_ItemCode"" = b.""ItemCode"" " _
                                    & " AND b.""InvntItem"" = 'Y' AND IFNULL(b.""U_Origin"", '') NOT IN ('N', 'P', 'L', 'I') "

        oRss = DirectCast(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        LiberarObjetos(oRss)
        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetItemSinOrigen")
        End Try

        GetItemSinOrigen = oDt
    End Function


    Public Function GetItemSinMoneda(ano As Integer) As DataTable
        Dim sSql As String = " SELECT a.""ItemCode"" , a.""ItemName"" " _
                                    & "FROM """ & BaseHANA & """.""@ZCIN1"" c , """ & BaseHANA & """.""OITM"" a  " _
                                    & "WHERE c.""U_Qty"" > 0 AND c.""U_Year"" = " & ano _
                                    & " AND c.""U_ItemCode"" = a.""ItemCode"" " _
                                    & " AND a.""InvntItem"" = 'Y' AND not exists( SELECT b.""CurrCode"" " _
                                    & " FROM """ & BaseHANA & """.""OCRN"" b WHERE b.""CurrCode"" = IFNULL(a.""U_Currency"",'')) "

        oRss = DirectCast(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        LiberarObjetos(oRss)
        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetItemSinMoneda")
        End Try

        GetItemSinMoneda = oDt
    End Function

    Public Function GetItemBloqueados() As DataTable
        ' This check ignores the year: it lists inventory items marked frozenFor = 'Y' that still
        ' have OnHand above zero.
        Dim sSql As String = " SELECT ""ItemCode"", ""ItemName"" FROM """ & BaseHANA & """.""OITM"" WHERE ""InvntItem"" = 'Y' AND ""frozenFor"" = 'Y' AND ""OnHand"" > 0 "
        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetItemBloqueados")
        End Try

        GetItemBloqueados = oDt
    End Function

    Public Function GetBodegasSinFlag() As DataTable
        ' A warehouse is listed unless U_InRev_fg is exactly 'N' or 'Y'. Null becomes '' and is
        ' therefore listed.
        Dim sSql As String = " SELECT ""WhsCode"", ""WhsName"" FROM """ & BaseHANA & """.""OWHS"" WHERE IFNULL(""U_InRev_fg"", '') not in('N', 'Y') "
        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(sSql)
            GetBodegasSinFlag = oDt
            Exit Function
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetBodegasSinFlag")
        End Try

        GetBodegasSinFlag = oDt
    End Function

    Public Function GetBodegasFlagNconMov(ano As Integer) As DataTable
        ' Lists warehouses flagged 'N' that still have at least one OINM row with TransType 18, 20
        ' or 69 dated in year ano. EXISTS checks each warehouse once, so a warehouse appears a
        ' single time however many movements it has.
        Dim sSql As String = " SELECT a.""WhsCode"", a.""WhsName""" _
                    & " FROM """ & BaseHANA & """.""OWHS"" a" _
                    & " WHERE a.""U_InRev_fg"" = 'N' AND  EXISTS (" _
                    & " SELECT b.""Warehouse""" _
                    & " FROM """ & BaseHANA & """.""OINM"" b" _
                    & " WHERE b.""TransType"" IN (18,20,69) " _
                    & " AND b.""Warehouse"" = a.""WhsCode"" AND YEAR(""DocDate"") = " & ano & " )" _
                    & " GROUP BY a.""WhsCode"", a.""WhsName"" "
        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetBodegasFlagNconMov")
        End Try

        GetBodegasFlagNconMov = oDt
    End Function

    Public Function GetProveedoresSinTipo() As DataTable
        ' Lists suppliers (CardType 'S') whose U_Tipo is null, blank or anything other than 'N' or
        ' 'E'.
        Dim sSql As String = " SELECT ""CardCode"" , ""CardName""" _
                                    & " FROM """ & BaseHANA & """.""OCRD"" WHERE ""CardType"" = 'S' AND IFNULL(""U_Tipo"", '') NOT IN ('N', 'E') "
        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetProveedoresSinTipo")
        End Try

        GetProveedoresSinTipo = oDt
    End Function

    ''' <summary>
    ''' Finds inventory items whose OnHand in OITM differs from the sum of OnHand over their OITW
    ''' rows. For example, OITM OnHand 10 with OITW rows of 4 and 5 sums to 9, so the item is
    ''' listed. An item with no OITW rows is absent from #T2 and drops out of the join that builds
    ''' #T3.
    ''' </summary>
    Public Function GetInconsistenciaSaldos() As DataTable
        ' Removes any #T1, #T2 and #T3 left from an earlier run before they are created again.
        ' Each drop has its own Try, so an error such as the table not existing is ignored and the
        ' next drop still runs. The DROP text is passed as a quoted argument to
        ' SP_PROCEDIMIENTO_HANA.
        Try
            Dim [cstr] As String

            oRss = DirectCast(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            [cstr] = "DROP TABLE """ & BaseHANA & """.""#T1"""
            [cstr] = "CALL SP_PROCEDIMIENTO_HANA ('" & [cstr] & "')"
            oRss.DoQuery([cstr])
            LiberarObjetos(oRss)
        Catch ex As Exception
            LiberarObjetos(oRss)
        End Try

        Try
            Dim [cstr] As String
            oRss = DirectCast(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            [cstr] = "DROP TABLE """ & BaseHANA & """.""#T2"""
            [cstr] = "CALL SP_PROCEDIMIENTO_HANA ('" & [cstr] & "')"
            oRss.DoQuery([cstr])
            LiberarObjetos(oRss)
        Catch ex As Exception
            LiberarObjetos(oRss)
        End Try

        Try
            Dim [cstr] As String
            oRss = DirectCast(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            [cstr] = "DROP TABLE """ & BaseHANA & """.""#T3"""
            [cstr] = "CALL SP_PROCEDIMIENTO_HANA ('" & [cstr] & "')"
            oRss.DoQuery([cstr])
            LiberarObjetos(oRss)
        Catch ex As Exception
            LiberarObjetos(oRss)
        End Try

        Dim oDt As New DataTable
        ' These statements must run in order: #T3 is built from #T1 and #T2, and the final select
        ' reads #T3.
        Dim cstr1 As String = " CREATE local temporary table """ & BaseHANA & """.""#T1"" AS (" _
                                & " SELECT ""ItemCode"", ""OnHand"" FROM """ & BaseHANA & """.""OITM"" WHERE ""InvntItem"" = 'Y' ) "
        Dim cstr2 As String = " CREATE local temporary table """ & BaseHANA & """.""#T2"" AS (" _
                                & " SELECT a.""ItemCode"", SUM(a.""OnHand"") ""sumonhand"" FROM """ & BaseHANA & """.""OITW"" a, """ & BaseHANA & """.""OITM"" b " _
                                & " WHERE a.""ItemCode"" = b.""ItemCode"" AND b.""InvntItem"" = 'Y' GROUP BY a.""ItemCode"" ) "
        Dim cstr3 As String = " CREATE local temporary table """ & BaseHANA & """.""#T3"" AS (" _
                                & " SELECT a.""ItemCode"" FROM """ & BaseHANA & """.""#T1"" a, """ & BaseHANA & """.""#T2"" b" _
                                & " WHERE a.""ItemCode"" = b.""ItemCode"" " _
                                & " AND a.""OnHand"" <> b.""sumonhand"" ) "
        Dim sSql As String = " SELECT a.""ItemCode"", b.""ItemName"" FROM """ & BaseHANA & """.""#T3"" a, """ & BaseHANA & """.""OITM"" b" _
                                    & " WHERE a.""ItemCode"" = b.""ItemCode"" "

        Try
            ' Each statement takes a fresh recordset into the shared oRss field and releases it
            ' straight after, so no recordset stays open between steps.
            oRss = DirectCast(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oRss.DoQuery(cstr1)
            LiberarObjetos(oRss)
            oRss = DirectCast(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oRss.DoQuery(cstr2)
            LiberarObjetos(oRss)
            oRss = DirectCast(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oRss.DoQuery(cstr3)
            LiberarObjetos(oRss)
            oRss = DirectCast(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oDt = DoQueryResultDT(sSql)
            LiberarObjetos(oRss)

            ' Drops the three temporary tables again once the result has been read into oDt. As in
            ' the opening block, errors from these drops are swallowed.
            Try
                Dim [cstr] As String
                oRss = DirectCast(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                [cstr] = "DROP TABLE """ & BaseHANA & """.""#T1"""
                [cstr] = "CALL SP_PROCEDIMIENTO_HANA ('" & [cstr] & "')"
                oRss.DoQuery([cstr])
                LiberarObjetos(oRss)
            Catch ex As Exception
                LiberarObjetos(oRss)
            End Try

            Try
                Dim [cstr] As String
                oRss = DirectCast(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                [cstr] = "DROP TABLE """ & BaseHANA & """.""#T2"""
                [cstr] = "CALL SP_PROCEDIMIENTO_HANA ('" & [cstr] & "')"
                oRss.DoQuery([cstr])
                LiberarObjetos(oRss)
            Catch ex As Exception
                LiberarObjetos(oRss)
            End Try

            Try
                Dim [cstr] As String
                oRss = DirectCast(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                [cstr] = "DROP TABLE """ & BaseHANA & """.""#T3"""
                [cstr] = "CALL SP_PROCEDIMIENTO_HANA ('" & [cstr] & "')"
                oRss.DoQuery([cstr])
                LiberarObjetos(oRss)
            Catch ex As Exception
                LiberarObjetos(oRss)
            End Try

            GetInconsistenciaSaldos = oDt

        Catch ex As Exception
            LiberarObjetos(oRss)
            MessageBox.Show(ex.Message & " GetInconsistenciaSaldos")
        End Try
        GetInconsistenciaSaldos = oDt
    End Function

    Public Function GetItemCancelados() As DataTable
        ' This check ignores the year: it lists inventory items with Canceled = 'Y' whose OnHand
        ' is still above zero.
        Dim sSql As String = " SELECT ""ItemCode"", ""ItemName"" FROM """ & BaseHANA & """.""OITM"" WHERE ""InvntItem"" = 'Y' AND ""OnHand"" > 0 AND ""Canceled"" = 'Y' "
        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetItemCancelados")
        End Try

        GetItemCancelados = oDt
    End Function

    Public Function Getoinm(ano As Integer) As DataTable
        ' Returns the distinct BaseCurr values in OINM_EXX for rows of TransType 18, 20 or 69
        ' dated in year ano.
        Dim sSql As String = " SELECT ""BaseCurr"" FROM """ & BaseHANA & """.""OINM_EXX"" WHERE YEAR(""DocDate"") = " & ano & " AND ""TransType"" in (18,20,69) " _
                                        & " GROUP BY ""BaseCurr"" "
        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetOINM")
        End Try

        Getoinm = oDt
    End Function

    Public Function GetZFAC1(ano As Integer, moneda As String, tipo As Integer) As DataTable
        ' Single quotes in moneda are doubled before concatenation, so a value such as A'B is sent
        ' as 'A''B'. ano and tipo are Integers and go in unquoted. A non-empty result means a
        ' matching @ZFAC1 row exists.
        Dim sSql As String = " SELECT ""U_moneda"" FROM """ & BaseHANA & """.""@ZFAC1""" _
                                        & " WHERE ""U_ano"" = " & ano & " AND ""U_moneda"" = '" & Replace(moneda, "'", "''") & "' AND ""U_situac"" = " & tipo
        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZFAC1")
        End Try

        GetZFAC1 = oDt
    End Function

    Public Function GetVALIDAZFAC1(ano As Integer) As DataTable
        ' Lists the currencies of items with OINM movements of types 18, 20 or 69 in year ano that
        ' have no @ZFAC1 row for that year. A null U_Currency never satisfies the equality in NOT
        ' EXISTS, so it comes out as a null row. GROUP BY returns each currency once.
        Dim sSql As String = " SELECT B.""U_Currency"" FROM """ & BaseHANA & """.""OINM"" A, """ & BaseHANA & """.""OITM"" B " _
                                        & " WHERE YEAR(A.""DocDate"") = " & ano & " AND A.""TransType"" IN (18,20,69) " _
                                        & " AND A.""ItemCode"" = B.""ItemCode"" AND NOT EXISTS ( SELECT C.""U_moneda"" " _
                                        & " FROM """ & BaseHANA & """.""@ZFAC1"" C WHERE ""U_ano"" = " & ano & " AND C.""U_moneda"" = B.""U_Currency"" " _
                                        & " )  GROUP BY B.""U_Currency""  "
        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetVALIDAZFAC1")
        End Try

        GetVALIDAZFAC1 = oDt
    End Function

    Public Function GetNivelGrupos(ano As Integer) As DataTable
        ' Lists the item groups of inventory items in @ZCIN1 for the year with a positive quantity
        ' and GLMethod 'C' where any of StockAct, StockRvAct or StkRvOfAc is null or blank. Each
        ' group code appears once because of GROUP BY.
        Dim sSql = "SELECT c.""ItmsGrpCod"" FROM """ & BaseHANA & """.""@ZCIN1"" A, """ & BaseHANA & """.""OITM"" B, """ & BaseHANA & """.""OITB"" c " _
            & " WHERE ( A.""U_Year"" = " & ano & " AND a.""U_Qty"" > 0  AND A.""U_ItemCode"" = B.""ItemCode"" AND b.""InvntItem"" = 'Y'  " _
            & " And A.""U_ItemCode"" = B.""ItemCode""   " _
            & " And b.""InvntItem"" = 'Y'   " _
            & " And b.""GLMethod"" = 'C' AND b.""ItmsGrpCod"" = c.""ItmsGrpCod"" )  " _
            & " And (IFNULL(C.""StockAct"", '') = '' OR IFNULL(C.""StockRvAct"", '') = ''  " _
            & " OR IFNULL(C.""StkRvOfAc"", '') = '') GROUP BY c.""ItmsGrpCod""  "
        Dim oDt As New DataTable

        Try
            oDt = DoQueryResultDT(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetNivelGrupos")
        End Try

        GetNivelGrupos = oDt
    End Function

End Class
