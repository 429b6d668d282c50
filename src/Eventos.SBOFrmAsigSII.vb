' Runs an SAP Business One add-in's handlers for a matrix form built from a layout file and for
' the context menus of two other forms. A right-click on the matrix row column of frmmnt3327 or
' frmmnt3328 adds "add line" and "delete line" entries before the menu opens, and removes them
' once it has been handled. CreaFormSBOFrmAsigSII loads the SBOFrmAsigSII layout and binds six
' user data sources to its matrix. It links a choose-from-list to col4, loads the rows and adds a
' blank row. The item event handler uses the btnAct caption as the unsaved-edits flag:
' "Actualizar" means pending edits and "OK" means saved. The shared FlagSalida decides whether
' closing the form asks to save.
Imports System.Xml

Partial Public Class Eventos

#Region "ClickDerecho"

    'Manejador de evento click derecho. genera menu con opciones de agregar y eliminar linea en matrices
    Private Sub SBO_Application_RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean) Handles App.RightClickEvent

        Try

            ' Only these two form UIDs are handled; right-clicks on any other form pass through
            ' untouched.
            Select Case eventInfo.FormUID

                Case "frmmnt3327"
                    ' Entries are offered only for a right-click on the "mtx" matrix in its row
                    ' column ("V_-1" on this form, "V_0" on the next).
                    If eventInfo.ColUID = "V_-1" And eventInfo.ItemUID = "mtx" Then
                        ' The event arrives twice: before the menu opens the entries are added,
                        ' and after it has been handled they are taken out again.
                        If eventInfo.BeforeAction = True Then
                            Dim oForm As SAPbouiCOM.Form
                            Dim oItem As SAPbouiCOM.MenuItem
                            Dim oMenus As SAPbouiCOM.Menus
                            Dim oCreationPackage As SAPbouiCOM.MenuCreationParams
                            oForm = App.Forms.Item(eventInfo.FormUID)
                            Try
                                ' A disabled matrix gets no entries, so lines cannot be added or
                                ' removed while it is locked.
                                If oForm.Items.Item("mtx").Enabled = True Then
                                    oCreationPackage = App.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
                                    oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
                                    oCreationPackage.UniqueID = "AddLineLL"
                                    oCreationPackage.String = "Agrega linea..."
                                    oCreationPackage.Enabled = True
                                    ' Both entries are added as submenus of "1280", and that same
                                    ' submenu list is the one cleared in the after-action branch.
                                    oItem = App.Menus.Item("1280")
                                    oMenus = oItem.SubMenus
                                    oMenus.AddEx(oCreationPackage)

                                    oCreationPackage = App.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
                                    oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
                                    oCreationPackage.UniqueID = "DelLineLL"
                                    oCreationPackage.String = "Eliminar linea..."
                                    oCreationPackage.Enabled = True
                                    oItem = App.Menus.Item("1280")
                                    oMenus = oItem.SubMenus
                                    oMenus.AddEx(oCreationPackage)

                                End If
                            Catch ex As Exception
                                App.MessageBox(ex.Message)
                            End Try
                        Else
                            ' Removing the entries after each right-click keeps them out of the
                            ' menu for later right-clicks.
                            Try
                                Dim oItem As SAPbouiCOM.MenuItem
                                oItem = App.Menus.Item("1280") 'Data'
                                ' The Exists checks make removal do nothing when the before-action
                                ' branch skipped the add, for instance on a disabled matrix.
                                If oItem.SubMenus.Exists("AddLineLL") Then
                                    oItem.SubMenus.Remove(oItem.SubMenus.Item("AddLineLL"))
                                End If

                                If oItem.SubMenus.Exists("DelLineLL") Then
                                    oItem.SubMenus.Remove(oItem.SubMenus.Item("DelLineLL"))
                                End If
                            Catch ex As Exception
                                App.MessageBox(ex.Message)
                            End Try

                        End If
                    End If

                ' Same pattern as frmmnt3327, but with the "2" suffixed IDs, so entries added for
                ' one form are never removed by the other form's handler.
                Case "frmmnt3328"
                    If eventInfo.ColUID = "V_0" And eventInfo.ItemUID = "mtx" Then
                        If eventInfo.BeforeAction = True Then
                            Dim oForm As SAPbouiCOM.Form
                            Dim oItem As SAPbouiCOM.MenuItem
                            Dim oMenus As SAPbouiCOM.Menus
                            Dim oCreationPackage As SAPbouiCOM.MenuCreationParams
                            oForm = App.Forms.Item(eventInfo.FormUID)
                            Try
                                If oForm.Items.Item("mtx").Enabled = True Then
                                    oCreationPackage = App.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
                                    oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
                                    oCreationPackage.UniqueID = "AddLineLL2"
                                    oCreationPackage.String = "Agrega linea..."
                                    oCreationPackage.Enabled = True
                                    oItem = App.Menus.Item("1280")
                                    oMenus = oItem.SubMenus
                                    oMenus.AddEx(oCreationPackage)

                                    oCreationPackage = App.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
                                    oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
                                    oCreationPackage.UniqueID = "DelLineLL2"
                                    oCreationPackage.String = "Eliminar linea..."
                                    oCreationPackage.Enabled = True
                                    oItem = App.Menus.Item("1280")
                                    oMenus = oItem.SubMenus
                                    oMenus.AddEx(oCreationPackage)
                                End If
                            Catch ex As Exception
                                App.MessageBox(ex.Message)
                            End Try
                        Else
                            Try
                                Dim oItem As SAPbouiCOM.MenuItem
                                oItem = App.Menus.Item("1280") 'Data'

                                If oItem.SubMenus.Exists("AddLineLL2") Then
                                    oItem.SubMenus.Remove(oItem.SubMenus.Item("AddLineLL2"))
                                End If

                                If oItem.SubMenus.Exists("DelLineLL2") Then
                                    oItem.SubMenus.Remove(oItem.SubMenus.Item("DelLineLL2"))
                                End If

                            Catch ex As Exception
                                App.MessageBox(ex.Message)
                            End Try
                        End If
                    End If

            End Select

        Catch ex As Exception
            ' Errors raised outside the inner Try blocks, such as reading eventInfo, end here with
            ' the stack trace shown to the user.
            App.MessageBox("Pila de ejecucion: " + ex.StackTrace + " Descripcion del Error:" + ex.Message)
        End Try

    End Sub

