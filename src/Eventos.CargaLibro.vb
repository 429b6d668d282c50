' Builds and shows the SAP Business One form where the user picks options for a tax or accounting
' book report, with the layout chosen by the tipo code. Carga_Libro loads the form from
' frmlibro.srf in the executable's folder and binds user data sources to its date fields, check
' boxes and combo boxes. It then fills the branch combo from the current user's branches and sets
' the title and visible items for each tipo. When the version value read from OBJSCORE is above
' 800000, it also adds a grouped pair of Moneda Local / Moneda Sistema option buttons. A failure
' during setup shows a message and closes the partly built form.
Imports System.Xml
Imports System.Data.SqlClient
Partial Public Class Eventos

    ''' <summary>
    ''' VTA, NUL, F29, COM, HON, H62, DIA and BOL each get their own title and layout in the second
    ''' Select. Any other tipo still gets the shared setup and the 1/2 type combo, but keeps the
    ''' title from the .srf file.
    ''' </summary>
    Private Sub Carga_Libro(ByVal tipo As String)
        Dim osrfdoc As New XmlDocument()
        Dim sPath As String 'Ruta XML forms
        Dim oform As SAPbouiCOM.Form
        ' Read once, before the form exists. It is compared with 800000 near the end to decide
        ' whether the currency option buttons are set up.
        Dim VersionNum As Integer = OBJSCORE.GetVersion_SQL("")
        ' Runs before the form is loaded, so it runs even when loading the form fails afterwards.
        Verifica_Configuracion_LIBROS()
        Try 'cargar fuente del formulario
            sPath = System.Windows.Forms.Application.StartupPath & "\frmlibro.srf"
            osrfdoc.Load(sPath)
            Try
                ' LoadBatchActions creates the form with ID frmlibro from the XML. If it throws,
                ' the inner handler closes frmlibro and leaves without a message. If that Close
                ' throws too, the outer Catch shows the error.
                App.LoadBatchActions(osrfdoc.InnerXml)
            Catch ex As Exception
                App.Forms.Item("frmlibro").Close()
                Exit Sub
            End Try
            oform = App.Forms.Item("frmlibro")
            ' These sources must exist before SetBound calls below refer to them, and each is
            ' named after the item it backs. The chkrzg source is created for every tipo, although
            ' only the F29 branch binds its checkbox.
            oform.DataSources.UserDataSources.Add("chkbor", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oform.DataSources.UserDataSources.Add("chkexcel", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oform.DataSources.UserDataSources.Add("chkbol", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oform.DataSources.UserDataSources.Add("chkrzg", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)

            oform.DataSources.UserDataSources.Add("txtdesde", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oform.DataSources.UserDataSources.Add("txthasta", SAPbouiCOM.BoDataType.dt_DATE, 254)

            oform.DataSources.UserDataSources.Add("lbltipo", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oform.DataSources.UserDataSources.Add("cmbtipo", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oform.DataSources.UserDataSources.Add("cmbBran", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            Dim etxtde As SAPbouiCOM.EditText
            Dim etxthasta As SAPbouiCOM.EditText
            ' Both dates are bound first so that the Value assignments below are stored in the
            ' txtdesde and txthasta sources.
            etxtde = oform.Items.Item("txtdesde").Specific
            etxthasta = oform.Items.Item("txthasta").Specific
            etxtde.DataBind.SetBound(True, "", "txtdesde")
            etxthasta.DataBind.SetBound(True, "", "txthasta")
            ' Both ends of the range default to today, so the initial range covers a single day.
            etxtde.Value = Format(Today, "yyyyMMdd")
            etxthasta.Value = Format(Today, "yyyyMMdd")
            Dim schkbor As SAPbouiCOM.CheckBox
            schkbor = oform.Items.Item("chkbor").Specific()
            schkbor.DataBind.SetBound(True, "", "chkbor")
            ' The bound source holds Y when the box is ticked and N otherwise. chkbor starts
            ' ticked, while chkexcel and chkbol start unticked.
            schkbor.ValOff = "N"
            schkbor.ValOn = "Y"
            schkbor.Checked = True

            Dim schkexcel As SAPbouiCOM.CheckBox
            schkexcel = oform.Items.Item("chkexcel").Specific()
            schkexcel.DataBind.SetBound(True, "", "chkexcel")
            schkexcel.ValOff = "N"
            schkexcel.ValOn = "Y"
            schkexcel.Checked = False

            ' Hidden here for every tipo; only the F29 branch shows it again.
            oform.Items.Item("chkrzg").Visible = False
            Dim logoExcel As SAPbouiCOM.PictureBox
            logoExcel = oform.Items.Item("lblexcel").Specific()
            ' The path is built from the executable's folder, so logoExcel.jpg must sit beside the
            ' application.
            logoExcel.Picture = System.Windows.Forms.Application.StartupPath & "\logoExcel.jpg"
            Dim schkbol As SAPbouiCOM.CheckBox
            schkbol = oform.Items.Item("chkbol").Specific()
            schkbol.DataBind.SetBound(True, "", "chkbol")
            schkbol.ValOff = "N"
            schkbol.ValOn = "Y"
            schkbol.Checked = False

            ' Both start hidden. The later per-tipo branches decide whether they reappear.
            oform.Items.Item("lbltipo").Visible = False
            oform.Items.Item("cmbtipo").Visible = False

            Dim cmbtipo As SAPbouiCOM.ComboBox
            Dim cmbBran As SAPbouiCOM.ComboBox
            cmbtipo = oform.Items.Item("cmbtipo").Specific
            cmbBran = oform.Items.Item("cmbBran").Specific
            ' The type combo's choices depend on tipo: NUL gets V/C, DIA gets TR/IF, and every
            ' other tipo gets 1/2. Each case preselects its first value so the combo never starts
            ' without a selection.
            Select Case tipo
                Case "NUL"
                    cmbtipo.ValidValues.Add("V", "Ventas")
                    cmbtipo.ValidValues.Add("C", "Compras")
                    cmbtipo.Select("V", SAPbouiCOM.BoSearchKey.psk_ByValue)
                Case "DIA"
                    cmbtipo.ValidValues.Add("TR", "TRIBUTARIO")
                    cmbtipo.ValidValues.Add("IF", "IFRS")
                    cmbtipo.Select("TR", SAPbouiCOM.BoSearchKey.psk_ByValue)
                Case Else
                    cmbtipo.ValidValues.Add("1", "Tributario")
                    cmbtipo.ValidValues.Add("2", "Financiero")
                    cmbtipo.Select("1", SAPbouiCOM.BoSearchKey.psk_ByValue)
            End Select
            Dim dtSucursales As New DataTable
            ' BPLId becomes each entry's stored value and NOMBRE its shown text. With no rows the
            ' combo stays empty, and the Select by index 0 is skipped because there would be no
            ' item to select.
            dtSucursales = OBJSCORE.GetSucursalesUsuario(UsuarioSap)
            Dim i As Integer
            For i = 0 To dtSucursales.Rows.Count - 1
                cmbBran.ValidValues.Add(dtSucursales.Rows(i).Item("BPLId").ToString, dtSucursales.Rows(i).Item("NOMBRE").ToString)
            Next
            If dtSucursales.Rows.Count > 0 Then
                cmbBran.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If
            ' When sBranchActivo is not Y, focus moves to the start date and the branch label and
            ' combo are hidden, even though the combo was filled above.
            If sBranchActivo <> "Y" Then
                oform.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                oform.Items.Item("txtSuc").Visible = False
                oform.Items.Item("cmbBran").Visible = False
            End If
            ' Hidden again for every tipo. Only VTA, NUL, COM and DIA turn it back on in the
            ' second Select.
            oform.Items.Item("cmbtipo").Visible = False
            ' The chkbol box is shown only for VTA.
            If tipo = "VTA" Then
                oform.Items.Item("chkbol").Visible = True
            Else
                oform.Items.Item("chkbol").Visible = False
            End If
        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message)
            Try
                App.Forms.Item("frmlibro").Close()
            Catch
            End Try
            Exit Sub
        End Try

        ' Each case sets the title and which extra items appear; lblpor and txtpor are shown only
        ' for HON and H62. An error here closes the form and returns before the currency and focus
        ' steps run. BOL leaves the type label and combo hidden.
        Select Case tipo
            Case "VTA"
                Try
                    oform.Title = "Libro de Ventas"
                    oform.Items.Item("lblpor").Visible = False
                    oform.Items.Item("txtpor").Visible = False
                    oform.Items.Item("lbltipo").Visible = True
                    oform.Items.Item("cmbtipo").Visible = True
                Catch ex As Exception
                    App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message)
                    App.Forms.Item("frmlibro").Close()
                    Exit Sub
                End Try
            Case "NUL"
                Try
                    oform.Title = "Documentos Nulos de Ventas"
                    oform.Items.Item("lblpor").Visible = False
                    oform.Items.Item("txtpor").Visible = False
                    oform.Items.Item("lbltipo").Visible = True
                    oform.Items.Item("cmbtipo").Visible = True
                Catch ex As Exception
                    App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message)
                    App.Forms.Item("frmlibro").Close()
                    Exit Sub
                End Try
            Case "F29"
                Try
                    oform.Title = "Libro de Compras (F29)"
                    oform.Items.Item("lblpor").Visible = False
                    oform.Items.Item("txtpor").Visible = False
                    oform.Items.Item("lbltipo").Visible = False
                    oform.Items.Item("cmbtipo").Visible = False
                    ' Only F29 shows chkrzg. It binds the box to the source created earlier, with
                    ' Y/N values and unticked by default.
                    oform.Items.Item("chkrzg").Visible = True
                    Dim schkrzg As SAPbouiCOM.CheckBox
                    schkrzg = oform.Items.Item("chkrzg").Specific()
                    schkrzg.DataBind.SetBound(True, "", "chkrzg")
                    schkrzg.ValOff = "N"
                    schkrzg.ValOn = "Y"
                    schkrzg.Checked = False
                Catch ex As Exception
                    App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message)
                    App.Forms.Item("frmlibro").Close()
                    Exit Sub
                End Try
            Case "COM"
                Try
                    oform.Title = "Libro de Compras"
                    oform.Items.Item("lblpor").Visible = False
                    oform.Items.Item("txtpor").Visible = False
                    oform.Items.Item("lbltipo").Visible = True
                    oform.Items.Item("cmbtipo").Visible = True
                Catch ex As Exception
                    App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message)
                    App.Forms.Item("frmlibro").Close()
                    Exit Sub
                End Try
            Case "HON"
                Try
                    oform.Title = "Libro de Honorarios"
                    oform.Items.Item("lblpor").Visible = True
                    oform.Items.Item("txtpor").Visible = True
                    Dim cmbtipo As SAPbouiCOM.ComboBox
                    ' txtpor is used as a combo box here, loaded with C/D and preselected to D.
                    ' The local name cmbtipo refers to this item, not to the earlier type combo.
                    cmbtipo = oform.Items.Item("txtpor").Specific
                    cmbtipo.ValidValues.Add("C", "Contable")
                    cmbtipo.ValidValues.Add("D", "Documento")
                    cmbtipo.Select("D", SAPbouiCOM.BoSearchKey.psk_ByValue)
                Catch ex As Exception
                    App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message)
                    App.Forms.Item("frmlibro").Close()
                    Exit Sub
                End Try
            Case "H62"
                Try
                    oform.Title = "Libro de Honorarios (Res.Ex62)"
                    oform.Items.Item("lblpor").Visible = True
                    oform.Items.Item("txtpor").Visible = True
                    Dim cmbtipo As SAPbouiCOM.ComboBox
                    cmbtipo = oform.Items.Item("txtpor").Specific
                    cmbtipo.ValidValues.Add("C", "Contable")
                    cmbtipo.ValidValues.Add("D", "Documento")
                    cmbtipo.Select("D", SAPbouiCOM.BoSearchKey.psk_ByValue)
                Catch ex As Exception
                    App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message)
                    App.Forms.Item("frmlibro").Close()
                    Exit Sub
                End Try
            Case "DIA"
                Try
                    oform.Title = "Libro Diario"
                    oform.Items.Item("lblpor").Visible = False
                    oform.Items.Item("txtpor").Visible = False
                    ' Unlike VTA, NUL and COM, DIA shows the combo but leaves lbltipo hidden.
                    oform.Items.Item("cmbtipo").Visible = True
                Catch ex As Exception
                    App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message)
                    App.Forms.Item("frmlibro").Close()
                    Exit Sub
                End Try
            Case "BOL"
                Try
                    oform.Title = "Libro de Boletas"
                    oform.Items.Item("lblpor").Visible = False
                    oform.Items.Item("txtpor").Visible = False
                Catch ex As Exception
                    App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message)
                    App.Forms.Item("frmlibro").Close()
                    Exit Sub
                End Try
        End Select
        ' The option buttons are set up only when the version value exceeds 800000 and tipo is one
        ' of the six listed. For NUL, BOL and any other tipo, the buttons are left as the .srf
        ' defines them.
        If VersionNum > 800000 Then
            Select Case tipo
                Case "VTA", "F29", "COM", "DIA", "HON", "H62"
                    ' Both option buttons bind to this one-character source, so the pair stores a
                    ' single shared value.
                    oform.DataSources.UserDataSources.Add("OpBtnDS", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 1)
                    oform.Items.Item("button_loc").Visible = True
                    ' Fixed geometry stacks the two buttons at left 236, each 95 wide and 14 high.
                    ' Their tops are 29 and 48, leaving 5 pixels between them.
                    oform.Items.Item("button_loc").Width = 95
                    oform.Items.Item("button_loc").Height = 14
                    oform.Items.Item("button_loc").Top = 29
                    oform.Items.Item("button_loc").Left = 236
                    oform.Items.Item("button_loc").Specific.caption = "Moneda Local"

                    oform.Items.Item("button_sis").Visible = True
                    oform.Items.Item("button_sis").Width = 95
                    oform.Items.Item("button_sis").Height = 14
                    oform.Items.Item("button_sis").Top = 48
                    oform.Items.Item("button_sis").Left = 236
                    oform.Items.Item("button_sis").Specific.caption = "Moneda Sistema"

                    Dim opt1 As SAPbouiCOM.OptionBtn
                    ' A source named after each button is also added, but both buttons are bound
                    ' to OpBtnDS rather than to these.
                    oform.DataSources.UserDataSources.Add("button_loc", CType(122, SAPbouiCOM.BoDataType), 254)
                    opt1 = oform.Items.Item("button_loc").Specific
                    opt1.DataBind.SetBound(True, "", "OpBtnDS")
                    opt1.Selected = True

                    Dim opt2 As SAPbouiCOM.OptionBtn
                    oform.DataSources.UserDataSources.Add("button_sis", CType(122, SAPbouiCOM.BoDataType), 254)
                    opt2 = oform.Items.Item("button_sis").Specific
                    ' GroupWith makes the two buttons mutually exclusive. Selecting and then
                    ' clicking button_loc makes Moneda Local the starting choice.
                    opt2.GroupWith("button_loc")
                    opt2.DataBind.SetBound(True, "", "OpBtnDS")
                    oform.Items.Item("button_loc").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                Case Else
            End Select
        End If

        ' Focus goes to the start date last, after any option-button click, and the form is made
        ' visible only after every setup step has finished without an early exit.
        oform.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oform.Visible = True

    End Sub
End Class
