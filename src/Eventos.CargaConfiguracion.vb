' Builds and shows the add-on's configuration form inside SAP Business One. It first checks
' through OBJSCORE that the required database field and indicator tables exist, then creates the
' form from an XML definition file. It fills the combo boxes from the returned DataTables and
' binds the controls either to user data sources or to the @ZCON1 table. Whether @ZCON1 already
' holds a row decides the add or modify state, stored in the class field modo. The order matters:
' the form must exist before data sources are added, valid values must exist before any Select,
' and binding comes after population.
Imports System.Xml
Partial Public Class Eventos

    ''' <summary>
    ''' Any failed prerequisite stops here with a message and without showing the form. Errors
    ''' inside the inner blocks are reported and handled locally, while anything that escapes them
    ''' reaches the outer handler at the end.
    ''' </summary>
    Private Sub Carga_Configuracion()
        Dim oForm As SAPbouiCOM.Form
        Dim XmlDoc As XmlDocument
        Dim FFileName As String
        Dim oItem As SAPbouiCOM.Item
        Dim oEditSigCert, oEditIvaExe, oEditIva, oEditTipo As SAPbouiCOM.EditText
        Dim oComboNulo, oComboNdeb, oComboNdex, oComboNcex, oComboKardex As SAPbouiCOM.ComboBox
        Dim oComboDi, oComboBolRes, oComboUbcBol, oComboFactCom As SAPbouiCOM.ComboBox
        Dim oDbds As SAPbouiCOM.DBDataSource
        Dim DefIVAExe, DefIVA As String
        Dim active_show_dec, active_show_ind, active_LibEx As String

        Dim i As Integer
        Dim oStaticText As SAPbouiCOM.StaticText

        Dim ocheck_decimales, ocheck_alwaysin, ocheck_lib As SAPbouiCOM.CheckBox
        Dim Dset1 As DataTable
        Dim Dset, dt_Di, dtIndNC As DataTable
        Dim o_Button As SAPbouiCOM.Button

        Dim DefaultNulo As String

        Dim glServidor As String
        Dim glBase As String

        Try
            glServidor = App.Company.ServerName
            glBase = App.Company.DatabaseName
            XmlDoc = New XmlDocument
            ' A result of -1 is taken to mean that the Kardex column is missing from @ZCON1. The
            ' form is then never loaded, because it binds to configuration columns that have to
            ' exist first.
            If OBJSCORE.Verifica_Existe_Campo("@ZCON1", "Kardex") = -1 Then
                App.MessageBox("Campo 'Kardex' para Tipo Kardex no existe en Configuración. " & vbCrLf & "Ejecute 'Crear y Verificar Tablas'")
                Exit Sub
            End If
            ' These classification rows feed six combo boxes and supply their default selection,
            ' so an empty table stops the load before any form is created.
            Dset = OBJSCORE.GetZCLA("")
            If Dset.Rows.Count = 0 Then
                App.MessageBox("No Existen Indicadores en B1 para Clasificación de Documentos." & vbCrLf & "Debe Crear Indicadores antes de Configurar.")
                Exit Sub
            End If
            ' The default exempt tax code is the Code of the first row returned by GetZTAX. If
            ' that table is empty, the literal fallback is used instead.
            Dset1 = OBJSCORE.GetZTAX("")
            If Dset1.Rows.Count = 0 Then
                DefIVAExe = "IVA_Exe"
            Else
                DefIVAExe = Dset1.Rows(0).Item("Code").ToString
            End If

            ' dt_Di holds the stored configuration read before the form loads. Besides giving the
            ' default tax code, its row count decides modo in the error handler further down.
            dt_Di = OBJSCORE.GetZCON1
            If dt_Di.Rows.Count = 0 Then
                DefIVA = "IVA"
            Else
                DefIVA = dt_Di.Rows(0).Item("U_Iva").ToString
            End If

            Try
                ' The form definition is read from the program's startup folder, so frmConfig.srf
                ' must be deployed next to the executable.
                FFileName = System.Windows.Forms.Application.StartupPath & "\frmConfig.srf"
                XmlDoc.Load(FFileName)

                Try
                    ' LoadBatchActions creates the form from the XML. If it fails, whatever is
                    ' registered as frmConfig is closed and the method ends without showing
                    ' anything.
                    App.LoadBatchActions(XmlDoc.InnerXml)
                Catch ex As Exception
                    App.Forms.Item("frmConfig").Close()
                    Exit Sub
                End Try

                oForm = App.Forms.Item("frmConfig")

                ' These user data sources hold values that are not bound straight to @ZCON1
                ' columns. Their UIDs match the item UIDs used for binding below, so each one must
                ' be added before its SetBound call.
                oForm.DataSources.UserDataSources.Add("txtsigcert", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                oForm.DataSources.UserDataSources.Add("chkdecim", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                oForm.DataSources.UserDataSources.Add("chkshowin", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                oForm.DataSources.UserDataSources.Add("cmbnulo", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                oForm.DataSources.UserDataSources.Add("cmbndeb", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                oForm.DataSources.UserDataSources.Add("cmbndex", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                oForm.DataSources.UserDataSources.Add("cmbncex", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                oForm.DataSources.UserDataSources.Add("cmbbolres", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                oForm.DataSources.UserDataSources.Add("cmbfactcom", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                oForm.DataSources.UserDataSources.Add("cmbubcbol", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)

                oForm.DataSources.UserDataSources.Add("txtivaexe", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                oForm.DataSources.UserDataSources.Add("txtiva", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                oForm.DataSources.UserDataSources.Add("cmbKardex", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                oForm.DataSources.UserDataSources.Add("cmbDi", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                oForm.DataSources.UserDataSources.Add("chklib", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)

                ' Each Specific is cast to the control type of its variable, so every item UID
                ' here must exist in the .srf with a matching control type.
                oEditSigCert = oForm.Items.Item("txtsigcert").Specific
                oEditIvaExe = oForm.Items.Item("txtivaexe").Specific
                oEditIva = oForm.Items.Item("txtiva").Specific
                oEditTipo = oForm.Items.Item("txttipo").Specific
                oComboNulo = oForm.Items.Item("cmbnulo").Specific
                oComboNdeb = oForm.Items.Item("cmbndeb").Specific
                oComboNdex = oForm.Items.Item("cmbndex").Specific
                oComboNcex = oForm.Items.Item("cmbncex").Specific
                oComboBolRes = oForm.Items.Item("cmbbolres").Specific
                oComboFactCom = oForm.Items.Item("cmbfactcom").Specific
                oComboUbcBol = oForm.Items.Item("cmbubcbol").Specific

                ocheck_decimales = oForm.Items.Item("chkdecim").Specific
                ocheck_alwaysin = oForm.Items.Item("chkshowin").Specific
                oComboKardex = oForm.Items.Item("cmbKardex").Specific
                oStaticText = oForm.Items.Item("lblKardex").Specific
                ocheck_lib = oForm.Items.Item("chklib").Specific

                oComboDi = oForm.Items.Item("cmbDi").Specific
                oStaticText = oForm.Items.Item("lblDi").Specific

                If ocheck_decimales.Checked Then
                    active_show_dec = "Y"
                Else
                    active_show_dec = "N"
                End If
                If ocheck_alwaysin.Checked Then
                    active_show_ind = "Y"
                Else
                    active_show_ind = "N"
                End If
                If ocheck_lib.Checked Then
                    active_LibEx = "Y"
                Else
                    active_LibEx = "N"
                End If

                ' The rows from GetOIDC become the choices of cmbDi, with Code as the value and
                ' Name as the description. With no rows the method returns before the form is made
                ' visible.
                dtIndNC = OBJSCORE.GetOIDC
                If dtIndNC.Rows.Count = 0 Then
                    App.MessageBox("No Existen Indicadores en B1" & vbCrLf & "Debe Crear Indicadores antes de Configurar.")
                    Exit Sub
                Else
                    'crea valores validos
                    For i = 0 To dtIndNC.Rows.Count - 1 Step 1
                        Try
                            ' Any failure while adding a choice shows the offending code and name,
                            ' closes the form and stops. No later step runs on a partially filled
                            ' combo box.
                            oComboDi.ValidValues.Add(dtIndNC.Rows(i).Item("Code"), dtIndNC.Rows(i).Item("Name"))
                        Catch ex As Exception
                            App.MessageBox(dtIndNC.Rows(i).Item("Code") & " " & dtIndNC.Rows(i).Item("Name"))
                            App.Forms.Item("frmConfig").Close()
                            Exit Sub
                        End Try

                    Next
                End If

                ' Each classification row is added to all six indicator combos, and the first
                ' row's Code becomes the default. Example: rows with codes A and B give every
                ' combo both choices, with A preselected.
                For i = 0 To Dset.Rows.Count - 1 Step 1
                    If i = 0 Then
                        DefaultNulo = Dset.Rows(i).Item("Code")
                    End If

                    oComboNulo.ValidValues.Add(Dset.Rows(i).Item("Code"), Dset.Rows(i).Item("name"))
                    oComboNdeb.ValidValues.Add(Dset.Rows(i).Item("Code"), Dset.Rows(i).Item("name"))
                    oComboNdex.ValidValues.Add(Dset.Rows(i).Item("Code"), Dset.Rows(i).Item("name"))
                    oComboNcex.ValidValues.Add(Dset.Rows(i).Item("Code"), Dset.Rows(i).Item("name"))
                    oComboBolRes.ValidValues.Add(Dset.Rows(i).Item("Code"), Dset.Rows(i).Item("name"))
                    oComboFactCom.ValidValues.Add(Dset.Rows(i).Item("Code"), Dset.Rows(i).Item("name"))

                Next


                ' Fixed choices with values 0 and 1. Value 1 is preselected below.
                oComboUbcBol.ValidValues.Add("0", "Rango Boletas en Referencia   ")
                oComboUbcBol.ValidValues.Add("1", "Rango Boletas en Campo Usuario")

                oComboKardex.ValidValues.Add("I", "IFRS")
                oComboKardex.ValidValues.Add("T", "TRIBUTARIO")
                oComboKardex.Select("T", SAPbouiCOM.BoSearchKey.psk_ByValue)

                ' Select by value throws if the value is absent. DefaultNulo is always present
                ' here, because Dset had at least one row and each of these combos received every
                ' row.
                oComboNulo.Select(DefaultNulo, SAPbouiCOM.BoSearchKey.psk_ByValue)
                oComboNdeb.Select(DefaultNulo, SAPbouiCOM.BoSearchKey.psk_ByValue)
                oComboNdex.Select(DefaultNulo, SAPbouiCOM.BoSearchKey.psk_ByValue)
                oComboNcex.Select(DefaultNulo, SAPbouiCOM.BoSearchKey.psk_ByValue)
                oComboBolRes.Select(DefaultNulo, SAPbouiCOM.BoSearchKey.psk_ByValue)
                oComboUbcBol.Select("1", SAPbouiCOM.BoSearchKey.psk_ByValue)  ' poner campo enzona

                oComboFactCom.Select(DefaultNulo, SAPbouiCOM.BoSearchKey.psk_ByValue)

            Catch ex As Exception
                App.MessageBox("No se pudo Cargar Formulario frmconfig")
                App.Forms.Item("frmConfig").Close()
                Exit Sub
            End Try

            Try
                ' An empty table name binds each combo to the user data source of the same name,
                ' not to a table column. Saved values therefore have to be copied in and out
                ' through those sources.
                oComboNulo.DataBind.SetBound(True, "", "cmbnulo")
                oComboNdeb.DataBind.SetBound(True, "", "cmbndeb")
                oComboNdex.DataBind.SetBound(True, "", "cmbndex")
                oComboNcex.DataBind.SetBound(True, "", "cmbncex")
                oComboBolRes.DataBind.SetBound(True, "", "cmbbolres")
                oComboFactCom.DataBind.SetBound(True, "", "cmbfactcom")
                oComboUbcBol.DataBind.SetBound(True, "", "cmbubcbol")
                oComboKardex.DataBind.SetBound(True, "", "cmbKardex")
                oComboDi.DataBind.SetBound(True, "", "cmbDi")

                ' The edits and check boxes are bound directly to @ZCON1 columns through this DB
                ' data source.
                oDbds = oForm.DataSources.DBDataSources.Add("@ZCON1")
                oEditSigCert.DataBind.SetBound(True, "@ZCON1", "U_Sig_Cert")
                oEditIvaExe.DataBind.SetBound(True, "@ZCON1", "U_Ivaexe")
                oEditIva.DataBind.SetBound(True, "@ZCON1", "U_Iva")
                oEditTipo.DataBind.SetBound(True, "@ZCON1", "U_WHType")


                ocheck_alwaysin.DataBind.SetBound(True, "@ZCON1", "U_ShowInd")
                ocheck_decimales.DataBind.SetBound(True, "@ZCON1", "U_ShowDec")
                ocheck_lib.DataBind.SetBound(True, "@ZCON1", "U_LibExx")
                ' ValOn and ValOff map the checked state to Y or N in the bound column.
                ocheck_decimales.ValOff = "N"
                ocheck_decimales.ValOn = "Y"
                ocheck_alwaysin.ValOff = "N"
                ocheck_alwaysin.ValOn = "Y"
                ocheck_lib.ValOff = "N"
                ocheck_lib.ValOn = "Y"

                ' Query runs with no conditions. Size 0 means no configuration row is stored yet,
                ' which selects add mode.
                oDbds.Query()
                If oDbds.Size = 0 Then
                    ' In add mode the edits are unbound from @ZCON1. The type edit is given R just
                    ' before it is unbound.
                    oEditSigCert.DataBind.SetBound(False, "@ZCON1", "U_Sig_Cert")
                    oEditIvaExe.DataBind.SetBound(False, "@ZCON1", "U_Ivaexe")
                    oEditIva.DataBind.SetBound(False, "@ZCON1", "U_Iva")
                    oEditTipo.String = "R"
                    oEditTipo.DataBind.SetBound(False, "@ZCON1", "U_WHType")

                    ' Each user data source is seeded from the combo's current default selection.
                    ' Example: with DefaultNulo A, cmbnulo receives A.
                    oForm.DataSources.UserDataSources.Item("cmbnulo").Value = oComboNulo.Selected.Value
                    oForm.DataSources.UserDataSources.Item("cmbndeb").Value = oComboNdeb.Selected.Value
                    oForm.DataSources.UserDataSources.Item("cmbndex").Value = oComboNdex.Selected.Value
                    oForm.DataSources.UserDataSources.Item("cmbncex").Value = oComboNcex.Selected.Value
                    oForm.DataSources.UserDataSources.Item("cmbbolres").Value = oComboBolRes.Selected.Value
                    oForm.DataSources.UserDataSources.Item("cmbubcbol").Value = oComboUbcBol.Selected.Value
                    oForm.DataSources.UserDataSources.Item("cmbfactcom").Value = oComboFactCom.Selected.Value
                    oForm.DataSources.UserDataSources.Item("cmbKardex").Value = oComboKardex.Selected.Value
                    ' cmbDi was never given a Select, so it may have no selection and its value is
                    ' only copied when one exists.
                    If Not oComboDi.Selected Is Nothing Then
                        oForm.DataSources.UserDataSources.Item("cmbDi").Value = oComboDi.Selected.Value
                    End If
                    ' The two check boxes are bound to @ZCON1 again. The two tax edits move to
                    ' user data sources that hold the defaults computed at the start.
                    ocheck_alwaysin.DataBind.SetBound(True, "@ZCON1", "U_ShowInd")
                    ocheck_decimales.DataBind.SetBound(True, "@ZCON1", "U_ShowDec")
                    oEditIvaExe.DataBind.SetBound(True, "", "txtivaexe")
                    oEditIva.DataBind.SetBound(True, "", "txtiva")
                    oForm.DataSources.UserDataSources.Item("txtivaexe").Value = DefIVAExe
                    oForm.DataSources.UserDataSources.Item("txtiva").Value = DefIVA
                    modo = "A"
                Else
                    ' Modify mode rereads the configuration. Only when exactly one row comes back
                    ' are its columns copied into the user data sources; otherwise they stay as
                    ' they were, and modo is still M.
                    Dset1 = OBJSCORE.GetZCON1
                    If Dset1.Rows.Count = 1 Then
                        oForm.DataSources.UserDataSources.Item("cmbnulo").Value = Dset1.Rows(0).Item("U_Ind_Nulo")
                        oForm.DataSources.UserDataSources.Item("cmbndeb").Value = Dset1.Rows(0).Item("U_Ind_Ndeb")
                        oForm.DataSources.UserDataSources.Item("cmbndex").Value = Dset1.Rows(0).Item("U_Ind_NDE")
                        oForm.DataSources.UserDataSources.Item("cmbncex").Value = Dset1.Rows(0).Item("U_Ind_NCE")
                        oForm.DataSources.UserDataSources.Item("cmbbolres").Value = Dset1.Rows(0).Item("U_Ind_BRV")
                        oForm.DataSources.UserDataSources.Item("cmbubcbol").Value = Dset1.Rows(0).Item("U_Ubc_Bol")
                        oForm.DataSources.UserDataSources.Item("cmbfactcom").Value = Dset1.Rows(0).Item("U_Ind_Fcom")
                        oForm.DataSources.UserDataSources.Item("cmbKardex").Value = Dset1.Rows(0).Item("U_Kardex").ToString
                        oForm.DataSources.UserDataSources.Item("txtivaexe").Value = Dset1.Rows(0).Item("U_Ivaexe").ToString
                        oForm.DataSources.UserDataSources.Item("txtiva").Value = Dset1.Rows(0).Item("U_Iva").ToString
                        oForm.DataSources.UserDataSources.Item("cmbDi").Value = Dset1.Rows(0).Item("U_Indic_Di").ToString

                        ' An empty stored tax code is replaced on screen by a literal default
                        ' written through the edit's String.
                        If Dset1.Rows(0).Item("U_Ivaexe").ToString = "" Then
                            oEditIvaExe = oForm.Items.Item("txtivaexe").Specific
                            oEditIvaExe.String = "Iva_Exe"
                        End If
                        If Dset1.Rows(0).Item("U_Iva").ToString = "" Then
                            oEditIva = oForm.Items.Item("txtiva").Specific
                            oEditIva.String = "IVA"
                        End If
                    End If
                    modo = "M"
                End If
            Catch ex As Exception
                ' Any failure while binding or reading stored values is reported, and the mode
                ' follows whether a stored configuration row exists.
                App.MessageBox("Error al Cargar Configuración" & vbCrLf & ex.Message)
                If dt_Di.Rows.Count = 0 Then
                    modo = "A"
                Else
                    modo = "M"
                End If
            End Try


            ' gLigrosFull decides whether the Kardex combo, its label and the chklib check box are
            ' shown.
            If gLigrosFull = True Then
                oForm.Items.Item("cmbKardex").Visible = True
                oForm.Items.Item("lblKardex").Visible = True
                oForm.Items.Item("chklib").Visible = True
            Else
                oForm.Items.Item("cmbKardex").Visible = False
                oForm.Items.Item("lblKardex").Visible = False
                oForm.Items.Item("chklib").Visible = False
            End If


            ' The button gets the same caption in both modes. The form is made visible only after
            ' every value is in place.
            o_Button = oForm.Items.Item("cmdOK").Specific
            o_Button.Caption = "Actualizar"
            Actualizo = True
            oForm.Visible = True
        Catch ex As Exception
            ' This outer handler catches whatever the inner blocks let through and shows the full
            ' exception text, stack trace included.
            App.MessageBox("Error al tratar de Cargar Formulario" & vbCrLf & ex.ToString)
        End Try

    End Sub

End Class
