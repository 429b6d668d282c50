' Builds and drives the 3323 purchase and sales book form. Carga_F3323 loads the form layout from
' an .srf file beside the executable, binds its date and checkbox fields, fills the tax code
' combos from OBJSCORE and shows the form with both dates set to today. Admin_frmlib3323 then
' handles that form's events when Tipo is "3323". It picks Genera_F3327F3328 or Imprime_F3323 from
' the cmbtipo value, and it enables or disables the file header fields from chkgenera and cmbtipo.
' The form must be loaded first, since the handler fetches it from App.Forms by the fixed UID
' frmlib3323.
Imports System.Xml

Partial Public Class Eventos

    ''' <summary>
    ''' After the layout loads, any exception shows a message and closes the form if it was already
    ''' fetched; the form is only made visible when the whole Try block completes.
    ''' </summary>
    Private Sub Carga_F3323(ByVal tipoLibro As String)

        Dim SBO_XML As New XmlDocument

        Dim rutafs As String

        Dim fcre3323 As SAPbouiCOM.Form

        Dim oTxtf1 As SAPbouiCOM.EditText
        Dim oTxtf2 As SAPbouiCOM.EditText

        Dim combo As SAPbouiCOM.ComboBox
        Dim oCheck As SAPbouiCOM.CheckBox
        Dim oCheckr As SAPbouiCOM.CheckBox
        Dim tipof As SAPbouiCOM.ComboBox
        Dim combofv As SAPbouiCOM.ComboBox
        Dim combofc As SAPbouiCOM.ComboBox
        Dim combofrc As SAPbouiCOM.ComboBox
        Dim combofrv As SAPbouiCOM.ComboBox
        Dim combomoneda As SAPbouiCOM.ComboBox

        Dim txtfolio As SAPbouiCOM.EditText

        Dim combotipor As SAPbouiCOM.ComboBox

        Try
            ' The layout file is read from the application's startup folder; if it is missing,
            ' Load throws and the outer Catch reports it.
            rutafs = System.Windows.Forms.Application.StartupPath & "\frmlib3323.srf"
            SBO_XML.Load(rutafs)

            Dim codimp As DataTable

            Try
                ' A failure here returns at once, before fcre3323 is assigned, so there is no form
                ' to close.
                Me.App.LoadBatchActions(SBO_XML.InnerXml)           '// carga xml
            Catch ex As Exception
                App.MessageBox("No se pudo Cargar Formulario:" & vbCrLf & vbCrLf & ex.Message, 1, "Ok", "", "")
                Exit Sub
            End Try

            ' The form is looked up by the UID defined in the .srf; Admin_frmlib3323 fetches it by
            ' this same UID.
            fcre3323 = App.Forms.Item("frmlib3323")

            ' The data sources must exist before the SetBound calls below, which bind items to
            ' them by these names.
            fcre3323.DataSources.UserDataSources.Add("chkbor", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)    'agrega User DataSources
            fcre3323.DataSources.UserDataSources.Add("chkgenera", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)    'agrega User DataSources
            fcre3323.DataSources.UserDataSources.Add("chkexcel", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)    'agrega User DataSources
            fcre3323.DataSources.UserDataSources.Add("txtdesde", SAPbouiCOM.BoDataType.dt_DATE, 254)    'agrega User DataSources
            fcre3323.DataSources.UserDataSources.Add("txthasta", SAPbouiCOM.BoDataType.dt_DATE, 254)    'agrega User DataSources

            oTxtf1 = fcre3323.Items.Item("txtdesde").Specific        'Obtengo Id de Elemento
            oTxtf2 = fcre3323.Items.Item("txthasta").Specific        'Obtengo Id de Elemento

            oTxtf1.DataBind.SetBound(True, "", "txtdesde")   'Enlazo propiedad Value del campo a User DataSources
            oTxtf2.DataBind.SetBound(True, "", "txthasta")   'Enlazo propiedad Value del campo a User DataSources

            ' Both ends of the range default to today, so the initial range covers a single day.
            oTxtf1.Value = Format(Today, "yyyyMMdd")
            oTxtf2.Value = Format(Today, "yyyyMMdd")

            oCheck = fcre3323.Items.Item("chkgenera").Specific
            oCheck.DataBind.SetBound(True, "", "chkgenera")         'Enlaza propiedad de conjunto de datos para el objeto
            ' ValOn and ValOff set the Y or N string stored in the bound data source when the box
            ' is checked or unchecked.
            oCheck.ValOff = "N"
            oCheck.ValOn = "Y"
            oCheck.Checked = False

            Dim ff3323 As Boolean
            ' The flag picks which tax code source is queried below and which column supplies the
            ' combo keys: U_F3323 when true, Code when false.
            ff3323 = OBJSCORE.F3323_Nuevo_proced()

            If Not ff3323 Then
                ' The filter text depends on Generales.Motor: with "SQL" the column names are
                ' bare, otherwise they are wrapped in double quotes as quoted identifiers.
                If Generales.Motor = "SQL" Then
                    codimp = OBJSCORE.GetTaxCodes("U_Lv_fg = 'Y' ")
                Else
                    codimp = OBJSCORE.GetTaxCodes("""U_Lv_fg"" = 'Y' ")
                End If
            Else
                Dim ff As Boolean
                ff = OBJSCORE.GetTaxCodes_update_F3323
                If Generales.Motor = "SQL" Then
                    ' Rows with an empty U_F3323 are excluded, so each key added to the combos
                    ' later is non-empty.
                    codimp = OBJSCORE.GetTaxCodes_F3323("U_Lv_fg = 'Y' AND U_F3323 <> '' ")
                Else
                    codimp = OBJSCORE.GetTaxCodes_F3323("""U_Lv_fg"" = 'Y' AND ""U_F3323"" <> '' ")
                End If
            End If

            ' With no rows the sales combos would be empty, so the form is closed and loading
            ' stops.
            If codimp.Rows.Count = 0 Then
                App.MessageBox("No Hay Codigos Impuestos Asignados a Ventas . Verifique ...", 1, "Ok", "", "")
                fcre3323.Close()
                Exit Sub
            End If

            Dim i As Integer
            combofv = fcre3323.Items.Item("ivad").Specific
            combofrv = fcre3323.Items.Item("rivad").Specific
            ' The "No" entry is added before the tax codes so both retention combos can later
            ' default to it.
            combofrv.ValidValues.Add("No", "Sin Retenciones")
            ' Both sales combos get the same list: key from Code or U_F3323 according to ff3323,
            ' description from U_Name.
            For i = 0 To codimp.Rows.Count - 1
                If Not ff3323 Then
                    combofv.ValidValues.Add(codimp.Rows(i).Item("Code").ToString, codimp.Rows(i).Item("U_Name").ToString)
                    combofrv.ValidValues.Add(codimp.Rows(i).Item("Code").ToString, codimp.Rows(i).Item("U_Name").ToString)
                Else
                    combofv.ValidValues.Add(codimp.Rows(i).Item("U_F3323").ToString, codimp.Rows(i).Item("U_Name").ToString)
                    combofrv.ValidValues.Add(codimp.Rows(i).Item("U_F3323").ToString, codimp.Rows(i).Item("U_Name").ToString)
                End If
            Next i

            ' codimp is cleared and queried again with the same filter, so the purchase combos
            ' receive the same code list as the sales ones.
            codimp.Clear()

            If Not ff3323 Then
                If Generales.Motor = "SQL" Then
                    codimp = OBJSCORE.GetTaxCodes("U_Lv_fg = 'Y' ")
                Else
                    codimp = OBJSCORE.GetTaxCodes("""U_Lv_fg"" = 'Y' ")
                End If
            Else
                If Generales.Motor = "SQL" Then
                    codimp = OBJSCORE.GetTaxCodes_F3323("U_Lv_fg = 'Y' AND U_F3323 <> '' ")
                Else
                    codimp = OBJSCORE.GetTaxCodes_F3323("""U_Lv_fg"" = 'Y' AND ""U_F3323"" <> '' ")
                End If
            End If
            ' On an empty result this path returns without closing the form or making it visible.
            If codimp.Rows.Count = 0 Then
                App.MessageBox("No Hay Codigos Impuestos Asignados a Compras . Verifique ...", 1, "Ok", "", "")
                Exit Sub
            End If
            combofc = fcre3323.Items.Item("ivac").Specific
            combofrc = fcre3323.Items.Item("rivac").Specific
            combofrc.ValidValues.Add("No", "Sin Retenciones")
            For i = 0 To codimp.Rows.Count - 1
                If Not ff3323 Then
                    combofc.ValidValues.Add(codimp.Rows(i).Item("Code").ToString, codimp.Rows(i).Item("U_Name").ToString)
                    combofrc.ValidValues.Add(codimp.Rows(i).Item("Code").ToString, codimp.Rows(i).Item("U_Name").ToString)
                Else
                    combofc.ValidValues.Add(codimp.Rows(i).Item("U_F3323").ToString, codimp.Rows(i).Item("U_Name").ToString)
                    combofrc.ValidValues.Add(codimp.Rows(i).Item("U_F3323").ToString, codimp.Rows(i).Item("U_Name").ToString)
                End If
            Next i
            ' Selecting "No" relies on the entries added above; both retention combos start with
            ' no retention chosen.
            combofrc.Select("No")
            combofrv.Select("No")
            codimp.Clear()

            tipof = fcre3323.Items.Item("cmbtipo").Specific
            ' Admin_frmlib3323 routes by these values: "5" goes to Genera_F3327F3328 and keeps the
            ' file fields disabled, any other value goes to Imprime_F3323.
            tipof.ValidValues.Add("4", "Versión 6.0 (2008)")
            tipof.ValidValues.Add("5", "3327 y 3328 (2011)")

            tipof.Select("4")

            combotipor = fcre3323.Items.Item("cmbtipod").Specific
            combotipor.ValidValues.Add("O", "Original")
            combotipor.ValidValues.Add("R", "Rectificatoria")


            oCheckr = fcre3323.Items.Item("chkbor").Specific
            oCheckr.DataBind.SetBound(True, "", "chkbor")         'Enlaza propiedad de conjunto de datos para el objeto
            oCheckr.ValOff = "N"
            oCheckr.ValOn = "Y"
            oCheckr.Checked = True

            combo = fcre3323.Items.Item("cmbpor").Specific
            combo.ValidValues.Add("E", "Fecha Documento")
            combo.ValidValues.Add("C", "Fecha Contable")

            fcre3323.Title = "Resumen y detalle de Compras y Ventas (3323)(3327-3328)"

            ' The file header fields start disabled to match chkgenera being unchecked; the
            ' chkgenera and cmbtipo event handlers enable them later.
            fcre3323.Items.Item("cmbtipo").Enabled = True
            fcre3323.Items.Item("txtarch").Enabled = False
            fcre3323.Items.Item("txtrut").Enabled = False
            fcre3323.Items.Item("txtname").Enabled = False
            fcre3323.Items.Item("txtrutr").Enabled = False
            fcre3323.Items.Item("cmbtipod").Enabled = False
            fcre3323.Items.Item("txtfolio").Enabled = False

            txtfolio = fcre3323.Items.Item("txtfolio").Specific

            txtfolio.Value = 0

            combomoneda = fcre3323.Items.Item("cmbmoneda").Specific
            combomoneda.ValidValues.Add("1", "Moneda Local")
            combomoneda.ValidValues.Add("2", "Moneda Sistema")

            combomoneda.Select("1")

        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok", "", "")
            ' fcre3323 is still Nothing if the error came before the form was fetched, for example
            ' when the .srf file fails to load.
            If fcre3323 IsNot Nothing Then
                fcre3323.Close()
            End If
            Exit Sub
        End Try

        ' Clicking the from-date field gives it focus before the form is shown.
        fcre3323.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        fcre3323.Visible = True

    End Sub

    ''' <summary>
    ''' The parameters have no declared type, so they are Object and members such as pVal.EventType
    ''' are resolved at run time. Events are acted on only when Tipo is "3323" and only after the
    ''' action (Before_Action False), and this method never assigns BubbleEvent.
    ''' </summary>
    Private Sub Admin_frmlib3323(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)
        Try
            Select Case Tipo
                Case "3323"

                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" _
                        And pVal.Before_Action = False Then

                        Dim chkgen As SAPbouiCOM.CheckBox
                        ' frm is not declared in this method, so the form fetched here stays
                        ' visible to other code in the class.
                        frm = App.Forms.Item("frmlib3323")
                        chkgen = frm.Items.Item("chkgenera").Specific

                        Dim xCombo As SAPbouiCOM.ComboBox

                        xCombo = frm.Items.Item("cmbtipo").Specific

                        ' Carga_F3323 selects "4" on load, so Selected holds a value when this is
                        ' read.
                        If xCombo.Selected.Value = "5" Then

                            xCombo.Active = True
                            Genera_F3327F3328("33273328", FormUID, pVal, BubbleEvent)
                        Else

                            xCombo.Active = True
                            Dim cin As Integer
                            cin = Imprime_F3323("3323", FormUID, pVal, BubbleEvent)
                            ' Actualizo is set only on the 3323 path, after Imprime_F3323 returns;
                            ' the 3327/3328 path leaves it unchanged.
                            Actualizo = True
                        End If

                        Dim MyButton As SAPbouiCOM.Button
                        MyButton = frm.Items.Item("cmdOK").Specific
                        ' The button caption is reset to OK after either path has run.
                        MyButton.Caption = "OK"

                        frm.Refresh()

                    End If

                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "chkgenera" _
                        And pVal.Before_Action = False Then
                        frm = App.Forms.Item("frmlib3323")
                        Dim chkgen As SAPbouiCOM.CheckBox = frm.Items.Item("chkgenera").Specific

                        Dim cmbTipo As SAPbouiCOM.ComboBox = frm.Items.Item("cmbtipo").Specific

                        ' The file fields open only when generation is requested and the type is
                        ' not "5"; otherwise they are disabled, while cmbtipo stays enabled and
                        ' takes focus.
                        If chkgen.Checked = True And cmbTipo.Selected.Value <> "5" Then
                            frm.Items.Item("txtarch").Enabled = True
                            frm.Items.Item("cmbtipo").Enabled = True
                            frm.Items.Item("txtrut").Enabled = True
                            frm.Items.Item("txtname").Enabled = True
                            frm.Items.Item("txtrutr").Enabled = True
                            frm.Items.Item("cmbtipod").Enabled = True
                            frm.Items.Item("txtfolio").Enabled = True
                        Else

                            frm.Items.Item("cmbtipo").Enabled = True
                            cmbTipo.Active = True
                            frm.Items.Item("txtarch").Enabled = False
                            frm.Items.Item("txtrut").Enabled = False
                            frm.Items.Item("txtname").Enabled = False
                            frm.Items.Item("txtrutr").Enabled = False
                            frm.Items.Item("cmbtipod").Enabled = False
                            frm.Items.Item("txtfolio").Enabled = False
                        End If
                    End If

                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_COMBO_SELECT And pVal.ItemUID = "cmbtipo" _
                And pVal.Before_Action = False Then
                        frm = App.Forms.Item("frmlib3323")
                        Dim chkgen As SAPbouiCOM.CheckBox = frm.Items.Item("chkgenera").Specific

                        ' When chkgenera is unchecked, a type change does nothing and the fields
                        ' keep the state the checkbox handler gave them.
                        If chkgen.Checked = True Then


                            Dim tipos As SAPbouiCOM.ComboBox = frm.Items.Item("cmbtipo").Specific


                            ' The rule matches the checkbox handler: type "5" disables the file
                            ' header fields and any other type enables them.
                            If tipos.Selected.Value = "5" Then
                                tipos.Active = True
                                frm.Items.Item("txtarch").Enabled = False
                                frm.Items.Item("txtrut").Enabled = False
                                frm.Items.Item("txtname").Enabled = False
                                frm.Items.Item("txtrutr").Enabled = False
                                frm.Items.Item("cmbtipod").Enabled = False
                                frm.Items.Item("txtfolio").Enabled = False

                            Else
                                frm.Items.Item("txtarch").Enabled = True
                                frm.Items.Item("txtrut").Enabled = True
                                frm.Items.Item("txtname").Enabled = True
                                frm.Items.Item("txtrutr").Enabled = True
                                frm.Items.Item("cmbtipod").Enabled = True
                                frm.Items.Item("txtfolio").Enabled = True

                            End If

                        End If

                    End If

            End Select
        Catch ex As Exception
            ' Any error in the handlers is shown as the full exception text, including its stack
            ' trace.
            App.MessageBox(ex.ToString, 1, "Ok", "", "")
        End Try
    End Sub

End Class
