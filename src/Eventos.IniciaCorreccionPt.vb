' Runs a monetary cost correction of finished products for the year typed on form "frmcorpt",
' writes run statistics to a timestamped log file and opens that file in Notepad. After checking
' that the year has not already been processed, it builds an in-memory table with one row per item
' code. That table is seeded with zero-stock products, then filled by exploding the first
' production order of each product in stock into its components, so historic and corrected cost
' roll up into the parent. Each accumulated row is then written to @ZCIN1 per warehouse, finished
' products without orders are corrected, and a final quantity-zero update runs. Every database
' call is wrapped the same way: a ProcesaStatusParalelo thread is started, the shared fields
' threadADO_FormUID and bProcessADOActive are set, and the flag is cleared and the thread aborted
' when the call returns.
Imports System.IO
Imports System.Threading

Partial Public Class Eventos

#Region "Funciones Publicas"

#Region "frmCorrectivo Monetario"
    ''' <summary>
    ''' Runs the whole correction synchronously on the UI thread. It reads the year from "txtano"
    ''' and writes progress to "txtmsj" on the fixed form "frmcorpt". Every path that returns gives
    ''' 0. Exceptions from CInt at 86 or the rethrow at 228 propagate to the caller.
    ''' </summary>
    Private Function Inicia_correccion_Pt(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer

        ' Log writer opened at 74. It receives the accumulated xmsg text once, at 201 or 531, and
        ' is closed right after.
        Dim stPd As System.IO.StreamWriter
        Dim Itm_padre As String
        Dim ctrl_error_insert As Integer
        ' Accumulator keyed by U_ItemCode. U_costo and U_costo_c collect historic and corrected
        ' cost, U_Qty and U_Qty_cmpl hold quantities, and U_orden_op holds the production order
        ' number.
        Dim Dt_PT_corr As DataTable
        Dim DTt_valida_cierre As DataTable
        Dim nano As Integer
        Dim lerror As Boolean
        Dim main_curncy As String = ""
        Dim str_main_curncy As String = ""
        ' The main currency goes only to the factor validation at 104.
        main_curncy = gral_MainCurncy
        str_main_curncy = main_curncy
        ' Costing is per warehouse when gral_pricesys is "Y". The shared field CostoPorBodega is
        ' passed to the two product queries at 154 and 189.
        If gral_pricesys = "Y" Then
            CostoPorBodega = True
        Else
            CostoPorBodega = False
        End If

        Dim oFrm As SAPbouiCOM.Form
        Dim anoproceso As SAPbouiCOM.EditText
        Dim anodefin As Integer
        Dim lstr_hour_ini As String
        Dim cont_items_entrada As Long
        Dim lMsjeTxt As SAPbouiCOM.Item
        Dim lMsje As SAPbouiCOM.EditText
        Dim W_tipo_costo As String
        Dim rowitm As DataRow
        Dim Dt_PT As DataTable
        Dim Dt_Aux As DataTable
        Dim detProd As DataTable
        Dim Db_aux_PT As DataTable
        Dim colIndex As DataColumn
        Dim pk_aux() As DataColumn
        Dim cont1 As Integer
        Dim cont2 As Integer
        Dim cont3 As Integer
        Dim cont4 As Integer
        Dim cont As Integer
        Dim ItemCode As String
        Dim N_Rcp_No As String
        Dim outputQty As Decimal
        Dim DocEntry As Integer
        Dim movto As Integer
        Dim DocEntryMov As Integer
        Dim costo_comp As Decimal
        Dim costo_c As Decimal
        Dim str_itm_code As String
        Dim Itm_hijo As String
        Dim WhsCodeEnt As String
        Dim BaseQty As Decimal
        Dim OrdProd_Qty As Decimal
        Dim str_qty As String
        Dim cost_dif As Decimal
        Dim costo_f As Decimal
        Dim CostTotal As Decimal
        Dim filtro As String
        Dim bNoPres As Boolean

        ' Date and time are joined zero-padded; for example 5 March 2026 at 9:05:07.042 gives
        ' "20260305090507042". The same string is used in the path at the end.
        lstr_hour_ini = Date.Now.ToString("yyyyMMddHHmmssfff")

        Try
            ' The second argument, False, makes the writer overwrite an existing file of the same
            ' name instead of appending to it. If the file cannot be opened, the error is shown
            ' and the function leaves with its default value 0, before the form is read.
            stPd = New StreamWriter(StrPathBit & "Bit_pt" & lstr_hour_ini & ".txt", False)
        Catch ex As Exception
            App.MessageBox(ex.Message())
            If stPd IsNot Nothing Then stPd.Close()
            Exit Function
        End Try

        ' A multiline TextBox serves as a text buffer; its Text is what ends up in the log file.
        Dim xmsg As New System.Windows.Forms.TextBox
        xmsg.Multiline = True

        oFrm = App.Forms.Item("frmcorpt")
        anoproceso = oFrm.Items.Item("txtano").Specific
        ' Empty or non-numeric year text makes CInt throw outside any Try, which ends the run.
        anodefin = CInt(anoproceso.String)
        lMsjeTxt = oFrm.Items.Item("txtmsj")
        lMsje = lMsjeTxt.Specific
        nano = anodefin
        ' Any returned row means the correction for this year is already recorded. In that case
        ' only the warning at 97 is shown and no phase runs.
        DTt_valida_cierre = OBJSCORE.GetZCIN1_valida_cierre(anodefin)
        If DTt_valida_cierre.Rows.Count <> 0 Then
            lerror = True
        Else
            lerror = False
        End If
        If lerror = True Then
            System.Windows.Forms.MessageBox.Show("Proceso correccion actualizado para año seleccionado", "Proceso Correc. Materias Primas", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
        Else
            xmsg.Text = ""
            xmsg.Text = "Estadísticas del Proceso : " & vbCrLf & vbCrLf
            xmsg.Text = xmsg.Text & "Año de Proceso : " & nano & vbCrLf
            xmsg.Text = xmsg.Text & "Validando factores de Correción por Moneda : " & vbCrLf & vbCrLf
            ' DoEvents pumps pending window messages so the client can repaint during the long
            ' run.
            System.Windows.Forms.Application.DoEvents()
            ' Factor validation receives the year, the main currency and the log buffer; the
            ' phases below run whatever it returns.
            lerror = Valida_factores_zcin1(anodefin, main_curncy, xmsg)

            cont_items_entrada = 0
            Dt_PT = New DataTable
            Dt_Aux = New DataTable
            detProd = New DataTable
            Db_aux_PT = New DataTable

            Dt_PT_corr = New DataTable("PT")

            colIndex = New DataColumn()

            ReDim pk_aux(0)
            colIndex = Dt_PT_corr.Columns.Add("U_ItemCode", GetType(System.String))
            Dt_PT_corr.Columns.Add("U_costo", GetType(System.Decimal))
            Dt_PT_corr.Columns.Add("U_costot", GetType(System.Decimal))
            Dt_PT_corr.Columns.Add("U_Qty", GetType(System.Decimal))
            Dt_PT_corr.Columns.Add("U_costo_c", GetType(System.Decimal))
            Dt_PT_corr.Columns.Add("U_costot_c", GetType(System.Decimal))
            Dt_PT_corr.Columns.Add("U_orden_op", GetType(System.Int32))
            Dt_PT_corr.Columns.Add("U_Qty_cmpl", GetType(System.Decimal))
            Dt_PT_corr.Columns.Add("U_Origen", GetType(System.String))
            ' The unique constraint and primary key on U_ItemCode let Rows.Find look items up by
            ' code. Rows.Add with a code already present throws ConstraintException, so each item
            ' occupies exactly one row.
            Dt_PT_corr.Constraints.Add("clave", colIndex, True)
            pk_aux(0) = Dt_PT_corr.Columns("U_ItemCode")
            Dt_PT_corr.PrimaryKey = pk_aux
            Dt_PT_corr.AcceptChanges()


            xmsg.Text = xmsg.Text & "Creando Tabla análisis Recursiva" & vbCrLf
            xmsg.ScrollToCaret()

            System.Windows.Forms.Application.DoEvents()

            cont1 = 0
            cont3 = 0
            cont4 = 0
            cont2 = 0
            cont = 0
            ItemCode = ""
            N_Rcp_No = ""
            outputQty = 0
            WhsCodeEnt = ""
            OrdProd_Qty = 0
            ' Discards queued timer messages of the UI API before the long calls; the same call is
            ' repeated after each phase.
            App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
            Try
                ' threadADO_FormUID tells the status thread which form to use, and
                ' bProcessADOActive stays True while the query runs. If the query throws, the flag
                ' is cleared and the error swallowed, so Dt_PT keeps its previous content, here
                ' the empty table from 107.
                threadADO_FormUID = "frmcorpt"
                bProcessADOActive = True
                ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                ProcessADOThread.Start()
                Dt_PT = OBJSCORE.GetZCIN1_P_EN_CERO(CostoPorBodega) 'obtiene productos sin stock con movimiento en rango
                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch ex As Exception
                End Try
            Catch ex As Exception
                bProcessADOActive = False
            End Try
            ' Waits one second after the status thread is stopped, then clears timer messages
            ' again.
            Thread.Sleep(1000)
            App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)

            If Dt_PT.Rows.Count <> 0 Then
                For cont1 = 0 To Dt_PT.Rows.Count - 1
                    Try
                        ' Each zero-stock product is seeded with its price as both historic and
                        ' corrected cost, quantity 1, order 0 and origin "P". A repeated item code
                        ' breaks the key and is logged at 175 instead of being added.
                        Itm_padre = Dt_PT.Rows(cont1).Item("ItemCode") 'Obtiene el item
                        costo_comp = Dt_PT.Rows(cont1).Item("Price")
                        lMsje.String = "Actual. stock en cero, Espere..." & cont1
                        'Se inserta item
                        Dt_PT_corr.Rows.Add(Itm_padre, costo_comp, costo_comp, 1, costo_comp, costo_comp, 0, 0, "P")
                    Catch ex As Exception
                        xmsg.Text = xmsg.Text & " GetZCIN1_P_EN_CERO , Error en items : " & Itm_padre & vbCrLf
                    End Try
                Next cont1
            End If
            ' Frees the phase 1 data before the next query.
            Dt_PT.Clear()
            Db_aux_PT.Clear()
            System.GC.Collect()

            Try
                threadADO_FormUID = "frmcorpt"
                bProcessADOActive = True
                ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                ProcessADOThread.Start()
                Dt_Aux = OBJSCORE.GetZCIN1_P_CON_STOCK(CostoPorBodega) 'obtiene productos con stock
                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch ex As Exception
                End Try
            Catch ex As Exception
                bProcessADOActive = False
            End Try
            ' With no products in stock, the run ends here. All remaining phases are skipped;
            ' the log gets what was gathered so far.
            If Dt_Aux.Rows.Count = 0 Then
                stPd.WriteLine(xmsg.Text)
                stPd.Close()
                Return 0
            Else
                ' Phase 2 walks the products in stock, one production order explosion per product.
                For cont2 = 0 To Dt_Aux.Rows.Count - 1
                    ItemCode = Dt_Aux.Rows(cont2).Item("ItemCode") 'Obtiene el item
                    lMsje.String = "Corrigiendo Prod. Terminados...... " & cont2
                    cont = 0

                    ' Pauses six seconds every 500 rows, at cont2 = 500, 1000 and so on. Row 0 is
                    ' excluded by the cont2 > 1 test.
                    If (cont2 Mod 500 = 0) And cont2 > 1 Then
                        System.Threading.Thread.Sleep(6000)
                        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                    End If
                    Try
                        threadADO_FormUID = "frmcorpt"
                        bProcessADOActive = True
                        ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                        ProcessADOThread.SetApartmentState(ApartmentState.STA)
                        ProcessADOThread.Start()
                        ' Called here with cont = 0; phase 3 calls it with 1. Only the first
                        ' returned row is used.
                        Dt_PT = OBJSCORE.GetOrdProd(nano, cont, ItemCode) 'obtiene ordenes de producción con stock
                        bProcessADOActive = False
                        Try
                            ProcessADOThread.Abort()
                        Catch exx As Exception
                        End Try
                    Catch ex As Exception
                        bProcessADOActive = False
                        ' Unlike the other wrappers, a failure here is rethrown with its message
                        ' only, leaving the function and ending the run.
                        Throw New Exception(ex.Message.ToString)
                    End Try

                    ' A product with no order in the year gets no explosion. cont_items_entrada
                    ' only counts parents and components.
                    If Dt_PT.Rows.Count <> 0 Then
                        cont_items_entrada = cont_items_entrada + 1

                        Itm_padre = ItemCode
                        ' Quantity, DocEntry and DocNum come from the first order row only.
                        outputQty = Dt_PT.Rows(0).Item("CmpltQty")

                        OrdProd_Qty = 0
                        DocEntry = Dt_PT.Rows(0).Item("DocEntry")
                        movto = Dt_PT.Rows(0).Item("DocNum")
                        rowitm = Dt_PT_corr.Rows.Find(Itm_padre)


                        ' The shared field costo acts as a flag. It is 0 when the parent was just
                        ' added with zero costs, so its components are exploded. It is 1 when the
                        ' item was already present, for example seeded in phase 1, and then it is
                        ' skipped.
                        If rowitm Is Nothing Then
                            Dt_PT_corr.Rows.Add(Itm_padre, 0, 0, outputQty, 0, 0, movto, outputQty, "P")
                            costo = 0
                        Else
                            costo = 1
                        End If
                        If (costo = 0) Then
                            Try
                                threadADO_FormUID = "frmcorpt"
                                bProcessADOActive = True
                                ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                ProcessADOThread.Start()
                                ' Component lines of that order for the process year.
                                detProd = OBJSCORE.GetdetProd(DocEntry, anodefin) 'obtiene los detalles de las ordenes de producción con stock
                                bProcessADOActive = False
                                Try
                                    ProcessADOThread.Abort()
                                Catch exx As Exception
                                End Try
                            Catch ex As Exception
                                bProcessADOActive = False
                            End Try
                            If detProd.Rows.Count <> 0 Then
                                cont_items_entrada = cont_items_entrada + (detProd.Rows.Count)
                                For cont3 = 0 To detProd.Rows.Count - 1
                                    ' str_itm_code is the parent being costed; Itm_hijo is the
                                    ' component on this line.
                                    str_itm_code = ItemCode
                                    Itm_hijo = detProd.Rows(cont3).Item("ItemCode")
                                    WhsCodeEnt = detProd.Rows(cont3).Item("wareHouse")
                                    OrdProd_Qty = detProd.Rows(cont3).Item("IssuedQty")
                                    BaseQty = detProd.Rows(cont3).Item("BaseQty")
                                    'verificar existencia del item que siendo producción esta en cero
                                    'al final del periodo antes de la fecha de cierre.
                                    If (detProd.Rows(cont3).Item("U_Origin") <> "P") Or (detProd.Rows(cont3).Item("U_Origin") = "P" And detProd.Rows(cont3).Item("OnHand") = 0) Then
                                        rowitm = Dt_PT_corr.Rows.Find(str_itm_code)
                                        If rowitm Is Nothing Then
                                            costo_comp = detProd.Rows(cont3).Item("Costo") * BaseQty
                                            costo_c = detProd.Rows(cont3).Item("Costo_corr") * BaseQty
                                            Dt_PT_corr.Rows.Add(str_itm_code, costo_comp, 0, outputQty, costo_c, 0, movto, outputQty, "P")

                                        Else
                                            costo_comp = detProd.Rows(cont3).Item("Costo") * BaseQty
                                            costo_c = detProd.Rows(cont3).Item("Costo_corr") * BaseQty
                                            rowitm = Dt_PT_corr.Rows.Find(str_itm_code)
                                            If rowitm Is Nothing Then
                                                Dt_PT_corr.Rows.Add(str_itm_code, costo_comp, 0, outputQty, costo_c, 0, movto, outputQty, "P")
                                            Else
                                                rowitm.Item("U_costo") += costo_comp
                                                rowitm.Item("U_costo_c") += costo_c
                                            End If
                                        End If
                                    Else
                                        ' A produced component with stock contributes its own
                                        ' accumulated row, which is built first when absent.
                                        rowitm = Dt_PT_corr.Rows.Find(Itm_hijo)
                                        If rowitm Is Nothing Then

                                            Try
                                                threadADO_FormUID = "frmcorpt"
                                                bProcessADOActive = True
                                                ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                                                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                                ProcessADOThread.Start()
                                                ' actualiza_pt gets the component, issued and base
                                                ' quantity, order entry, warehouse, year and the
                                                ' accumulator; rowitm is Nothing at this call.
                                                Call actualiza_pt(Itm_hijo, OrdProd_Qty, BaseQty, DocEntry,
                                                                    rowitm, Dt_PT_corr, WhsCodeEnt, nano)
                                                bProcessADOActive = False
                                                Try
                                                    ProcessADOThread.Abort()
                                                Catch ex As Exception
                                                End Try
                                            Catch ex As Exception
                                                bProcessADOActive = False
                                            End Try

                                            ' Looks the component up again after the call. If it
                                            ' is still absent, it is added with its detProd unit
                                            ' cost and issued quantity, so 322 always has a row to
                                            ' read.
                                            rowitm = Dt_PT_corr.Rows.Find(Itm_hijo)
                                            If rowitm Is Nothing Then
                                                costo_comp = detProd.Rows(cont3).Item("Costo")
                                                costo_c = detProd.Rows(cont3).Item("Costo_corr")
                                                Dt_PT_corr.Rows.Add(Itm_hijo, costo_comp, 0, OrdProd_Qty, costo_c, 0, 0, OrdProd_Qty, "P")
                                                rowitm = Dt_PT_corr.Rows.Find(Itm_hijo)
                                            End If
                                        End If
                                        ' Roll-up: the component's accumulated cost times BaseQty.
                                        ' For example, a component U_costo of 20 with BaseQty 3
                                        ' adds 60 to the parent.
                                        costo_comp = rowitm.Item("U_costo") * BaseQty
                                        costo_c = rowitm.Item("U_costo_c") * BaseQty
                                        'se inserta en la tabla.
                                        rowitm = Dt_PT_corr.Rows.Find(str_itm_code)
                                        If rowitm Is Nothing Then
                                            Dt_PT_corr.Rows.Add(str_itm_code, costo_comp, 0, OrdProd_Qty, costo_c, 0, 0, OrdProd_Qty, "P")
                                        Else
                                            rowitm.Item("U_costo") += costo_comp
                                            rowitm.Item("U_costo_c") += costo_c
                                        End If
                                    End If

                                Next cont3
                            End If
                        End If
                    End If
                Next cont2
                Dt_PT.Clear()

                Thread.Sleep(1000)
                App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                ' Reports how many items the accumulator holds before they are written out.
                xmsg.Text = xmsg.Text & "Procesando (" & Dt_PT_corr.Rows.Count & ") Items de tabla recursiva." & vbCrLf
                xmsg.ScrollToCaret()
                System.Windows.Forms.Application.DoEvents()
                cont1 = Dt_PT_corr.Rows.Count
                ' str_qty becomes "0", so CInt(str_qty) passes quantity 0 to UpdateZCIN1_PT at
                ' 422.
                str_qty = 0
                If Dt_PT_corr.Rows.Count <> 0 Then
                    ' Phase 3 writes each accumulated item to @ZCIN1, one update per warehouse row
                    ' returned for it.
                    For cont1 = 0 To Dt_PT_corr.Rows.Count - 1

                        lMsje.String = "Corrig. Prod. Terminados.....favor espere " & cont1
                        ItemCode = Dt_PT_corr.Rows(cont1).Item("U_ItemCode")
                        costo = Dt_PT_corr.Rows(cont1).Item("U_costo")

                        ' Math.Round uses banker's rounding by default: 2.5 gives 2 and 3.5 gives
                        ' 4.
                        OrdProd_Qty = Math.Round(Dt_PT_corr.Rows(cont1).Item("U_Qty"))

                        ' The accumulated corrected cost of the row is used as the unit cost at
                        ' 413.
                        costo_unit_c = Dt_PT_corr.Rows(cont1).Item("U_costo_c")

                        ' A DBNull order number is replaced by 0 in the table first, because
                        ' assigning DBNull to the Integer movto would throw.
                        bNoPres = IsDBNull(Dt_PT_corr.Rows(cont1).Item("U_orden_op"))
                        If bNoPres = True Then
                            Dt_PT_corr.Rows(cont1).Item("U_orden_op") = 0
                        End If
                        movto = Dt_PT_corr.Rows(cont1).Item("U_orden_op")
                        cont = 1

                        Try
                            threadADO_FormUID = "frmcorpt"
                            bProcessADOActive = True
                            ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                            ProcessADOThread.SetApartmentState(ApartmentState.STA)
                            ProcessADOThread.Start()
                            ' The DocEntry of the first returned order becomes DocEntryMov; with
                            ' no order it stays 0 from 382.
                            Db_aux_PT = OBJSCORE.GetOrdProd(nano, cont, ItemCode) 'obtiene ordenes de producción con stock
                            bProcessADOActive = False
                            Try
                                ProcessADOThread.Abort()
                            Catch ex As Exception
                            End Try
                        Catch ex As Exception
                            bProcessADOActive = False
                        End Try

                        DocEntryMov = 0
                        If Db_aux_PT.Rows.Count <> 0 Then
                            DocEntryMov = Db_aux_PT.Rows(0).Item("DocEntry")
                        End If
                        WhsCodeEnt = ""

                        Try
                            threadADO_FormUID = "frmcorpt"
                            bProcessADOActive = True
                            ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                            ProcessADOThread.SetApartmentState(ApartmentState.STA)
                            ProcessADOThread.Start()
                            ' WhsCodeEnt is empty when passed; each returned row carries its own
                            ' warehouse in U_Wh.
                            Dt_PT = OBJSCORE.GetZCIN1_OITM_PT(ItemCode, WhsCodeEnt, nano)
                            bProcessADOActive = False
                            Try
                                ProcessADOThread.Abort()
                            Catch ex As Exception
                            End Try
                        Catch ex As Exception
                            bProcessADOActive = False
                        End Try

                        If Dt_PT.Rows.Count <> 0 Then
                            cont_items_entrada = cont_items_entrada + (Dt_PT.Rows.Count)
                            For cont4 = 0 To Dt_PT.Rows.Count - 1
                                If ItemCode = "6600243" Then
                                    ItemCode = Replace(ItemCode, "'", "''")
                                End If

                                WhsCodeEnt = Dt_PT.Rows(cont4).Item("U_Wh")
                                ' Example: U_Qty 10 and U_UnitCost 4.2 give costo_tot 42. A
                                ' costo_unit_c of 4.5 gives costo_tot_c 45, so cost_dif is 3.
                                costo_tot = Dt_PT.Rows(cont4).Item("U_Qty") * Dt_PT.Rows(cont4).Item("U_UnitCost")
                                costo_tot_c = costo_unit_c * Dt_PT.Rows(cont4).Item("U_Qty")
                                cost_dif = costo_tot_c - costo_tot
                                W_tipo_costo = "C"
                                Try
                                    threadADO_FormUID = "frmcorpt"
                                    bProcessADOActive = True
                                    ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                                    ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                    ProcessADOThread.Start()
                                    ' ctrl_error_insert sums the values returned by each update;
                                    ' the total is reported at 510 as updated records.
                                    ctrl_error_insert += OBJSCORE.UpdateZCIN1_PT(nano, CInt(str_qty), ItemCode, WhsCodeEnt, costo_unit_c, costo_tot_c, cost_dif, DocEntryMov, W_tipo_costo)
                                    bProcessADOActive = False
                                    Try
                                        ProcessADOThread.Abort()
                                    Catch ex As Exception
                                    End Try
                                Catch ex As Exception
                                    bProcessADOActive = False
                                End Try
                            Next cont4
                        End If
                    Next cont1
                End If
                Thread.Sleep(1000)
                App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                ' Text is replaced here rather than appended, so the log written at 531 starts
                ' from this count.
                xmsg.Text = "(" & ctrl_error_insert & ") tabla recursiva" & vbCrLf
                If Dt_PT_corr.Rows.Count <> 0 Then
                    ' A second pass loads each row's values into costo, costo_unit_c, costo_tot_c
                    ' and locals, and again sets a DBNull U_orden_op to 0; no query runs in it.
                    For cont1 = 0 To Dt_PT_corr.Rows.Count - 1
                        ItemCode = Dt_PT_corr.Rows(cont1).Item("U_ItemCode")
                        costo = Dt_PT_corr.Rows(cont1).Item("U_costo")
                        CostTotal = Dt_PT_corr.Rows(cont1).Item("U_costot")
                        OrdProd_Qty = Math.Round(Dt_PT_corr.Rows(cont1).Item("U_Qty"))
                        costo_unit_c = Dt_PT_corr.Rows(cont1).Item("U_costo_c")
                        costo_tot_c = Dt_PT_corr.Rows(cont1).Item("U_costot_c")
                        bNoPres = IsDBNull(Dt_PT_corr.Rows(cont1).Item("U_orden_op"))
                        If bNoPres = True Then
                            Dt_PT_corr.Rows(cont1).Item("U_orden_op") = 0
                        End If
                        movto = Dt_PT_corr.Rows(cont1).Item("U_orden_op")
                        costo_f = Math.Round(Dt_PT_corr.Rows(cont1).Item("U_Qty_cmpl"))

                    Next cont1

                End If

                filtro = ""
                ' Both branches build the same condition. HANA needs quoted identifiers, written
                ' as doubled quotes inside the VB string.
                Select Case Generales.Motor
                    Case "SQL"
                        ' Selects the year's @ZCIN1 rows with origin "P", U_N_Rcp_No 0 and
                        ' positive U_Qty, which the log reports as items without orders.
                        filtro = "U_Year = " & nano & " AND U_origin = '" & "P" & "'" & " AND U_N_Rcp_No = " & 0 & _
                            " And U_Qty > 0 "
                    Case "HANA"
                        filtro = """U_Year"" = " & nano & " AND ""U_Origin"" = '" & "P" & "'" & " AND ""U_N_Rcp_No"" = " & 0 & _
                            " And ""U_Qty"" > 0 "
                End Select
                ' Dt_PT is cleared before reuse. If GetZCIN1 throws, it stays empty and the loop
                ' at 485 does not run.
                Dt_PT.Clear()

                Try
                    threadADO_FormUID = "frmcorpt"
                    bProcessADOActive = True
                    ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                    ProcessADOThread.SetApartmentState(ApartmentState.STA)
                    ProcessADOThread.Start()
                    Dt_PT = OBJSCORE.GetZCIN1(filtro)
                    bProcessADOActive = False
                    Try
                        ProcessADOThread.Abort()
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    bProcessADOActive = False
                End Try
                If Dt_PT.Rows.Count <> 0 Then
                    xmsg.Text = xmsg.Text & "(" & Dt_PT.Rows.Count & ") items sin Ordenes en Periodo" & vbCrLf
                    For cont1 = 0 To Dt_PT.Rows.Count - 1
                        lMsje.String = "Actual. Prod. Terminados sin ordenes, Espere..."
                        Try
                            threadADO_FormUID = "frmcorpt"
                            bProcessADOActive = True
                            ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                            ProcessADOThread.SetApartmentState(ApartmentState.STA)
                            ProcessADOThread.Start()
                            ' Gets the whole table plus the row index, 30 June of the process year
                            ' and 31 December of the previous year; its result is added to the
                            ' update count.
                            ctrl_error_insert += Corrige_Productos_Terminados(Dt_PT, cont1, DateSerial(nano, 6, 30), DateSerial(nano - 1, 12, 31), "P", OBJSCORE, nano)
                            bProcessADOActive = False
                            Try
                                ProcessADOThread.Abort()
                            Catch ex As Exception
                            End Try
                        Catch ex As Exception
                            bProcessADOActive = False
                        End Try
                    Next cont1
                End If
                Dt_PT.Clear()
                Db_aux_PT.Clear()
                System.GC.Collect()

                Thread.Sleep(1000)
                App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                xmsg.Text = xmsg.Text & "(" & ctrl_error_insert & ") Registros Actualizados en tabla de Corrección Monetaria @ZCIN1" & vbCrLf
                xmsg.ScrollToCaret()
                Dim ctrl_ref_mm1 As Integer
                Try
                    threadADO_FormUID = "frmcorpt"
                    bProcessADOActive = True
                    ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                    ProcessADOThread.SetApartmentState(ApartmentState.STA)
                    ProcessADOThread.Start()
                    ' Runs once, after all per-row corrections for the year.
                    ctrl_ref_mm1 = OBJSCORE.UpdateZCIN1_PT_qty_cero(nano)
                    bProcessADOActive = False
                    Try
                        ProcessADOThread.Abort()
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    bProcessADOActive = False
                End Try
                Thread.Sleep(1000)
                App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                System.Windows.Forms.Application.DoEvents()
                ' The log is written once here, then opened maximized with focus in Notepad, using
                ' the same path built at 74.
                stPd.WriteLine(xmsg.Text)
                stPd.Close()
                Shell("Notepad.exe " & StrPathBit & "Bit_pt" & lstr_hour_ini & ".txt", vbMaximizedFocus)
                xmsg.SelectionStart = xmsg.Text.Length
                xmsg.ScrollToCaret()
                System.Windows.Forms.Application.DoEvents()
                ' Releases the accumulator and forces a collection after the run.
                Dt_PT_corr.Clear()
                System.GC.Collect()
            End If
        End If

        Return 0
    End Function


#End Region

#End Region

End Class
