Imports SAPbobsCOM
Imports System.Windows.Forms
Imports System.Data.SqlClient

Partial Public Class OBJSCORE_SQL

#Region "PROGRAMACION 09/2019"

    Public Function GetZCIN1_frmcorcta(ByVal ano As Integer, ByVal cta As String, ByVal costoporbodega As Boolean) As DataTable
        Dim sql As String
        Dim SQL_filco As String
        ' An empty cta leaves SQL_filco as Nothing, which VB concatenates as an empty string, so
        ' no account filter is added. The filter sits outside the derived table FINAL because the
        ' alias cuenta_correc only exists there.
        If cta <> "" Then
            ' Doubling quotes keeps the account inside the SQL literal. For example, 1'10 becomes
            ' 1''10.
            SQL_filco = " WHERE ( cuenta_correc = '" & Replace(cta, "'", "''") & "' )"
        End If
        Dim strBranch As String
        ' "-1" means no branch is chosen and the query is left unfiltered. Any other Branch text
        ' is concatenated as it stands.
        If Eventos.Branch <> "-1" Then
            strBranch = " AND  (a.U_BPLid = " & Eventos.Branch & " ) "
        Else
            strBranch = ""
        End If

        ' Cost by warehouse uses inner joins on the row's own warehouse a.U_Wh. A row with no
        ' OITW, OWHS or OITB match is dropped.
        If costoporbodega = True Then
            ' Filters in order: quantity above 0, item not frozen, the str_valid_for text, unit
            ' cost not equal to the corrected cost rounded to 2 places, corrected cost nonzero,
            ' origin not 'L', and the year. For example, 10 against 9.5 differs by 0.5 and is
            ' excluded, while 10 against 8.7 differs by 1.3 and is kept.
            sql = "SELECT * " _
                & "FROM ( SELECT TOP 100 PERCENT a.*, OITM.ItemName AS Item_Name, OITW.StokRvlAct AS tw_stk_rval, OITW.StkOffsAct AS tw_stk_off, " _
                & "OITW.BalInvntAc AS tw_BalInvntAc, OWHS.StokRvlAct AS ow_stk_rval,  OWHS.StkOffsAct AS ow_stk_off, OWHS.BalInvntAc AS ow_BalInvntAc, " _
                & "OITB.StokRvlAct AS tb_stk_rval,  OITB.StkOffsAct AS tb_stk_off, OITB.BalInvntAc AS tb_BalInvntAc, " _
                & "dbo.OITM.GLMethod AS GLMethod, " _
                & " case WHEN dbo.OITM.GLMethod = 'L' THEN  OITW.BalInvntAc " _
                & " ELSE " _
                & " CASE WHEN dbo.OITM.GLMethod = 'C' THEN OITB.BalInvntAc " _
                & " Else  OWHS.BalInvntAc End End AS Cta_incremento, " _
                & " case WHEN dbo.OITM.GLMethod = 'L' THEN  OITW.BalInvntAc " _
                & " ELSE  CASE WHEN dbo.OITM.GLMethod = 'C' THEN OITB.BalInvntAc " _
                & " ELSE OWHS.BalInvntAc End End  AS Cta_decremento, " _
                & " case when (a.U_UnitCost - a.U_C_UntCst) > 0.9 then " _
                & "	case WHEN dbo.OITM.GLMethod = 'L' THEN  OITW.BalInvntAc " _
                & " ELSE	CASE WHEN dbo.OITM.GLMethod = 'C' THEN OITB.BalInvntAc " _
                & " ELSE OWHS.BalInvntAc END end " _
                & "else " _
                & " case WHEN dbo.OITM.GLMethod = 'L' THEN  OITW.BalInvntAc " _
                & " ELSE	CASE WHEN dbo.OITM.GLMethod = 'C' THEN OITB.BalInvntAc " _
                & " ELSE OWHS.BalInvntAc END " _
                & "END " _
                & " End AS cuenta_correc , " _
                & "ISNULL(OITM.Sweight1,0) as Peso " _
                & "FROM  [@ZCIN1] as a INNER JOIN " _
                & " OITW ON a.U_ItemCode = OITW.ItemCode AND a.U_Wh = OITW.WhsCode INNER JOIN " _
                & " OITM ON OITW.ItemCode = OITM.ItemCode INNER JOIN " _
                & " OWHS ON OITW.WhsCode = OWHS.WhsCode INNER JOIN " _
                & " OITB ON OITM.ItmsGrpCod = OITB.ItmsGrpCod  " _
                & "WHERE (a.U_Qty > 0)  AND (OITM.frozenFor = 'N') " & str_valid_for & " AND (a.U_UnitCost <> ROUND(a.U_C_UntCst,2)) " _
                & "AND ( a.U_C_UntCst  <> 0 ) " _
                & " AND (a.U_Origin <> 'L') AND (a.U_Year = " & ano & ")" _
                & " AND  ((a.U_UnitCost - a.U_C_UntCst) >= 1 OR (a.U_UnitCost - a.U_C_UntCst) <= -1) " & strBranch & "  ) AS FINAL   " _
                & SQL_filco _
                & "   ORDER BY cuenta_correc, U_ItemCode, U_C_UntCst "
        Else
            ' Without cost by warehouse, the warehouse is the item's default OITM.DfltWH, not
            ' a.U_Wh. The RIGHT OUTER JOIN keeps every @ZCIN1 row, but the WHERE test on
            ' OITM.frozenFor then drops rows with no OITM match. The tw_ and ow_ prefixes here
            ' come from OWHS and OITW, the reverse of the other branch.
            sql = "select * from ( SELECT TOP 100 PERCENT a.*, OITM.ItemName AS Item_Name, OITM.ItmsGrpCod AS tb_GrpCod, OITB.StokRvlAct AS tb_stk_rval, OITB.StkOffsAct AS tb_stk_off, " _
                    & " OITB.BalInvntAc AS tb_BalInvntAc, OWHS.StokRvlAct AS tw_stk_rval, OWHS.StkOffsAct AS tw_stk_off, " _
                    & "  OWHS.BalInvntAc AS tw_BalInvntAc, OITW.StokRvlAct AS ow_stk_rval, OITW.StkOffsAct AS ow_stk_off, " _
                    & "  OITW.BalInvntAc AS ow_BalInvntAc, OITM.GLMethod AS GLMethod, " _
                    & " case WHEN dbo.OITM.GLMethod = 'L' THEN  OITW.BalInvntAc " _
                    & " ELSE " _
                    & " CASE WHEN dbo.OITM.GLMethod = 'C' THEN OITB.BalInvntAc " _
                    & " Else  OWHS.BalInvntAc End End AS Cta_incremento, " _
                    & " case WHEN dbo.OITM.GLMethod = 'L' THEN  OITW.BalInvntAc " _
                    & " ELSE  CASE WHEN dbo.OITM.GLMethod = 'C' THEN OITB.BalInvntAc " _
                    & " ELSE OWHS.BalInvntAc End End  AS Cta_decremento, " _
                    & " case when (a.U_UnitCost - a.U_C_UntCst) > 0.9 then " _
                    & "	case WHEN dbo.OITM.GLMethod = 'L' THEN  OITW.BalInvntAc " _
                    & " ELSE	CASE WHEN dbo.OITM.GLMethod = 'C' THEN OITB.BalInvntAc " _
                    & " ELSE OWHS.BalInvntAc END end " _
                    & "else " _
                    & " case WHEN dbo.OITM.GLMethod = 'L' THEN  OITW.BalInvntAc " _
                    & " ELSE	CASE WHEN dbo.OITM.GLMethod = 'C' THEN OITB.BalInvntAc " _
                    & " ELSE OWHS.BalInvntAc END " _
                    & "END " _
                    & " End AS cuenta_correc, " _
                    & "ISNULL(OITM.Sweight1,0) as Peso " _
                    & " FROM OITM LEFT OUTER JOIN  " _
                    & " OWHS ON OITM.DfltWH = OWHS.WhsCode RIGHT OUTER JOIN" _
                    & " [@ZCIN1] AS a ON OITM.ItemCode = a.U_ItemCode " _
                    & "LEFT OUTER JOIN  OITW ON OITM.ItemCode = OITW.ItemCode AND OWHS.WhsCode = OITW.WhsCode LEFT OUTER JOIN  OITB ON OITM.ItmsGrpCod = OITB.ItmsGrpCod " _
                    & "WHERE (a.U_Origin <> 'L') AND (a.U_Qty > 0) AND (a.U_Year = " & ano & ") AND " _
                    & " (a.U_UnitCost <> ROUND(a.U_C_UntCst,2))  AND (OITM.frozenFor = 'N') " & str_valid_for & " AND (a.U_C_UntCst  <> 0 )" _
                    & " AND  ((a.U_UnitCost - a.U_C_UntCst) >= 1 OR (a.U_UnitCost - a.U_C_UntCst) <= -1) " & strBranch & "  ) AS FINAL " _
                     & SQL_filco _
                    & "   ORDER BY cuenta_correc, U_ItemCode, U_C_UntCst "
        End If
        ' Stays an empty table if the query fails, so callers can test Rows.Count.
        Dim dt_rec2 As New DataTable

        Try
            dt_rec2 = DoQueryResultDT(sql)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message & " GetZCIN1_frmcorcta")
        End Try

        Return dt_rec2
    End Function

    ''' <summary>
    ''' Uses the same row filters as GetZCIN1_frmcorcta, but takes the three accounts from the row's
    ''' own U_StockAct, U_StockRvAct and U_StkRvOfAct columns instead of deriving them from
    ''' GLMethod. InsertZCIN1 writes 0 into those columns, so rows it creates carry 0 accounts until
    ''' something else sets them.
    ''' </summary>
    Public Function GetZCIN1_frmcorcta_ampliada(ByVal ano As Integer, ByVal cta As String, ByVal costoporbodega As Boolean) As DataTable
        Dim sql As String
        Dim SQL_filco As String
        If cta <> "" Then
            SQL_filco = " WHERE ( cuenta_correc = '" & Replace(cta, "'", "''") & "' )"
        End If
        Dim strBranch As String
        If Eventos.Branch <> "-1" Then
            strBranch = " AND  (a.U_BPLid = " & Eventos.Branch & " ) "
        Else
            strBranch = ""
        End If

        ' The inner joins still drop rows without matching OITW, OWHS or OITB records, even though
        ' no column is read from them.
        If costoporbodega = True Then
            sql = "SELECT * " _
                & "FROM ( SELECT TOP 100 PERCENT a.*, OITM.ItemName AS Item_Name, " _
               & " dbo.OITM.GLMethod AS GLMethod, " _
               & " a.U_StockAct AS cuenta_correc, " _
               & " a.U_StockRvAct AS Cta_incremento, " _
               & " a.U_StkRvOfAct AS Cta_decremento, " _
               & "ISNULL(OITM.Sweight1,0) as Peso " _
               & "FROM  [@ZCIN1] as a INNER JOIN " _
               & " OITW ON a.U_ItemCode = OITW.ItemCode AND a.U_Wh = OITW.WhsCode INNER JOIN " _
               & " OITM ON OITW.ItemCode = OITM.ItemCode INNER JOIN " _
               & " OWHS ON OITW.WhsCode = OWHS.WhsCode INNER JOIN " _
               & " OITB ON OITM.ItmsGrpCod = OITB.ItmsGrpCod  " _
               & "WHERE (a.U_Qty > 0)  AND (OITM.frozenFor = 'N') " & str_valid_for & " AND (a.U_UnitCost <> ROUND(a.U_C_UntCst,2)) " _
               & "AND ( a.U_C_UntCst  <> 0 ) " _
               & " AND (a.U_Origin <> 'L') AND (a.U_Year = " & ano & ")" _
               & " AND  ((a.U_UnitCost - a.U_C_UntCst) >= 1 OR (a.U_UnitCost - a.U_C_UntCst) <= -1) " & strBranch & "  ) AS FINAL   " _
                & SQL_filco _
                & "   ORDER BY cuenta_correc, U_ItemCode, U_C_UntCst "
        Else
            ' The joins on the default warehouse still run, and the frozenFor test still removes
            ' rows with no item record.
            sql = "select * from ( SELECT TOP 100 PERCENT a.*, OITM.ItemName AS Item_Name, OITM.ItmsGrpCod AS tb_GrpCod, " _
                & " OITM.GLMethod AS GLMethod, " _
                & " a.U_StockAct AS cuenta_correc, " _
                & " a.U_StockRvAct AS Cta_incremento, " _
                & " a.U_StkRvOfAct AS Cta_decremento, " _
                & "ISNULL(OITM.Sweight1,0) as Peso " _
               & " FROM OITM LEFT OUTER JOIN  " _
               & " OWHS ON OITM.DfltWH = OWHS.WhsCode RIGHT OUTER JOIN" _
               & " [@ZCIN1] AS a ON OITM.ItemCode = a.U_ItemCode " _
               & "LEFT OUTER JOIN  OITW ON OITM.ItemCode = OITW.ItemCode AND OWHS.WhsCode = OITW.WhsCode LEFT OUTER JOIN  OITB ON OITM.ItmsGrpCod = OITB.ItmsGrpCod " _
               & "WHERE (a.U_Origin <> 'L') AND (a.U_Qty > 0) AND (a.U_Year = " & ano & ") AND " _
               & " (a.U_UnitCost <> ROUND(a.U_C_UntCst,2))  AND (OITM.frozenFor = 'N') " & str_valid_for & " AND (a.U_C_UntCst  <> 0 )" _
               & " AND  ((a.U_UnitCost - a.U_C_UntCst) >= 1 OR (a.U_UnitCost - a.U_C_UntCst) <= -1) " & strBranch & "  ) AS FINAL " _
                & SQL_filco _
                & "   ORDER BY cuenta_correc, U_ItemCode, U_C_UntCst "
        End If

        Dim dt_rec2 As New DataTable

        Try
            dt_rec2 = DoQueryResultDT(sql)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message & " GetZCIN1_frmcorcta_ampliada")
        End Try

        Return dt_rec2
    End Function

    ''' <summary>
    ''' Runs the stored procedure SBO_ActualizaCostos_CM_IFRS for the year. fecha_contabilizacion
    ''' must be yyyymmdd text. For example, 20190930 becomes the escape {d'2019-09-30'}, and the
    ''' call reads EXEC SBO_ActualizaCostos_CM_IFRS 2019,Y, {d'2019-09-30'}.
    ''' </summary>
    Public Function ActualizaCosto_OITW_OINM_IFRS(ByVal año_proceso As Integer, ByVal CostoPorBodega As Boolean, ByVal fecha_contabilizacion As String) As Integer
        Dim sql As String

        Try
            Dim fecha_in As String
            fecha_in = "{d'" & Mid(fecha_contabilizacion, 1, 4) & "-" & Mid(fecha_contabilizacion, 5, 2) & "-" & Mid(fecha_contabilizacion, 7, 2) & "'}"
            Dim sql_año As Integer = año_proceso
            Dim sql_CostoPorBodega As String = CostoPorBodega
            Dim sql_fecha_in As String = fecha_in
            ' The flag travels as Y or N, unquoted.
            sql_CostoPorBodega = IIf(CostoPorBodega, "Y", "N")
            sql = "EXEC SBO_ActualizaCostos_CM_IFRS " & sql_año & "," & sql_CostoPorBodega & ", " & sql_fecha_in

            ' oRss is a shared class field. Every path hands it to Consultas.LiberarObjetos before
            ' leaving, so the next method can reuse the field.
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Try

                oRss.DoQuery(sql)

            Catch ex As Exception
                ' A failed procedure call returns 0. If the outer Try catches, the function
                ' reaches its end without Return and yields the Integer default 0, so only 1 means
                ' success.
                System.Windows.Forms.MessageBox.Show(ex.Message & " ActualizaCosto_OITW_OINM_IFRS")
                Consultas.LiberarObjetos(oRss)
                Return 0
            End Try

            Consultas.LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            App.MessageBox(ex.Message)
        End Try

    End Function

    Public Function update_costo_iguales(ByVal ano As Integer, ByVal bodega As String, ByVal item As String, ByVal aux_U_UnitCost As Double, ByVal aux_balance As Double) As Integer
        Dim sql As String
        Dim cmd As New SqlCommand

        ' The Doubles are formatted with the current culture, and commas become dots for SQL. For
        ' example, 12,5 becomes 12.5. Any group separator is not removed.
        sql = " UPDATE dbo.[@ZCIN1] " _
            & "Set U_C_UntCst = " & aux_U_UnitCost.ToString.Replace(",", ".") & ", U_C_Balanc = " & aux_balance.ToString.Replace(",", ".") & ", U_C_Amount = 0 " _
            & " WHERE (dbo.[@ZCIN1].U_Year = " & ano & ")" _
            & " And (dbo.[@ZCIN1].U_ItemCode  = '" & Replace(item, "'", "''") & " ')" _
            & " AND (dbo.[@ZCIN1].U_Wh  = '" & Replace(bodega, "'", "''") & "' )"

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' The whole statement is wrapped as one literal for SP_PROCEDIMIENTO_SQL, so every
            ' quote is doubled again. An item O'B becomes O''B in the UPDATE and O''''B inside the
            ' EXEC literal, which reads back as the UPDATE with O''B.
            sql = Replace(sql, "'", "''")
            sql = "EXEC SP_PROCEDIMIENTO_SQL '" & sql & "'"

            oRss.DoQuery(sql)

            Consultas.LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            Consultas.LiberarObjetos(oRss)
        End Try

    End Function

    ''' <summary>
    ''' Clears status 'I' on every row of the year, across all branches, because no branch filter is
    ''' applied. Returns 0 if the update fails, otherwise 1.
    ''' </summary>
    Public Function update_status_i(ByVal ano As Integer) As Integer
        Dim sql As String
        Dim cmd As New SqlCommand
        Try
            sql = "UPDATE dbo.[@ZCIN1] " _
                & "SET U_Status = ''  " _
                & "WHERE (dbo.[@ZCIN1].U_Year = " & ano & ") AND (dbo.[@ZCIN1].U_Status = 'I' )"

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Doubles quotes for the EXEC literal, as in update_costo_iguales.
            sql = Replace(sql, "'", "''")
            sql = "EXEC SP_PROCEDIMIENTO_SQL '" & sql & "'"

            oRss.DoQuery(sql)
            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message & " update_status_i")
            Consultas.LiberarObjetos(oRss)
            Return 0
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Marks one item and warehouse row of the year with status 'I', adding the branch filter when
    ''' a branch is chosen. The result is 1 only when DoQuery succeeds, otherwise the Integer
    ''' default 0.
    ''' </summary>
    Public Function update_status_graba_i(ByVal ano As Integer, ByVal bodega As String, ByVal item As String) As Integer
        Dim sql As String
        Dim cmd As New SqlCommand
        ' Quotes are doubled here and doubled again at the EXEC wrapping.
        item = Replace(item, "'", "''")
        sql = "UPDATE dbo.[@ZCIN1] " _
        & "SET U_Status = 'I' " _
        & " WHERE (dbo.[@ZCIN1].U_Year = " & ano & ") AND (dbo.[@ZCIN1].U_ItemCode = '" & item & "' AND (dbo.[@ZCIN1].U_Wh = '" & Replace(bodega, "'", "''") & "' )) "

        ' Appended after the closing parenthesis of the WHERE, so the filter ANDs with the whole
        ' condition.
        If Eventos.Branch <> "-1" Then
            sql &= " AND U_BPLId = " & Eventos.Branch
        End If

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            sql = Replace(sql, "'", "''")
            sql = "EXEC SP_PROCEDIMIENTO_SQL '" & sql & "'"
            oRss.DoQuery(sql)
            update_status_graba_i = 1

        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message & " update_status_graba_i")
        End Try
        ' Runs after both success and failure, releasing oRss once.
        Consultas.LiberarObjetos(oRss)

    End Function

    ''' <summary>
    ''' Writes Estado into U_Status for every row of the year, with no branch filter. Returns 1 on
    ''' success and 0 after an error.
    ''' </summary>
    Public Function actualiza_estado_ZCIN1(ByVal ano As Integer, ByVal Estado As String) As Integer
        Dim sql As String
        Dim cmd As New SqlCommand

        sql = "UPDATE dbo.[@ZCIN1] " _
            & "SET U_Status = '" & Replace(Estado, "'", "''") & " ' " _
            & " WHERE (dbo.[@ZCIN1].U_Year = " & ano & ")"

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            sql = Replace(sql, "'", "''")
            sql = "EXEC SP_PROCEDIMIENTO_SQL '" & sql & "'"

            oRss.DoQuery(sql)

            actualiza_estado_ZCIN1 = 1
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message & " actualiza_estado_ZCIN1")
        End Try
        Consultas.LiberarObjetos(oRss)
    End Function

    ''' <summary>
    ''' condicion is placed after WHERE verbatim, so it must be complete SQL with its values already
    ''' quoted. An empty condicion returns the whole table.
    ''' </summary>
    Public Function GetZCIN1(ByVal condicion As String) As DataTable
        Dim sql As String
        If condicion = "" Then
            sql = "Select * FROM [@ZCIN1]"
        Else
            sql = "Select * FROM [@ZCIN1] WHERE " & condicion
        End If


        ' Called before every read of the table.
        ACTUALIZAR_TABLA_BRANCH()

        Dim dt_rec2 As New DataTable

        Try
            dt_rec2 = DoQueryResultDT(sql)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message & " GetZCIN1")
        End Try

        Return dt_rec2
    End Function

    ''' <summary>
    ''' Lists origin 'P' items whose summed SaldosXBodega balance is zero in warehouses flagged
    ''' U_InRev_fg = 'Y', with their average company price.
    ''' </summary>
    Public Function GetZCIN1_P_EN_CERO(ByVal costoxbodega As Boolean) As DataTable
        Dim sql, strBranch As String

        If Eventos.Branch <> "-1" Then
            strBranch = " WHERE  (b.BPLid = " & Eventos.Branch & " ) "
        Else
            strBranch = ""
        End If

        ' This branch groups by item and price together, so each group holds one price, its
        ' average equals that price, and an item with several prices can appear more than once.
        ' The zero-sum test applies per group. The branch filter uses b.BPLid.
        If costoxbodega = False Then
            sql = " SELECT a.Articulo as ItemCode, avg(b.Price) as Price " _
                 & " FROM  SaldosXBodega a INNER JOIN " _
                 & " dbo.SaldosXCompañia b ON a.Articulo = b.Articulo INNER JOIN " _
                 & " dbo.OWHS c ON a.Bodega = c.WhsCode " & strBranch & " GROUP BY a.Articulo, b.origin, c.U_InRev_fg, b.Price " _
                 & " HAVING (b.origin = 'P') AND (SUM(a.Saldo) = 0) AND (c.U_InRev_fg = 'Y') AND (b.Price <> 0) "

        Else
            ' Rebuilt with AND, because this query already has a WHERE. It filters on the
            ' warehouse's c.BPLid.
            If Eventos.Branch <> "-1" Then
                strBranch = " AND  (c.BPLid = " & Eventos.Branch & " ) "
            Else
                strBranch = ""
            End If

            ' Groups by item only, so each item yields one row whose Price averages b.Price over
            ' every joined warehouse row with a.Price above 0.
            sql = " SELECT  a.Articulo as ItemCode , avg(b.Price) as Price" _
                & " FROM SaldosXBodega a INNER JOIN SaldosXCompañia b ON a.Articulo = b.Articulo " _
                 & "INNER JOIN dbo.OWHS c ON a.Bodega = c.WhsCode" _
                 & " where a.Price > 0 and b.origin = 'P' AND c.U_InRev_fg = 'Y' " _
                 & strBranch & " GROUP BY a.Articulo HAVING  SUM(a.Saldo) = 0 "

        End If

        Dim dt_rec2 As New DataTable

        Try
            dt_rec2 = DoQueryResultDT(sql)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message & " GetZCIN1_P_EN_CERO")
        End Try

        Return dt_rec2
    End Function

    ''' <summary>
    ''' Lists origin 'P' items with a positive total balance in warehouses flagged U_InRev_fg = 'Y',
    ''' sorted by item. Without cost by warehouse, the company price b.Price must be nonzero. With
    ''' it, the warehouse price a.Price must be above 0.
    ''' </summary>
    Public Function GetZCIN1_P_CON_STOCK(ByVal costoxbodega As Boolean) As DataTable
        Dim sql, strBranch As String


        If Eventos.Branch <> "-1" Then
            strBranch = " AND  (c.BPLid = " & Eventos.Branch & " ) "
        Else
            strBranch = ""
        End If
        If costoxbodega = False Then
            sql = " SELECT a.Articulo as ItemCode FROM " _
            & " SaldosXBodega a INNER JOIN " _
             & " SaldosXCompañia b ON a.Articulo = b.Articulo INNER JOIN  dbo.OWHS c ON a.Bodega = c.WhsCode " _
            & "WHERE b.origin = 'P'  AND  c.U_InRev_fg = 'Y' AND b.Price <> 0 " & strBranch _
            & " GROUP BY a.Articulo " _
            & " HAVING (SUM(a.Saldo) > 0) " _
            & " ORDER BY a.Articulo"

        Else
            sql = " SELECT a.Articulo as ItemCode FROM SaldosXBodega a " _
            & " INNER JOIN SaldosXCompañia b ON a.Articulo = b.Articulo " _
            & "INNER JOIN dbo.OWHS c ON a.Bodega = c.WhsCode " _
            & " where b.origin = 'P'  AND c.U_InRev_fg = 'Y' AND a.Price > 0 " & strBranch _
            & " GROUP BY a.Articulo " _
            & " HAVING(SUM(a.Saldo) > 0) " _
            & " ORDER BY a.Articulo"
        End If

        ' Runs after the SQL text is built but before the query.
        ACTUALIZAR_TABLA_BRANCH()

        Dim dt_rec2 As New DataTable

        Try
            dt_rec2 = DoQueryResultDT(sql)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message & " GetZCIN1_P_CON_STOCK")
        End Try

        Return dt_rec2
    End Function

    ''' <summary>
    ''' Returns the issue lines (IGE1) of production order docum for item codigo, matched to the
    ''' order line by BaseEntry, ItemCode and BaseLine. Only items whose company origin is 'L' come
    ''' back, with both the company price and the warehouse price.
    ''' </summary>
    Public Function GetLabor(ByVal codigo As String, ByVal docum As Integer) As DataTable
        Dim sql As String, strBranch As String

        If Eventos.Branch <> "-1" Then
            strBranch = " WHERE  (b.BPLid = " & Eventos.Branch & " ) "
        Else
            strBranch = ""
        End If

        sql = " SELECT " _
                & " b.DocEntry, c.ItemCode, c.Quantity, c.Price, c.DocEntry AS Ige1_DocEntry," _
                & " b.DocNum, d.origin, " _
                & " e.Price AS bodega_costo, d.Price AS company_costo, a.wareHouse " _
                & " FROM    dbo.WOR1 a" _
                & " INNER JOIN dbo.OWOR b ON a.DocEntry = b.DocEntry" _
                & " INNER JOIN dbo.IGE1 c ON b.DocEntry = c.BaseEntry AND a.ItemCode = c.ItemCode AND a.LineNum = c.BaseLine" _
                & " INNER JOIN dbo.SaldosXCompañia d ON a.ItemCode = d.Articulo" _
                & " INNER JOIN  dbo.SaldosXBodega e ON a.ItemCode = e.Articulo AND a.wareHouse = e.Bodega" _
                & " WHERE   (b.DocEntry = " & docum & ") AND (d.origin = 'L') AND a.ItemCode = '" & Replace(codigo, "'", "''") & "' "

        Dim dt_s As New DataTable

        Try
            dt_s = DoQueryResultDT(sql)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message & " GetLabor")
        End Try
        Return dt_s

    End Function

    Public Function InsertZCIN1(ByVal ano As Integer, ByVal mes As Integer, ByVal codigo As String, ByVal bodega As String,
                                ByVal saldo_unidades As Double, ByVal costo_unitario As String, ByVal costo_total As String, ByVal origen As String, ByVal nro_remision As Long,
                                ByVal N_date As String, ByVal N_Currency As String, ByVal N_qty As String, ByVal N_Unitcost As String, ByVal N_Percent As String, ByVal N_Situac As Integer,
                                ByVal F_Rcp_No As Long, ByVal F_Date As String, ByVal F_Currency As String, ByVal F_Qty As String, ByVal F_UnitCost As String, ByVal F_Percent As String, ByVal F_Situac As Integer,
                                ByVal C_Unitcost As String, ByVal C_Balance As String, ByVal C_Amount As String, ByVal Status As String, ByVal Version As String) As Integer
        Dim cmd As New SqlCommand
        Dim sql, sql3, strcode As String
        Dim codigo2 As Long

        ' codigo2 is still 0 here, so strcode starts as 00000000.
        strcode = Microsoft.VisualBasic.Right("00000000" & codigo2, 8)
        Try

            ' The next key is the highest Code plus 1, padded to 8 digits. For example, 00000041
            ' gives 42 and then 00000042. An empty table gives ISNULL 0, then 1, then 00000001. A
            ' non-numeric Code makes CType throw into the Catch.
            sql3 = "Select isnull(max(code),0) AS Code FROM [@ZCIN1]"
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRss.DoQuery(sql3)
            If oRss.RecordCount > 0 Then
                strcode = oRss.Fields.Item("Code").Value.ToString.Trim
                codigo2 = CType(strcode, Long) + 1
            End If
            ' Right keeps the last 8 characters. For example, 0000000042 becomes 00000042.
            strcode = Microsoft.VisualBasic.Right("00000000" & codigo2, 8)
            ' Released before reuse because the same field oRss receives the next recordset.
            Consultas.LiberarObjetos(oRss)

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            sql = "INSERT INTO [@ZCIN1](Code,Name,U_Year,U_Month,U_ItemCode,U_Wh, U_Qty, U_UnitCost, U_Balance, U_origin,U_N_Rcp_No," _
                & "U_N_date,U_N_Currcy,U_N_Qty, U_N_UniCst, U_N_Percnt, U_N_Situac, U_F_Rcp_No,U_F_date, U_F_Currcy, U_F_Qty, U_F_UntCst," _
                & " U_F_Percnt, U_F_Situac, U_C_UntCst, U_C_Balanc, U_C_Amount, U_Status, U_Version_ll, U_TrnsType_N, U_TrnsType_I, U_CreatedByN, " _
                & "U_CreatedByI, U_BPLId, U_StockAct,U_StockRvAct, U_StkRvOfAct)"

            sql = sql & " Values ( '" & strcode & "','" & strcode & "'," _
                & ano & "," _
                & mes & ",'" _
                & Replace(codigo, "'", "''") & "','" _
                & Replace(bodega, "'", "''") & "'," _
                & saldo_unidades.ToString.Replace(",", ".") & "," _
                & costo_unitario.ToString.Replace(",", ".") & "," _
                & costo_total.ToString.Replace(",", ".") & ",'" _
                & Replace(origen, "'", "''") & "'," _
                & nro_remision & "," _
                & N_date & ",'" _
                & Replace(N_Currency, "'", "''") & "'," _
                & N_qty.ToString.Replace(",", ".") & "," _
                & N_Unitcost.ToString.Replace(",", ".") & "," _
                & N_Percent.ToString.Replace(",", ".") & ",'" _
                & N_Situac & "'," _
                & F_Rcp_No & "," _
                & F_Date & ",'" _
                & Replace(F_Currency, "'", "''") & "'," _
                & F_Qty.ToString.Replace(",", ".") & "," _
                & F_UnitCost.ToString.Replace(",", ".") & "," _
                & F_Percent.ToString.Replace(",", ".") & "," _
                & F_Situac.ToString.Replace(",", ".") & "," _
                & C_Unitcost.ToString.Replace(",", ".") & "," _
                & C_Balance.ToString.Replace(",", ".") & "," _
                & C_Amount.ToString.Replace(",", ".") & ",'" _
                & Replace(Status, "'", "''") & "', '" _
                & Replace(Version, "'", "''") & "', 0,0,0,0,0,0,0,0)"

            ' Doubles quotes for the EXEC literal, as in update_costo_iguales.
            sql = Replace(sql, "'", "''")
            sql = "EXEC SP_PROCEDIMIENTO_SQL '" & sql & "'"
            oRss.DoQuery(sql)

            Consultas.LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            Dim aux_error As String
            ' The message shows only the item code, not the exception text.
            aux_error = "Error en código2 : " & codigo
            System.Windows.Forms.MessageBox.Show(aux_error)
            Consultas.LiberarObjetos(oRss)
        End Try
    End Function

#End Region

End Class
