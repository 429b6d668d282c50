' Keeps per-item yearly cost records up to date and checks inventory balances, all through
' OBJSCORE calls. actualiza_zcin1 reads the stored record for an item, warehouse and year. It then
' picks a unit cost from the document rows, classifies the line as national ("N"), imported ("I")
' or mixed ("M"), and writes it with UpdateZCIN1_COM. Valida_stock lists items with balance
' problems and resets each item's status. While each of its data calls runs, a background STA
' thread runs ProcesaStatusParalelo. actualiza_zcin1_costo_importado derives an average imported
' cost and writes it with UpdateZCIN1_Imp. The shared counters NACIONALES, IMPORTADAS and MIXTOS
' grow across calls.
Partial Public Class Eventos

    ''' <summary>
    ''' Reads only row 0 of dtt (dates, item, users, quantities) and row k of dtt20 (costs,
    ''' currency, type). A blank Tipo in dtt20 is overwritten with "N", so the caller's table
    ''' changes.
    ''' </summary>
    Public Function actualiza_zcin1(ByVal dtt20 As Object, ByVal dtt As Object, ByVal i As Object, ByVal k As Object, ByVal fecha_semestre_1 As Object, ByRef txtbitacora As Object,
                                    ByVal moneda_local As Object, ByVal bodega_zcin1 As Object, ByVal fecha_69 As Object, ByVal TransType As Object)
        Dim res As Integer = 0
        Dim conteo_registros As Long
        Dim Fecha_doc, ItemCode, moneda_zcin1 As String
        Dim anno As Integer
        Dim bodega As String
        Dim Tipo As String
        Dim precio_zcin1 As Double
        Dim StockPrice As Double
        Dim StockSum_dohem As Double
        Dim status_zcln1 As String
        Dim InQty_zcin1 As Double
        Dim actualiza As Boolean
        Dim valor_dolar As Double
        Dim origin_zcin1, F_U_Fecha_69, v_F_U_Fecha_69 As String
        Dim Docdate_zcin1 As Date
        Dim U_User_69, U_User_13, U_User_20 As Integer
        Dim Sem_zcin1 As Integer
        Dim es_nacional As Boolean
        Dim tregistros As System.Data.DataTable

        Fecha_doc = OBJSCORE.Getfecha(dtt.Rows(0).Item("DocDate"))

        anno = Year(dtt.Rows(0).Item("DocDate"))

        ItemCode = dtt.Rows(0).Item("ItemCode")

        ' Doubling single quotes escapes them for a SQL string literal, and ItemCode keeps this
        ' escaped form in every later call and in the log text.
        ItemCode = Replace(ItemCode, "'", "''")

        conteo_registros = 0

        ' With CostoPorBodega off, an empty warehouse code goes to both the lookup and the update
        ' instead of bodega_zcin1.
        If CostoPorBodega = False Then
            bodega = ""
        Else
            bodega = bodega_zcin1
        End If

        txtbitacora.Multiline = True
        tregistros = OBJSCORE.Getzcin1_record(ItemCode, bodega, anno)

        ' With no stored record for the item, year and warehouse, nothing is written and nothing
        ' is logged.
        If tregistros.Rows.Count <> 0 Then
            Try

                If tregistros.Rows(0).Item("U_Origin").ToString() = "P" Then 'si el articulo es pintura no lo procesa'
                    Exit Function
                End If

                moneda_zcin1 = dtt20.Rows(k).Item("Currency")
                precio_zcin1 = tregistros.Rows(0).Item("U_N_UniCst")

                origin_zcin1 = tregistros.Rows(0).Item("U_Origin")
                F_U_Fecha_69 = fecha_69
                ' fecha_69 replaces the document date, so it is the date written and the one
                ' tested against the semester boundary.
                Fecha_doc = F_U_Fecha_69
                status_zcln1 = "L"

                Docdate_zcin1 = dtt.Rows(0).Item("DocDate")
                F_U_Fecha_69 = fecha_69
                U_User_69 = dtt.Rows(0).Item("CreatedBy")
                U_User_13 = dtt.Rows(0).Item("CreatedBy")
                U_User_20 = dtt.Rows(0).Item("Base_Ref")
                v_F_U_Fecha_69 = Fecha_doc
                StockPrice = 0.0

                ' A stored status is kept only when it is I, M or A; any other value becomes L.
                If (tregistros.Rows(0).Item("U_Status") <> "I" And tregistros.Rows(0).Item("U_Status") <> "M" And tregistros.Rows(0).Item("U_Status") <> "A") Then
                    status_zcln1 = "L"
                Else
                    status_zcln1 = tregistros.Rows(0).Item("U_Status")
                End If

                ' CalcPrice is held here only as the fallback price and is forced to at least 1.
                ' It is replaced by InQty further down.
                InQty_zcin1 = dtt.Rows(0).Item("CalcPrice")

                If InQty_zcin1 = 0 Then
                    InQty_zcin1 = 1
                End If

                ' doc_ipf1 = 0 uses the row's StockPrice, or CalcPrice when that is zero.
                ' Otherwise price_carpeta is divided by the item's purchase factor, e.g. 1000 / 4
                ' = 250.
                If dtt20.Rows(k).Item("doc_ipf1") = 0 Then
                    If dtt20.Rows(k).Item("StockPrice") <> 0 Then
                        StockPrice = dtt20.Rows(k).Item("StockPrice")
                        StockSum_dohem = dtt20.Rows(k).Item("StockSum")
                    Else
                        StockPrice = InQty_zcin1

                        StockSum_dohem = dtt20.Rows(k).Item("StockSum")
                    End If
                Else
                    valor_dolar = OBJSCORE.GetFactorCompra(ItemCode)
                    StockPrice = dtt20.Rows(k).Item("price_carpeta") / valor_dolar
                    StockSum_dohem = dtt20.Rows(k).Item("Costo_monto_total")
                End If

                InQty_zcin1 = dtt.Rows(0).Item("InQty")
                moneda_zcin1 = dtt20.Rows(k).Item("Currency")
                actualiza = True

                ' Dates after fecha_semestre_1 give semester 3. Earlier or equal dates give 2.
                If F_U_Fecha_69 > fecha_semestre_1 Then
                    Sem_zcin1 = 3 'segundo semestre'
                Else
                    Sem_zcin1 = 2 'primer semestre'
                End If

                origin_zcin1 = tregistros.Rows(0).Item("U_Origin").ToString

                es_nacional = dtt20.Rows(k).Item("Tipo").ToString = "N"
                ' A blank Tipo is handled as national and stamped as "N" in dtt20.
                If es_nacional = True Or dtt20.Rows(k).Item("Tipo").ToString = "" Then

                    If dtt20.Rows(k).Item("Tipo").ToString = "" Then
                        dtt20.Rows(k).Item("Tipo") = "N"
                    End If

                    moneda_zcin1 = moneda_local
                    Tipo = "N"
                    origin_zcin1 = "N"

                    ' A national cost is written only when it is higher than the stored
                    ' U_N_UniCst. With a stored 10, a new 12 updates and a new 10 is skipped.
                    If StockPrice > tregistros.Rows(0).Item("U_N_UniCst") Then
                        NACIONALES = NACIONALES + 1

                        actualiza = True
                    Else
                        actualiza = False
                    End If

                    ' A national line becomes mixed when the record already holds a nonzero
                    ' U_F_UntCst.
                    If (tregistros.Rows(0).Item("U_F_UntCst")) <> 0 Then 'si exsite anteriormente'
                        origin_zcin1 = "M"

                    End If

                Else
                    ' Imported lines always reach the update, since actualiza stays True. They
                    ' become mixed when a national cost already exists.
                    Tipo = "I"
                    origin_zcin1 = "I"
                    IMPORTADAS = IMPORTADAS + 1

                    If (tregistros.Rows(0).Item("U_N_UniCst")) <> 0 Then 'si exsite anteriormente'
                        origin_zcin1 = "M"
                    End If

                    If moneda_local = dtt20.Rows(k).Item("Currency") Then

                        If tregistros.Rows(0).Item("U_Status") = "I" Then
                            status_zcln1 = "A"
                        Else
                            status_zcln1 = "M"
                        End If
                    End If
                End If


                If tregistros.Rows(0).Item("U_Status") = "I" And status_zcln1 = "M" Then
                    status_zcln1 = "A"
                End If


                If actualiza = True Then

                    If origin_zcin1 = "M" Then
                        MIXTOS = MIXTOS + 1
                    End If
                    ' Values are rounded to 4 decimals before the Decimal conversion. Mid passes
                    ' only the first character of origin and semester.
                    StockPrice = Math.Round(StockPrice, 4)
                    StockSum_dohem = Math.Round(StockSum_dohem, 4)
                    res = OBJSCORE.UpdateZCIN1_COM(Tipo, anno, ItemCode, bodega, CDec(StockPrice), Mid(origin_zcin1, 1, 1), U_User_13,
                                                   U_User_20, Fecha_doc, moneda_zcin1, CDec(InQty_zcin1),
                                                   CInt(Mid(Sem_zcin1, 1, 1)), status_zcln1, CStr(TransType))

                    conteo_registros = conteo_registros + res
                End If
                tregistros.Clear()


            Catch ex As Exception
                ' On error a message box is shown and a line is appended to the log; the rest of
                ' this item is skipped.
                App.MessageBox(ex.Message)
                System.GC.Collect()
                txtbitacora.Text = txtbitacora.Text & ("ERROR al actualizar tabla CORRECCION" & ItemCode & vbCrLf)
            End Try
        End If

    End Function


    ''' <summary>
    ''' Returns True when items with balance problems were found or when the validation itself
    ''' failed, and False only when the check returns no rows.
    ''' </summary>
    Public Function Valida_stock(ByRef txtbitacora As System.Windows.Forms.TextBox, ano As Integer) As Boolean
        Dim rs As System.Data.DataTable = New System.Data.DataTable

        txtbitacora.Multiline = True

        Dim conta As Integer = 0, res As Integer

        conta = OBJSCORE.update_status_i(ano)

        Dim ONHAND As Decimal = 0
        Dim ONHAND2 As Decimal = 0
        Dim ItemCode_f As String
        Dim Status_f As String

        Try
            ' bProcessADOActive is True only while the data call runs and is cleared on both the
            ' success and the error path.
            threadADO_FormUID = "frmcarpro"
            bProcessADOActive = True
            ProcessADOThread = New System.Threading.Thread(AddressOf Me.ProcesaStatusParalelo)
            ProcessADOThread.SetApartmentState(System.Threading.ApartmentState.STA)
            ProcessADOThread.Start()
            rs = OBJSCORE.Getvalidasaldoinv()
            bProcessADOActive = False
        Catch ex As Exception
            bProcessADOActive = False
            txtbitacora.Text = txtbitacora.Text + "ERROR al validar saldos de inventario: " + ex.Message + vbCrLf
            Return True
        End Try
        If rs Is Nothing Then
            txtbitacora.Text = txtbitacora.Text + "ERROR al validar saldos de inventario" + vbCrLf
            Return True
        End If

        If rs.Rows.Count <> 0 Then
            txtbitacora.Text = txtbitacora.Text + "ARTICULOS CON PROBLEMAS EN SALDO DE INVENTARIO" + vbCrLf
            txtbitacora.Text = txtbitacora.Text + "EJECUTAR PROCESO (RESTABLECER SALDOS DE INVENTARIO) " + vbCrLf
            ' conta is reused as the loop index, so the update_status_i result is overwritten.
            For conta = 0 To rs.Rows.Count - 1

                ItemCode_f = rs.Rows(conta).Item("ItemCode")
                ONHAND = rs.Rows(conta).Item("ONHAND")
                ONHAND2 = rs.Rows(conta).Item("ONHAND2")

                txtbitacora.Text = txtbitacora.Text + "(" + ItemCode_f + ")  Stock Empresa : " + CStr(ONHAND) + " Stock Total Bodegas : " + CStr(ONHAND2) + vbCrLf

                ' Each listed item is sent with an empty status. A failure is swallowed, so the
                ' loop goes on to the next item.
                Status_f = ""
                ItemCode_f = rs.Rows(conta).Item("ItemCode")

                'stock en cero
                Try
                    threadADO_FormUID = "frmcarpro"
                    bProcessADOActive = True
                    ProcessADOThread = New System.Threading.Thread(AddressOf Me.ProcesaStatusParalelo)
                    ProcessADOThread.SetApartmentState(System.Threading.ApartmentState.STA)
                    ProcessADOThread.Start()
                    res = OBJSCORE.update_status_graba_i(ano, Status_f, ItemCode_f)
                    bProcessADOActive = False
                Catch ex As Exception
                    bProcessADOActive = False
                End Try
            Next conta
            Valida_stock = True
        Else
            Valida_stock = False
        End If
    End Function

    ''' <summary>
    ''' Averages the imported cost as (invoiced − received + import costs) / quantity, made
    ''' positive, then divided by the factor when it is nonzero.
    ''' </summary>
    Public Function actualiza_zcin1_costo_importado(ByVal Year As Integer, ItemCode As String, ByVal bodega_zcin1 As String, ByVal dtt20 As System.Data.DataTable, ByVal Docum As Integer, ByVal BaseRef As Integer, ByVal Transtype As Integer, ByVal fecha_1_semestre As String)
        Dim tot_fact As Decimal
        Dim tot_recep As Decimal
        Dim res As Integer

        tot_fact = dtt20.Rows(0).Item("tot_fact")
        tot_recep = dtt20.Rows(0).Item("tot_recep")
        Dim tot_factor As Decimal = dtt20.Rows(0).Item("factor")
        Dim tot_imp As Decimal = dtt20.Rows(0).Item("tot_imp")
        Dim InQty_dohem, pInQty_dohem As Decimal

        InQty_dohem = dtt20.Rows(0).Item("Qty")
        pInQty_dohem = dtt20.Rows(0).Item("Qty_ped")
        ' Quantity falls back to the ordered quantity and then to 1, so the division never sees
        ' zero.
        If InQty_dohem = 0 Then
            InQty_dohem = pInQty_dohem
        End If

        If InQty_dohem = 0 Then InQty_dohem = 1

        Dim prom_costo As Decimal
        ' Example: 1200 − 1000 + 300 = 500, divided by 50 units gives 10, and a factor of 4 gives
        ' 2.5. A result of −10 would become 10.
        prom_costo = tot_fact - tot_recep + tot_imp

        prom_costo = prom_costo / InQty_dohem
        If prom_costo < 0 Then
            prom_costo = prom_costo * -1
        End If

        If tot_factor <> 0 Then
            prom_costo = prom_costo / tot_factor
        End If

        Dim Tipo_Sem As String
        Dim anocomp As String

        ' The semester is set only for transaction type 69, by comparing the Getfecha text with
        ' fecha_1_semestre as strings.
        If Transtype = 69 Then
            anocomp = OBJSCORE.Getfecha(dtt20.Rows(0).Item("DocDate").ToString) 'anno corresp
            If anocomp > fecha_1_semestre Then
                Tipo_Sem = "3"
            Else
                Tipo_Sem = "2"
            End If

        End If
        ' The count returned by UpdateZCIN1_Imp is stored in res but not returned to the caller.
        res = OBJSCORE.UpdateZCIN1_Imp(Year, ItemCode, bodega_zcin1, prom_costo, InQty_dohem, Docum, BaseRef, Tipo_Sem, anocomp, Transtype)

    End Function
End Class
