' Builds and shows the general-ledger parameter form, then answers its button clicks. Carga_Mayor
' loads the form definition from a .srf file in the startup folder, creates user data sources,
' binds the date fields and check boxes to them, fills defaults and the branch list, and shows the
' form only once setup is done. Admin_frmlibmay handles only after-action clicks, and only while
' the shared Tipo is "MAY". It finds the form again by the UID "frmlibmay", so Carga_Mayor must
' run first. It uses the shared frm field, not Carga_Mayor's local frm.
Imports System.Xml

Partial Public Class Eventos

    Private Sub Carga_Mayor(ByVal tipoLibro As String)

        Dim Xmldoc As New System.Xml.XmlDocument
        Dim m_sXMLFile As String
        Dim frm As SAPbouiCOM.Form

        Dim opBtn As SAPbouiCOM.OptionBtn

        ' The version number decides at the option-button block below whether the two option
        ' buttons are set up, using the threshold 800000.
        Dim oVersion As Integer = OBJSCORE.GetVersion_SQL("")
        Verifica_Configuracion_LIBROS()

        Try
            ' A missing or malformed file makes Xmldoc.Load throw, and the outer Catch reports it
            ' before any form exists.
            m_sXMLFile = System.Windows.Forms.Application.StartupPath & "\frmlibmay.srf"

            Xmldoc.Load(m_sXMLFile)
            Try
                ' If the batch load fails, the message is shown and the method returns with no form.
                App.LoadBatchActions(Xmldoc.InnerXml)
            Catch ex As Exception
                App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message)
                Exit Sub
            End Try

            ' The UID must match the one in the .srf definition, because the handler below looks
            ' the form up by the same string.
            frm = App.Forms.Item("frmlibmay")

            ' Each data source must exist before the matching SetBound call further down, or the
            ' binding fails.
            frm.DataSources.UserDataSources.Add("chkbor", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            frm.DataSources.UserDataSources.Add("chkexcel", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            frm.DataSources.UserDataSources.Add("chk_sin_mv", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            frm.DataSources.UserDataSources.Add("txtdesde", SAPbouiCOM.BoDataType.dt_DATE, 254)
            frm.DataSources.UserDataSources.Add("txthasta", SAPbouiCOM.BoDataType.dt_DATE, 254)

            Dim txtdesde As SAPbouiCOM.EditText = frm.Items.Item("txtdesde").Specific
            Dim txthasta As SAPbouiCOM.EditText = frm.Items.Item("txthasta").Specific
            Dim txtCtaDesde As SAPbouiCOM.EditText = frm.Items.Item("ctadesde").Specific
            Dim txtCtahasta As SAPbouiCOM.EditText = frm.Items.Item("ctahasta").Specific

            txtdesde.DataBind.SetBound(True, "", "txtdesde")
            txthasta.DataBind.SetBound(True, "", "txthasta")
            ' Format gives eight digits (year, month, day), the text form SAP date fields take, so
            ' both ends of the range start as today.
            txtdesde.Value = Format(Today, "yyyyMMdd")
            txthasta.Value = Format(Today, "yyyyMMdd")

            Dim chkBorr As SAPbouiCOM.CheckBox = frm.Items.Item("chkbor").Specific
            chkBorr.DataBind.SetBound(True, "", "chkbor")
            ' The bound data source then holds "Y" or "N", not a Boolean.
            chkBorr.ValOff = "N"
            chkBorr.ValOn = "Y"
            chkBorr.Checked = True

            Dim chkExcel As SAPbouiCOM.CheckBox = frm.Items.Item("chkexcel").Specific
            chkExcel.DataBind.SetBound(True, "", "chkexcel")
            chkExcel.ValOff = "N"
            chkExcel.ValOn = "Y"
            chkExcel.Checked = False

            Dim cmbTipo As SAPbouiCOM.ComboBox = frm.Items.Item("cmbtipo").Specific
            cmbTipo.ValidValues.Add("TR", "TRIBUTARIO")
            cmbTipo.ValidValues.Add("IF", "IFRS")
            cmbTipo.Select("TR")

            Dim NumLin As Integer
            Dim cmbSucursal As SAPbouiCOM.ComboBox = frm.Items.Item("cmbBran").Specific

            ' Both option buttons bind to the single one-character source OpBtnDS and are grouped,
            ' so only one can be selected. The click then leaves "button_loc" as the chosen one.
            If oVersion > 800000 Then
                frm.DataSources.UserDataSources.Add("OpBtnDS", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
                frm.DataSources.UserDataSources.Add("button_loc", SAPbouiCOM.BoDataType.dt_LONG_TEXT)
                opBtn = frm.Items.Item("button_loc").Specific
                opBtn.DataBind.SetBound(True, "", "OpBtnDS")
                opBtn.Selected = True
                frm.DataSources.UserDataSources.Add("button_sis", SAPbouiCOM.BoDataType.dt_LONG_TEXT)
                opBtn = frm.Items.Item("button_sis").Specific
                opBtn.GroupWith("button_loc")
                opBtn.DataBind.SetBound(True, "", "OpBtnDS")
                frm.Items.Item("button_loc").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            End If
            Dim dtb As New DataTable
            dtb = OBJSCORE.GetSucursalesUsuario(UsuarioSap)
            For NumLin = 0 To dtb.Rows.Count - 1
                cmbSucursal.ValidValues.Add(dtb.Rows(NumLin).Item("BPLId").ToString, dtb.Rows(NumLin).Item("NOMBRE").ToString)
            Next
            ' With no branches for the user the combo stays empty, and nothing is selected.
            If dtb.Rows.Count > 0 Then
                cmbSucursal.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If

            Dim chkSinMv As SAPbouiCOM.CheckBox = frm.Items.Item("chk_sin_mv").Specific
            chkSinMv.DataBind.SetBound(True, "", "chk_sin_mv")

            chkSinMv.ValOff = "N"
            chkSinMv.ValOn = "Y"
            chkSinMv.Checked = False

            ' Branch selection is hidden unless sBranchActivo is exactly "Y", so any other value,
            ' including empty, hides it.
            If sBranchActivo <> "Y" Then
                frm.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                frm.Items.Item("txtSuc").Visible = False
                frm.Items.Item("cmbBran").Visible = False
            End If
            frm.Title = "Libro Mayor"


            ' The account range fields start with these texts until the search buttons replace
            ' them.
            txtCtaDesde.String = "Inicio"
            txtCtahasta.String = "Final"

            Dim oPicture As SAPbouiCOM.PictureBox = frm.Items.Item("lblexcel").Specific
            oPicture.Picture = System.Windows.Forms.Application.StartupPath & "\logoExcel.jpg"

            Dim btn As SAPbouiCOM.Button = frm.Items.Item("cmddesde").Specific
            btn.Image = System.Windows.Forms.Application.StartupPath & "\srch2.jpg"
            btn = frm.Items.Item("cmdhasta").Specific
            btn.Image = System.Windows.Forms.Application.StartupPath & "\srch2.jpg"
        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message)
            ' frm is still Nothing if the failure happened before the form lookup, so Close is
            ' skipped then.
            If frm IsNot Nothing Then frm.Close()

            Exit Sub
        End Try

        frm.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        frm.Visible = True
    End Sub

    ''' <summary>
    ''' The parameters are typed Object, so pVal's members are resolved late at run time.
    ''' </summary>
    Private Sub Admin_frmlibmay(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)
        Select Case Tipo
            Case "MAY"
                ' Only clicks after the action is done (Before_Action = False) are handled, so the
                ' event is never cancelled here.
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
                    Dim cmbBran As SAPbouiCOM.ComboBox
                    frm = App.Forms.Item("frmlibmay")
                    cmbBran = frm.Items.Item("cmbBran").Specific

                    ' The branch is set from the combo before printing, so Imprime_Mayor runs with
                    ' the current selection.
                    SetSucursal(cmbBran.Selected.Value.ToString)
                    Dim Resultado As Integer = Imprime_Mayor("MAY", FormUID, pVal, BubbleEvent)
                    ' Actualizo is set whatever Resultado holds.
                    Actualizo = True
                    Dim Btn As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                    Btn.Caption = "OK"
                    frm.Refresh()

                ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmddesde" And pVal.Before_Action = False Then
                    frm = App.Forms.Item("frmlibmay")
                    Dim txtCtaDesde As SAPbouiCOM.EditText = frm.Items.Item("ctadesde").Specific
                    ' Busqueda's return value replaces the text of the from-account field.
                    txtCtaDesde.String = Busqueda(pVal.FormUID, "ctadesde", "ctahasta", "Crear", "CODCTA1", "", "")

                ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdhasta" And pVal.Before_Action = False Then
                    frm = App.Forms.Item("frmlibmay")
                    Dim txtCtahasta As SAPbouiCOM.EditText = frm.Items.Item("ctahasta").Specific
                    ' The same search, keyed on "ctahasta", fills the to-account field.
                    txtCtahasta.String = Busqueda(pVal.FormUID, "ctahasta", "ctahasta", "Crear", "CODCTA1", "", "")
                Else

                End If

        End Select

    End Sub
End Class
