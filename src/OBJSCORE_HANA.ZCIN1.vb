Imports System.Data.Odbc
Imports SAPbobsCOM

Partial Public Class OBJSCORE_HANA


#Region "ZCIN1"

    Public Function DeleteZCIN1(ByVal codigo As String, ByVal bodega As String, ByVal ano As Integer) As Integer
        Dim strsql As String
        Try
            If codigo = "" And bodega = "" Then
                ' Whole-year delete, with no item or warehouse filter.
                strsql = "DELETE FROM """ & Generales.BaseHANA & """.""@ZCIN1"" WHERE ""U_Year"" = " & ano & " AND ""U_Status"" <> 'P' "
            Else
                strsql = "DELETE FROM """ & Generales.BaseHANA & """.""@ZCIN1"" WHERE ""U_ItemCode"" = '" & Replace(codigo, "'", "''") & "' AND ""U_Year"" = " & ano & " AND ""U_Wh"" = '" & Replace(bodega, "'", "''") & "' AND ""U_Status"" <> 'P' "
            End If
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsql)

        Catch ex As Exception
            MessageBox.Show(ex.Message + "  DeleteZCIN1 ")
            Consultas.LiberarObjetos(oRss)
            Return 0
        End Try

        ' The success path releases the recordset here; the catch path has already released it and
        ' returned.
        Consultas.LiberarObjetos(oRss)
        Return 1

    End Function

    ''' <summary>
    ''' Sets every negative U_Qty of the given year to zero and leaves all other columns as they
    ''' are. The function has no Return statement, so its result is the Integer default 0 whether
    ''' the update worked or not.
    ''' </summary>
    Public Function UPD_SDO_ZCIN1(ByVal ano As Integer) As Integer
        Dim strsql As String
        Try
            strsql = "UPDATE """ & Generales.BaseHANA & """.""@ZCIN1"" SET ""U_Qty"" = 0 where ""U_Qty"" < 0 And ""U_Year"" = " & ano
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsql)

        Catch ex As Exception
            MessageBox.Show(ex.Message + "   UPD_SDO_ZCIN1 ")
        End Try

        ' Reached on both success and error, because the catch does not return early.
        Consultas.LiberarObjetos(oRss)
    End Function

    Public Function UpdateZCIN1(ByVal ano As Integer, ByVal mes As Integer, ByVal codigo As String, ByVal bodega As String, ByVal saldo_unidades As String, ByVal costo_unitario As String, ByVal costo_total As String, ByVal origen As String, ByVal nro_remision As Integer, ByVal fecha_remision As String, ByVal MonedaNacional As String, ByVal cant_unid_remision As String, ByVal costo_unitario_remision As String, ByVal Porc_nacional As String, ByVal situacion_nacional As String, ByVal nro_remision_ext As Integer, ByVal fecha_compra_ext As String, ByVal moneda_ext As String, ByVal cant_unid_remision_ext As String, ByVal cost_unit_rem_ext As String, ByVal Porc_ext As String, ByVal situacion_ext As String, ByVal costo_unit_corregido As String, ByVal costo_total_corregido As String, ByVal monto_correccion As String, ByVal estado As String) As Integer

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try

            ' Each comma in an amount is turned into a dot, so a value with a decimal comma
            ' becomes a SQL decimal: "1520,75" goes in as 1520.75. Dates, receipt numbers and
            ' situacion_nacional go in without quotes, so the caller passes them in SQL-ready
            ' form. Text fields are quoted with their single quotes doubled.
            Dim strsql = "UPDATE """ & Generales.BaseHANA & """.""@ZCIN1"" SET ""U_Qty"" = " & saldo_unidades.ToString().Replace(",", ".") &
                                                      ", ""U_UnitCost"" = " & costo_unitario.ToString().Replace(",", ".") &
                                                      ", ""U_Balance"" = " & costo_total.ToString().Replace(",", ".") &
                                                      ", ""U_Origin"" = '" & Replace(origen, "'", "''") & "'," &
                                                            """U_N_Rcp_No"" = " & nro_remision & ", " &
                                                            """U_N_date"" = " & fecha_remision & ", " &
                                                            """U_N_Currcy"" = '" & Replace(MonedaNacional, "'", "''") & "', " &
                                                            """U_N_Qty"" = " & cant_unid_remision.ToString().Replace(",", ".") & ", " &
                                                            """U_N_UniCst"" = " & costo_unitario_remision.ToString().Replace(",", ".") & ", " &
                                                            """U_N_Percnt"" = " & Porc_nacional.ToString().Replace(",", ".") & ", " &
                                                            """U_N_Situac"" = " & situacion_nacional & ", " &
                                                            """U_F_Rcp_No"" = " & nro_remision_ext & ", " &
                                                            """U_F_date"" = " & fecha_compra_ext & ", " &
                                                            """U_F_Currcy"" = '" & Replace(moneda_ext, "'", "''") & "', " &
                                                            """U_F_Qty"" = " & cant_unid_remision_ext.ToString().Replace(",", ".") & ", " &
                                                            """U_F_UntCst"" = " & cost_unit_rem_ext.ToString().Replace(",", ".") & ", " &
                                                            """U_F_Percnt"" = " & Porc_ext.ToString().Replace(",", ".") & ", " &
                                                            """U_F_Situac"" = '" & Replace(situacion_ext, "'", "''") & "', " &
                                                            """U_C_UntCst"" = " & costo_unit_corregido.ToString().Replace(",", ".") & ", " &
                                                            """U_C_Balanc"" = " & costo_total_corregido.ToString().Replace(",", ".") & ", " &
                                                            """U_C_Amount"" = " & monto_correccion.ToString().Replace(",", ".") &
                                                      " WHERE ""U_ItemCode"" = '" & Replace(codigo, "'", "''") & "' AND ""U_Year"" = " & ano & " AND ""U_Wh"" = '" & Replace(bodega, "'", "''") & "' "

            ' An UPDATE that matches no row raises no error, so 1 is returned even when nothing
            ' changed.
            oRss.DoQuery(strsql)

        Catch ex As Exception
            MessageBox.Show(ex.Message + "   UpdateZCIN1 ")
            Consultas.LiberarObjetos(oRss)
            Return 0
        End Try

        Consultas.LiberarObjetos(oRss)
        Return 1

    End Function

    ''' <summary>
    ''' Writes the corrected unit cost, corrected balance, correction amount and status for one
    ''' item, year and warehouse. The result is set through the function name: 1 after the update, 0
    ''' after an error.
    ''' </summary>
    Public Function UpdateZCIN1_MP(ByVal ano As Integer, ByVal mes As Integer, ByVal codigo As String, ByVal bodega As String, ByVal costo_unit_corregido As Decimal, ByVal costo_total_corregido As Decimal, ByVal monto_correccion As Decimal, ByVal estado As String) As Integer

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            ' Decimal.ToString follows the current culture, so the comma-to-dot replacement keeps
            ' a decimal comma from splitting one value into two SQL items: 12,5 goes in as 12.5.
            Dim strsql = "UPDATE """ & Generales.BaseHANA & """.""@ZCIN1"" SET ""U_C_UntCst"" = " & costo_unit_corregido.ToString().Replace(",", ".") & ", " &
                          """U_C_Balanc"" = " & costo_total_corregido.ToString().Replace(",", ".") & ",  " &
                          """U_Status"" = '" & Replace(estado, "'", "''") & "', " &
                           """U_C_Amount"" = " & monto_correccion.ToString().Replace(",", ".") &
                      " WHERE ""U_ItemCode"" = '" & Replace(codigo, "'", "''") & "' AND ""U_Year"" = " & ano & " AND ""U_Wh"" = '" & Replace(bodega, "'", "''") & "' "

            oRss.DoQuery(strsql)

            UpdateZCIN1_MP = 1

        Catch ex As Exception
            MessageBox.Show(ex.Message + "   UpdateZCIN1_MP ")
            UpdateZCIN1_MP = 0
        End Try

        Consultas.LiberarObjetos(oRss)

    End Function

    ''' <summary>
    ''' The same corrected-cost update, plus the split between national and imported share in
    ''' U_N_Percnt and U_F_Percnt. Doubles formatted with a decimal comma are converted the same
    ''' way; for example, Porc_nac 0,6 goes in as 0.6.
    ''' </summary>
    Public Function UpdateZCIN1_MIXTA(ByVal ano As Integer, ByVal mes As Integer, ByVal codigo As String, ByVal bodega As String, ByVal costo_unit_corregido As Double, ByVal costo_total_corregido As Double, ByVal monto_correccion As Double, ByVal estado As String, ByVal Porc_nac As Double, ByVal Porc_imp As Double) As Integer
        Dim strsql As String
        Dim cmd As New System.Data.Odbc.OdbcCommand

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try

            strsql = "UPDATE """ & Generales.BaseHANA & """.""@ZCIN1"" SET ""U_C_UntCst"" = " & costo_unit_corregido.ToString().Replace(",", ".") & ", " &
                                                       """U_C_Balanc"" = " & costo_total_corregido.ToString().Replace(",", ".") & ", " &
                                                       """U_Status"" = '" & Replace(estado, "'", "''") & "',  " &
                                                       """U_C_Amount"" = " & monto_correccion.ToString().Replace(",", ".") & ", " &
                                                       """U_N_Percnt"" = " & Porc_nac.ToString().Replace(",", ".") & ",  " &
                                                       """U_F_Percnt"" = " & Porc_imp.ToString().Replace(",", ".") &
                                                       " WHERE ""U_ItemCode"" = '" & Replace(codigo, "'", "''") & "' AND ""U_Year"" = " & ano & " AND ""U_Wh"" = '" & Replace(bodega, "'", "''") & "' "

            oRss.DoQuery(strsql)

            UpdateZCIN1_MIXTA = 1

        Catch ex As Exception
            MessageBox.Show(ex.Message + "   UpdateZCIN1_MIXTA ")
            UpdateZCIN1_MIXTA = 0
        End Try

        Consultas.LiberarObjetos(oRss)

    End Function

    ''' <summary>
    ''' Corrected-cost update for a produced item. costo_distrib is stored in U_C_Amount, and the
    ''' production order number is stored in U_N_Rcp_No, the column that the national receipt update
    ''' also writes.
    ''' </summary>
    Public Function UpdateZCIN1_PT(ByVal ano As Integer, ByVal mes As Integer, ByVal codigo As String, ByVal bodega As String, ByVal costo_unit_c As Double, ByVal costo_tot_c As Double, ByVal costo_distrib As Double, ByVal Nro_ord_prod As Integer, ByVal estado As String) As Integer

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            Dim strsql = "UPDATE """ & Generales.BaseHANA & """.""@ZCIN1"" SET ""U_C_UntCst"" = " & costo_unit_c.ToString().Replace(",", ".") & ", " &
                                                       """U_C_Balanc"" = " & costo_tot_c.ToString().Replace(",", ".") & ", " &
                                                       """U_Status"" = '" & Replace(estado, "'", "''") & "', " &
                                                       """U_C_Amount"" = " & costo_distrib.ToString().Replace(",", ".") & ", " &
                                                       """U_N_Rcp_No"" = " & Nro_ord_prod &
                                                       " WHERE ""U_ItemCode"" = '" & Replace(codigo, "'", "''") & "' AND ""U_Year"" = " & ano & " AND ""U_Wh"" = '" & Replace(bodega, "'", "''") & "' "

            oRss.DoQuery(strsql)

            UpdateZCIN1_PT = 1

        Catch ex As Exception
            MessageBox.Show(ex.Message + "   UpdateZCIN1_PT ")
            UpdateZCIN1_PT = 0
        End Try

        Consultas.LiberarObjetos(oRss)

    End Function

    ''' <summary>
    ''' For every row of the year whose U_Qty is 0, copies U_UnitCost into the corrected unit cost
    ''' and sets the corrected balance and amount to zero. For example, a row with U_UnitCost 850
    ''' and no units ends with corrected unit cost 850, balance 0 and amount 0. Returns 1 or 0.
    ''' </summary>
    Public Function UpdateZCIN1_PT_qty_cero(ByVal ano As Integer) As Integer
        Dim strsql As String
        Dim cmd As New System.Data.Odbc.OdbcCommand

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try

            strsql = "UPDATE """ & Generales.BaseHANA & """.""@ZCIN1"" SET ""U_C_UntCst"" = ""U_UnitCost"", ""U_C_Balanc"" = 0, ""U_C_Amount"" = 0 WHERE ""U_Qty"" = 0 AND ""U_Year"" = " & ano & " "

            oRss.DoQuery(strsql)

            UpdateZCIN1_PT_qty_cero = 1

        Catch ex As Exception
            MessageBox.Show(ex.Message + "   UpdateZCIN1_PT ")
            UpdateZCIN1_PT_qty_cero = 0
        End Try

        Consultas.LiberarObjetos(oRss)

    End Function

    ''' <summary>
    ''' Records the receipt that supplies an item. tipo_mov "N" fills the national columns (U_N_*,
    ''' U_CreatedByN, U_TrnsType_N), and any other value fills the imported ones (U_F_*,
    ''' U_CreatedByI, U_TrnsType_I). BaseRef is stored as the receipt number and nro_remision as the
    ''' creating document. In the national form situacion goes in unquoted; in the imported form it
    ''' is quoted as text. Both forms also set status and origin.
    ''' </summary>
    Public Function UpdateZCIN1_COM(ByVal tipo_mov As String, ByVal ano As Integer, ByVal codigo As String, ByVal bodega As String, ByVal costo_unitario As Double, ByVal origen As String, ByVal nro_remision As Integer, ByVal BaseRef As Integer, ByVal fecha_remision As String, ByVal Moneda As String, ByVal cant_unid_remision As Double, ByVal situacion As String, ByVal estado As String, ByVal transType As Integer) As Integer
        Dim strsql As String
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            'actualiza el documento en el anexo

            If tipo_mov = "N" Then
                'SI LA COMPRA O ENTRADA ES LOCAL

                strsql = "UPDATE """ & Generales.BaseHANA & """.""@ZCIN1"" SET """ & "U_N_Rcp_No"" = " & BaseRef & ", " & _
                                                """U_CreatedByN"" = " & nro_remision & ", " & _
                                                """U_N_date"" = " & fecha_remision & ", " & _
                                                """U_N_Currcy"" = '" & Replace(Moneda, "'", "''") & "', " & _
                                                """U_N_Qty"" = " & cant_unid_remision.ToString().Replace(",", ".") & ", " & _
                                                """U_N_UniCst"" = " & costo_unitario.ToString().Replace(",", ".") & ", " & _
                                                """U_N_Situac"" = " & situacion & ",  " & _
                                                 """U_Status"" = '" & Replace(estado, "'", "''") & "', " & _
                                                """U_Origin"" = '" & Replace(origen, "'", "''") & "' , " & _
                                                """U_TrnsType_N"" = " & transType & "  WHERE ""U_ItemCode"" = '" & Replace(codigo, "'", "''") & "' AND ""U_Year"" = " & ano & " AND ""U_Wh"" = '" & Replace(bodega, "'", "''") & "' "

                ' With a branch selected, meaning Eventos.Branch is not "-1", the row must also
                ' match U_BPLId. The branch value goes in unquoted.
                If Not Eventos.Branch = "-1" Then
                    strsql = strsql & " AND ""U_BPLId"" = " & Eventos.Branch
                End If
            Else
                'SI LA ENTRADA O COMPRA DE MATERIA PRIMA ES IMPORTADO
                strsql = "UPDATE """ & Generales.BaseHANA & """.""@ZCIN1"" SET """ & "U_F_Rcp_No"" = " & BaseRef & "," & _
                                                """U_CreatedByI"" = " & nro_remision & "," & _
                                                """U_F_date"" = " & fecha_remision & ", " & _
                                                """U_F_Currcy"" = '" & Replace(Moneda, "'", "''") & "', " & _
                                                """U_F_Qty"" = " & cant_unid_remision.ToString().Replace(",", ".") & ", " & _
                                                """U_F_UntCst"" = " & costo_unitario.ToString().Replace(",", ".") & ", " & _
                                                """U_F_Situac"" = '" & Replace(situacion, "'", "''") & "', " & _
                                                 """U_Status"" = '" & Replace(estado, "'", "''") & "', " & _
                                                """U_Origin"" = '" & Replace(origen, "'", "''") & "' , " & _
                                                """U_TrnsType_I"" = " & transType & "  WHERE ""U_ItemCode"" = '" & Replace(codigo, "'", "''") & "' AND ""U_Year"" = " & ano & " AND ""U_Wh"" = '" & Replace(bodega, "'", "''") & "' "

                ' Same branch restriction for the imported form.
                If Not Eventos.Branch = "-1" Then
                    strsql = strsql & " AND ""U_BPLId"" = " & Eventos.Branch
                End If
            End If
            ' Runs whichever of the two statements was built; the result is 1 after it runs and 0
            ' after an error.
            oRss.DoQuery(strsql)
            UpdateZCIN1_COM = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message + "   UpdateZCIN1_COM ")
            UpdateZCIN1_COM = 0
        End Try
        Consultas.LiberarObjetos(oRss)
        Return UpdateZCIN1_COM
    End Function

#End Region

#Region "GETS"

    ''' <summary>
    ''' Returns the lowest warehouse code, in code order, where the item's OITW on-hand quantity is
    ''' not zero, so negative stock counts too. Returns " " when no warehouse qualifies and "" when
    ''' the query fails.
    ''' </summary>
    Public Function GetBodegactcorr(ByVal item As String) As String
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim strsql As String = " SELECT TOP 1 ""OWHS"".""WhsCode"" FROM """ & Generales.BaseHANA & """.""OITW"" INNER JOIN """ & Generales.BaseHANA & """.""OWHS"" ON ""OITW"".""WhsCode"" = ""OWHS"".""WhsCode""  WHERE " & _
            "(""OITW"".""OnHand"" <> 0) AND (""OITW"".""ItemCode"" = '" & Replace(item, "'", "''") & "')  ORDER BY ""OWHS"".""WhsCode"" "

        Try

            oRss.DoQuery(strsql)

            If oRss.RecordCount > 0 Then
                GetBodegactcorr = oRss.Fields.Item("WhsCode").Value

            Else
                GetBodegactcorr = " "
            End If
            item = "1"
        Catch ex As Exception
            MessageBox.Show(ex.Message + "   GetBodegactcorr ")
            GetBodegactcorr = ""
            item = "0"
        End Try
        Consultas.LiberarObjetos(oRss)
    End Function

    ''' <summary>
    ''' Maps an internal account code (AcctCode) to its display code (FormatCode) in OACT. Returns "
    ''' " when the code is not found or the query fails.
    ''' </summary>
    Public Function GetCuenta(ByVal AcctCode As String) As String
        Dim strsql As String
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        strsql = "SELECT ""FormatCode"" FROM """ & Generales.BaseHANA & """.""OACT"" WHERE ""AcctCode"" = '" & Replace(AcctCode, "'", "''") & "'"
        Try

            oRss.DoQuery(strsql)

            If oRss.RecordCount > 0 Then
                GetCuenta = oRss.Fields.Item("FormatCode").Value
            Else
                GetCuenta = " "
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message + "   GetBodegactcorr ")
            GetCuenta = " "
        End Try

        Consultas.LiberarObjetos(oRss)

    End Function

    ''' <summary>
    ''' Returns one value chosen by condicion, always under the alias A. The mayor and menor pairs
    ''' give the highest and lowest value of one column. For ctamayor and ctamenor it is the account
    ''' format code among accounts with LocManTran 'Y'. For Rutmayor and Rutmenor it is the partner
    ''' code, and for Licmayor and Licmenor the tax ID, among partners whose CardType is not 'L'.
    ''' </summary>
    Public Function GetCuenta_v2007(ByVal condicion As String, ByVal tipo As Integer, ByVal cuenta As String) As String

        ACTUALIZAR_TABLA_BRANCH()

        Dim strsql As String

        ' Any condicion not listed leaves strsql with no query text.
        Select Case condicion
            Case "ctamayor"
                ' MAX or MIN over no matching rows still returns one row holding NULL, so IFNULL
                ' turns it into '0'.
                strsql = "SELECT IFNULL(MAX(""FormatCode""),'0')  as ""A"" FROM """ & Generales.BaseHANA & """.""OACT""  WHERE ""LocManTran"" = 'Y' "
            Case "ctamenor"
                strsql = "SELECT IFNULL(MIN(""FormatCode""),'0') AS ""A"" FROM """ & Generales.BaseHANA & """.""OACT""  WHERE ""LocManTran"" = 'Y' "
            Case "Rutmayor"
                strsql = "SELECT IFNULL(MAX(""CardCode""),'0') AS ""A""  FROM """ & Generales.BaseHANA & """.""OCRD"" WHERE ""CardType"" <> 'L' "
            Case "Rutmenor"
                strsql = "SELECT IFNULL(MIN(""CardCode""),'0') AS ""A"" FROM """ & Generales.BaseHANA & """.""OCRD"" WHERE ""CardType"" <> 'L' "
            Case "Licmayor"
                strsql = "SELECT IFNULL(MAX(""LicTradNum""),'0') AS ""A""  FROM """ & Generales.BaseHANA & """.""OCRD"" WHERE ""CardType"" <> 'L' "
            Case "Licmenor"
                strsql = "SELECT IFNULL(MIN(""LicTradNum""),'0') AS ""A""  FROM """ & Generales.BaseHANA & """.""OCRD"" WHERE ""CardType"" <> 'L' "

            ' CXC, CXR, PXC and PXR all run the same check: cuenta is returned only when it is the
            ' format code of an account with LocManTran 'Y'; otherwise the function returns " ".
            Case "CXC"
                strsql = "SELECT ""FormatCode"" AS ""A"" FROM """ & Generales.BaseHANA & """.""OACT""  WHERE ""LocManTran"" = 'Y' AND ""FormatCode"" = '" & Replace(cuenta, "'", "''") & "'"
            Case "CXR"
                strsql = "SELECT ""FormatCode"" AS ""A"" FROM """ & Generales.BaseHANA & """.""OACT""  WHERE ""LocManTran"" = 'Y' AND ""FormatCode"" = '" & Replace(cuenta, "'", "''") & "'"
            Case "PXC"
                strsql = "SELECT ""FormatCode"" AS ""A"" FROM """ & Generales.BaseHANA & """.""OACT""  WHERE ""LocManTran"" = 'Y' AND ""FormatCode"" = '" & Replace(cuenta, "'", "''") & "'"
            Case "PXR"
                strsql = "SELECT ""FormatCode"" AS ""A"" FROM """ & Generales.BaseHANA & """.""OACT""  WHERE ""LocManTran"" = 'Y' AND ""FormatCode"" = '" & Replace(cuenta, "'", "''") & "'"

                'TAG_FILTRO_CUENTAS_ESTADO_RESULTADO
            Case "cta_min_analisis"
                ' Lowest and highest format code among accounts not flagged LocManTran 'Y'.
                strsql = "SELECT IFNULL(MIN(""FormatCode""),'0') AS ""A"" FROM """ & Generales.BaseHANA & """.""OACT""  WHERE ""LocManTran"" <> 'Y'"
            Case "cta_may_analisis"
                strsql = "SELECT IFNULL(MAX(""FormatCode""),'0') AS ""A"" FROM """ & Generales.BaseHANA & """.""OACT""  WHERE ""LocManTran"" <> 'Y'"
        End Select
        Try

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsql)

            If oRss.RecordCount > 0 Then
                GetCuenta_v2007 = oRss.Fields.Item("A").Value
            Else
                GetCuenta_v2007 = " "
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message + "   GetCuenta_v2007 ")
            GetCuenta_v2007 = " "
        End Try

        Consultas.LiberarObjetos(oRss)

    End Function

    ''' <summary>
    ''' Lowest or highest FormatCode over all of OACT, with no filter and, unlike GetCuenta_v2007,
    ''' no IFNULL. Returns " " on error.
    ''' </summary>
    Public Function GetCuenta_libromayor(ByVal condicion As String) As String
        Dim strsql As String
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Select Case condicion
            Case "ctamayor"
                strsql = "SELECT MAX(""FormatCode"") AS ""FormatCode"" FROM """ & Generales.BaseHANA & """.""OACT"" "

            Case "ctamenor"
                strsql = "SELECT MIN(""FormatCode"") AS ""FormatCode"" FROM """ & Generales.BaseHANA & """.""OACT"" "
        End Select
        Try

            oRss.DoQuery(strsql)
            If oRss.RecordCount > 0 Then
                GetCuenta_libromayor = oRss.Fields.Item("FormatCode").Value
            Else
                GetCuenta_libromayor = " "
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message + "   GetCuenta_libromayor ")
            GetCuenta_libromayor = " "
        End Try
        Consultas.LiberarObjetos(oRss)
    End Function

    Public Function GetOCRD(ByVal Codigo As String) As DataTable
    End Function

    Public Function UpdateOcrd(ByVal txtcode As String, ByVal txname As Integer) As Integer
    End Function

    Public Function InsertOcrd(ByVal txtcode As String, ByVal txtname As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns the AcctName for an account code, or " " when the account is not found or the query
    ''' fails.
    ''' </summary>
    Public Function GetNombreCuenta(ByVal AcctCode As String) As String
        Dim strsql As String
        ' Codes beginning with "_SY" are looked up by AcctCode; anything else is looked up by
        ' FormatCode.
        If Mid(AcctCode, 1, 3) = "_SY" Then
            strsql = "SELECT ""AcctName"" FROM """ & Generales.BaseHANA & """.""OACT"" WHERE ""AcctCode"" = '" & Replace(AcctCode, "'", "''") & "'"
        Else
            strsql = "SELECT ""AcctName"" FROM """ & Generales.BaseHANA & """.""OACT"" WHERE ""FormatCode"" = '" & Replace(AcctCode, "'", "''") & "'"
        End If

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strsql)

            If oRss.RecordCount > 0 Then
                GetNombreCuenta = oRss.Fields.Item("AcctName").Value
            Else
                GetNombreCuenta = " "
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message + "   GetNombreCuenta ")
            GetNombreCuenta = " "
        End Try

        Consultas.LiberarObjetos(oRss)

    End Function

    ''' <summary>
    ''' Same lookup as GetCuenta: from AcctCode to FormatCode, returning " " when the code is
    ''' missing or the query fails.
    ''' </summary>
    Public Function GetCuenta_Codigo(ByVal AcctCode As String) As String
        Dim strsql As String
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        strsql = "SELECT ""FormatCode"" FROM """ & Generales.BaseHANA & """.""OACT"" WHERE ""AcctCode"" = '" & Replace(AcctCode, "'", "''") & "'"
        Try

            oRss.DoQuery(strsql)

            If oRss.RecordCount > 0 Then
                GetCuenta_Codigo = oRss.Fields.Item("FormatCode").Value
            Else
                GetCuenta_Codigo = " "
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message + "   GetCuenta_Codigo ")
            GetCuenta_Codigo = " "
        End Try
        Consultas.LiberarObjetos(oRss)
    End Function

#End Region
End Class
