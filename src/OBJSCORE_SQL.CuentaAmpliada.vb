Partial Public Class OBJSCORE_SQL

#Region "Cuenta ampliada"
    ''' <summary>
    ''' For the determination level orden (1 item group, 2 item, 3 warehouse, as held in
    ''' arr_cuenta_ampliada) lists the groups, items or warehouses of the year's count lines whose
    ''' active OGAR rule for the year lacks one of its three stock accounts. The columns are
    ''' ItmsGrpCod, ItemCode or WhsCode. A query error is shown and an empty table is returned.
    ''' </summary>
    Public Function GetNivelGrupos_ampliada(ByVal ano As Integer, ByVal orden As Integer) As DataTable
        Dim sSql As String = ""
        Dim fecha_dic As String = "{d'" & ano & "-12-31'}"
        Dim oTable As New DataTable

        Select Case orden
            Case 1
                sSql = " SELECT c.ItmsGrpCod FROM [@ZCIN1] A " _
                     & " INNER JOIN OITM B ON A.U_ItemCode = B.ItemCode " _
                     & " INNER JOIN OITB c ON c.ItmsGrpCod = B.ItmsGrpCod " _
                     & " INNER JOIN OGAR OG ON OG.ItmsGrpCod = B.ItmsGrpCod " _
                     & " WHERE ( A.U_Year = " & ano & " AND A.U_Qty > 0 " _
                     & " AND B.InvntItem = 'Y' " _
                     & " AND OG.PeriodCat = '" & ano & "' " _
                     & " AND OG.Active = 'Y' " _
                     & " AND B.GLMethod = 'C' ) " _
                     & " AND (ISNULL(OG.StockAct, '') = '' OR ISNULL(OG.StockRvAct, '') = '' " _
                     & " OR ISNULL(OG.StkRvOfAct, '') = '' ) " _
                     & " AND (ISNULL(OG.T_RefDate, " & fecha_dic & ") = " & fecha_dic & ") " _
                     & " GROUP BY c.ItmsGrpCod "
            Case 2
                ' Only items with a stock row in their default warehouse are listed.
                sSql = " SELECT c.U_ItemCode AS ItemCode FROM [@ZCIN1] c " _
                     & " INNER JOIN OITM a ON c.U_ItemCode = a.ItemCode " _
                     & " LEFT JOIN OITB TB ON TB.ItmsGrpCod = a.ItmsGrpCod " _
                     & " LEFT JOIN OITW b ON b.ItemCode = a.ItemCode AND b.WhsCode = a.DfltWH " _
                     & " INNER JOIN OGAR OG ON OG.ItmsGrpCod = TB.ItmsGrpCod " _
                     & " WHERE ( c.U_Qty > 0 AND c.U_Year = " & ano & " AND a.InvntItem = 'Y' AND a.ItemCode = b.ItemCode ) " _
                     & " AND OG.PeriodCat = '" & ano & "' AND OG.Active = 'Y' " _
                     & " AND (ISNULL(OG.StockAct, '') = '' OR ISNULL(OG.StockRvAct, '') = '' " _
                     & " OR ISNULL(OG.StkRvOfAct, '') = '' ) " _
                     & " AND (ISNULL(OG.T_RefDate, " & fecha_dic & ") = " & fecha_dic & ") " _
                     & " GROUP BY c.U_ItemCode "
            Case 3
                ' With cost by warehouse the warehouse is the count line's, otherwise the item's
                ' default warehouse.
                If gral_pricesys = "Y" Then
                    sSql = " SELECT OG.WhsCode FROM [@ZCIN1] c " _
                         & " INNER JOIN OITM a ON a.ItemCode = c.U_ItemCode " _
                         & " INNER JOIN OITW b ON b.ItemCode = a.ItemCode AND b.WhsCode = c.U_Wh "
                Else
                    sSql = " SELECT OG.WhsCode FROM [@ZCIN1] c " _
                         & " INNER JOIN OITM a ON a.ItemCode = c.U_ItemCode " _
                         & " LEFT JOIN OITW b ON b.ItemCode = a.ItemCode AND b.WhsCode = a.DfltWH "
                End If
                sSql = sSql _
                     & " INNER JOIN OGAR OG ON OG.ItmsGrpCod = a.ItmsGrpCod " _
                     & " WHERE ( c.U_Qty > 0 AND c.U_Year = " & ano & " " _
                     & " AND a.InvntItem = 'Y' AND a.ItemCode = b.ItemCode ) " _
                     & " AND OG.PeriodCat = '" & ano & "' AND OG.Active = 'Y' " _
                     & " AND (ISNULL(OG.StockAct, '') = '' OR ISNULL(OG.StockRvAct, '') = '' " _
                     & " OR ISNULL(OG.StkRvOfAct, '') = '') " _
                     & " GROUP BY OG.WhsCode "
            Case Else
                Return oTable
        End Select

        Try
            oTable = DoQueryResultDT(sSql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetNivelGrupos_ampliada")
        End Try

        Return oTable
    End Function

    ''' <summary>
    ''' Fills the three account fields (U_StockAct, U_StockRvAct, U_StkRvOfAct) of the year's
    ''' count lines from the matching OGAR rule, for each level held in arr_cuenta_ampliada
    ''' (1 item group, 2 item). Only empty fields are written; the warehouse level has no update.
    ''' </summary>
    Public Function Actualiza_cuenta_ampliada(ByVal ano As Integer) As Integer
        Dim sql As String
        Dim ii, k As Integer
        Dim nivel As Integer
        Dim fecha_dic As String = "{d'" & ano & "-12-31'}"
        ' Field of the count line and the OGAR column it is taken from.
        Dim campos() As String = {"U_StockAct", "U_StockRvAct", "U_StkRvOfAct"}
        Dim cuentas() As String = {"StockAct", "StockRvAct", "StkRvOfAct"}

        For ii = 0 To 2
            nivel = Eventos.arr_cuenta_ampliada(ii)
            If nivel <> 1 And nivel <> 2 Then Continue For

            For k = 0 To 2
                If nivel = 1 Then
                    sql = " UPDATE A1 SET " & campos(k) & " = OG." & cuentas(k) _
                        & " FROM [@ZCIN1] A1 " _
                        & " INNER JOIN OITM B ON A1.U_ItemCode = B.ItemCode " _
                        & " INNER JOIN OITB c ON c.ItmsGrpCod = B.ItmsGrpCod " _
                        & " INNER JOIN OGAR OG ON OG.ItmsGrpCod = B.ItmsGrpCod " _
                        & " WHERE ( A1.U_Year = " & ano & " AND A1.U_Qty > 0 " _
                        & " AND B.InvntItem = 'Y' " _
                        & " AND OG.PeriodCat = '" & ano & "' AND OG.Active = 'Y' ) " _
                        & " AND (ISNULL(OG." & cuentas(k) & ", '') <> '' ) AND (ISNULL(A1." & campos(k) & ", '') = '' ) " _
                        & " AND (ISNULL(OG.T_RefDate, " & fecha_dic & ") = " & fecha_dic & ") "
                Else
                    sql = " UPDATE c1 SET " & campos(k) & " = OG." & cuentas(k) _
                        & " FROM [@ZCIN1] c1 " _
                        & " INNER JOIN OITM a ON c1.U_ItemCode = a.ItemCode " _
                        & " LEFT JOIN OITB TB ON TB.ItmsGrpCod = a.ItmsGrpCod " _
                        & " LEFT JOIN OITW b ON b.ItemCode = a.ItemCode AND b.WhsCode = a.DfltWH " _
                        & " INNER JOIN OGAR OG ON OG.ItmsGrpCod = TB.ItmsGrpCod " _
                        & " WHERE ( c1.U_Qty > 0 AND c1.U_Year = " & ano & " AND a.InvntItem = 'Y' AND a.ItemCode = b.ItemCode ) " _
                        & " AND OG.PeriodCat = '" & ano & "' AND OG.Active = 'Y' " _
                        & " AND (ISNULL(OG." & cuentas(k) & ", '') <> '' ) AND (ISNULL(c1." & campos(k) & ", '') = '' ) " _
                        & " AND (ISNULL(OG.T_RefDate, " & fecha_dic & ") = " & fecha_dic & ") "
                End If

                Try
                    sql = Replace(sql, "'", "''")
                    sql = "EXEC SP_PROCEDIMIENTO_SQL '" & sql & "'"
                    oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    oRss.DoQuery(sql)
                    Consultas.LiberarObjetos(oRss)
                Catch ex As Exception
                    Consultas.LiberarObjetos(oRss)
                    MessageBox.Show(ex.Message & " Error cuenta ampliada " & IIf(nivel = 1, "Grupo-", "ITEM-") & cuentas(k))
                End Try
            Next
        Next

        Return ii
    End Function

    ''' <summary>
    ''' Blanks the three account fields on every count line of the year, so that
    ''' Actualiza_cuenta_ampliada refills them from the current OGAR rules. Returns 1, or 0 when
    ''' the update fails.
    ''' </summary>
    Public Function Resetea_cuentas_ampliada_zcin1(ByVal ano As Integer) As Integer
        Dim sql As String

        sql = "UPDATE [@ZCIN1] SET U_StockAct = '', U_StockRvAct = '', U_StkRvOfAct = '' " _
            & " WHERE U_Year = " & ano

        Try
            sql = Replace(sql, "'", "''")
            sql = "EXEC SP_PROCEDIMIENTO_SQL '" & sql & "'"
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql)
            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            Consultas.LiberarObjetos(oRss)
            MessageBox.Show(ex.Message & " Error cuenta ampliada Resetea_cuentas_ampliada_zcin1")
            Return 0
        End Try

        Return 1
    End Function
#End Region

#Region "ZLIB"
    ''' <summary>
    ''' Deletes the analysis rows (every package but "GL") of one account and year from @ZLIB1,
    ''' limited to the branches the user may see, as GetCuentasAnalisis lists them.
    ''' </summary>
    Public Function DeleteZLIB_Analisis(ByVal ano As Integer, ByVal cuenta As String) As Integer
        Dim sqlstr As String

        sqlstr = " DELETE J FROM [@ZLIB1] J " _
               & " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) " _
               & " ELSE J.U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) " _
               & " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " _
               & " WHERE J.U_ano = " & ano & " AND J.U_Cuenta = '" & Replace(Trim(cuenta), "'", "''") & "' AND J.U_PkgID <> 'GL' "

        ACTUALIZAR_TABLA_BRANCH()
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlstr)
            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            Consultas.LiberarObjetos(oRss)
            MessageBox.Show(ex.Message & " DeleteZLIB_Analisis")
            Return 0
        End Try
        Return 1
    End Function
#End Region

End Class
