' Builds and drives two SAP Business One screens whose layouts are loaded from .srf XML files
' beside the executable: a yearly withholding consolidation form (frmlibcon) and a certificate
' form (frmlibcer). Each loader applies its layout as batch actions and binds checkboxes to
' same-named user data sources holding Y/N. Each also defaults the year to the previous calendar
' year and fills a branch combo from the current user's branches, hiding it unless sBranchActivo
' is "Y". Admin_frmlibcon reacts to the OK click by applying the chosen branch and calling
' Imprime_Consolidado. That function reads the form's year and flags, requires IPC factors and
' consolidated rows for that year, and passes both tables to Report. Forms are found by fixed
' UIDs, so Carga_Consolidado must have opened frmlibcon before its handler runs.
Imports System.Windows.Forms

Partial Public Class Eventos

#Region "Definiciones"

#End Region

    ''' <summary>
    ''' Prepares frmlibcon after its layout is applied; any later exception shows the error, tries
    ''' to close the half-built form and returns, so focus and visibility are only set when every
    ''' step succeeded.
    ''' </summary>
    Private Sub Carga_Consolidado(ByVal tipo As String)
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlFile As String
        Dim FrmGen As SAPbouiCOM.Form
        Dim chkborrador As SAPbouiCOM.CheckBox
        Dim chkexcel As SAPbouiCOM.CheckBox
        Dim cmbbran As SAPbouiCOM.ComboBox

        Try
            ' The path is built from StartupPath, so the .srf must sit next to the executable; a
            ' missing or malformed file raises into the outer Catch.
            oXmlFile = Application.StartupPath & "\frmlibcon.srf"
            oXmlDoc.Load(oXmlFile)
            Dim oDt As System.Data.DataTable
            Try
                ' If the batch cannot be applied, the message is shown and the method returns with
                ' no form setup.
                App.LoadBatchActions(oXmlDoc.InnerXml)
            Catch ex As Exception
                App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message)
                Exit Sub
            End Try
            ' The batch creates the form under the UID "frmlibcon" declared in the layout, and
            ' every later lookup here and in the handler relies on that UID.
            FrmGen = App.Forms.Item("frmlibcon")

            ' These sources must exist before the SetBound calls below, because each checkbox
            ' binds by name to the source with the same name.
            FrmGen.DataSources.UserDataSources.Add("chkbor", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            FrmGen.DataSources.UserDataSources.Add("chkexcel", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            FrmGen.DataSources.UserDataSources.Add("txtano", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            FrmGen.DataSources.UserDataSources.Add("cmbBran", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)

            ' The integer result of the current year minus one is converted implicitly to text, so
            ' the form opens on the previous year.
            CType(FrmGen.Items.Item("txtano").Specific, SAPbouiCOM.EditText).String = Today.Year - 1

            chkborrador = CType(FrmGen.Items.Item("chkbor").Specific, SAPbouiCOM.CheckBox)
            chkborrador.DataBind.SetBound(True, "", "chkbor")
            ' ValOn/ValOff make the bound source hold "Y" or "N"; Imprime_Consolidado reads
            ' Checked directly and rebuilds the same Y/N flags itself.
            chkborrador.ValOff = "N"
            chkborrador.ValOn = "Y"
            chkborrador.Checked = True

            chkexcel = CType(FrmGen.Items.Item("chkexcel").Specific, SAPbouiCOM.CheckBox)
            chkexcel.DataBind.SetBound(True, "", "chkexcel")
            chkexcel.ValOff = "N"
            chkexcel.ValOn = "Y"
            chkexcel.Checked = False

            FrmGen.Title = "Consolidado de Retenciones"

            CType(FrmGen.Items.Item("lblexcel").Specific, SAPbouiCOM.PictureBox).Picture = Application.StartupPath & "\logoExcel.jpg"

            cmbbran = CType(FrmGen.Items.Item("cmbBran").Specific, SAPbouiCOM.ComboBox)
            oDt = New DataTable

            ' The empty table created above is replaced by this result; each row becomes a combo
            ' entry whose value is BPLId and whose description is NOMBRE.
            oDt = OBJSCORE.GetSucursalesUsuario(UsuarioSap)

            For i = 0 To oDt.Rows.Count - 1
                cmbbran.ValidValues.Add(oDt.Rows(i).Item("BPLId").ToString, oDt.Rows(i).Item("NOMBRE").ToString)
            Next
            ' The first branch is preselected only when the user has at least one; with no rows
            ' the combo stays empty with nothing selected.
            If oDt.Rows.Count > 0 Then
                cmbbran.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If

            ' The combo is filled either way, but when branch mode is not "Y" its label and the
            ' combo are hidden and focus goes to the year field.
            If sBranchActivo <> "Y" Then
                FrmGen.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                FrmGen.Items.Item("txtSuc").Visible = False
                FrmGen.Items.Item("cmbBran").Visible = False
            End If

        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message)
            Try
                App.Forms.Item("frmlibcon").Close()
            Catch
            End Try
            Exit Sub
        End Try

        ' Only reached when setup completed, because both Catch paths exit before this point.
        FrmGen.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        FrmGen.Visible = True
    End Sub

    ''' <summary>
    ''' Dispatches on the class-level Tipo, not on a parameter; only "CON" is handled, and only for
    ''' a click on cmdOK after the client has processed it (Before_Action False).
    ''' </summary>
    Private Sub Admin_frmlibcon(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)
        Dim cmbBran As SAPbouiCOM.ComboBox
        Select Case Tipo
            Case "CON"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
                    frm = App.Forms.Item("frmlibcon")
                    cmbBran = CType(frm.Items.Item("cmbBran").Specific, SAPbouiCOM.ComboBox)
                    ' The value passed is the BPLId stored as the combo value in
                    ' Carga_Consolidado, and it is applied before the report is produced.
                    Call SetSucursal(cmbBran.Selected.Value.ToString)
                    Call Imprime_Consolidado("CON", FormUID, pVal, BubbleEvent)
                    ' After printing, Actualizo is set, the button caption is put back to "OK" and
                    ' the form is refreshed so the change shows.
                    Actualizo = True
                    Dim Boton1 As SAPbouiCOM.Button
                    Boton1 = CType(frm.Items.Item("cmdOK").Specific, SAPbouiCOM.Button)
                    Boton1.Caption = "OK"
                    frm.Refresh()
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Collects the year and the two Y/N flags from frmlibcon, validates the year, then loads IPC
    ''' factors and consolidated rows for it; each failed check shows a message and leaves before
    ''' any report is opened.
    ''' </summary>
    Private Function Imprime_Consolidado(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim dt As New DataTable
        Dim IPC As New DataTable
        Dim frm As SAPbouiCOM.Form
        Dim txtano As SAPbouiCOM.EditText
        Dim chkborrador As SAPbouiCOM.CheckBox
        Dim chkexcel As SAPbouiCOM.CheckBox
        Dim borrador As String
        Dim ano As String
        Dim empresa As String
        Dim excelflag As String

        frm = App.Forms.Item("frmlibcon")
        ' Control reads sit in their own Try so a missing item stops the function with its message
        ' rather than reaching the report stage.
        Try
            txtano = CType(frm.Items.Item("txtano").Specific, SAPbouiCOM.EditText)
            ano = txtano.String
            chkborrador = CType(frm.Items.Item("chkbor").Specific, SAPbouiCOM.CheckBox)
            If chkborrador.Checked Then
                borrador = "Y"
            Else
                borrador = "N"
            End If
            chkexcel = CType(frm.Items.Item("chkexcel").Specific, SAPbouiCOM.CheckBox)
            If chkexcel.Checked Then
                excelflag = "Y"
            Else
                excelflag = "N"
            End If

        Catch ex As Exception
            App.MessageBox(ex.Message)
            Exit Function
        End Try

        empresa = gral_CompnyName


        Dim anoNum As Integer
        ' TryParse rejects text such as "" or "abc" before the CInt calls below could throw; an
        ' empty year shows "Año no válido: ".
        If Not Integer.TryParse(ano, anoNum) Then
            App.MessageBox("Año no válido: " & ano)
            Exit Function
        End If
        ' SepDecimalB1 is passed through unchanged along with the parsed year.
        IPC = OBJSCORE.GetZIPC(CInt(ano), SepDecimalB1)

        ' Without IPC factors for the year no report is built, even if consolidated data exists.
        If IPC.Rows.Count = 0 Then
            App.MessageBox("No existen Factores de I.P.C. para el año " & ano)
            Exit Function
        End If

        dt = OBJSCORE.GetConsolidado(CInt(ano))

        If dt.Rows.Count = 0 Then
            App.MessageBox("Nada en el rango especificado")
            Exit Function
        End If

        If dt.Rows.Count <> 0 Then
            ' The report gets both tables, the type code, the year text, both flags and a fixed
            ' title; its company field is filled from BranchNombre.
            Dim objrepo As New Report
            objrepo.dtt = dt
            objrepo.dttIPC = IPC
            objrepo.ltipo = ltipo
            objrepo.empresa = BranchNombre
            objrepo.ano = ano
            objrepo.borrador = borrador
            objrepo.excelflag = excelflag
            objrepo.titulo1 = "Consolidado de Retenciones"
            objrepo.OpenReport()
        Else
            App.MessageBox("Nada en el rango especificado")
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Prepares frmlibcer the same way as the consolidation form, adding company header fields, a
    ''' basis combo, a company-type combo and four Y/N checkboxes. Generales.str_tax is cleared and
    ''' the form shown only after setup succeeds.
    ''' </summary>
    Private Sub Carga_Certificado(ByVal tipo As String)
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlFile As String
        Dim FrmGen As SAPbouiCOM.Form
        Dim chkpantalla As SAPbouiCOM.CheckBox
        Dim chkgeneral As SAPbouiCOM.CheckBox
        Dim chkreceptor As SAPbouiCOM.CheckBox
        Dim chkmone As SAPbouiCOM.CheckBox
        Dim txtano As SAPbouiCOM.EditText
        Dim txtrute As SAPbouiCOM.EditText
        Dim txtname As SAPbouiCOM.EditText
        Dim txtrutr As SAPbouiCOM.EditText
        Dim txtdir As SAPbouiCOM.EditText
        Dim txtcom As SAPbouiCOM.EditText
        Dim txtciu As SAPbouiCOM.EditText
        Dim txtgiro As SAPbouiCOM.EditText
        Dim txtrep As SAPbouiCOM.EditText
        Dim txtdat As SAPbouiCOM.EditText
        Dim cmbpor As SAPbouiCOM.ComboBox
        Dim cmbtipo As SAPbouiCOM.ComboBox
        Dim cmbbran As SAPbouiCOM.ComboBox

        Try
            oXmlFile = Application.StartupPath & "\frmlibcer.srf"
            oXmlDoc.Load(oXmlFile)
            Dim oDt As System.Data.DataTable
            Try
                ' If the batch fails, an existing frmlibcer is closed and the method returns; an
                ' exception from that Close escapes to the outer Catch.
                App.LoadBatchActions(oXmlDoc.InnerXml)
            Catch ex As Exception
                App.Forms.Item("frmlibcer").Close()
                Exit Sub
            End Try
            FrmGen = App.Forms.Item("frmlibcer")

            FrmGen.DataSources.UserDataSources.Add("chkpant", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            FrmGen.DataSources.UserDataSources.Add("chkgen", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            FrmGen.DataSources.UserDataSources.Add("chkrec", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            FrmGen.DataSources.UserDataSources.Add("chkmone", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            FrmGen.DataSources.UserDataSources.Add("txtano", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            FrmGen.DataSources.UserDataSources.Add("cmbBran", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)


            txtano = CType(FrmGen.Items.Item("txtano").Specific, SAPbouiCOM.EditText)
            ' Same previous-year default as the consolidation form, set through Value instead of
            ' String.
            txtano.Value = Today.Year - 1
            txtrute = CType(FrmGen.Items.Item("txtrut").Specific, SAPbouiCOM.EditText)
            txtrute.String = "Todos"

            cmbpor = CType(FrmGen.Items.Item("cmbpor").Specific, SAPbouiCOM.ComboBox)
            cmbpor.ValidValues.Add("D", "Documento")
            cmbpor.ValidValues.Add("C", "Contable")
            ' "D" (Documento) is the default basis; "C" is the only other choice.
            cmbpor.Select("D", SAPbouiCOM.BoSearchKey.psk_ByValue)

            chkpantalla = CType(FrmGen.Items.Item("chkpant").Specific, SAPbouiCOM.CheckBox)
            chkpantalla.DataBind.SetBound(True, "", "chkpant")
            chkpantalla.ValOff = "N"
            chkpantalla.ValOn = "Y"
            chkpantalla.Checked = True

            chkgeneral = CType(FrmGen.Items.Item("chkgen").Specific, SAPbouiCOM.CheckBox)
            chkgeneral.DataBind.SetBound(True, "", "chkgen")
            chkgeneral.ValOff = "N"
            chkgeneral.ValOn = "Y"
            chkgeneral.Checked = False

            chkmone = CType(FrmGen.Items.Item("chkmone").Specific, SAPbouiCOM.CheckBox)
            chkmone.DataBind.SetBound(True, "", "chkmone")
            chkmone.ValOff = "N"
            chkmone.ValOn = "Y"
            ' Checked by default; whether the user can change it depends on the currency
            ' comparison below.
            chkmone.Checked = True

            chkreceptor = CType(FrmGen.Items.Item("chkrec").Specific, SAPbouiCOM.CheckBox)
            chkreceptor.DataBind.SetBound(True, "", "chkrec")
            chkreceptor.ValOff = "N"
            chkreceptor.ValOn = "Y"
            chkreceptor.Checked = False

            txtrute = CType(FrmGen.Items.Item("txtrute").Specific, SAPbouiCOM.EditText)
            txtname = CType(FrmGen.Items.Item("txtname").Specific, SAPbouiCOM.EditText)
            txtdir = CType(FrmGen.Items.Item("txtdir").Specific, SAPbouiCOM.EditText)
            txtcom = CType(FrmGen.Items.Item("txtcom").Specific, SAPbouiCOM.EditText)
            txtciu = CType(FrmGen.Items.Item("txtciu").Specific, SAPbouiCOM.EditText)
            txtgiro = CType(FrmGen.Items.Item("txtgiro").Specific, SAPbouiCOM.EditText)
            txtrep = CType(FrmGen.Items.Item("txtrep").Specific, SAPbouiCOM.EditText)
            txtrutr = CType(FrmGen.Items.Item("txtrutr").Specific, SAPbouiCOM.EditText)
            txtdat = CType(FrmGen.Items.Item("txtfecha").Specific, SAPbouiCOM.EditText)
            ' A blank date field makes the city "Santiago"; the date field is then rebuilt as
            ' city, comma and the current long date, e.g. "Santiago, " followed by today's long
            ' date text.
            If Trim(txtdat.String) = "" Then txtciu.String = "Santiago"
            txtdat.String = txtciu.String & ", " & Today.ToLongDateString

            ' If reading the company globals throws, the fields get prompt text instead, and
            ' chkmone keeps the enabled state from the layout.
            Try
                txtname.String = gral_CompnyName
                txtrute.String = gral_RevOffice
                txtrep.String = gral_manager
                ' The currency checkbox is disabled when main and system currency are equal, since
                ' both would give the same amounts.
                If gral_MainCurncy = gral_SysCurrncy Then
                    FrmGen.Items.Item("chkmone").Enabled = False
                Else
                    FrmGen.Items.Item("chkmone").Enabled = True
                End If
            Catch ex As Exception
                txtname.String = "Razón Social de la Empresa"
                txtrute.String = "Ingrese RUT"
                txtrep.String = "Ingrese Representante Legal"
            End Try

            cmbtipo = CType(FrmGen.Items.Item("cmbtipo").Specific, SAPbouiCOM.ComboBox)
            cmbtipo.ValidValues.Add("1", "Sociedad Anónima Cerrada")
            cmbtipo.ValidValues.Add("2", "Sociedad de Responsabilidad Limitada")
            cmbtipo.ValidValues.Add("3", "Sociedad Anónima Abierta")
            cmbtipo.ValidValues.Add("4", "Corporación sin fines de Lucro")
            cmbtipo.ValidValues.Add("5", "Fundación")
            cmbtipo.ValidValues.Add("6", "Federación Gremial")
            ' Company type "1" (Sociedad Anónima Cerrada) is preselected out of the six codes.
            cmbtipo.Select("1", SAPbouiCOM.BoSearchKey.psk_ByValue)

            cmbbran = CType(FrmGen.Items.Item("cmbBran").Specific, SAPbouiCOM.ComboBox)
            oDt = New DataTable

            oDt = OBJSCORE.GetSucursalesUsuario(UsuarioSap)

            For i = 0 To oDt.Rows.Count - 1
                cmbbran.ValidValues.Add(oDt.Rows(i).Item("BPLId").ToString, oDt.Rows(i).Item("NOMBRE").ToString)

            Next
            If oDt.Rows.Count > 0 Then
                cmbbran.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If

            If sBranchActivo <> "Y" Then
                FrmGen.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                FrmGen.Items.Item("txtSuc").Visible = False
                FrmGen.Items.Item("cmbBran").Visible = False
            End If


        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message)
            Try
                App.Forms.Item("frmlibcer").Close()
            Catch
            End Try
            Exit Sub
        End Try
        ' Reset only after the form is fully built; both failure paths return before this line.
        Generales.str_tax = ""

        FrmGen.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        FrmGen.Visible = True
    End Sub

End Class
