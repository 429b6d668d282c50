Imports System.Data

Partial Public Class OBJSCORE_HANA

#Region "INFORMES ACTUALIZACION AMPLIADA"

    ''' <summary>
    ''' Returns the year's cost corrections with their stock accounts. costoporbodega chooses
    ''' between joining on the row's own warehouse (U_Wh) and the item's default warehouse. On a
    ''' query error it shows a message and returns an empty table, so callers see failure as "no
    ''' rows".
    ''' </summary>
    Public Function GetZCIN1_Actcorr_ampliada(ByVal ano As Integer, ByVal costoporbodega As Boolean) As DataTable

        ' Holds one of four query texts, chosen by Eventos.gKardexIFRS and costoporbodega. All
        ' four share the same WHERE tests and the same ORDER BY, so they differ only in their
        ' joins and account columns. The gap test keeps a row only when U_UnitCost minus
        ' U_C_UntCst is at least 1 in either direction. For example, UnitCost 8.00 against
        ' C_UntCst 9.20 gives -1.20 and is kept. UnitCost 8.00 against 8.60 gives -0.60 and is
        ' dropped, even though 8.00 differs from ROUND(8.60,2). str_valid_for is spliced between
        ' two AND clauses, so it must be empty text or text that begins with its own connective.
        Dim SQL_zcin As String

        'Tablas de Correcciones 
        '*********************************************************************************************************************
        ACTUALIZAR_TABLA_BRANCH()

        ' In IFRS mode the accounts come from @OACT_IFRS keyed by U_Tipo. Types 1/2 are item
        ' group, 3/4 warehouse, and 5/6 item. The odd types fill the BalInvntAc columns, and each
        ' even type fills both stk_rval and stk_off. These are LEFT JOINs, so a missing mapping
        ' gives NULL instead of dropping the row.
        If Eventos.gKardexIFRS Then

            ' In both IFRS variants, a correction row is multiplied when @OACT_IFRS holds several
            ' rows with the same U_Valor2 and U_Tipo, or when it matches several @ZBPL1/@ZBPL2
            ' pairs. DISTINCT then collapses only the copies that are identical in every selected
            ' column, and rows that differ only in their account value stay separate. The two
            ' original-mode variants have no DISTINCT, so each such match there comes back as its
            ' own row. The per-warehouse variant uses inner joins on item plus U_Wh, so a row with
            ' no OITW, OWHS or OITB record never reaches the WHERE.
            If costoporbodega = True Then

                ' The @ZBPL1/@ZBPL2 pair acts as a branch filter. A @ZBPL1 row whose U_BPLId is
                ' NULL or -1 turns the CASE into -1 = -1, so it matches every correction row. Any
                ' other @ZBPL1 row matches only rows of the same U_BPLId. The inner JOIN to @ZBPL2
                ' then keeps only matches whose U_BPLUsr is listed there, so a row with no such
                ' match is dropped despite the LEFT JOIN. For example, (-1, U1) with U1 in @ZBPL2
                ' passes every branch.
                SQL_zcin = " SELECT " & _
                    " DISTINCT " & _
                    " ""@ZCIN1"".""U_BPLId"", " & _
                    "CTASOITB.""U_Valor"" AS tb_BalInvntAc," & _
                    "CTASOITM.""U_Valor"" AS tw_BalInvntAc," & _
                    "CTASOWHS.""U_Valor"" AS ow_BalInvntAc," & _
                    "CTASOITBCM.""U_Valor"" AS tb_stk_rval," & _
                    "CTASOITMCM.""U_Valor"" AS tw_stk_rval," & _
                    "CTASOWHSCM.""U_Valor"" AS ow_stk_rval," & _
                    "CTASOITBCM.""U_Valor"" AS tb_stk_off," & _
                    "CTASOITMCM.""U_Valor"" AS tw_stk_off," & _
                    "CTASOWHSCM.""U_Valor"" AS ow_stk_off, " & _
                    """" & Generales.BaseHANA & """.""@ZCIN1"".*, " & _
                    """OITM"".""GLMethod"" AS GLMethod " & _
                    "FROM " & _
                    "  """ & Generales.BaseHANA & """.""@ZCIN1"" " & _
                    "    JOIN  """ & Generales.BaseHANA & """.""OITW"" ON " & _
                    " """ & Generales.BaseHANA & """.""@ZCIN1"".""U_ItemCode"" = """ & Generales.BaseHANA & """.""OITW"".""ItemCode"" " & _
                    " AND """ & Generales.BaseHANA & """.""@ZCIN1"".""U_Wh"" = """ & Generales.BaseHANA & """.""OITW"".""WhsCode"" " & _
                    " INNER JOIN " & _
                    " """ & Generales.BaseHANA & """.""OITM"" ON ""OITW"".""ItemCode"" = ""OITM"".""ItemCode"" " & _
                    "    " & _
                    " JOIN  """ & Generales.BaseHANA & """.""OWHS"" ON " & _
                    """" & Generales.BaseHANA & """.""OITW"".""WhsCode"" = ""OWHS"".""WhsCode"" " & _
                    "    " & _
                    " JOIN  """ & Generales.BaseHANA & """.""OITB"" ON " & _
                    """OITM"".""ItmsGrpCod"" = ""OITB"".""ItmsGrpCod"" " & _
                    " Left JOIN  """ & Generales.BaseHANA & """.""@OACT_IFRS"" CTASOITM ON CTASOITM.""U_Valor2"" = " & _
                    """@ZCIN1"".""U_ItemCode"" And CTASOITM.""U_Tipo"" = '5'" & _
                    " Left JOIN  """ & Generales.BaseHANA & """.""@OACT_IFRS"" CTASOWHS ON CTASOWHS.""U_Valor2"" = " & _
                    """@ZCIN1"".""U_Wh"" AND CTASOWHS.""U_Tipo"" = '3'" & _
                    " Left JOIN  """ & Generales.BaseHANA & """.""@OACT_IFRS"" CTASOITB ON CTASOITB.""U_Valor2"" = " & _
                    "CONVERT(nvarchar(100),""OITB"".""ItmsGrpCod"") AND CTASOITB.""U_Tipo""  = '1'" & _
                    " Left JOIN  """ & Generales.BaseHANA & """.""@OACT_IFRS"" CTASOITMCM ON CTASOITMCM.""U_Valor2"" = " & _
                    """@ZCIN1"".""U_ItemCode"" AND CTASOITMCM.""U_Tipo"" = '6'" & _
                    " Left JOIN  """ & Generales.BaseHANA & """.""@OACT_IFRS"" CTASOWHSCM ON CTASOWHSCM.""U_Valor2"" = " & _
                    """@ZCIN1"".""U_Wh"" AND CTASOWHSCM.""U_Tipo"" = '4'" & _
                    " Left JOIN  """ & Generales.BaseHANA & """.""@OACT_IFRS"" CTASOITBCM ON CTASOITBCM.""U_Valor2"" = " & _
                    "CONVERT(nvarchar(100),""OITB"".""ItmsGrpCod"") AND CTASOITBCM.""U_Tipo"" = '2'" & _
                    " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL1"") ZB1 ON " & _
                    "(CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""@ZCIN1"".""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1))" & _
                    " JOIN (SELECT ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " & _
                    " WHERE (""@ZCIN1"".""U_Qty"" > 0) " & _
                    str_valid_for & _
                    " AND (""OITM"".""frozenFor"" = 'N') " & _
                    " AND (""@ZCIN1"".""U_UnitCost"" <> ROUND(""@ZCIN1"".""U_C_UntCst"",2)) " & _
                    "  AND (""@ZCIN1"".""U_C_UntCst""  <> 0 ) " & _
                    " AND (""@ZCIN1"".""U_Origin"" <> 'L') " & _
                    " AND (""@ZCIN1"".""U_Year"" =   " & CStr(ano) & "  ) " & _
                    " AND ( ""OITM"".""EvalSystem"" = 'A') " & _
                    " AND ( (""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") >= 1 OR ( ""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") <= -1)" & _
                    " ORDER BY ""@ZCIN1"".""U_BPLId"", ""@ZCIN1"".""U_ItemCode"", ""@ZCIN1"".""U_C_UntCst"" "

            Else
                ' Default-warehouse variant. The warehouse accounts (types 3/4) are looked up by
                ' OITM.DfltWH, not by the row's U_Wh. The RIGHT JOIN from OITM would keep rows
                ' with no item, but the WHERE tests on OITM columns remove them again.
                SQL_zcin = " SELECT DISTINCT " & _
                    " TOP 100" & _
                    " PERCENT " & _
                    " ""@ZCIN1"".""U_BPLId"", " & _
                    " ""CTASOITB"".""U_Valor"" AS tb_BalInvntAc, " & _
                    """CTASOITM"".""U_Valor"" AS tw_BalInvntAc, " & _
                    """CTASOWHS"".""U_Valor"" AS ow_BalInvntAc, " & _
                    """CTASOITBCM"".""U_Valor"" AS tb_stk_rval, " & _
                    """CTASOITMCM"".""U_Valor"" AS tw_stk_rval, " & _
                    """CTASOWHSCM"".""U_Valor"" AS ow_stk_rval, " & _
                    """CTASOITBCM"".""U_Valor"" AS tb_stk_off, " & _
                    """CTASOITMCM"".""U_Valor"" AS tw_stk_off, " & _
                    """CTASOWHSCM"".""U_Valor"" AS ow_stk_off, " & _
                    " """ & Generales.BaseHANA & """.""@ZCIN1"".*, " & _
                    """OITM"".""ItmsGrpCod"" AS tb_GrpCod, " & _
                    " ""OITM"".""GLMethod"" AS GLMethod " & _
                    "FROM """ & Generales.BaseHANA & """.""OITM"" " & _
                    "LEFT OUTER JOIN " & _
                    "  """ & Generales.BaseHANA & """.""OWHS"" ON ""OITM"".""DfltWH"" = ""OWHS"".""WhsCode"" " & _
                    "RIGHT OUTER JOIN " & _
                    """" & Generales.BaseHANA & """.""@ZCIN1"" ON ""OITM"".""ItemCode"" = ""@ZCIN1"".""U_ItemCode"" " & _
                    "LEFT OUTER JOIN " & _
                    " """ & Generales.BaseHANA & """.""OITW"" ON " & _
                    """OITM"".""ItemCode"" = ""OITW"".""ItemCode"" AND ""OWHS"".""WhsCode"" = ""OITW"".""WhsCode"" " & _
                    "LEFT OUTER JOIN " & _
                    " """ & Generales.BaseHANA & """.""OITB"" ON " & _
                    """OITM"".""ItmsGrpCod"" = ""OITB"".""ItmsGrpCod"" " & _
                    " Left JOIN  """ & Generales.BaseHANA & """.""@OACT_IFRS"" ""CTASOITM"" ON ""CTASOITM"".""U_Valor2"" = " & _
                    """@ZCIN1"".""U_ItemCode"" AND ""CTASOITM"".""U_Tipo"" = '5' " & _
                    "Left JOIN  """ & Generales.BaseHANA & """.""@OACT_IFRS"" ""CTASOWHS"" ON ""CTASOWHS"".""U_Valor2"" = " & _
                    """OITM"".""DfltWH"" AND ""CTASOWHS"".""U_Tipo"" = '3' " & _
                    "Left JOIN  """ & Generales.BaseHANA & """.""@OACT_IFRS"" ""CTASOITB"" ON ""CTASOITB"".""U_Valor2"" = " & _
                    "CONVERT(nvarchar(100),""OITB"".""ItmsGrpCod"") AND ""CTASOITB"".""U_Tipo""  = '1' " & _
                    "Left JOIN  """ & Generales.BaseHANA & """.""@OACT_IFRS"" ""CTASOITMCM"" ON ""CTASOITMCM"".""U_Valor2"" = " & _
                    """@ZCIN1"".""U_ItemCode"" AND ""CTASOITMCM"".""U_Tipo"" = '6' " & _
                    "Left JOIN  """ & Generales.BaseHANA & """.""@OACT_IFRS"" ""CTASOWHSCM"" ON ""CTASOWHSCM"".""U_Valor2"" = " & _
                    """OITM"".""DfltWH"" AND ""CTASOWHSCM"".""U_Tipo"" = '4' " & _
                    "Left JOIN  """ & Generales.BaseHANA & """.""@OACT_IFRS"" ""CTASOITBCM"" ON ""CTASOITBCM"".""U_Valor2"" = " & _
                    "CONVERT(nvarchar(100),""OITB"".""ItmsGrpCod"") AND ""CTASOITBCM"".""U_Tipo"" = '2' " & _
                    "LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""@ZCIN1"".""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) " & _
                    "JOIN (SELECT ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " & _
                    " WHERE (""@ZCIN1"".""U_Origin"" <> 'L') AND (""OITM"".""EvalSystem"" = 'A') AND (""@ZCIN1"".""U_Qty"" > 0) AND (""@ZCIN1"".""U_Year"" = " & ano & ") AND " & _
                    " (""@ZCIN1"".""U_UnitCost"" <> ROUND(""@ZCIN1"".""U_C_UntCst"",2))  AND  (""OITM"".""frozenFor"" = 'N')  " & _
                    str_valid_for & _
                    " AND (""@ZCIN1"".""U_C_UntCst"" " & " <> 0 ) AND  ((""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") >= 1 OR (""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") <= -1) " & _
                    "ORDER BY " & _
                    """@ZCIN1"".""U_BPLId"", ""@ZCIN1"".""U_ItemCode"", ""@ZCIN1"".""U_C_UntCst"" "

            End If

        Else

            'MODO ORIGINAL

            If costoporbodega = True Then
                ' Original mode, per warehouse. Every tb_/tw_/ow_ family is filled from the same
                ' three account columns stored on the @ZCIN1 row, so a consumer gets the same
                ' account whichever family its GLMethod selects.
                SQL_zcin = "SELECT " & _
                 """@ZCIN1"".""U_ItemCode"", " & _
                 """@ZCIN1"".""U_Wh"", " & _
                 """@ZCIN1"".""U_C_UntCst"", " & _
                 """@ZCIN1"".""U_UnitCost"", " & _
                 """@ZCIN1"".""U_Qty"", " & _
                 """@ZCIN1"".""U_StockRvAct"" AS tw_stk_rval, " & _
                 """@ZCIN1"".""U_StkRvOfAct"" AS tw_stk_off, " & _
                 """@ZCIN1"".""U_StockAct"" AS tw_BalInvntAc, " & _
                 " " & _
                 """@ZCIN1"".""U_StockRvAct"" AS ow_stk_rval, " & _
                 """@ZCIN1"".""U_StkRvOfAct"" AS ow_stk_off, " & _
                 """@ZCIN1"".""U_StockAct"" AS ow_BalInvntAc, " & _
                 " " & _
                 """@ZCIN1"".""U_StockRvAct"" AS tb_stk_rval, " & _
                 """@ZCIN1"".""U_StkRvOfAct"" AS tb_stk_off, " & _
                 """@ZCIN1"".""U_StockAct"" AS tb_BalInvntAc, " & _
                """OITM"".""GLMethod"" AS ""GLMethod"" " & _
                                " FROM """ & Generales.BaseHANA & """.""@ZCIN1"" " & _
                                "INNER JOIN  """ & Generales.BaseHANA & """.""OITW"" ON " & _
                                """@ZCIN1"".""U_ItemCode"" = ""OITW"".""ItemCode"" AND " & _
                                """@ZCIN1"".""U_Wh"" = ""OITW"".""WhsCode"" " & _
                                "INNER JOIN  """ & Generales.BaseHANA & """.""OITM"" ON " & _
                                """OITW"".""ItemCode"" = ""OITM"".""ItemCode"" " & _
                                "INNER JOIN  """ & Generales.BaseHANA & """.""OWHS"" ON " & _
                                """OITW"".""WhsCode"" = ""OWHS"".""WhsCode"" " & _
                                "INNER JOIN  """ & Generales.BaseHANA & """.""OITB"" ON " & _
                                """OITM"".""ItmsGrpCod"" = ""OITB"".""ItmsGrpCod"" " & _
                                " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL1"") ZB1 ON " & _
                                " (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""@ZCIN1"".""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) " & _
                                " JOIN (SELECT ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " & _
                                " WHERE (""@ZCIN1"".""U_Qty"" > 0) " & str_valid_for & " And (""OITM"".""frozenFor"" = 'N') " & _
                                " AND (""@ZCIN1"".""U_UnitCost"" <> ROUND(""@ZCIN1"".""U_C_UntCst"",2))  " & _
                                " AND (""@ZCIN1"".""U_C_UntCst"" <> 0 ) " & _
                                " AND (""@ZCIN1"".""U_Origin"" <> 'L') " & _
                                " AND (""@ZCIN1"".""U_Year"" = " & ano & ") " & _
                                " AND ( ""OITM"".""EvalSystem"" = 'A')" & _
                                " AND ( (""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") >= 1 OR ( ""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") <= -1)" & _
                                " ORDER BY" & _
                                " ""@ZCIN1"".""U_BPLId""," & _
                                " ""@ZCIN1"".""U_ItemCode""," & _
                                " ""@ZCIN1"".""U_C_UntCst"""

            Else
                ' Original mode using the item's default warehouse. The account columns are copied
                ' from the row as in the per-warehouse variant, and tb_GrpCod is added.
                SQL_zcin = "SELECT " & _
                 """@ZCIN1"".""U_ItemCode"", " & _
                 """@ZCIN1"".""U_Wh"", " & _
                 """@ZCIN1"".""U_C_UntCst"", " & _
                 """@ZCIN1"".""U_UnitCost"", " & _
                 """@ZCIN1"".""U_Qty"", " & _
                 " " & _
                 """@ZCIN1"".""U_StockRvAct"" AS tw_stk_rval, " & _
                 """@ZCIN1"".""U_StkRvOfAct"" AS tw_stk_off, " & _
                 """@ZCIN1"".""U_StockAct"" AS tw_BalInvntAc, " & _
                 " " & _
                 """@ZCIN1"".""U_StockRvAct"" AS ow_stk_rval, " & _
                 """@ZCIN1"".""U_StkRvOfAct"" AS ow_stk_off, " & _
                 """@ZCIN1"".""U_StockAct"" AS ow_BalInvntAc, " & _
                 " " & _
                 """@ZCIN1"".""U_StockRvAct"" AS tb_stk_rval, " & _
                 """@ZCIN1"".""U_StkRvOfAct"" AS tb_stk_off, " & _
                 """@ZCIN1"".""U_StockAct"" AS tb_BalInvntAc, " & _
                 """OITM"".""ItmsGrpCod"" As tb_GrpCod, " & _
                 " ""OITM"".""GLMethod"" As ""GLMethod""" & _
                " FROM """ & Generales.BaseHANA & """.""OITM""" & _
                " LEFT OUTER JOIN " & _
                " """ & Generales.BaseHANA & """.""OWHS"" On ""OITM"".""DfltWH"" = ""OWHS"".""WhsCode""" & _
                " RIGHT OUTER JOIN " & _
                " """ & Generales.BaseHANA & """.""@ZCIN1"" On ""OITM"".""ItemCode"" = ""@ZCIN1"".""U_ItemCode""" & _
                " LEFT OUTER JOIN " & _
                " """ & Generales.BaseHANA & """.""OITW"" On ""OITM"".""ItemCode"" = ""OITW"".""ItemCode"" And ""OWHS"".""WhsCode"" = ""OITW"".""WhsCode""" & _
                " LEFT OUTER JOIN " & _
                " """ & Generales.BaseHANA & """.""OITB"" On ""OITM"".""ItmsGrpCod"" = ""OITB"".""ItmsGrpCod"" " & _
                " LEFT JOIN (Select ""U_BPLId"", ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL1"") ZB1 On " & _
                "(Case When IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) Then (-1) Else ""@ZCIN1"".""U_BPLId"" End) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN " & _
                "(Select ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL2"") ZB2 On " & _
                "ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " & _
                " WHERE (""@ZCIN1"".""U_Origin"" <> 'L')" & _
                " AND (""OITM"".""EvalSystem"" = 'A')" & _
                " AND (""@ZCIN1"".""U_Qty"" > 0)" & _
                " AND (""@ZCIN1"".""U_Year"" = " & ano & ") AND " & _
                " (""@ZCIN1"".""U_UnitCost"" <> ROUND(""@ZCIN1"".""U_C_UntCst"",2)) " & _
                " AND (""OITM"".""frozenFor"" = 'N')  " & _
                str_valid_for & _
                " AND (""@ZCIN1"".""U_C_UntCst""" & _
                " <> 0 ) AND  ((""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") >= 1 OR (""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") <= -1)" & _
                " ORDER BY" & _
                " ""@ZCIN1"".""U_BPLId""," & _
                " ""@ZCIN1"".""U_ItemCode""," & _
                " ""@ZCIN1"".""U_C_UntCst"""
            End If

        End If

        ' Starts as an empty table, which is what gets returned if the query throws.
        Dim moDT As New DataTable

        ' Any exception from building the result is handled here, so this method never throws to
        ' its caller because of a query error.
        Try
            ' The columns of the result depend on the variant. IFRS variants return every @ZCIN1
            ' column, plus U_BPLId selected once more. Original-mode variants return only
            ' U_ItemCode, U_Wh, U_C_UntCst, U_UnitCost and U_Qty from @ZCIN1. tb_GrpCod exists
            ' only when costoporbodega is False. A caller that reads other @ZCIN1 fields works
            ' only in IFRS mode.
            moDT = DoQueryResultDT(SQL_zcin)
        Catch ex As Exception
            ' The method name is appended so the message shows which query failed.
            System.Windows.Forms.MessageBox.Show(ex.Message & " GetZCIN1_Actcorr_ampliada")
        End Try

        ' After a failure the returned table has neither rows nor columns. A caller that indexes a
        ' column such as GLMethod or tw_BalInvntAc by name must first check Rows.Count, or it
        ' fails on this table. An empty result from a successful query still has the full column
        ' set.
        Return moDT
    End Function


#End Region

#Region "INFORMES CORRECCION"

    ''' <summary>
    ''' Wraps the query in the derived table FINAL so that cta_where can filter on the computed
    ''' alias cuenta_correc. An alias is not visible in the WHERE of the SELECT that defines it.
    ''' When the current branch is not "-1", only that branch's rows are returned.
    ''' </summary>
    Public Function GetZCIN1_frmcorcta(ByVal ano As Integer, ByVal cta As String, ByVal costoporbodega As Boolean) As DataTable

        'Tablas de Correcciones 
        '*********************************************************************************************************************
        Dim SQL_zcin As String
        ' Stays Nothing when cta is empty. Concatenating Nothing into a String in Visual Basic
        ' adds no text, so the outer SELECT then has no WHERE. For example, cta "1101'X" becomes
        ' WHERE ( cuenta_correc = '1101''X' ), and this filter runs on FINAL after the branch and
        ' gap tests inside it.
        Dim cta_where As String
        ' An empty account code means no account filter is added.
        If cta <> "" Then
            ' Single quotes in the code are doubled so the value stays inside one string literal.
            cta_where = " WHERE ( cuenta_correc = '" & cta.Replace("'", "''") & "' )"
        End If


        ' Runs before Eventos.Branch is read and before any query text is built, the same order
        ' the other two methods use.
        ACTUALIZAR_TABLA_BRANCH()

        ' Appended at the very end of the inner query's WHERE, after the gap test and before ") AS
        ' FINAL". It therefore narrows rows on a.U_BPLId on top of the @ZBPL1/@ZBPL2 join filter,
        ' and a row must pass both.
        Dim sqlbp As String
        ' "-1" means all branches. Any other value is inserted unquoted, so it must be numeric
        ' text.
        If Eventos.Branch <> "-1" Then
            ' For example, Branch "3" yields AND (a."U_BPLId" = 3 ). A row of branch 5 is then
            ' dropped even when a @ZBPL1 row with U_BPLId -1 would otherwise let it through.
            sqlbp = " AND  (a.""U_BPLId"" = " & Eventos.Branch & " ) "
        Else
            ' With no extra clause, only the @ZBPL1/@ZBPL2 join limits which branches appear.
            sqlbp = ""
        End If

        ' Neither variant here tests OITM.EvalSystem, unlike the queries in
        ' GetZCIN1_Actcorr_ampliada, so rows come back whatever the item's valuation method.
        ' Cta_incremento, Cta_decremento and both arms of cuenta_correc use the same GLMethod
        ' rule, so all three hold the same account on every row. Because the gap test has already
        ' removed gaps between -1 and 1, the > 0.9 test is true exactly for gaps of at least 1.
        ' For example, UnitCost 15 against C_UntCst 12.5 takes the THEN arm, and 12.5 against 15
        ' (-2.5) takes the ELSE arm, with the same account either way. In the default-warehouse
        ' variant, frozenFor = 'N' is never true for a row with no matching item, so that row is
        ' dropped.
        If costoporbodega = True Then

            ' The account is chosen by GLMethod. 'L' takes the item-warehouse account (OITW), 'C'
            ' takes the item group account (OITB), and any other value takes the warehouse account
            ' (OWHS). cuenta_correc branches on a cost gap above 0.9, and each arm uses the same
            ' GLMethod rule.
            SQL_zcin = "SELECT * FROM ( " & _
            "SELECT " & _
            " a.*," & _
            " ""OITM"".""ItemName"" AS Item_Name," & _
            " ""OITW"".""StokRvlAct"" AS tw_stk_rval," & _
            " ""OITW"".""StkOffsAct"" AS tw_stk_off," & _
            " ""OITW"".""BalInvntAc"" AS tw_BalInvntAc," & _
            " ""OWHS"".""StokRvlAct"" AS ow_stk_rval, " & _
            " ""OWHS"".""StkOffsAct"" AS ow_stk_off," & _
            " ""OWHS"".""BalInvntAc"" AS ow_BalInvntAc," & _
            " ""OITB"".""StokRvlAct"" AS tb_stk_rval," & _
            " ""OITB"".""StkOffsAct"" AS tb_stk_off," & _
            " ""OITB"".""BalInvntAc"" AS tb_BalInvntAc," & _
            " ""OITM"".""GLMethod"" AS ""GLMethod"", " & _
            " CASE WHEN ""OITM"".""GLMethod"" = 'L' THEN ""OITW"".""BalInvntAc"" " & _
            " ELSE CASE WHEN ""OITM"".""GLMethod"" = 'C' THEN ""OITB"".""BalInvntAc"" " & _
            " ELSE ""OWHS"".""BalInvntAc"" END END AS Cta_incremento, " & _
            " CASE WHEN ""OITM"".""GLMethod"" = 'L' THEN ""OITW"".""BalInvntAc"" " & _
            " ELSE CASE WHEN ""OITM"".""GLMethod"" = 'C' THEN ""OITB"".""BalInvntAc"" " & _
            " ELSE ""OWHS"".""BalInvntAc"" END END AS Cta_decremento, " & _
            " CASE WHEN (a.""U_UnitCost"" - a.""U_C_UntCst"") > 0.9" & _
            " THEN " & vbTab & "CASE WHEN ""OITM"".""GLMethod"" = 'L' THEN ""OITW"".""BalInvntAc"" " & _
            " ELSE" & vbTab & "CASE WHEN ""OITM"".""GLMethod"" = 'C' THEN ""OITB"".""BalInvntAc"" " & _
            " ELSE ""OWHS"".""BalInvntAc"" END END ELSE " & _
            " CASE WHEN ""OITM"".""GLMethod"" = 'L' THEN ""OITW"".""BalInvntAc"" " & _
            " ELSE" & vbTab & "CASE WHEN ""OITM"".""GLMethod"" = 'C' THEN ""OITB"".""BalInvntAc"" " & _
            " ELSE ""OWHS"".""BalInvntAc"" END END END AS cuenta_correc, " & _
            "IFNULL(""OITM"".""SWeight1"",0) AS Peso " & _
            "FROM """ & Generales.BaseHANA & """.""@ZCIN1"" AS a" & _
            " INNER JOIN  """ & Generales.BaseHANA & """.""OITW"" ON " & _
            "a.""U_ItemCode"" = ""OITW"".""ItemCode"" AND " & _
            "a.""U_Wh"" = ""OITW"".""WhsCode"" " & _
            "INNER JOIN  """ & Generales.BaseHANA & """.""OITM"" ON " & _
            """OITW"".""ItemCode"" = ""OITM"".""ItemCode"" " & _
            "INNER JOIN  """ & Generales.BaseHANA & """.""OWHS"" ON " & _
            """OITW"".""WhsCode"" = ""OWHS"".""WhsCode"" " & _
            "INNER JOIN  """ & Generales.BaseHANA & """.""OITB"" ON " & _
            """OITM"".""ItmsGrpCod"" = ""OITB"".""ItmsGrpCod"" " & _
            " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL1"") ZB1 ON " & _
            " (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) " & _
            " ELSE a.""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1))" & _
            " JOIN (SELECT ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr""" & _
            "  WHERE (a.""U_Qty"" > 0) " & _
            " And (""OITM"".""frozenFor"" = 'N') " & _
            str_valid_for & _
            " AND (a.""U_UnitCost"" <> ROUND(a.""U_C_UntCst"",2)) AND ( a.""U_C_UntCst"" <> 0 ) " & _
            " AND (a.""U_Origin"" <> 'L') AND (a.""U_Year"" = " & ano & ")" & _
            " AND ((a.""U_UnitCost"" - a.""U_C_UntCst"") >= 1 OR (a.""U_UnitCost"" - a.""U_C_UntCst"") <= -1) " & sqlbp & " ) AS FINAL " & cta_where & " " & _
            " ORDER BY cuenta_correc, ""U_ItemCode"", ""U_C_UntCst"" "


        Else

            ' Here the tw_ columns come from OWHS and the ow_ columns from OITW, the reverse of
            ' the per-warehouse query. OITW is joined on the item's default warehouse, so its
            ' accounts are NULL when that warehouse has no OITW record.
            SQL_zcin = "SELECT * FROM ( " & _
            "SELECT " & _
            " a.*," & _
            " ""OITM"".""ItemName"" AS Item_Name," & _
            " ""OITM"".""ItmsGrpCod"" AS tb_GrpCod," & _
            " ""OITB"".""StokRvlAct"" AS tb_stk_rval," & _
            " ""OITB"".""StkOffsAct"" AS tb_stk_off, " & _
            " ""OITB"".""BalInvntAc"" AS tb_BalInvntAc," & _
            " ""OWHS"".""StokRvlAct"" AS tw_stk_rval," & _
            " ""OWHS"".""StkOffsAct"" AS tw_stk_off, " & _
            "  ""OWHS"".""BalInvntAc"" AS tw_BalInvntAc," & _
            " ""OITW"".""StokRvlAct"" AS ow_stk_rval," & _
            " ""OITW"".""StkOffsAct"" AS ow_stk_off, " & _
            "  ""OITW"".""BalInvntAc"" AS ow_BalInvntAc," & _
            " ""OITM"".""GLMethod"" AS ""GLMethod"", " & _
            " CASE WHEN ""OITM"".""GLMethod"" = 'L' THEN ""OITW"".""BalInvntAc"" " & _
            " ELSE CASE WHEN ""OITM"".""GLMethod"" = 'C' THEN ""OITB"".""BalInvntAc"" " & _
            " ELSE ""OWHS"".""BalInvntAc"" END End AS Cta_incremento, " & _
            " CASE WHEN ""OITM"".""GLMethod"" = 'L' THEN ""OITW"".""BalInvntAc"" " & _
            " ELSE CASE WHEN ""OITM"".""GLMethod"" = 'C' THEN ""OITB"".""BalInvntAc"" " & _
            " ELSE ""OWHS"".""BalInvntAc"" END End AS Cta_decremento, " & _
            " CASE WHEN (a.""U_UnitCost"" - a.""U_C_UntCst"") > 0.9" & _
            " THEN " & vbTab & "CASE WHEN ""OITM"".""GLMethod"" = 'L' THEN ""OITW"".""BalInvntAc"" " & _
            " ELSE" & vbTab & "CASE WHEN ""OITM"".""GLMethod"" = 'C' THEN ""OITB"".""BalInvntAc"" " & _
            " ELSE ""OWHS"".""BalInvntAc"" END end ELSE " & _
            " CASE WHEN ""OITM"".""GLMethod"" = 'L' THEN ""OITW"".""BalInvntAc"" " & _
            " ELSE" & vbTab & "CASE WHEN ""OITM"".""GLMethod"" = 'C' THEN ""OITB"".""BalInvntAc"" " & _
            " ELSE ""OWHS"".""BalInvntAc"" END END END AS cuenta_correc, " & _
            "IFNULL(""OITM"".""SWeight1"",0) AS Peso " & _
            " FROM """ & Generales.BaseHANA & """.""OITM""" & _
            " LEFT OUTER JOIN " & _
            " """ & Generales.BaseHANA & """.""OWHS"" ON ""OITM"".""DfltWH"" = ""OWHS"".""WhsCode""" & _
            " RIGHT OUTER JOIN" & _
            " """ & Generales.BaseHANA & """.""@ZCIN1"" AS a ON ""OITM"".""ItemCode"" = a.""U_ItemCode""" & _
            " LEFT OUTER JOIN " & _
            " """ & Generales.BaseHANA & """.""OITW"" ON " & _
            """OITM"".""ItemCode"" = ""OITW"".""ItemCode"" AND ""OWHS"".""WhsCode"" = ""OITW"".""WhsCode""" & _
            " LEFT OUTER JOIN " & _
            " """ & Generales.BaseHANA & """.""OITB"" ON " & _
            """OITM"".""ItmsGrpCod"" = ""OITB"".""ItmsGrpCod""" & _
            "  LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL1"") ZB1 ON " & _
            " (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE a.""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) " & _
            "JOIN (SELECT ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr""" & _
            "  WHERE (a.""U_Origin"" <> 'L') AND (a.""U_Qty"" > 0) AND (a.""U_Year"" = " & ano & ") AND " & _
            " (a.""U_UnitCost"" <> ROUND(a.""U_C_UntCst"",2)) " & _
            " AND (""OITM"".""frozenFor"" = 'N') " & _
            str_valid_for & _
            " AND (a.""U_C_UntCst"" <> 0 ) AND " & _
            " ((a.""U_UnitCost"" - a.""U_C_UntCst"") >= 1 OR (a.""U_UnitCost"" - a.""U_C_UntCst"") <= -1) " & sqlbp & " ) AS FINAL " & cta_where & " " & _
            " ORDER BY cuenta_correc, ""U_ItemCode"", ""U_C_UntCst"" "
        End If


        ' A new empty table that is returned unchanged if the query throws, so the caller cannot
        ' tell a failure from an account with no corrections.
        Dim moDT As New DataTable

        ' The result carries every @ZCIN1 column from a.*, plus Item_Name, Peso (SWeight1, or 0
        ' when it is NULL), the nine account columns, GLMethod and the three computed account
        ' columns. The outer SELECT * passes them all through FINAL unchanged.
        Try
            ' Rows come back sorted by cuenta_correc, then item, then recalculated cost. These
            ' names resolve against FINAL, which is why ORDER BY uses the bare alias and column
            ' names instead of a.-qualified ones. For GLMethod 'L', cuenta_correc equals
            ' tw_BalInvntAc in the per-warehouse variant but ow_BalInvntAc in the
            ' default-warehouse variant, because the two variants map OITW and OWHS to opposite
            ' prefixes.
            moDT = DoQueryResultDT(SQL_zcin)
        Catch ex As Exception
            ' The method name is added to the message so the failing query can be told apart from
            ' the two other methods, which show the same kind of message.
            System.Windows.Forms.MessageBox.Show(ex.Message & " GetZCIN1_frmcorcta")
        End Try

        ' Returned with whatever account and branch filters applied. When the query fails, neither
        ' filter matters, because the table is the column-less one created above.
        Return moDT
    End Function


#End Region

End Class
