' Code-behind for the "frmnulmnt" form, which records, updates and deletes entries for a document
' number (the Spanish texts call them nulos). Carga_Nulos builds the form from an .srf file, fills
' its combos from company data and binds the fields to user data sources. Admin_frmnulmnt then
' handles the form's events. Leaving the number field calls Valida_Nulos, which sets the shared
' modo and the OK button's caption. The OK and delete buttons pass through Actualiza_Nulos and
' Resetea_Formulario. The shared fields modo and Actualizo carry state between these events.
Imports System.Xml

Partial Public Class Eventos

    ''' <summary>
    ''' Every branch below acts only when Before_Action is False, so it runs after the client has
    ''' already handled the event.
    ''' </summary>
    Private Sub Admin_frmnulmnt(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_LOST_FOCUS And pVal.ItemUID = "txtnumero" And pVal.Before_Action = False Then
            Dim oedit_pk As SAPbouiCOM.EditText
            Dim ocombo_ORI As SAPbouiCOM.ComboBox
            Dim ocombo_TIP As SAPbouiCOM.ComboBox
            Dim ocombo_Sucu As SAPbouiCOM.ComboBox
            Dim PK As String
            'Se obtienen los controles
            frm = App.Forms.Item("frmnulmnt")
            oedit_pk = frm.Items.Item("txtnumero").Specific
            ocombo_TIP = frm.Items.Item("cmbtipo").Specific
            ocombo_ORI = frm.Items.Item("cmborigen").Specific
            ocombo_Sucu = frm.Items.Item("cmbBran").Specific
            'Se obtiene el valor de la llave primaria / Código
            PK = oedit_pk.String
            ' The lookup runs only when a number is typed and the type, origin and branch combos
            ' all have a selection with a non-empty branch value; otherwise the button caption is
            ' left as it was.
            If PK <> "" AndAlso Not IsNothing(ocombo_TIP.Selected) AndAlso Not IsNothing(ocombo_ORI.Selected) AndAlso Not IsNothing(ocombo_Sucu.Selected) AndAlso ocombo_Sucu.Selected.Value <> "" Then
                ' Valida_Nulos returns the mode. "A" is treated as a new record (caption "Crear"),
                ' and any other value as an existing one (caption "Actualizar").
                modo = Valida_Nulos(FormUID, pVal, BubbleEvent)
                If modo = "A" Then
                    Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                    oButton.Caption = "Crear"
                    ' Clearing Actualizo means a new lookup cancels the close that a previous
                    ' update had armed on the OK button.
                    Actualizo = False
                Else
                    Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                    oButton.Caption = "Actualizar"
                    Actualizo = False
                End If
            Else

            End If
        Else
            ' Reached for any event other than a lost focus on txtnumero; the delete and OK checks
            ' below are independent Ifs on different item IDs.
            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdElim" And pVal.Before_Action = False Then
                frm = App.Forms.Item("frmnulmnt")
                Dim ocombo_suc As SAPbouiCOM.ComboBox
                ocombo_suc = frm.Items.Item("cmbBran").Specific
                Dim suc As String
                ' The shared mode is set to "E" before Actualiza_Nulos runs, replacing whatever
                ' the last lookup returned.
                modo = "E"

                suc = ocombo_suc.Selected.Description.ToString()
                If suc <> "" Then
                    Dim result As Integer
                    result = Actualiza_Nulos(FormUID, pVal, BubbleEvent)
                    ' Only a positive count counts as success; zero or a negative result both show
                    ' the error message.
                    If result > 0 Then
                        App.StatusBar.SetText("(" & result & ") " & "Registro Eliminado", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        ' After a successful delete the button is hidden again, as on a freshly
                        ' loaded form, and the form is reset for the next entry.
                        frm.Items.Item("cmdElim").Enabled = False
                        frm.Items.Item("cmdElim").Visible = False

                        Resetea_Formulario(FormUID, pVal, BubbleEvent)
                    Else
                        App.StatusBar.SetText("Error al eliminar Registro ", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    End If
                Else
                    App.MessageBox("Debe Indicar la sucursal")
                End If

            End If
            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
                frm = App.Forms.Item("frmnulmnt")
                Dim ocombo_suc As SAPbouiCOM.ComboBox
                ocombo_suc = frm.Items.Item("cmbBran").Specific
                ' Actualizo makes OK a two-step action. After an update the caption becomes "OK",
                ' and the next click only clears the flag and closes the form without saving
                ' again.
                If Actualizo = True Then
                    Actualizo = False
                    frm.Close()
                    Exit Sub
                ElseIf Actualizo = False Then
                    Dim suc As String

                    ' Unlike the delete branch, a missing branch selection is turned into an empty
                    ' string, so it leads to the "Debe Indicar la sucursal" message.
                    suc = If(IsNothing(ocombo_suc.Selected), "", ocombo_suc.Selected.Description.ToString())
                    If suc <> "" Then
                        Dim result As Integer
                        result = Actualiza_Nulos(FormUID, pVal, BubbleEvent)
                        ' A negative result leaves silently with the form untouched; zero still
                        ' continues and is reported as "(0)".
                        If result < 0 Then
                            Exit Sub
                        End If
                        ' Only "A" and "M" give feedback. Any other mode, such as "E" left over
                        ' from a failed delete, saves via Actualiza_Nulos but shows nothing and
                        ' keeps the form as is.
                        Select Case modo
                            Case "A"
                                App.StatusBar.SetText("(" & result & ") " & "Registro(s) Insertado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                                Resetea_Formulario(FormUID, pVal, BubbleEvent)
                            Case "M"
                                App.StatusBar.SetText("(" & result & ") " & "Registro(s) Actualizado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                                Actualizo = True
                                Resetea_Formulario(FormUID, pVal, BubbleEvent)
                                Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                                oButton.Caption = "OK"
                        End Select
                    Else
                        App.MessageBox("Debe Indicar la sucursal")
                    End If
                End If

            Else

            End If
        End If
    End Sub
#Region "Funciones de Carga"
    ''' <summary>
    ''' Callers must invoke this before any event on "frmnulmnt" can be handled, because the form
    ''' and its data sources only exist after it runs. Every failure path closes the form or exits
    ''' before it is made visible.
    ''' </summary>
    Private Sub Carga_Nulos()
        Dim xmlParams As New XmlDocument
        Dim strxmlParams As String
        Dim sPath As String
        Dim i As Integer

        ' This local frm shadows the class-level one used by Admin_frmnulmnt; the handler fetches
        ' the form by its ID instead.
        Dim frm As SAPbouiCOM.Form
        Dim ocombo_ori As SAPbouiCOM.ComboBox
        Dim ocombo_tip As SAPbouiCOM.ComboBox
        Dim ocombo_prefijo As SAPbouiCOM.ComboBox

        Dim ocombo_indic As SAPbouiCOM.ComboBox
        Dim dtIndices As DataTable
        Dim Prefijo As String
        Dim indice As String
        Dim ocombo_Suc As SAPbouiCOM.ComboBox
        Dim Tabla_sucu As DataTable
        OBJSCORE.VerificaZNul()
        ' Fg_indicador decides further down whether the indicator combo and its label are shown.
        Me.Fg_indicador = OBJSCORE.Imprime_Indicador

        Try
            sPath = System.Windows.Forms.Application.StartupPath & "\frmnulmnt.srf"
            xmlParams.Load(sPath)
            Try
                strxmlParams = xmlParams.InnerXml
                ' If the batch load fails, the routine exits without a message and no form is
                ' opened.
                App.LoadBatchActions(strxmlParams)
                xmlParams.InnerXml = strxmlParams
            Catch ex As Exception
                Exit Sub
            End Try

            frm = App.Forms.Item("frmnulmnt")
            frm.DataSources.UserDataSources.Add("txtnumero", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            frm.DataSources.UserDataSources.Add("txtfecha", SAPbouiCOM.BoDataType.dt_DATE, 254)
            frm.DataSources.UserDataSources.Add("txtobserv", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 40)
            frm.DataSources.UserDataSources.Add("cmborigen", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)
            frm.DataSources.UserDataSources.Add("cmbindic", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)
            frm.DataSources.UserDataSources.Add("cmbtipo", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)
            frm.DataSources.UserDataSources.Add("cmbprefijo", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)
            frm.DataSources.UserDataSources.Add("cmbBran", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)

        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message)
            ' frm is still Nothing when the failure happened before App.Forms.Item, so the form is
            ' closed only when it was already fetched.
            If Not IsNothing(frm) Then frm.Close()
            Exit Sub
        End Try
        ocombo_ori = frm.Items.Item("cmborigen").Specific
        ocombo_ori.ValidValues.Add("V", "Ventas")
        ocombo_ori.ValidValues.Add("C", "Compras")
        ocombo_ori.Select("V", SAPbouiCOM.BoSearchKey.psk_ByValue)

        ocombo_indic = frm.Items.Item("cmbindic").Specific

        ocombo_Suc = frm.Items.Item("cmbBran").Specific


        Tabla_sucu = New DataTable()
        ' Each branch row supplies BPLId as the combo value and NOMBRE as its description, and the
        ' first one is preselected when any exist.
        Tabla_sucu = OBJSCORE.GetSucursalesUsuario(UsuarioSap, sBranchActivo, False)
        For i = 0 To Tabla_sucu.Rows.Count - 1
            ocombo_Suc.ValidValues.Add(Tabla_sucu.Rows(i).Item("BPLId").ToString, Tabla_sucu.Rows(i).Item("NOMBRE").ToString)
        Next
        If Tabla_sucu.Rows.Count > 0 Then
            ocombo_Suc.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
        End If
        ' When branches are not active, focus is moved to the observation field before the branch
        ' label and combo are hidden.
        If sBranchActivo <> "Y" Then
            frm.Items.Item("txtobserv").Click()
            frm.Items.Item("txtSuc").Visible = False
            frm.Items.Item("cmbBran").Visible = False
        End If

        ' The empty "Sin Indicador" entry is added in both branches, so the Select("") below
        ' always finds a value.
        dtIndices = OBJSCORE.GetUnaTabla("OIDC", "")
        If dtIndices.Rows.Count <> 0 Then
            ocombo_indic.ValidValues.Add("", "Sin Indicador")
            For i = 0 To dtIndices.Rows.Count - 1
                ocombo_indic.ValidValues.Add(dtIndices.Rows(i).Item("Code").ToString, dtIndices.Rows(i).Item("Name").ToString)
            Next
        Else
            ocombo_indic.ValidValues.Add("", "Sin Indicador")
        End If
        ocombo_indic.Select("", SAPbouiCOM.BoSearchKey.psk_ByValue)

        ocombo_tip = frm.Items.Item("cmbtipo").Specific
        ' The value "A" continues the sequence after "9" so every document type keeps a
        ' one-character key.
        ocombo_tip.ValidValues.Add("1", "Factura")
        ocombo_tip.ValidValues.Add("2", "Nota de Crédito")
        ocombo_tip.ValidValues.Add("3", "Nota de Débito")
        ocombo_tip.ValidValues.Add("4", "Factura Exenta")
        ocombo_tip.ValidValues.Add("5", "Factura Exportación")
        ocombo_tip.ValidValues.Add("6", "Boleta")
        ocombo_tip.ValidValues.Add("7", "Boleta Exenta")
        ocombo_tip.ValidValues.Add("8", "Factura Anticipo")
        ocombo_tip.ValidValues.Add("9", "Nota Débito Export")
        ocombo_tip.ValidValues.Add("A", "Nota Crédito Export")
        ocombo_tip.Select("1", SAPbouiCOM.BoSearchKey.psk_ByValue)

        ' Se bindean los controles
        Dim oEdit_Num As SAPbouiCOM.EditText
        Dim oEdit_fecha As SAPbouiCOM.EditText
        Dim oedit_obser As SAPbouiCOM.EditText
        oEdit_Num = frm.Items.Item("txtnumero").Specific
        oEdit_fecha = frm.Items.Item("txtfecha").Specific
        oedit_obser = frm.Items.Item("txtobserv").Specific

        Dim SqlPrefijos As String
        ' Only the identifier quoting differs between engines. Both filters drop '*' prefixes and
        ' warehouses, keep warehouses flagged U_LvBodFg = 'Y', and sort by U_Tipo.
        Select Case Generales.Motor
            Case "SQL"
                SqlPrefijos = " where U_FolPref <> '*' and F.U_WhsCode <> '*' and W.U_LvBodFg = 'Y' ORDER BY U_Tipo"
            Case "HANA"
                SqlPrefijos = " where ""U_FolPref"" <> '*' and F.""U_WhsCode"" <> '*' and W.""U_LvBodFg"" = 'Y' ORDER BY ""U_Tipo"""
        End Select
        Dim DtPrefijos As Data.DataTable
        DtPrefijos = OBJSCORE.GetPrefijos(SqlPrefijos)

        ocombo_prefijo = frm.Items.Item("cmbprefijo").Specific

        ' Without any prefix rows the form is closed, since no number could be assigned a prefix.
        If DtPrefijos.Rows.Count = 0 Then
            App.MessageBox("No Existen Prefijos Asignados a Bodegas" & vbNewLine & _
                                "o Bodegas sin Asignar a Ventas. Verifique Opciones :" & vbNewLine & _
                                "- Asignación de Bodegas" & vbNewLine & _
                                "- Asignación Folio / Bodegas")
            App.Forms.Item("frmnulmnt").Close()
            Exit Sub
        Else

            For i = 0 To DtPrefijos.Rows.Count - 1
                ' The value joins document type and prefix, e.g. U_Tipo 1 and U_FolPref F give
                ' "1-F". The description is cut to 30 characters, so "Bod:01/" followed by a
                ' 35-character description keeps only its first 23 characters.
                Prefijo = DtPrefijos.Rows(i).Item("U_Tipo") & "-" & DtPrefijos.Rows(i).Item("U_FolPref")
                indice = Mid("Bod:" & DtPrefijos.Rows(i).Item("U_WhsCode") & "/" & DtPrefijos.Rows(i).Item("U_Descrip"), 1, 30)
                Try
                    ' A second row with the same type and prefix makes Add throw. The warning is
                    ' shown and the loop continues, so the first row's description stays.
                    ocombo_prefijo.ValidValues.Add(Prefijo, indice)
                Catch except As Exception
                    App.MessageBox("Cuidado !! Prefijo (" & Prefijo & ") ya existe para otra serie" & vbNewLine & _
                                     "y mismo tipo de documento." & vbNewLine & _
                                     "Verifique en Asignación Folio/bodegas")

                End Try
            Next
        End If

        ' Each control is bound to the user data source of the same name added earlier.
        oEdit_Num.DataBind.SetBound(True, "", "txtnumero")
        oEdit_fecha.DataBind.SetBound(True, "", "txtfecha")
        oedit_obser.DataBind.SetBound(True, "", "txtobserv")
        ocombo_ori.DataBind.SetBound(True, "", "cmborigen")
        ocombo_indic.DataBind.SetBound(True, "", "cmbindic")
        ocombo_tip.DataBind.SetBound(True, "", "cmbtipo")
        ocombo_prefijo.DataBind.SetBound(True, "", "cmbprefijo")
        ' The defaults chosen before binding are applied again now that the combos are bound, so
        ' the selections go through their data sources.
        ocombo_ori.Select("V", SAPbouiCOM.BoSearchKey.psk_ByValue)
        ocombo_tip.Select("1", SAPbouiCOM.BoSearchKey.psk_ByValue)
        oedit_obser.String = "** N U L A **"
        ' Deshabilita el boton Eliminar 
        Dim oButtonE As SAPbouiCOM.Button = frm.Items.Item("cmdElim").Specific

        ' Delete starts hidden and disabled; OK starts as "Crear" until a number lookup changes
        ' it.
        frm.Items.Item("cmdElim").Enabled = False
        frm.Items.Item("cmdElim").Visible = False
        ' Cambia el boton OK 
        Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific

        oButton.Caption = "Crear"
        Try
            ' A failure while toggling the indicator items closes the form instead of showing it
            ' half configured.
            If Me.Fg_indicador Then
                frm.Items.Item("cmbindic").Visible = True
                frm.Items.Item("lblind").Visible = True
            Else
                frm.Items.Item("cmbindic").Visible = False
                frm.Items.Item("lblind").Visible = False
            End If
        Catch ex As Exception
            App.MessageBox("error : " & vbNewLine & ex.Message)
            App.Forms.Item("frmnulmnt").Close()
            Exit Sub
        End Try
        ' The form is shown only at the end, after all combos and bindings are in place.
        frm.Visible = True
    End Sub
#End Region

End Class
