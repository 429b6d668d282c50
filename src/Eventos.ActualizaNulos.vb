' Backs a maintenance form whose records are read and written through the OBJSCORE Nulos methods,
' keyed by document type, number, origin and branch. Valida_Nulos looks up the entered type and
' number, loads the first match into the form's user data sources and combos, and returns "M" when
' a record exists or "A" when none does. Actualiza_Nulos reads the same controls, checks that the
' chosen prefix and origin fit the type, then updates, deletes or inserts according to the shared
' modo field and returns OBJSCORE's count. Admin_frmclamnt handles the OK button of frmclamnt and
' uses the shared Actualizo flag so that the first click saves and the next click closes.
Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Public Class Eventos

    Private Function Valida_Nulos(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As String
        Dim menustr As String = "Registros Actualizados"
        Dim aForm As SAPbouiCOM.Form
        Dim cmbtipo As SAPbouiCOM.ComboBox
        Dim codtipo As String
        Dim txtnumero As SAPbouiCOM.EditText
        Dim numero As String
        Dim lineId As Integer
        Dim dttemp As System.Data.DataTable

        aForm = App.Forms.Item(FormUID)

        cmbtipo = aForm.Items.Item("cmbtipo").Specific
        codtipo = cmbtipo.Selected.Value
        txtnumero = aForm.Items.Item("txtnumero").Specific
        numero = txtnumero.Value

        Dim cmbindic As SAPbouiCOM.ComboBox
        Dim ind As String
        Dim cmbCPref As SAPbouiCOM.ComboBox
        Dim numpref As String
        Dim pre As Array
        Dim cmborigen As SAPbouiCOM.ComboBox
        Dim cmbBran As SAPbouiCOM.ComboBox
        cmborigen = aForm.Items.Item("cmborigen").Specific
        Dim origen As String = cmborigen.Selected.Value
        cmbBran = aForm.Items.Item("cmbBran").Specific
        Dim branch As String = cmbBran.Selected.Value

        ' The indicator combo and its label are shown only when Fg_indicador is set or the origin
        ' is "C". Actualiza_Nulos uses the same test to decide whether to read the indicator at
        ' all.
        If Fg_indicador = True Or origen = "C" Then
            aForm.Items.Item("cmbindic").Visible = True
            aForm.Items.Item("lblind").Visible = True
        Else
            aForm.Items.Item("cmbindic").Visible = False
            aForm.Items.Item("lblind").Visible = False
        End If

        ' The lookup passes 0 and empty strings for the other key parts. No Try surrounds this
        ' line, so CInt needs txtnumero to hold a number.
        dttemp = OBJSCORE.GetNulos(codtipo, 0, CInt(numero), "", "", "", origen, branch)
        ' With no match the delete button is hidden and disabled, and "A" marks the entry as new.
        If dttemp.Rows.Count = 0 Then
            aForm.Items.Item("cmdElim").Enabled = False
            aForm.Items.Item("cmdElim").Visible = False
            Return "A"
        End If
        aForm = App.Forms.Item(FormUID)

        Dim dsForm As SAPbouiCOM.DataSources
        dsForm = aForm.DataSources
        Dim dsUserDts As SAPbouiCOM.UserDataSources
        dsUserDts = dsForm.UserDataSources

        ' Builds the prefix value the record should select, for example U_TIPO 1 and U_FOLIO 5
        ' give "1-5".
        Dim codteorica As String = dttemp.Rows(0).Item("U_TIPO") & "-" & dttemp.Rows(0).Item("U_FOLIO")

        ' Only row 0 is loaded, even when the lookup returns several rows.
        dsUserDts.Item("txtfecha").Value = dttemp.Rows(0).Item("U_FECHA")
        dsUserDts.Item("txtobserv").Value = dttemp.Rows(0).Item("U_DESCRIP")
        dsUserDts.Item("cmbindic").Value = dttemp.Rows(0).Item("U_INDIC")
        dsUserDts.Item("cmborigen").Value = dttemp.Rows(0).Item("U_ORIG_DOC")
        dsUserDts.Item("cmbBran").Value = dttemp.Rows(0).Item("U_BPLId")

        ''seleccion combos 
        cmbCPref = aForm.Items.Item("cmbprefijo").Specific
        cmbindic = aForm.Items.Item("cmbindic").Specific
        ind = dttemp.Rows(0).Item("U_INDIC")
        ' Overwrites the branch read from the form with the stored one, so the branch combo below
        ' selects the record's branch.
        branch = dttemp.Rows(0).Item("U_BPLId")
        Dim i As Integer
        ' Each combo is matched by scanning its valid values and selecting by index. If nothing
        ' matches, the combo keeps its previous selection.
        For i = 0 To cmbCPref.ValidValues.Count - 1
            If cmbCPref.ValidValues.Item(i).Value = codteorica Then
                cmbCPref.Select(i, SAPbouiCOM.BoSearchKey.psk_Index)
                Exit For
            End If
        Next

        ''selecciona indicador  
        For i = 0 To cmbindic.ValidValues.Count - 1
            ' Only the combo's value is trimmed, so a stored indicator with padding would not
            ' match.
            If Trim(cmbindic.ValidValues.Item(i).Value) = ind Then
                cmbindic.Select(i, SAPbouiCOM.BoSearchKey.psk_Index)
                Exit For
            End If
        Next

        'sucursal
        For i = 0 To cmbBran.ValidValues.Count - 1
            If Trim(cmbBran.ValidValues.Item(i).Value) = branch Then
                cmbBran.Select(i, SAPbouiCOM.BoSearchKey.psk_Index)
                Exit For
            End If
        Next

        ' Deleting is offered only once an existing record has been loaded.
        aForm.Items.Item("cmdElim").Enabled = True
        aForm.Items.Item("cmdElim").Visible = True

        Return "M"


    End Function
    Private Function Actualiza_Nulos(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim numvalida As Integer
        Dim aForm As SAPbouiCOM.Form

        aForm = App.Forms.Item(FormUID)
        Dim dsForm As SAPbouiCOM.DataSources
        dsForm = aForm.DataSources
        Dim dsUserDts As SAPbouiCOM.UserDataSources
        dsUserDts = dsForm.UserDataSources

        Dim cmbtipo As SAPbouiCOM.ComboBox
        Dim txtnumero As SAPbouiCOM.EditText
        Dim txtfecha As SAPbouiCOM.EditText
        Dim txtobserv As SAPbouiCOM.EditText
        Dim cmbprefijo As SAPbouiCOM.ComboBox
        Dim cmbindic As SAPbouiCOM.ComboBox
        Dim cmborigen As SAPbouiCOM.ComboBox
        Dim cmbBran As SAPbouiCOM.ComboBox

        Dim indicador As String
        Dim codtipo As String
        Dim numero As String
        Dim fecha As String
        Dim observ As String
        Dim prefijo As String
        Dim pre As Array
        Dim origen As String
        Dim branch As String

        cmbtipo = aForm.Items.Item("cmbtipo").Specific
        txtnumero = aForm.Items.Item("txtnumero").Specific
        txtfecha = aForm.Items.Item("txtfecha").Specific
        txtobserv = aForm.Items.Item("txtobserv").Specific
        cmbprefijo = aForm.Items.Item("cmbprefijo").Specific
        cmbindic = aForm.Items.Item("cmbindic").Specific
        cmborigen = aForm.Items.Item("cmborigen").Specific
        cmbBran = aForm.Items.Item("cmbBran").Specific

        ' A combo with nothing selected, or a number that is empty or not numeric, fails here
        ' and is reported as missing data.
        Try
            ' When the indicator combo is hidden, an empty indicator is saved.
            If Fg_indicador = True Or cmborigen.Selected.Value = "C" Then

                indicador = cmbindic.Selected.Value.ToString

            Else
                indicador = "" ''Solo Indicador Compra
            End If
            codtipo = cmbtipo.Selected.Value.ToString
            ' numero is a String, so the CInt result is stored back as text and converted again
            ' when OBJSCORE is called.
            numero = CInt(txtnumero.String)
            fecha = txtfecha.String
            observ = txtobserv.String
            prefijo = cmbprefijo.Selected.Value.ToString
            origen = cmborigen.Selected.Value.ToString
            branch = cmbBran.Selected.Value.ToString
            ' A prefix such as "1-5" splits into pre(0) "1", which must equal the type code, and
            ' pre(1) "5", which is passed as the folio part on insert and update.
            pre = Split(prefijo, "-", -1, CompareMethod.Text)

            If pre(0) <> codtipo Then
                App.MessageBox("Folio no corresponde a Tipo de Documento" & vbNewLine & "Verifique ...", 1, "Ok")
                Return -1
            End If
        Catch errores As Exception
            System.Windows.Forms.MessageBox.Show("Faltan datos por ingresar, favor verificar")
            Return -1
        End Try

        ' Origin "C" accepts only type code "1". A failure returns -1 before anything is written.
        If origen = "C" And codtipo <> "1" Then
            App.MessageBox("Si el Origen es Compras, Solo puede Ingresar Facturas." & vbNewLine & "Verifique ...", 1, "Ok")
            Return -1
        End If

        ' modo is shared form state: "M" updates, "E" deletes using only the key fields, and any
        ' other value inserts.
        If modo = "M" Then
            numvalida = OBJSCORE.UpdateNulos(codtipo, 0, CInt(numero), OBJSCORE.Getfecha(fecha), " ", observ, pre(1), indicador, origen, branch)

        ElseIf modo = "E" Then
            numvalida = OBJSCORE.DeleteNulos(codtipo, 0, CInt(numero), origen, branch)
        Else
            numvalida = OBJSCORE.InsertNulos(codtipo, 0, CInt(numero.ToString), OBJSCORE.Getfecha(fecha.ToString), " ", observ, pre(1), indicador.ToString, origen.ToString, branch.ToString)
        End If
        Return numvalida

    End Function
    Private Sub Admin_frmclamnt(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)
        Dim numvalida As Integer
        ' Acts only after the click has been processed (Before_Action False) and only for the
        ' cmdOK button.
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmclamnt")

            ' Actualizo alternates the button's role. After a save it is True, so the next click
            ' resets it and closes the form instead of saving again.
            If Actualizo = True Then
                Actualizo = False
                frm.Close()
                Exit Sub
            ElseIf Actualizo = False Then
                numvalida = Actualiza_Clasificacion(FormUID, pVal, BubbleEvent)

                ' Only "A" and "M" report a count, so a delete or any other modo shows no status
                ' message.
                Select Case modo

                    Case "A"
                        App.StatusBar.SetText("(" & numvalida & ") Registro(s) Insertado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                    Case "M"
                        App.StatusBar.SetText("(" & numvalida & ") Registro(s) Actualizado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                End Select

                Actualizo = True
                Dim oBoton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific

                ' Relabelling the button signals that the next click closes the form.
                oBoton.Caption = "OK"

            End If

        End If

    End Sub

End Class
