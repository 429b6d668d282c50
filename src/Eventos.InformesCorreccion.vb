' Builds three report-parameter forms for purchase analysis, finished-product correction and
' monetary correction factors, and handles their clicks. Each Carga_ routine loads a form layout
' from an .srf XML file in the startup folder through App.LoadBatchActions, adds user data sources
' and sets defaults, then shows the form. The matching Admin_ handler looks the form up again by
' its fixed UID, so the Carga_ routine must have run first. The handlers share class fields: Tipo
' is set to "COR" on every event for the first two forms, frm holds the form being handled, and
' Actualizo is set True after each report run.
Imports System.Xml

Partial Public Class Eventos

    ''' <summary>
    ''' Shows the purchase-analysis form with the previous year in txtano and a search image on
    ''' cmditem.
    ''' </summary>
    Private Sub Carga_Impresion_Analisis_compra(ByVal tipo As String)
        '******************************************************************************************
        Dim oXmlDoc As New XmlDocument ' Defino el objeto documento 
        Dim Filename As String
        Dim form2 As SAPbouiCOM.Form
        Dim oEdit1, oEdit2 As SAPbouiCOM.EditText
        Dim id_report As String
        'Declaracion de botones
        Dim oButton As SAPbouiCOM.Button
        Dim dt_Resultados As DataTable
        Dim i As Integer
        Try
            ' A missing or malformed file makes Load throw, which the outer Catch reports before
            ' leaving.
            Filename = Application.StartupPath & "\frmlstcom.srf"
            oXmlDoc.Load(Filename)

            Try

                ' If the batch load fails, the routine leaves silently with no message and nothing
                ' shown.
                App.LoadBatchActions(oXmlDoc.InnerXml)

            Catch e As Exception
                Exit Sub
            End Try
            form2 = App.Forms.Item("frmlstcom")
            ' The data sources are only added here, not bound, so the item values are set through
            ' their Specific objects.
            form2.DataSources.UserDataSources.Add("txtano", SAPbouiCOM.BoDataType.dt_DATE, 254)
            form2.DataSources.UserDataSources.Add("txtitem", SAPbouiCOM.BoDataType.dt_DATE, 254)

            oEdit1 = form2.Items.Item("txtano").Specific
            ' The year defaults to one less than the current calendar year; the Integer result is
            ' converted implicitly to the field's text.
            oEdit1.String = Today.Year - 1


            form2.Title = "Informe Analisis de Compras"
            oButton = form2.Items.Item("cmditem").Specific
            oButton.Image = Application.StartupPath + "\srch2.jpg"
        Catch e As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & e.Message, 1, "Ok", "", "")
            ' form2 is still Nothing if the failure came before App.Forms.Item returned, so the
            ' Close is guarded.
            If form2 IsNot Nothing Then form2.Close()
            Exit Sub
        End Try

        ' Runs only when the Try finished without error, giving the year field the focus before
        ' the form becomes visible.
        form2.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        form2.Visible = True

    End Sub

    ''' <summary>
    ''' The parameters are untyped, so pVal members are resolved late at run time, and And evaluates
    ''' every condition without short-circuiting.
    ''' </summary>
    Private Sub Admin_frmlstcom(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)
        Tipo = "COR"

        ' Only reacts after the click has been processed, not in the before-action pass.
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmditem" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmlstcom")
            Dim oEdit As SAPbouiCOM.EditText = frm.Items.Item("txtitem").Specific
            ' The result of the Busqueda lookup replaces whatever text txtitem held.
            oEdit.String = Busqueda(pVal.FormUID, "txtitem", "txtitem", "Crear", "CODITM1", "", "")
        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmlstcom")
            ' Prints using the "COR" type just stored in Tipo, then marks Actualizo and puts the
            ' button caption back to "OK".
            Imprime_frmlstcom(Tipo, FormUID, pVal, BubbleEvent)
            Actualizo = True
            Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
            oButton.Caption = "OK"
            frm.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Follows the same load pattern as the purchase form, and also adds an Excel Y/N checkbox, a
    ''' picture, and a branch combo filled for the current user.
    ''' </summary>
    Private Sub Carga_Impresion_Ordenes_Produccion(ByVal tipo As String)
        '******************************************************************************************
        Dim oXmlDoc As New XmlDocument ' Defino el objeto documento 
        Dim Filename As String
        Dim form2 As SAPbouiCOM.Form
        Dim oEdit1, oEdit2 As SAPbouiCOM.EditText
        Dim id_report As String
        Dim oCheckbox As SAPbouiCOM.CheckBox
        'Declaracion de botones
        Dim oButton As SAPbouiCOM.Button
        Dim dt_Resultados As DataTable
        Dim i As Integer
        Try
            Filename = Application.StartupPath & "\frmlstord.srf"
            oXmlDoc.Load(Filename)

            Try

                App.LoadBatchActions(oXmlDoc.InnerXml)

            Catch e As Exception
                Exit Sub
            End Try
            form2 = App.Forms.Item("frmlstord")
            form2.DataSources.UserDataSources.Add("chkexcel", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            form2.DataSources.UserDataSources.Add("txtano", SAPbouiCOM.BoDataType.dt_DATE, 254)
            form2.DataSources.UserDataSources.Add("txtitem", SAPbouiCOM.BoDataType.dt_DATE, 254)

            oEdit1 = form2.Items.Item("txtano").Specific
            oEdit1.String = Today.Year - 1

            oEdit2 = form2.Items.Item("txtitem").Specific
            oEdit2.String = "Todos"

            oCheckbox = form2.Items.Item("chkexcel").Specific
            ' Binding to the chkexcel user data source makes the box store "Y" when ticked and "N"
            ' when cleared; it starts unticked.
            oCheckbox.DataBind.SetBound(True, "", "chkexcel")
            oCheckbox.ValOff = "N"
            oCheckbox.ValOn = "Y"
            oCheckbox.Checked = False

            Dim ogrid As SAPbouiCOM.PictureBox
            ogrid = form2.Items.Item("lblexcel").Specific
            ogrid.Picture = Application.StartupPath & "\logoExcel.jpg"
            form2.Title = "Informe Correc. Productos Terminados"
            oButton = form2.Items.Item("cmditem").Specific
            oButton.Image = Application.StartupPath + "\srch2.jpg"


            Dim lcbo As SAPbouiCOM.ComboBox
            lcbo = form2.Items.Item("cmbran").Specific

            Dim oLista As New DataTable
            oLista = OBJSCORE.GetSucursalesUsuario(UsuarioSap)
            ' Each branch row adds its BPLId as the value and NOMBRE as the text shown.
            For i = 0 To oLista.Rows.Count - 1
                lcbo.ValidValues.Add(oLista.Rows(i).Item("BPLId").ToString, oLista.Rows(i).Item("NOMBRE").ToString)
            Next

            ' With no branches returned, the combo is left with no selection.
            If oLista.Rows.Count > 0 Then
                lcbo.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If

            form2.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            ' When branches are not active, the label and combo are hidden but keep their values,
            ' so the OK handler still reads the first branch selected above.
            If sBranchActivo = "Y" Then
            Else
                form2.Items.Item("txtSuc").Visible = False
                form2.Items.Item("cmbran").Enabled = True
                form2.Items.Item("cmbran").Visible = False
            End If
            ' The form height follows the OK button position, so a button top of 200 gives a
            ' height of 260.
            i = form2.Items.Item("cmdOK").Top
            form2.Height = i + 60

        Catch e As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & e.Message, 1, "Ok", "", "")
            If form2 IsNot Nothing Then form2.Close()
            Exit Sub
        End Try

        form2.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        form2.Visible = True

    End Sub

    ''' <summary>
    ''' The item search works as on the purchase form; on OK the chosen branch is passed to
    ''' SetSucursal before Imprime_frmlstord runs.
    ''' </summary>
    Private Sub Admin_frmlstord(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)
        Tipo = "COR"
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmditem" And pVal.Before_Action = False Then

            frm = App.Forms.Item("frmlstord")
            Dim oEdit As SAPbouiCOM.EditText = frm.Items.Item("txtitem").Specific
            oEdit.String = Busqueda(pVal.FormUID, "txtitem", "txtitem", "Crear", "CODITM1", "", "")

        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then

            frm = App.Forms.Item("frmlstord")

            Dim obj_Combo As SAPbouiCOM.ComboBox
            Dim sucursal As String
            obj_Combo = frm.Items.Item("cmbran").Specific
            ' The value read is the BPLId stored when the combo was filled, not the branch name.
            sucursal = obj_Combo.Selected.Value.ToString

            SetSucursal(sucursal)
            Imprime_frmlstord(Tipo, FormUID, pVal, BubbleEvent)
            Actualizo = True
            Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
            oButton.Caption = "OK"
            frm.Refresh()
            ' After the report, a completion message is shown and the form that raised the event
            ' is closed, so each OK runs the report once per opening.
            App.MessageBox("Informe Productos Terminados Finalizado..." & vbCrLf & vbCrLf, 1, "Ok", "", "")
            App.Forms.Item(FormUID).Close()
        End If

    End Sub

    ''' <summary>
    ''' Shows the correction-factors form, which has only a year field defaulting to the previous
    ''' year and an Excel data source.
    ''' </summary>
    Private Sub Carga_Informe_Factores_ipc(ByVal tipo As String)
        '******************************************************************************************
        Dim oXmlDoc As New XmlDocument ' Defino el objeto documento 
        Dim Filename As String
        Dim form2 As SAPbouiCOM.Form
        Dim oEdit1 As SAPbouiCOM.EditText
        Dim oCheckbox1, oCheckbox2 As SAPbouiCOM.CheckBox
        Dim id_report As String
        'Declaracion de botones
        Dim oButton As SAPbouiCOM.Button
        Dim dt_Resultados As DataTable
        Dim i As Integer
        Try
            Filename = Application.StartupPath & "\frmlstfac.srf"
            oXmlDoc.Load(Filename)

            Try

                App.LoadBatchActions(oXmlDoc.InnerXml)

            Catch e As Exception
                Exit Sub
            End Try
            form2 = App.Forms.Item("frmlstfac")
            form2.DataSources.UserDataSources.Add("chkexcel", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            form2.DataSources.UserDataSources.Add("txtano", SAPbouiCOM.BoDataType.dt_DATE, 254)

            oEdit1 = form2.Items.Item("txtano").Specific
            oEdit1.String = Today.Year - 1

            form2.Title = "Informe Factores de Correccion"

        Catch e As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & e.Message, 1, "Ok", "", "")
            If form2 IsNot Nothing Then form2.Close()
            Exit Sub
        End Try

        form2.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        form2.Visible = True

    End Sub

    ''' <summary>
    ''' Handles only the OK click and passes the fixed type "CFC" rather than the shared Tipo field,
    ''' leaving Tipo untouched.
    ''' </summary>
    Private Sub Admin_frmlstfac(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmlstfac")
            Imprime_Factores_ipc("CFC", FormUID, pVal, BubbleEvent)
            Actualizo = True
            Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
            oButton.Caption = "OK"
            frm.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Reads the year from the open frmlstfac form, fetches the factors for that year, and opens a
    ''' Report with them. No return value is assigned, so the Integer result is the default 0.
    ''' </summary>
    Private Function Imprime_Factores_ipc(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim id_report As String
        Dim form2 As SAPbouiCOM.Form
        'Parametros del Informe
        Dim oEdit1 As SAPbouiCOM.EditText
        Dim oCheckbox As SAPbouiCOM.CheckBox
        Dim ano As String
        Dim oButton As SAPbouiCOM.Button
        Dim pos As Integer
        Dim borrador As String
        Dim dt_Diferencia = New DataTable

        Dim empresa As String
        Dim titulo1, titulo2 As String
        Dim titulo3 As String = ""

        form2 = App.Forms.Item("frmlstfac")

        Dim oCheckbox2 As SAPbouiCOM.CheckBox
        Dim excelflag As String
        Try
            App.StatusBar.SetText("Generando Información XML...", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
            oEdit1 = form2.Items.Item("txtano").Specific
            ano = oEdit1.String
            ' The Excel flag is fixed at "N" here; the form's checkbox is not read.
            excelflag = "N"

        Catch e As Exception
            App.MessageBox(e.Message, 1, "Ok", "", "")
            ' A failure reading the form shows the error and leaves before any data is fetched.
            Exit Function
        End Try
        empresa = gral_CompnyName

        ' The year text is converted with CInt and passed to GetZFACTORES; an empty table means no
        ' factors exist for that year.
        dt_Diferencia = OBJSCORE.GetZFACTORES(CInt(ano))
        If dt_Diferencia.Rows.Count = 0 Then
            App.MessageBox("No existen Factores de I.P.C. para el año " & ano, 1, "Ok", "", "")
        Else

            titulo1 = "FACTORES CORRECCION MONETARIA"
            ' The subtitle embeds the entered year as the process period.
            titulo2 = "(Periodo de proceso : " & ano & ")"
            borrador = "N"
            If dt_Diferencia.Rows.Count <> 0 Then
                With New Report
                    .dtt = dt_Diferencia
                    .ltipo = ltipo
                    .ano = ano
                    .excelflag = excelflag
                    ' The company shown on the report comes from BranchNombre, not from the
                    ' empresa value taken from gral_CompnyName.
                    .empresa = BranchNombre
                    .borrador = borrador
                    .titulo1 = titulo1
                    .titulo2 = titulo2
                    .titulo3 = titulo3
                    ' OpenReport is called last, after the table, type, year, flags and titles
                    ' have all been set on the same Report instance.
                    .OpenReport()
                End With
            Else
                App.MessageBox("Nada en el rango especificado", 1, "Ok", "", "")
            End If
        End If

    End Function

End Class
