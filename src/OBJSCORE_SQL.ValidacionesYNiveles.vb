Partial Public Class OBJSCORE_SQL

#Region "CONSULTAS"
    ''' <summary>
    ''' Lists each warehouse flagged u_inrev_fg = 'N' that has at least one movement of transaction
    ''' type 18, 20 or 69 dated in the given year. The EXISTS test keeps one row per warehouse no
    ''' matter how many movements match. On a query error a message is shown and an empty table is
    ''' returned.
    ''' </summary>
    Public Function GetBodegasFlagNconMov(ByVal ano As Integer) As DataTable
        Dim sSql As String

        ' gKardexIFRS decides the movement source: the OINM_V view when it is set, the oinm table
        ' otherwise. The two branches differ only in that source, so a change to the filter must
        ' be made in both.
        If gKardexIFRS = True Then
            sSql = " select a.whscode, a.whsname" _
                 & " from owhs a" _
                 & " where a.u_inrev_fg = 'N' and " _
                 & " exists ( select b.warehouse from OINM_V b where b.transtype in (18,20,69) " _
                 & " and b.warehouse = a.whscode and year(docdate) = " & ano & " ) " _
                 & " group by a.whscode, a.whsname "
        Else
            sSql = " select a.whscode, a.whsname" _
             & " from owhs a" _
             & " where a.u_inrev_fg = 'N' and " _
             & " exists ( select b.warehouse from oinm b where b.transtype in (18,20,69) " _
             & " and b.warehouse = a.whscode and year(docdate) = " & ano & " ) " _
             & " group by a.whscode, a.whsname "
        End If


        Dim oTable As New DataTable

        Try
            oTable = DoQueryResultDT(sSql)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return oTable
    End Function

    ''' <summary>
    ''' Returns suppliers (cardtype 'S') whose u_tipo is neither 'N' nor 'E'. isnull maps a null
    ''' u_tipo to '', so suppliers with no type are included.
    ''' </summary>
    Public Function GetProveedoresSinTipo() As DataTable
        Dim sSql As String
        sSql = " select cardcode , cardname from ocrd where cardtype = 'S' and isnull(u_tipo, '') not in('N', 'E') "

        Dim oTable As New DataTable

        Try
            oTable = DoQueryResultDT(sSql)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return oTable
    End Function

    Public Function GetInconsistenciaSaldos() As DataTable
        Dim sSql As String
        ' Runs as one batch over three temp tables. #t1 holds each stock item's total onhand, #t2
        ' sums onhand across its oitw warehouse rows, and #t3 keeps items where the two differ.
        ' The last SELECT adds the item names, and the DROPs clear the temp tables. For example,
        ' onhand 10 with warehouse rows of 4 and 5 gives 9, so the item is listed. Items with no
        ' oitw rows drop out at the #t3 join.
        sSql = " select itemcode, onhand into #t1 from oitm where invntitem = 'Y' " _
            & " select a.itemcode, sum(a.onhand) sumonhand into #t2 from oitw a, oitm b " _
            & " where a.itemcode = b.itemcode and b.invntitem = 'Y' group by a.itemcode " _
            & " select a.itemcode into #t3 from #t1 a, #t2 b where a.itemcode = b.itemcode " _
            & " and a.onhand <> b.sumonhand " _
            & " select a.itemcode, b.itemname from #t3 a, oitm b where a.itemcode = b.itemcode " _
            & " drop table #t1 drop table #t2 drop table #t3 "


        Dim oTable As New DataTable

        Try
            oTable = DoQueryResultDT(sSql)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return oTable
    End Function
    Public Function GetItemCancelados() As DataTable
        Dim sSql As String

        ' Flags stock items that are marked canceled but still hold a positive onhand.
        sSql = " select itemcode, itemname from oitm where invntitem = 'Y' and onhand > 0 and canceled = 'Y' "

        Dim oTable As New DataTable

        Try
            oTable = DoQueryResultDT(sSql)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return oTable
    End Function

    Public Function Getoinm(ByVal ano As Integer) As DataTable
        Dim sSql As String


        ' Returns each distinct BaseCurr among the year's type 18, 20 and 69 movements in
        ' OINM_EXX, grouped so each currency appears once.
        sSql = " select Basecurr from OINM_EXX where year(docdate) = " & ano & " and transtype in (18,20,69) " _
            & " group by BaseCurr "


        Dim oTable As New DataTable

        Try
            oTable = DoQueryResultDT(sSql)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return oTable
    End Function

    Public Function GetZFAC1(ByVal ano As Integer, ByVal moneda As String, ByVal tipo As Integer) As DataTable
        Dim sSql As String

        ' Single quotes in moneda are doubled so the value stays inside its SQL string literal.
        ' The year and tipo are integers and go in unquoted; tipo is matched against u_situac.
        sSql = " select U_MONEDA from dbo.[@ZFAC1] WHERE U_ANO = " & ano & " AND U_MONEDA = '" & Replace(moneda, "'", "''") & "' and u_situac = " & tipo

        Dim oTable As New DataTable

        Try
            oTable = DoQueryResultDT(sSql)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return oTable
    End Function

    Public Function GetVALIDAZFAC1(ByVal ano As Integer) As DataTable
        Dim sSql As String

        ' Lists the item currencies (OITM.U_CURRENCY) used by the year's type 18, 20 and 69
        ' movements that have no @zfac1 row for that year and currency. Unlike GetZFAC1, the NOT
        ' EXISTS test ignores u_situac. As in GetBodegasFlagNconMov, gKardexIFRS chooses OINM_V or
        ' oinm.
        If gKardexIFRS = True Then
            sSql = " select b.U_CURRENCY from OINM_V A, OITM B " _
                 & " where year(A.docdate) = " & ano & " and A.transtype in (18,20,69) " _
                 & " AND A.ITEMCODE = B.ITEMCODE AND NOT EXISTS ( SELECT C.U_MONEDA " _
                 & " FROM dbo.[@zfac1] c where U_ANO = " & ano & " and c.u_moneda = b.u_currency " _
                 & " ) " _
                 & " group by b.U_CURRENCY  "
        Else
            sSql = " select b.U_CURRENCY from oinm A, OITM B " _
           & " where year(A.docdate) = " & ano & " and A.transtype in (18,20,69) " _
           & " AND A.ITEMCODE = B.ITEMCODE AND NOT EXISTS ( SELECT C.U_MONEDA " _
           & " FROM dbo.[@zfac1] c where U_ANO = " & ano & " and c.u_moneda = b.u_currency " _
           & " ) " _
           & " group by b.U_CURRENCY  "
        End If


        Dim oTable As New DataTable

        Try
            oTable = DoQueryResultDT(sSql)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return oTable
    End Function

    Public Function GetNivelGrupos(ByVal ano As Integer) As DataTable
        Dim sSql As String

        ' Item groups that need account setup. The group has a stock item with glmethod 'C' and a
        ' positive u_qty in @zcin1 for the year, and at least one of balinvntac, stokrvlact or
        ' stkoffsact on oitb is null or empty. The group by keeps one row per group.
        sSql = " select c.itmsgrpcod from [@zcin1] A, OITM B, oitb c " _
             & " where ( A.u_year = " & ano & " and a.u_qty > 0 " _
             & " AND A.u_itemcode = B.ITEMCODE and b.invntitem = 'Y' " _
             & " and b.glmethod = 'C' and b.itmsgrpcod = c.itmsgrpcod ) " _
             & " and (isnull(c.balinvntac, '') = '' or isnull(c.stokrvlact, '') = '' " _
             & " or isnull(c.stkoffsact, '') = '') group by c.itmsgrpcod "

        Dim oTable As New DataTable

        Try
            oTable = DoQueryResultDT(sSql)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return oTable
    End Function

    Public Function GetNivelItems(ByVal ano As Integer) As DataTable
        Dim sSql As String

        ' Same check for items with glmethod 'L', but the three account fields are read from the
        ' item's oitw rows. One warehouse row with a blank account is enough to list the item.
        sSql = " select  a.itemcode " _
             & " from [@zcin1] c, OITM a, oitw b " _
             & " where ( c.u_qty > 0 and c.u_year = " & ano & " and c.u_itemcode = a.itemcode " _
             & " and a.invntitem = 'Y' and a.itemcode = b.itemcode and a.glmethod = 'L') " _
             & " and (isnull(b.balinvntac, '') = '' or isnull(b.stokrvlact, '') = '' " _
             & " or isnull(b.stkoffsact, '') = '')  group by a.itemcode "

        Dim oTable As New DataTable

        Try
            oTable = DoQueryResultDT(sSql)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return oTable
    End Function

    Public Function GetNivelBodega(ByVal ano As Integer) As DataTable
        Dim sSql As String

        ' Same check for items with glmethod 'W', with the accounts read from owhs. Only
        ' warehouses where such an item has onhand > 0 are examined, and each warehouse is
        ' reported once.
        sSql = " select  d.whscode " _
             & " from [@zcin1] c, OITM a, oitw b , owhs d " _
             & " where ( c.u_qty > 0 and c.u_year = " & ano & " and c.u_itemcode = a.itemcode " _
             & " and a.invntitem = 'Y' and a.glmethod = 'W' and a.itemcode = b.itemcode " _
             & " and b.whscode = d.whscode and b.onhand > 0 ) " _
             & "and (isnull(d.balinvntac, '') = '' or " _
             & " isnull(d.stokrvlact, '') = '' or isnull(d.stkoffsact, '') = '')  " _
             & " group by d.whscode  "

        Dim oTable As New DataTable

        Try
            oTable = DoQueryResultDT(sSql)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return oTable
    End Function
    Public Function GetDocVinculados() As Boolean
        Dim Valor As String
        Dim Sql As String
        ' TOP 1 reads a single CINF row. ISNULL turns a null DocNmMtd into 'N', so a missing value
        ' counts as false.
        Sql = "SELECT TOP 1 ISNULL(DocNmMtd,'N') AS DocNmMtd FROM CINF "
        Try
            ' Uses the shared oRss recordset and diCnn connection fields rather than
            ' DoQueryResultDT. oRss is released right after the query, whether or not it failed.
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(Sql)
            Valor = oRss.Fields.Item("DocNmMtd").Value
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetDocVinculados")
        End Try
        LiberarObjetos(oRss)
        ' Only the exact value "Y" yields True. If the query throws, Valor is never assigned and
        ' the comparison gives False.
        If Valor = "Y" Then Return True Else Return False
    End Function

    Public Function GetVerificaMoneda_SYS(ByVal ano As Integer) As DataTable
        Dim sSql As String


        ' The inner join to OCRD drops movements whose CardCode has no business partner row. Only
        ' currencies from the remaining type 18, 20 and 69 movements of the year are returned, one
        ' row each.
        sSql = " SELECT a.BaseCurr " _
            & " FROM OINM_EXX a INNER JOIN OCRD b " _
            & " ON a.CardCode = b.CardCode  " _
            & " WHERE Year(DocDate) = " & ano & " and TransType in (18,20,69) " _
            & " group by BaseCurr "
        Dim oTable As New DataTable

        Try
            oTable = DoQueryResultDT(sSql)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return oTable
    End Function
