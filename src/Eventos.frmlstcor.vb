' Loads and handles three SAP Business One report forms inside the Eventos partial class. Each
' loader reads an .srf XML form definition from the application startup folder and passes it to
' the UI through LoadBatchActions. It then adds user data sources, binds and defaults the
' controls, fills the branch combo with the user's branches and shows the form. The Admin_
' handlers react only to clicks after the action has run. Search buttons fill an edit text through
' Busqueda. cmdOK passes the selected branch to SetSucursal, runs the print routine, sets
' Actualizo, shows a completion message and closes the form. All of them go through the shared App
' and frm objects.
#Region "Imports"

Imports System.Xml

#End Region

Partial Public Class Eventos

#Region "Declaraciones"

#End Region

#Region "Formularios"


#Region "Reporte"

#Region "frmlstcor"

    ''' <summary>
    ''' pVal is typed Object, so its members are resolved late at runtime. Because the conditions
    ''' use And, not AndAlso, every operand is evaluated; any event other than these three
    ''' after-action clicks does nothing.
    ''' </summary>
    Private Sub Admin_frmlstcor(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)

        Dim rc As Integer
        Dim Combo As SAPbouiCOM.ComboBox

        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdbodega" And pVal.Before_Action = False Then

            ' The form is fetched by the fixed UID "frmlstcor" rather than by FormUID, so it must
            ' be open under that UID.
            frm = App.Forms.Item("frmlstcor")
            Dim otext As SAPbouiCOM.EditText = frm.Items.Item("txtbodega").Specific
            otext.String = Busqueda(pVal.FormUID, "txtbodega", "txtitem", "Crear", "CODBOD1", "", "")

        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmditem" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmlstcor")
            Dim otext As SAPbouiCOM.EditText = frm.Items.Item("txtitem").Specific
            otext.String = Busqueda(pVal.FormUID, "txtitem", "txtitem", "Crear", "CODITM1", "", "")

        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmlstcor")
            Combo = frm.Items.Item("cmbranch").Specific
            ' A branch must be selected here: if none is, Selected is Nothing and reading Value
            ' throws.
            SetSucursal(Combo.Selected.Value.ToString)

            ' The report type code "COR" is passed to the print routine, and the completion
            ' message below is shown only after that routine returns.
            rc = Imprime_frmlstcor("COR", FormUID, pVal, BubbleEvent)
            Actualizo = True

            ' The OK caption is restored and the form refreshed before the modal message, and the
            ' form is closed only after the user dismisses it.
            Dim boton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
            boton.Caption = "OK"
            frm.Refresh()
            App.MessageBox("Informe Proceso Corrección Finalizado...", 1, "Ok")
            App.Forms.Item(FormUID).Close()
        End If
    End Sub

    ''' <summary>
    ''' Builds frmcorcta with the account search button, a year field, an Excel checkbox and the
    ''' branch combo, then shows the form. Every failure is reported in a message box and ends the
    ''' load.
    ''' </summary>
    Private Sub Carga_pantalla_frmcorcta(ByVal tipo As String)

        Dim dtvendedor As DataTable = New DataTable()
        Dim dtNombreBase As String = gral_CompnyName
        Dim oForm As SAPbouiCOM.Form

        ' CostoPorBodega is set before the form loads, from whether gral_pricesys equals "Y".
        If gral_pricesys = "Y" Then
            CostoPorBodega = True
        Else
            CostoPorBodega = False
        End If

        Try
            Dim xmlDoc As New Xml.XmlDocument()
            Dim strPath As String = System.Windows.Forms.Application.StartupPath & _
                                    "\frmcorcta.srf"
            Dim strInnerXML As String
            ' If the .srf file is missing, Load throws and the outer catch reports it; oForm is
            ' still Nothing then, so the guarded close is skipped.
            xmlDoc.Load(strPath)

            Try
                strInnerXML = xmlDoc.InnerXml
                App.LoadBatchActions(strInnerXML)
                xmlDoc.InnerXml = strInnerXML
            Catch ex As Exception
                App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok")
                ' The inner catch closes frmcorcta in case a failed batch load left it partly
                ' created.
                App.Forms.Item("frmcorcta").Close()
                Exit Sub
            End Try

            oForm = App.Forms.Item("frmcorcta")

            ' User data sources must exist before a control can be bound to them by name; chkexcel
            ' is bound to its source just below.
            oForm.DataSources.UserDataSources.Add("chkexcel", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("txtano", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 254)
            oForm.DataSources.UserDataSources.Add("txtcta", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 254)

            Dim oEdit As SAPbouiCOM.EditText = oForm.Items.Item("txtano").Specific
            ' The year field starts at the year before the current one.
            oEdit.String = Today.Year - 1

            Dim oChkExcel As SAPbouiCOM.CheckBox = oForm.Items.Item("chkexcel").Specific
            oChkExcel.DataBind.SetBound(True, "", "chkexcel")
            ' The checkbox stores "Y" when checked and "N" when not, and it starts unchecked.
            oChkExcel.ValOff = "N" : oChkExcel.ValOn = "Y" : oChkExcel.Checked = 0

            Dim oPic As SAPbouiCOM.PictureBox = oForm.Items.Item("lblexcel").Specific
            oPic.Picture = System.Windows.Forms.Application.StartupPath & "\logoExcel.jpg"

            oForm.Title = "Correc. Monet. por Cuenta"

            oForm.Items.Item("cmdcta").Enabled = True

            Dim oedt1 As SAPbouiCOM.EditText = oForm.Items.Item("txtcta").Specific
            oedt1.String = "Todos"


            Dim oBut As SAPbouiCOM.Button = oForm.Items.Item("cmdcta").Specific
            oBut.Image = System.Windows.Forms.Application.StartupPath & "\srch2.jpg"

            Dim combo As SAPbouiCOM.ComboBox = oForm.Items.Item("cmbranch").Specific


            Dim dt As New DataTable
            ' Each branch row supplies BPLId as the stored value and NOMBRE as the text shown. The
            ' first row is selected when rows exist, which gives cmdOK's SetSucursal call a value.
            dt = OBJSCORE.GetSucursalesUsuario(UsuarioSap)
            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1
                combo.ValidValues.Add(dt.Rows(i).Item("BPLId").ToString, dt.Rows(i).Item("NOMBRE").ToString)
            Next
            If dt.Rows.Count > 0 Then
                combo.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If

            oForm.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            ' When sBranchActivo is not "Y", only the branch label and combo are hidden; the combo
            ' is still filled and selected.
            If sBranchActivo <> "Y" Then
                oForm.Items.Item("txtSuc").Visible = False
                oForm.Items.Item("cmbranch").Visible = False
            End If

        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok")
            If oForm IsNot Nothing Then oForm.Close()
            Exit Sub
        End Try

        ' Focus and visibility are set last, so the user only sees the form once it is fully
        ' populated.
        oForm.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Visible = True

    End Sub

    ''' <summary>
    ''' Handles frmcorcta like frmlstcor: cmdcta fills txtcta through an account search, and cmdOK
    ''' prints the "CORCTA" report with the selected branch.
    ''' </summary>
    Private Sub Admin_frmcorcta(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)

        Dim rc As Integer
        Dim Combo As SAPbouiCOM.ComboBox

        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdcta" _
                And pVal.Before_Action = False Then

            frm = App.Forms.Item("frmcorcta")
            Dim otext As SAPbouiCOM.EditText = frm.Items.Item("txtcta").Specific
            otext.String = Busqueda(pVal.FormUID, "txtcta", "txtcta", "Crear", "CODCTA1", "", "")

        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" _
                And pVal.Before_Action = False Then

            frm = App.Forms.Item("frmcorcta")
            Combo = frm.Items.Item("cmbranch").Specific
            SetSucursal(Combo.Selected.Value.ToString)

            rc = Imprime_frmcorcta("CORCTA", FormUID, pVal, BubbleEvent)
            Actualizo = True

            Dim boton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
            boton.Caption = "OK"
            frm.Refresh()
            App.MessageBox("Informe Corrección Por Cuenta Contable Finalizado...", 1, "Ok")
            App.Forms.Item(FormUID).Close()
        End If
    End Sub


    ''' <summary>
    ''' Builds frmactcor with a bound start-date field, a transaction checkbox, an adjustment-type
    ''' combo and the branch combo. Unlike the frmcorcta loader, its inner catch does not close the
    ''' form.
    ''' </summary>
    Private Sub Carga_frmactcor(ByVal tipo As String)

        Dim oForm As SAPbouiCOM.Form

        Try
            Dim xmlDoc As New Xml.XmlDocument()
            Dim strPath As String = System.Windows.Forms.Application.StartupPath & _
                                    "\frmactcor.srf"
            Dim strInnerXML As String
            xmlDoc.Load(strPath)

            Try
                strInnerXML = xmlDoc.InnerXml
                App.LoadBatchActions(strInnerXML)
                xmlDoc.InnerXml = strInnerXML
            Catch ex As Exception
                App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok")
                Exit Sub
            End Try

            oForm = App.Forms.Item("frmactcor")

            oForm.DataSources.UserDataSources.Add("txtdesde", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("chk_transa", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("cmbTipo", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)

            Dim otxtdesde As SAPbouiCOM.EditText = oForm.Items.Item("txtdesde").Specific
            otxtdesde.DataBind.SetBound(True, "", "txtdesde")

            oForm.Title = "Actualizacion Correccion Monetaria"
            Dim oChkTr As SAPbouiCOM.CheckBox = oForm.Items.Item("chk_transa").Specific
            oChkTr.DataBind.SetBound(True, "", "chk_transa")

            oForm.Items.Item("chk_transa").Enabled = True
            ' The transaction checkbox stores "Y" or "N" and starts checked.
            oChkTr.ValOff = "N" : oChkTr.ValOn = "Y" : oChkTr.Checked = 1

            'Combo de tipo de ajuste
            Dim oCombot As SAPbouiCOM.ComboBox = oForm.Items.Item("cmbTipo").Specific
            ' REV sits at index 0 and VCH at index 1, so when gKardexIFRS is True index 1 selects
            ' the voucher-only option, and otherwise revaluation is selected.
            oCombot.ValidValues.Add("REV", "Revalorización Artículo (Tributaria)")
            oCombot.ValidValues.Add("VCH", "Solo Comprobante Contable (IFRS)")

            If gKardexIFRS = True Then
                oCombot.Select(1, SAPbouiCOM.BoSearchKey.psk_Index)
            Else
                oCombot.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If

            Dim oCombo As SAPbouiCOM.ComboBox = oForm.Items.Item("cmbranch").Specific


            Dim dt As New DataTable
            dt = OBJSCORE.GetSucursalesUsuario(UsuarioSap)
            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1
                oCombo.ValidValues.Add(dt.Rows(i).Item("BPLId").ToString, dt.Rows(i).Item("NOMBRE").ToString)
            Next

            oForm.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            ' The first branch is selected only when the user has at least one branch; with none,
            ' the combo stays empty.
            If dt.Rows.Count > 0 Then
                oCombo.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If

            If sBranchActivo <> "Y" Then
                oForm.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                oForm.Items.Item("txtSuc").Visible = False
                oForm.Items.Item("cmbranch").Visible = False
            End If

        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok")
            If oForm IsNot Nothing Then oForm.Close()
            Exit Sub
        End Try

        ' Focus goes back to the start date before the form is shown.
        oForm.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Visible = True

    End Sub

#End Region

#End Region

#End Region

End Class
