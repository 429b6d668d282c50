' Reads a date from the frmcarpro form, takes a year from it and fetches that year's purchase rows
' through OBJSCORE.GetCompras. For each purchase row it looks up the item's movement rows and
' picks lookups by the first movement row's TransType. It passes any rows found to
' actualiza_zcin1, then to actualiza_zcin1_costo_importado for TransType 18, 20 or 69. Each
' OBJSCORE call and each write is bracketed by a new STA thread running ProcesaStatusParalelo,
' with the shared fields threadADO_FormUID and bProcessADOActive set before it starts. Progress
' goes to the form's txtmsj field and error lines go to txtbitacora, and the first failure inside
' the loop ends the run.
Imports System.Windows.Forms
Imports System.Threading

Partial Public Class Eventos

    ''' <summary>
    ''' tipo is copied into objeto for every purchase row, passed to the movement lookups and
    ''' compared with "I" to choose the return branch. moneda_local is passed through to the lookups
    ''' and writes unchanged. txtbitacora is the box that error lines are appended to, and it is
    ''' also handed to actualiza_zcin1.
    ''' </summary>
    Public Sub Carga_compras_importadas(ByVal tipo As String, ByVal moneda_local As String, ByRef txtbitacora As TextBox)
        ' With As New, each name listed gets its own empty DataTable, so data_set_compras is not
        ' Nothing at the start. It only becomes Nothing if GetCompras returns Nothing.
        Dim data_set, data_set_zcin1, data_set_compras, temp_dt As New DataTable()
        Dim objeto As String
        Dim ic As Long
        Dim ano, line_num, transtype As Integer
        Dim desde, ItemCode, fecha_actt As String
        Dim creator, base_ref, base_ref_temp As Long
        Dim counter As Long
        Dim truncar As Boolean
        Dim compras As Boolean
        Dim z_docs As Long
        Dim bit_dia As Integer = 1
        Dim param_moneda As Decimal
        Dim max_docs As Long
        ' Multiline lets each vbNewLine-terminated log entry show on its own line.
        txtbitacora.Multiline = True
        param_moneda = 0.0

        ' This form supplies the date field txtdesde, the two check boxes and the message field
        ' txtmsj. All progress text in the loop goes to txtmsj.
        Dim boForm As SAPbouiCOM.Form = App.Forms.Item("frmcarpro")
        Dim TxtFecha As SAPbouiCOM.EditText = boForm.Items.Item("txtdesde").Specific
        Dim dDate As Date
        ' Assigning the field's text to a Date relies on implicit conversion. Text that does not
        ' parse as a date throws here, outside any handler.
        dDate = TxtFecha.String
        Dim chktruncar As SAPbouiCOM.CheckBox = boForm.Items.Item("chktruncar").Specific
        truncar = chktruncar.Checked
        Dim chkcompras As SAPbouiCOM.CheckBox = boForm.Items.Item("chkcompras").Specific
        compras = chkcompras.Checked
        Dim box As SAPbouiCOM.Item = boForm.Items.Item("txtmsj")
        Dim txtmsj As SAPbouiCOM.EditText = box.Specific
        ' The year slice below is taken from the string Getfecha returns for the short date, not
        ' from dDate itself.
        Dim s As String = OBJSCORE.Getfecha(dDate.ToShortDateString)

        ' ano is the four characters of s starting at position 4, read as a number. A non-numeric
        ' slice throws here, outside any handler.
        ano = CInt(Mid(s, 4, 4))
        ' dia_sql is built once and passed unchanged to every actualiza_zcin1 and
        ' actualiza_zcin1_costo_importado call in the loop.
        Dim dia_sql As String = "{d'9999-06-30'}"
        ' The Mid statement overwrites the four characters after "{d'" with the digits of ano. For
        ' ano = 2024 the literal becomes "{d'2024-06-30'}", an ODBC date escape. A value with
        ' fewer than four digits replaces only that many characters.
        Mid(dia_sql, 4, 4) = ano
        Dim costopa_erp As String
        If CostoPorBodega = False Then
            costopa_erp = ""
        End If

        desde = TxtFecha.String
        dDate = TxtFecha.String
        z_docs = 0
        'buscamos las compras del mes que se cerrara
        Dim whsCode As String
        ' Every database call and write in this method follows the same bracket. It sets the form
        ' ID and the active flag, starts a fresh STA thread on ProcesaStatusParalelo, runs the
        ' call on this thread, clears the flag and aborts the helper thread, ignoring any error
        ' from Abort. If the call fails, the catch clears only the flag.
        Try
            Eventos.threadADO_FormUID = "frmcarpro"
            Eventos.bProcessADOActive = True
            ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
            ProcessADOThread.SetApartmentState(ApartmentState.STA)
            ProcessADOThread.Start()
            ' On failure nothing is loaded, and the error is shown and logged.
            data_set_compras = OBJSCORE.GetCompras(ano)
            ' The flag is cleared before Abort, so it is already False by the time the helper
            ' thread is stopped.
            Eventos.bProcessADOActive = False
            Try
                ProcessADOThread.Abort()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            Eventos.bProcessADOActive = False
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            txtbitacora.Text += "ERROR al cargar Compras ..." & vbNewLine
        End Try
        ' This check only fires when GetCompras returns Nothing. After a caught failure the table
        ' is still the empty one from the declaration, so the row check below skips the loop and
        ' the error is logged once.
        If data_set_compras Is Nothing Then
            txtbitacora.Text += "ERROR al cargar Compras ..." & vbNewLine
            Exit Sub
        End If

        ' The progress text is this prefix followed by the purchase index. Inner loops append a
        ' branch letter and a row index.
        Dim cargando_msj As String = "Cargando compras Importadas, Espere..."
        ' Lets pending window messages, such as the repaint of the log box, run before the long
        ' loop starts.
        Application.DoEvents()

        ' With zero purchase rows nothing is looked up or written, and the method falls through to
        ' the final cleanup.
        If data_set_compras.Rows.Count <> 0 Then
            max_docs = data_set_compras.Rows.Count
            Try
                For ic = 0 To data_set_compras.Rows.Count - 1
                    ' The form, item and edit text are fetched again on every pass. The txtmsj
                    ' from this pass is the one the inner loops write to.
                    boForm = App.Forms.Item("frmcarpro")
                    box = boForm.Items.Item("txtmsj")
                    txtmsj = box.Specific
                    ' For the third purchase (ic = 2) the field reads "Cargando compras
                    ' Importadas, Espere...2".
                    txtmsj.String = cargando_msj & ic

                    ItemCode = data_set_compras.Rows(ic)("U_ItemCode")
                    ' Single quotes are doubled for use inside SQL string literals, so a code AB'1
                    ' becomes AB''1.
                    ItemCode = Replace(ItemCode, "'", "''")
                    ' whsCode comes from the purchase row and is kept for the whole pass. It is
                    ' passed to every write for this item, even after ItemCode is replaced from a
                    ' movement row.
                    whsCode = data_set_compras.Rows(ic)("U_Wh")
                    objeto = tipo

                    ' The pause runs at ic = 500, 1000 and so on. ic > 1 excludes the first row,
                    ' and Sleep blocks this thread for 6 seconds before pending timer messages are
                    ' removed through the UI API.
                    If (((ic Mod 500) = 0) And (ic > 1)) Then
                        System.Threading.Thread.Sleep(6000)
                        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                    End If

                    'buscamos copias de inventario entre importacion
                    Try
                        Eventos.threadADO_FormUID = "frmcarpro"
                        Eventos.bProcessADOActive = True
                        ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                        ProcessADOThread.SetApartmentState(ApartmentState.STA)
                        ProcessADOThread.Start()
                        ' The first row of this table drives every choice below: TransType,
                        ' CreatedBy, Base_Ref, DocDate, DocLineNum and ItemCode.
                        data_set = OBJSCORE.Getoinm(CostoPorBodega, ano, ItemCode, objeto, moneda_local)
                        Eventos.bProcessADOActive = False
                        Try
                            ProcessADOThread.Abort()
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                        Eventos.bProcessADOActive = False
                        ' Only the message is kept in the new exception. It travels out to the
                        ' outer handler at the loop, which stops processing at this purchase.
                        Throw New Exception(ex.Message.ToString())
                    End Try

                    ' An item with no movement rows skips every lookup and write below, so the
                    ' transtype, creator, line_num and base_ref left by an earlier item are not read.
                    If data_set.Rows.Count <> 0 Then
                        ' transtype holds the TransType of the first movement row. The branches
                        ' below compare it with 18, 20 and 69.
                        transtype = data_set.Rows(0)("TransType")
                        ' creator is a Long read from CreatedBy, and it is the key for every later
                        ' lookup of this item.
                        creator = data_set.Rows(0)("CreatedBy")
                        base_ref_temp = data_set.Rows(0)("Base_Ref")
                        ' base_ref takes the CreatedBy value, not Base_Ref. It is passed to
                        ' GetremPdn1_69 and verifica_cambios_en_fact_compra. base_ref_temp is read
                        ' again from the current first row before its one use in the import-cost
                        ' step.
                        base_ref = creator

                        ' fecha_actt is the first movement row's DocDate in Getfecha's format.
                        ' Every actualiza_zcin1 call for this item receives it.
                        fecha_actt = OBJSCORE.Getfecha(data_set.Rows(0)("DocDate").ToString)
                        line_num = data_set.Rows(0)("DocLineNum")
                        ' ItemCode is replaced by the movement row's value and escaped once more
                        ' for the lookups that follow.
                        ItemCode = data_set.Rows(0)("ItemCode")
                        ItemCode = Replace(ItemCode, "'", "''")
                        Try
                            Eventos.threadADO_FormUID = "frmcarpro"
                            Eventos.bProcessADOActive = True
                            ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                            ProcessADOThread.SetApartmentState(ApartmentState.STA)
                            ProcessADOThread.Start()
                            ' The lookup is keyed by creator, the first row's line number, the
                            ' escaped item code and TransType as text.
                            data_set_zcin1 = OBJSCORE.GetremPdn1(creator, line_num, ItemCode, CStr(transtype))
                            Eventos.bProcessADOActive = False
                            Try
                                ProcessADOThread.Abort()
                            Catch ex As Exception
                            End Try
                        Catch ex As Exception
                            Eventos.bProcessADOActive = False
                            Throw New Exception(ex.Message.ToString())
                        End Try

                        If data_set_zcin1.Rows.Count <> 0 Then
                            ' counter is shared by all five inner loops. Each loop hands the whole
                            ' table plus counter as the row index to actualiza_zcin1.
                            For counter = 0 To data_set_zcin1.Rows.Count - 1

                                ' The letter marks the branch: a is this first match, b the return
                                ' branch, c changes found after a match, d changes found without a
                                ' match, and e the GetremPdn1_69 fallback. For example,
                                ' "...Espere...7 a 2" is the third row of purchase 7.
                                txtmsj.String = cargando_msj & ic & " a " & counter
                                Try
                                    Eventos.threadADO_FormUID = "frmcarpro"
                                    Eventos.bProcessADOActive = True
                                    ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                    ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                    ProcessADOThread.Start()
                                    ' data_set is passed along with the matched rows, so the
                                    ' callee receives the movement table for the current branch.
                                    actualiza_zcin1(data_set_zcin1, data_set, ic, counter, dia_sql, txtbitacora, moneda_local, whsCode, fecha_actt, transtype)
                                    Eventos.bProcessADOActive = False
                                    Try
                                        ProcessADOThread.Abort()
                                    Catch ex As Exception
                                    End Try
                                Catch ex As Exception
                                    Eventos.bProcessADOActive = False
                                    Throw New Exception(ex.Message.ToString())
                                End Try
                            Next counter
                            ' Clearing empties the rows while keeping the table object. A branch
                            ' that makes no new lookup therefore sees zero rows.
                            data_set_zcin1.Clear()

                            'si se encontro info
                            'verificamos que no se trate de una NC sobre Compras, reemplazamos los valores origen base de la compra
                            If transtype = 20 And objeto = "I" Then ' Si hay una copia de retorno, obtenemos el origen
                                base_ref = creator
                                'sacamos el origen de la devolucion
                                Try
                                    Eventos.threadADO_FormUID = "frmcarpro"
                                    Eventos.bProcessADOActive = True
                                    ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                    ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                    ProcessADOThread.Start()
                                    ' data_set is replaced here. Its table is the one passed in
                                    ' the b writes and read by the import-cost step after this
                                    ' block.
                                    data_set = OBJSCORE.Getoinm_69(CostoPorBodega, ano, ItemCode, objeto, moneda_local)
                                    Eventos.bProcessADOActive = False
                                    Try
                                        ProcessADOThread.Abort()
                                    Catch ex As Exception
                                    End Try
                                Catch ex As Exception
                                    Eventos.bProcessADOActive = False
                                    Throw New Exception(ex.Message.ToString())
                                End Try
                                ' If the return lookup finds no rows, the branch ends. The
                                ' import-cost step then sees an empty data_set and is skipped for
                                ' this purchase.
                                If data_set.Rows.Count <> 0 Then
                                    creator = data_set.Rows(0)("CreatedBy")
                                    ' transtype now holds the return row's TransType. The b writes
                                    ' and the 18, 20 or 69 check in the cost step use this new
                                    ' value.
                                    transtype = data_set.Rows(0)("TransType")
                                    Try
                                        Eventos.threadADO_FormUID = "frmcarpro"
                                        Eventos.bProcessADOActive = True
                                        ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                        ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                        ProcessADOThread.Start()
                                        ' At this point creator is the CreatedBy from the return
                                        ' lookup, and base_ref still holds the CreatedBy from the
                                        ' first lookup. line_num is still the line number of
                                        ' the first movement row.
                                        data_set_zcin1 = OBJSCORE.GetremPdn1_69(creator, line_num, ItemCode, CStr(transtype), base_ref)
                                        Eventos.bProcessADOActive = False
                                        Try
                                            ProcessADOThread.Abort()
                                        Catch ex As Exception
                                        End Try
                                    Catch ex As Exception
                                        Eventos.bProcessADOActive = False
                                        Throw New Exception(ex.Message.ToString())
                                    End Try
                                    If data_set_zcin1.Rows.Count <> 0 Then
                                        For counter = 0 To data_set_zcin1.Rows.Count - 1
                                            txtmsj.String = cargando_msj & ic & " b " & counter
                                            Try
                                                Eventos.threadADO_FormUID = "frmcarpro"
                                                Eventos.bProcessADOActive = True
                                                ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                                ProcessADOThread.Start()
                                                actualiza_zcin1(data_set_zcin1, data_set, ic, counter, dia_sql, txtbitacora, moneda_local, whsCode, fecha_actt, transtype)
                                                Eventos.bProcessADOActive = False
                                                Try
                                                    ProcessADOThread.Abort()
                                                Catch ex As Exception
                                                End Try
                                            Catch ex As Exception
                                                Eventos.bProcessADOActive = False
                                                Throw New Exception(ex.Message.ToString())
                                            End Try
                                        Next counter
                                        data_set_zcin1.Clear()
                                    End If
                                End If
                            Else  'si es copia de entrada o factura
                                data_set_zcin1.Clear()
                                ' Only TransType 69 does more work in this path. Any other value
                                ' ends the branch with data_set_zcin1 empty.
                                If transtype = 69 Then
                                    Try
                                        Eventos.threadADO_FormUID = "frmcarpro"
                                        Eventos.bProcessADOActive = True
                                        ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                        ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                        ProcessADOThread.Start()
                                        ' The same creator, line number, item code, TransType and
                                        ' base_ref are used here as in the no-match path below.
                                        data_set_zcin1 = OBJSCORE.verifica_cambios_en_fact_compra(creator, line_num, ItemCode, CStr(transtype), base_ref)
                                        Eventos.bProcessADOActive = False
                                        Try
                                            ProcessADOThread.Abort()
                                        Catch ex As Exception
                                        End Try
                                    Catch ex As Exception
                                        Eventos.bProcessADOActive = False
                                        Throw New Exception(ex.Message.ToString())
                                    End Try
                                    'se encontraron cambios y los agregamos 
                                    If data_set_zcin1.Rows.Count <> 0 Then
                                        If data_set_zcin1.Rows.Count <> 0 Then
                                            For counter = 0 To data_set_zcin1.Rows.Count - 1
                                                txtmsj.String = cargando_msj & ic & " c " & counter
                                                Try
                                                    Eventos.threadADO_FormUID = "frmcarpro"
                                                    Eventos.bProcessADOActive = True
                                                    ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                                    ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                                    ProcessADOThread.Start()
                                                    actualiza_zcin1(data_set_zcin1, data_set, ic, counter, dia_sql, txtbitacora, moneda_local, whsCode, fecha_actt, transtype)
                                                    Eventos.bProcessADOActive = False
                                                    Try
                                                        ProcessADOThread.Abort()
                                                    Catch ex As Exception
                                                    End Try
                                                Catch ex As Exception
                                                    Eventos.bProcessADOActive = False
                                                    Throw New Exception(ex.Message.ToString())
                                                End Try
                                            Next counter
                                            data_set_zcin1.Clear()
                                        End If
                                    End If
                                    data_set_zcin1.Clear()
                                End If


                            End If
                        Else ' no se encontro informacion
                            'si factura
                            If transtype = 69 Then
                                'no se encontro informacion en la factura.
                                'verificamos si han habido cambios en la factura.
                                Try
                                    Eventos.threadADO_FormUID = "frmcarpro"
                                    Eventos.bProcessADOActive = True
                                    ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                    ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                    ProcessADOThread.Start()
                                    ' This path is reached when GetremPdn1 found nothing and the
                                    ' first movement row's TransType is 69. Other TransType values
                                    ' get no writes here.
                                    data_set_zcin1 = OBJSCORE.verifica_cambios_en_fact_compra(creator, line_num, ItemCode, CStr(transtype), base_ref)
                                    Eventos.bProcessADOActive = False
                                    Try
                                        ProcessADOThread.Abort()
                                    Catch ex As Exception
                                    End Try
                                Catch ex As Exception
                                    Eventos.bProcessADOActive = False
                                    Throw New Exception(ex.Message.ToString())
                                End Try
                                ' Rows found here are written with the d marker. If there are
                                ' none, GetremPdn1_69 is tried with the same arguments as a
                                ' fallback.
                                If data_set_zcin1.Rows.Count <> 0 Then
                                    'Se encontraron cambios y los agregamos 
                                    If data_set_zcin1.Rows.Count <> 0 Then
                                        For counter = 0 To data_set_zcin1.Rows.Count - 1
                                            txtmsj.String = cargando_msj & ic & " d " & counter
                                            Try
                                                Eventos.threadADO_FormUID = "frmcarpro"
                                                Eventos.bProcessADOActive = True
                                                ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                                ProcessADOThread.Start()
                                                actualiza_zcin1(data_set_zcin1, data_set, ic, counter, dia_sql, txtbitacora, moneda_local, whsCode, fecha_actt, transtype)
                                                Eventos.bProcessADOActive = False
                                                Try
                                                    ProcessADOThread.Abort()
                                                Catch ex As Exception
                                                End Try
                                            Catch ex As Exception
                                                Eventos.bProcessADOActive = False
                                                Throw New Exception(ex.Message.ToString())
                                            End Try
                                        Next counter
                                        data_set_zcin1.Clear()
                                    End If
                                Else
                                    'No se han encontrado cambios y se copia entrada de inventario o NCED sobre factura de compras
                                    Try
                                        Eventos.threadADO_FormUID = "frmcarpro"
                                        Eventos.bProcessADOActive = True
                                        ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                        ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                        ProcessADOThread.Start()
                                        ' Unlike the return branch, creator and base_ref here both
                                        ' still hold the first movement row's CreatedBy.
                                        data_set_zcin1 = OBJSCORE.GetremPdn1_69(creator, line_num, ItemCode, CStr(transtype), base_ref)
                                        Eventos.bProcessADOActive = False
                                        Try
                                            ProcessADOThread.Abort()
                                        Catch ex As Exception
                                        End Try
                                    Catch ex As Exception
                                        Eventos.bProcessADOActive = False
                                        Throw New Exception(ex.Message.ToString())
                                    End Try
                                    'buscamos la nota de devolucion de compras
                                    'SE COPIA ENTRADA SOBRE FACTURA DE COMPRAS
                                    If data_set_zcin1.Rows.Count <> 0 Then
                                        For counter = 0 To data_set_zcin1.Rows.Count - 1
                                            txtmsj.String = cargando_msj & ic & " e " & counter
                                            Try
                                                Eventos.threadADO_FormUID = "frmcarpro"
                                                Eventos.bProcessADOActive = True
                                                ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                                ProcessADOThread.Start()
                                                actualiza_zcin1(data_set_zcin1, data_set, ic, counter, dia_sql, txtbitacora, moneda_local, whsCode, fecha_actt, transtype)
                                                Eventos.bProcessADOActive = False
                                                Try
                                                    ProcessADOThread.Abort()
                                                Catch ex As Exception
                                                End Try
                                            Catch ex As Exception
                                                Eventos.bProcessADOActive = False
                                                Throw New Exception(ex.Message.ToString())
                                            End Try
                                        Next counter
                                        data_set_zcin1.Clear()
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' data_set is either the first movement table or, after the return branch, the
                    ' Getoinm_69 table. With zero rows the cost step is skipped.
                    If data_set.Rows.Count <> 0 Then
                        'buscamos el costo de entrada de mercancia por importacion
                        If transtype = 18 Or transtype = 20 Or transtype = 69 Then
                            ' creator and base_ref_temp are re-read from the current first row.
                            ' After the return branch they come from the return row, not the
                            ' original movement.
                            creator = data_set.Rows(0)("CreatedBy")
                            base_ref_temp = data_set.Rows(0)("Base_Ref")
                            Try
                                Eventos.threadADO_FormUID = "frmcarpro"
                                Eventos.bProcessADOActive = True
                                ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                ProcessADOThread.Start()
                                ' The cost rows are looked up by creator, the escaped item code
                                ' and the current transtype.
                                data_set_zcin1 = OBJSCORE.getcostoingreso(creator, ItemCode, CStr(transtype))
                                Eventos.bProcessADOActive = False
                                Try
                                    ProcessADOThread.Abort()
                                Catch ex As Exception
                                End Try
                            Catch ex As Exception
                                Eventos.bProcessADOActive = False
                                Throw New Exception(ex.Message.ToString())
                            End Try
                            ' An empty cost result skips the write, but the Clear below still runs
                            ' on the table getcostoingreso returned.
                            If data_set_zcin1.Rows.Count <> 0 Then
                                Try
                                    Eventos.threadADO_FormUID = "frmcarpro"
                                    Eventos.bProcessADOActive = True
                                    ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                    ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                    ProcessADOThread.Start()
                                    ' CInt narrows the Long values. A CreatedBy or Base_Ref above
                                    ' 2,147,483,647 throws OverflowException, which the outer
                                    ' handler catches, ending the run.
                                    actualiza_zcin1_costo_importado(ano, ItemCode, whsCode, data_set_zcin1, CInt(creator), CInt(base_ref_temp), transtype, dia_sql)
                                    Eventos.bProcessADOActive = False
                                    Try
                                        ProcessADOThread.Abort()
                                    Catch ex As Exception
                                    End Try
                                Catch ex As Exception
                                    Eventos.bProcessADOActive = False
                                    Throw New Exception(ex.Message.ToString())
                                End Try
                            End If
                            ' Emptied even when no cost write was made, so no cost rows carry into
                            ' the next stage.
                            data_set_zcin1.Clear()
                        End If
                    End If

                    ' Both references are dropped at the end of each pass. The next pass assigns
                    ' data_set from Getoinm, and data_set_zcin1 from a lookup, before either is
                    ' read.
                    data_set = Nothing
                    data_set_zcin1 = Nothing

                    ' Version_SQL is compared with 882000, and this second pause runs only when it
                    ' is at least that value. At ic = 500, with the condition met, the pass sleeps
                    ' twice, 12 seconds in all.
                    If Version_SQL >= 882000 Then
                        If (((ic Mod 500) = 0) And (ic > 1)) Then
                            System.Threading.Thread.Sleep(6000)
                            App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                        End If
                    End If

                Next ic
            Catch ex As Exception
                ' Any exception from the loop, including the rethrown ones, lands here. Purchases
                ' after the failing one are not processed, and the message box is modal.
                App.MessageBox(ex.Message, 1, "Ok", "", "")
                System.GC.Collect()
                ' Only a fixed line is logged. The exception text appears only in the message box.
                txtbitacora.Text += "ERROR al cargar Compras ..." & vbNewLine
            End Try
        End If
        ' Lets the form process pending messages after the run, whether it finished or stopped on
        ' an error.
        Application.DoEvents()
        ' The method-level references are released on every path that reaches the end, including
        ' the empty-purchases path.
        data_set = Nothing
        data_set_zcin1 = Nothing

        Return
    End Sub

End Class