#End Region

#Region "MatrizAsigSII"

    'Agrega Choose From List 
    Private Sub AddChooseFromList(ByRef frm As SAPbouiCOM.Form)

        Try

            Dim oCFLs As SAPbouiCOM.ChooseFromListCollection
            Dim oCFL As SAPbouiCOM.ChooseFromList
            Dim oCFLCreationParams As SAPbouiCOM.ChooseFromListCreationParams


            oCFLs = frm.ChooseFromLists
            oCFLCreationParams = App.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_ChooseFromListCreationParams)

            oCFLCreationParams.MultiSelection = False
            oCFLCreationParams.ObjectType = "138"
            oCFLCreationParams.UniqueID = "CFL1"
            ' Registers a single-selection list under the UID "CFL1". CreaFormSBOFrmAsigSII
            ' attaches col4 to it by that UID, so this must run before that column is configured.
            oCFL = oCFLs.Add(oCFLCreationParams)

        Catch ex As Exception
            App.MessageBox("Error: " + ex.Message)
        End Try

    End Sub

    'Crea formulario SBOFrmAsigSII
    Private Sub CreaFormSBOFrmAsigSII()

        Try

            Dim sPathModal As String
            Dim xmlDoc As New XmlDocument

            'carga formulario (si esta abierto selecciona el formulario)
            For Each fr As SAPbouiCOM.Form In App.Forms
                Select Case fr.UniqueID
                    Case "SBOFrmAsigSII"
                        fr.Visible = True
                        fr.Select()
                        Exit Sub
                End Select
            Next

            'elimina formulario
            For Each fr As SAPbouiCOM.Form In App.Forms
                If fr.UniqueID = "SBOFrmAsigSII" Then
                    fr.Select()
                    fr.Close()
                    Exit Sub
                End If
            Next

            'crea formulario
            sPathModal = System.Windows.Forms.Application.StartupPath & "\SBOFrmAsigSII.srf"
            xmlDoc.Load(sPathModal)
            App.LoadBatchActions(xmlDoc.InnerXml)

            Dim frmSBOFrmAsigSII As SAPbouiCOM.Form = App.Forms.Item("SBOFrmAsigSII")
            ' Freezing stops the screen from redrawing through all the setup steps until
            ' Freeze(False) near the end.
            frmSBOFrmAsigSII.Freeze(True)

            frmSBOFrmAsigSII.EnableMenu("1281", False)
            frmSBOFrmAsigSII.EnableMenu("1282", False)
            frmSBOFrmAsigSII.EnableMenu("1288", False)
            frmSBOFrmAsigSII.EnableMenu("1289", False)
            frmSBOFrmAsigSII.EnableMenu("1290", False)
            frmSBOFrmAsigSII.EnableMenu("1291", False)

            'crea datasource
            Dim UserDS As SAPbouiCOM.UserDataSources
            ' Each matrix column gets a user data source of the same name, 254 long. These must
            ' exist before the SetBound calls, which bind each column to its source by name.
            UserDS = frmSBOFrmAsigSII.DataSources.UserDataSources()
            UserDS.Add("col0", 8, 254)
            UserDS.Add("col1", 8, 254)
            UserDS.Add("col2", 9, 254)
            UserDS.Add("col3", 8, 254)
            UserDS.Add("col4", 9, 254)
            UserDS.Add("col5", 8, 254)

            'configura columnas
            Dim oMatrix As SAPbouiCOM.Matrix
            Dim oColumn As SAPbouiCOM.Column
            oMatrix = frmSBOFrmAsigSII.Items.Item("mtx").Specific
            oColumn = oMatrix.Columns.Item("col0")
            oColumn = oMatrix.Columns.Item("col1")
            ' col1 is limited to two values: "V" (VENTA) and "C" (COMPRA).
            oColumn.ValidValues.Add("V", "VENTA")
            oColumn.ValidValues.Add("C", "COMPRA")
            oColumn = oMatrix.Columns.Item("col2")
            oColumn = oMatrix.Columns.Item("col3")
            oColumn = oMatrix.Columns.Item("col4")
            oColumn = oMatrix.Columns.Item("col5")

            'asignacion de campos
            oMatrix.Columns.Item("col0").DataBind.SetBound(True, "", "col0")
            oMatrix.Columns.Item("col1").DataBind.SetBound(True, "", "col1")
            oMatrix.Columns.Item("col2").DataBind.SetBound(True, "", "col2")
            oMatrix.Columns.Item("col3").DataBind.SetBound(True, "", "col3")
            oMatrix.Columns.Item("col4").DataBind.SetBound(True, "", "col4")
            oMatrix.Columns.Item("col5").DataBind.SetBound(True, "", "col5")

            ' col5 stays read-only: its value arrives only from the choose-from-list handler,
            ' which copies the second column of the chosen record into it.
            oMatrix.Columns.Item("col1").Editable = True
            oMatrix.Columns.Item("col2").Editable = True
            oMatrix.Columns.Item("col3").Editable = True
            oMatrix.Columns.Item("col4").Editable = True
            oMatrix.Columns.Item("col5").Editable = False

            frmSBOFrmAsigSII.State = SAPbouiCOM.BoFormStateEnum.fs_Maximized
            ' The list must be registered before col4 refers to "CFL1". Choosing a record puts its
            ' "Code" into col4.
            AddChooseFromList(frmSBOFrmAsigSII)

            'asociar chooselist al numero de asiento
            Dim oColumnLmt As SAPbouiCOM.Column
            oColumnLmt = oMatrix.Columns.Item("col4")
            oColumnLmt.ChooseFromListUID = "CFL1"
            oColumnLmt.ChooseFromListAlias = "Code"

            ' CargaDatos runs after the columns are bound, so whatever it writes lands in the
            ' configured matrix. The blank row is then appended after those rows.
            CargaDatos()

            ' The trailing empty row is where the user types a new line. Because it is empty, the
            ' save loop skips it.
            oMatrix.AddRow(1) 'agrega linea en blanco 
            oMatrix.AutoResizeColumns()

            frmSBOFrmAsigSII.Freeze(False)
            frmSBOFrmAsigSII.Visible = True

        Catch ex As Exception
            App.MessageBox("Mensaje: " + ex.Message + " Pila: " + ex.StackTrace)
        End Try

    End Sub

    'Manejador de eventos de formulario SBOFrmAsigSII
    Private Sub App_ItemEvent_SBOFrmAsigSII(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Try

            ' All the main handling happens after the event is processed. The before-action branch
            ' below only tracks edits and guards closing.
            If pVal.BeforeAction = False Then

                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD Then
                    ' Each new load turns the close prompt back on, since Cancel or a prior close
                    ' may have left FlagSalida True.
                    FlagSalida = False
                ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "btnAct" Then

                    Dim oForm As SAPbouiCOM.Form
                    oForm = App.Forms.Item("SBOFrmAsigSII")
                    Dim oButton As SAPbouiCOM.Button
                    oButton = oForm.Items.Item("btnAct").Specific

                    ' "OK" means there is nothing left to save, so pressing the button just
                    ' closes. Any other caption runs the save.
                    If oButton.Caption = "OK" Then
                        oForm.Close()
                    Else

                        'variables temporales para lectura de matriz
                        Dim strCol1, strCol2, strCol3, strCol4 As String
                        Dim intNumReg, intCount As Integer

                        strCol1 = ""
                        strCol2 = ""
                        strCol3 = ""
                        strCol4 = ""


                        Dim oUDS As SAPbouiCOM.UserDataSources
                        oUDS = oForm.DataSources.UserDataSources

                        'borra registros 
                        OBJSCORE.DeleteZOIDCSII()

                        Dim oMtx As SAPbouiCOM.Matrix
                        oMtx = oForm.Items.Item("mtx").Specific
                        ' When RowCount is 0, the delete above still runs and nothing is inserted,
                        ' so the stored records end up empty.
                        intNumReg = oMtx.RowCount

                        'proceso batch de registros 
                        If intNumReg > 0 Then
                            For intCount = 1 To intNumReg
                                ' GetLineData copies the row's values into the bound user data
                                ' sources, which is why the values are then read through oUDS
                                ' rather than from the matrix.
                                oMtx.GetLineData(intCount)
                                strCol1 = oUDS.Item("col1").Value
                                strCol2 = oUDS.Item("col2").Value
                                strCol3 = oUDS.Item("col3").Value
                                strCol4 = oUDS.Item("col4").Value

                                ' Only rows with col1 to col4 all filled are saved, and col0 and
                                ' col5 are never written. For example, with 3 rows where row 2
                                ' lacks col3, only rows 1 and 3 are inserted, and the trailing
                                ' blank row is always skipped.
                                If strCol1 <> "" And strCol2 <> "" And strCol3 <> "" And strCol4 <> "" Then
                                    'graba registros de matriz 
                                    OBJSCORE.InsertZOIDCSII(strCol1, strCol2, strCol3, strCol4)

                                End If
                            Next intCount

                            App.StatusBar.SetText("Operacion exitosa...", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                            BubbleEvent = False

                        End If


                        'cambia texto del boton 
                        oButton.Caption = "OK"
                    End If

                ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "btnCancel" Then
                    Dim oForm As SAPbouiCOM.Form
                    oForm = App.Forms.Item("SBOFrmAsigSII")
                    ' Setting FlagSalida before Close makes the before-close branch skip the save
                    ' prompt, so Cancel discards edits silently.
                    FlagSalida = True
                    oForm.Close()

                ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST And pVal.ItemUID = "mtx" And pVal.ColUID = "col4" Then


                    'metodo chooselist para matrices 
                    Dim oForm As SAPbouiCOM.Form
                    oForm = App.Forms.Item("SBOFrmAsigSII")
                    Dim oUDS As SAPbouiCOM.UserDataSources
                    oUDS = oForm.DataSources.UserDataSources
                    Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
                    ' For a choose-from-list event, pVal also carries the selected records, read
                    ' through this interface.
                    oCFLEvento = pVal
                    Dim strID, strAsiento As String
                    Dim oDataTable As SAPbouiCOM.DataTable
                    oDataTable = oCFLEvento.SelectedObjects
                    Try
                        ' MultiSelection is off, so only row 0 of the selection is read. Column 0
                        ' goes to col4 and column 1 to col5. With nothing chosen there is no
                        ' selection to read, and the row is left as it was.
                        strID = oDataTable.GetValue(0, 0)
                        strAsiento = oDataTable.GetValue(1, 0)
                    Catch ex As Exception
                        Exit Sub
                    End Try

                    Dim oMtx As SAPbouiCOM.Matrix
                    oMtx = oForm.Items.Item("mtx").Specific
                    ' The row is loaded into the data sources, col4 and col5 are overwritten, and
                    ' SetLineData writes all the sources back to the same row. The other columns
                    ' keep the values they already had.
                    oMtx.GetLineData(pVal.Row)
                    oUDS.Item("col4").Value = strID
                    oUDS.Item("col5").Value = strAsiento
                    oMtx.SetLineData(pVal.Row)
                    ' A chosen entry is an edit, as a typed one is.
                    Dim oButton As SAPbouiCOM.Button
                    oButton = oForm.Items.Item("btnAct").Specific
                    oButton.Caption = "Actualizar"

                    ' Once the chosen row has all five columns filled, the sources are cleared and
                    ' AddRow adds a blank row from those empty values. This keeps a fresh input
                    ' line at the bottom.
                    If oUDS.Item("col1").Value <> "" And oUDS.Item("col2").Value <> "" And oUDS.Item("col3").Value <> "" And oUDS.Item("col4").Value <> "" And oUDS.Item("col5").Value <> "" Then
                        oUDS.Item("col1").Value = ""
                        oUDS.Item("col2").Value = ""
                        oUDS.Item("col3").Value = ""
                        oUDS.Item("col4").Value = ""
                        oUDS.Item("col5").Value = ""
                        oMtx.AddRow()
                    End If


                End If
            Else
                ' Every key press or list choice on the form, caught before it is handled, marks
                ' the form as having unsaved edits. The close prompt below depends on this.
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_KEY_DOWN Or pVal.EventType = SAPbouiCOM.BoEventTypes.et_COMBO_SELECT Then
                    Dim oForm As SAPbouiCOM.Form
                    oForm = App.Forms.Item("SBOFrmAsigSII")
                    Dim oButton As SAPbouiCOM.Button
                    oButton = oForm.Items.Item("btnAct").Specific
                    oButton.Caption = "Actualizar"

                ElseIf FlagSalida = False Then

                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then

                        Dim oForm As SAPbouiCOM.Form
                        oForm = App.Forms.Item("SBOFrmAsigSII")
                        Dim oButton As SAPbouiCOM.Button
                        oButton = oForm.Items.Item("btnAct").Specific
                        ' The prompt appears only when the form has pending edits. MessageBox
                        ' returns 1, 2 or 3 for the first, second or third button.
                        If oButton.Caption = "Actualizar" Then
                            Dim strMsg As Integer
                            strMsg = App.MessageBox("¿Desea grabar las modificaciones?", 3, "&Yes!", "&No", "&Cancelar")

                            ' Yes saves through btnAct and lets the close go ahead, No closes
                            ' without saving, and Cancel keeps the form open.
                            If strMsg = 1 Then
                                ' Clicking btnAct while its caption is "Actualizar" runs the full
                                ' save path above before the close goes ahead.
                                oForm.Items.Item("btnAct").Click()
                                FlagSalida = True
                            ElseIf strMsg = 3 Then
                                FlagSalida = False
                                BubbleEvent = False
                            Else
                                FlagSalida = True
                            End If

                        Else
                            ' With no pending edits the close is allowed at once, without a
                            ' prompt.
                            FlagSalida = True
                        End If

                    End If


                End If

            End If

        Catch ex As Exception
            ' Any failure in the handler, such as a missing item, is only shown in a message box,
            ' and the event goes on as BubbleEvent was left.
            App.MessageBox(ex.Message)
        End Try

    End Sub

#End Region

End Class
