Partial Public Class OBJSCORE_SQL

    Public Function Get_max_code_ZCIN1(ByVal ano As Integer) As Long
        Dim Lv_cadena As String
        Dim Lv_code As String
        Dim Lv_maxcode As Long
        Dim Lv_code2 As String

        ' At this point Lv_maxcode is still 0, so Cte_ceros is "000000000", and Right keeps its
        ' last eight characters, giving "00000000".
        Dim Cte_ceros As String = "00000000" & Lv_maxcode

        Lv_code2 = Microsoft.VisualBasic.Right(Cte_ceros, 8)
        Try

            ' isnull turns the MAX of an empty table into 0, so the first key issued is 1. With a
            ' highest Code of 57, the function returns 58.
            Lv_cadena = "Select isnull(max(code),0) AS Code FROM [@ZCIN1]"
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRss.DoQuery(Lv_cadena)
            ' An aggregate query without GROUP BY returns exactly one row, so this test normally
            ' passes. The isnull default is what covers the empty table.
            If oRss.RecordCount > 0 Then

                Lv_code = oRss.Fields.Item("Code").Value.ToString().Trim()

                ' CLng throws if the stored Code is not numeric text. The Catch then shows the
                ' message and the function returns 0, because Lv_maxcode was never assigned.
                Lv_maxcode = CLng(Lv_code) + 1
            Else
                Lv_maxcode = 1

            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message & " Get_max_code_ZCIN1")
        End Try
        ' oRss is a class member, not a local, and every query method here assigns a new recordset
        ' to it. Each method releases it after the Try, on success and failure alike, so calls
        ' must not overlap.
        LiberarObjetos(oRss)
        Return Lv_maxcode
    End Function

    Public Function Get_count_ZCIN1(ByVal ano As Integer) As Long
        Dim Lv_cadena As String
        Dim Lv_code As String
        Dim Lv_maxcode As Long
        Dim error_code2 As String
        Try
            ' The CASE makes a [@ZBPL1] row with a null U_BPLId match every [@ZCIN1] row, while a
            ' row with an id matches only rows with the same U_BPLId. The inner join to [@ZBPL2]
            ' then keeps only matches whose U_BPLUsr is listed there, so rows the left join left
            ' unmatched drop out. Each matching pair counts: a row with U_BPLId 3, one [@ZBPL1]
            ' entry (3, u1) and u1 twice in [@ZBPL2] counts twice.
            Lv_cadena = "Select count(*) as Contador " & _
                        " FROM [@ZCIN1] " & _
                        " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1" & _
                        " ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE [@ZCIN1].U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" & _
                        " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2" & _
                        " ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & _
                        " where U_Year = " & ano & ""
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRss.DoQuery(Lv_cadena)
            ' count(*) always yields one row, so a year with no matching rows gives Contador 0 and
            ' the function returns 1.
            If oRss.RecordCount > 0 Then
                Lv_code = oRss.Fields.Item("Contador").Value.ToString().Trim()
                Lv_maxcode = CLng(Lv_code)
                Lv_maxcode += 1
            Else
                Lv_maxcode = 1
            End If

        Catch ex As Exception
            ' On failure the message is shown and the function returns 0, the initial value of
            ' Lv_maxcode.
            error_code2 = "Error en código2 : "
            MessageBox.Show(error_code2 & ex.Message)
        End Try
        LiberarObjetos(oRss)
        Return Lv_maxcode
    End Function
    Public Function Act_fecha_N_I(ByVal ano As Integer, ByVal str_fecha As String, ByVal moneda_local As String) As Long
        Dim Lv_cadena As String
        Dim Lv_code As String
        Dim Lv_maxcode As Long
        Dim error_code2 As String
        Dim str_fecha_d As String = "{'d"

        Try
            ' str_fecha is concatenated without quotes, so the caller must pass a complete SQL
            ' date expression, quotes included.
            Lv_cadena = "update [@ZCIN1] set U_Balance = U_Qty * U_UnitCost, " & _
            "U_N_Date = " & str_fecha & ", U_N_Currcy = '" & Replace(moneda_local, "'", "''") & "', " & _
                                     "U_F_Date = " & str_fecha & ", " & _
                                    "U_N_Situac = 1, " & _
                                    "U_F_Situac = 1 " & _
                                    "where U_Year = " & ano & " "
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Every quote in the statement is doubled so the whole UPDATE can travel as one string
            ' literal to SP_PROCEDIMIENTO_SQL. A currency value CL'P becomes CL''P in the
            ' statement and CL''''P in the EXEC text. The literal reads that back as CL''P, which
            ' is CL'P again inside the UPDATE.
            Lv_cadena = Replace(Lv_cadena, "'", "''")
            Lv_cadena = "EXEC SP_PROCEDIMIENTO_SQL '" & Lv_cadena & "'"
            oRss.DoQuery(Lv_cadena)
            ' Lv_maxcode is set only after DoQuery returns, so a failed update leaves it at 0.
            Lv_maxcode = 1

        Catch ex As Exception
            MessageBox.Show(ex.Message & "  Get_count_ZCIN1")
        End Try
        LiberarObjetos(oRss)
        Return Lv_maxcode
    End Function

    Public Function DeleteZCIN1(ByVal codigo As String, ByVal bodega As String, ByVal ano As Integer) As Integer
        Dim Lv_cadena As String
        Dim Lv_codigo As Integer


        Try
            ' The whole-year delete runs only when both filters are empty. If just one is empty,
            ' the second branch runs and matches that column against an empty string: codigo A1
            ' with an empty bodega deletes only A1 rows whose U_Wh is empty.
            If codigo = "" And bodega = "" Then
                Lv_cadena = "DELETE [@ZCIN1] WHERE  U_Year =  " & ano & " AND U_Status <> 'P' "
            Else
                Lv_cadena = "DELETE [@ZCIN1] WHERE U_ItemCode = '" & Replace(codigo, "'", "''") & "' And U_Year = " & ano & " And U_Wh = '" & Replace(bodega, "'", "''") & "' AND U_Status <> 'P' "
            End If
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRss.DoQuery(Lv_cadena)
            Lv_codigo = 1
            ' The recordset is released in both the Try and the Catch, so it is freed whichever
            ' path runs.
            LiberarObjetos(oRss)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            LiberarObjetos(oRss)
        End Try

        Return Lv_codigo

    End Function
    ''' <summary>
    ''' Clamps negative quantities of the year to zero and returns 1. If the update throws, the
    ''' function ends without a Return and yields the Integer default 0.
    ''' </summary>
    Public Function UPD_SDO_ZCIN1(ByVal ano As Integer) As Integer
        Dim Lv_cadena As String

        Try
            Lv_cadena = "UPDATE [@ZCIN1] " & _
                        " SET " & _
                        " U_Qty = 0 " & _
                       "where U_Qty < 0 " & _
                       "And U_Year = " & ano

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRss.DoQuery(Lv_cadena)

            LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            LiberarObjetos(oRss)

        End Try
    End Function
    ''' <summary>
    ''' Overwrites the stock, cost, national receipt, foreign receipt and corrected cost columns of
    ''' the one row identified by item code, year and warehouse. Returns 1 on success; on failure
    ''' the function value is never set and stays 0.
    ''' </summary>
    Public Function UpdateZCIN1(ByVal ano As Integer, _
                                ByVal mes As Integer, _
                                ByVal codigo As String, _
                                ByVal bodega As String, _
                                ByVal saldo_unidades As String, _
                                ByVal costo_unitario As String, _
                                ByVal costo_total As String, _
                                ByVal origen As String, _
                                ByVal nro_remision As Integer, _
                                ByVal fecha_remision As String, _
                                ByVal MonedaNacional As String, _
                                ByVal cant_unid_remision As String, _
                                ByVal costo_unitario_remision As String, _
                                ByVal Porc_nacional As String, _
                                ByVal situacion_nacional As String, _
                                ByVal nro_remision_ext As Integer, _
                                ByVal fecha_compra_ext As String, _
                                ByVal moneda_ext As String, _
                                ByVal cant_unid_remision_ext As String, _
                                ByVal cost_unit_rem_ext As String, _
                                ByVal Porc_ext As String, _
                                ByVal situacion_ext As String, _
                                ByVal costo_unit_corregido As String, _
                                ByVal costo_total_corregido As String, _
                                ByVal monto_correccion As String, _
                                ByVal estado As String) As Integer

        Try
            Dim Lv_cadena As String
            ' Numeric arguments arrive as text and have any comma replaced by a dot so SQL reads
            ' them as decimals; "12,5" becomes 12.5. Dates and U_N_Situac are inserted unquoted
            ' and must already be valid SQL expressions, while U_F_Situac is quoted as text.
            Lv_cadena = "UPDATE [@ZCIN1] " & _
                                " SET " & _
                                " U_Qty = " & saldo_unidades.ToString.Replace(",", ".") & ", " & _
                                "U_UnitCost = " & costo_unitario.ToString.Replace(",", ".") & ", " & _
                                "U_Balance = " & costo_total.ToString.Replace(",", ".") & ", " & _
                                "U_Origin = " & " '" & Replace(origen, "'", "''") & "'" & "," & _
                                 "U_N_Rcp_No =  " & nro_remision & ", " & _
                                           "U_N_date = " & fecha_remision & ", " & _
                                           "U_N_Currcy = '" & Replace(MonedaNacional, "'", "''") & "', " & _
                                           "U_N_Qty = " & cant_unid_remision.ToString.Replace(",", ".") & ", " & _
                                           "U_N_UniCst = " & costo_unitario_remision.ToString.Replace(",", ".") & ", " & _
                                           "U_N_Percnt = " & Porc_nacional.ToString.Replace(",", ".") & ", " & _
                                           "U_N_Situac = " & situacion_nacional & ", " & _
                                           "U_F_Rcp_No = " & nro_remision_ext & ", " & _
                                           "U_F_date = " & fecha_compra_ext & ", " & _
                                           "U_F_Currcy = '" & Replace(moneda_ext, "'", "''") & "', " & _
                                           "U_F_Qty = " & cant_unid_remision_ext.ToString.Replace(",", ".") & ", " & _
                                           "U_F_UntCst = " & cost_unit_rem_ext.ToString.Replace(",", ".") & ", " & _
                                           "U_F_Percnt = " & Porc_ext.ToString.Replace(",", ".") & ", " & _
                                           "U_F_Situac = '" & Replace(situacion_ext, "'", "''") & "', " & _
                                           "U_C_UntCst = " & costo_unit_corregido.ToString.Replace(",", ".") & ", " & _
                                           "U_C_Balanc = " & costo_total_corregido.ToString.Replace(",", ".") & ", " & _
                                           "U_C_Amount = " & monto_correccion.ToString.Replace(",", ".") & " " & _
                                "WHERE U_ItemCode = '" & Replace(codigo, "'", "''") & "' And U_Year = " & ano & " And U_Wh = '" & Replace(bodega, "'", "''") & "' "

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


            ' Same quote doubling as in Act_fecha_N_I, so codes and currencies escaped above reach
            ' the UPDATE with their single quote restored.
            Lv_cadena = Replace(Lv_cadena, "'", "''")
            Lv_cadena = "EXEC SP_PROCEDIMIENTO_SQL '" & Lv_cadena & "'"
            oRss.DoQuery(Lv_cadena)
            UpdateZCIN1 = 1

        Catch ex As Exception
            MessageBox.Show(ex.Message & "   UpdateZCIN1 ")

        End Try
        LiberarObjetos(oRss)
        Return UpdateZCIN1
    End Function
    ''' <summary>
    ''' Writes only the corrected unit cost, corrected balance, correction amount and status for one
    ''' item, year and warehouse. Returns 1 on success and 0 on failure.
    ''' </summary>
    Public Function UpdateZCIN1_MP(ByVal ano As Integer, _
                                ByVal mes As Integer, _
                                ByVal codigo As String, _
                                ByVal bodega As String, _
                                ByVal costo_unit_corregido As Decimal, _
                                ByVal costo_total_corregido As Decimal, _
                                ByVal monto_correccion As Decimal, _
                                ByVal estado As String) As Integer
        Dim Lv_cadena As String
        Try
            ' Decimal.ToString with no format writes no group separators, so the only comma it can
            ' produce is the decimal one. Under a comma culture, the Replace turns 1234,56 into
            ' 1234.56.
            Lv_cadena = "UPDATE [@ZCIN1] " & _
                                "set " & _
                                       " U_C_UntCst = " & costo_unit_corregido.ToString.Replace(",", ".") & ", " & _
                                       "U_C_Balanc = " & costo_total_corregido.ToString.Replace(",", ".") & ", " & _
                                        " U_Status = '" & Replace(estado, "'", "''") & "', " & _
                                       "U_C_Amount = " & monto_correccion.ToString.Replace(",", ".") & _
                                " WHERE U_ItemCode = '" & Replace(codigo, "'", "''") & "' And U_Year = " & ano & " And U_Wh = '" & Replace(bodega, "'", "''") & "' "

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Lv_cadena = Replace(Lv_cadena, "'", "''")
            Lv_cadena = "EXEC SP_PROCEDIMIENTO_SQL '" & Lv_cadena & "'"
            oRss.DoQuery(Lv_cadena)
            UpdateZCIN1_MP = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & "   UpdateZCIN1_MP ")
            UpdateZCIN1_MP = 0
        End Try
        LiberarObjetos(oRss)

        Return UpdateZCIN1_MP
    End Function
    ''' <summary>
    ''' Like UpdateZCIN1_MP, but also stores the national and import percentages for the row.
    ''' Returns 1 on success and 0 on failure.
    ''' </summary>
    Public Function UpdateZCIN1_MIXTA(ByVal ano As Integer, _
                                ByVal mes As Integer, _
                                ByVal codigo As String, _
                                ByVal bodega As String, _
                                ByVal costo_unit_corregido As Double, _
                                ByVal costo_total_corregido As Double, _
                                ByVal monto_correccion As Double, _
                                ByVal estado As String, _
                                ByVal Porc_nac As Double, _
                                ByVal Porc_imp As Double) As Integer
        Dim comand As New System.Data.SqlClient.SqlCommand
        Dim Lv_cadena As String
        Try
            ' The Double arguments get the same comma to dot replacement, so under a comma culture
            ' 0,35 is written as 0.35.
            Lv_cadena = "UPDATE [@ZCIN1] " & _
                                " set " & _
                                       " U_C_UntCst = " & costo_unit_corregido.ToString.Replace(",", ".") & ", " & _
                                       "U_C_Balanc = " & costo_total_corregido.ToString.Replace(",", ".") & ", " & _
                                       "U_Status = '" & Replace(estado, "'", "''") & "', " & _
                                       " U_C_Amount = " & monto_correccion.ToString.Replace(",", ".") & ", " & _
                                       "U_N_Percnt = " & Porc_nac.ToString.Replace(",", ".") & ", " & _
                                           " U_F_percnt = " & Porc_imp.ToString.Replace(",", ".") & _
                                " WHERE U_ItemCode = '" & Replace(codigo, "'", "''") & "' And U_Year = " & ano & " And U_Wh = '" & Replace(bodega, "'", "''") & "' "

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Lv_cadena = Replace(Lv_cadena, "'", "''")
            Lv_cadena = "EXEC SP_PROCEDIMIENTO_SQL '" & Lv_cadena & "'"
            oRss.DoQuery(Lv_cadena)
            UpdateZCIN1_MIXTA = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & "   UpdateZCIN1_MIXTA ")
            UpdateZCIN1_MIXTA = 0
        End Try
        LiberarObjetos(oRss)
        Return UpdateZCIN1_MIXTA
    End Function
    ''' <summary>
    ''' Corrects the costs of one item, year and warehouse row: costo_distrib is written to
    ''' U_C_Amount and the production order number to U_N_Rcp_No. Returns 1 on success and 0 on
    ''' failure.
    ''' </summary>
    Public Function UpdateZCIN1_PT(ByVal ano As Integer, _
                                ByVal mes As Integer, _
                                ByVal codigo As String, _
                                ByVal bodega As String, _
                                ByVal costo_unit_c As Double, _
                                ByVal costo_tot_c As Double, _
                                ByVal costo_distrib As Double, _
                                ByVal Nro_ord_prod As Integer, _
                                ByVal estado As String) As Integer
        Dim comand As New System.Data.SqlClient.SqlCommand
        Dim Lv_cadena As String
        Try
            Lv_cadena = "UPDATE [@ZCIN1] " & _
                                "set " & _
                                       " U_C_UntCst = " & costo_unit_c.ToString.Replace(",", ".") & ", " & _
                                       "U_C_Balanc = " & costo_tot_c.ToString.Replace(",", ".") & ", " & _
                                       "U_Status = '" & Replace(estado, "'", "''") & "', " & _
                                       "U_C_Amount = " & costo_distrib.ToString.Replace(",", ".") & ", " & _
                                       "U_N_Rcp_No = " & Nro_ord_prod & _
                                " WHERE U_ItemCode = '" & Replace(codigo, "'", "''") & "' And U_Year = " & ano & " And U_Wh = '" & Replace(bodega, "'", "''") & "' "

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Lv_cadena = Replace(Lv_cadena, "'", "''")
            Lv_cadena = "EXEC SP_PROCEDIMIENTO_SQL '" & Lv_cadena & "'"
            oRss.DoQuery(Lv_cadena)
            UpdateZCIN1_PT = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & "   UpdateZCIN1_PT ")
            UpdateZCIN1_PT = 0
        End Try
        LiberarObjetos(oRss)
        Return UpdateZCIN1_PT
    End Function
    ''' <summary>
    ''' For every row of the year with zero quantity, takes the original unit cost as the corrected
    ''' one and sets the corrected balance and correction amount to 0. Zero-stock rows thus end with
    ''' zero corrected value. Returns 1 on success and 0 on failure.
    ''' </summary>
    Public Function UpdateZCIN1_PT_qty_cero(ByVal ano As Integer) As Integer

        Dim Lv_cadena As String

        Try
            Lv_cadena = "UPDATE [@ZCIN1] " & _
                                "set " & _
                                       " U_C_UntCst = U_UnitCost, " & _
                                       "U_C_Balanc = 0, " & _
                                        "U_C_Amount = 0" & _
                                " WHERE U_Qty = 0 And U_Year = " & ano & " "

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' This statement contains no quotes, so the doubling leaves it unchanged and only the
            ' EXEC wrapper is added.
            Lv_cadena = Replace(Lv_cadena, "'", "''")
            Lv_cadena = "EXEC SP_PROCEDIMIENTO_SQL '" & Lv_cadena & "'"
            oRss.DoQuery(Lv_cadena)
            UpdateZCIN1_PT_qty_cero = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & "   UpdateZCIN1_PT ")
            UpdateZCIN1_PT_qty_cero = 0
        End Try
        LiberarObjetos(oRss)
        Return UpdateZCIN1_PT_qty_cero
    End Function
    ''' <summary>
    ''' Records a receipt on one item, year and warehouse row. tipo_mov N fills the national U_N_
    ''' columns and U_TrnsType_N; any other value fills the foreign U_F_ columns and U_TrnsType_I.
    ''' In both cases BaseRef goes to the receipt number and nro_remision to the CreatedBy column.
    ''' Returns 1 on success and 0 on failure.
    ''' </summary>
    Public Function UpdateZCIN1_COM(ByVal tipo_mov As String, _
                                    ByVal ano As Integer, _
                                    ByVal codigo As String, _
                                    ByVal bodega As String, _
                                    ByVal costo_unitario As Double, _
                                    ByVal origen As String, _
                                    ByVal nro_remision As Integer, _
                                    ByVal BaseRef As Integer, _
                                    ByVal fecha_remision As String, _
                                    ByVal Moneda As String, _
                                    ByVal cant_unid_remision As Double, _
                                    ByVal situacion As String, _
                                    ByVal estado As String, _
                                    ByVal transType As Integer) As Integer
        Dim comand As New System.Data.SqlClient.SqlCommand
        Dim Lv_cadena As String
        Try

            If tipo_mov = "N" Then
                Lv_cadena = "UPDATE [@ZCIN1] " & _
                                                      " SET " & _
                                                      " U_N_Rcp_No =  " & BaseRef & ", " & _
                                                       "U_CreatedByN =  " & nro_remision & ", " & _
                                                       "U_N_date = " & fecha_remision & ", " & _
                                                       "U_N_Currcy = '" & Replace(Moneda, "'", "''") & "', " & _
                                                       "U_N_Qty = " & cant_unid_remision.ToString.Replace(",", ".") & ", " & _
                                                       "U_N_UniCst = " & costo_unitario.ToString.Replace(",", ".") & ", " & _
                                                       "U_N_Situac = " & situacion & ", " & _
                                                       " U_Status = '" & Replace(estado, "'", "''") & "', " & _
                                                       "U_Origin = '" & Replace(origen, "'", "''") & "' , " & _
                                                       "U_TrnsType_N = " & transType & "  " & _
                                         "WHERE U_ItemCode = '" & Replace(codigo, "'", "''") & "' And U_Year = " & ano & " And U_Wh = '" & Replace(bodega, "'", "''") & "' "
                ' When Eventos.Branch is "-1", the update covers every branch. Otherwise it is
                ' limited to that U_BPLId, which is appended unquoted, so Branch must hold a
                ' numeric id. U_N_Situac is likewise inserted unquoted here, while the foreign
                ' branch quotes U_F_Situac.
                If Eventos.Branch <> "-1" Then
                    Lv_cadena = Lv_cadena & " AND U_BPLId = " & Eventos.Branch
                End If
            Else
                Lv_cadena = "UPDATE [@ZCIN1] " & _
                                               " SET " & _
                                               " U_F_Rcp_No = " & BaseRef & "," & _
                                               "U_CreatedByI = " & nro_remision & "," & _
                                               "U_F_date = " & fecha_remision & ", " & _
                                               "U_F_Currcy = '" & Replace(Moneda, "'", "''") & "', " & _
                                               "U_F_Qty = " & cant_unid_remision.ToString.Replace(",", ".") & ", " & _
                                               "U_F_UntCst = " & costo_unitario.ToString.Replace(",", ".") & ", " & _
                                               "U_F_Situac = '" & Replace(situacion, "'", "''") & "', " & _
                                               "U_Status = '" & Replace(estado, "'", "''") & "'," & _
                                               " U_Origin = '" & Replace(origen, "'", "''") & "' , " & _
                                               "U_TrnsType_I = " & transType & "  " & _
                                 "WHERE U_ItemCode = '" & Replace(codigo, "'", "''") & "' And U_Year = " & ano & " And U_Wh = '" & Replace(bodega, "'", "''") & "' "
                If Eventos.Branch <> "-1" Then
                    Lv_cadena = Lv_cadena & " AND U_BPLId = " & Eventos.Branch
                End If
            End If
            ' The branch condition is added before the quote doubling, so it is wrapped into the
            ' EXEC literal together with the rest of the UPDATE.
            Lv_cadena = Replace(Lv_cadena, "'", "''")
            Lv_cadena = "EXEC SP_PROCEDIMIENTO_SQL '" & Lv_cadena & "'"
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRss.DoQuery(Lv_cadena)

            UpdateZCIN1_COM = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & "   UpdateZCIN1_COM ")
            UpdateZCIN1_COM = 0
        End Try
        LiberarObjetos(oRss)
        Return UpdateZCIN1_COM
    End Function

    ''' <summary>
    ''' Returns the lowest warehouse code, in WhsCode order, that has a nonzero balance for the item
    ''' in SaldosXBodega and also exists in OWHS. Returns a single space when no warehouse has stock
    ''' and an empty string when the query fails.
    ''' </summary>
    Public Function GetBodegactcorr(ByVal item As String) As String
        Dim cadena As String
        cadena = " SELECT TOP 1 " & _
                 "OWHS.WhsCode " & _
                 "FROM SaldosXBodega " & _
                 "INNER JOIN OWHS ON SaldosXBodega.Bodega = OWHS.WhsCode " & _
                  " WHERE (SaldosXBodega.Saldo <> 0) AND (SaldosXBodega.Articulo = '" & Replace(item, "'", "''") & "') " & _
                  " ORDER BY OWHS.WhsCode "

        Try

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRss.DoQuery(cadena)
            If oRss.RecordCount > 0 Then
                ' The result is assigned to the function name and returned at End Function, after
                ' the recordset has been released.
                GetBodegactcorr = oRss.Fields.Item("WhsCode").Value
            Else
                GetBodegactcorr = " "
            End If
            item = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & "   GetBodegactcorr ")
            GetBodegactcorr = ""
            item = 0
        End Try
        LiberarObjetos(oRss)
    End Function

    ''' <summary>
    ''' Maps an internal account code to its FormatCode in OACT. A missing account and a failed
    ''' query both return a single space.
    ''' </summary>
    Public Function GetCuenta(ByVal AcctCode As String) As String
        Dim cadena As String
        cadena = "Select FormatCode FROM OACT WHERE AcctCode = '" & Replace(AcctCode, "'", "''") & "'"

        Try

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRss.DoQuery(cadena)

            If oRss.RecordCount > 0 Then
                cadena = oRss.Fields.Item("FormatCode").Value
            Else
                cadena = " "
            End If


        Catch ex As Exception
            MessageBox.Show(ex.Message & "   GetBodegactcorr ")
            cadena = " "
        End Try
        LiberarObjetos(oRss)
        Return cadena
    End Function

    ''' <summary>
    ''' Returns one boundary or lookup value chosen by condicion, after ACTUALIZAR_TABLA_BRANCH has
    ''' run. The ctamayor and ctamenor cases give the highest and lowest FormatCode of accounts with
    ''' Locmantran Y, and the cta_*_analisis cases do the same for all other accounts. The Rut and
    ''' Lic cases give the highest and lowest CardCode or LicTradNum of business partners whose
    ''' CardType is not L.
    ''' </summary>
    Public Function GetCuenta_v2007(ByVal condicion As String, ByVal tipo As Integer, ByVal cuenta As String) As String


        Dim ssql As String
        Dim Cuenta_mayor As String
        ACTUALIZAR_TABLA_BRANCH()

        Select Case condicion
            Case "ctamayor"

                ssql = "SELECT isnull(MAX(FormatCode),0) AS A FROM OACT  WHERE Locmantran = 'Y' "

            Case "ctamenor"

                ssql = "SELECT isnull(MIN(FormatCode),0) AS A FROM OACT WHERE Locmantran = 'Y' "

            Case "Rutmayor"

                ssql = "select isnull(MAX(CardCode),0) AS A from OCRD WHERE CardType<>'L'"

            Case "Rutmenor"

                ssql = "select isnull(MIN(CardCode),0) AS A from OCRD WHERE CardType<>'L'"

            Case "Licmayor"

                ssql = "select isnull(MAX(LicTradNum),0) AS A from OCRD WHERE CardType<>'L'"

            Case "Licmenor"

                ssql = "select isnull(MIN(LicTradNum),0) AS A from OCRD WHERE CardType<>'L'"

            ' These four conditions only confirm that cuenta exists with Locmantran Y. The query
            ' has no aggregate, so an unknown account returns no row and the function returns a
            ' single space. The MIN and MAX cases always return a row, and isnull makes them give
            ' 0 on an empty set.
            Case "CXC", "CXR", "PXC", "PXR"

                ssql = "SELECT FormatCode AS A FROM OACT WHERE Locmantran = 'Y' and FormatCode = '" & Replace(cuenta, "'", "''") & "'"

            Case "cta_min_analisis"
                ssql = "SELECT isnull(MIN(FormatCode),0) AS A  FROM OACT  WHERE Locmantran <> 'Y'"
            Case "cta_may_analisis"
                ssql = "SELECT isnull(MAX(FormatCode),0) AS A FROM OACT  WHERE Locmantran <> 'Y'"
        End Select

        Try

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRss.DoQuery(ssql)

            ' A single space means either not found or failed, and callers cannot tell the two
            ' apart.
            If oRss.RecordCount > 0 Then
                Cuenta_mayor = oRss.Fields.Item("A").Value
            Else
                Cuenta_mayor = " "
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message & "   GetCuenta_v2007 ")
            Cuenta_mayor = " "
        End Try
        LiberarObjetos(oRss)

        Return Cuenta_mayor


    End Function
    ''' <summary>
    ''' Returns the highest or lowest FormatCode over all of OACT, without the Locmantran filter
    ''' used by GetCuenta_v2007. No isnull is applied, so for an empty chart of accounts the MAX or
    ''' MIN is NULL rather than 0.
    ''' </summary>
    Public Function GetCuenta_libromayor(ByVal condicion As String) As String


        Dim ssql, cta As String
        Select Case condicion
            Case "ctamayor"
                ssql = "SELECT MAX(FormatCode) AS FormatCode FROM OACT "
            Case "ctamenor"
                ssql = "SELECT MIN(FormatCode) AS FormatCode FROM OACT "
        End Select
        Try

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRss.DoQuery(ssql)

            If oRss.RecordCount > 0 Then
                cta = oRss.Fields.Item("FormatCode").Value
            Else
                cta = " "
            End If

        Catch ex As Exception
            ' On failure a single space is returned, the same as the not-found case.
            MessageBox.Show(ex.Message & "   GetCuenta_libromayor ")
            cta = " "
        End Try
        LiberarObjetos(oRss)
        Return cta
    End Function
    Public Function GetOCRD(ByVal Codigo As String) As DataTable
    End Function
    Public Function UpdateOcrd(ByVal txtcode As String, ByVal txname As Integer) As Integer

    End Function
    Public Function InsertOcrd(ByVal txtcode As String, ByVal txtname As Integer) As Integer

    End Function



End Class
