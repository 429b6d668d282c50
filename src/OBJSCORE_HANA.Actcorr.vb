' Selects, for one year, the @ZCIN1 cost lines whose stored unit cost is at least one unit away
' from the computed unit cost, along with the inventory, revaluation and offset accounts for each
' line. GetZCIN1_Actcorr picks one of four HANA queries from two switches. gKardexIFRS chooses
' whether accounts come from @OACT_IFRS or from the standard OITW, OWHS and OITB account columns.
' costoporbodega chooses whether lines are matched to their own warehouse or to the item's default
' warehouse. Every variant applies the same row filters and ordering and returns the same tw_, ow_
' and tb_ account aliases plus GLMethod, so callers read the result the same way whichever branch
' ran.
Partial Public Class OBJSCORE_HANA


    ''' <summary>
    ''' Rows come back ordered by branch, item and computed unit cost. ano is an Integer spliced
    ''' into the SQL as a number, so it needs no quoting. str_valid_for is spliced into the WHERE
    ''' clause as raw SQL between other conditions, so it must be a fragment that is valid at that
    ''' spot, such as one starting with AND. If the query throws, the error is shown in a message
    ''' box and an empty DataTable is returned instead of an exception.
    ''' </summary>
    Public Function GetZCIN1_Actcorr(ByVal ano As Integer, ByVal costoporbodega As Boolean) As DataTable
        ACTUALIZAR_TABLA_BRANCH()
        Dim sql As String
        ' In IFRS mode each account comes from @OACT_IFRS, joined once per role by U_Tipo. Types 1
        ' and 2 match the item group code converted to text, 3 and 4 match the warehouse, and 5
        ' and 6 match the item code. Each even type feeds both the _stk_rval and _stk_off columns.
        ' All of these are LEFT JOINs, so a missing mapping gives NULL instead of dropping the
        ' line.
        If gKardexIFRS = True Then
            ' Per-warehouse costing matches each line through OITW on its own U_Wh. The inner
            ' joins to OITW, OITM, OWHS and OITB drop any line whose item, warehouse or group row
            ' is absent.
            If costoporbodega = True Then
                ' In the @ZBPL1 join, a ZB1 row with a NULL U_BPLId matches every line, and any
                ' other ZB1 row matches only lines with the same U_BPLId. The inner join to @ZBPL2
                ' then keeps only lines whose matched ZB1 user appears there, so lines with no ZB1
                ' match are dropped. DISTINCT collapses repeats caused by several matching users.
                sql = " SELECT  DISTINCT  " &
                """@ZCIN1"".""U_BPLId""," &
                " CTASOITB.""U_Valor"" AS tb_BalInvntAc,CTASOITM.""U_Valor"" AS tw_BalInvntAc,CTASOWHS.""U_Valor"" AS ow_BalInvntAc,CTASOITBCM.""U_Valor"" AS tb_stk_rval,CTASOITMCM.""U_Valor"" AS tw_stk_rval,CTASOWHSCM.""U_Valor"" AS ow_stk_rval,CTASOITBCM.""U_Valor"" AS tb_stk_off,CTASOITMCM.""U_Valor"" AS tw_stk_off,CTASOWHSCM.""U_Valor"" AS ow_stk_off, " &
                """" & BaseHANA & """.""@ZCIN1"".*, ""OITM"".""GLMethod"" AS GLMethod FROM  " &
                " """ & BaseHANA & """.""@ZCIN1""    " &
                " JOIN  """ & BaseHANA & """.""OITW"" ON  """ & BaseHANA & """.""@ZCIN1"".""U_ItemCode"" = """ & BaseHANA & """.""OITW"".""ItemCode""  AND """ & BaseHANA & """.""@ZCIN1"".""U_Wh"" = """ & BaseHANA & """.""OITW"".""WhsCode"" " &
                " INNER JOIN  """ & BaseHANA & """.""OITM"" ON ""OITW"".""ItemCode"" = ""OITM"".""ItemCode""   " &
                "   JOIN  """ & BaseHANA & """.""OWHS"" ON """ & BaseHANA & """.""OITW"".""WhsCode"" = OWHS.WhsCode   " &
                "   JOIN  """ & BaseHANA & """.""OITB"" ON ""OITM"".""ItmsGrpCod"" = ""OITB"".""ItmsGrpCod""  " &
                "Left JOIN  """ & BaseHANA & """.""@OACT_IFRS"" CTASOITM ON CTASOITM.""U_Valor2"" = ""@ZCIN1"".""U_ItemCode"" And CTASOITM.""U_Tipo"" = '5' " &
                "Left JOIN  """ & BaseHANA & """.""@OACT_IFRS"" CTASOWHS ON CTASOWHS.""U_Valor2"" = ""@ZCIN1"".""U_Wh"" AND CTASOWHS.""U_Tipo"" = '3' " &
                "Left JOIN  """ & BaseHANA & """.""@OACT_IFRS"" CTASOITB ON CTASOITB.""U_Valor2"" = CONVERT(nvarchar(100),""OITB"".""ItmsGrpCod"") AND CTASOITB.""U_Tipo""  = '1' " &
                "Left JOIN  """ & BaseHANA & """.""@OACT_IFRS"" CTASOITMCM ON CTASOITMCM.""U_Valor2"" = ""@ZCIN1"".""U_ItemCode"" AND CTASOITMCM.""U_Tipo"" = '6' " &
                "Left JOIN  """ & BaseHANA & """.""@OACT_IFRS"" CTASOWHSCM ON CTASOWHSCM.""U_Valor2"" = ""@ZCIN1"".""U_Wh"" AND CTASOWHSCM.""U_Tipo"" = '4' " &
                "Left JOIN  """ & BaseHANA & """.""@OACT_IFRS"" CTASOITBCM ON CTASOITBCM.""U_Valor2"" = CONVERT(nvarchar(100),""OITB"".""ItmsGrpCod"") AND CTASOITBCM.""U_Tipo"" = '2' " &
               "LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN  (-1) ELSE ""@ZCIN1"".""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL2"") ZB2 ON  ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr""  " &
                "WHERE ""@ZCIN1"".""U_Qty"" > 0) " & str_valid_for & " And (""OITM"".""frozenFor"" = 'N')  AND (""@ZCIN1"".""U_UnitCost"" <> ROUND(""@ZCIN1"".""U_C_UntCst"",2))   AND (""@ZCIN1"".""U_C_UntCst""  <> 0 )  AND (""@ZCIN1"".""U_Origin"" <> 'L')  AND (""@ZCIN1"".""U_Year"" =   " & ano & "  )  AND ( ""OITM"".""EvalSystem"" = 'A') " &
                " AND ( (""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") >= 1 OR ( ""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") <= -1) ORDER BY ""@ZCIN1"".""U_BPLId"", ""@ZCIN1"".""U_ItemCode"", ""@ZCIN1"".""U_C_UntCst"" "
            Else
                ' Item-level costing starts from OITM, takes the warehouse from the item's DfltWH,
                ' and right-joins @ZCIN1 on item code. As a result, warehouse accounts, including
                ' IFRS types 3 and 4, follow the default warehouse and not U_Wh. tb_GrpCod is
                ' returned only in this mode.
                sql = " SELECT DISTINCT  TOP 100 PERCENT  ""@ZCIN1"".""U_BPLId"", " &
                " ""CTASOITB"".""U_Valor"" AS tb_BalInvntAc, ""CTASOITM"".""U_Valor"" AS tw_BalInvntAc, ""CTASOWHS"".""U_Valor"" AS ow_BalInvntAc, """ &
                "CTASOITBCM.""U_Valor"" AS tb_stk_rval, ""CTASOITMCM.""U_Valor"" AS tw_stk_rval, ""CTASOWHSCM.""U_Valor"" AS ow_stk_rval, """ &
                "CTASOITBCM.""U_Valor"" AS tb_stk_off, ""CTASOITMCM.""U_Valor"" AS tw_stk_off, ""CTASOWHSCM.""U_Valor"" AS ow_stk_off,  """ & BaseHANA & """.""@ZCIN1"".*, ""OITM"".""ItmsGrpCod"" AS tb_GrpCod,  ""OITM"".""GLMethod"" AS GLMethod " &
                "FROM """ & BaseHANA & """.""OITM"" LEFT OUTER JOIN   """ & BaseHANA & """.""OWHS"" ON ""OITM"".DfltWH = " &
                """OWHS"".""WhsCode"" RIGHT OUTER JOIN """ & BaseHANA & """.""@ZCIN1"" ON ""OITM"".""ItemCode"" = ""@ZCIN1"".""U_ItemCode"" LEFT OUTER JOIN  " &
                """" & BaseHANA & """.""OITW"" ON ""OITM"".""ItemCode"" = ""OITW"".""ItemCode"" AND ""OWHS"".""WhsCode"" = ""OITW"".""WhsCode"" LEFT OUTER JOIN  """ & BaseHANA & """.""OITB"" ON ""OITM"".""ItmsGrpCod"" = ""OITB"".""ItmsGrpCod""  " &
                "Left JOIN  """ & BaseHANA & """.""@OACT_IFRS"" ""CTASOITM"" ON ""CTASOITM"".""U_Valor2"" = ""@ZCIN1"".""U_ItemCode"" AND ""CTASOITM"".""U_Tipo"" = '5' " &
                "Left JOIN  """ & BaseHANA & """.""@OACT_IFRS"" ""CTASOWHS"" ON ""CTASOWHS"".""U_Valor2"" = ""OITM"".""DfltWH"" AND ""CTASOWHS"".""U_Tipo"" = '3' " &
                "Left JOIN  """ & BaseHANA & """.""@OACT_IFRS"" ""CTASOITB"" ON ""CTASOITB"".""U_Valor2"" = CONVERT(nvarchar(100),""OITB"".""ItmsGrpCod"") AND ""CTASOITB"".""U_Tipo""  = '1' " &
                "Left JOIN  """ & BaseHANA & """.""@OACT_IFRS"" ""CTASOITMCM"" ON ""CTASOITMCM"".""U_Valor2"" = ""@ZCIN1"".""U_ItemCode"" AND ""CTASOITMCM"".""U_Tipo"" = '6' " &
                "Left JOIN  """ & BaseHANA & """.""@OACT_IFRS"" ""CTASOWHSCM"" ON ""CTASOWHSCM"".""U_Valor2"" = ""OITM"".""DfltWH"" AND ""CTASOWHSCM"".""U_Tipo"" = '4' " &
                "Left JOIN  """ & BaseHANA & """.""@OACT_IFRS"" ""CTASOITBCM"" ON ""CTASOITBCM"".""U_Valor2"" = CONVERT(nvarchar(100),OITB.ItmsGrpCod) AND CTASOITBCM.U_Tipo = '2' " &
                "LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE """ &
                "@ZCIN1"".""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr""  " &
                "WHERE (""@ZCIN1"".""U_Origin"" <> 'L') AND (""OITM"".EvalSystem = 'A') AND (""@ZCIN1"".""U_Qty"" > 0) AND (""@ZCIN1"".""U_Year"" = " & ano & ") AND " &
                " (""@ZCIN1"".""U_UnitCost"" <> ROUND(""@ZCIN1"".""U_C_UntCst"",2))  AND  (""OITM"".""frozenFor"" = 'N')  " & str_valid_for & " AND (""@ZCIN1"".""U_C_UntCst"" " & " <> 0 ) AND " &
                " ((""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") >= 1 OR (""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") <= -1) " &
                "ORDER BY ""@ZCIN1"".""U_BPLId"", ""@ZCIN1"".""U_ItemCode"", ""@ZCIN1"".""U_C_UntCst"" "

            End If

        Else
            ' Non-IFRS mode reads the accounts directly from the StokRvlAct, StkOffsAct and
            ' BalInvntAc columns of OITW (tw_), OWHS (ow_) and OITB (tb_).
            If costoporbodega = True Then
                ' A line is kept only if the cost gap is at least 1 in either direction. For
                ' example, U_UnitCost 10.00 with U_C_UntCst 8.50 gives 1.50 and passes, while
                ' 10.00 with 9.40 gives 0.60 and fails. The separate ROUND test also drops lines
                ' whose cost equals the computed cost rounded to two decimals. This variant has no
                ' DISTINCT, so a line can appear once per matching @ZBPL1 and @ZBPL2 pair.
                sql = "SELECT ""@ZCIN1"".*,  " &
                    """OITW"".""StokRvlAct"" AS tw_stk_rval, """ &
                    "OITW"".""StkOffsAct"" AS tw_stk_off, """ &
                    "OITW"".""BalInvntAc"" AS tw_BalInvntAc,  """ &
                    "OWHS"".""StokRvlAct"" AS ow_stk_rval, """ &
                    "OWHS"".""StkOffsAct"" AS ow_stk_off, """ &
                    "OWHS"".""BalInvntAc"" AS ow_BalInvntAc,  """ &
                    "OITB"".""StokRvlAct"" AS tb_stk_rval, """ &
                    "OITB"".""StkOffsAct"" AS tb_stk_off, """ &
                    "OITB"".""BalInvntAc"" AS tb_BalInvntAc, """ &
                    "OITM"".""GLMethod"" AS ""GLMethod""  " &
                 "FROM """ & BaseHANA & """.""@ZCIN1"" " &
                 "INNER JOIN  """ & BaseHANA & """.""OITW"" ON ""@ZCIN1"".""U_ItemCode"" = ""OITW"".""ItemCode"" AND ""@ZCIN1"".""U_Wh"" = ""OITW"".""WhsCode"" " &
                 "INNER JOIN  """ & BaseHANA & """.""OITM"" ON ""OITW"".""ItemCode"" = ""OITM"".""ItemCode"" " &
                 "INNER JOIN  """ & BaseHANA & """.""OWHS"" ON ""OITW"".""WhsCode"" = ""OWHS"".""WhsCode"" " &
                 "INNER JOIN  """ & BaseHANA & """.""OITB"" ON ""OITM"".""ItmsGrpCod"" = ""OITB"".""ItmsGrpCod""  " &
                 "LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL1"") ZB1 ON " &
                 " (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""@ZCIN1"".""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) " &
                 " JOIN (SELECT ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr""  " &
                 "WHERE (""@ZCIN1"".""U_Qty"" > 0) " & str_valid_for & " And (""OITM"".""frozenFor"" = 'N') " &
                 " AND (""@ZCIN1"".""U_UnitCost"" <> ROUND(""@ZCIN1"".""U_C_UntCst"",2)) " &
                 "  AND (""@ZCIN1"".""U_C_UntCst"" <> 0 ) " &
                 " AND (""@ZCIN1"".""U_Origin"" <> 'L') " &
                 " AND (""@ZCIN1"".""U_Year"" = " & ano & ") " &
                 " AND ( ""OITM"".""EvalSystem"" = 'A')" &
                 " AND ( (""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") >= 1 OR ( ""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") <= -1)" &
                 " ORDER BY ""@ZCIN1"".""U_BPLId"", ""@ZCIN1"".""U_ItemCode"", ""@ZCIN1"".""U_C_UntCst"""


            Else
                ' The OITW join needs both the item and its default warehouse, so the tw_ columns
                ' are NULL when the item has no stock row in that warehouse. Because @ZCIN1 is
                ' right-joined, a line with no OITM row would survive the join, but the OITM
                ' conditions in WHERE then filter it out.
                sql = "SELECT  ""@ZCIN1"".*," &
                     " ""OITM"".""ItmsGrpCod"" AS tb_GrpCod, " &
                     " ""OITW"".""StokRvlAct"" AS tw_stk_rval," &
                     " ""OITW"".""StkOffsAct"" AS tw_stk_off," &
                     " ""OITW"".""BalInvntAc"" AS tw_BalInvntAc,  ""OWHS"".""StokRvlAct"" AS ow_stk_rval," &
                     " ""OWHS"".""StkOffsAct"" AS ow_stk_off," &
                     " ""OWHS"".""BalInvntAc"" AS ow_BalInvntAc, " &
                     " ""OITB"".""StokRvlAct"" AS tb_stk_rval," &
                     " ""OITB"".""StkOffsAct"" AS tb_stk_off," &
                     " ""OITB"".""BalInvntAc"" AS tb_BalInvntAc, " &
                     " ""OITM"".""GLMethod"" AS ""GLMethod"" " &
                 "FROM """ & BaseHANA & """.""OITM"" LEFT OUTER JOIN " &
                 " """ & BaseHANA & """.""OWHS"" ON ""OITM"".""DfltWH"" = ""OWHS"".""WhsCode"" RIGHT OUTER JOIN " &
                 " """ & BaseHANA & """.""@ZCIN1"" ON ""OITM"".""ItemCode"" = ""@ZCIN1"".""U_ItemCode"" LEFT OUTER JOIN " &
                 " """ & BaseHANA & """.""OITW"" ON ""OITM"".""ItemCode"" = ""OITW"".""ItemCode"" And ""OWHS"".""WhsCode"" = ""OITW"".""WhsCode"" LEFT OUTER JOIN " &
                 " """ & BaseHANA & """.""OITB"" ON ""OITM"".""ItmsGrpCod"" = ""OITB"".""ItmsGrpCod"" " &
                 " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) " &
                 "ELSE ""@ZCIN1"".""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " &
                 " WHERE (""@ZCIN1"".""U_Origin"" <> 'L') AND (""OITM"".""EvalSystem"" = 'A') AND (""@ZCIN1"".""U_Qty"" > 0) AND (""@ZCIN1"".""U_Year"" = " & ano & ") AND " &
                 " (""@ZCIN1"".""U_UnitCost"" <> ROUND(""@ZCIN1"".""U_C_UntCst"",2)) " &
                 " AND (""OITM"".""frozenFor"" = 'N')  " &
                 str_valid_for & " AND (""@ZCIN1"".""U_C_UntCst"" <> 0 ) AND " &
                 " ((""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") >= 1 OR (""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") <= -1) " &
                 "ORDER BY ""@ZCIN1"".""U_BPLId"", ""@ZCIN1"".""U_ItemCode"", ""@ZCIN1"".""U_C_UntCst"""
            End If
        End If
        ' The table is created before the query runs so that an empty table, not Nothing, is
        ' returned when the query throws.
        Dim moDT As New DataTable
        Try
            moDT = DoQueryResultDT(sql)
        Catch ex As Exception
            ' The message carries the method name so this failure can be told apart from others;
            ' execution then continues and the empty table is returned.
            System.Windows.Forms.MessageBox.Show(ex.Message & " GetZCIN1_Actcorr")
        End Try
        Return moDT
    End Function


End Class
