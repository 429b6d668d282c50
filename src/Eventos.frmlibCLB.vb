' Builds and drives the Libro Inventario Balance form. Carga_Carga_LIB must run first: it creates
' the form "frmlibCLB" from an .srf layout, binds its controls and fills in defaults.
' Admin_frmlibCLB then handles that form's events while the shared Tipo is "CLB". Clicking OK sets
' the branch and calls Carga_ZLIB, which validates the inputs, runs the selected loaders in order
' and writes their statistics to a log file opened in Notepad. Admin_frmAcercade is separate: a
' click on the logo starts Busca_Licencia on its own thread.
Imports System.IO
Imports System.Threading

Partial Public Class Eventos

    ''' <summary>
    ''' Acts only after the action (BeforeAction False) on a click of "piclogo". Busca_Licencia runs
    ''' on a new thread stored in GetfileThread, so the event handler returns at once. The apartment
    ''' state is set to STA before Start, because it cannot be changed once the thread is running.
    ''' </summary>
    Private Sub Admin_frmAcercade(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim f As SAPbouiCOM.Form
        Dim cp As SAPbouiCOM.Button

        If Not pVal.BeforeAction Then

            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK Then
                If pVal.ItemUID = "piclogo" Then
                    GetfileThread = New Thread(AddressOf Busca_Licencia)
                    GetfileThread.SetApartmentState(ApartmentState.STA)
                    GetfileThread.Start()

                End If
            End If
        End If

    End Sub
    Private Sub Carga_Carga_LIB(ByVal tipo As String)
        Dim oXmlDoc As New Xml.XmlDocument
        Dim sPath As String
        Dim oForm As SAPbouiCOM.Form
        Dim cmbmes As SAPbouiCOM.ComboBox
        Dim cmbtipo As SAPbouiCOM.ComboBox
        Dim txtano As SAPbouiCOM.EditText
        Dim chkrec As SAPbouiCOM.CheckBox
        Dim chk_GL As SAPbouiCOM.CheckBox
        Dim chkap As SAPbouiCOM.CheckBox
        Dim chkim As SAPbouiCOM.CheckBox
        Dim chkexcel As SAPbouiCOM.CheckBox
        Dim sDesde As String
        Dim sHasta As String
        Dim sTipo As String
        Dim cmdok As SAPbouiCOM.Button
        Dim odtAux As DataTable


        Try

            '*********************************************
            'Carga Formulario a Abrir
            '*********************************************
            sPath = System.Windows.Forms.Application.StartupPath & "\frmlibCLB.srf"

            oXmlDoc.Load(sPath)

            Dim Irow As Integer
            Dim cmbbrach As SAPbouiCOM.ComboBox
            Dim odt As DataTable

            Try
                ' LoadBatchActions creates the form from the XML. If it fails, the method exits
                ' without any message and without reaching the outer Catch.
                App.LoadBatchActions(oXmlDoc.InnerXml)
            Catch ex1 As Exception
                Exit Sub
            End Try

            ' Every handler in this class looks up the form by this fixed UID, so the .srf file
            ' must declare it.
            oForm = App.Forms.Item("frmlibCLB")

            '***********
            '   DATAOURCE
            '************
            oForm.DataSources.UserDataSources.Add("chkrec", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chkgl", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chkapar", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chkim", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chkexcel", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("cmbdesde", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("cmbhasta", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("cmbtipo", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("txtSuc", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("cmbranch", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("lblmsg", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)

            txtano = oForm.Items.Item("txtano").Specific
            ' The year defaults to the one before the current year, and the month defaults to "12"
            ' further down.
            txtano.String = Today.Year - 1

            cmbmes = oForm.Items.Item("cmbmes").Specific
            ' Month values are two-digit codes "01".."12". Carga_ZLIB passes the selected code to
            ' the loaders as sMes.
            cmbmes.ValidValues.Add("01", "Enero")
            cmbmes.ValidValues.Add("02", "Febrero")
            cmbmes.ValidValues.Add("03", "Marzo")
            cmbmes.ValidValues.Add("04", "Abril")
            cmbmes.ValidValues.Add("05", "Mayo")
            cmbmes.ValidValues.Add("06", "Junio")
            cmbmes.ValidValues.Add("07", "Julio")
            cmbmes.ValidValues.Add("08", "Agosto")
            cmbmes.ValidValues.Add("09", "Septiembre")
            cmbmes.ValidValues.Add("10", "Octubre")
            cmbmes.ValidValues.Add("11", "Noviembre")
            cmbmes.ValidValues.Add("12", "Diciembre")

            cmbmes.Select("12", SAPbouiCOM.BoSearchKey.psk_ByValue)

            cmbtipo = oForm.Items.Item("cmbtipo").Specific
            ' Only one book type is offered. Carga_ZLIB still rejects an empty selection.
            cmbtipo.ValidValues.Add("TR", "TRIBUTARIO")
            cmbtipo.Select("TR", SAPbouiCOM.BoSearchKey.psk_ByValue)

            chkrec = oForm.Items.Item("chkrec").Specific
            chkrec.DataBind.SetBound(True, "", "chkrec")
            ' ValOn and ValOff set the "Y"/"N" values stored in the bound data source. Recreate
            ' starts unchecked and the three module boxes start checked, so the module check in
            ' Carga_ZLIB passes by default.
            chkrec.ValOff = "N"
            chkrec.ValOn = "Y"
            chkrec.Checked = False

            chk_GL = oForm.Items.Item("chkgl").Specific
            chk_GL.DataBind.SetBound(True, "", "chkgl")
            chk_GL.ValOff = "N"
            chk_GL.ValOn = "Y"
            chk_GL.Checked = True

            chkap = oForm.Items.Item("chkapar").Specific
            chkap.DataBind.SetBound(True, "", "chkapar")
            chkap.ValOff = "N"
            chkap.ValOn = "Y"
            chkap.Checked = True

            chkim = oForm.Items.Item("chkim").Specific
            chkim.DataBind.SetBound(True, "", "chkim")
            chkim.ValOff = "N"
            chkim.ValOn = "Y"
            chkim.Checked = True

            cmbbrach = oForm.Items.Item("cmbranch").Specific

            odt = New DataTable

            ' The branches allowed for the current SAP user fill the combo, with BPLId as the
            ' value and NOMBRE as the description. The first one is preselected when the list is
            ' not empty.
            odt = OBJSCORE.GetSucursalesUsuario(UsuarioSap)

            For Irow = 0 To odt.Rows.Count - 1
                cmbbrach.ValidValues.Add(odt.Rows(Irow).Item("BPLId").ToString(), odt.Rows(Irow).Item("NOMBRE").ToString())
            Next

            If odt.Rows.Count > 0 Then
                cmbbrach.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If

            oForm.Items.Item("lblmsg").Visible = False
            oForm.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            ' When branches are not active, the combo is hidden but keeps its preselected value.
            ' The OK handler still passes that value to SetSucursal.
            If sBranchActivo <> "Y" Then
                oForm.Items.Item("txtSuc").Visible = False
                oForm.Items.Item("cmbranch").Enabled = True
                oForm.Items.Item("cmbranch").Visible = False
            End If


        Catch ex As Exception
            ' On any setup error the message is shown and the partly built form is closed. The
            ' inner empty Catch ignores a failed close, for example when the form was never
            ' created.
            App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message)
            Try
                App.Forms.Item("frmlibCLB").Close()
            Catch
            End Try
            Exit Sub
        End Try

        ' Focus is placed on the year field, and the form is shown only after all setup has
        ' succeeded.
        oForm.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        oForm.Visible = True
    End Sub
    Private Sub Admin_frmlibCLB(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)
        Dim cmbbrach As SAPbouiCOM.ComboBox

        ' Only Tipo "CLB" is handled, and every other value falls through without effect. Both
        ' branches act after the action, not before.
        Select Case Tipo

            Case "CLB"

                ' When the recreate box has just become checked, the user is asked to confirm
                ' deleting the year's book data. Answer 2 ("No") unchecks it again. Exit Sub stops
                ' any further handling of this event.
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "chkrec" And pVal.Before_Action = False Then

                    frm = App.Forms.Item("frmlibCLB")

                    Dim chkrec As SAPbouiCOM.CheckBox
                    chkrec = frm.Items.Item("chkrec").Specific
                    If chkrec.Checked = True Then
                        Dim rta As Integer
                        rta = App.MessageBox("Esto Eliminará los Datos del Libro para el año. Continua ? ", 2, "Si", "No")
                        If rta = 2 Then chkrec.Checked = False
                    End If
                    Exit Sub
                End If

                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
                    frm = App.Forms.Item("frmlibCLB")

                    cmbbrach = frm.Items.Item("cmbranch").Specific

                    ' The branch is set before Carga_ZLIB runs, so the loaders work on the
                    ' selected branch.
                    SetSucursal(cmbbrach.Selected.Value.ToString())

                    Dim ireturn As Integer
                    Dim cmdok As SAPbouiCOM.Button

                    ' A return of 0 means a validation or log-file failure. The form stays open so
                    ' the user can correct it. Only a return of 1 sets Actualizo, shows the end
                    ' message and closes the form.
                    ireturn = Carga_ZLIB("CLB", FormUID, pVal, BubbleEvent)
                    If ireturn = 0 Then Exit Sub

                    Actualizo = True

                    cmdok = frm.Items.Item("cmdOK").Specific
                    cmdok.Caption = "OK"


                    App.MessageBox("Proceso Libro Inventrio Balance Finalizado", 1, "Ok", "", "")
                    App.Forms.Item("frmlibCLB").Close()

                    Exit Sub

                End If

        End Select
    End Sub
    ''' <summary>
    ''' Reads the settings straight from the open form and returns 0 when a check fails or the log
    ''' file cannot be created. It returns 1 after the loaders have run and Notepad has been
    ''' started. An exception from a loader propagates to the caller.
    ''' </summary>
    Private Function Carga_ZLIB(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim sw As StreamWriter
        Dim sMsg As String
        Dim cmbmes As SAPbouiCOM.ComboBox
        Dim cmbtipo As SAPbouiCOM.ComboBox
        Dim txtano As SAPbouiCOM.EditText
        Dim chkrec As SAPbouiCOM.CheckBox
        Dim chk_GL As SAPbouiCOM.CheckBox
        Dim chkap As SAPbouiCOM.CheckBox
        Dim chkim As SAPbouiCOM.CheckBox
        Dim chkexcel As SAPbouiCOM.CheckBox
        Dim sMes As String
        Dim sAno As String
        Dim sDesde As String
        Dim sHasta As String
        Dim bGL As Boolean
        Dim bAnalisis As Boolean
        Dim bInventario As Boolean
        Dim bRecrea As Boolean
        Dim bSQLNuevo As Boolean
        Dim sTipoLibro As String
        Dim oForm As SAPbouiCOM.Form = App.Forms.Item("frmlibCLB")

        txtano = oForm.Items.Item("txtano").Specific
        sAno = txtano.String

        cmbmes = oForm.Items.Item("cmbmes").Specific
        sMes = cmbmes.Selected.Value

        chkrec = oForm.Items.Item("chkrec").Specific
        ' The checkbox is rebound and its on/off values are set again before Checked is read.
        chkrec.DataBind.SetBound(True, "", "chkrec")

        cmbtipo = oForm.Items.Item("cmbtipo").Specific

        chkrec.ValOff = "N"
        chkrec.ValOn = "Y"
        bRecrea = chkrec.Checked

        chk_GL = oForm.Items.Item("chkgl").Specific
        bGL = chk_GL.Checked

        chkap = oForm.Items.Item("chkapar").Specific
        bAnalisis = chkap.Checked

        chkim = oForm.Items.Item("chkim").Specific
        bInventario = chkim.Checked

        ' At least one of the three modules must be selected, otherwise nothing would be loaded.
        If Not chkim.Checked And Not chk_GL.Checked And Not chkap.Checked Then
            App.MessageBox("Debe Seleccionar al menos un módulo", 1, "Ok", "", "")
            Carga_ZLIB = 0
            Exit Function
        End If

        sTipoLibro = cmbtipo.Selected.Value
        If sTipoLibro.ToString().Trim() = "" Then
            App.MessageBox("Debe Seleccionar Tipo de Libro", 1, "Ok", "", "")
            Carga_ZLIB = 0
            Exit Function
        End If

        Dim anio As Integer
        ' The year only has to parse as an integer. The loaders still receive the original string
        ' sAno, not anio.
        If Not Integer.TryParse(sAno, anio) Then
            App.MessageBox("Año no válido", 1, "Ok", "", "")
            Carga_ZLIB = 0
            Exit Function
        End If

        Version_SQL = OBJSCORE.GetVersion_SQL("")

        bSQLNuevo = False
        ' A version number above 800000 selects Carga_Analisis_2007 for the related-accounts
        ' stage. Any other value uses Carga_Analisis.
        If Version_SQL > 800000 Then bSQLNuevo = True

        ' The parts are zero-padded and include the date. The same string
        ' is used again to open the file in Notepad.
        Dim sHora As String = DateTime.Now.ToString("yyyyMMddHHmmssfff")
        Dim txtEstadistica As System.Windows.Forms.TextBox

        Try
            ' StrPathBit is joined directly to the file name, so it must end with a path
            ' separator. The False argument overwrites any existing file with the same name.
            sw = New StreamWriter(StrPathBit & "Bit_LIB_" & sHora & ".txt", False)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            If sw IsNot Nothing Then sw.Close()
            Carga_ZLIB = 0
            Exit Function
        End Try

        ' The TextBox is used only as a text buffer and is never shown. Each loader receives it
        ' and appends its own statistics after this header.
        txtEstadistica = New System.Windows.Forms.TextBox
        txtEstadistica.Multiline = True
        txtEstadistica.Text = "Estadísticas del Proceso : " & vbNewLine & vbNewLine
        txtEstadistica.Text &= "Año de Proceso : " & sAno & vbNewLine
        txtEstadistica.Text &= "Mes de Corte   : " & sMes & vbNewLine

        If bRecrea Then
            txtEstadistica.Text &= "Opción de Recrear Tabla : ACTIVADA" & vbNewLine & vbNewLine
        Else
            txtEstadistica.Text &= "Opción de Recrear Tabla : NO ACTIVADA" & vbNewLine & vbNewLine
        End If

        If bGL Then
            txtEstadistica.Text &= "Captura Saldos Contables" & vbNewLine
        End If
        If bAnalisis Then
            txtEstadistica.Text &= "Captura Cuentas Relacionadas" & vbNewLine
        End If
        If bInventario Then
            txtEstadistica.Text &= "Captura Saldos de Inventario" & vbNewLine & vbNewLine
        End If

        ' The stages always run in this order: balances, related accounts, inventory. GC.Collect
        ' runs after each one. Finally closes the log even if a stage throws, and in that case the
        ' log stays empty and Notepad is not opened.
        Try
        If bGL Then
            carga_Saldos_Contables(bRecrea, txtEstadistica, sAno, sMes, sTipoLibro)
            GC.Collect()
        End If

        If bAnalisis Then
            If Not bSQLNuevo Then
                Carga_Analisis(txtEstadistica, sAno, sMes, sTipoLibro)
            Else
                Carga_Analisis_2007(txtEstadistica, sAno, sMes, sTipoLibro)
            End If
            GC.Collect()
        End If

        If bInventario Then
            Carga_Inventario(txtEstadistica, sAno, sMes)
            GC.Collect()
        End If

        txtEstadistica.Text &= "Fin del Proceso." & vbNewLine & vbNewLine

        ' The statistics are written to the file only after every selected stage has finished.
        sw.WriteLine(txtEstadistica.Text)
        Finally
        sw.Close()
        End Try

        ' Notepad opens the log maximized and focused, and Wait is False, so the method returns
        ' without waiting for Notepad to close.
        Shell("Notepad.exe " & StrPathBit & "Bit_LIB_" & sHora & ".txt", AppWinStyle.MaximizedFocus, False, -1)
        GC.Collect()
        Carga_ZLIB = 1

    End Function
End Class
