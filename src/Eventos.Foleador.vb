' Opens, handles and prints from the form titled "Foleador Libros" in the SAP Business One client.
' Carga_Foleador builds the form from frmlibfol.srf, binds the range fields and checkbox to user
' data sources and prefills company fields from the gral_ values. Admin_frmlibfol reacts to the OK
' button by calling Imprime_Foleador, which reads every field back from the open form and hands
' the values to a Report object. Both later methods fetch the form by its unique ID "frmlibfol",
' so Carga_Foleador must have run and the form must still be open.
Imports SAPbobsCOM
Imports SAPbouiCOM


Partial Public Class Eventos



    ''' <summary>
    ''' If any step fails after the form exists, the error is shown and the form is closed. The form
    ''' is only focused and made visible when every setup step succeeds.
    ''' </summary>
    Private Sub Carga_Foleador(ByVal tipoLibro As String)
        Dim oForm As SAPbouiCOM.Form

        Try


            Dim oXmlDoc As New Xml.XmlDocument

            Dim sPath As String
            sPath = System.Windows.Forms.Application.StartupPath
            ' The layout file must sit beside the executable. If Load throws, the outer Catch
            ' reports it, and oForm is still Nothing, so nothing is closed.
            oXmlDoc.Load(sPath & "\frmlibfol.srf")

            Dim oEdit1 As SAPbouiCOM.EditText
            Dim oEdit2 As SAPbouiCOM.EditText

            Try
                Dim txml As String
                txml = oXmlDoc.InnerXml
                ' The form is built from the XML in frmlibfol.srf. If SAP rejects that XML, the
                ' message is shown and the method returns.
                App.LoadBatchActions(txml)
                oXmlDoc.InnerXml = txml
            Catch ex As Exception
                App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message, 1, "Ok", "", "")
                Exit Sub
            End Try

            ' This lookup relies on the .srf layout declaring the form with the unique ID
            ' "frmlibfol".
            oForm = App.Forms.Item("frmlibfol")

            ' The user data sources must exist before SetBound can bind items to them. Each is
            ' named after the item UID it serves.
            oForm.DataSources.UserDataSources.Add("chkpant", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("txtdesde", SAPbouiCOM.BoDataType.dt_LONG_NUMBER, 254)
            oForm.DataSources.UserDataSources.Add("txthasta", SAPbouiCOM.BoDataType.dt_LONG_NUMBER, 254)

            oEdit1 = oForm.Items.Item("txtdesde").Specific
            oEdit2 = oForm.Items.Item("txthasta").Specific

            oEdit1.DataBind.SetBound(True, "", "txtdesde")
            oEdit2.DataBind.SetBound(True, "", "txthasta")

            ' Both range fields start at 1, so the default range is 1 to 1.
            oEdit1.Value = 1
            oEdit2.Value = 1

            Dim cdesde As String = oEdit1.Value
            Dim chasta As String = oEdit2.Value

            Dim ort As SAPbouiCOM.EditText = oForm.Items.Item("txtrut").Specific
            Dim rut As String = ort.String

            Dim ona As SAPbouiCOM.EditText = oForm.Items.Item("txtname").Specific
            Dim razonsoc As String = ona.String

            Dim odi As SAPbouiCOM.EditText = oForm.Items.Item("txtdir").Specific
            Dim dir As String = odi.String

            Dim oco As SAPbouiCOM.EditText = oForm.Items.Item("txtcom").Specific
            Dim com As String = oco.String

            Dim ocu As SAPbouiCOM.EditText = oForm.Items.Item("txtciu").Specific
            Dim ciudad As String = ocu.String

            Dim ogi As SAPbouiCOM.EditText = oForm.Items.Item("txtgiro").Specific
            Dim giro As String = ogi.String

            Dim otit As SAPbouiCOM.EditText = oForm.Items.Item("txttit").Specific
            Dim tit As String = otit.String

            Dim orep As SAPbouiCOM.EditText = oForm.Items.Item("txtrep").Specific
            Dim rep As String = orep.String

            oForm.Title = "Foleador Libros"


            Dim ochkpant As SAPbouiCOM.CheckBox
            ochkpant = oForm.Items.Item("chkpant").Specific
            ochkpant.DataBind.SetBound(True, "", "chkpant")

            ' With these values the bound "chkpant" source holds "Y" or "N", and the box starts
            ' checked, so it starts as "Y".
            ochkpant.ValOff = "N"
            ochkpant.ValOn = "Y"
            ochkpant.Checked = True

            ' If any of the three assignments throws, the Catch overwrites all three fields with
            ' Spanish placeholder prompts, so the form still opens.
            Try

                ona.String = gral_CompnyName
                ort.String = gral_RevOffice
                orep.String = gral_manager

            Catch ex As Exception

                ona.String = "Razón Social de la Empresa"
                ort.String = "Ingrese RUT"
                orep.String = "Ingrese Representante Legal"

            End Try


        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message, 1, "Ok", "", "")
            If oForm IsNot Nothing Then oForm.Close()
            Exit Sub
        End Try

        ' Focus goes to the starting number field before the form is shown.
        oForm.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Visible = True

    End Sub

    ''' <summary>
    ''' The parameters are untyped, so pVal members are resolved at run time. Only after-action
    ''' clicks on cmdOK act, and only while the class field Tipo is "FOL". Before-action events and
    ''' other items pass through, and BubbleEvent is never changed here.
    ''' </summary>
    Private Sub Admin_frmlibfol(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)

        Select Case Tipo
            Case "FOL"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
                    frm = App.Forms.Item("frmlibfol")
                    Imprime_Foleador("FOL", FormUID, pVal, BubbleEvent)
                    ' Actualizo is class-level state set after each print. The button caption is
                    ' then reset to "OK".
                    Actualizo = True
                    Dim btn As SAPbouiCOM.Button
                    btn = frm.Items.Item("cmdOK").Specific
                    btn.Caption = "OK"
                    frm.Refresh()
                End If

        End Select

    End Sub


    ''' <summary>
    ''' Every value is read fresh from the open form on each call. ltipo is forwarded unchanged to
    ''' Report.ltipo.
    ''' </summary>
    Private Function Imprime_Foleador(ByVal ltipo As String, ByVal FormUID As String,
                                ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer

        Dim frml As SAPbouiCOM.Form = App.Forms.Item("frmlibfol")

        Dim cdesde, chasta, rut, razonsoc, dir, com, ciudad, giro, tit, rep, pant As String

        Try

            Dim oedt_Desde As SAPbouiCOM.EditText
            Dim oedt_Hasta As SAPbouiCOM.EditText

            oedt_Desde = frml.Items.Item("txtdesde").Specific
            oedt_Hasta = frml.Items.Item("txthasta").Specific

            oedt_Desde.DataBind.SetBound(True, "", "txtdesde")
            oedt_Hasta.DataBind.SetBound(True, "", "txthasta")

            ' The range values stay strings and reach the report unchanged. Nothing here checks
            ' their order or content.
            cdesde = oedt_Desde.Value
            chasta = oedt_Hasta.Value

            Dim oruts As SAPbouiCOM.EditText = frml.Items.Item("txtrut").Specific
            rut = oruts.String

            Dim onames As SAPbouiCOM.EditText = frml.Items.Item("txtname").Specific
            razonsoc = onames.String

            Dim odirs As SAPbouiCOM.EditText = frml.Items.Item("txtdir").Specific
            dir = odirs.String

            Dim ocoms As SAPbouiCOM.EditText = frml.Items.Item("txtcom").Specific
            com = ocoms.String

            Dim ociudads As SAPbouiCOM.EditText = frml.Items.Item("txtciu").Specific
            ciudad = ociudads.String

            Dim ogiros As SAPbouiCOM.EditText = frml.Items.Item("txtgiro").Specific
            giro = ogiros.String

            Dim otits As SAPbouiCOM.EditText = frml.Items.Item("txttit").Specific
            tit = otits.String

            Dim oreps As SAPbouiCOM.EditText = frml.Items.Item("txtrep").Specific
            rep = oreps.String

            frml.Title = "Foleador Libros"

            Dim ochkpant As SAPbouiCOM.CheckBox
            ochkpant = frml.Items.Item("chkpant").Specific
            ochkpant.DataBind.SetBound(True, "", "chkpant")

            ' This maps the checkbox to the same "Y"/"N" pair set as ValOn/ValOff when the form
            ' was loaded.
            If ochkpant.Checked = True Then
                pant = "Y"
            Else
                pant = "N"
            End If

        Catch ex As Exception
            ' If reading any field fails, only the message is shown and no report is opened.
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            Exit Function
        End Try

        Dim objF As New Report()
        objF.ltipo = ltipo
        objF.desde = cdesde
        objF.hasta = chasta
        objF.rut = rut
        objF.name = razonsoc
        objF.dir = dir
        objF.com = com
        objF.ciu = ciudad
        objF.giro = giro
        objF.rep = rep
        objF.tit = tit
        objF.pan = pant
        ' The report title is fixed, whatever ltipo says.
        objF.titulo1 = "Foleador Libros"
        objF.OpenReport()

    End Function

End Class
