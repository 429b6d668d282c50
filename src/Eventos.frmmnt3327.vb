' Builds and drives an SAP Business One form, frmmnt3327, along with a matrix-filling routine for
' a second form, SBOFrmAsigSII. CreaFormSBO_frmmnt3327 loads the form from an .srf XML file and
' binds its matrix columns and path field to user data sources. App_ItemEvent_frmmnt3327 then
' reacts to three buttons: close, save through GrabaArchivo3327, and browse, which starts
' GetNombreArchivo3327 on its own thread. That thread stores the chosen path in the "txtruta" data
' source and reads the file with LeeArchivo3327, so save uses whatever path browse last stored.
' CargaDatos reloads DttAsigSii from OBJSCORE and copies its rows into SBOFrmAsigSII's matrix
' through the shared frm field.
Imports SAPbouiCOM
Imports System.Xml
Imports System.Threading

Partial Public Class Eventos

#Region "Carga Datos"

    ''' <summary>
    ''' Refreshes DttAsigSii and rewrites the "mtx" matrix one row per DataTable row. When the table
    ''' comes back empty, nothing is cleared, so the matrix keeps its previous lines.
    ''' </summary>
    Private Sub CargaDatos()
        Dim mtxd As SAPbouiCOM.Matrix
        Dim uds As SAPbouiCOM.UserDataSources
        Dim i As Integer = 0
        Dim k As Integer = 0
        ' Records whether the form is frozen, so the Catch block unfreezes it only when this
        ' method froze it.
        Dim congelado As Boolean = False
        Try
            DttAsigSii = OBJSCORE.GetZOIDCSII

            frm = App.Forms.Item("SBOFrmAsigSII")
            uds = frm.DataSources.UserDataSources
            mtxd = frm.Items.Item("mtx").Specific
            If DttAsigSii.Rows.Count > 0 Then
                frm.Freeze(True)
                congelado = True
                mtxd.Clear()
                ' k is the 1-based matrix row index and i the 0-based DataTable index. For
                ' example, i = 0 fills matrix row 1.
                k = 1
                For i = 0 To DttAsigSii.Rows.Count - 1
                    ' Appends one empty row at the end. GetLineData then loads that row into the
                    ' user data sources, which act as a one-row buffer.
                    mtxd.AddRow(1, -1)
                    mtxd.GetLineData(k)
                    ' col0 is always left blank, and col1 to col5 take the five table fields in
                    ' order.
                    uds.Item("col0").Value = ""
                    uds.Item("col1").Value = DttAsigSii.Rows(i).Item("U_TIPO")
                    uds.Item("col2").Value = DttAsigSii.Rows(i).Item("U_CODSII")
                    uds.Item("col3").Value = DttAsigSii.Rows(i).Item("U_DEPCRIPSII")
                    uds.Item("col4").Value = DttAsigSii.Rows(i).Item("U_INDICADOR")
                    uds.Item("col5").Value = DttAsigSii.Rows(i).Item("Descripcion")
                    ' SetLineData writes the buffer's current values back into row k, so every
                    ' column value must be set before this call.
                    mtxd.SetLineData(k)
                    k = k + 1
                Next
                ' Empties the buffer after the loop so the last row's values do not linger in the
                ' data sources.
                uds.Item("col0").Value = ""
                uds.Item("col1").Value = ""
                uds.Item("col2").Value = ""
                uds.Item("col3").Value = ""
                uds.Item("col4").Value = ""
                uds.Item("col5").Value = ""
                frm.Freeze(False)
                congelado = False
            End If

        Catch ex As Exception
            If congelado Then frm.Freeze(False)
            ' Shows both the message and the stack trace in a single SAP message box.
            App.MessageBox("Mensaje: " & ex.Message & " Pila: " & ex.StackTrace, 1, "Ok", "", "")
        End Try

    End Sub

#End Region

