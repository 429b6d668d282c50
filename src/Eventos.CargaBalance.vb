' Builds and opens the two balance report forms in the SAP Business One client. Each routine loads
' a form definition file from the application's startup folder through LoadBatchActions and
' fetches the new form by its unique ID. It then adds user data sources, binds and fills the
' controls with defaults, sets the title from the tipo code and makes the form visible.
' Carga_Balance offers a year and a month range, while Carga_Balance_Tipo offers a date range.
' Both use OBJSCORE for the SQL version value and the user's branch list, and read the shared
' fields UsuarioSap and sBranchActivo.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Diagnostics.Eventing
Imports System.Xml
Imports SAPbouiCOM
Imports SAPbobsCOM

Partial Public Class Eventos

    ''' <summary>
    ''' Opens the form defined in frmbalance.srf with year and month-range selectors. tipo only
    ''' chooses the title, "BA8" or "BA4", and any other value keeps the title from the file. The
    ''' form stays hidden until all setup succeeds.
    ''' </summary>
    Private Sub Carga_Balance(tipo As String)
        Dim sXmlPath As String
        Dim oXmlDoc As New XmlDocument
        Dim oForm As SAPbouiCOM.Form
        ' Evaluated before the Try, so an exception from GetVersion_SQL is not caught here and
        ' goes to the caller. Its value decides below whether the option buttons are set up.
        Dim iversion As Integer = OBJSCORE.GetVersion_SQL("")

        Try
            sXmlPath = System.Windows.Forms.Application.StartupPath & "\frmbalance.srf"

            ' XmlDocument.Load throws if the file is missing or malformed; the outer Catch then
            ' reports it, and oForm is still Nothing, so nothing is closed.
            oXmlDoc.Load(sXmlPath)
            Try
                ' If the batch load fails, a message is shown and the method returns without
                ' showing the form.
                App.LoadBatchActions(oXmlDoc.InnerXml)
            Catch ex As Exception
                App.MessageBox("No se pudo Cargar Formulario" + vbNewLine + vbNewLine + ex.Message, , "Ok")
                Exit Sub
            End Try

            ' Forms.Item finds the form by the unique ID declared in the .srf, so the file and
            ' this string must agree.
            oForm = App.Forms.Item("frmbalance")
            ' User data sources must exist before an item is bound to them; of these five, only
            ' chkbor and chkexcel are bound further down, to the sources of the same names.
            oForm.DataSources.UserDataSources.Add("chkbor", BoDataType.dt_SHORT_NUMBER, 254)
            oForm.DataSources.UserDataSources.Add("chkexcel", BoDataType.dt_SHORT_NUMBER, 254)
            oForm.DataSources.UserDataSources.Add("cmbdesde", BoDataType.dt_SHORT_NUMBER, 254)
            oForm.DataSources.UserDataSources.Add("cmbhasta", BoDataType.dt_SHORT_NUMBER, 254)
            oForm.DataSources.UserDataSources.Add("cmbtipo", BoDataType.dt_SHORT_NUMBER, 254)

            Dim txtano As EditText
            txtano = oForm.Items.Item("txtano").Specific
            txtano.String = Today.Year


            Dim cmbdesde As SAPbouiCOM.ComboBox
            cmbdesde = oForm.Items.Item("cmbdesde").Specific
            ' Month keys are two-digit strings so that the default for cmbhasta can be built by
            ' padding the current month.
            cmbdesde.ValidValues.Add("01", "Enero")
            cmbdesde.ValidValues.Add("02", "Febrero")
            cmbdesde.ValidValues.Add("03", "Marzo")
            cmbdesde.ValidValues.Add("04", "Abril")
            cmbdesde.ValidValues.Add("05", "Mayo")
            cmbdesde.ValidValues.Add("06", "Junio")
            cmbdesde.ValidValues.Add("07", "Julio")
            cmbdesde.ValidValues.Add("08", "Agosto")
            cmbdesde.ValidValues.Add("09", "Septiembre")
            cmbdesde.ValidValues.Add("10", "Octubre")
            cmbdesde.ValidValues.Add("11", "Noviembre")
            cmbdesde.ValidValues.Add("12", "Diciembre")
            cmbdesde.Select("01", BoSearchKey.psk_ByValue)

            Dim cmbhasta As SAPbouiCOM.ComboBox
            cmbhasta = oForm.Items.Item("cmbhasta").Specific
            cmbhasta.ValidValues.Add("01", "Enero")
            cmbhasta.ValidValues.Add("02", "Febrero")
            cmbhasta.ValidValues.Add("03", "Marzo")
            cmbhasta.ValidValues.Add("04", "Abril")
            cmbhasta.ValidValues.Add("05", "Mayo")
            cmbhasta.ValidValues.Add("06", "Junio")
            cmbhasta.ValidValues.Add("07", "Julio")
            cmbhasta.ValidValues.Add("08", "Agosto")
            cmbhasta.ValidValues.Add("09", "Septiembre")
            cmbhasta.ValidValues.Add("10", "Octubre")
            cmbhasta.ValidValues.Add("11", "Noviembre")
            cmbhasta.ValidValues.Add("12", "Diciembre")
            Dim vHasta As String
            ' Pads the month to match the keys added above: for March, "00" & 3 gives "003" and
            ' Right(..., 2) gives "03".
            vHasta = Right("00" & Today.Month, 2)
            cmbhasta.Select(vHasta, BoSearchKey.psk_ByValue)

            Dim cmbtipo As SAPbouiCOM.ComboBox
            cmbtipo = oForm.Items.Item("cmbtipo").Specific
            cmbtipo.ValidValues.Add("TR", "TRIBUTARIO")
            cmbtipo.ValidValues.Add("IF", "IFRS")
            ' The tax type defaults to IF here, whereas Carga_Balance_Tipo defaults it to TR.
            cmbtipo.Select("IF", BoSearchKey.psk_ByValue)

            Dim cmbBran As SAPbouiCOM.ComboBox
            cmbBran = oForm.Items.Item("cmbBran").Specific

            Dim chkbor As SAPbouiCOM.CheckBox
            chkbor = oForm.Items.Item("chkbor").Specific
            ' Binding with an empty table name ties the check box to the user data source rather
            ' than a database table. ValOn and ValOff make the source hold Y when the box is
            ' checked and N when it is not.
            chkbor.DataBind.SetBound(True, "", "chkbor")
            chkbor.ValOff = "N"
            chkbor.ValOn = "Y"
            chkbor.Checked = True

            Dim chkExcel As SAPbouiCOM.CheckBox
            chkExcel = oForm.Items.Item("chkexcel").Specific
            chkExcel.DataBind.SetBound(True, "", "chkexcel")
            chkExcel.ValOff = "N"
            chkExcel.ValOn = "Y"
            chkExcel.Checked = False


            Dim dtSuc As New System.Data.DataTable
            Dim vcont As Integer

            ' Each row must have BPLId and NOMBRE columns; BPLId becomes the combo value and
            ' NOMBRE its description. With no rows the combo stays empty and nothing is selected.
            dtSuc = OBJSCORE.GetSucursalesUsuario(UsuarioSap)

            For vcont = 0 To dtSuc.Rows.Count - 1
                cmbBran.ValidValues.Add(dtSuc.Rows(vcont).Item("BPLId").ToString, dtSuc.Rows(vcont).Item("NOMBRE").ToString)
            Next

            If dtSuc.Rows.Count > 0 Then
                cmbBran.Select(0, BoSearchKey.psk_Index)
            End If
            ' Unless sBranchActivo is exactly "Y", the branch label and combo are hidden. The
            ' click first moves focus to the year field so that neither hidden item holds it.
            If sBranchActivo <> "Y" Then
                oForm.Items.Item("txtano").Click(BoCellClickType.ct_Regular)
                oForm.Items.Item("txtSuc").Visible = False
                oForm.Items.Item("cmbBran").Visible = False
            End If

            Dim oBoton As SAPbouiCOM.PictureBox
            oBoton = oForm.Items.Item("lblexcel").Specific
            ' The image path is built from the startup folder, like the .srf path, so
            ' logoExcel.jpg must sit next to the executable.
            oBoton.Picture = System.Windows.Forms.Application.StartupPath & "\logoExcel.jpg"

            ' The option buttons are configured only when the version value exceeds 800000;
            ' otherwise they keep the state the .srf gives them.
            If iversion > 800000 Then
                oForm.DataSources.UserDataSources.Add("OpBtnDS", BoDataType.dt_SHORT_NUMBER, 1)
                oForm.DataSources.UserDataSources.Add("button_loc", BoDataType.dt_SHORT_TEXT, 254)
                Dim optBtnLoc As SAPbouiCOM.OptionBtn

                optBtnLoc = oForm.Items.Item("button_loc").Specific
                ' Both buttons bind to the single one-character OpBtnDS source and are grouped, so
                ' selecting one clears the other. Clicking button_loc makes it the selection the
                ' form opens with.
                optBtnLoc.DataBind.SetBound(True, "", "OpBtnDS")
                optBtnLoc.Selected = True
                oForm.DataSources.UserDataSources.Add("button_sis", BoDataType.dt_SHORT_TEXT, 254)
                Dim optBtnSis As SAPbouiCOM.OptionBtn
                optBtnSis = oForm.Items.Item("button_sis").Specific
                optBtnSis.GroupWith("button_loc")
                optBtnSis.DataBind.SetBound(True, "", "OpBtnDS")
                oForm.Items.Item("button_loc").Click(BoCellClickType.ct_Regular)

            End If
        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" + vbNewLine + vbNewLine + ex.Message, , "Ok")
            ' Closes a form that was already fetched so that a half-configured form is not left
            ' open.
            If oForm IsNot Nothing Then oForm.Close()
            Exit Sub
        End Try

        ' The title is set outside the main Try. If setting it fails, the form is looked up again
        ' by its ID and closed.
        Select Case tipo
            Case "BA8"
                Try
                    oForm.Title = "Balance General (8 Col.)"
                Catch ex As Exception
                    App.MessageBox("No se pudo Cargar Formulario" + vbNewLine + vbNewLine + ex.Message, , "Ok")
                    App.Forms.Item("frmbalance").Close()
                    Exit Sub
                End Try

            Case "BA4"
                Try
                    oForm.Title = "Balance Comprobación (4 Col.)"
                Catch ex As Exception
                    App.MessageBox("No se pudo Cargar Formulario" + vbNewLine + vbNewLine + ex.Message, , "Ok")
                    App.Forms.Item("frmbalance").Close()
                    Exit Sub
                End Try

        End Select

        ' Focus goes to the year field, and the form becomes visible only after every step above
        ' has succeeded.
        oForm.Items.Item("txtano").Click(BoCellClickType.ct_Regular)
        oForm.Visible = True


    End Sub

    ''' <summary>
    ''' Follows the same flow as Carga_Balance but loads frmbalancexx.srf, whose form offers a
    ''' from/to date range instead of year and months. The tipo codes map to the same two titles.
    ''' </summary>
    Private Sub Carga_Balance_Tipo(tipo As String)
        Dim sXmlPath As String
        Dim oXmlDoc As New XmlDocument
        Dim oForm As SAPbouiCOM.Form
        Dim iversion As Integer = OBJSCORE.GetVersion_SQL("")

        Try
            sXmlPath = System.Windows.Forms.Application.StartupPath & "\frmbalancexx.srf"

            oXmlDoc.Load(sXmlPath)
            Try
                App.LoadBatchActions(oXmlDoc.InnerXml)
            Catch ex As Exception
                App.MessageBox("No se pudo Cargar Formulario" + vbNewLine + vbNewLine + ex.Message, , "Ok")
                ' After a failed batch load, any form already registered as frmbalancexx is
                ' closed; the empty Catch covers the case where no such form exists.
                Try
                    App.Forms.Item("frmbalancexx").Close()
                Catch
                End Try
                Exit Sub
            End Try

            oForm = App.Forms.Item("frmbalancexx")
            oForm.DataSources.UserDataSources.Add("chkbor", BoDataType.dt_SHORT_NUMBER, 254)
            oForm.DataSources.UserDataSources.Add("chkexcel", BoDataType.dt_SHORT_NUMBER, 254)

            ' The date sources back the FecDesde and FecHasta edit fields, which are bound just
            ' below.
            oForm.DataSources.UserDataSources.Add("FecDesde", BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("FecHasta", BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("cmbtipo", BoDataType.dt_SHORT_NUMBER, 254)

            Dim FecDesde As SAPbouiCOM.EditText
            Dim FecHasta As SAPbouiCOM.EditText
            FecDesde = oForm.Items.Item("FecDesde").Specific
            FecHasta = oForm.Items.Item("FecHasta").Specific

            FecDesde.DataBind.SetBound(True, "", "FecDesde")
            FecHasta.DataBind.SetBound(True, "", "FecHasta")
            ' A bound date field takes Value as a yyyyMMdd string; both ends of the range default
            ' to today.
            FecDesde.Value = Format(Today, "yyyyMMdd")
            FecHasta.Value = Format(Today, "yyyyMMdd")

            Dim cmbtipo As SAPbouiCOM.ComboBox
            cmbtipo = oForm.Items.Item("cmbtipo").Specific
            cmbtipo.ValidValues.Add("TR", "TRIBUTARIO")
            cmbtipo.ValidValues.Add("IF", "IFRS")
            ' Here the tax type defaults to TR.
            cmbtipo.Select("TR", BoSearchKey.psk_ByValue)


            Dim cmbBran As SAPbouiCOM.ComboBox
            cmbBran = oForm.Items.Item("cmbBran").Specific

            Dim chkbor As SAPbouiCOM.CheckBox
            chkbor = oForm.Items.Item("chkbor").Specific
            chkbor.DataBind.SetBound(True, "", "chkbor")
            chkbor.ValOff = "N"
            chkbor.ValOn = "Y"
            chkbor.Checked = True

            Dim chkExcel As SAPbouiCOM.CheckBox
            chkExcel = oForm.Items.Item("chkexcel").Specific
            chkExcel.DataBind.SetBound(True, "", "chkexcel")
            chkExcel.ValOff = "N"
            chkExcel.ValOn = "Y"
            chkExcel.Checked = False

            Dim dtSuc As New System.Data.DataTable
            Dim vcont As Integer

            dtSuc = OBJSCORE.GetSucursalesUsuario(UsuarioSap)
            For vcont = 0 To dtSuc.Rows.Count - 1
                cmbBran.ValidValues.Add(dtSuc.Rows(vcont).Item("BPLId").ToString, dtSuc.Rows(vcont).Item("NOMBRE").ToString)
            Next

            If dtSuc.Rows.Count > 0 Then
                cmbBran.Select(0, BoSearchKey.psk_Index)
            End If
            ' Same branch hiding as in Carga_Balance, with focus moved to FecDesde instead of a
            ' year field.
            If sBranchActivo <> "Y" Then
                oForm.Items.Item("FecDesde").Click(BoCellClickType.ct_Regular)
                oForm.Items.Item("txtSuc").Visible = False
                oForm.Items.Item("cmbBran").Visible = False
            End If

            Dim oBoton As SAPbouiCOM.PictureBox
            oBoton = oForm.Items.Item("lblexcel").Specific
            oBoton.Picture = System.Windows.Forms.Application.StartupPath & "\logoExcel.jpg"


            ' Same version-gated option-button setup as in Carga_Balance, with both buttons
            ' sharing OpBtnDS.
            If iversion > 800000 Then
                oForm.DataSources.UserDataSources.Add("OpBtnDS", BoDataType.dt_SHORT_NUMBER, 1)
                oForm.DataSources.UserDataSources.Add("button_loc", BoDataType.dt_SHORT_TEXT, 254)
                Dim optBtnLoc As SAPbouiCOM.OptionBtn

                optBtnLoc = oForm.Items.Item("button_loc").Specific
                optBtnLoc.DataBind.SetBound(True, "", "OpBtnDS")
                optBtnLoc.Selected = True
                oForm.DataSources.UserDataSources.Add("button_sis", BoDataType.dt_SHORT_TEXT, 254)
                Dim optBtnSis As SAPbouiCOM.OptionBtn
                optBtnSis = oForm.Items.Item("button_sis").Specific
                optBtnSis.GroupWith("button_loc")
                optBtnSis.DataBind.SetBound(True, "", "OpBtnDS")
                oForm.Items.Item("button_loc").Click(BoCellClickType.ct_Regular)

            End If
        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" + vbNewLine + vbNewLine + ex.Message, , "Ok")
            If oForm IsNot Nothing Then oForm.Close()
            Exit Sub
        End Try

        Select Case tipo
            Case "BA8"
                Try
                    oForm.Title = "Balance General (8 Col.)"
                Catch ex As Exception
                    App.MessageBox("No se pudo Cargar Formulario" + vbNewLine + vbNewLine + ex.Message, , "Ok")
                    App.Forms.Item("frmbalancexx").Close()
                    Exit Sub
                End Try

            Case "BA4"
                Try
                    oForm.Title = "Balance Comprobación (4 Col.)"
                Catch ex As Exception
                    App.MessageBox("No se pudo Cargar Formulario" + vbNewLine + vbNewLine + ex.Message, , "Ok")
                    App.Forms.Item("frmbalancexx").Close()
                    Exit Sub
                End Try

        End Select

        ' Focus lands on the start date before the form is shown.
        oForm.Items.Item("FecDesde").Click(BoCellClickType.ct_Regular)
        oForm.Visible = True


    End Sub

End Class
