' Loads the [@ZCIN1] cost lines of one year whose recorded unit cost and computed unit cost differ
' by at least 1, for items valued with EvalSystem 'A'. Each line comes with the inventory,
' revaluation and offset accounts it should post to. Both functions choose one of four SQL texts
' from two switches: Eventos.gKardexIFRS decides whether accounts come from [@OACT_IFRS] or from
' the group, warehouse and item-warehouse records, and costoporbodega decides whether a line is
' matched to its own warehouse U_Wh or to the item's default warehouse. Every variant applies the
' same row filter, the same branch filter through [@ZBPL1] and [@ZBPL2], and the same ordering by
' branch, item and computed cost. The rows come back as a DataTable from DoQueryResultDT, and a
' failing query is reported in a message box and yields an empty table.
Imports System.Data.SqlClient

Partial Public Class OBJSCORE_SQL

    Public Function GetZCIN1_Actcorr(ByVal ano As Integer, ByVal costoporbodega As Boolean) As DataTable

        ' Runs before the query on every call of this function; GetZCIN1_Actcorr_ampliada does not
        ' make this call.
        ACTUALIZAR_TABLA_BRANCH()

        ' All four texts share one WHERE filter: positive quantity, the given year, unfrozen items
        ' with EvalSystem 'A', origin other than 'L', non-zero computed cost U_C_UntCst, and a gap
        ' of at least 1 between U_UnitCost and U_C_UntCst. For example, 100.00 against 100.40
        ' passes the ROUND test but fails on the gap of -0.40, while 100.00 against 98.70 gives
        ' 1.30 and is kept. str_valid_for is pasted raw between these conditions, so its text must
        ' read as a further condition, and ano, being an Integer, goes in as plain digits.
        Dim sqlstr As String
        ' True reads every account from [@OACT_IFRS] rows selected by U_Tipo; False reads
        ' StokRvlAct, StkOffsAct and BalInvntAc directly from OITW, OWHS and OITB.
        If Eventos.gKardexIFRS = True Then
            ' True ties each line to the warehouse in its own U_Wh through inner joins, so a line
            ' whose item-warehouse, item, warehouse or group record is missing drops out of the
            ' result.
            If costoporbodega Then
                ' U_Tipo decides what U_Valor2 is matched against: 1 and 2 by item group code,
                ' converted to nvarchar to compare with the text key; 3 and 4 by warehouse; and 5
                ' and 6 by item. The stk_rval and stk_off columns of each prefix read the same
                ' alias (2, 4 or 6), so they carry the same account, and a left join leaves a
                ' column NULL when no mapping row exists. DISTINCT collapses rows repeated when
                ' several mapping or branch rows match.
                sqlstr =
                " SELECT  DISTINCT CTASOITB.U_Valor AS tb_BalInvntAc," &
                "CTASOITM.U_Valor AS tw_BalInvntAc," &
                "CTASOWHS.U_Valor AS ow_BalInvntAc," &
                "CTASOITBCM.U_Valor AS tb_stk_rval," &
                "CTASOITMCM.U_Valor AS tw_stk_rval," &
                "CTASOWHSCM.U_Valor AS ow_stk_rval," &
                "CTASOITBCM.U_Valor AS tb_stk_off," &
                "CTASOITMCM.U_Valor AS tw_stk_off," &
                "CTASOWHSCM.U_Valor AS ow_stk_off," &
                "[@ZCIN1].*," &
               "dbo.OITM.GLMethod AS GLMethod " &
                "FROM  [@ZCIN1] " &
                                    "                    JOIN OITW ON [@ZCIN1].U_ItemCode = OITW.ItemCode AND [@ZCIN1].U_Wh = OITW.WhsCode" &
                                " INNER JOIN OITM ON OITW.ItemCode = OITM.ItemCode" &
                                 " JOIN OWHS ON OITW.WhsCode = OWHS.WhsCode" &
                                " JOIN OITB ON OITM.ItmsGrpCod = OITB.ItmsGrpCod " &
                           " Left JOIN  [@OACT_IFRS] CTASOITM ON CTASOITM.U_Valor2 = [@ZCIN1].U_ItemCode AND CTASOITM.U_Tipo = '5'" &
                            " Left JOIN  [@OACT_IFRS] CTASOWHS ON CTASOWHS.U_Valor2 = [@ZCIN1].U_Wh AND CTASOWHS.U_Tipo = '3'" &
                            " Left JOIN  [@OACT_IFRS] CTASOITB ON CTASOITB.U_Valor2 = CONVERT(nvarchar(100),OITB.ItmsGrpCod) AND CTASOITB.U_Tipo  = '1'" &
                            " Left JOIN  [@OACT_IFRS] CTASOITMCM ON CTASOITMCM.U_Valor2 = [@ZCIN1].U_ItemCode AND CTASOITMCM.U_Tipo = '6'" &
                            " Left JOIN  [@OACT_IFRS] CTASOWHSCM ON CTASOWHSCM.U_Valor2 = [@ZCIN1].U_Wh AND CTASOWHSCM.U_Tipo = '4'" &
                            " Left JOIN  [@OACT_IFRS] CTASOITBCM ON CTASOITBCM.U_Valor2 = CONVERT(nvarchar(100),OITB.ItmsGrpCod) AND CTASOITBCM.U_Tipo = '2' " &
                "LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) " &
                " THEN (-1) ELSE [@ZCIN1].U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) " &
                " JOIN (SELECT U_BPLUsr FROM [@ZBPL2] ) ZB2 ON " &
                " ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                " WHERE ([@ZCIN1].U_Qty > 0) " & str_valid_for & " AND (OITM.frozenFor = 'N')  " &
               "AND ([@ZCIN1].U_UnitCost <> ROUND([@ZCIN1].U_C_UntCst,2))  " &
                " AND ([@ZCIN1].U_C_UntCst  <> 0 )  AND ([@ZCIN1].U_Origin <> 'L') " &
                " AND ([@ZCIN1].U_Year =   " & ano & "  )  AND ( OITM.EvalSystem = 'A') " &
                " AND ( ([@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) >= 1 OR ( [@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) <= -1)" &
                " ORDER BY [@ZCIN1].U_BPLId, [@ZCIN1].U_ItemCode, [@ZCIN1].U_C_UntCst "
            Else
                ' Here the line is reached from OITM through a right outer join, and the warehouse
                ' side is the item's default warehouse DfltWH, so OWHS, OITW and the U_Tipo 3 and
                ' 4 accounts all key on it rather than on U_Wh. Lines whose item has no OITM
                ' record still fall out, because the WHERE tests OITM.EvalSystem and frozenFor,
                ' which would be NULL. tb_GrpCod adds the item group code to the result.
                sqlstr =
                    " SELECT DISTINCT  TOP 100 PERCENT  CTASOITB.U_Valor AS tb_BalInvntAc," &
                    " CTASOITM.U_Valor AS tw_BalInvntAc," &
                    " CTASOWHS.U_Valor AS ow_BalInvntAc," &
                    "CTASOITBCM.U_Valor AS tb_stk_rval," &
                    "CTASOITMCM.U_Valor AS tw_stk_rval," &
                    "CTASOWHSCM.U_Valor AS ow_stk_rval," &
                    "CTASOITBCM.U_Valor AS tb_stk_off," &
                    "CTASOITMCM.U_Valor AS tw_stk_off," &
                    "CTASOWHSCM.U_Valor AS ow_stk_off," &
                    "[@ZCIN1].*, OITM.ItmsGrpCod AS tb_GrpCod, " &
                    " OITM.GLMethod AS GLMethod" &
                    " FROM OITM LEFT OUTER JOIN " &
                         "  OWHS ON OITM.DfltWH = OWHS.WhsCode RIGHT OUTER JOIN " &
                    "[@ZCIN1] ON OITM.ItemCode = [@ZCIN1].U_ItemCode LEFT OUTER JOIN " &
                     " OITW ON OITM.ItemCode = OITW.ItemCode AND OWHS.WhsCode = OITW.WhsCode LEFT OUTER JOIN " &
                     " OITB ON OITM.ItmsGrpCod = OITB.ItmsGrpCod " &
                      " Left JOIN  [@OACT_IFRS] CTASOITM ON CTASOITM.U_Valor2 = [@ZCIN1].U_ItemCode AND CTASOITM.U_Tipo = '5'" &
                     " Left JOIN  [@OACT_IFRS] CTASOWHS ON CTASOWHS.U_Valor2 = OITM.DfltWH AND CTASOWHS.U_Tipo = '3'" &
                            " Left JOIN  [@OACT_IFRS] CTASOITB ON CTASOITB.U_Valor2 = CONVERT(nvarchar(100),OITB.ItmsGrpCod) AND CTASOITB.U_Tipo  = '1'" &
                            " Left JOIN  [@OACT_IFRS] CTASOITMCM ON CTASOITMCM.U_Valor2 = [@ZCIN1].U_ItemCode AND CTASOITMCM.U_Tipo = '6'" &
                            " Left JOIN  [@OACT_IFRS] CTASOWHSCM ON CTASOWHSCM.U_Valor2 = OITM.DfltWH AND CTASOWHSCM.U_Tipo = '4'" &
                            " Left JOIN  [@OACT_IFRS] CTASOITBCM ON CTASOITBCM.U_Valor2 = CONVERT(nvarchar(100),OITB.ItmsGrpCod) AND CTASOITBCM.U_Tipo = '2' " &
                     "LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) " &
                " THEN (-1) ELSE [@ZCIN1].U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) " &
                " JOIN (SELECT U_BPLUsr FROM [@ZBPL2] ) ZB2 ON " &
                " ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                    " WHERE ([@ZCIN1].U_Origin <> 'L') AND (OITM.EvalSystem = 'A') AND ([@ZCIN1].U_Qty > 0) AND ([@ZCIN1].U_Year = " & ano & ") AND " &
                    " ([@ZCIN1].U_UnitCost <> ROUND([@ZCIN1].U_C_UntCst,2)) " &
                    " AND  (OITM.frozenFor = 'N')  " & str_valid_for & " AND ([@ZCIN1].U_C_UntCst  <> 0 ) AND " &
                    " (([@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) >= 1 OR ([@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) <= -1)" &
                    " ORDER BY [@ZCIN1].U_BPLId, [@ZCIN1].U_ItemCode, [@ZCIN1].U_C_UntCst"
            End If
        Else
            ' Non-IFRS texts take accounts from the native columns of OITW (tw_), OWHS (ow_) and
            ' OITB (tb_), so no mapping table is joined.
            If costoporbodega Then

                ' The [@ZBPL1]/[@ZBPL2] pair acts as a branch filter. A ZB1 row matches when its
                ' U_BPLId equals the line's U_BPLId, or when it is -1 or NULL, in which case the
                ' CASE compares -1 with -1 and matches every line. The inner join to ZB2 on
                ' U_BPLUsr then removes lines with no such ZB1 row, since their U_BPLUsr is NULL,
                ' so the LEFT JOIN keeps no unmatched line.
                sqlstr = "SELECT [@ZCIN1].*, " &
                             " OITW.StokRvlAct AS tw_stk_rval, OITW.StkOffsAct AS tw_stk_off, OITW.BalInvntAc AS tw_BalInvntAc, " &
                             " OWHS.StokRvlAct AS ow_stk_rval, OWHS.StkOffsAct AS ow_stk_off, OWHS.BalInvntAc AS ow_BalInvntAc, " &
                             " OITB.StokRvlAct AS tb_stk_rval, " &
                             " OITB.StkOffsAct AS tb_stk_off, OITB.BalInvntAc AS tb_BalInvntAc, dbo.OITM.GLMethod AS GLMethod " &
                         " FROM  [@ZCIN1] INNER JOIN " &
                             " OITW ON [@ZCIN1].U_ItemCode = OITW.ItemCode AND [@ZCIN1].U_Wh = OITW.WhsCode INNER JOIN " &
                             " OITM ON OITW.ItemCode = OITM.ItemCode INNER JOIN " &
                             " OWHS ON OITW.WhsCode = OWHS.WhsCode INNER JOIN " &
                             " OITB ON OITM.ItmsGrpCod = OITB.ItmsGrpCod " &
                         " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) " &
                         " THEN (-1) ELSE [@ZCIN1].U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) " &
                         " JOIN (SELECT U_BPLUsr FROM [@ZBPL2] ) ZB2 ON " &
                         " ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                         " WHERE ([@ZCIN1].U_Qty > 0) " & str_valid_for & " AND (OITM.frozenFor = 'N')  " &
                         "AND ([@ZCIN1].U_UnitCost <> ROUND([@ZCIN1].U_C_UntCst,2))  " &
                         " AND ([@ZCIN1].U_C_UntCst  <> 0 )  AND ([@ZCIN1].U_Origin <> 'L') " &
                         " AND ([@ZCIN1].U_Year = " & ano & ")  AND ( OITM.EvalSystem = 'A') AND" &
                         " ( ([@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) >= 1 OR ( [@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) <= -1)" &
                         " ORDER BY [@ZCIN1].U_BPLId, [@ZCIN1].U_ItemCode, [@ZCIN1].U_C_UntCst"
            Else
                ' Default-warehouse counterpart without IFRS. OITW and OWHS are taken for DfltWH,
                ' so tw_ accounts are NULL when the item has no record for that warehouse, and ow_
                ' accounts are NULL when DfltWH is not found in OWHS. The tb_ accounts come from
                ' the item's group.
                sqlstr = "SELECT  TOP 100 PERCENT [@ZCIN1].*, OITM.ItmsGrpCod AS tb_GrpCod, " &
                             " OITW.StokRvlAct AS tw_stk_rval, OITW.StkOffsAct AS tw_stk_off, OITW.BalInvntAc AS tw_BalInvntAc, " &
                             " OWHS.StokRvlAct AS ow_stk_rval, OWHS.StkOffsAct AS ow_stk_off, OWHS.BalInvntAc AS ow_BalInvntAc, " &
                             " OITB.StokRvlAct AS tb_stk_rval, OITB.StkOffsAct AS tb_stk_off, OITB.BalInvntAc AS tb_BalInvntAc, " &
                             " OITM.GLMethod AS GLMethod" &
                         " FROM OITM LEFT OUTER JOIN " &
                              "  OWHS ON OITM.DfltWH = OWHS.WhsCode RIGHT OUTER JOIN " &
                         "[@ZCIN1] ON OITM.ItemCode = [@ZCIN1].U_ItemCode LEFT OUTER JOIN " &
                          " OITW ON OITM.ItemCode = OITW.ItemCode AND OWHS.WhsCode = OITW.WhsCode LEFT OUTER JOIN " &
                          " OITB ON OITM.ItmsGrpCod = OITB.ItmsGrpCod " &
                          " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) " &
                         " THEN (-1) ELSE [@ZCIN1].U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) " &
                         " JOIN (SELECT U_BPLUsr FROM [@ZBPL2] ) ZB2 ON " &
                         " ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                         " WHERE ([@ZCIN1].U_Origin <> 'L') AND (OITM.EvalSystem = 'A') AND ([@ZCIN1].U_Qty > 0) AND ([@ZCIN1].U_Year = " & ano & ") AND " &
                         " ([@ZCIN1].U_UnitCost <> ROUND([@ZCIN1].U_C_UntCst,2)) " &
                         " AND  (OITM.frozenFor = 'N')  " & str_valid_for & " AND ([@ZCIN1].U_C_UntCst  <> 0 ) AND " &
                         " (([@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) >= 1 OR ([@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) <= -1)" &
                         " ORDER BY [@ZCIN1].U_BPLId, [@ZCIN1].U_ItemCode, [@ZCIN1].U_C_UntCst"
            End If
        End If

        ' Created before the Try, so a failed query still returns an empty table with no rows or
        ' columns rather than Nothing.
        Dim oRSD As New DataTable

        Try
            oRSD = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            ' The error is shown to the user with the function name appended and is not rethrown,
            ' so a caller only sees an empty table and must cope with the account columns being
            ' absent.
            MessageBox.Show(ex.Message & " GetZCIN1_Actcorr")
        End Try

        ' Assigning to the function name sets the return value, and the table is returned whether
        ' or not the query succeeded.
        GetZCIN1_Actcorr = oRSD

    End Function

    ''' <summary>
    ''' obtener las cuentas de costo menos las actualizaciones
    ''' </summary>
    Public Function GetZCIN1_Actcorr_ampliada(ByVal ano As Integer, ByVal costoporbodega As Boolean) As DataTable      'tb_BalInvntAc, tw_BalInvntAc, ow_BalInvntAc, tb_stk_rval, tw_stk_rval, ow_stk_rval, tb_stk_off, tw_stk_off, ow_stk_off

        'MODIFICADO 06-07-2011
        'SE AGREGA FILTRO DE ARTICULOS NO CONGELADOS (OITM.frozenFor = 'N')

        Dim sqlstr As String

        ' The IFRS texts here match those of GetZCIN1_Actcorr, so both functions return the same
        ' rows and columns when gKardexIFRS is True. Only the non-IFRS texts differ.
        If Eventos.gKardexIFRS = True Then


            ' Same meaning as in GetZCIN1_Actcorr: the line's own warehouse U_Wh through inner
            ' joins, or the item's default warehouse through outer joins.
            If costoporbodega Then
                sqlstr = " SELECT  DISTINCT CTASOITB.U_Valor AS tb_BalInvntAc," &
                "CTASOITM.U_Valor AS tw_BalInvntAc," &
                "CTASOWHS.U_Valor AS ow_BalInvntAc," &
                "CTASOITBCM.U_Valor AS tb_stk_rval," &
                "CTASOITMCM.U_Valor AS tw_stk_rval," &
                "CTASOWHSCM.U_Valor AS ow_stk_rval," &
                "CTASOITBCM.U_Valor AS tb_stk_off," &
                "CTASOITMCM.U_Valor AS tw_stk_off," &
                "CTASOWHSCM.U_Valor AS ow_stk_off," &
                "[@ZCIN1].*," &
                "dbo.OITM.GLMethod AS GLMethod " &
                "FROM  [@ZCIN1] " &
                                    "                    JOIN OITW ON [@ZCIN1].U_ItemCode = OITW.ItemCode AND [@ZCIN1].U_Wh = OITW.WhsCode" &
                                " INNER JOIN OITM ON OITW.ItemCode = OITM.ItemCode" &
                                 " JOIN OWHS ON OITW.WhsCode = OWHS.WhsCode" &
                                " JOIN OITB ON OITM.ItmsGrpCod = OITB.ItmsGrpCod " &
                           " Left JOIN  [@OACT_IFRS] CTASOITM ON CTASOITM.U_Valor2 = [@ZCIN1].U_ItemCode AND CTASOITM.U_Tipo = '5'" &
                            " Left JOIN  [@OACT_IFRS] CTASOWHS ON CTASOWHS.U_Valor2 = [@ZCIN1].U_Wh AND CTASOWHS.U_Tipo = '3'" &
                            " Left JOIN  [@OACT_IFRS] CTASOITB ON CTASOITB.U_Valor2 = CONVERT(nvarchar(100),OITB.ItmsGrpCod) AND CTASOITB.U_Tipo  = '1'" &
                            " Left JOIN  [@OACT_IFRS] CTASOITMCM ON CTASOITMCM.U_Valor2 = [@ZCIN1].U_ItemCode AND CTASOITMCM.U_Tipo = '6'" &
                            " Left JOIN  [@OACT_IFRS] CTASOWHSCM ON CTASOWHSCM.U_Valor2 = [@ZCIN1].U_Wh AND CTASOWHSCM.U_Tipo = '4'" &
                            " Left JOIN  [@OACT_IFRS] CTASOITBCM ON CTASOITBCM.U_Valor2 = CONVERT(nvarchar(100),OITB.ItmsGrpCod) AND CTASOITBCM.U_Tipo = '2' " &
                           "LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) " &
                " THEN (-1) ELSE [@ZCIN1].U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) " &
                " JOIN (SELECT U_BPLUsr FROM [@ZBPL2] ) ZB2 ON " &
                " ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                " WHERE ([@ZCIN1].U_Qty > 0) " & str_valid_for & " AND (OITM.frozenFor = 'N')  " &
                "AND ([@ZCIN1].U_UnitCost <> ROUND([@ZCIN1].U_C_UntCst,2))  " &
                " AND ([@ZCIN1].U_C_UntCst  <> 0 )  AND ([@ZCIN1].U_Origin <> 'L') " &
                " AND ([@ZCIN1].U_Year =   " & ano & "  )  AND ( OITM.EvalSystem = 'A') " &
                " AND ( ([@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) >= 1 OR ( [@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) <= -1)" &
                " ORDER BY [@ZCIN1].U_BPLId, [@ZCIN1].U_ItemCode, [@ZCIN1].U_C_UntCst "
            Else
                sqlstr =
                   " SELECT DISTINCT  TOP 100 PERCENT  CTASOITB.U_Valor AS tb_BalInvntAc," &
                   " CTASOITM.U_Valor AS tw_BalInvntAc," &
                   " CTASOWHS.U_Valor AS ow_BalInvntAc," &
                   "CTASOITBCM.U_Valor AS tb_stk_rval," &
                   "CTASOITMCM.U_Valor AS tw_stk_rval," &
                   "CTASOWHSCM.U_Valor AS ow_stk_rval," &
                   "CTASOITBCM.U_Valor AS tb_stk_off," &
                   "CTASOITMCM.U_Valor AS tw_stk_off," &
                   "CTASOWHSCM.U_Valor AS ow_stk_off," &
                    "[@ZCIN1].*, OITM.ItmsGrpCod AS tb_GrpCod, " &
                    " OITM.GLMethod AS GLMethod" &
               " FROM OITM LEFT OUTER JOIN " &
                    "  OWHS ON OITM.DfltWH = OWHS.WhsCode RIGHT OUTER JOIN " &
               "[@ZCIN1] ON OITM.ItemCode = [@ZCIN1].U_ItemCode LEFT OUTER JOIN " &
                " OITW ON OITM.ItemCode = OITW.ItemCode AND OWHS.WhsCode = OITW.WhsCode LEFT OUTER JOIN " &
                " OITB ON OITM.ItmsGrpCod = OITB.ItmsGrpCod " &
                 " Left JOIN  [@OACT_IFRS] CTASOITM ON CTASOITM.U_Valor2 = [@ZCIN1].U_ItemCode AND CTASOITM.U_Tipo = '5'" &
                     " Left JOIN  [@OACT_IFRS] CTASOWHS ON CTASOWHS.U_Valor2 = OITM.DfltWH AND CTASOWHS.U_Tipo = '3'" &
                            " Left JOIN  [@OACT_IFRS] CTASOITB ON CTASOITB.U_Valor2 = CONVERT(nvarchar(100),OITB.ItmsGrpCod) AND CTASOITB.U_Tipo  = '1'" &
                            " Left JOIN  [@OACT_IFRS] CTASOITMCM ON CTASOITMCM.U_Valor2 = [@ZCIN1].U_ItemCode AND CTASOITMCM.U_Tipo = '6'" &
                            " Left JOIN  [@OACT_IFRS] CTASOWHSCM ON CTASOWHSCM.U_Valor2 = OITM.DfltWH AND CTASOWHSCM.U_Tipo = '4'" &
                            " Left JOIN  [@OACT_IFRS] CTASOITBCM ON CTASOITBCM.U_Valor2 = CONVERT(nvarchar(100),OITB.ItmsGrpCod) AND CTASOITBCM.U_Tipo = '2' " &
                "LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) " &
                " THEN (-1) ELSE [@ZCIN1].U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) " &
                " JOIN (SELECT U_BPLUsr FROM [@ZBPL2] ) ZB2 ON " &
                " ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                " WHERE ([@ZCIN1].U_Origin <> 'L') AND (OITM.EvalSystem = 'A') AND ([@ZCIN1].U_Qty > 0) AND ([@ZCIN1].U_Year = " & ano & ") AND " &
                " ([@ZCIN1].U_UnitCost <> ROUND([@ZCIN1].U_C_UntCst,2)) " &
                " AND  (OITM.frozenFor = 'N')  " & str_valid_for & " AND ([@ZCIN1].U_C_UntCst  <> 0 ) AND " &
                " (([@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) >= 1 OR ([@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) <= -1)" &
                " ORDER BY [@ZCIN1].U_BPLId, [@ZCIN1].U_ItemCode, [@ZCIN1].U_C_UntCst"
            End If

        Else
            'MODIFICADO PARA QUE TOME EL COSTO PROMEDIO POR ALMACEN CON VIEW 06-07-2011
            If costoporbodega Then
                ' The nine account columns are filled from three fields stored on the [@ZCIN1]
                ' line: U_StockRvAct for every stk_rval, U_StkRvOfAct for every stk_off and
                ' U_StockAct for every BalInvntAc. As a result tb_, tw_ and ow_ hold identical
                ' values. Only item code, warehouse, both unit costs and quantity are returned
                ' besides them; U_BPLId is not selected although rows are still sorted by it. The
                ' inner joins still require OITW, OWHS and OITB records to exist, even though no
                ' account is read from them.
                sqlstr = "Select [@ZCIN1].U_ItemCode, " &
                             " [@ZCIN1].U_Wh, [@ZCIN1].U_C_UntCst, [@ZCIN1].U_UnitCost, [@ZCIN1].U_Qty," &
                             " [@ZCIN1].U_StockRvAct As tw_stk_rval, [@ZCIN1].U_StkRvOfAct As tw_stk_off, [@ZCIN1].U_StockAct As tw_BalInvntAc, " &
                             " [@ZCIN1].U_StockRvAct As ow_stk_rval, [@ZCIN1].U_StkRvOfAct As ow_stk_off, [@ZCIN1].U_StockAct As ow_BalInvntAc, " &
                             " [@ZCIN1].U_StockRvAct As tb_stk_rval, [@ZCIN1].U_StkRvOfAct As tb_stk_off, [@ZCIN1].U_StockAct As tb_BalInvntAc," &
                             " dbo.OITM.GLMethod As GLMethod " &
                         " FROM  [@ZCIN1] INNER JOIN " &
                             " OITW On [@ZCIN1].U_ItemCode = OITW.ItemCode And [@ZCIN1].U_Wh = OITW.WhsCode INNER JOIN " &
                             " OITM On OITW.ItemCode = OITM.ItemCode INNER JOIN " &
                             " OWHS On OITW.WhsCode = OWHS.WhsCode INNER JOIN " &
                             " OITB On OITM.ItmsGrpCod = OITB.ItmsGrpCod " &
                         " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) " &
                         " THEN (-1) ELSE [@ZCIN1].U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) " &
                         " JOIN (SELECT U_BPLUsr FROM [@ZBPL2] ) ZB2 ON " &
                         " ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                         " WHERE ([@ZCIN1].U_Qty > 0) " & str_valid_for & " And (OITM.frozenFor = 'N')  " &
                         "AND ([@ZCIN1].U_UnitCost <> ROUND([@ZCIN1].U_C_UntCst,2))  " &
                         " AND ([@ZCIN1].U_C_UntCst  <> 0 )  AND ([@ZCIN1].U_Origin <> 'L') " &
                         " AND ([@ZCIN1].U_Year = " & ano & ")  AND ( OITM.EvalSystem = 'A') AND" &
                         " ( ([@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) >= 1 OR ( [@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) <= -1)" &
                         " ORDER BY [@ZCIN1].U_BPLId, [@ZCIN1].U_ItemCode, [@ZCIN1].U_C_UntCst"
            Else
                ' Same column list as the per-warehouse text but reached through the
                ' default-warehouse outer joins, so a line is not dropped for lacking an OITW or
                ' OWHS record. OITM must still match because of the EvalSystem and frozenFor
                ' tests.
                sqlstr = "Select [@ZCIN1].U_ItemCode," &
               " [@ZCIN1].U_Wh, [@ZCIN1].U_C_UntCst, [@ZCIN1].U_UnitCost, [@ZCIN1].U_Qty," &
               " [@ZCIN1].U_StockRvAct As tw_stk_rval, [@ZCIN1].U_StkRvOfAct As tw_stk_off, [@ZCIN1].U_StockAct As tw_BalInvntAc, " &
               " [@ZCIN1].U_StockRvAct As ow_stk_rval, [@ZCIN1].U_StkRvOfAct As ow_stk_off, [@ZCIN1].U_StockAct As ow_BalInvntAc, " &
               " [@ZCIN1].U_StockRvAct As tb_stk_rval, [@ZCIN1].U_StkRvOfAct As tb_stk_off, [@ZCIN1].U_StockAct As tb_BalInvntAc," &
               " OITM.GLMethod As GLMethod" &
           " FROM OITM LEFT OUTER JOIN " &
                    "  OWHS On OITM.DfltWH = OWHS.WhsCode RIGHT OUTER JOIN " &
               "[@ZCIN1] On OITM.ItemCode = [@ZCIN1].U_ItemCode LEFT OUTER JOIN " &
                " OITW On OITM.ItemCode = OITW.ItemCode And OWHS.WhsCode = OITW.WhsCode LEFT OUTER JOIN " &
                " OITB On OITM.ItmsGrpCod = OITB.ItmsGrpCod " &
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) " &
                " THEN (-1) ELSE [@ZCIN1].U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) " &
                " JOIN (SELECT U_BPLUsr FROM [@ZBPL2] ) ZB2 ON " &
                " ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                " WHERE ([@ZCIN1].U_Origin <> 'L') AND (OITM.EvalSystem = 'A') AND ([@ZCIN1].U_Qty > 0) AND ([@ZCIN1].U_Year = " & ano & ") AND " &
                " ([@ZCIN1].U_UnitCost <> ROUND([@ZCIN1].U_C_UntCst,2)) " &
                " AND  (OITM.frozenFor = 'N')  " & str_valid_for & " AND ([@ZCIN1].U_C_UntCst  <> 0 ) AND " &
                " (([@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) >= 1 OR ([@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) <= -1)" &
                " ORDER BY [@ZCIN1].U_BPLId, [@ZCIN1].U_ItemCode, [@ZCIN1].U_C_UntCst"
            End If
        End If

        Dim oRSD As New DataTable
        Try
            oRSD = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            ' Same handling as in GetZCIN1_Actcorr: the error is shown with this function's name
            ' and the empty table created above is returned.
            MessageBox.Show(ex.Message & " GetZCIN1_Actcorr_ampliada")
        End Try
        GetZCIN1_Actcorr_ampliada = oRSD

    End Function

End Class
