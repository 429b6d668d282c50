' Handles the item events of the form "frmIPCmnt", which keeps a set of factors for each year:
' twelve monthly values, an annual value, two semester values and a last-year value. When the year
' field "txtano" loses focus, Valida_IPC looks the year up through OBJSCORE.GetZIPC and returns a
' mode, and the handler labels the cmdOK button to match. The mode is "A" with every field set to
' zero when no row exists, "M" with the stored values loaded when one does, and "E" when the year
' is not a whole number. A click on cmdOK passes the shared modo to Actualizar_IPC and shows the
' returned count on the status bar. The shared Actualizo flag turns the button into two steps, so
' after an update the next click closes the form.
Imports System.Data
Partial Public Class Eventos

    Private Sub Admin_frmIPCmnt(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)
        ' Acts only after the event has been handled (Before_Action False), so the year that was
        ' typed is already in the field.
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_LOST_FOCUS And pVal.ItemUID = "txtano" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmIPCmnt") : Dim oRAno As SAPbouiCOM.EditText
            oRAno = frm.Items.Item("txtano").Specific
            Dim sRAno As String = oRAno.String
            ' An empty year skips the lookup and leaves modo at its previous value, and a later
            ' cmdOK click goes on using that value.
            If sRAno <> "" Then
                ' modo is a shared field that the cmdOK branch below reads again, so the mode
                ' chosen here decides whether the click inserts or updates.
                modo = Valida_IPC(FormUID, pVal, BubbleEvent)
                Select Case modo
                    Case "A"
                        Dim CrearButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                        CrearButton.Caption = "Crear"
                    Case "M"
                        Dim CrearButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                        CrearButton.Caption = "Actualizar"
                    ' For an invalid year, clicking txtano puts the user back in the year field so
                    ' it can be typed again.
                    Case "E"
                        oRAno = frm.Items.Item("txtano").Specific
                        oRAno.Item.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                End Select
            End If
        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmIPCmnt")
            ' Actualizo is set only after a successful update. The next click, with the button now
            ' labelled "OK", clears the flag and closes the form instead of saving a second time.
            If Actualizo = True Then
                Actualizo = False
                frm.Close()
                Exit Sub
            End If
            If Actualizo = False Then
                Dim res As Integer = Actualizar_IPC(FormUID, pVal, BubbleEvent)
                ' A negative result stops here with no message and no reset. Zero or more goes on
                ' to the message, so res = 1 in mode "A" shows "(1) Registro(s) Insertado(s)".
                If res < 0 Then Exit Sub
                Select Case modo
                    Case "A"
                        App.StatusBar.SetText("(" & res & ") Registro(s) Insertado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        ' Insert mode leaves Actualizo False, so the form stays open for entering
                        ' another year.
                        Resetea_Formulario(FormUID, pVal, BubbleEvent)
                    Case "M"
                        App.StatusBar.SetText("(" & res & ") Registro(s) Actualizado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        ' Setting this before the caption change means the next click on cmdOK
                        ' takes the close path above.
                        Actualizo = True

                        Dim CrearButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                        CrearButton.Caption = "OK"
                        Resetea_Formulario(FormUID, pVal, BubbleEvent)
                End Select
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns "A", "M" or "E", which the caller stores in modo. The form is frozen only after the
    ''' year passes the check, so the "E" return never leaves it frozen, and both the "A" and "M"
    ''' paths unfreeze it before returning.
    ''' </summary>
    Private Function Valida_IPC(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As String
        Dim msg As String = "Registros Actualizados"
        Dim oform As SAPbouiCOM.Form = App.Forms.Item(FormUID)
        Dim oDS_PH As SAPbouiCOM.UserDataSources
        oDS_PH = oform.DataSources.UserDataSources
        Dim oAno As SAPbouiCOM.EditText = oform.Items.Item("txtano").Specific
        Dim sAnoIngresado As String = oAno.String
        Dim sAno As String = oAno.String
        Try
            ' The implicit string-to-Integer conversion does the validation: "2023" passes, while
            ' "20x3" or an empty string throws and makes the function return "E".
            Dim DAno As Integer = sAno
        Catch ex As Exception
            App.MessageBox("Error en Año ingresado, favor reingresar.")
            Return "E"
        End Try
        oform.Freeze(True)
        'SE BUSCA SI EXISTE UN REGISTRO CREADO PARA EL AÑO INGRESADO
        Dim tb As DataTable
        ' The year is converted the same way it was just checked, so CInt here cannot fail on
        ' text. SepDecimalB1 is passed through unchanged.
        tb = OBJSCORE.GetZIPC(CInt(sAno), SepDecimalB1)
            ' With no rows, all sixteen user data sources are set to 0, so a new year starts from
            ' a zeroed form.
            If tb.Rows.Count = 0 Then 'SI NO EXISTE EL AÑO "CREA LA CABEZA DEL DOCUMENTO
                oDS_PH.Item("txtene").ValueEx = 0
                oDS_PH.Item("txtfeb").ValueEx = 0
                oDS_PH.Item("txtmar").ValueEx = 0
                oDS_PH.Item("txtabr").ValueEx = 0
                oDS_PH.Item("txtmay").ValueEx = 0
                oDS_PH.Item("txtjun").ValueEx = 0
                oDS_PH.Item("txtjul").ValueEx = 0
                oDS_PH.Item("txtago").ValueEx = 0
                oDS_PH.Item("txtsep").ValueEx = 0
                oDS_PH.Item("txtoct").ValueEx = 0
                oDS_PH.Item("txtnov").ValueEx = 0
                oDS_PH.Item("txtdic").ValueEx = 0
                oDS_PH.Item("txtanual").ValueEx = 0
                oDS_PH.Item("txt1sem").ValueEx = 0
                oDS_PH.Item("txt2sem").ValueEx = 0
                oDS_PH.Item("txtlstyr").ValueEx = 0

                oform.Freeze(False)
                Return "A"
            Else 'DE EXISTIR EL REGISTRO DA LA OPCION DE ACTUALIZAR
                'Enero
                Dim oene As SAPbouiCOM.EditText
                ' Each stored value is read as a string and its commas are replaced by periods, so
                ' "1,25" becomes "1.25". It is then written both to the user data source and to
                ' the edit text's Value. Only the first returned row is used.
                Dim comaa As String = tb.Rows(0).Item("U_FacMen1")
                Dim comab As String = Replace(comaa, ",", ".")
                oDS_PH.Item("txtene").ValueEx = comab
                oene = oform.Items.Item("txtene").Specific
                oene.Value = comab
                'Febrero
                Dim ofeb As SAPbouiCOM.EditText
                comaa = tb.Rows(0).Item("U_FacMen2")
                comab = Replace(comaa, ",", ".")
                oDS_PH.Item("txtfeb").ValueEx = comab
                ofeb = oform.Items.Item("txtfeb").Specific
                ofeb.Value = comab
                'Marzo
                Dim omar As SAPbouiCOM.EditText
                comaa = tb.Rows(0).Item("U_FacMen3")
                comab = Replace(comaa, ",", ".")
                oDS_PH.Item("txtmar").ValueEx = comab
                omar = oform.Items.Item("txtmar").Specific
                omar.Value = comab
                'Abril
                Dim oabr As SAPbouiCOM.EditText
                comaa = tb.Rows(0).Item("U_FacMen4")
                comab = Replace(comaa, ",", ".")
                oDS_PH.Item("txtabr").ValueEx = comab
                oabr = oform.Items.Item("txtabr").Specific
                oabr.Value = comab
                'Mayo
                Dim omay As SAPbouiCOM.EditText
                comaa = tb.Rows(0).Item("U_FacMen5")
                comab = Replace(comaa, ",", ".")
                oDS_PH.Item("txtmay").ValueEx = comab
                omay = oform.Items.Item("txtmay").Specific
                omay.Value = comab
                'Junio
                Dim ojun As SAPbouiCOM.EditText
                comaa = tb.Rows(0).Item("U_FacMen6")
                comab = Replace(comaa, ",", ".")
                oDS_PH.Item("txtjun").ValueEx = comab
                ojun = oform.Items.Item("txtjun").Specific
                ojun.Value = comab
                'Julio
                Dim ojul As SAPbouiCOM.EditText
                comaa = tb.Rows(0).Item("U_FacMen7")
                comab = Replace(comaa, ",", ".")
                oDS_PH.Item("txtjul").ValueEx = comab
                ojul = oform.Items.Item("txtjul").Specific
                ojul.Value = comab
                'Agosto
                Dim oago As SAPbouiCOM.EditText
                comaa = tb.Rows(0).Item("U_FacMen8")
                comab = Replace(comaa, ",", ".")
                oDS_PH.Item("txtago").ValueEx = comab
                oago = oform.Items.Item("txtago").Specific
                oago.Value = comab
                'Septiembre
                Dim osep As SAPbouiCOM.EditText
                comaa = tb.Rows(0).Item("U_FacMen9")
                comab = Replace(comaa, ",", ".")
                oDS_PH.Item("txtsep").ValueEx = comab
                osep = oform.Items.Item("txtsep").Specific
                osep.Value = comab
                'Octubre
                Dim ooct As SAPbouiCOM.EditText
                comaa = tb.Rows(0).Item("U_FacMen10")
                comab = Replace(comaa, ",", ".")
                oDS_PH.Item("txtoct").ValueEx = comab
                ooct = oform.Items.Item("txtoct").Specific
                ooct.Value = comab
                'Noviembre
                Dim onov As SAPbouiCOM.EditText
                comaa = tb.Rows(0).Item("U_FacMen11")
                comab = Replace(comaa, ",", ".")
                oDS_PH.Item("txtnov").ValueEx = comab
                onov = oform.Items.Item("txtnov").Specific
                onov.Value = comab
                'Diciembre
                Dim odic As SAPbouiCOM.EditText
                comaa = tb.Rows(0).Item("U_FacMen12")
                comab = Replace(comaa, ",", ".")
                oDS_PH.Item("txtdic").ValueEx = comab
                odic = oform.Items.Item("txtdic").Specific
                odic.Value = comab
                'Anual
                comaa = tb.Rows(0).Item("U_FacAnual")
                comab = Replace(comaa, ",", ".")
                oDS_PH.Item("txtanual").ValueEx = comab

                'PrimSem
                Dim op1s As SAPbouiCOM.EditText
                comaa = tb.Rows(0).Item("U_PrimSem")
                comab = Replace(comaa, ",", ".")
                ' The semester and last-year values follow the same comma-to-period conversion and
                ' double write as the monthly ones.
                oDS_PH.Item("txt1sem").ValueEx = comab
                op1s = oform.Items.Item("txt1sem").Specific
                op1s.Value = comab
                'SegSem
                Dim op2s As SAPbouiCOM.EditText
                comaa = tb.Rows(0).Item("U_SegSem")
                comab = Replace(comaa, ",", ".")
                oDS_PH.Item("txt2sem").ValueEx = comab
                op2s = oform.Items.Item("txt2sem").Specific
                op2s.Value = comab
                'LstYr
                Dim oLy As SAPbouiCOM.EditText
                comaa = tb.Rows(0).Item("U_LstYr")
                comab = Replace(comaa, ",", ".")
                oDS_PH.Item("txtlstyr").ValueEx = comab
                oLy = oform.Items.Item("txtlstyr").Specific
                oLy.Value = comab

                ' Every field on the form now holds the stored row, so "M" makes the caller label
                ' the button "Actualizar".
                oform.Freeze(False)
                Return "M"
            End If

    End Function
End Class
