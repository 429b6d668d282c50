' Tracks whether the "frmConfig" form has unsaved edits, and saves or closes it from the "cmdOK"
' button. The button caption acts as the dirty flag. Edits set it to "Actualizar" and clear
' Actualizo, while a successful save sets it to "OK" and sets Actualizo to True. Typed values are
' checked against the single row returned by OBJSCORE.GetZCON1(), so a field counts as changed
' only when it differs from the stored value. The first press of "cmdOK" saves through
' Actualiza_Configuracion, and a second press, with the caption now "OK", closes the form.
Partial Public Class Eventos

    Private Sub Admin_Configuracion_frmconfig(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' Combo selections mark the form dirty without testing BeforeAction, so they react in both
        ' the before and after phases of the event.
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_COMBO_SELECT And (pVal.ItemUID = "cmbnulo" Or pVal.ItemUID = "cmbndeb" Or pVal.ItemUID = "cmbndex" _
        Or pVal.ItemUID = "cmbncex" Or pVal.ItemUID = "cmbbolres" Or pVal.ItemUID = "cmbfactcom" _
        Or pVal.ItemUID = "cmbubcbol") Then
            frm = App.Forms.Item("frmConfig")
            Dim btn As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
            btn.Caption = "Actualizar"
            Actualizo = False
        Else
            ' The remaining cases run only in the after phase, when the client has already applied
            ' the user's input to the items read below.
            If pVal.BeforeAction = False Then
                ' Checkbox toggles count as changes without any comparison to stored values. Exit
                ' Sub keeps the later checks from running for the same event.
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And (pVal.ItemUID = "chkdecim" Or pVal.ItemUID = "chkshowin") Then
                    frm = App.Forms.Item("frmConfig")
                    Dim btn As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                    btn.Caption = "Actualizar"
                    Actualizo = False
                    Exit Sub

                End If
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_LOST_FOCUS And pVal.ItemUID = "txtsigcert" Then
                    Dim sigcert As String
                    Dim DT_ZCON As DataTable = OBJSCORE.GetZCON1()
                    ' The stored value is read only when exactly one configuration row exists.
                    ' With zero or several rows, sigcert stays Nothing, which VB compares as an
                    ' empty string, so any non-empty entry counts as a change.
                    If DT_ZCON.Rows.Count = 1 Then
                        sigcert = DT_ZCON.Rows(0).Item("U_Sig_Cert")
                    End If
                    frm = App.Forms.Item("frmConfig")
                    Dim eddSigcert As SAPbouiCOM.EditText = frm.Items.Item("txtsigcert").Specific
                    ' A cleared field is refilled with "1" before the comparison. Leaving it blank
                    ' therefore means "1" and is not a change when "1" is stored.
                    If eddSigcert.String = "" Then
                        eddSigcert.String = "1"
                    End If
                    Dim sigcertvar As Integer
                    Dim sigcerttxt As String = eddSigcert.String
                    Try
                        sigcertvar = eddSigcert.String
                        sigcerttxt = sigcertvar.ToString
                    Catch ex As InvalidCastException
                    End Try
                    ' Comparing the re-stringified integer means, for example, "01" typed against
                    ' a stored "1" is not a change. Non-numeric text is compared as typed.
                    If sigcert <> sigcerttxt Then
                        Dim btn As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                        btn.Caption = "Actualizar"
                        Actualizo = False
                    End If
                    Exit Sub
                End If
                ' This follows the txtsigcert pattern, but the text is compared verbatim, so " 5"
                ' and "5" differ. Any difference also asks the user to rerun table creation and
                ' verification.
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "txtivaexe" Then
                    Dim iva As String
                    Dim DT_ZCON As DataTable = OBJSCORE.GetZCON1()
                    If DT_ZCON.Rows.Count = 1 Then
                        iva = DT_ZCON.Rows(0).Item("U_Ivaexe").ToString
                    End If
                    frm = App.Forms.Item("frmConfig")
                    Dim eddIva As SAPbouiCOM.EditText = frm.Items.Item("txtivaexe").Specific
                    Dim ivavar As String
                    ivavar = eddIva.String.ToString
                    If (iva <> ivavar) Then
                        Dim btn As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                        btn.Caption = "Actualizar"
                        Actualizo = False
                        App.MessageBox("Este cambio altera algunas procesos: Ejecute opción Crear y Verificar tablas")
                    End If
                    Exit Sub
                End If
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "txtiva" Then
                    Dim iva As String
                    Dim DT_ZCON As DataTable = OBJSCORE.GetZCON1()
                    If DT_ZCON.Rows.Count = 1 Then
                        iva = DT_ZCON.Rows(0).Item("U_Iva").ToString
                    End If
                    frm = App.Forms.Item("frmConfig")
                    Dim eddIva As SAPbouiCOM.EditText = frm.Items.Item("txtiva").Specific
                    Dim ivavar As String
                    ivavar = eddIva.String.ToString
                    If (iva <> ivavar) Then
                        Dim btn As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                        btn.Caption = "Actualizar"
                        Actualizo = False
                        App.MessageBox("Este cambio altera algunas procesos: Ejecute opción Crear y Verificar tablas")
                        ' After the warning, focus moves to "txtsigcert". When that field later
                        ' loses focus, its own comparison runs.
                        frm.Items.Item("txtsigcert").Click(0)
                    End If
                    Exit Sub
                End If
                ' The Before_Action test repeats the outer BeforeAction check, so this branch runs
                ' only after the click.
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
                    Actualizo = False
                    frm = App.Forms.Item("frmConfig")
                    Dim btn As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                    ' Actualizo was cleared just above, so the caption decides here. "OK" means
                    ' the last save succeeded with no edits since, and the form closes.
                    If Actualizo = True Or btn.Caption = "OK" Then
                        Actualizo = False
                        frm.Close()
                        Exit Sub
                    Else
                        If Actualizo = False Then
                            Dim resultado As Integer
                            ' The returned count is reported below. A result of -1 exits early and
                            ' leaves the caption as "Actualizar", so the next press calls the save
                            ' again.
                            resultado = Actualiza_Configuracion(FormUID, pVal, BubbleEvent)
                            If resultado = -1 Then
                                Exit Sub
                            End If
                            ' modo picks the message. For example, a result of 1 in mode "M" shows
                            ' "(1) Registro(s) Actualizado(s)". Any other modo value shows nothing
                            ' and keeps the caption, so the next press saves again rather than
                            ' closing.
                            Select Case modo
                                Case "A"
                                    App.StatusBar.SetText("(" & resultado & ") Registro(s) Insertado(s)", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                                    Actualizo = True
                                    Dim btn1 As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                                    btn1.Caption = "OK"
                                Case "M"
                                    App.StatusBar.SetText("(" & resultado & ") Registro(s) Actualizado(s)", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                                    Actualizo = True
                                    Dim btn1 As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                                    btn1.Caption = "OK"
                            End Select
                        End If
                    End If
                End If
            End If
        End If
    End Sub


End Class
