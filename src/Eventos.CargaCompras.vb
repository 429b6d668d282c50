' Loads one year's purchase data for the "frmcarpro" form. It reads a start date from the form,
' takes the year from it, gets that year's item list from OBJSCORE.GetCompras, then looks up each
' item's rows with Getoinm and hands each matching detail row to actualiza_zcin1. The tipo mode
' ("N" or other) and the document type of the item's first row (20 or 69) decide which of
' GetremPdn1, Getoinm_69, GetremPdn1_69 and verifica_cambios_en_fact_compra supply those detail
' rows. Most OBJSCORE calls are wrapped by the shared fields threadADO_FormUID and
' bProcessADOActive and a ProcesaStatusParalelo thread that starts before the call and is aborted
' after it. Progress goes to the form's txtmsj field, and errors go to a message box and the
' txtbitacora log.
Imports System.Math
Imports System.Data.SqlClient

Partial Public Class Eventos

#Region "funciones"
    ''' <summary>
    ''' Runs the whole load for one mode: tipo "N" adds the national-only date lookup, and any other
    ''' value follows the imported paths. moneda_local is passed unchanged to the queries and to
    ''' actualiza_zcin1, and txtbitacora collects the log lines. A failure while reading the form or
    ''' in GetCompras ends the method at once. A failure inside the item loop stops all remaining
    ''' items, shows the message and logs one error line, so items already handed to actualiza_zcin1
    ''' stay processed.
    ''' </summary>
    Public Sub Carga_compras(ByVal tipo As String, ByVal moneda_local As String, ByRef txtbitacora As TextBox)
        Dim oadshelper As New DataTable
        Dim oadshelper1 As New DataTable
        Dim orecordset As New DataTable
        Dim orecordset1 As New DataTable
        ' Year of the start date; it is passed to every year-scoped query and written into desdem.
        Dim annio As Integer
        Dim i As Long = 0
        Dim j As Long = 0
        Dim n As Long = 0
        ' Step counter raised before each form read, so the first Catch can report how far setup
        ' got.
        Dim k As Short = 0
        Dim account_date As String
        Dim transtype, line_num As Integer
        Dim created_by, ref3, ref2 As Long
        Dim diasminutos As Integer = 20
        Dim xtransid As Integer = 69
        Dim xdoc_date As Date
        Dim remdoc_date2 As String
        Dim dolar_ori_local, par_precj_c As Decimal
        Dim cnta_ext As Long = 0
        Dim frame As Integer = 1
        Dim lotes As String
        Dim result As DialogResult
        Dim ItemCode, TransType_R, cargando_msj, Wh As String
        Dim TotalMultiBoxCount As Long = 0
        k = k + 1

        ' Each log entry ends in vbCrLf and the entries build up in one box, so the box must show
        ' several lines.
        txtbitacora.Multiline = True

        Dim frmlibros As SAPbouiCOM.Form
        ' This lookup sits before the Try, so an error here, such as the form not being open, goes
        ' to the caller and not to the log.
        frmlibros = App.Forms.Item("frmcarpro")
        Dim txtdesde, txtmsj As SAPbouiCOM.EditText
        Dim item_name As SAPbouiCOM.Item
        Dim chktruncar, chkcompras As SAPbouiCOM.CheckBox
        Dim truncar, compras As Boolean
        Dim fechames, desdem As String

        Try
            k = k + 1
            txtdesde = frmlibros.Items.Item("txtdesde").Specific  'Fecha Desde
            k = k + 1
            ' CDate reads the field's text with the current culture's date rules, so the form's
            ' date format must match that culture.
            xdoc_date = CDate(txtdesde.String)

            k = k + 1
            chktruncar = frmlibros.Items.Item("chktruncar").Specific    'checkbox de truncar tablas
            k = k + 1
            truncar = chktruncar.Checked

            k = k + 1
            chkcompras = frmlibros.Items.Item("chkcompras").Specific    'checkbox de solo compras
            k = k + 1
            compras = chkcompras.Checked

            k = k + 1
            item_name = frmlibros.Items.Item("txtmsj")
            k = k + 1
            txtmsj = item_name.Specific
            k = k + 1
            ' The year is characters 4 through 7 of Getfecha's result, so that string must carry a
            ' four-digit year at that position.
            fechames = OBJSCORE.Getfecha(xdoc_date.ToShortDateString())
            annio = Mid(fechames, 4, 4)

            ' Template for a date literal handed to actualiza_zcin1. The Mid assignment overwrites
            ' the four 9s (characters 4 to 7, just after "{d'") with annio, so the literal keeps
            ' its -06-30 month and day in the chosen year.
            desdem = "{d'9999-06-30'}"
            Mid(desdem, 4, 4) = annio

            If CostoPorBodega = False Then
                lotes = ""
            End If

            ' Keeps the raw start-date text and parses it again; both values come from the same
            ' field read above.
            remdoc_date2 = txtdesde.String
            xdoc_date = CDate(txtdesde.String)
            TotalMultiBoxCount = 0
        Catch ex As Exception
            ' k counts the steps reached, so the message shows which screen read failed. The
            ' method then ends without processing.
            App.MessageBox(CStr(k) & " " & ex.Message)
            txtbitacora.Text &= "ERROR al cargar Compras ..." & vbCrLf
            Exit Sub
        End Try

        'Seccion de Compras
        Try
            ' Status pattern used around each slow query: name the form, raise bProcessADOActive,
            ' start ProcesaStatusParalelo on an STA thread, run the query, then lower the flag
            ' before aborting the thread. Lowering the flag in the Catch as well keeps it from
            ' staying raised after a failed query.
            threadADO_FormUID = "frmcarpro"
            bProcessADOActive = True
            ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
            ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
            ProcessADOThread.Start()
            orecordset = OBJSCORE.GetCompras(annio)
            bProcessADOActive = False
            Try
                ' Errors raised by Abort are ignored on purpose; the flag is already lowered, so a
                ' failed abort does not stop the load.
                ProcessADOThread.Abort()
            Catch exAbort As Exception
            End Try
        Catch ex As Exception
            ' After a failed GetCompras, the error is shown and logged, and the method ends.
            bProcessADOActive = False
            App.MessageBox(ex.Message)
            txtbitacora.Text &= "ERROR al cargar Compras ..." & vbCrLf
            Exit Sub
        End Try
        ' GetCompras may return Nothing instead of throwing; that case is logged as a failed load
        ' and nothing more is processed.
        If orecordset Is Nothing Then
            txtbitacora.Text &= "ERROR al cargar Compras ..." & vbCrLf
            Exit Sub
        End If

        ' Only the national mode logs the item count. Both modes choose the progress text that is
        ' shown with the row index for each item.
        If tipo = "N" Then
            txtbitacora.Text &= "(" & orecordset.Rows.Count & ") Productos Cargadas para análisis." & vbCrLf
            cargando_msj = "Cargando compras Nacionales, Espere..."
        Else
            cargando_msj = "Cargando compras Importadas, Espere..."
        End If
        ' Lets the Windows Forms message loop run so the log box repaints before the long loop
        ' starts.
        System.Windows.Forms.Application.DoEvents()

        ' An empty item list skips the loop and goes straight to the final cleanup.
        If orecordset.Rows.Count <> 0 Then
            TotalMultiBoxCount = orecordset.Rows.Count

            Try
                For i = 0 To orecordset.Rows.Count - 1
                    ' The form and its message field are looked up again for each item rather than
                    ' kept from setup.
                    frmlibros = App.Forms.Item("frmcarpro")
                    item_name = frmlibros.Items.Item("txtmsj")
                    txtmsj = item_name.Specific
                    ' The zero-based row index is appended to the text, so the first item shows 0.
                    txtmsj.String = cargando_msj & i

                    ItemCode = orecordset.Rows(i)("U_ItemCode")
                    Wh = orecordset.Rows(i)("U_Wh")
                    ' Single quotes are doubled so the item code can sit inside a SQL string
                    ' literal in the queries below; for example O'Neil becomes O''Neil.
                    ItemCode = Replace(ItemCode, "'", "''")

                    ' Throttle: with And, both tests run, and the pause happens only on multiples
                    ' of 500 above 1. So i = 0 does not pause, but 500 and 1000 do, each waiting 6
                    ' seconds and clearing general messages from the UI. The same check at the end
                    ' of the loop means those rows pause twice.
                    If i Mod 500 = 0 And i > 1 Then
                        System.Threading.Thread.Sleep(6000)
                        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bmt_General, True)
                    End If
                    TransType_R = tipo

                    'Aqui se hace la busqueda de datos Compras
                    Try
                        threadADO_FormUID = "frmcarpro"
                        bProcessADOActive = True
                        ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                        ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                        ProcessADOThread.Start()
                        ' Gets this item's rows for the year. Its first row drives every later
                        ' step for the item.
                        oadshelper = OBJSCORE.Getoinm(CostoPorBodega, annio, ItemCode, TransType_R, moneda_local)
                        bProcessADOActive = False
                        Try
                            ProcessADOThread.Abort()
                        Catch exAbort As Exception
                        End Try
                    Catch ex As Exception
                        bProcessADOActive = False
                        ' The new exception carries only the original message. It escapes the item
                        ' loop to the outer Catch, which ends the whole load.
                        Throw New Exception(ex.Message.ToString())
                    End Try

                    n = oadshelper.Rows.Count
                    If n <> 0 Then
                        '*******************************************************************************************************************
                        ' CHECAR SI EL ITEM SI TENDRA UNA FACTURA DE IMPORTACION
                        '*******************************************************************************************************************
                        If (oadshelper.Rows(0)("Transtype") = 20) Then

                            transtype = oadshelper.Rows(0)("TransType")
                            created_by = oadshelper.Rows(0)("CreatedBy")

                            Try
                                threadADO_FormUID = "frmcarpro"
                                bProcessADOActive = True
                                ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                                ProcessADOThread.Start()
                                par_precj_c = OBJSCORE.GET_RPD1_QTY(ItemCode, transtype, CInt(created_by))
                                bProcessADOActive = False
                                Try
                                    ProcessADOThread.Abort()
                                Catch exAbort As Exception
                                End Try
                            Catch ex As Exception
                                bProcessADOActive = False
                                Throw New Exception(ex.Message.ToString())
                            End Try

                            If (oadshelper.Rows(0)("Inqty") - par_precj_c < 1) Then
                                n = 0
                            End If
                        End If
                    End If

                    ' n is zero both when Getoinm found no rows and when the type-20 check above
                    ' set it to zero.
                    If n <> 0 Then
                        'Solo entra si existe la compra
                        If TransType_R = "N" Then

                            Try
                                threadADO_FormUID = "frmcarpro"
                                bProcessADOActive = True
                                ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                                ProcessADOThread.Start()
                                orecordset1 = OBJSCORE.Getoinm_Fecha_max_nac(CostoPorBodega, annio, ItemCode, TransType_R, moneda_local)
                                bProcessADOActive = False
                                Try
                                    ProcessADOThread.Abort()
                                Catch exAbort As Exception
                                End Try
                            Catch ex As Exception
                                bProcessADOActive = False
                                Throw New Exception(ex.Message.ToString())
                            End Try

                            If orecordset1.Rows.Count <> 0 Then
                                oadshelper.Rows(0)("DocDate") = orecordset1.Rows(0)("DocDate")
                            End If
                        End If

                        ' Every value taken here comes from the first row only; other rows in the
                        ' Getoinm result are not read.
                        transtype = oadshelper.Rows(0)("Transtype")
                        created_by = oadshelper.Rows(0)("CreatedBy")
                        ref2 = oadshelper.Rows(0)("Base_Ref")
                        ' ref3 keeps the first document's CreatedBy value for the type-69 lookups,
                        ' even after created_by is replaced by the Getoinm_69 row.
                        ref3 = created_by

                        ' account_date is the Getfecha string form of the first row's DocDate and
                        ' is passed unchanged to every actualiza_zcin1 call for this item.
                        account_date = OBJSCORE.Getfecha(oadshelper.Rows(0)("DocDate").ToString)
                        line_num = oadshelper.Rows(0)("DocLineNum")
                        ItemCode = oadshelper.Rows(0)("ItemCode")

                        ' The item code was just replaced by the row's own value, so its quotes
                        ' are doubled again.
                        ItemCode = Replace(ItemCode, "'", "''")

                        Try
                            threadADO_FormUID = "frmcarpro"
                            bProcessADOActive = True
                            ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                            ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                            ProcessADOThread.Start()
                            ' Detail rows for the document line identified by created_by, line_num
                            ' and the item. Whether they are found decides between the two large
                            ' branches below.
                            oadshelper1 = OBJSCORE.GetremPdn1(created_by, line_num, ItemCode, CStr(transtype))

                            bProcessADOActive = False
                            Try
                                ProcessADOThread.Abort()
                            Catch exAbort As Exception
                            End Try
                        Catch ex As Exception
                            bProcessADOActive = False
                            Throw New Exception(ex.Message.ToString())
                        End Try

                        ' Branch taken when GetremPdn1 found detail rows: each row goes to
                        ' actualiza_zcin1, then the type-specific follow-ups run.
                        If oadshelper1.Rows.Count <> 0 Then
                            For j = 0 To oadshelper1.Rows.Count - 1
                                Try
                                    threadADO_FormUID = "frmcarpro"
                                    bProcessADOActive = True
                                    ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                    ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                                    ProcessADOThread.Start()
                                    ' Passes the detail table with row index j, the item table
                                    ' with outer index i, the desdem literal, the log box, the
                                    ' currency, the warehouse, account_date and the document type.
                                    actualiza_zcin1(oadshelper1, oadshelper, i, j, desdem, txtbitacora, moneda_local, Wh, account_date, transtype)
                                    bProcessADOActive = False
                                    Try
                                        ProcessADOThread.Abort()
                                    Catch exAbort As Exception
                                    End Try
                                Catch ex As Exception
                                    bProcessADOActive = False
                                    Throw New Exception(ex.Message.ToString())
                                End Try
                            Next j
                            ' The table is emptied before the follow-up lookups reuse the same
                            ' variable.
                            oadshelper1.Clear()

                            ' Imported mode with a type-20 first row: the item's type-69 rows are
                            ' looked up as well and processed in the same way.
                            If transtype = 20 And TransType_R = "I" Then
                                ref3 = created_by
                                '***************************************************************************************************
                                'aqui tomar el caso cuando haya una factura de importación.
                                '***************************************************************************************************
                                Try
                                    threadADO_FormUID = "frmcarpro"
                                    bProcessADOActive = True
                                    ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                    ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                                    ProcessADOThread.Start()
                                    ' This result replaces oadshelper, so the actualiza_zcin1
                                    ' calls below receive the Getoinm_69 table and not the
                                    ' original one.
                                    oadshelper = OBJSCORE.Getoinm_69(CostoPorBodega, annio, ItemCode, TransType_R, moneda_local)
                                    bProcessADOActive = False
                                    Try
                                        ProcessADOThread.Abort()
                                    Catch exAbort As Exception
                                    End Try
                                Catch ex As Exception
                                    bProcessADOActive = False
                                    Throw New Exception(ex.Message.ToString())
                                End Try

                                If oadshelper.Rows.Count <> 0 Then
                                    ' created_by now holds the type-69 document, while ref3 still
                                    ' holds the type-20 one; GetremPdn1_69 receives both.
                                    created_by = oadshelper.Rows(0)("CreatedBy")
                                    ref2 = oadshelper.Rows(0)("Base_Ref")

                                    ' Unlike the other lookups, this call runs without the status
                                    ' thread around it.
                                    oadshelper1 = OBJSCORE.GetremPdn1_69(created_by, line_num, ItemCode, CStr(transtype), ref3)

                                    If oadshelper1.Rows.Count <> 0 Then
                                        For j = 0 To oadshelper1.Rows.Count - 1
                                            Try
                                                threadADO_FormUID = "frmcarpro"
                                                bProcessADOActive = True
                                                ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                                ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                                                ProcessADOThread.Start()
                                                ' transtype is still the first row's value (20)
                                                ' here, even though the rows come from the type-69
                                                ' lookup.
                                                actualiza_zcin1(oadshelper1, oadshelper, i, j, desdem, txtbitacora, moneda_local, Wh, account_date, transtype)
                                                bProcessADOActive = False
                                                Try
                                                    ProcessADOThread.Abort()
                                                Catch exAbort As Exception
                                                End Try
                                            Catch ex As Exception
                                                bProcessADOActive = False
                                                Throw New Exception(ex.Message.ToString())
                                            End Try

                                        Next j
                                        oadshelper1.Clear()
                                    End If

                                End If

                            Else

                                ' Any other combination with detail rows found: only a type-69
                                ' first row gets the verifica_cambios_en_fact_compra pass.
                                oadshelper1.Clear()

                                If transtype = 69 Then

                                    Try
                                        threadADO_FormUID = "frmcarpro"
                                        bProcessADOActive = True
                                        ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                        ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                                        ProcessADOThread.Start()
                                        ' Its rows go to actualiza_zcin1 after the GetremPdn1 rows
                                        ' already sent above, so one item can be processed from
                                        ' both lookups.
                                        oadshelper1 = OBJSCORE.verifica_cambios_en_fact_compra(created_by, line_num, ItemCode, CStr(transtype), ref3)
                                        bProcessADOActive = False
                                        Try
                                            ProcessADOThread.Abort()
                                        Catch exAbort As Exception
                                        End Try
                                    Catch ex As Exception
                                        bProcessADOActive = False
                                        Throw New Exception(ex.Message.ToString())
                                    End Try

                                    If oadshelper1.Rows.Count <> 0 Then
                                        If oadshelper1.Rows.Count <> 0 Then
                                            For j = 0 To oadshelper1.Rows.Count - 1
                                                Try
                                                    threadADO_FormUID = "frmcarpro"
                                                    bProcessADOActive = True
                                                    ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                                    ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                                                    ProcessADOThread.Start()
                                                    actualiza_zcin1(oadshelper1, oadshelper, i, j, desdem, txtbitacora, moneda_local, Wh, account_date, transtype)
                                                    bProcessADOActive = False
                                                    Try
                                                        ProcessADOThread.Abort()
                                                    Catch exAbort As Exception
                                                    End Try
                                                Catch ex As Exception
                                                    bProcessADOActive = False
                                                    Throw New Exception(ex.Message.ToString())
                                                End Try
                                            Next j
                                            oadshelper1.Clear()
                                        End If
                                    End If
                                    oadshelper1.Clear()
                                End If
                            End If

                        Else
                            ' GetremPdn1 found nothing: only type 69 continues.
                            ' verifica_cambios_en_fact_compra is tried first, and GetremPdn1_69 is
                            ' used only when it returns no rows.
                            If transtype = 69 Then

                                Try
                                    threadADO_FormUID = "frmcarpro"
                                    bProcessADOActive = True
                                    ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                    ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                                    ProcessADOThread.Start()
                                    oadshelper1 = OBJSCORE.verifica_cambios_en_fact_compra(created_by, line_num, ItemCode, CStr(transtype), ref3)
                                    bProcessADOActive = False
                                    Try
                                        ProcessADOThread.Abort()
                                    Catch exAbort As Exception
                                    End Try
                                Catch ex As Exception
                                    bProcessADOActive = False
                                    Throw New Exception(ex.Message.ToString())
                                End Try

                                If oadshelper1.Rows.Count <> 0 Then
                                    If oadshelper1.Rows.Count <> 0 Then
                                        For j = 0 To oadshelper1.Rows.Count - 1
                                            Try
                                                threadADO_FormUID = "frmcarpro"
                                                bProcessADOActive = True
                                                ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                                ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                                                ProcessADOThread.Start()
                                                actualiza_zcin1(oadshelper1, oadshelper, i, j, desdem, txtbitacora, moneda_local, Wh, account_date, transtype)
                                                bProcessADOActive = False
                                                Try
                                                    ProcessADOThread.Abort()
                                                Catch exAbort As Exception
                                                End Try
                                            Catch ex As Exception
                                                bProcessADOActive = False
                                                Throw New Exception(ex.Message.ToString())
                                            End Try
                                        Next j
                                        oadshelper1.Clear()
                                    End If
                                Else
                                    '*** Buscando existencias si no se encuentra directo

                                    Try
                                        threadADO_FormUID = "frmcarpro"
                                        bProcessADOActive = True
                                        ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                        ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                                        ProcessADOThread.Start()
                                        ' Fallback lookup keyed by the same created_by, line_num,
                                        ' item and ref3 as the check above.
                                        oadshelper1 = OBJSCORE.GetremPdn1_69(created_by, line_num, ItemCode, CStr(transtype), ref3)
                                        bProcessADOActive = False
                                        Try
                                            ProcessADOThread.Abort()
                                        Catch exAbort As Exception
                                        End Try
                                    Catch ex As Exception
                                        bProcessADOActive = False
                                        Throw New Exception(ex.Message.ToString())
                                    End Try

                                    If oadshelper1.Rows.Count <> 0 Then
                                        For j = 0 To oadshelper1.Rows.Count - 1
                                            Try
                                                threadADO_FormUID = "frmcarpro"
                                                bProcessADOActive = True
                                                ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                                ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                                                ProcessADOThread.Start()
                                                actualiza_zcin1(oadshelper1, oadshelper, i, j, desdem, txtbitacora, moneda_local, Wh, account_date, transtype)
                                                bProcessADOActive = False
                                                Try
                                                    ProcessADOThread.Abort()
                                                Catch exAbort As Exception
                                                End Try
                                            Catch ex As Exception
                                                bProcessADOActive = False
                                                Throw New Exception(ex.Message.ToString())
                                            End Try
                                        Next j
                                        oadshelper1.Clear()
                                    End If
                                End If
                            End If
                        End If

                    End If
                    ' Both tables are released for each item; the next pass gets oadshelper from
                    ' Getoinm again, and oadshelper1 is filled again wherever it is read.
                    oadshelper = Nothing
                    oadshelper1 = Nothing

                    j = i Mod 500

                    ' Second throttle point at the end of the iteration, with the same
                    ' multiple-of-500 rule as at the top.
                    If i Mod 500 = 0 And i > 1 Then
                        System.Threading.Thread.Sleep(6000)
                        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bmt_General, True)
                    End If

                Next i
            Catch ex As Exception
                ' Reached by any rethrown query error or any failure in actualiza_zcin1 or the
                ' form calls; the remaining items are not processed.
                App.MessageBox(ex.Message)
                GC.Collect()
                txtbitacora.Text &= "ERROR al cargar Compras ..." & vbCrLf
            End Try
        End If
        ' Final repaint so the log lines written during the load are shown before the method
        ' returns.
        System.Windows.Forms.Application.DoEvents()
        oadshelper = Nothing
        oadshelper1 = Nothing
    End Sub
#End Region
End Class
