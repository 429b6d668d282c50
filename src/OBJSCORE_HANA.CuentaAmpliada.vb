' Finds and fills the three stock account columns (U_StockAct, U_StockRvAct, U_StkRvOfAct) on the
' year's @ZCIN1 rows, working at item-group, item or warehouse level.
' Resetea_cuentas_ampliada_zcin1 blanks the three columns for a year. Actualiza_cuenta_ampliada
' then copies non-blank accounts from matching active OGAR rules into them, choosing the level
' from each entry of the shared Eventos.arr_cuenta_ampliada. GetNivelGrupos_ampliada and
' GetNivelItems list the groups, items or warehouses whose source accounts are still blank. Reads
' go through DoQueryResultDT and writes through SP_PROCEDIMIENTO_HANA on the shared oRss
' recordset, and every error is shown in a message box and then swallowed.
Imports System.Data.SqlClient
Partial Public Class OBJSCORE_HANA
    ''' <summary>
    ''' Returns the item group codes for level 1, the item codes for level 2 and the warehouse
    ''' codes for level 3. A query error is shown in a message box and then swallowed.
    ''' </summary>
    Public Function GetNivelGrupos_ampliada(ByVal ano As Integer, ByVal orden As Integer) As DataTable
        ' dt starts as an empty table, so an orden outside 1 to 3, or a query that throws, gives
        ' the caller an empty DataTable rather than Nothing.
        Dim dt As DataTable = New DataTable
        Dim str As String
        Dim x As Object

        ' Builds an ODBC date escape for 31 December of the year; for ano = 2023 it is
        ' {d'2023-12-31'}. It is used with IFNULL on T_RefDate, so a rule passes when its
        ' reference date is null or exactly that day.
        Dim fecha_dic As String = "{d'" & ano & "-12-31'}"
        ' x is assigned three times and only the last value, orden itself, reaches the Select
        ' Case, so the array entries read here do not choose the branch.
        x = Eventos.arr_cuenta_ampliada(0)
        x = Eventos.arr_cuenta_ampliada(orden)
        x = orden

        ' x holds a boxed Integer, so Select Case compares it numerically with 1, 2 and 3; any
        ' other value matches no case and the empty dt is returned.
        Select Case x
            Case 1
                ' Group level: inventory items with quantity in that year, GLMethod 'C' and an
                ' active OGAR rule for the period where at least one of the three accounts is null
                ' or empty. IFNULL treats null and '' the same, and GROUP BY yields one row per
                ' group.
                str = " SELECT c.""ItmsGrpCod"" FROM """ & BaseHANA & """.""@ZCIN1"" A " & _
                " INNER JOIN """ & BaseHANA & """.""OITM"" B ON " & _
                " A.""U_ItemCode""  = B.""ItemCode"" " & _
                " INNER JOIN """ & BaseHANA & """.""OITB"" c ON c.""ItmsGrpCod"" = B.""ItmsGrpCod"" " & _
                " INNER JOIN """ & BaseHANA & """.""OGAR"" OG ON OG.""ItmsGrpCod"" = B.""ItmsGrpCod"" " & _
                " WHERE ( A.""U_Year"" = " & ano & " And a.""U_Qty"" > 0 " & _
                " And A.""U_ItemCode"" = B.""ItemCode""" & _
                " And b.""InvntItem"" = 'Y' " & _
                " AND OG.""PeriodCat"" = " & ano & _
                " AND OG.""Active"" = 'Y' " & _
                " And b.""GLMethod"" = 'C'" & _
                " AND b.""ItmsGrpCod"" = c.""ItmsGrpCod"" ) " & _
                " AND (IFNULL(OG.""StockAct"", '') = '' OR IFNULL(OG.""StockRvAct"", '') = '' " & _
                " OR  IFNULL(OG.""StkRvOfAct"", '') = '' ) " & _
                " AND  (IFNULL(OG.""T_RefDate""," & fecha_dic & ") = " & fecha_dic & ") " & _
                " GROUP BY c.""ItmsGrpCod"" "
                ' On failure dt keeps its empty table, so the caller cannot tell a failed query
                ' from one with no rows.
                Try
                    dt = DoQueryResultDT(str)
                Catch ex As Exception
                    MessageBox.Show(ex.Message & " GetNivelGrupos_ampliada")
                End Try

            Case 2
                ' Item level: the default-warehouse OITW row is LEFT JOINed, but the WHERE test
                ' a.ItemCode = b.ItemCode drops items that have no such row. Unlike case 1, this
                ' query has no GLMethod filter.
                str = " SELECT   c.""U_ItemCode"" AS ""ItemCode"" FROM """ & BaseHANA & """.""@ZCIN1"" c " & _
                " INNER JOIN  """ & BaseHANA & """.""OITM"" a  on c.""U_ItemCode"" = a.""ItemCode"" " & _
                " LEFT  JOIN  """ & BaseHANA & """.""OITB"" TB ON TB.""ItmsGrpCod"" = a.""ItmsGrpCod"" " & _
                " LEFT  JOIN  """ & BaseHANA & """.""OITW"" b  ON b.""ItemCode"" =  a.""ItemCode"" AND b.""WhsCode"" = a.""DfltWH"" " & _
                " INNER JOIN  """ & BaseHANA & """.""OGAR"" OG ON OG.""ItmsGrpCod"" = TB.""ItmsGrpCod"" " & _
                " WHERE ( c.""U_Qty"" > 0 And c.""U_Year"" = " & ano & " And a.""InvntItem"" = 'Y' AND a.""ItemCode"" = b.""ItemCode"" ) " & _
                " AND OG.""PeriodCat"" =  " & ano & " AND OG.""Active"" = 'Y' " & _
                " AND (IFNULL(OG.""StockAct"", '') = '' OR IFNULL(OG.""StockRvAct"", '') = ''  " & _
                " OR IFNULL(OG.""StkRvOfAct"", '') = '' ) " & _
                " AND  (IFNULL(OG.""T_RefDate""," & fecha_dic & ") = " & fecha_dic & ") " & _
                " GROUP BY c.""U_ItemCode""  "
                Try
                    dt = DoQueryResultDT(str)
                Catch ex As Exception
                    MessageBox.Show(ex.Message & " GetNivelGrupos_ampliada Item")
                End Try

            Case 3
                ' With gral_pricesys = "Y", OITW is matched on the @ZCIN1 row's own U_Wh
                ' warehouse; otherwise it is matched on the item's default warehouse. Neither
                ' warehouse query filters on T_RefDate.
                If gral_pricesys = "Y" Then
                    str = " SELECT OG.""WhsCode"" FROM """ & BaseHANA & """.""@ZCIN1"" c " & _
                      " INNER JOIN  """ & BaseHANA & """.""OITM"" a ON a.""ItemCode"" = c.""U_ItemCode"" " & _
                      " INNER JOIN  """ & BaseHANA & """.""OITW"" b ON b.""ItemCode"" = a.""ItemCode"" AND b.""WhsCode"" = c.""U_Wh"" " & _
                      " INNER JOIN """ & BaseHANA & """.""OGAR"" OG ON OG.""ItmsGrpCod"" = a.""ItmsGrpCod"" " & _
                      " WHERE ( c.""U_Qty"" > 0 And c.""U_Year"" = " & ano & " And c.""U_ItemCode"" = a.""ItemCode"" " & _
                      " And a.""InvntItem"" = 'Y' AND a.""ItemCode"" = b.""ItemCode"" ) " & _
                      " AND OG.""PeriodCat"" =  " & ano & " AND OG.""Active"" = 'Y' " & _
                      " AND (IFNULL(OG.""StockAct"", '') = '' OR IFNULL(OG.""StockRvAct"", '') = ''  " & _
                      " OR IFNULL(OG.""StkRvOfAct"", '') = '') " & _
                      " GROUP BY OG.""WhsCode"" "
                Else
                    ' The WHERE test on b.ItemCode again keeps only items that have a
                    ' default-warehouse OITW row.
                    str = " SELECT OG.""WhsCode"" FROM """ & BaseHANA & """.""@ZCIN1"" c " & _
                      " INNER JOIN  """ & BaseHANA & """.""OITM"" a ON a.""ItemCode"" = c.""U_ItemCode"" " & _
                      " LEFT  JOIN  """ & BaseHANA & """.""OITW"" b ON b.""ItemCode"" = a.""ItemCode"" AND b.""WhsCode"" = a.""DfltWH"" " & _
                      " INNER JOIN """ & BaseHANA & """.""OGAR"" OG ON OG.""ItmsGrpCod"" = a.""ItmsGrpCod"" " & _
                      " WHERE ( c.""U_Qty"" > 0 And c.""U_Year"" = " & ano & " And c.""U_ItemCode"" = a.""ItemCode"" " & _
                      " And a.""InvntItem"" = 'Y' AND a.""ItemCode"" = b.""ItemCode"" ) " & _
                      " AND OG.""PeriodCat"" =  " & ano & " AND OG.""Active"" = 'Y' " & _
                      " AND (IFNULL(OG.""StockAct"", '') = '' OR IFNULL(OG.""StockRvAct"", '') = ''  " & _
                      " OR IFNULL(OG.""StkRvOfAct"", '') = '') " & _
                      " GROUP BY OG.""WhsCode"" "
                End If
                Try
                    dt = DoQueryResultDT(str)
                Catch ex As Exception
                    MessageBox.Show(ex.Message & " GetNivelGrupos_ampliada Bodega")
                End Try

        End Select

        ' Returns the filled table when the query succeeded, and otherwise the empty table created
        ' at the start.
        Return dt
    End Function
    ''' <summary>
    ''' Loops over positions 0 to 2 of Eventos.arr_cuenta_ampliada, and each entry's value chooses
    ''' the work: 1 runs three group-level updates, 2 runs three item-level updates, 3 runs the
    ''' warehouse query. A value that appears twice runs its updates twice, but the second pass
    ''' changes nothing, because only blank target columns are written.
    ''' </summary>
    Public Function Actualiza_cuenta_ampliada(ByVal ano As Integer) As Integer
        Dim x As Object
        Dim dataBodega As Object
        Dim sql As String
        Dim ii As Integer
        ' Same year-end date escape as in GetNivelGrupos_ampliada, so the updates accept the same
        ' OGAR rows by T_RefDate.
        Dim fecha_dic As String = "{d'" & ano & "-12-31'}"

        ' Values other than 1, 2 and 3 match no case and that position is skipped.
        For ii = 0 To 2 ' creada para array act, rv, rvof
            x = Eventos.arr_cuenta_ampliada(ii)
            Select Case x

                Case 1
                    ' HANA's UPDATE ... FROM form copies OG.StockAct into U_StockAct. The column
                    ' is written only where the rule's account is non-blank and the target is
                    ' still blank, so existing values are never overwritten;
                    ' Resetea_cuentas_ampliada_zcin1 must run first for the accounts to be
                    ' recomputed.
                    sql = " UPDATE  """ & BaseHANA & """.""@ZCIN1"" A1 set  """ & "U_StockAct" & """ = OG.""StockAct"" " & _
                         " FROM """ & BaseHANA & """.""@ZCIN1"" A1" & _
                         " INNER JOIN """ & BaseHANA & """.""OITM"" B ON " & _
                         " A1.""U_ItemCode""  = B.""ItemCode"" " & _
                         " INNER JOIN """ & BaseHANA & """.""OITB"" c ON c.""ItmsGrpCod"" = B.""ItmsGrpCod"" " & _
                         " INNER JOIN """ & BaseHANA & """.""OGAR"" OG ON OG.""ItmsGrpCod"" = B.""ItmsGrpCod"" " & _
                         " WHERE ( A1.""U_Year"" = " & ano & " And a1.""U_Qty"" > 0 " & _
                         " And A1.""U_ItemCode"" = B.""ItemCode""" & _
                         " And b.""InvntItem"" = 'Y' " & _
                         " AND OG.""PeriodCat"" = " & ano & " AND OG.""Active"" = 'Y' " & _
                         " And  b.""ItmsGrpCod"" = c.""ItmsGrpCod"" ) " & _
                         " AND (IFNULL(OG.""StockAct"", '') <>  '' ) AND (IFNULL(A1.""U_StockAct"", '') =  '' )" & _
                         " AND (IFNULL(OG.""T_RefDate""," & fecha_dic & ") = " & fecha_dic & ") "
                    Try
                        ' Doubles every single quote so the whole statement can sit inside one
                        ' quoted literal passed to the procedure; for example IFNULL(x, '')
                        ' becomes IFNULL(x, '''') inside the call.
                        sql = Replace(sql, "'", "''")
                        sql = "CALL SP_PROCEDIMIENTO_HANA ('" & sql & "')"
                        ' Takes a fresh recordset from the DI API connection diCnn into the shared
                        ' oRss and releases it after the query.
                        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        oRss.DoQuery(sql)
                        LiberarObjetos(oRss)
                    Catch ex As Exception
                        ' Releases the recordset in the error path too, so a failed update does
                        ' not leave the object held; the loop then goes on with the next
                        ' statement.
                        LiberarObjetos(oRss)
                        MessageBox.Show(ex.Message & " Error cuenta ampliada Grupo-StockAct")
                    End Try
                    ' Same join and filters as the StockAct update, writing U_StockRvAct from
                    ' OG.StockRvAct under the same fill-only-if-blank rule.
                    sql = " UPDATE  """ & BaseHANA & """.""@ZCIN1"" A1 set  """ & "U_StockRvAct" & """ = OG.""StockRvAct"" " & _
                        " FROM """ & BaseHANA & """.""@ZCIN1"" A1" & _
                        " INNER JOIN """ & BaseHANA & """.""OITM"" B ON " & _
                        " A1.""U_ItemCode""  = B.""ItemCode"" " & _
                        " INNER JOIN """ & BaseHANA & """.""OITB"" c ON c.""ItmsGrpCod"" = B.""ItmsGrpCod"" " & _
                        " INNER JOIN """ & BaseHANA & """.""OGAR"" OG ON OG.""ItmsGrpCod"" = B.""ItmsGrpCod"" " & _
                        " WHERE ( A1.""U_Year"" = " & ano & " And a1.""U_Qty"" > 0 " & _
                        " And A1.""U_ItemCode"" = B.""ItemCode""" & _
                        " And b.""InvntItem"" = 'Y' " & _
                        " AND OG.""PeriodCat"" = " & ano & " AND OG.""Active"" = 'Y' " & _
                        " And  b.""ItmsGrpCod"" = c.""ItmsGrpCod"" ) " & _
                        " AND (IFNULL(OG.""StockRvAct"", '') <>  '' ) AND (IFNULL(A1.""U_StockRvAct"", '') =  '' )" & _
                        " AND (IFNULL(OG.""T_RefDate""," & fecha_dic & ") = " & fecha_dic & ") "
                    Try
                        sql = Replace(sql, "'", "''")
                        sql = "CALL SP_PROCEDIMIENTO_HANA ('" & sql & "')"
                        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        oRss.DoQuery(sql)
                        LiberarObjetos(oRss)
                    Catch ex As Exception
                        LiberarObjetos(oRss)
                        MessageBox.Show(ex.Message & " Error cuenta ampliada Grupo-StockRvAct")
                    End Try
                    ' Third group-level pass, for U_StkRvOfAct; each of the three columns is
                    ' updated on its own, so a failure in one does not stop the others.
                    sql = " UPDATE  """ & BaseHANA & """.""@ZCIN1"" A1 set  """ & "U_StkRvOfAct" & """ = OG.""StkRvOfAct"" " & _
                         " FROM """ & BaseHANA & """.""@ZCIN1"" A1" & _
                         " INNER JOIN """ & BaseHANA & """.""OITM"" B ON " & _
                         " A1.""U_ItemCode""  = B.""ItemCode"" " & _
                         " INNER JOIN """ & BaseHANA & """.""OITB"" c ON c.""ItmsGrpCod"" = B.""ItmsGrpCod"" " & _
                         " INNER JOIN """ & BaseHANA & """.""OGAR"" OG ON OG.""ItmsGrpCod"" = B.""ItmsGrpCod"" " & _
                         " WHERE ( A1.""U_Year"" = " & ano & " And a1.""U_Qty"" > 0 " & _
                         " And A1.""U_ItemCode"" = B.""ItemCode""" & _
                         " And b.""InvntItem"" = 'Y' " & _
                         " AND OG.""PeriodCat"" = " & ano & " AND OG.""Active"" = 'Y' " & _
                         " And  b.""ItmsGrpCod"" = c.""ItmsGrpCod"" ) " & _
                         " AND (IFNULL(OG.""StkRvOfAct"", '') <>  '' ) AND (IFNULL(A1.""U_StkRvOfAct"", '') =  '' )" & _
                          " AND (IFNULL(OG.""T_RefDate""," & fecha_dic & ") = " & fecha_dic & ") "
                    Try
                        sql = Replace(sql, "'", "''")
                        sql = "CALL SP_PROCEDIMIENTO_HANA ('" & sql & "')"
                        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        oRss.DoQuery(sql)
                        LiberarObjetos(oRss)
                    Catch ex As Exception
                        LiberarObjetos(oRss)
                        MessageBox.Show(ex.Message & " Error cuenta ampliada Grupo-StkRvOfAct")
                    End Try

                Case 2
                    ' Item-level update: it reaches OGAR through the item's group in OITB and
                    ' needs a default-warehouse OITW row, as the case 2 query does, and fills
                    ' U_StockAct only where it is blank.
                    sql = " UPDATE  """ & BaseHANA & """.""@ZCIN1"" c1 " & _
                       " set  """ & "U_StockAct" & """ = OG.""StockAct""  " & _
                       " FROM """ & BaseHANA & """.""@ZCIN1"" c1 " & _
                       " INNER JOIN  """ & BaseHANA & """.""OITM"" a  on c1.""U_ItemCode"" = a.""ItemCode"" " & _
                       " LEFT  JOIN  """ & BaseHANA & """.""OITB"" TB ON TB.""ItmsGrpCod"" = a.""ItmsGrpCod"" " & _
                       " LEFT  JOIN  """ & BaseHANA & """.""OITW"" b  ON b.""ItemCode"" =  a.""ItemCode"" And b.""WhsCode"" = a.""DfltWH"" " & _
                       " INNER JOIN  """ & BaseHANA & """.""OGAR"" OG ON OG.""ItmsGrpCod"" = TB.""ItmsGrpCod"" " & _
                       " WHERE ( c1.""U_Qty"" > 0 And c1.""U_Year"" = " & ano & " And a.""InvntItem"" = 'Y' AND a.""ItemCode"" = b.""ItemCode"" ) " & _
                       " AND OG.""PeriodCat"" =  " & ano & " AND OG.""Active"" = 'Y' " & _
                       " AND (IFNULL(OG.""StockAct"", '') <> '' ) AND (IFNULL(C1.""U_StockAct"", '') = '' )" & _
                       " AND  (IFNULL(OG.""T_RefDate""," & fecha_dic & ") = " & fecha_dic & ") "
                    Try
                        sql = Replace(sql, "'", "''")
                        sql = "CALL SP_PROCEDIMIENTO_HANA ('" & sql & "')"
                        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        oRss.DoQuery(sql)
                        LiberarObjetos(oRss)
                    Catch ex As Exception
                        LiberarObjetos(oRss)
                        MessageBox.Show(ex.Message & " Error cuenta ampliada ITEM-StkRvOfAct")
                    End Try
                    ' Item-level fill of U_StockRvAct with the same joins and blank-only rule.
                    sql = " UPDATE  """ & BaseHANA & """.""@ZCIN1"" c1 " & _
                         " set  """ & "U_StockRvAct" & """ = OG.""StockRvAct""  " & _
                         " FROM """ & BaseHANA & """.""@ZCIN1"" c1 " & _
                         " INNER JOIN  """ & BaseHANA & """.""OITM"" a  on c1.""U_ItemCode"" = a.""ItemCode"" " & _
                         " LEFT  JOIN  """ & BaseHANA & """.""OITB"" TB ON TB.""ItmsGrpCod"" = a.""ItmsGrpCod"" " & _
                         " LEFT  JOIN  """ & BaseHANA & """.""OITW"" b  ON b.""ItemCode"" =  a.""ItemCode"" And b.""WhsCode"" = a.""DfltWH"" " & _
                         " INNER JOIN  """ & BaseHANA & """.""OGAR"" OG ON OG.""ItmsGrpCod"" = TB.""ItmsGrpCod"" " & _
                         " WHERE ( c1.""U_Qty"" > 0 And c1.""U_Year"" = " & ano & " And a.""InvntItem"" = 'Y' AND a.""ItemCode"" = b.""ItemCode"" ) " & _
                         " AND OG.""PeriodCat"" =  " & ano & " AND OG.""Active"" = 'Y' " & _
                         " AND (IFNULL(OG.""StockRvAct"", '') <> '' ) AND (IFNULL(C1.""U_StockRvAct"", '') = '' ) " & _
                         " AND  (IFNULL(OG.""T_RefDate""," & fecha_dic & ") = " & fecha_dic & ") "
                    Try
                        sql = Replace(sql, "'", "''")
                        sql = "CALL SP_PROCEDIMIENTO_HANA ('" & sql & "')"
                        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        oRss.DoQuery(sql)
                        LiberarObjetos(oRss)
                    Catch ex As Exception
                        LiberarObjetos(oRss)
                        MessageBox.Show(ex.Message & " Error cuenta ampliada ITEM-StockRvAct")
                    End Try
                    ' Item-level fill of U_StkRvOfAct; it is the last statement run for a value of
                    ' 2.
                    sql = " UPDATE  """ & BaseHANA & """.""@ZCIN1"" c1 " & _
                          " set  """ & "U_StkRvOfAct" & """ = OG.""StkRvOfAct""  " & _
                          " FROM """ & BaseHANA & """.""@ZCIN1"" c1 " & _
                          " INNER JOIN  """ & BaseHANA & """.""OITM"" a  on c1.""U_ItemCode"" = a.""ItemCode"" " & _
                          " LEFT  JOIN  """ & BaseHANA & """.""OITB"" TB ON TB.""ItmsGrpCod"" = a.""ItmsGrpCod"" " & _
                          " LEFT  JOIN  """ & BaseHANA & """.""OITW"" b  ON b.""ItemCode"" =  a.""ItemCode"" And b.""WhsCode"" = a.""DfltWH"" " & _
                          " INNER JOIN  """ & BaseHANA & """.""OGAR"" OG ON OG.""ItmsGrpCod"" = TB.""ItmsGrpCod"" " & _
                          " WHERE ( c1.""U_Qty"" > 0 And c1.""U_Year"" = " & ano & " And a.""InvntItem"" = 'Y' AND a.""ItemCode"" = b.""ItemCode"" ) " & _
                          " AND OG.""PeriodCat"" =  " & ano & " AND OG.""Active"" = 'Y' " & _
                          " AND (IFNULL(OG.""StkRvOfAct"", '') <> '' ) AND (IFNULL(C1.""U_StkRvOfAct"", '') = '' ) " & _
                          " AND  (IFNULL(OG.""T_RefDate""," & fecha_dic & ") = " & fecha_dic & ") "
                    Try
                        sql = Replace(sql, "'", "''")
                        sql = "CALL SP_PROCEDIMIENTO_HANA ('" & sql & "')"
                        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        oRss.DoQuery(sql)
                        LiberarObjetos(oRss)
                    Catch ex As Exception
                        LiberarObjetos(oRss)
                        MessageBox.Show(ex.Message & " Error cuenta ampliada ITEM-StockRvAct")
                    End Try

                ' Warehouse level writes nothing: it runs the same query as
                ' GetNivelGrupos_ampliada case 3 and keeps the result in dataBodega.
                Case 3
                    If gral_pricesys = "Y" Then
                        sql = " SELECT OG.""WhsCode"" FROM """ & BaseHANA & """.""@ZCIN1"" c " & _
                       " INNER JOIN  """ & BaseHANA & """.""OITM"" a ON a.""ItemCode"" = c.""U_ItemCode"" " & _
                       " INNER JOIN  """ & BaseHANA & """.""OITW"" b ON b.""ItemCode"" = a.""ItemCode"" AND b.""WhsCode"" = c.""U_Wh"" " & _
                       " INNER JOIN """ & BaseHANA & """.""OGAR"" OG ON OG.""ItmsGrpCod"" = a.""ItmsGrpCod"" " & _
                       " WHERE ( c.""U_Qty"" > 0 And c.""U_Year"" = " & ano & " And c.""U_ItemCode"" = a.""ItemCode"" " & _
                       " And a.""InvntItem"" = 'Y' AND a.""ItemCode"" = b.""ItemCode"" ) " & _
                       " AND OG.""PeriodCat"" =  " & ano & " AND OG.""Active"" = 'Y' " & _
                       " AND (IFNULL(OG.""StockAct"", '') = '' OR IFNULL(OG.""StockRvAct"", '') = ''  " & _
                       " OR IFNULL(OG.""StkRvOfAct"", '') = '') " & _
                       " GROUP BY OG.""WhsCode"" "
                    Else
                        sql = " SELECT OG.""WhsCode"" FROM """ & BaseHANA & """.""@ZCIN1"" c " & _
                       " INNER JOIN  """ & BaseHANA & """.""OITM"" a ON a.""ItemCode"" = c.""U_ItemCode"" " & _
                       " LEFT  JOIN  """ & BaseHANA & """.""OITW"" b ON b.""ItemCode"" = a.""ItemCode"" AND b.""WhsCode"" = a.""DfltWH"" " & _
                       " INNER JOIN """ & BaseHANA & """.""OGAR"" OG ON OG.""ItmsGrpCod"" = a.""ItmsGrpCod"" " & _
                       " WHERE ( c.""U_Qty"" > 0 And c.""U_Year"" = " & ano & " And c.""U_ItemCode"" = a.""ItemCode"" " & _
                       " And a.""InvntItem"" = 'Y' AND a.""ItemCode"" = b.""ItemCode"" ) " & _
                       " AND OG.""PeriodCat"" =  " & ano & " AND OG.""Active"" = 'Y' " & _
                       " AND (IFNULL(OG.""StockAct"", '') = '' OR IFNULL(OG.""StockRvAct"", '') = ''  " & _
                       " OR IFNULL(OG.""StkRvOfAct"", '') = '') " & _
                       " GROUP BY OG.""WhsCode"" "
                    End If
                    Try
                        dataBodega = DoQueryResultDT(sql)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message & " GetNivelGrupos_ampliada Item")
                    End Try
            End Select
        Next ii
        ' After a For loop from 0 To 2 finishes, ii has stepped past the end, so the function
        ' returns 3.
        Return ii

    End Function
    Public Function Resetea_cuentas_ampliada_zcin1(ByVal ano As Integer) As Integer
        Dim str_update As String
        Dim tot As Integer

        str_update = "UPDATE   """ & BaseHANA & """.""@ZCIN1""" & _
                            " SET ""U_StockAct"" = '',""U_StockRvAct"" = '', ""U_StkRvOfAct"" = '' " & _
                            " WHERE ""U_Year"" = " & ano

        Try
            ' Quote doubling turns each = '' into = '''' so the statement survives being wrapped
            ' in the procedure's string argument.
            str_update = Replace(str_update, "'", "''")
            str_update = "CALL SP_PROCEDIMIENTO_HANA ('" & str_update & "')"
            ' Uses the shared oRss the same way as the updates, releasing it on success and on
            ' error.
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str_update)
            LiberarObjetos(oRss)
        Catch ex As Exception
            LiberarObjetos(oRss)
            MessageBox.Show(ex.Message & " Error cuenta ampliada Resetea_cuentas_ampliada_zcin1")
        End Try


        ' tot is never assigned, so the function returns 0 whatever the update does.
        Return tot
    End Function
    ''' <summary>
    ''' Lists inventory items with quantity in the year and GLMethod 'L' where any OITW row of the
    ''' item has a blank BalInvntAc, StokRvlAct or StkOffsAct. The comma joins act as inner joins
    ''' and there is no warehouse filter, so GROUP BY collapses several matching warehouses into one
    ''' row per item.
    ''' </summary>
    Public Function GetNivelItems(ByVal ano As Integer) As DataTable
        Dim str As String
        Dim dtItems As DataTable = New DataTable

        str = " SELECT a.""ItemCode"" FROM """ & BaseHANA & """.""@ZCIN1"" c, """ & BaseHANA & """.""OITM"" a, """ & BaseHANA & """.""OITW"" b " & _
                " WHERE ( c.""U_Qty"" > 0 And c.""U_Year"" = " & ano & " And c.""U_ItemCode"" = a.""ItemCode"" " & _
                " And a.""InvntItem"" = 'Y' AND a.""ItemCode"" = b.""ItemCode"" AND a.""GLMethod"" = 'L') " & _
                " AND (IFNULL(b.""BalInvntAc"", '') = '' OR IFNULL(b.""StokRvlAct"", '') = ''  " & _
                " OR IFNULL(b.""StkOffsAct"", '') = '') " & _
                " GROUP BY a.""ItemCode"" "
        ' A failed query is reported and swallowed, and the empty dtItems is returned.
        Try
            dtItems = DoQueryResultDT(str)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetNivelItems")
        End Try
        ' The result holds only an ItemCode column.
        Return dtItems

    End Function
End Class
