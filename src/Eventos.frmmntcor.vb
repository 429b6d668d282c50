' Handles after-action UI events for the single form with UID "frmmntcor". Folder clicks switch
' panes and set up linked buttons, and lost focus on the item or warehouse field looks the code up
' in OITM or OWHS through OBJSCORE.GetUnaTabla. Valida_frmmntcor then sets the shared modo, which
' picks the cmdOK caption and later the save message. Lost focus on a cost field recomputes the
' derived totals. Button clicks run Busqueda lookups, deletion or saving through
' Actualizar_frmmntcor, and the shared Actualizo flag makes the next cmdOK press close the form.
Partial Public Class Eventos
    ''' <summary>
    ''' Every block tests Before_Action = False, so this handler never cancels an event. Each block
    ''' fetches the form by the fixed UID "frmmntcor" rather than by FormUID, so it assumes only one
    ''' instance is open. BubbleEvent is only passed on to helpers.
    ''' </summary>
    Private Sub Admin_frmmntcor(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)

        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.Before_Action = False Then

            frm = App.Forms.Item("frmmntcor")

            ' The enclosing If already limits EventType to et_ITEM_PRESSED, so only this single
            ' Case can run.
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED

                    ' Pane 1 needs no linked-button setup, unlike panes 2 and 3 below.
                    If pVal.ItemUID = "Folder1" Then
                        frm.PaneLevel = 1
                    End If
                    ' Besides showing pane 2, this binds lnk_remimp to txtdocentI and clicks
                    ' txtremisi so that focus lands inside the newly shown pane.
                    If pVal.ItemUID = "Folder2" Then
                        frm.PaneLevel = 2
                        frm = App.Forms.Item("frmmntcor")
                        frm.Items.Item("lnk_remimp").Visible = True
                        frm.Items.Item("lnk_remimp").LinkTo = "txtdocentI"

                        frm.Items.Item("txtremisi").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    End If
                    If pVal.ItemUID = "Folder3" Then
                        frm.PaneLevel = 3
                        frm = App.Forms.Item("frmmntcor")
                        frm.Items.Item("lnk_remnac").LinkTo = "txtdocentN"
                        frm.Items.Item("lnk_remnac").Visible = True
                        frm.Items.Item("txtremnac").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    End If

            End Select
        End If

        ' LinkTo and LinkedObject are reassigned on every click, so whatever TrnType_N holds at
        ' the moment of the click is the object type the button points at.
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "lnk_remnac" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmmntcor")
            Dim LinkNac As SAPbouiCOM.LinkedButton
            LinkNac = frm.Items.Item("lnk_remnac").Specific
            frm.Items.Item("lnk_remnac").LinkTo = "txtdocentN"
            LinkNac.LinkedObject = TrnType_N
            frm.Items.Item("lnk_remnac").Visible = True

        End If
        ' Mirrors the block above for pane 2, using TrnType_I and txtdocentI; the local is named
        ' LinkNac here as well.
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "lnk_remimp" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmmntcor")
            Dim LinkNac As SAPbouiCOM.LinkedButton
            LinkNac = frm.Items.Item("lnk_remimp").Specific
            frm.Items.Item("lnk_remimp").LinkTo = "txtdocentI"
            LinkNac.LinkedObject = TrnType_I
            frm.Items.Item("lnk_remimp").Visible = True

        End If
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_LOST_FOCUS And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmmntcor")

            Dim DBSrc As SAPbouiCOM.UserDataSources
            Dim RS_buswhs As DataTable
            Dim OptBot As SAPbouiCOM.Button
            Dim sAcctBalance As String
            Dim string_formateado As String

            DBSrc = frm.DataSources.UserDataSources

            Select Case pVal.ItemUID
                Case "txtitem"
                    ' An empty item code blanks the description with a single space and leaves
                    ' modo and the button caption untouched.
                    If DBSrc.Item("txtitem").Value = "" Then
                        DBSrc.Item("txtdescitm").Value = " "
                    Else
                        ' Single quotes are doubled so the code can sit inside the SQL literal;
                        ' for example, A'B becomes A''B.
                        str_item = Replace(DBSrc.Item("txtitem").Value, "'", "''")

                        ' When Motor is "SQL", the column name is left bare. For any other value
                        ' it is wrapped in double quotes, making it a quoted, case-sensitive
                        ' identifier.
                        If Motor = "SQL" Then

                            RS_buswhs = OBJSCORE.GetUnaTabla("OITM", "ItemCode = '" & str_item & "'")
                        Else

                            RS_buswhs = OBJSCORE.GetUnaTabla("OITM", """ItemCode"" = '" & str_item & "'")

                        End If
                        If RS_buswhs.Rows.Count <> 0 Then
                            DBSrc.Item("txtdescitm").Value = RS_buswhs.Rows(0).Item("ItemName")
                            RS_buswhs.Clear()

                            ' Without per-warehouse costing, the item alone identifies the record,
                            ' so the mode is decided here: "A" shows Crear and any other mode
                            ' shows Actualizar. With per-warehouse costing, focus moves to
                            ' txtbodega instead, and the mode is decided when that field loses
                            ' focus.
                            If CostoPorBodega = False Then
                                modo = Valida_frmmntcor(FormUID, pVal, BubbleEvent)

                                If modo = "A" Then
                                    OptBot = frm.Items.Item("cmdOK").Specific
                                    OptBot.Caption = "Crear"

                                Else
                                    OptBot = frm.Items.Item("cmdOK").Specific
                                    OptBot.Caption = "Actualizar"
                                End If
                            Else
                                frm.Items.Item("txtbodega").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End If
                        Else
                            ' When the item is not found, only the description changes, so modo
                            ' and the cmdOK caption keep their previous values.
                            DBSrc.Item("txtdescitm").Value = " No existe Item en inventario"

                        End If
                    End If

                Case "txtbodega"

                    ' If costing is not per warehouse, lost focus on txtbodega does nothing.
                    If CostoPorBodega = True Then
                        If DBSrc.Item("txtbodega").Value = "" Then
                            DBSrc.Item("txtdescbod").Value = " "
                        Else

                            If Motor = "SQL" Then

                                RS_buswhs = OBJSCORE.GetUnaTabla("OWHS", "WhsCode = '" & Replace(DBSrc.Item("txtbodega").Value, "'", "''") & "'")
                            Else

                                RS_buswhs = OBJSCORE.GetUnaTabla("OWHS", """WhsCode"" = '" & Replace(DBSrc.Item("txtbodega").Value, "'", "''") & "'")

                            End If



                            If RS_buswhs.Rows.Count <> 0 Then
                                DBSrc.Item("txtdescbod").Value = RS_buswhs.Rows(0).Item("WhsName")
                                RS_buswhs.Clear()

                                ' By this point both the item and the warehouse have been entered,
                                ' so Valida_frmmntcor can decide between creating and updating for
                                ' that pair.
                                modo = Valida_frmmntcor(FormUID, pVal, BubbleEvent)

                                If modo = "A" Then
                                    OptBot = frm.Items.Item("cmdOK").Specific
                                    OptBot.Caption = "Crear"

                                Else
                                    OptBot = frm.Items.Item("cmdOK").Specific
                                    OptBot.Caption = "Actualizar"
                                End If

                            Else
                                DBSrc.Item("txtdescbod").Value = "No existe Bodega "
                                RS_buswhs.Clear()
                            End If
                        End If
                    End If


                ' The same three steps repeat for txtsdounid, txtcstouni and txtcstunco, so
                ' leaving any one of them refreshes every derived field. For example, with
                ' txtcstouni 2.5, txtcstunco 3 and txtsdounid 4, txttotcsto becomes 10, txtTotcstc
                ' becomes 12 and txtdisctb becomes 2.
                Case "txtsdounid"

                    ' Val always reads "." as the decimal point. Assigning the Double to a String
                    ' formats it with the current culture, so Replace swaps SepDecimal for
                    ' SepDecimalB1 before the value is written to the data source.
                    string_formateado = Val(DBSrc.Item("txtcstouni").ValueEx) * Val(DBSrc.Item("txtsdounid").ValueEx)
                    sAcctBalance = Replace(string_formateado, SepDecimal, SepDecimalB1)
                    DBSrc.Item("txttotcsto").Value = sAcctBalance

                    string_formateado = Val(DBSrc.Item("txtcstunco").ValueEx) * Val(DBSrc.Item("txtsdounid").ValueEx)
                    sAcctBalance = Replace(string_formateado, SepDecimal, SepDecimalB1)
                    DBSrc.Item("txtTotcstc").Value = sAcctBalance

                    ' The difference reads back the two totals written just above, so these steps
                    ' must stay in this order.
                    string_formateado = Val(DBSrc.Item("txtTotcstc").ValueEx) - Val(DBSrc.Item("txttotcsto").ValueEx)
                    sAcctBalance = Replace(string_formateado, SepDecimal, SepDecimalB1)
                    DBSrc.Item("txtdisctb").Value = sAcctBalance
                Case "txtcstouni"
                    string_formateado = Val(DBSrc.Item("txtcstouni").ValueEx) * Val(DBSrc.Item("txtsdounid").ValueEx)
                    sAcctBalance = Replace(string_formateado, SepDecimal, SepDecimalB1)
                    DBSrc.Item("txttotcsto").Value = sAcctBalance

                    string_formateado = Val(DBSrc.Item("txtcstunco").ValueEx) * Val(DBSrc.Item("txtsdounid").ValueEx)
                    sAcctBalance = Replace(string_formateado, SepDecimal, SepDecimalB1)
                    DBSrc.Item("txtTotcstc").Value = sAcctBalance

                    string_formateado = Val(DBSrc.Item("txtTotcstc").ValueEx) - Val(DBSrc.Item("txttotcsto").ValueEx)
                    sAcctBalance = Replace(string_formateado, SepDecimal, SepDecimalB1)
                    DBSrc.Item("txtdisctb").Value = sAcctBalance

                Case "txtcstunco"
                    string_formateado = Val(DBSrc.Item("txtcstouni").ValueEx) * Val(DBSrc.Item("txtsdounid").ValueEx)
                    sAcctBalance = Replace(string_formateado, SepDecimal, SepDecimalB1)
                    DBSrc.Item("txttotcsto").Value = sAcctBalance

                    string_formateado = Val(DBSrc.Item("txtcstunco").ValueEx) * Val(DBSrc.Item("txtsdounid").ValueEx)
                    sAcctBalance = Replace(string_formateado, SepDecimal, SepDecimalB1)
                    DBSrc.Item("txtTotcstc").Value = sAcctBalance

                    string_formateado = Val(DBSrc.Item("txtTotcstc").ValueEx) - Val(DBSrc.Item("txttotcsto").ValueEx)
                    sAcctBalance = Replace(string_formateado, SepDecimal, SepDecimalB1)
                    DBSrc.Item("txtdisctb").Value = sAcctBalance

            End Select
        End If
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmmntcor")
            Dim DBSrc As SAPbouiCOM.UserDataSources
            DBSrc = frm.DataSources.UserDataSources


            Select Case pVal.ItemUID
                Case "cmdmonn"
                    ' Each lookup button writes whatever Busqueda returns straight into its field.
                    DBSrc.Item("txtmonnac").Value = Busqueda(pVal.FormUID, "txtmonnac", "txtmonnac", "Crear", "CODMON1", "", "")
                Case "cmdmone"
                    DBSrc.Item("txtmonimp").Value = Busqueda(pVal.FormUID, "txtmonimp", "txtmonimp", "Crear", "CODMON1", "", "")
                Case "cmditem"
                    DBSrc.Item("txtitem").Value = Busqueda(pVal.FormUID, "txtitem", "txtitem", "Crear", "CODITM1", "", "")
                Case "cmdbodega"
                    If CostoPorBodega = True Then
                        ' The warehouse lookup runs only when costing is per warehouse, matching
                        ' the guard on txtbodega's lost focus.
                        DBSrc.Item("txtbodega").Value = Busqueda(pVal.FormUID, "txtbodega", "txtitem", "Crear", "CODBOD1", "", "")
                    End If
                Case "cmdElim"
                    Dim Sw_Valida_Datos As Integer

                    ' Sets the shared modo to "X" before calling Actualizar_frmmntcor, and the
                    ' status bar reports that call's return value as the number of removed
                    ' records. When txtorigen is "P", no call is made and the count shown is 0,
                    ' yet the form is still cleared and reset.
                    modo = "X"

                    If DBSrc.Item("txtorigen").Value <> "P" Then

                        Sw_Valida_Datos = Actualizar_frmmntcor(FormUID, pVal, BubbleEvent)

                    Else
                        Sw_Valida_Datos = 0
                    End If
                    App.StatusBar.SetText("(" & Sw_Valida_Datos & ") Registro(s) Eliminado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                    ' Setting Actualizo together with the "OK" caption makes the next cmdOK press
                    ' close the form instead of saving.
                    Actualizo = True
                    Dim OptBot As SAPbouiCOM.Button
                    OptBot = frm.Items.Item("cmdOK").Specific
                    OptBot.Caption = "OK"
                    frm.Items.Item("cmdElim").Enabled = False
                    frm.Items.Item("cmdElim").Visible = False
                    DBSrc.Item("txtdescbod").Value = " "
                    DBSrc.Item("txtdescitm").Value = " "
                    Limpia_formulario_frmmntcor(FormUID)
                    sw_frmmntcor = False

                    Resetea_Formulario(FormUID, pVal, BubbleEvent)
                ' When a warehouse is filled in, the "2" button clears the form and returns focus
                ' to txtbodega instead of closing it. Only with an empty warehouse does the form
                ' close.
                Case "2"
                    If DBSrc.Item("txtbodega").Value <> "" Then
                        Limpia_formulario_frmmntcor(FormUID)
                        DBSrc.Item("txtbodega").Value = " "
                        DBSrc.Item("txtdescitm").Value = " "

                        frm.Items.Item("txtbodega").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                    Else
                        App.Forms.Item("frmmntcor").Close()

                    End If


                Case "cmdOK"
                    Dim Sw_Valida_Datos As Integer
                    ' When validation fails, focus moves to txtano.
                    sw_error = Valida_frmmntcor_datos(FormUID, pVal, BubbleEvent)

                    If sw_error = True Then
                        frm.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    End If

                    ' After an earlier update or delete in this session, pressing cmdOK only
                    ' resets the flag and closes the form.
                    If Actualizo = True Then
                        Actualizo = False
                        frm.Close()
                        Exit Sub
                    End If
                    If Actualizo = False Then
                        ' An item or warehouse not found is reported above and nothing is saved.
                        If sw_error = True Then Exit Sub

                        ' A txtestado of "P" skips the save call and is treated as zero records
                        ' saved.
                        If DBSrc.Item("txtestado").Value <> "P" Then

                            Sw_Valida_Datos = Actualizar_frmmntcor(FormUID, pVal, BubbleEvent)

                        Else
                            Sw_Valida_Datos = 0
                        End If


                        ' A negative return value stops here with no status message and no form
                        ' reset.
                        If Sw_Valida_Datos < 0 Then
                            Exit Sub
                        End If
                        Select Case modo
                            ' After an insert, Actualizo stays False, so the cleared form remains
                            ' open for the next entry.
                            Case "A"
                                App.StatusBar.SetText("(" & Sw_Valida_Datos & ") Registro(s) Insertado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                                Resetea_Formulario(FormUID, pVal, BubbleEvent)
                                Limpia_formulario_frmmntcor(FormUID)
                                DBSrc.Item("txtdescbod").Value = " "
                                DBSrc.Item("txtdescitm").Value = " "


                            ' After an update, Actualizo is set and the caption becomes "OK", so
                            ' the next press of cmdOK closes the form.
                            Case "M", "X"
                                App.StatusBar.SetText("(" & Sw_Valida_Datos & ") Registro(s) Actualizado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                                Dim OptBot As SAPbouiCOM.Button
                                Actualizo = True

                                OptBot = frm.Items.Item("cmdOK").Specific
                                OptBot.Caption = "OK"
                                Limpia_formulario_frmmntcor(FormUID)
                                DBSrc.Item("txtdescbod").Value = " "
                                DBSrc.Item("txtdescitm").Value = " "
                                frm.Items.Item("cmdElim").Enabled = False
                                frm.Items.Item("cmdElim").Visible = False

                                Resetea_Formulario(FormUID, pVal, BubbleEvent)

                        End Select
                    End If
            End Select

        End If

    End Sub

End Class
