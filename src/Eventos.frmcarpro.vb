' Builds and runs the "Saldos de Inventario" form, which loads inventory balances and purchases
' for the year of a chosen date. Carga_pantalla_cargaprod loads the form from its .srf file, binds
' the controls and fills the branch combo. Admin_frmcarpro handles that form's item events and
' calls Carga_ZCIN1 when OK is clicked. Carga_ZCIN1 writes a statistics log to a timestamped text
' file and opens it in Notepad. The methods share class-level state: frm, Branch, Tipo,
' sw_saldo_error and the purchase counters.
Imports System.Threading
Imports System.IO

Partial Public Class Eventos

    ''' <summary>
    ''' Loads the form and prepares its controls, then shows it; the tipo argument is not read.
    ''' </summary>
    Private Sub Carga_pantalla_cargaprod(tipo As String)
        Dim oXMLDoc As New Xml.XmlDocument
        Dim path As String
        Dim oForm As SAPbouiCOM.Form

        Try
            ' The form definition is read from the frmcarpro.srf file in the application's startup
            ' folder.
            path = Application.StartupPath & "\frmcarpro.srf"
            oXMLDoc.Load(path)

            Try
                ' If the form XML cannot be loaded into the application, the method returns here
                ' with no message and no form.
                App.LoadBatchActions(oXMLDoc.InnerXml)
            Catch ex As Exception
                Exit Sub
            End Try

            oForm = App.Forms.Item("frmcarpro")

            ' The user data sources must exist before the controls are bound to them by name
            ' below.
            oForm.DataSources.UserDataSources.Add("chktruncar", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chkcompras", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chksdoinv", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chk_saldo", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)

            oForm.DataSources.UserDataSources.Add("txtdesde", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("txtSuc", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("cmbranch", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)

            Dim oItemd As SAPbouiCOM.EditText
            oItemd = oForm.Items.Item("txtdesde").Specific
            oItemd.DataBind.SetBound(True, "", "txtdesde")

            Dim oItem As SAPbouiCOM.CheckBox
            ' ValOn "Y" and ValOff "N" make each bound data source hold Y or N. Recreate table and
            ' zero-stock items start unchecked; purchases and stock balance start checked.
            oItem = oForm.Items.Item("chktruncar").Specific
            oItem.DataBind.SetBound(True, "", "chktruncar")
            oItem.ValOff = "N"
            oItem.ValOn = "Y"
            oItem.Checked = False


            oItem = oForm.Items.Item("chkcompras").Specific
            oItem.DataBind.SetBound(True, "", "chkcompras")
            oItem.ValOff = "N"
            oItem.ValOn = "Y"
            oItem.Checked = True

            oItem = oForm.Items.Item("chksdoinv").Specific
            oItem.DataBind.SetBound(True, "", "chksdoinv")
            oItem.ValOff = "N"
            oItem.ValOn = "Y"
            oItem.Checked = True

            oItem = oForm.Items.Item("chk_saldo").Specific
            oItem.DataBind.SetBound(True, "", "chk_saldo")
            oItem.ValOff = "N"
            oItem.ValOn = "Y"
            oItem.Checked = False

            Dim oCombo As SAPbouiCOM.ComboBox
            oCombo = oForm.Items.Item("cmbran").Specific

            Dim dtsuc As New DataTable
            ' Each returned row adds one combo entry, using BPLId as the value and NOMBRE as the
            ' description.
            dtsuc = OBJSCORE.GetSucursalesUsuario(UsuarioSap)

            Dim i As Integer
            For i = 0 To dtsuc.Rows.Count - 1
                oCombo.ValidValues.Add(dtsuc.Rows(i)("BPLId").ToString, dtsuc.Rows(i)("NOMBRE").ToString)
            Next
            ' The first branch is preselected so that cmdOK always has a selection when the user
            ' has at least one branch.
            If dtsuc.Rows.Count > 0 Then
                oCombo.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If


            oForm.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)


            ' With branches inactive, the branch controls are hidden. The combo still holds its
            ' first entry, and cmdOK passes that entry to SetSucursal.
            If sBranchActivo <> "Y" Then
                oForm.Items.Item("txtSuc").Visible = False
                oForm.Items.Item("cmbran").Enabled = True
                oForm.Items.Item("cmbran").Visible = False
            End If
            oForm.Title = "Saldos de Inventario"

        Catch ex As Exception
            ' On any setup error, the form is closed if it was already created, so a half-built
            ' form is not left open.
            App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message, 1, "Ok", "", "")
            If oForm IsNot Nothing Then oForm.Close()
            Exit Sub
        End Try

        oForm.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Visible = True

    End Sub
    ''' <summary>
    ''' Reacts only to after-action events of frmcarpro. Two check boxes ask for confirmation, and
    ''' the OK button runs the load.
    ''' </summary>
    Private Sub Admin_frmcarpro(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)
        Dim lCont As Integer
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "chktruncar" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmcarpro")
            Dim oItems As SAPbouiCOM.CheckBox
            oItems = frm.Items.Item("chktruncar").Specific

            If oItems.Checked = True Then
                ' MessageBox returns the 1-based index of the pressed button, so 2 means "No" and
                ' the box is unchecked again.
                lCont = App.MessageBox("Esto Eliminará los Datos para el año ? ", 2, "Si", "No")
                If lCont = 2 Then
                    oItems.Checked = False
                End If

            End If

        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "chk_saldo" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmcarpro")
            Dim oItems As SAPbouiCOM.CheckBox
            oItems = frm.Items.Item("chk_saldo").Specific

            If oItems.Checked = True Then
                lCont = App.MessageBox("Incluir articulos sin stock es recomendable si modulo Producción esta activo? ", 2, "Si", "No")
                If lCont = 2 Then
                    oItems.Checked = False
                End If

            End If

        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then

            frm = App.Forms.Item("frmcarpro")
            Dim oItems2 As SAPbouiCOM.ComboBox
            oItems2 = frm.Items.Item("cmbran").Specific

            ' The branch is set before the load so that Carga_ZCIN1 can report it.
            SetSucursal(oItems2.Selected.Value.ToString)

            Dim oItems As SAPbouiCOM.EditText
            oItems = frm.Items.Item("txtdesde").Specific

            If oItems.Value.ToString <> "" Then
                ' A non-zero return aborts the handler and leaves the form open. A return of 0
                ' marks Actualizo, reports completion and closes the form.
                If Carga_ZCIN1("COr", FormUID, pVal, BubbleEvent) <> 0 Then Exit Sub
                Actualizo = True
                Dim oBouton As SAPbouiCOM.Button
                oBouton = frm.Items.Item("cmdOK").Specific
                oBouton.Caption = "OK"

                frm.Refresh()
                App.MessageBox("Proceso Carga Saldo finalizado", 1, "Ok", "", "")
                App.Forms.Item("frmcarpro").Close()

            Else
                App.MessageBox("Debe Seleccionar Fecha.", 1, "Ok", "", "")
            End If

        End If

    End Sub
    ''' <summary>
    ''' Validates the year of the chosen date and writes the process log. It loads stock balances if
    ''' the recreate option is checked, and purchases if the purchases option is checked. It returns
    ''' -1 when the log file cannot be created or the year cannot be read. Otherwise it reaches the
    ''' end without a Return, so the function yields 0.
    ''' </summary>
    Function Carga_ZCIN1(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim sMoneda As String = ""
        sMoneda = gral_MainCurncy

        ' CostoPorBodega is a shared flag set from the pricing setting before any loading starts.
        If gral_pricesys = "Y" Then
            CostoPorBodega = True
        Else
            CostoPorBodega = False
        End If

        Dim oXMLDoc As New Xml.XmlDocument
        Dim path As String
        Dim oForm As SAPbouiCOM.Form
        Dim oItem As SAPbouiCOM.EditText
        Dim oItems As SAPbouiCOM.CheckBox
        Dim oItem2 As SAPbouiCOM.EditText
        Dim oItem3 As SAPbouiCOM.ComboBox
        Dim oItems2 As SAPbouiCOM.CheckBox
        Dim oItems3 As SAPbouiCOM.CheckBox
        Dim numAbsEntry2 As String
        Dim strItem2 As String
        Dim oButton As SAPbouiCOM.Button

        Dim oItm As SAPbouiCOM.Item
        Dim oTxMsj As SAPbouiCOM.EditText

        '**fecha
        Dim fp_fecha As Date
        Dim fp_truncar As Boolean
        Dim fp_compra As Boolean

        ' The year in this template sits at characters 4 to 7 and is overwritten below; for ano
        ' 2023 it becomes "{d'2023-06-30'}".
        Dim strDate As String = "{d'9999-06-30'}"
        Dim strDateEntry As String
        Dim dtCierre As DataTable
        Dim ano As Integer
        Dim Rst_cierre As Boolean

        Dim StreamW2 As StreamWriter

        ' Parts are zero-padded and include the date, so each run gets its own file.
        Dim Hora As String = Date.Now.ToString("yyyyMMddHHmmssfff")

        Try
            ' UTF-8 encoding keeps characters outside 0-127, such as the ñ and accented vowels in
            ' the log text.
            StreamW2 = New StreamWriter(StrPathBit & "Bit_cp" & Hora & ".txt", False, System.Text.Encoding.UTF8)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            If StreamW2 IsNot Nothing Then StreamW2.Close()
            ' Returning -1 makes Admin_frmcarpro stop before it marks the run as done.
            Return -1
        End Try

        ' The text box is used only as a buffer for the statistics text, which is written to the
        ' log in one step at the end.
        Dim ElTextBox As New TextBox
        ElTextBox.Multiline = True
        Dim Registros As Long = 0
        Dim Vueltas As Long = 0
        Try

            ElTextBox.Multiline = True

        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            App.MessageBox("error 1", 1, "Ok", "", "")
        End Try

        Try
            oForm = App.Forms.Item("frmcarpro")
            Dim oDSUser As SAPbouiCOM.UserDataSources
            oDSUser = oForm.DataSources.UserDataSources
            ' The date is written back into the edit text and parsed again from its String. Errors
            ' in this block only show a message, and processing goes on.
            fp_fecha = CDate(oDSUser.Item("txtdesde").Value)
            oItem = oForm.Items.Item("txtdesde").Specific
            oItem.String = fp_fecha

            ' Disabling the option boxes keeps their values fixed while the run is in progress.
            oForm.Items.Item("chktruncar").Enabled = False
            oForm.Items.Item("chkcompras").Enabled = False
            oForm.Items.Item("chksdoinv").Enabled = False
            oForm.Items.Item("chk_saldo").Enabled = False

            oItem = oForm.Items.Item("txtdesde").Specific
            fp_fecha = CDate(oItem.String)
            oItems = oForm.Items.Item("chktruncar").Specific
            fp_truncar = oItems.Checked
            oItems2 = oForm.Items.Item("chkcompras").Specific
            fp_compra = oItems2.Checked
            oItm = oForm.Items.Item("txtmsj")
            oTxMsj = oItm.Specific
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            App.MessageBox("error 2", 1, "Ok", "", "")
        End Try


        Try
            'fecha actual y cierre
            strDateEntry = OBJSCORE.Getfecha(fp_fecha.ToShortDateString())
            ' Characters 4 to 7 of the Getfecha result are taken as the year. If they are not
            ' numeric, the conversion throws, the catch below shows "error 3", closes the log file
            ' and ends the run.
            ano = Mid(strDateEntry, 4, 4)
            Mid(strDate, 4, 4) = ano

            ' If the check returns any row for the year, nothing is loaded. The log file is closed
            ' empty and the function returns 0.
            dtCierre = OBJSCORE.GetZCIN1_valida_cierre(ano)

            If dtCierre.Rows.Count <> 0 Then
                Rst_cierre = True
            Else
                Rst_cierre = False
            End If

        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            App.MessageBox("error 3", 1, "Ok", "", "")
            StreamW2.Close()
            Return -1
        End Try

        If Rst_cierre = True Then
            App.MessageBox("Proceso correccion actualizado para año seleccionado", 1, "Ok", "", "")
            StreamW2.Close()

        Else
            Try
                ElTextBox.Text = ""
                ElTextBox.Text = "Estadísticas del Proceso : " & vbNewLine & vbNewLine
                ElTextBox.Text += "Año de Proceso : " & ano & vbNewLine
                If sBranchActivo = "Y" Then
                    ' A Branch value of "-1" is reported as all branches.
                    ElTextBox.Text += "Sucursal : " & IIf(Branch = "-1", "Todas", Branch & " - " & BranchNombre) & vbNewLine
                End If

                If fp_truncar = True Then
                    ElTextBox.Text += "Opción de Recrear Tabla : ACTIVADA" & vbNewLine & vbNewLine
                Else
                    ElTextBox.Text += "Opción de Recrear Tabla : NO ACTIVADA" & vbNewLine & vbNewLine
                End If

                If fp_compra = True Then
                    ElTextBox.Text += "Opción de Cargar Compras: ACTIVADA" & vbNewLine & vbNewLine
                End If

            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok", "", "")
                App.MessageBox("error 4", 1, "Ok", "", "")
            End Try

            ' Stock balances are reloaded only when the recreate table option is checked. The text
            ' box is passed so that the loader can add its own statistics.
            If fp_truncar = True Then
                Vueltas = 0
                Carga_saldos_stock_zcin1(sMoneda, fp_fecha, fp_truncar, ElTextBox)
            End If

            ' Blocks the calling thread for 6 seconds before purchases are processed.
            Thread.Sleep(6000)

            App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)

            ' Purchase loading is skipped when the shared sw_saldo_error flag is set, but the
            ' summary below is still written.
            If sw_saldo_error = False Then
                If fp_compra = True Then
                    Registros = 0
                    ' Tipo is shared state. It is set to "N" for national purchases and then to
                    ' "I" for imported purchases before each loader runs.
                    Tipo = "N"
                    Carga_compras(Tipo, sMoneda, ElTextBox)
                    Tipo = "I"
                    Carga_compras_importadas(Tipo, sMoneda, ElTextBox)

                    GC.Collect()
                End If
            End If

            ' NACIONALES, IMPORTADAS and MIXTOS are shared counters. They are reported even when
            ' purchase loading was skipped.
            ElTextBox.Text += "(" & NACIONALES & ") Compras Nacionales Actualizadas" & vbNewLine
            ElTextBox.Text += "(" & IMPORTADAS & ") Compras Importadas Actualizadas" & vbNewLine
            ElTextBox.Text += "(" & MIXTOS & ") Compras Mixtas Actualizadas" & vbNewLine

            ElTextBox.Text += "Fin del Proceso de Carga Compras." & vbNewLine
            ElTextBox.Text += "Registros Actualizados " & Registros & vbNewLine & vbNewLine

            ' The whole log is written only here, so the file stays empty until every step above
            ' has finished.
            StreamW2.WriteLine(ElTextBox.Text)
            StreamW2.Close()
            ' Notepad opens the log maximized, and the method does not wait for it to close.
            Shell("Notepad.exe " & StrPathBit & "Bit_cp" & Hora & ".txt", AppWinStyle.MaximizedFocus, False)
            ElTextBox.SelectionStart = ElTextBox.Text.Length
            ElTextBox.ScrollToCaret()

            ' Lets pending window messages run before memory is collected and the function returns
            ' 0 to its caller.
            Application.DoEvents()

            GC.Collect()
        End If

    End Function
End Class
