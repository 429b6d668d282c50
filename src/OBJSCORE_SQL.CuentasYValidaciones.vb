Imports System.Data.SqlClient
Imports SAPbobsCOM
Partial Public Class OBJSCORE_SQL



    ''' <summary>
    ''' Returns an account's name given either its internal code or its formatted code. A value
    ''' starting with "_SY" is matched on AcctCode, and anything else on FormatCode. A missing
    ''' account yields a single space, and so does a failed query after its message.
    ''' </summary>
    Public Function GetNombreCuenta(ByVal AcctCode As String) As String

        Dim out As String
        Dim sqlstr As String

        ' Doubling quotes turns a code such as A'1 into the SQL literal 'A''1'. The "_SY" test
        ' below still works because it reads only the first three characters.
        AcctCode = Replace(AcctCode, "'", "''")

        If Mid(AcctCode, 1, 3) = "_SY" Then
            sqlstr = "Select AcctName FROM OACT WHERE AcctCode = '" & AcctCode & "'"
        Else
            sqlstr = "Select AcctName FROM OACT WHERE FormatCode = '" & AcctCode & "'"
        End If


        Try
            ' oRss is a class member, not a local, and every recordset method here uses it. Each
            ' one fills it with a fresh recordset and releases it before returning. Another query
            ' run through oRss between DoQuery and the field read would replace the result being
            ' read.
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlstr)

            If (oRss.RecordCount > 0) Then
                out = oRss.Fields.Item("AcctName").Value
            Else
                out = " "
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message + "   GetNombreCuenta ")
            out = " "
        End Try

        Consultas.LiberarObjetos(oRss)

        Return out

        
    End Function

    ''' <summary>
    ''' Maps an internal account code to its formatted code. It returns a single space when the code
    ''' has no OACT row or the query fails.
    ''' </summary>
    Public Function GetCuenta_Codigo(ByVal AcctCode As String) As String

        Dim out As String
        Dim sqlstr As String

        AcctCode = Replace(AcctCode, "'", "''")

        sqlstr = "Select FormatCode FROM OACT WHERE AcctCode = '" & AcctCode & "'"

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlstr)

            If (oRss.RecordCount > 0) Then
                out = oRss.Fields.Item("FormatCode").Value
            Else
                out = " "
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message + "   GetCuenta_Codigo ")
            out = " "
        End Try

        Consultas.LiberarObjetos(oRss)

        Return out


    End Function

    ''' <summary>
    ''' Looks up an account name by internal code only. No row gives a single space, while a failed
    ''' query gives an empty string, so a caller testing for a missing name must allow for both.
    ''' </summary>
    Public Function GetCuenta_Nombre(ByVal AcctCode As String) As String

        Dim out As String
        Dim sqlstr As String

        AcctCode = Replace(AcctCode, "'", "''")

        sqlstr = "Select AcctName FROM OACT WHERE AcctCode = '" & AcctCode & "'"

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlstr)

            If (oRss.RecordCount > 0) Then
                out = oRss.Fields.Item("AcctName").Value
            Else
                out = " "
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message + "   GetCuenta_Nombre ")
            out = ""
        End Try

        Consultas.LiberarObjetos(oRss)

        Return out

    End Function
    ''' <summary>
    ''' Lists the component lines of one production order (DocEntry docum) with two unit costs per
    ''' component, Costo and Costo_corr. Each cost is chosen by OADM.Pricesys and the item's
    ''' U_Origin, and any cost without a source row comes back as 0 through ISNULL.
    ''' </summary>
    Public Function GetdetProd_recursivo(ByVal docum As Integer, ByVal ano As Integer) As DataTable
        Dim sqlstr As String
        ' The two queries differ only where an origin 'L' component takes a per-warehouse average
        ' price: with gKardexIFRS it is read from [@OITW].U_AvgPrice, otherwise from
        ' OITW.AvgPrice.
        If Eventos.gKardexIFRS = True Then
            ' Costo: with Pricesys 'N', an 'L' item takes its item-level AvgPrice and other
            ' origins take the year's ZCIN1 U_UnitCost for the item; with any other Pricesys, both
            ' lookups also match the component's warehouse. Costo_corr always takes the warehouse
            ' average for 'L', and U_C_UntCst otherwise.
            sqlstr = "SELECT   dbo.OWOR.DocEntry, dbo.OWOR.DocNum, dbo.OWOR.Series, dbo.OWOR.ItemCode, dbo.OWOR.PlannedQty, dbo.OWOR.CmpltQty, " & _
                     "dbo.WOR1.ItemCode AS w1_ItemCode, dbo.WOR1.BaseQty, dbo.WOR1.PlannedQty AS wor1_PlannedQty, dbo.WOR1.IssuedQty, dbo.WOR1.wareHouse, b.U_Origin, CASE " & _
                     "(Select TOP 1 Pricesys from OADM) WHEN 'N' THEN CASE b.U_Origin when 'L' THEN  isnull(b.AvgPrice ,0)ELSE isnull((SELECT [@ZCIN1].U_UnitCost FROM [@ZCIN1] WHERE U_ItemCode = wor1.ItemCode AND U_Year = " & ano & "),0) End" & _
                     " Else CASE b.U_Origin when 'L' THEN isnull((SELECT [@OITW].U_AvgPrice FROM [@OITW] WHERE [@OITW].U_ItemCode = wor1.ItemCode and [@OITW].U_WhsCode = wor1.Warehouse ),0)  " & _
                     " ELSE  isnull((SELECT [@ZCIN1].U_UnitCost FROM [@ZCIN1] WHERE U_ItemCode = wor1.ItemCode and U_Wh = wor1.Warehouse AND U_Year = " & ano & " ),0)  End  " & _
                     "END  AS  Costo,  " & _
                     "Case (Select TOP 1 Pricesys from OADM) when 'N' THEN CASE b.U_Origin when 'L' THEN  isnull((SELECT [@OITW].U_AvgPrice FROM [@OITW] WHERE [@OITW].U_ItemCode = wor1.ItemCode and [@OITW].U_WhsCode = wor1.Warehouse ),0)  " & _
                     "ELSE  isnull((SELECT [@ZCIN1].U_C_UntCst  FROM [@ZCIN1] WHERE U_ItemCode = wor1.ItemCode AND U_Year = " & ano & "),0)  End  " & _
                     "ELSE  CASE b.U_Origin when 'L' THEN isnull((SELECT [@OITW].U_AvgPrice FROM [@OITW] WHERE [@OITW].U_ItemCode = wor1.ItemCode and [@OITW].U_WhsCode = wor1.Warehouse ),0) " & _
                     "ELSE  isnull((SELECT [@ZCIN1].U_C_UntCst  FROM [@ZCIN1] WHERE U_ItemCode = wor1.ItemCode AND U_Wh = wor1.Warehouse AND U_Year = " & ano & "),0) End END  AS  Costo_corr " & _
                        "FROM dbo.OWOR INNER JOIN dbo.WOR1 ON dbo.OWOR.DocEntry = dbo.WOR1.DocEntry INNER JOIN dbo.OITM b ON dbo.WOR1.ItemCode = b.ItemCode  WHERE(dbo.OWOR.DocEntry = " & docum & ")"

        Else
            sqlstr = " SELECT     dbo.OWOR.DocEntry, dbo.OWOR.DocNum, dbo.OWOR.Series, dbo.OWOR.ItemCode, dbo.OWOR.PlannedQty, dbo.OWOR.CmpltQty, " & _
                        " dbo.WOR1.ItemCode AS w1_ItemCode, dbo.WOR1.BaseQty, dbo.WOR1.PlannedQty AS wor1_PlannedQty, dbo.WOR1.IssuedQty, dbo.WOR1.wareHouse, b.U_Origin, " & _
                        " CASE (Select TOP 1 Pricesys from OADM) " & _
                        "WHEN 'N'  THEN CASE b.U_Origin when 'L' THEN  isnull(b.AvgPrice ,0) " & _
                        "ELSE isnull((SELECT [@ZCIN1].U_UnitCost FROM [@ZCIN1] WHERE U_ItemCode = wor1.ItemCode AND U_Year = " & ano & "),0) End  " & _
                        "ELSE CASE b.U_Origin when 'L' THEN isnull((SELECT OITW.AvgPrice FROM OITW WHERE OITW.ItemCode = wor1.ItemCode and OITW.WhsCode = wor1.Warehouse ),0)   " & _
                        "ELSE  isnull((SELECT [@ZCIN1].U_UnitCost FROM [@ZCIN1] WHERE U_ItemCode = wor1.ItemCode and U_Wh = wor1.Warehouse AND U_Year = " & ano & "),0)  End  " & _
                        "END  AS  Costo, " & _
                        "Case (Select TOP 1 Pricesys from OADM) " & _
                        "when 'N' THEN CASE b.U_Origin when 'L' THEN   isnull((SELECT OITW.AvgPrice FROM OITW WHERE OITW.ItemCode = wor1.ItemCode and OITW.WhsCode = wor1.Warehouse ),0)  " & _
                        "ELSE isnull((SELECT [@ZCIN1].U_C_UntCst  FROM [@ZCIN1] WHERE U_ItemCode = wor1.ItemCode AND U_Year = " & ano & "),0) End " & _
                        "ELSE CASE b.U_Origin when 'L' THEN isnull((SELECT OITW.AvgPrice FROM OITW WHERE OITW.ItemCode = wor1.ItemCode and OITW.WhsCode = wor1.Warehouse ),0)  " & _
                        "ELSE  isnull((SELECT [@ZCIN1].U_C_UntCst  FROM [@ZCIN1] WHERE U_ItemCode = wor1.ItemCode AND U_Wh = wor1.Warehouse AND U_Year = " & ano & "),0) End  " & _
                        "END  AS  Costo_corr FROM  dbo.OWOR INNER JOIN dbo.WOR1 ON dbo.OWOR.DocEntry = dbo.WOR1.DocEntry INNER JOIN " & _
                        "dbo.OITM b ON dbo.WOR1.ItemCode = b.ItemCode  WHERE dbo.OWOR.DocEntry = " & docum & ""
        End If

        ' The branch table refresh runs after the SQL text is built and before it executes, the
        ' same order the other ZCIN1 readers here follow.
        ACTUALIZAR_TABLA_BRANCH()


        ' On a query error the message is shown and this empty table is returned, so callers see
        ' zero rows rather than an exception.
        Dim ds As New DataTable
        Try
            ds = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message + "  GetdetProd_recursivo")
        End Try
        Return ds
    End Function


    ''' <summary>
    ''' Returns the year's count lines of one item whose item master has U_Origin 'P', skipping
    ''' lines with U_Status 'P'. Bodega narrows the result to one warehouse unless it is empty or
    ''' "Todas", and a set branch narrows it further.
    ''' </summary>
    Public Function GetZCIN1_OITM_PT(ByVal codigo As String, ByVal Bodega As String, ByVal ano As Integer) As DataTable
        Dim sqlstr As String
        Dim Branch2 As String

        ' A Branch of "-1" means no branch restriction. Any other value is inserted unquoted as a
        ' number, e.g. "3" adds AND (a.U_BPLId = 3).
        If Eventos.Branch <> "-1" Then
            Branch2 = " AND  (a.U_BPLId = " & Eventos.Branch & " ) "
        Else : Branch2 = ""
        End If


        codigo = Replace(codigo, "'", "''")
        Bodega = Replace(Bodega, "'", "''")

        ' "Todas" contains no quote, so the escaping above leaves it intact for this comparison.
        If Bodega = "Todas" Then Bodega = ""

        If Bodega = "" Then
            sqlstr = "Select a.* FROM [@ZCIN1] a inner join OITM b ON U_ItemCode = b.ItemCode WHERE a.U_ItemCode = '" & codigo & "' " & _
                "And a.U_Year = " & ano & "  AND a.U_Status <> 'P' and b.U_Origin = 'P' " + Branch2
        Else
            sqlstr = "Select a.* FROM [@ZCIN1] a inner join OITM b ON a.U_ItemCode = b.ItemCode WHERE a.U_ItemCode = '" & codigo & "' " & _
                    "And a.U_Year = " & ano & " And a.U_Wh = '" & Bodega & "' AND a.U_Status <> 'P' and b.U_Origin = 'P' " + Branch2
        End If

        ACTUALIZAR_TABLA_BRANCH()

        Dim ds As New DataTable

        Try
            ds = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message + "  GetZCIN1_OITM_PT")
        End Try

        Return ds

    End Function
    ''' <summary>
    ''' Returns at most one row, so its row count works as a yes/no test. The question is whether,
    ''' for this year, any unfrozen non-'L' count line with quantity has a stored unit cost
    ''' differing from its nonzero corrected cost by at least 1 either way, on an item whose
    ''' EvalSystem is not 'A'.
    ''' </summary>
    Public Function GetZCIN1_TIPO_COSTEO(ByVal ano As Integer, ByVal costoporbodega As Boolean) As DataTable
        'Revisar si los items estan bloqueados

        Dim sqlstr As String
        sqlstr = "SELECT TOP 1 [@ZCIN1].* FROM  [@ZCIN1] INNER JOIN  OITM ON [@ZCIN1].U_ItemCode = OITM.ItemCode  " & _
            "WHERE ([@ZCIN1].U_Qty > 0) "
        ' str_valid_for is appended straight after the quantity test and before the next AND, so
        ' it must be empty or a fragment that starts with its own AND.
        sqlstr = sqlstr + str_valid_for

        ' Example: U_UnitCost 10.40 against U_C_UntCst 10.00 passes the ROUND test but differs by
        ' only 0.40, so the line is skipped. 12.00 against 10.00 differs by 2 and qualifies.
        sqlstr = sqlstr & "AND " & _
                          "(OITM.frozenFor = 'N') AND " & _
                          "([@ZCIN1].U_UnitCost <> ROUND([@ZCIN1].U_C_UntCst,2)) AND " & _
                          "([@ZCIN1].U_C_UntCst  <> 0 )  AND " & _
                          "([@ZCIN1].U_Origin <> 'L') AND ([@ZCIN1].U_Year = " & ano & ") AND  " & _
                          "(([@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) >= 1 OR ([@ZCIN1].U_UnitCost - [@ZCIN1].U_C_UntCst) <= -1) " & _
                          "AND OITM.EvalSystem <> 'A'"

        ACTUALIZAR_TABLA_BRANCH()


        Dim ds As New DataTable

        Try
            ds = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZCIN1_TIPO_COSTEO")
        End Try

        Return ds

    End Function
    Public Function DeleteZFAC1(ByVal ano As Integer, ByVal moneda As String, ByVal situac As Integer, ByVal factor As Double) As Integer

        Dim cmd As New SqlCommand
        Dim sqlstr As String
        Dim i As Integer
        Try

            moneda = Replace(moneda, "'", "''")
            sqlstr = "DELETE [@ZFAC1]   WHERE U_moneda = '" & moneda & "' and U_ano = " & ano & " and U_situac = " & situac

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlstr)

            i = 1

        Catch ex As Exception
            MessageBox.Show(ex.Message + " DeleteZFAC1")
            i = 0
        End Try
        Consultas.LiberarObjetos(oRss)
        Return i
    End Function
    Public Function ExisteZFAC1(ByVal ano As Integer, ByVal moneda As String, ByVal situac As Integer) As Integer
        Dim sqlstr As String

        Dim cmd As New SqlCommand

        Try

            moneda = Replace(moneda, "'", "''")
            sqlstr = "SELECT COUNT(*) as Contador FROM [@ZFAC1]   WHERE U_moneda = '" & moneda & "' and U_ano = " & ano & " and U_situac = " & situac
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlstr)

            If (oRss.RecordCount > 0) Then

                Return oRss.Fields.Item("Contador").Value
            Else
                Return 0
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            Consultas.LiberarObjetos(oRss)
        End Try

    End Function
    ''' <summary>
    ''' Records import data on the year's count line for one item and warehouse: base reference,
    ''' creating document, quantity, unit cost and transaction type. The update is limited to the
    ''' current branch when one is set, and the function returns 1 on success or 0 after showing an
    ''' error.
    ''' </summary>
    Public Function UpdateZCIN1_Imp(ByVal Year As Integer, ByVal codigo As String, ByVal bodega As String, ByVal costo_unitario As Double, ByVal Qty As Double, ByVal docum As Integer, ByVal BaseRef As Integer, ByVal situac As String, ByVal fecha_69 As String, ByVal Transtype As Integer) As Integer
        Dim sqlstr As String
        Dim cmd As New SqlCommand
        Dim i As Integer

        codigo = Replace(codigo, "'", "''")
        bodega = Replace(bodega, "'", "''")
        situac = Replace(situac, "'", "''")

        ' Only transaction type 69 also writes U_F_Situac and U_F_date. fecha_69 is inserted as
        ' given, so the caller must pass a complete SQL date expression with its own quotes.
        If Transtype <> 69 Then
            ' Numbers go through ToString with commas replaced by dots, so under a decimal-comma
            ' locale 1234,5 becomes the SQL literal 1234.5.
            sqlstr = "UPDATE [@ZCIN1] " & _
                    " SET U_F_Rcp_No = " & BaseRef & ",   U_CreatedByI = " & docum & ",   " & _
                    "U_F_Qty = " & Qty.ToString().Replace(",", ".") & ", U_F_UntCst = " & costo_unitario.ToString().Replace(",", ".") & " " & _
                    ", U_TrnsType_I = " & Transtype & " " & _
                    " WHERE U_ItemCode = '" & codigo & "' And U_Year = " & Year & " And U_Wh = '" & bodega & "' "

            If Eventos.Branch <> "-1" Then
                sqlstr = sqlstr & " AND U_BPLId = " & Eventos.Branch
            End If
        Else
            sqlstr = " UPDATE [@ZCIN1] " & _
                     " SET U_F_Rcp_No = " & BaseRef & ",  U_CreatedByI = " & docum & ",  " & _
                     "U_F_Qty = " & Qty.ToString().Replace(",", ".") & ", U_F_UntCst = " & costo_unitario.ToString().Replace(",", ".") & ", " & _
                     "U_F_Situac = '" & situac & "', U_F_date = " & fecha_69 & " , U_TrnsType_I = " & Transtype & " " & _
                     "WHERE U_ItemCode = '" & codigo & "' And U_Year = " & Year & " And U_Wh = '" & bodega & "' "
            If Eventos.Branch <> "-1" Then
                sqlstr = sqlstr & " AND U_BPLId = " & Eventos.Branch
            End If

        End If


        Try

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The whole statement travels as a string literal to SP_PROCEDIMIENTO_SQL, so every
            ' quote is doubled once more. An item code O'B is already O''B in the statement and
            ' becomes O''''B in the EXEC text. The procedure receives O''B, which runs as O'B.
            sqlstr = Replace(sqlstr, "'", "''")
            sqlstr = "EXEC SP_PROCEDIMIENTO_SQL '" & sqlstr & "'"
            oRss.DoQuery(sqlstr)


            i = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message + " UpdateZCIN1_Imp")
            i = 0
        End Try
        Consultas.LiberarObjetos(oRss)

        Return i
    End Function
    ''' <summary>
    ''' Reads the quantity of the RPD1 line for an item whose base document has type Transtype and
    ''' entry CreatedBy. When several lines match, only the first is read; no match gives 1, and a
    ''' failed query gives 0 after the message.
    ''' </summary>
    Public Function GET_RPD1_QTY(ByVal ItemCode As String, ByVal Transtype As Integer, ByVal CreatedBy As Integer) As Double
        Dim Quantity As Decimal
        Dim sqlstr As String
        ItemCode = Replace(ItemCode, "'", "''")
        sqlstr = "Select (Quantity) as qty from RPD1 " & _
                 "WHERE ItemCode = '" & ItemCode & "' AND " & _
                 "BaseType = " & Transtype & " AND " & _
                 "BaseEntry = " & CreatedBy & " "
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(sqlstr)
            If (oRss.RecordCount > 0) Then
                Quantity = oRss.Fields.Item("qty").Value
            Else : Quantity = 1
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GET_RPD1_QTY")
        End Try
        Consultas.LiberarObjetos(oRss)
        Return Quantity
    End Function
    ''' <summary>
    ''' Tells whether Comprobantes holds any entry of type -2 dated in the year taken from
    ''' fecha_inicio.
    ''' </summary>
    Public Function Getapertura(ByVal fecha_inicio As String) As Boolean
        Dim Contador As Decimal
        Dim sqlstr As String
        Dim ano As Integer
        ' The year is characters 4 to 7 of the date text, e.g. "03/2024" gives 2024. Val returns 0
        ' when those characters are not digits, and the count is then made for year 0.
        ano = Val(Mid(fecha_inicio, 4, 4))
        sqlstr = "SELECT count(*) AS qty " & _
                     " FROM Comprobantes where TransType = -2 and Year(RefDate) = " & ano

        Try

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlstr)
            If (oRss.RecordCount > 0) Then

                Contador = oRss.Fields.Item("qty").Value

            Else : Contador = 0
            End If
            Consultas.LiberarObjetos(oRss)

        Catch ex As Exception
            MessageBox.Show(ex.Message & "  Getapertura")
        End Try
        Consultas.LiberarObjetos(oRss)

        ' Contador starts at 0, so a failed query also returns False.
        If Contador > 0 Then Return True Else Return False

    End Function
    ''' <summary>
    ''' Returns the year of the latest type -2 entry in Comprobantes. With no such entry, or on any
    ''' error (which is not shown), it returns 1980.
    ''' </summary>
    Public Function Getapertura_ult_año_con_apertura() As Integer
        Dim Contador As Decimal

        Dim sqlstr As String


        sqlstr = "SELECT TOP 1 YEAR(RefDate) AS qty  FROM Comprobantes where TransType = -2 order by refdate DESC"

        Try

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlstr)


            If (oRss.RecordCount > 0) Then

                Contador = oRss.Fields.Item("qty").Value

            Else : Contador = 0
            End If
            Consultas.LiberarObjetos(oRss)

        Catch ex As Exception
            Contador = 0
            Consultas.LiberarObjetos(oRss)
        End Try

        If Contador > 0 Then Return Contador Else Return 1980

    End Function
    ''' <summary>
    ''' Totals TransValue from OINM_EXX for one item and calendar year, grouped by transaction type,
    ''' currency and the partner's U_Tipo, for the three listed transaction types. Movements whose
    ''' CardCode has no OCRD row are dropped by the inner join.
    ''' </summary>
    Public Function Gettotmixto_nuevo(ByVal Codigo As String, ByVal ano As Integer) As DataTable
        Dim sqlstr As String

        Codigo = Replace(Codigo, "'", "''")

        sqlstr = " select a.Transtype, " & _
                 "a.BaseCurr, sum(a.TransValue) as LineTotal, " & _
                 "b.U_Tipo " & _
                 " from OINM_EXX a INNER JOIN OCRD b ON a.CardCode = b.CardCode  " & _
                 "WHERE  a.ItemCode = '" & Codigo & "' AND Year(a.Docdate) = " & ano & " " & _
                 "and a.Transtype in (18,20,69)  " & _
                 "GROUP BY a.iTEMcode, a.Transtype, a.BaseCurr, b.U_Tipo "

        Dim ds As New DataTable

        Try
            ds = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Gettotmixto_nuevo")
        End Try

        Return ds


    End Function
    Public Function GetAnosZCIN1() As DataTable

        Dim sqlstr As String

        sqlstr = " select isnull(u_year,'') u_year from dbo.[@ZCIN1] group by u_year order by u_year desc "
        Dim ds As New DataTable

        Try
            ds = DoQueryResultDT(sqlstr)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Returns one row with OADM's pricesys, or 'N' when it is null. The table is empty if OADM has
    ''' no row or the query fails.
    ''' </summary>
    Public Function GetPriceSys() As DataTable

        Dim sqlstr As String

        sqlstr = " select top 1 isnull(pricesys, 'N') pricesys from oadm "
        Dim ds As New DataTable

        Try
            ds = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Lists, once each, the inventory items counted in the year (quantity above 0) that have no
    ''' usable default warehouse.
    ''' </summary>
    Public Function GetItemSinBodg(ByVal ano As Integer, ByVal pricesys As String) As DataTable

        Dim sqlstr As String

        ' With pricesys "Y", an item is listed when its default warehouse is empty or not an OWHS
        ' code. Otherwise, only items with an empty default warehouse and GLMethod 'W' are listed.
        If pricesys = "Y" Then
            sqlstr = " select a.itemcode , a.itemname from [@zcin1] c , oitm a  " & _
                     "where c.u_qty > 0 and c.u_year = " & ano & " and c.u_itemcode = a.itemcode and a.invntitem = 'Y'  " & _
                     "and not exists( select b.whscode from owhs b where b.whscode = isnull(a.dfltwh,''))  " & _
                     "group by a.itemcode , a.itemname "
        Else
            sqlstr = " select a.itemcode , a.itemname from [@zcin1] c , oitm a  " & _
                     "where c.u_qty > 0 and c.u_year = " & ano & " and c.u_itemcode = a.itemcode and a.invntitem = 'Y'  " & _
                     "and isnull(a.dfltwh,'') = ''  AND a.GLMethod = 'W' " & _
                     " group by a.itemcode , a.itemname "
        End If
        Dim ds As New DataTable

        Try
            ds = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Lists the year's counted inventory items whose U_Origin is not N, P, L or I, null and empty
    ''' included. There is no GROUP BY, so an item appears once per qualifying count line.
    ''' </summary>
    Public Function GetItemSinOrigen(ByVal ano As Integer) As DataTable

        Dim sqlstr As String

        sqlstr = " select b.itemcode , b.itemname " & _
                 "from [@zcin1] a, oitm b  " & _
                 "where a.u_qty > 0 And a.u_year = " & ano & " And a.u_itemcode = b.itemcode  and b.invntitem = 'Y' " & _
                 "and isnull(b.u_origin, '') not in('N', 'P', 'L', 'I')  "

        Dim ds As New DataTable

        Try
            ds = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Lists the year's counted inventory items whose U_currency, with null treated as empty,
    ''' matches no OCRN code. An item again repeats once per count line.
    ''' </summary>
    Public Function GetItemSinMoneda(ByVal ano As Integer) As DataTable

        Dim sqlstr As String

        sqlstr = " select a.itemcode , a.itemname from [@zcin1] c , oitm a  " & _
                 "where c.u_qty > 0 And c.u_year = " & ano & " And c.u_itemcode = a.itemcode  and a.invntitem = 'Y' " & _
                 "and not exists( select b.currcode  from ocrn b where b.currcode = isnull(a.u_currency,'')) "

        Dim ds As New DataTable

        Try
            ds = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Lists inventory items that are frozen yet still have stock on hand, with no year or
    ''' warehouse filter.
    ''' </summary>
    Public Function GetItemBloqueados() As DataTable

        Dim sqlstr As String

        sqlstr = " select itemcode, itemname from oitm " & _
                 "where invntitem = 'Y' and frozenfor = 'Y' and onhand > 0 "
        Dim ds As New DataTable

        Try
            ds = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Lists warehouses whose U_inrev_fg is neither 'N' nor 'Y', null and empty included.
    ''' </summary>
    Public Function GetBodegasSinFlag() As DataTable

        Dim sqlstr As String

        sqlstr = " select whscode, " & _
                 "whsname from owhs " & _
                 "where isnull(u_inrev_fg, '') not in('N', 'Y') "

        Dim ds As New DataTable

        Try
            ds = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return ds

    End Function
End Class