#End Region
#Region "F 500"
    ''' <summary>
    ''' Builds an IVA sum over LIBRO_COMPRAS, using one column per tax code that GetTaxCode_nuevo
    ''' returns for ICF under the U_Lc_fg = 'Y' condition. It counts rows posted (FECHACON) between
    ''' desde and hasta whose document date (FECHA) is before FECHA. desde, hasta and FECHA are
    ''' pasted into the SQL unquoted, so callers must pass them as ready-made SQL date literals.
    ''' </summary>
    Public Function GetIVAComprasAñoAnterior_AGRUPADO(ByVal ICF As String, ByVal desde As String, ByVal hasta As String, ByVal FECHA As String) As Decimal
        Dim result As String
        Dim ods As New DataTable
        Dim Cuentas As String
        Dim total As Decimal
        Dim aux As Long
        Dim valorNulo As String = GetINdicadorNulo()

        Dim Cta1, Cta2, Cta3, Cta4, Cta5, Cta6 As String
        Dim X1 As String
        Dim Ax, bx, Cx, Dx, Ex, Fx As String
        Dim c1, c2, c3, c4, c5, c6, c7, c8, C9, c10 As String

        Dim cond As String = " AND U_Lc_fg = 'Y'"

        cond = " AND a.U_Lc_fg = 'Y'  "

        If ICF <> "" Then
            ods = GetTaxCode_nuevo(ICF, cond)

            If ods.Rows.Count <> 0 Then
                For i = 0 To ods.Rows.Count - 1
                    ' Each tax code adds the column named by its U_lname, or by its Code when
                    ' U_lname is blank.
                    If Trim(ods.Rows(i).Item("U_lname").ToString) <> "" Then
                        result = Trim(ods.Rows(i).Item("U_lname").ToString)
                    Else
                        result = Trim(ods.Rows(i).Item("Code").ToString)
                    End If

                    ' The first five codes go to Ax, bx, Cx, Dx and Fx. Every later code is
                    ' appended to X1 as a further ") + sum(" term, so any number of codes is
                    ' supported.
                    Select Case i
                        Case 0
                            Ax = result
                        Case 1
                            bx = result
                        Case 2
                            Cx = result
                        Case 3
                            Dx = result
                        Case 4
                            Fx = result
                        Case Else
                            X1 = X1 & ") + sum(" & result
                    End Select
                Next
                ods.Clear()
                ' Each piece closes the previous sum and opens the next. For codes A, B and C the
                ' result is "  (sum(A) + sum(B) + sum(C)) AS IVA", with the final "))" closing the
                ' last sum and the outer bracket.
                If Ax <> "" Then Cuentas = Cuentas & "  (sum(" & Ax
                If bx <> "" Then Cuentas = Cuentas & ") + sum(" & bx
                If Cx <> "" Then Cuentas = Cuentas & ") + sum(" & Cx
                If Dx <> "" Then Cuentas = Cuentas & ") + sum(" & Dx
                If Ex <> "" Then Cuentas = Cuentas & ") + sum(" & Ex
                If Fx <> "" Then Cuentas = Cuentas & ") + sum(" & Fx
                If X1 <> "" Then Cuentas = Cuentas & X1
                Cuentas = Cuentas & ")) AS IVA"
            Else
                result = ""
            End If
        End If

        ' With no ICF or no matching codes, SUM(0) keeps the query valid, so it returns 0.
        If Cuentas = "" Then Cuentas = " SUM(0) AS IVA"
        ' Rows whose CLASIF equals the GetINdicadorNulo value are excluded. An explicit IS NULL
        ' test keeps unclassified rows, which the <> comparison alone would drop.
        Cuentas = "SELECT " & Cuentas & " FROM LIBRO_COMPRAS WHERE FECHACON BETWEEN " & desde & "  AND " & hasta & " AND FECHA < " & FECHA & " and (CLASIF <> '" & valorNulo & "' or CLASIF IS NULL) "

        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(Cuentas)
            total = CDec(oRss.Fields.Item("IVA").Value)
            ' Val turns the decimal into a Double, and storing it in the Long aux rounds it to a
            ' whole number. For example, 1234.6 becomes 1235. If the query fails, aux stays 0 and
            ' 0 is returned.
            aux = Val(total)
        Catch exc As Exception
            MessageBox.Show(exc.Message & " GetIVAComprasAñoAnterior_AGRUPADO")
        End Try

        LiberarObjetos(oRss)

        Return aux

    End Function

    ''' <summary>
    ''' Mirror of GetIVAComprasAñoAnterior_AGRUPADO with the two dates swapped. Rows are selected by
    ''' document date FECHA between desde and hasta, and kept only when the posting date FECHACON
    ''' falls after FECHA. The column assembly, the CLASIF filter and the rounding are the same.
    ''' </summary>
    Public Function GetIVAComprasAñoPosterior_AGRUPADO(ByVal ICF As String, ByVal desde As String, ByVal hasta As String, ByVal FECHA As String) As Decimal
        Dim result As String
        Dim ods As New DataTable
        Dim Cuentas As String
        Dim total As Decimal
        Dim aux As Long
        Dim valorNulo As String = GetINdicadorNulo()

        Dim Cta1, Cta2, Cta3, Cta4, Cta5, Cta6 As String
        Dim X1 As String
        Dim Ax, bx, Cx, Dx, Ex, Fx As String
        Dim c1, c2, c3, c4, c5, c6, c7, c8, C9, c10 As String

        Dim cond As String = " AND U_Lc_fg = 'Y'"

        cond = " AND a.U_Lc_fg = 'Y'  "

        If ICF <> "" Then
            ods = GetTaxCode_nuevo(ICF, cond)

            If ods.Rows.Count <> 0 Then
                For i = 0 To ods.Rows.Count - 1
                    If Trim(ods.Rows(i).Item("U_lname").ToString) <> "" Then
                        result = Trim(ods.Rows(i).Item("U_lname").ToString)
                    Else
                        result = Trim(ods.Rows(i).Item("Code").ToString)
                    End If

                    Select Case i
                        Case 0
                            Ax = result
                        Case 1
                            bx = result
                        Case 2
                            Cx = result
                        Case 3
                            Dx = result
                        Case 4
                            Fx = result
                        Case Else
                            X1 = X1 & ") + sum(" & result
                    End Select
                Next
                ods.Clear()
                If Ax <> "" Then Cuentas = Cuentas & "  (sum(" & Ax
                If bx <> "" Then Cuentas = Cuentas & ") + sum(" & bx
                If Cx <> "" Then Cuentas = Cuentas & ") + sum(" & Cx
                If Dx <> "" Then Cuentas = Cuentas & ") + sum(" & Dx
                If Ex <> "" Then Cuentas = Cuentas & ") + sum(" & Ex
                If Fx <> "" Then Cuentas = Cuentas & ") + sum(" & Fx
                If X1 <> "" Then Cuentas = Cuentas & X1
                Cuentas = Cuentas & "))AS IVA"
            Else
                result = ""
            End If
        End If

        If Cuentas = "" Then Cuentas = " SUM(0) AS IVA"
        ' The FECHA and FECHACON roles are the reverse of the earlier method. This counts
        ' documents dated in the period but posted after the cutoff, while the earlier method
        ' counts documents posted in the period but dated before it.
        Cuentas = "SELECT " & Cuentas & " FROM LIBRO_COMPRAS WHERE FECHA BETWEEN " & desde & "  AND " & hasta & " AND FECHACON > " & FECHA & " and (CLASIF <> '" & valorNulo & "' or CLASIF IS NULL)"

        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(Cuentas)
            total = CDec(oRss.Fields.Item("IVA").Value)
            ' Rounds to a whole number through the Long aux, as in the earlier method. A failed
            ' query returns 0.
            aux = Val(total)
        Catch exc As Exception
            MessageBox.Show(exc.Message & " GetIVAComprasAñoAnterior_AGRUPADO")
        End Try

        LiberarObjetos(oRss)

        Return aux

    End Function
#End Region
End Class