#Region "Formulario Asignación de Códigos SII"

    ''' <summary>
    ''' Opens the frmmnt3327 form, reusing it when it is already loaded. Otherwise it loads the
    ''' layout from XML, binds the unbound matrix to user data sources and shows the form.
    ''' </summary>
    Private Sub CreaFormSBO_frmmnt3327()
        Dim oXmlDoc As New XmlDocument
        Dim filePath As String
        Dim oMatrix As Matrix
        Dim Item_edit As SAPbouiCOM.EditText
        Dim oForm As SAPbouiCOM.Form
        Dim udsForm As SAPbouiCOM.UserDataSources
        Dim columna0, columna, columna1, columna2, columna3, columna4, columna5, columna6, columna7, columna8, columna9, _
        columna10, columna11, columna12, columna13, columna14, columna15, columna16, columna17, columna18, columna19, columna20, _
        columna21, columna22, columna23, columna24, columna25, columna26, columna27, columna28 As SAPbouiCOM.Column

        Try
            ' If a form with this UID is already open, it is made visible and brought forward, and
            ' the method returns without reloading the XML.
            For Each oForm In App.Forms

                If oForm.UniqueID = "frmmnt3327" Then

                    oForm.Visible = True
                    oForm.Select()
                    Exit Sub

                End If

            Next

            For Each oForm In App.Forms

                If oForm.UniqueID = "frmmnt3327" Then

                    oForm.Select()
                    oForm.Close()
                    Exit Sub

                End If

            Next

            'Si no existe la forma entonces la agregamos enviando la ruta del archivo XML
            filePath = System.Windows.Forms.Application.StartupPath & "\frmmnt3327.srf"
            ' The .srf layout must sit next to the executable. A missing or malformed file throws,
            ' and the Catch shows the error.
            oXmlDoc.Load(filePath)

            'Cargamos el XML con LoadBatchActions de SAP Business One para desplegar la forma
            App.LoadBatchActions(oXmlDoc.InnerXml)

            ' Looked up by UID, so the UID declared inside the .srf must be exactly "frmmnt3327".
            oForm = App.Forms.Item("frmmnt3327")
            ' Frozen during setup so the many binding changes do not redraw the form one by one.
            ' The matching unfreeze comes just before the form is shown.
            oForm.Freeze(True)

            ' Turns off six standard menu entries, by ID, for this form only.
            oForm.EnableMenu("1281", False)
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1288", False)
            oForm.EnableMenu("1289", False)
            oForm.EnableMenu("1290", False)
            oForm.EnableMenu("1291", False)


            'como trabaja con una matriz sin fuente de datos entonces le creamos las referencias de datos con una lista de datos usados enlazados

            udsForm = oForm.DataSources.UserDataSources
            ' Each data source must exist before SetBound refers to it by name. The names repeat
            ' the column UIDs, except that column "V_-1" uses "V_0_0".
            udsForm.Add("txtruta", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_0_0", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_28", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_27", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_26", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_25", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_24", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_23", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_22", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_21", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_20", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_19", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_18", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_17", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_16", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_15", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_14", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_13", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_12", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_11", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_10", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_9", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_8", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_7", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_6", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_5", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_4", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_3", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_2", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_1", BoDataType.dt_LONG_TEXT, 254)
            udsForm.Add("V_0", BoDataType.dt_LONG_TEXT, 254)

            oMatrix = oForm.Items.Item("mtx").Specific
            ' The columnaN variable numbers do not follow the column UIDs, so pair them by UID
            ' when editing.
            columna8 = oMatrix.Columns.Item("V_28")
            columna9 = oMatrix.Columns.Item("V_27")
            columna10 = oMatrix.Columns.Item("V_26")
            columna11 = oMatrix.Columns.Item("V_25")
            columna12 = oMatrix.Columns.Item("V_24")
            columna13 = oMatrix.Columns.Item("V_23")
            columna14 = oMatrix.Columns.Item("V_22")
            columna15 = oMatrix.Columns.Item("V_21")
            columna16 = oMatrix.Columns.Item("V_20")
            columna17 = oMatrix.Columns.Item("V_19")
            columna18 = oMatrix.Columns.Item("V_18")
            columna19 = oMatrix.Columns.Item("V_17")
            columna20 = oMatrix.Columns.Item("V_16")
            columna21 = oMatrix.Columns.Item("V_15")
            columna22 = oMatrix.Columns.Item("V_14")
            columna23 = oMatrix.Columns.Item("V_13")
            columna24 = oMatrix.Columns.Item("V_12")
            columna25 = oMatrix.Columns.Item("V_11")
            columna26 = oMatrix.Columns.Item("V_10")
            columna27 = oMatrix.Columns.Item("V_9")
            columna7 = oMatrix.Columns.Item("V_8")
            columna6 = oMatrix.Columns.Item("V_7")
            columna5 = oMatrix.Columns.Item("V_6")
            columna4 = oMatrix.Columns.Item("V_5")
            columna3 = oMatrix.Columns.Item("V_4")
            columna2 = oMatrix.Columns.Item("V_3")
            columna = oMatrix.Columns.Item("V_2")
            columna0 = oMatrix.Columns.Item("V_1")
            columna1 = oMatrix.Columns.Item("V_0")
            columna28 = oMatrix.Columns.Item("V_-1")

            ' An empty table name together with a data source UID binds the column to a user data
            ' source, not to a database table.
            columna8.DataBind.SetBound(True, "", "V_28")
            columna9.DataBind.SetBound(True, "", "V_27")
            columna10.DataBind.SetBound(True, "", "V_26")
            columna11.DataBind.SetBound(True, "", "V_25")
            columna12.DataBind.SetBound(True, "", "V_24")
            columna13.DataBind.SetBound(True, "", "V_23")
            columna14.DataBind.SetBound(True, "", "V_22")
            columna15.DataBind.SetBound(True, "", "V_21")
            columna16.DataBind.SetBound(True, "", "V_20")
            columna17.DataBind.SetBound(True, "", "V_19")
            columna18.DataBind.SetBound(True, "", "V_18")
            columna19.DataBind.SetBound(True, "", "V_17")
            columna20.DataBind.SetBound(True, "", "V_16")
            columna21.DataBind.SetBound(True, "", "V_15")
            columna22.DataBind.SetBound(True, "", "V_14")
            columna23.DataBind.SetBound(True, "", "V_13")
            columna24.DataBind.SetBound(True, "", "V_12")
            columna25.DataBind.SetBound(True, "", "V_11")
            columna26.DataBind.SetBound(True, "", "V_10")
            columna27.DataBind.SetBound(True, "", "V_9")
            columna7.DataBind.SetBound(True, "", "V_8")
            columna6.DataBind.SetBound(True, "", "V_7")
            columna5.DataBind.SetBound(True, "", "V_6")
            columna4.DataBind.SetBound(True, "", "V_5")
            columna3.DataBind.SetBound(True, "", "V_4")
            columna2.DataBind.SetBound(True, "", "V_3")
            columna.DataBind.SetBound(True, "", "V_2")
            columna0.DataBind.SetBound(True, "", "V_1")
            columna1.DataBind.SetBound(True, "", "V_0")
            columna28.DataBind.SetBound(True, "", "V_0_0")

            ' Runs after binding so the column widths fit the bound layout.
            oMatrix.AutoResizeColumns()

            'vinculamos el campo de la ruta
            Item_edit = oForm.Items.Item("txtruta").Specific
            ' The path field shares "txtruta" with the browse and save code, which read and write
            ' the path through this data source.
            Item_edit.DataBind.SetBound(True, "", "txtruta")

            oForm.Freeze(False)

            'Una vez cargada la forma en memoria 
            'Visible hace que se despliegue la forma después de cargarla
            oForm.Visible = True


        Catch ex As Exception
            App.MessageBox("Mensaje: " & ex.Message & " Pila: " & ex.StackTrace, 1, "Ok", "", "")
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Handles only after-action item presses on three buttons: btnsalir closes the form, btngrabar
    ''' saves to the stored path, and btnbuscar opens the file picker.
    ''' </summary>
    Private Sub App_ItemEvent_frmmnt3327(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            If pVal.BeforeAction = False Then
                If pVal.EventType = BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "btnsalir" Then

                    Dim oForm As SAPbouiCOM.Form
                    oForm = App.Forms.Item("frmmnt3327")
                    oForm.Close()

                ElseIf pVal.EventType = BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "btngrabar" Then

                    Dim oForm As SAPbouiCOM.Form
                    Dim uds As SAPbouiCOM.UserDataSources
                    Dim mtxd As SAPbouiCOM.Matrix


                    oForm = App.Forms.Item("frmmnt3327")
                    uds = oForm.DataSources.UserDataSources
                    mtxd = oForm.Items.Item("mtx").Specific

                    ' Saving requires at least one matrix row. A success message appears only when
                    ' GrabaArchivo3327 returns True, and a False result shows nothing here.
                    If mtxd.RowCount > 0 Then

                        If GrabaArchivo3327(uds.Item("txtruta").Value) = True Then

                            App.MessageBox("Operacion exitosa", 1, "Ok", "", "")

                        End If

                    Else


                        App.MessageBox("No se informan registros para grabar", 1, "Ok", "", "")

                    End If


                ElseIf pVal.EventType = BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "btnbuscar" Then


                    ' The file dialog runs on its own thread set to STA, which Windows Forms
                    ' common dialogs need. The handler returns at once while the dialog stays
                    ' open.
                    GetfileThread = New Threading.Thread(AddressOf GetNombreArchivo3327, 1)
                    GetfileThread.SetApartmentState(ApartmentState.STA)
                    GetfileThread.Start()


                End If

            End If

        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick a file, stores its path in "txtruta", and checks the file with
    ''' LeeArchivo3327.
    ''' </summary>
    Private Sub GetNombreArchivo3327()
        Try
            ' The SAP Business One client window is used as the dialog owner so the dialog opens
            ' in front of the client.
            Dim f As Process() = Process.GetProcessesByName("SAP Business One")
            Dim dialog As New OpenFileDialog()
            Dim index As Integer
            dialog.Filter = "txt files (*.txt)|*.csv"
            dialog.InitialDirectory = System.Windows.Forms.Application.StartupPath

            If f.Length <> 0 Then
                ' Exit For limits this to the first matching process, even when several are
                ' running.
                For index = 0 To f.Length - 1
                    Dim win As New WindowWrapper(f(index).MainWindowHandle)
                    dialog.ShowDialog(win)
                    win = Nothing
                    Exit For
                Next
            Else
                ' With no client process found, the dialog is never shown, FileName stays empty,
                ' and the step below skips reading.
                App.MessageBox("SBO no esta en ejecución", 1, "Ok", "", "")
            End If

            Dim oForm As SAPbouiCOM.Form
            Dim udsForm As SAPbouiCOM.UserDataSources
            oForm = App.Forms.Item("frmmnt3327")
            udsForm = oForm.DataSources.UserDataSources
            ' A cancelled dialog also leaves FileName empty, which overwrites any earlier path
            ' with an empty one.
            udsForm.Item("txtruta").Value = dialog.FileName
            If udsForm.Item("txtruta").Value <> "" Then
                ' A False result from LeeArchivo3327 means the file does not match the expected
                ' dj3327 layout, and the user is told so.
                If LeeArchivo3327(udsForm.Item("txtruta").Value) = False Then
                    App.MessageBox("La extructura del archivo indicado no coincide con formato dj3327...", 1, "Ok", "", "")
                End If
            End If
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
        End Try
    End Sub


End Class
