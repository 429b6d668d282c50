' Builds and drives a SAP Business One form for keeping one factor per year, currency code and
' situation choice. Carga_Mantencion_Factores loads the form from an .srf XML file, binds its
' fields to user data sources and sets defaults. Admin_frmfacmnt routes the form's item events to
' a currency lookup, a description fill, an existence check and a save. Valida_Factores_correc and
' Actualizar_factores query the same key to set the shared modo field to "A" (insert) or "M"
' (update), and the OK handler reads modo and the shared Actualizo flag to choose the message and
' whether the next click closes the form. EliminaFila deletes the record for the current key and
' clears the fields.
Imports System.Data.SqlClient
Imports SAPbouiCOM
Imports System.Xml
Partial Public Class Eventos

    ''' <summary>
    ''' Loads and prepares the form. On any failure it shows a message, closes a partly built form
    ''' and returns without showing it.
    ''' </summary>
    Private Sub Carga_Mantencion_Factores()
        Dim servidor As String = App.Company.ServerName
        Dim ruta As String = App.Company.DatabaseName
        Dim Direccion_srf As String
        Dim oXMLDoc As New XmlDocument
        Dim f As SAPbouiCOM.Form
        Dim udsForm As SAPbouiCOM.UserDataSources
        Dim cmbb As SAPbouiCOM.ComboBox
        Dim h As SAPbouiCOM.IStaticText
        Dim txtano As SAPbouiCOM.EditText
        Dim txtmoneda As SAPbouiCOM.EditText
        Dim txtfactor As SAPbouiCOM.EditText
        Dim txtdesc As SAPbouiCOM.EditText
        Dim DBFac As SAPbouiCOM.DBDataSource
        Dim Btnsrch As SAPbouiCOM.Button

        Dim fil As Integer
        Try
            ' The .srf file must sit beside the executable; if it is missing, Load raises and the
            ' outer handler reports it.
            Direccion_srf = System.Windows.Forms.Application.StartupPath & "\frmfacmnt.srf"
            oXMLDoc.Load(Direccion_srf)

            Try
                ' A failed batch load returns quietly, without the message the outer handler would
                ' show.
                App.LoadBatchActions(oXMLDoc.InnerXml)
            Catch exx As Exception
                Exit Sub
            End Try
            f = App.Forms.Item("frmfacmnt")

            udsForm = f.DataSources.UserDataSources
            ' Each user data source has the same name as the item bound to it below, so later code
            ' can read a value either through udsForm.Item(name) or through the item's Specific
            ' object.
            udsForm.Add("txtano", BoDataType.dt_LONG_NUMBER, 4)
            udsForm.Add("txtmoneda", BoDataType.dt_SHORT_TEXT, 8)
            udsForm.Add("txtdesc", BoDataType.dt_SHORT_TEXT, 30)
            udsForm.Add("cmbsituac", BoDataType.dt_SHORT_TEXT, 20)
            udsForm.Add("txtfactor", BoDataType.dt_SUM, 254)

            txtano = f.Items.Item("txtano").Specific
            txtano.DataBind.SetBound(True, "", "txtano")
            ' The year defaults to the current calendar year.
            txtano.String = Today.Year

            txtmoneda = f.Items.Item("txtmoneda").Specific
            txtmoneda.DataBind.SetBound(True, "", "txtmoneda")

            txtdesc = f.Items.Item("txtdesc").Specific
            txtdesc.DataBind.SetBound(True, "", "txtdesc")

            cmbb = f.Items.Item("cmbsituac").Specific
            cmbb.ValidValues.Add("1", "Sin Compras en el Periodo")
            cmbb.ValidValues.Add("2", "Compras en 1er Semestre")
            cmbb.ValidValues.Add("3", "Compras en Segundo Semestre")
            ' The keys "1" to "3" are the situac value passed to every query and delete; "1" is
            ' the default.
            cmbb.Select("1")

            txtfactor = f.Items.Item("txtfactor").Specific
            txtfactor.DataBind.SetBound(True, "", "txtfactor")
            ' The factor starts at zero until a lookup fills it.
            txtfactor.String = 0

            Btnsrch = f.Items.Item("cmdmon").Specific
            Btnsrch.Image = System.Windows.Forms.Application.StartupPath & "\srch2.jpg"
        Catch err As Exception
            App.MessageBox("No se pudo Cargar Formulario frmfacmnt", 1, "Ok")
            ' f is set only after the batch load succeeds, so the check skips Close when no form
            ' was created.
            If f IsNot Nothing Then f.Close()
            Exit Sub
        End Try
        ' The form becomes visible only after every step above has succeeded.
        f.Visible = True
    End Sub

    ''' <summary>
    ''' Acts only on after-action events. Each branch looks the form up by the fixed UID "frmfacmnt"
    ''' and stores it in the shared frm field.
    ''' </summary>
    Private Sub Admin_frmfacmnt(FormUID, pVal, ByVal BubbleEvent)
        Dim moneda, moned As SAPbouiCOM.EditText
        Dim Btn As SAPbouiCOM.Button
        Dim Fila_delete As Integer
        Dim latasa As Integer

        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdmon" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmfacmnt")
            moneda = frm.Items.Item("txtmoneda").Specific
            moneda = frm.Items.Item("txtmoneda").Specific
            ' Whatever Busqueda returns is written into the currency field.
            moneda.String = Busqueda(pVal.FormUID, "txtmoneda", "txtfactor", "Crear", "CODMON1", "", "")
        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_LOST_FOCUS And pVal.ItemUID = "txtmoneda" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmfacmnt")

            moneda = frm.Items.Item("txtmoneda").Specific
            moned = frm.Items.Item("txtdesc").Specific
            moneda = frm.Items.Item("txtmoneda").Specific
            Dim vmoneda As String = moneda.String

            ' The description is refreshed from OBJSCORE.Getmoneda each time the currency field
            ' loses focus.
            moned.String = OBJSCORE.Getmoneda(vmoneda)
        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_LOST_FOCUS And pVal.ItemUID = "cmbsituac" And pVal.Before_Action = False Then

            frm = App.Forms.Item("frmfacmnt")
            Dim anio As SAPbouiCOM.EditText
            Dim combo As SAPbouiCOM.ComboBox
            Dim situac As String

            anio = frm.Items.Item("txtano").Specific

            combo = frm.Items.Item("cmbsituac").Specific
            ' An empty selection skips the lookup and leaves the button caption unchanged.
            situac = combo.Selected.Value
            If situac <> "" Then
                ' This event sets modo for the button caption. Actualizar_factores sets it again
                ' from the current key to choose update or insert, and the OK click reads it to
                ' choose the message.
                modo = Valida_Factores_correc(FormUID, pVal, BubbleEvent)
                If modo = "A" Then
                    Btn = frm.Items.Item("cmdOK").Specific
                    Btn.Caption = "Crear"
                Else
                    Btn = frm.Items.Item("cmdOK").Specific
                    Btn.Caption = "Actualizar"
                End If
            End If
        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmfacmnt")
            ' Actualizo is True only after an update succeeds. The following click, with the
            ' caption now "OK", closes the form instead of saving again.
            If Actualizo = True Then
                Actualizo = False
                frm.Close()
            ElseIf Actualizo = False Then
                Dim resp As Integer = Actualizar_factores(FormUID, pVal, BubbleEvent)
                ' A negative result means Actualizar_factores stopped on an empty year, so modo
                ' and the caption stay as they were.
                If resp < 0 Then
                    Exit Sub
                End If
                ' modo here is the value Actualizar_factores has just set, so the message matches
                ' the operation that was run.
                Select Case modo
                    Case "A"
                        ' resp is the count from InsertZFAC1; a count of 1 shows "(1) Registro(s)
                        ' Insertado(s)".
                        App.StatusBar.SetText("(" & resp & ") Registro(s) Insertado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success)
                        '*****Llamada a funcion de resetear ****'
                        Resetea_Formulario(FormUID, pVal, BubbleEvent)
                    Case "M"
                        App.StatusBar.SetText("(" & resp & ") Registro(s) Actualizado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success)
                        Actualizo = True
                        Btn = frm.Items.Item("cmdOK").Specific
                        Btn.Caption = "OK"
                        '*****Llamada a funcion de resetear ****'
                        Resetea_Formulario(FormUID, pVal, BubbleEvent)
                End Select

            End If


        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_GOT_FOCUS And pVal.ItemUID = "cmbtipo" And Actualizo = True And pVal.Before_Action = False Then
        End If

    End Sub
    ''' <summary>
    ''' Deletes the factor for the current year, currency and situation through DeleteZFAC1.
    ''' </summary>
    Private Sub EliminaFila()
        Dim f As SAPbouiCOM.Form
        Dim udsForm As SAPbouiCOM.UserDataSources

        Dim num1 As Integer
        Dim fil As Integer
        Dim Anio As Integer
        Dim Moneda As String
        Dim situac As String

        f = App.Forms.Item("frmfacmnt")
        udsForm = f.DataSources.UserDataSources
        Try
            ' ValueEx gives the year's raw value. An empty or non-numeric year raises on
            ' conversion to Integer and is reported by the handler below.
            Anio = udsForm.Item("txtano").ValueEx
            Moneda = udsForm.Item("txtmoneda").Value
            Dim combo As SAPbouiCOM.ComboBox = f.Items.Item("cmbsituac").Specific
            situac = combo.Selected.Value
            num1 = OBJSCORE.DeleteZFAC1(Anio, Moneda, situac)
        Catch exx As Exception
            ' The error is reported and the fields are left as they are.
            App.MessageBox("Mensaje: " & exx.Message & " Pila: " & exx.StackTrace, 1, "Ok")
            Exit Sub
        End Try
        ' Zero or a negative count means nothing was deleted, so the fields are kept.
        If num1 <= 0 Then
            App.MessageBox("No se eliminó ningún registro", 1, "Ok")
            Exit Sub
        End If
        Try

            Dim MenuIU As SAPbouiCOM.MenuItem
            Dim Menus As SAPbouiCOM.Menus
            ' Removes the "EliminaLine" submenu under menu "1280" when it exists. A failure here
            ' is only reported, and the fields are still cleared.
            MenuIU = App.Menus.Item("1280")
            If MenuIU.SubMenus.Exists("EliminaLine") Then
                MenuIU.SubMenus.Remove(MenuIU.SubMenus.Item("EliminaLine"))
            End If
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok")
        End Try

        ' Clears currency, factor and description, resets the situation to "1" and keeps the year,
        ' then moves focus back to the year field.
        udsForm.Item("txtmoneda").ValueEx = ""
        udsForm.Item("txtfactor").ValueEx = 0
        udsForm.Item("txtdesc").Value = ""
        Dim cmb11 As SAPbouiCOM.ComboBox
        cmb11 = f.Items.Item("cmbsituac").Specific
        cmb11.Select("1")
        App.MessageBox("Registro eliminado......", 1, "Ok")
        f.Items.Item("txtano").Click()

    End Sub


    ''' <summary>
    ''' Looks up the stored factor for the current key and loads it into the factor field. It
    ''' returns "A" when no row exists and "M" when one does. The year goes through CInt, so an
    ''' empty year raises.
    ''' </summary>
    Private Function Valida_Factores_correc(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As String
        Dim Resultado As String = "Registros Actualizados"
        Dim udsForm As SAPbouiCOM.UserDataSources
        Dim year As String
        Dim moneda As String
        Dim factor As Decimal
        Dim situac As String
        Dim d As SAPbouiCOM.Form
        Dim sitfr As String
        Dim txtano, txtmoneda, txtfactor As SAPbouiCOM.EditText
        Dim cmbb As SAPbouiCOM.ComboBox
        Dim text1 As SAPbouiCOM.EditText

        d = App.Forms.Item(FormUID)
        udsForm = d.DataSources.UserDataSources
        year = udsForm.Item("txtano").ValueEx
        txtmoneda = d.Items.Item("txtmoneda").Specific
        moneda = udsForm.Item("txtmoneda").Value
        cmbb = d.Items.Item("cmbsituac").Specific
        situac = cmbb.Selected.Value
        Dim dt As System.Data.DataTable
        dt = OBJSCORE.Getfaccorr(CInt(year), moneda, situac, SepDecimalB1)

        If dt.Rows.Count() = 0 Then
            ' With no stored row, the factor is reset to 0, so a new entry starts from zero.
            udsForm.Item("txtfactor").ValueEx = 0
            Return "A"
        Else
            Dim dato As String = dt.Rows(0)("U_Factor")
            ' Converts the first row's U_Factor text by replacing SepDecimal with SepDecimalB1.
            ' For example, if they were "." and ",", then "1.25" would become "1,25".
            Dim txt2 As String = Replace(dato, SepDecimal, SepDecimalB1)
            udsForm.Item("txtfactor").Value = txt2
            Return "M"
        End If

    End Function
    ''' <summary>
    ''' Saves the factor. Existence is checked again at save time instead of trusting the modo set
    ''' on focus loss, because the key may have changed since then.
    ''' </summary>
    Private Function Actualizar_factores(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim txtyear As SAPbouiCOM.EditText
        Dim txtfactor As SAPbouiCOM.EditText
        Dim txtmon As SAPbouiCOM.EditText
        Dim cmb As SAPbouiCOM.ComboBox
        Dim anio As String
        Dim mon As String
        Dim situac As String
        Dim fact As String
        Dim f As SAPbouiCOM.Form
        Dim respuesta As Integer


        f = App.Forms.Item(FormUID)
        txtyear = f.Items.Item("txtano").Specific
        txtfactor = f.Items.Item("txtfactor").Specific
        txtmon = f.Items.Item("txtmoneda").Specific
        cmb = f.Items.Item("cmbsituac").Specific
        ' These values are the display strings, so fact keeps the form's decimal separator. An
        ' empty year returns -1 without saving.
        anio = txtyear.String
        mon = txtmon.String
        fact = txtfactor.String
        situac = cmb.Selected.Value
        If anio = "" Then
            App.MessageBox("Debe ingresar el año", 1, "Ok")
            Return -1
        End If
        ' This is the same query Valida_Factores_correc uses. The modo set here is the one the OK
        ' handler reads.
        If OBJSCORE.Getfaccorr(CInt(anio), mon, situac, SepDecimalB1).Rows.Count() = 0 Then
            modo = "A"
        Else
            modo = "M"
        End If
        If modo = "M" Then
            respuesta = OBJSCORE.UpdateZFAC1(CInt(anio), mon, situac, fact)
        Else
            respuesta = OBJSCORE.InsertZFAC1(CInt(anio), mon, situac, fact)
        End If
        ' Returns the count from UpdateZFAC1 or InsertZFAC1, which the caller shows in the status
        ' bar.
        Return respuesta
    End Function
End Class
