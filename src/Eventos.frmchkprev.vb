' Builds and runs a form of pre-process checks in the SAP Business One client. The load routine
' creates the form from an .srf definition stored beside the executable. It binds ten check boxes,
' a year combo and a status text to user data sources, then fills the branch and year combos from
' queries. When Accept is pressed, the event handler reads those data sources and runs each
' checked step in a fixed order, writing a titled section per check into a log text file and
' updating the status text between steps; afterwards the log opens in Notepad. The load routine
' must run first, because the handler reads data sources that only it creates.
#Region "Imports"

Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Xml
Imports System.IO
Imports System.Math
Imports SAP_Libros_50.LibData

#End Region

Partial Public Class Eventos

#Region "Definiciones"

#End Region

#Region "Validaciones Previas al Proceso"

    ''' <summary>
    ''' If a form with unique ID "frmchkprev" is already open, it is shown and focused and the
    ''' method returns, so the form is loaded only once.
    ''' </summary>
    Private Sub Carga_Validaciones_previas_al_proceso()
        Dim FPath As String
        Dim xmlDoc As XmlDocument
        Dim Form As SAPbouiCOM.Form
        Dim oUserDataSources As SAPbouiCOM.UserDataSources
        Dim ckb1, ckb2, ckb3, ckb4, ckb5, ckb6, ckb7, ckb8, ckb9, ckb10 As SAPbouiCOM.CheckBox
        Dim cbxano As SAPbouiCOM.ComboBox
        Dim txtproceso As SAPbouiCOM.EditText
        Dim cmbranch As SAPbouiCOM.ComboBox
        Dim dtbranch As System.Data.DataTable

        Try
            xmlDoc = New XmlDocument

            ' Only an exact match on the unique ID reuses an existing form; any other open form is
            ' skipped.
            For Each Form In App.Forms

                Select Case Form.UniqueID
                    Case "frmchkprev"
                        Form.Visible = True
                        Form.Select()
                        Exit Sub
                End Select

            Next

            ' The .srf file must sit in the application's startup folder. If it is missing, Load
            ' throws and the catch below reports the error as a message box.
            FPath = System.Windows.Forms.Application.StartupPath & "\frmchkprev.srf"
            xmlDoc.Load(FPath)

            ' LoadBatchActions creates the form from the XML, and the form is then fetched by its
            ' unique ID. That ID must match the one declared inside the .srf.
            App.LoadBatchActions(xmlDoc.InnerXml)
            Form = App.Forms.Item("frmchkprev")

            'Datasources
            oUserDataSources = Form.DataSources.UserDataSources
            ' These user data sources hold the control values. Their names are reused by SetBound
            ' below and by the Accept handler, which reads "ckbN" expecting "Y" and passes
            ' "cbxano" as the year.
            oUserDataSources.Add("ckb1", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oUserDataSources.Add("ckb2", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oUserDataSources.Add("ckb3", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oUserDataSources.Add("ckb4", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oUserDataSources.Add("ckb5", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oUserDataSources.Add("ckb6", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oUserDataSources.Add("ckb7", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oUserDataSources.Add("ckb8", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oUserDataSources.Add("ckb9", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oUserDataSources.Add("ckb10", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oUserDataSources.Add("cbxano", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oUserDataSources.Add("txtproceso", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)

            ckb1 = DirectCast(Form.Items.Item("ckb1").Specific, SAPbouiCOM.CheckBox)
            ckb2 = DirectCast(Form.Items.Item("ckb2").Specific, SAPbouiCOM.CheckBox)
            ckb3 = DirectCast(Form.Items.Item("ckb3").Specific, SAPbouiCOM.CheckBox)
            ckb4 = DirectCast(Form.Items.Item("ckb4").Specific, SAPbouiCOM.CheckBox)
            ckb5 = DirectCast(Form.Items.Item("ckb5").Specific, SAPbouiCOM.CheckBox)
            ckb6 = DirectCast(Form.Items.Item("ckb6").Specific, SAPbouiCOM.CheckBox)
            ckb7 = DirectCast(Form.Items.Item("ckb7").Specific, SAPbouiCOM.CheckBox)
            ckb8 = DirectCast(Form.Items.Item("ckb8").Specific, SAPbouiCOM.CheckBox)
            ckb9 = DirectCast(Form.Items.Item("ckb9").Specific, SAPbouiCOM.CheckBox)
            ckb10 = DirectCast(Form.Items.Item("ckb10").Specific, SAPbouiCOM.CheckBox)
            cbxano = DirectCast(Form.Items.Item("cbxano").Specific, SAPbouiCOM.ComboBox)
            txtproceso = DirectCast(Form.Items.Item("txtproceso").Specific, SAPbouiCOM.EditText)
            cmbranch = DirectCast(Form.Items.Item("cmbranch").Specific, SAPbouiCOM.ComboBox)
            dtbranch = New System.Data.DataTable

            ' The branch list is filtered by the current user, and it replaces the empty table
            ' created on the previous line.
            dtbranch = OBJSCORE.GetSucursalesUsuario(UsuarioSap)


            ' Each row adds a valid value whose key is the BPLId and whose description is the
            ' NOMBRE column.
            For i As Integer = 0 To dtbranch.Rows.Count - 1
                cmbranch.ValidValues.Add(dtbranch.Rows(i).Item("BPLId").ToString, dtbranch.Rows(i).Item("NOMBRE").ToString)
            Next

            ' The first branch is selected only when at least one row came back; with an empty
            ' table the combo stays blank.
            If dtbranch.Rows.Count > 0 Then
                cmbranch.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If
            ' A regular click on the year combo places the focus there when the form opens.
            Form.Items.Item("cbxano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            ' When the branch flag is anything other than "Y", the branch label and combo are
            ' hidden, though the combo has already been filled.
            If sBranchActivo <> "Y" Then
                Form.Items.Item("txtSuc").Visible = False
                Form.Items.Item("cmbranch").Visible = False
            End If

            ' Binding has to follow the creation of the data sources above, because each control
            ' is tied to the source with the same name.
            ckb1.DataBind.SetBound(True, "", "ckb1")
            ckb2.DataBind.SetBound(True, "", "ckb2")
            ckb3.DataBind.SetBound(True, "", "ckb3")
            ckb4.DataBind.SetBound(True, "", "ckb4")
            ckb5.DataBind.SetBound(True, "", "ckb5")
            ckb6.DataBind.SetBound(True, "", "ckb6")
            ckb7.DataBind.SetBound(True, "", "ckb7")
            ckb8.DataBind.SetBound(True, "", "ckb8")
            ckb9.DataBind.SetBound(True, "", "ckb9")
            ckb10.DataBind.SetBound(True, "", "ckb10")
            cbxano.DataBind.SetBound(True, "", "cbxano")
            txtproceso.DataBind.SetBound(True, "", "txtproceso")

            ' ValOn and ValOff set the strings written into the bound data source. The handler
            ' compares against "Y", so changing ValOn would make every check look unchecked.
            ' Setting Checked to True stores "Y", which means all ten checks start enabled.
            ckb1.ValOff = "N"
            ckb1.ValOn = "Y"
            ckb1.Checked = True
            ckb2.ValOff = "N"
            ckb2.ValOn = "Y"
            ckb2.Checked = True
            ckb3.ValOff = "N"
            ckb3.ValOn = "Y"
            ckb3.Checked = True
            ckb4.ValOff = "N"
            ckb4.ValOn = "Y"
            ckb4.Checked = True
            ckb5.ValOff = "N"
            ckb5.ValOn = "Y"
            ckb5.Checked = True
            ckb6.ValOff = "N"
            ckb6.ValOn = "Y"
            ckb6.Checked = True
            ckb7.ValOff = "N"
            ckb7.ValOn = "Y"
            ckb7.Checked = True
            ckb8.ValOff = "N"
            ckb8.ValOn = "Y"
            ckb8.Checked = True
            ckb9.ValOff = "N"
            ckb9.ValOn = "Y"
            ckb9.Checked = True
            ckb10.ValOff = "N"
            ckb10.ValOn = "Y"
            ckb10.Checked = True

            ' The year combo is filled after binding, so its selected year lands in the "cbxano"
            ' data source that the handler reads.
            Llena_cbxano(Form)

            ' The form becomes visible only after all controls are bound and filled.
            Form.Visible = True

        Catch ex As Exception
            ' Any failure during setup is shown together with its stack trace, and the form may be
            ' left only partly prepared.
            App.MessageBox("Pila de ejecucion: " & ex.StackTrace & " Descripcion del Error:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Parameters are typed Object, so pVal's members are resolved late at run time. Only
    ''' after-action item presses on cmdCanc and cmdAceptar are handled; every other event passes
    ''' through, and BubbleEvent is never changed.
    ''' </summary>
    Private Sub Admin_frmchkprev(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)
        Dim oForm As SAPbouiCOM.Form

        Try

            ' Before_Action False means the handler reacts once the client has finished processing
            ' the click.
            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "cmdCanc" And pVal.Before_Action = False Then
                oForm = App.Forms.Item("frmchkprev")
                oForm.Close()
            ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "cmdAceptar" And pVal.Before_Action = False Then

                ' The log has a fixed name inside the folder held in StrPathBit, so each run
                ' replaces the previous log.
                Dim NomArchivo As String = StrPathBit & "BitacoraCM.txt"
                Dim oUserDataSources As SAPbouiCOM.UserDataSources
                Dim Form As SAPbouiCOM.Form = App.Forms.Item("frmchkprev")
                Dim txtproceso As SAPbouiCOM.EditText

                oUserDataSources = Form.DataSources.UserDataSources

                Form = App.Forms.Item("frmchkprev")
                txtproceso = DirectCast(Form.Items.Item("txtproceso").Specific, SAPbouiCOM.EditText)

                ' DoEvents pumps pending window messages so the status text repaints before a
                ' potentially long check blocks the thread.
                txtproceso.String = "Verificando 1 de 10"
                System.Windows.Forms.Application.DoEvents()

                ' Opening the file with append False truncates it. The Finally below closes the
                ' writer even if a check throws, so the partial log is flushed before the outer
                ' catch reports the error.
                Dim Bitacora As New StreamWriter(NomArchivo, False)
                Try

                ' The first check box controls two sections: currency correction factors here and
                ' the imported-purchases currency analysis next. Both receive the selected year.
                If oUserDataSources.Item("ckb1").Value = "Y" Then
                    Bitacora.WriteLine("** Factores de correción por moneda/situación del periodo **")
                    Opckb1(Bitacora, oUserDataSources.Item("cbxano").Value)
                    Bitacora.WriteLine()
                End If

                ' This block tests the same ckb1 flag on purpose, so unchecking box 1 skips both
                ' currency sections.
                If oUserDataSources.Item("ckb1").Value = "Y" Then
                    Bitacora.WriteLine("** ANALISIS DE MONEDA PARA COMPRAS IMPORTADAS **")
                    Opckb1_1(Bitacora, oUserDataSources.Item("cbxano").Value)
                    Bitacora.WriteLine()
                End If

                ' The form and status item are fetched again before each step. The status text
                ' advances even when that step is unchecked.
                Form = App.Forms.Item("frmchkprev")
                txtproceso = DirectCast(Form.Items.Item("txtproceso").Specific, SAPbouiCOM.EditText)

                txtproceso.String = "Verificando 2 de 10"
                System.Windows.Forms.Application.DoEvents()
                If oUserDataSources.Item("ckb2").Value = "Y" Then
                    Bitacora.WriteLine("** Asignación bodega por defecto **")
                    Opckb2(Bitacora, oUserDataSources.Item("cbxano").Value)
                    Bitacora.WriteLine()
                End If

                Form = App.Forms.Item("frmchkprev")
                txtproceso = DirectCast(Form.Items.Item("txtproceso").Specific, SAPbouiCOM.EditText)

                txtproceso.String = "Verificando 3 de 10"
                System.Windows.Forms.Application.DoEvents()
                If oUserDataSources.Item("ckb3").Value = "Y" Then
                    Bitacora.WriteLine("** Verificación cuentas contables **")
                    Opckb3(Bitacora, oUserDataSources.Item("cbxano").Value)
                    Bitacora.WriteLine()
                End If

                Form = App.Forms.Item("frmchkprev")
                txtproceso = DirectCast(Form.Items.Item("txtproceso").Specific, SAPbouiCOM.EditText)

                txtproceso.String = "Verificando 4 de 10"
                System.Windows.Forms.Application.DoEvents()
                If oUserDataSources.Item("ckb4").Value = "Y" Then
                    Bitacora.WriteLine("** Verificación origen por defecto artículo **")
                    Opckb4(Bitacora, oUserDataSources.Item("cbxano").Value)
                    Bitacora.WriteLine()
                End If

                Form = App.Forms.Item("frmchkprev")
                txtproceso = DirectCast(Form.Items.Item("txtproceso").Specific, SAPbouiCOM.EditText)

                txtproceso.String = "Verificando 5 de 10"
                System.Windows.Forms.Application.DoEvents()
                If oUserDataSources.Item("ckb5").Value = "Y" Then
                    Bitacora.WriteLine("** Verificación moneda por defecto artículo **")
                    Opckb5(Bitacora, oUserDataSources.Item("cbxano").Value)
                    Bitacora.WriteLine()
                End If

                Form = App.Forms.Item("frmchkprev")
                txtproceso = DirectCast(Form.Items.Item("txtproceso").Specific, SAPbouiCOM.EditText)

                txtproceso.String = "Verificando 6 de 10"
                System.Windows.Forms.Application.DoEvents()
                If oUserDataSources.Item("ckb6").Value = "Y" Then
                    Bitacora.WriteLine("** Verificar artículos bloqueados **")
                    ' Checks 6, 7, 9 and 10 take only the writer and do not depend on the selected
                    ' year.
                    Opckb6(Bitacora)
                    Bitacora.WriteLine()
                End If

                Form = App.Forms.Item("frmchkprev")
                txtproceso = DirectCast(Form.Items.Item("txtproceso").Specific, SAPbouiCOM.EditText)

                txtproceso.String = "Verificando 7 de 10"
                System.Windows.Forms.Application.DoEvents()
                If oUserDataSources.Item("ckb7").Value = "Y" Then
                    Bitacora.WriteLine("** Verificar consistencia saldos bodega/compañía **")
                    Opckb7(Bitacora)
                    Bitacora.WriteLine()
                End If

                Form = App.Forms.Item("frmchkprev")
                txtproceso = DirectCast(Form.Items.Item("txtproceso").Specific, SAPbouiCOM.EditText)

                txtproceso.String = "Verificando 8 de 10"
                System.Windows.Forms.Application.DoEvents()
                If oUserDataSources.Item("ckb8").Value = "Y" Then
                    Bitacora.WriteLine("** Verificar bodegas a corregir **")
                    Opckb8(Bitacora, oUserDataSources.Item("cbxano").Value)
                    Bitacora.WriteLine()
                End If

                Form = App.Forms.Item("frmchkprev")
                txtproceso = DirectCast(Form.Items.Item("txtproceso").Specific, SAPbouiCOM.EditText)

                txtproceso.String = "Verificando 9 de 10"
                System.Windows.Forms.Application.DoEvents()
                If oUserDataSources.Item("ckb9").Value = "Y" Then
                    Bitacora.WriteLine("** Verificar tipo proveedor asignado **")
                    Opckb9(Bitacora)
                    Bitacora.WriteLine()
                End If

                Form = App.Forms.Item("frmchkprev")
                txtproceso = DirectCast(Form.Items.Item("txtproceso").Specific, SAPbouiCOM.EditText)

                txtproceso.String = "Verificando 10 de 10"
                System.Windows.Forms.Application.DoEvents()
                If oUserDataSources.Item("ckb10").Value = "Y" Then
                    Bitacora.WriteLine("** Verificar articulos cancelados con stock **")
                    Opckb10(Bitacora)
                    Bitacora.WriteLine()
                End If

                Finally
                    Bitacora.Close()
                End Try

                ' Notepad is started only after the writer is closed, so the whole log is on disk.
                ' If any check throws, control jumps to the outer catch and Notepad never opens.
                Shell("Notepad.exe " & NomArchivo, AppWinStyle.NormalFocus)

                ' The status text is cleared through its data source, leaving a single space.
                oUserDataSources.Item("txtproceso").Value = " "

            End If

        Catch ex As Exception
            ' Errors from any check, or from opening the log, are reported here with their stack
            ' trace.
            App.MessageBox("Pila de ejecucion: " & ex.StackTrace & " Descripcion del Error:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the year combo from the U_Year column and selects the first row's year by value. With
    ''' no rows, nothing is added or selected, and the current-year default is unused.
    ''' </summary>
    Private Sub Llena_cbxano(ByVal frm As SAPbouiCOM.Form)
        Dim dttablacierre As System.Data.DataTable
        Dim i As Integer
        Dim valor As String
        Dim cbxano As SAPbouiCOM.ComboBox
        ' The integer year is implicitly converted to a string. Any rows returned by the query
        ' replace this value.
        Dim Anio As String = Date.Now.Year

        Try

            cbxano = DirectCast(frm.Items.Item("cbxano").Specific, SAPbouiCOM.ComboBox)
            dttablacierre = OBJSCORE.GetAnosZCIN1

            If dttablacierre.Rows.Count > 0 Then

                For i = 0 To dttablacierre.Rows.Count - 1
                    ' Only the first row sets the year to select. For example, rows 2024 then 2023
                    ' add both values and select 2024, so the default choice depends on the order
                    ' the query returns.
                    If i = 0 Then
                        Anio = CStr(dttablacierre.Rows(i).Item("U_Year"))
                    End If

                    valor = CStr(dttablacierre.Rows(i).Item("U_Year"))
                    cbxano.ValidValues.Add(valor, valor)
                Next

                cbxano.Select(Anio, SAPbouiCOM.BoSearchKey.psk_ByValue)

            End If
        Catch ex As Exception
            ' A failure here is reported but does not stop the caller, which still makes the form
            ' visible.
            App.MessageBox("Pila de ejecucion: " & ex.StackTrace & " Descripcion del Error:" & ex.Message)
        End Try
    End Sub

#End Region

End Class
