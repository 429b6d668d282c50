' Runs a SAP Business One form with unique ID "frmmnt3328" that has a matrix "mtx" and a path box
' "txtruta". CreaFormSBO_frmmnt3328 builds the form from an .srf layout and binds each of its 41
' matrix columns and the path box to a user data source of the same name. App_ItemEvent_frmmnt3328
' reacts to three buttons. The search button starts GetNombreArchivo3328 on its own STA thread,
' which stores the chosen path in the "txtruta" data source and passes it to LeeArchivo3328. The
' save button later passes that same value to GrabaArchivo3328. Both handlers look the form up by
' its unique ID, so the form must already exist.
Imports System.Threading
Imports System.Windows.Forms

Partial Public Class Eventos

    ''' <summary>
    ''' Only the after-action phase is handled, so SAP Business One has already processed the click
    ''' when these branches run. BubbleEvent is never assigned here.
    ''' </summary>
    Private Sub App_ItemEvent_frmmnt3328(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            If Not pVal.BeforeAction Then
                If (pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "btnsalir") Then
                    Dim ofrm3328_beforeload As SAPbouiCOM.Form
                    ofrm3328_beforeload = App.Forms.Item("frmmnt3328")
                    ofrm3328_beforeload.Close()
                ElseIf (pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "btngrabar") Then
                    Dim oForm As SAPbouiCOM.Form
                    ' Inside the try block, a form that can't be found by its unique ID throws,
                    ' and the message is shown by the catch below.
                    oForm = App.Forms.Item("frmmnt3328")
                    Dim oMatrix As SAPbouiCOM.Matrix
                    Dim ID As Integer
                    Dim oEditText As SAPbouiCOM.EditText
                    Dim sCtaSinMovs As String = ""
                    Dim bGrabo As Boolean
                    Dim sRutaArchivo As String
                    Dim oDbDataSource As SAPbouiCOM.UserDataSources

                    oDbDataSource = oForm.DataSources.UserDataSources

                    oMatrix = oForm.Items.Item("mtx").Specific
                    ' An empty matrix stops here with a message, so GrabaArchivo3328 is never
                    ' called for zero rows. For example, a RowCount of 0 shows the message and
                    ' nothing is written.
                    If oMatrix.RowCount <= 0 Then
                        App.MessageBox("No se informan registros para grabar")
                    Else
                        ' The path passed on is whatever "txtruta" holds. That is either the last
                        ' file picked in the dialog or the text typed into the bound edit box.
                        bGrabo = GrabaArchivo3328(oDbDataSource.Item("txtruta").Value)

                        If bGrabo = True Then
                            App.MessageBox("Operacion exitosa")
                        Else
                            ' On False the handler returns without any message of its own.
                            Exit Sub
                        End If
                    End If
                ElseIf (pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "btnbuscar") Then
                    ' The dialog gets its own thread so this event handler returns at once. The
                    ' thread is kept in the GetfileThread field, which each click replaces.
                    GetfileThread = New Thread(New ThreadStart(AddressOf GetNombreArchivo3328), 1)
                    ' The apartment state must be set before Start, because Windows Forms common
                    ' dialogs need a single-threaded apartment and setting it after Start throws.
                    GetfileThread.SetApartmentState(ApartmentState.STA)
                    GetfileThread.Start()
                End If
            End If
        Catch ex As Exception
            ' Exceptions are reduced to their message and not rethrown, so the event source never
            ' sees them.
            App.MessageBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the form and creates it only when none with unique ID "frmmnt3328" is open. A repeat
    ''' call brings the open one to the front instead of loading a second copy.
    ''' </summary>
    Private Sub CreaFormSBO_frmmnt3328()
        Try
            Dim oXmlDoc As Xml.XmlDocument
            Dim sPath As String
            Dim oMatrix As SAPbouiCOM.Matrix
            Dim oEditText As SAPbouiCOM.EditText
            Dim oForm As SAPbouiCOM.Form
            Dim oDbDataSource As SAPbouiCOM.UserDataSources

            oXmlDoc = New Xml.XmlDocument

            ' An open form is shown, focused and the method returns, so the data sources and
            ' bindings below are set up once per form instance.
            For Each oForm In App.Forms
                Select Case oForm.UniqueID
                    Case "frmmnt3328"
                        oForm.Visible = True
                        oForm.Select()
                        Exit Sub
                End Select
            Next

            For Each oForm In App.Forms
                If oForm.UniqueID = "frmmnt3328" Then
                    oForm.Select() : oForm.Close()
                    Exit Sub
                End If
            Next

            ' The layout file must sit next to the executable. If it is missing or not valid XML,
            ' Load throws and the catch reports it, and no form is created.
            sPath = Application.StartupPath & "\frmmnt3328.srf"
            oXmlDoc.Load(sPath)
            ' LoadBatchActions creates the form from the XML. The lookup that follows succeeds
            ' only if the file gives the form the unique ID "frmmnt3328".
            App.LoadBatchActions(oXmlDoc.InnerXml)
            oForm = App.Forms.Item("frmmnt3328")

            ' Freezing holds back redraws while the many data sources and bindings are set up. It
            ' is lifted only just before the form is shown.
            oForm.Freeze(True)
            ' These six menu IDs are switched off for this form only.
            oForm.EnableMenu("1281", False) : oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1288", False) : oForm.EnableMenu("1289", False) : oForm.EnableMenu("1290", False) : oForm.EnableMenu("1291", False)

            oDbDataSource = oForm.DataSources.UserDataSources

            ''#Crea Campos
            oDbDataSource.Add("txtruta", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            ' Each matrix column gets one 254-character text field named exactly like its column
            ' UID, and "txtruta" holds the path. Every name must match the third argument of a
            ' SetBound call below and must already exist when that call runs.
            oDbDataSource.Add("V_0", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_40", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_39", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_38", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_37", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_36", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_35", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_34", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_33", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_32", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_31", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_30", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_29", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_28", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_27", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_26", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_25", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_24", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_23", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_22", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_21", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_20", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_19", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_18", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_17", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_16", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_15", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_14", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_13", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_12", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_11", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_10", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_9", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_8", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_7", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_6", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_5", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_4", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_3", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_2", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oDbDataSource.Add("V_1", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)

            ''#Crea Columnas Matriz 
            oMatrix = oForm.Items.Item("mtx").Specific
            ' These column variables exist only for binding. Each column is fetched by UID, so the
            ' .srf must define columns V_0 to V_40 in "mtx", or Item throws.
            Dim V_40 As SAPbouiCOM.Column
            Dim V_39 As SAPbouiCOM.Column
            Dim V_38 As SAPbouiCOM.Column
            Dim V_37 As SAPbouiCOM.Column
            Dim V_36 As SAPbouiCOM.Column
            Dim V_35 As SAPbouiCOM.Column
            Dim V_34 As SAPbouiCOM.Column
            Dim V_33 As SAPbouiCOM.Column
            Dim V_32 As SAPbouiCOM.Column
            Dim V_31 As SAPbouiCOM.Column
            Dim V_30 As SAPbouiCOM.Column
            Dim V_29 As SAPbouiCOM.Column
            Dim V_28 As SAPbouiCOM.Column
            Dim V_27 As SAPbouiCOM.Column
            Dim V_26 As SAPbouiCOM.Column
            Dim V_25 As SAPbouiCOM.Column
            Dim V_24 As SAPbouiCOM.Column
            Dim V_23 As SAPbouiCOM.Column
            Dim V_22 As SAPbouiCOM.Column
            Dim V_21 As SAPbouiCOM.Column
            Dim V_20 As SAPbouiCOM.Column
            Dim V_19 As SAPbouiCOM.Column
            Dim V_18 As SAPbouiCOM.Column
            Dim V_17 As SAPbouiCOM.Column
            Dim V_16 As SAPbouiCOM.Column
            Dim V_15 As SAPbouiCOM.Column
            Dim V_14 As SAPbouiCOM.Column
            Dim V_13 As SAPbouiCOM.Column
            Dim V_12 As SAPbouiCOM.Column
            Dim V_11 As SAPbouiCOM.Column
            Dim V_10 As SAPbouiCOM.Column
            Dim V_9 As SAPbouiCOM.Column
            Dim V_8 As SAPbouiCOM.Column
            Dim V_7 As SAPbouiCOM.Column
            Dim V_6 As SAPbouiCOM.Column
            Dim V_5 As SAPbouiCOM.Column
            Dim V_4 As SAPbouiCOM.Column
            Dim V_3 As SAPbouiCOM.Column
            Dim V_2 As SAPbouiCOM.Column
            Dim V_1 As SAPbouiCOM.Column
            Dim V_0 As SAPbouiCOM.Column

            V_40 = oMatrix.Columns.Item("V_40")
            V_39 = oMatrix.Columns.Item("V_39")
            V_38 = oMatrix.Columns.Item("V_38")
            V_37 = oMatrix.Columns.Item("V_37")
            V_36 = oMatrix.Columns.Item("V_36")
            V_35 = oMatrix.Columns.Item("V_35")
            V_34 = oMatrix.Columns.Item("V_34")
            V_33 = oMatrix.Columns.Item("V_33")
            V_32 = oMatrix.Columns.Item("V_32")
            V_31 = oMatrix.Columns.Item("V_31")
            V_30 = oMatrix.Columns.Item("V_30")
            V_29 = oMatrix.Columns.Item("V_29")
            V_28 = oMatrix.Columns.Item("V_28")
            V_27 = oMatrix.Columns.Item("V_27")
            V_26 = oMatrix.Columns.Item("V_26")
            V_25 = oMatrix.Columns.Item("V_25")
            V_24 = oMatrix.Columns.Item("V_24")
            V_23 = oMatrix.Columns.Item("V_23")
            V_22 = oMatrix.Columns.Item("V_22")
            V_21 = oMatrix.Columns.Item("V_21")
            V_20 = oMatrix.Columns.Item("V_20")
            V_19 = oMatrix.Columns.Item("V_19")
            V_18 = oMatrix.Columns.Item("V_18")
            V_17 = oMatrix.Columns.Item("V_17")
            V_16 = oMatrix.Columns.Item("V_16")
            V_15 = oMatrix.Columns.Item("V_15")
            V_14 = oMatrix.Columns.Item("V_14")
            V_13 = oMatrix.Columns.Item("V_13")
            V_12 = oMatrix.Columns.Item("V_12")
            V_11 = oMatrix.Columns.Item("V_11")
            V_10 = oMatrix.Columns.Item("V_10")
            V_9 = oMatrix.Columns.Item("V_9")
            V_8 = oMatrix.Columns.Item("V_8")
            V_7 = oMatrix.Columns.Item("V_7")
            V_6 = oMatrix.Columns.Item("V_6")
            V_5 = oMatrix.Columns.Item("V_5")
            V_4 = oMatrix.Columns.Item("V_4")
            V_3 = oMatrix.Columns.Item("V_3")
            V_2 = oMatrix.Columns.Item("V_2")
            V_1 = oMatrix.Columns.Item("V_1")
            V_0 = oMatrix.Columns.Item("V_0")

            ''#Bindeo columnas con campos
            V_40.DataBind.SetBound(True, "", "V_40")
            ' Each column binds to the user data source with its own name. An empty table name is
            ' how a user data source is bound, as opposed to a database table.
            V_39.DataBind.SetBound(True, "", "V_39")
            V_38.DataBind.SetBound(True, "", "V_38")
            V_37.DataBind.SetBound(True, "", "V_37")
            V_36.DataBind.SetBound(True, "", "V_36")
            V_35.DataBind.SetBound(True, "", "V_35")
            V_34.DataBind.SetBound(True, "", "V_34")
            V_33.DataBind.SetBound(True, "", "V_33")
            V_32.DataBind.SetBound(True, "", "V_32")
            V_31.DataBind.SetBound(True, "", "V_31")
            V_30.DataBind.SetBound(True, "", "V_30")
            V_29.DataBind.SetBound(True, "", "V_29")
            V_28.DataBind.SetBound(True, "", "V_28")
            V_27.DataBind.SetBound(True, "", "V_27")
            V_26.DataBind.SetBound(True, "", "V_26")
            V_25.DataBind.SetBound(True, "", "V_25")
            V_24.DataBind.SetBound(True, "", "V_24")
            V_23.DataBind.SetBound(True, "", "V_23")
            V_22.DataBind.SetBound(True, "", "V_22")
            V_21.DataBind.SetBound(True, "", "V_21")
            V_20.DataBind.SetBound(True, "", "V_20")
            V_19.DataBind.SetBound(True, "", "V_19")
            V_18.DataBind.SetBound(True, "", "V_18")
            V_17.DataBind.SetBound(True, "", "V_17")
            V_16.DataBind.SetBound(True, "", "V_16")
            V_15.DataBind.SetBound(True, "", "V_15")
            V_14.DataBind.SetBound(True, "", "V_14")
            V_13.DataBind.SetBound(True, "", "V_13")
            V_12.DataBind.SetBound(True, "", "V_12")
            V_11.DataBind.SetBound(True, "", "V_11")
            V_10.DataBind.SetBound(True, "", "V_10")
            V_9.DataBind.SetBound(True, "", "V_9")
            V_8.DataBind.SetBound(True, "", "V_8")
            V_7.DataBind.SetBound(True, "", "V_7")
            V_6.DataBind.SetBound(True, "", "V_6")
            V_5.DataBind.SetBound(True, "", "V_5")
            V_4.DataBind.SetBound(True, "", "V_4")
            V_3.DataBind.SetBound(True, "", "V_3")
            V_2.DataBind.SetBound(True, "", "V_2")
            V_1.DataBind.SetBound(True, "", "V_1")
            V_0.DataBind.SetBound(True, "", "V_0")

            ' The edit box shares "txtruta" with the dialog code, so typed text and the dialog's
            ' choice end up in the same value the save button reads.
            oEditText = oForm.Items.Item("txtruta").Specific
            oEditText.DataBind.SetBound(True, "", "txtruta")

            ' Unfreezing before showing means the form first appears fully bound and drawn.
            oForm.Freeze(False)
            oForm.Visible = True
        Catch ex As Exception
            ' The stack trace is added so the message shows which of the many near-identical setup
            ' calls failed.
            App.MessageBox("Mensaje: " & ex.Message & " Pila: " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the STA thread from the search button. It shows a file dialog owned by the SAP
    ''' Business One window, stores the chosen path in "txtruta" and then has LeeArchivo3328 read
    ''' it.
    ''' </summary>
    Private Sub GetNombreArchivo3328()
        Try
            Dim P As Integer
            Dim SBOProcess() As System.Diagnostics.Process
            ' Processes are matched by this exact name. If none is found, the dialog is never
            ' shown, FileName stays empty, "txtruta" is cleared and no read is attempted.
            SBOProcess = System.Diagnostics.Process.GetProcessesByName("SAP Business One")

            Dim form As SAPbouiCOM.Form
            Dim DBD As SAPbouiCOM.DBDataSource
            Dim DbDataSource As SAPbouiCOM.UserDataSources
            Dim AgrMatrix As SAPbouiCOM.Matrix

            Dim OpenDialog As New OpenFileDialog
            OpenDialog.Filter = "txt files (*.txt)|*.csv"
            ' The dialog opens in the add-in's own startup folder.
            OpenDialog.InitialDirectory = Application.StartupPath

            ' A non-zero Length converts to True. Because of Exit For only the first listed
            ' process is used, so with several clients running the dialog belongs to whichever is
            ' listed first.
            If SBOProcess.Length Then
                For P = 0 To SBOProcess.Length - 1 Step 1
                    Dim win As WindowWrapper = New WindowWrapper(SBOProcess(P).MainWindowHandle)
                    ' The wrapper makes the client window the owner of the modal dialog.
                    ' ShowDialog blocks this worker thread only. If the user cancels, FileName is
                    ' empty.
                    OpenDialog.ShowDialog(win)
                    win = Nothing
                    Exit For
                Next
            Else
                App.MessageBox("SBO no esta en ejecución")
            End If

            form = App.Forms.Item("frmmnt3328")
            DbDataSource = form.DataSources.UserDataSources
            ' The path is written whether or not a file was chosen, so cancelling clears a path
            ' chosen earlier.
            DbDataSource.Item("txtruta").Value = OpenDialog.FileName

            If DbDataSource.Item("txtruta").Value <> "" Then
                ' A False result is reported as a file that does not match the expected layout.
                ' The path stays in "txtruta", so a later save would still use it.
                If LeeArchivo3328(DbDataSource.Item("txtruta").Value) = False Then
                    App.MessageBox("La extructura del archivo indicado no coincide con formato dj3328...")
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            ' Errors on this worker thread are shown as a message instead of escaping the thread
            ' unhandled.
            App.MessageBox(ex.Message)
        End Try
    End Sub
End Class
