' Handles two forms of a withholding-fees certificate feature: the certificate form "frmlibcer"
' and a tax-selection form "frmtaxsel" that is built from an .srf layout file. On the certificate
' form, pressing OK reads the filters, loads price-index factors and the certificate rows for the
' year, then passes them to a Report. The "btimpto" button builds the tax-selection form. That
' form lists withholding taxes in a matrix with every row pre-ticked, and its OK handler refuses
' to close until the matrix validates. The two forms share the module-level "frm" variable and the
' Generales.str_tax value, which must be set before certificates can be generated.
Imports System.Xml
Imports SAPbouiCOM
Imports SAPbobsCOM

Partial Public Class Eventos



    ''' <summary>
    ''' Event router for "frmlibcer". Each branch acts only after the action (Before_Action False).
    ''' It compares the item id, so several branches can be tested on one event.
    ''' </summary>
    Private Sub Admin_frmlibcer(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)
        Dim combo As ComboBox
        Dim Chk As CheckBox

        ' The check runs once the box has already changed. If the new state is checked, the user
        ' must confirm, and answer 2 ("No") unticks the box again, so regenerating never proceeds
        ' without consent.
        If pVal.EventType = BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "chkrec" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmlibcer")
            Dim box As CheckBox
            box = frm.Items.Item("chkrec").Specific
            If box.Checked Then
                Dim Msg As Integer
                Msg = App.MessageBox("Esto Eliminará los Certificados ya Generados. Continua ? ", 2, "Si", "No")
                If Msg = 2 Then
                    box.Checked = False
                    Exit Sub
                End If
            End If
        End If

        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then

            frm = App.Forms.Item("frmlibcer")
            Chk = CType(frm.Items.Item("chkgen").Specific, CheckBox)

            ' Generating (chkgen ticked) requires a withholding tax in Generales.str_tax. Without
            ' it, the handler stops before any branch is set or a report is built.
            If Chk.Checked And Generales.str_tax = "" Then
                App.MessageBox("Debe seleccionr impuesto de retencion ....", 1, "Ok")
                Exit Sub
            End If

            combo = CType(frm.Items.Item("cmbBran").Specific, SAPbouiCOM.ComboBox)

            ' The branch chosen in cmbBran is applied through SetSucursal before printing. This
            ' makes it the context the certificate query filters on.
            SetSucursal(combo.Selected.Value.ToString)

            Dim RetCode As Integer

            RetCode = Imprime_Certificado("CER", FormUID, pVal, BubbleEvent)

            Actualizo = True

            '---- cambio boton a ok (actualizar) al crear certificado ---
            Dim oBoton As Button
            oBoton = DirectCast(frm.Items.Item("cmdOK").Specific, SAPbouiCOM.Button)
            oBoton.Caption = "OK"
            ' str_tax is cleared after each run, so the next generation needs a tax value again.
            Generales.str_tax = ""

            frm.Refresh()

        ElseIf pVal.EventType = BoEventTypes.et_CLICK And pVal.ItemUID = "btimpto" And pVal.Before_Action = False Then

            ' The selection form is built and shown first. Only then is it fetched by its id, so
            ' its OK button caption can be set.
            Tax_010_Crea_frmtaxsel("frmtaxsel")
            frm = App.Forms.Item("frmtaxsel")
            Dim oBoton As Button
            oBoton = DirectCast(frm.Items.Item("cmdOK").Specific, SAPbouiCOM.Button)
            oBoton.Caption = "OK"
            frm.Refresh()

        End If


    End Sub



    ''' <summary>
    ''' Collects every filter and header field from "frmlibcer", loads the year's index factors and
    ''' the matching certificate rows, then fills a Report and opens it. Each failure path shows a
    ''' message box and leaves without opening a report.
    ''' </summary>
    Private Function Imprime_Certificado(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim ano, rut, rutr, fecha, por, rute, name, dir, com, ciu, giro, rep, tiposoc As String
        Dim gen As String
        Dim mon As String
        Dim rec As String
        Dim pant As String
        Dim oform As Form
        Dim ofec As EditText
        Dim orutr As EditText
        Dim oano As EditText
        Dim orut As EditText
        Dim orutrte As EditText
        Dim oname As EditText
        Dim odir As EditText
        Dim ocom As EditText
        Dim ociu As EditText
        Dim ogiro As EditText
        Dim orep As EditText
        Dim opor As ComboBox
        Dim Opant As CheckBox
        Dim ogen As CheckBox
        Dim tip As ComboBox
        Dim chkmone As CheckBox
        Dim chkreceptor As CheckBox
        Dim dtt As New System.Data.DataTable
        Dim dttIPC As New System.Data.DataTable

        oform = App.Forms.Item("frmlibcer")

        ' Every control read sits in one Try. A non-numeric year fails CInt, and an empty combo
        ' selection fails on Selected, so either one shows the exception text and aborts before
        ' any query runs.
        Try

            oano = DirectCast(oform.Items.Item("txtano").Specific, EditText)
            ano = oano.String
            Dim anoVal As Integer = CInt(ano)

            orut = DirectCast(oform.Items.Item("txtrut").Specific, EditText)
            rut = orut.String

            opor = DirectCast(oform.Items.Item("cmbpor").Specific, ComboBox)
            por = opor.Selected.Value

            Opant = DirectCast(oform.Items.Item("chkpant").Specific, CheckBox)

            ' Checkbox states become "Y"/"N" strings, the form the Report and the honoraria query
            ' receive them in.
            If Opant.Checked = True Then
                pant = "Y"
            Else
                pant = "N"
            End If

            ogen = DirectCast(oform.Items.Item("chkgen").Specific, CheckBox)
            If ogen.Checked = True Then
                gen = "Y"
            Else
                gen = "N"
            End If

            chkmone = DirectCast(oform.Items.Item("chkmone").Specific, CheckBox)
            If chkmone.Checked = True Then
                mon = "Y"
            Else
                mon = "N"
            End If

            chkreceptor = DirectCast(oform.Items.Item("chkrec").Specific, CheckBox)
            If chkreceptor.Checked = True Then
                rec = "Y"
            Else
                rec = "N"
            End If

            orutrte = DirectCast(oform.Items.Item("txtrute").Specific, EditText)
            rute = orutrte.String

            oname = DirectCast(oform.Items.Item("txtname").Specific, EditText)
            name = oname.String

            odir = DirectCast(oform.Items.Item("txtdir").Specific, EditText)
            dir = odir.String

            ocom = DirectCast(oform.Items.Item("txtcom").Specific, EditText)
            com = ocom.String

            ociu = DirectCast(oform.Items.Item("txtciu").Specific, EditText)
            ciu = ociu.String

            ogiro = DirectCast(oform.Items.Item("txtgiro").Specific, EditText)
            giro = ogiro.String

            orep = DirectCast(oform.Items.Item("txtrep").Specific, EditText)
            rep = orep.String

            orutr = DirectCast(oform.Items.Item("txtrutr").Specific, EditText)
            rutr = orutr.String

            ofec = DirectCast(oform.Items.Item("txtfecha").Specific, EditText)
            fecha = ofec.String

            tip = DirectCast(oform.Items.Item("cmbtipo").Specific, ComboBox)
            tiposoc = tip.Selected.Description

        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok")
            Exit Function
        End Try
        ' Index factors are fetched per year with the application's decimal separator. A year with
        ' no factors stops here, before any certificate query.
        dttIPC = OBJSCORE.GetZIPC(CInt(ano), SepDecimalB1)


        If dttIPC.Rows.Count = 0 Then
            App.MessageBox("No existen Factores de I.P.C. para el año " & ano, 1, "Ok")
            Exit Function
        End If

        ' Generate mode (chkgen ticked) builds rows from the honoraria data. Passing "" as the
        ' tax-id means all parties, and por and mon carry the period and currency choices.
        If ogen.Checked = True Then
            If rut = "Todos" Or Trim(rut) = "" Then
                dtt = OBJSCORE.GetHonorarios_certificados(CInt(ano), "", por, mon)
            Else
                dtt = OBJSCORE.GetHonorarios_certificados(CInt(ano), Trim(rut), por, mon)
            End If
        Else


            If rut = "Todos" Or Trim(rut) = "" Then

                ' The filter text depends on the database engine. "SQL" uses bare column names,
                ' and any other engine gets double-quoted identifiers such as "ano" and "U_BPLId".
                If Generales.Motor = "SQL" Then
                    dtt = OBJSCORE.GetCertificados("ano = " & CInt(ano) & " AND U_BPLId = " & Branch)
                Else
                    dtt = OBJSCORE.GetCertificados("""ano"" = " & CInt(ano) & " AND ""U_BPLId"" = " & Branch)
                End If

            Else

                If Generales.Motor = "SQL" Then
                    ' The typed tax-id is trimmed and single quotes are doubled inside the
                    ' literal. For example, 12'3 becomes '12''3'.
                    dtt = OBJSCORE.GetCertificados("ano = " & CInt(ano) & " AND U_BPLId = " & Branch & " and rut = '" & Replace(Trim(rut), "'", "''") & "'")
                Else
                    dtt = OBJSCORE.GetCertificados("""ano"" = " & CInt(ano) & " AND ""U_BPLId"" = " & Branch & " and ""rut"" = '" & Replace(Trim(rut), "'", "''") & "'")
                End If
            End If
        End If

        ' An empty result for the chosen year, branch and tax-id ends here with a message, and no
        ' report opens.
        If dtt.Rows.Count = 0 Then
            App.MessageBox("Nada en el rango especificado", 1, "Ok")
            Return Nothing
        End If

        ' Every collected value goes to the Report unchanged. ltipo tells it which document kind
        ' to produce, and this file calls it with "CER".
        Dim Reporte As New Report
        Reporte.dtt = dtt
        Reporte.dttIPC = dttIPC
        Reporte.ltipo = ltipo
        Reporte.ano = ano
        Reporte.rut = rut
        Reporte.rute = rute
        Reporte.name = name
        Reporte.dir = dir
        Reporte.com = com
        Reporte.ciu = ciu
        Reporte.giro = giro
        Reporte.rep = rep
        Reporte.rutr = rutr
        Reporte.pan = pant
        Reporte.rec = rec
        Reporte.por = por
        Reporte.tiposoc = tiposoc
        Reporte.fecha = fecha
        Reporte.gen = gen
        Reporte.titulo1 = "Certificados de Honorarios"
        Reporte.OpenReport()

    End Function

    ''' <summary>
    ''' Builds the tax-selection form from "&lt;startup folder&gt;\&lt;Pantalla&gt;.srf". It binds a
    ''' four-column matrix to user data sources, fills one row per withholding tax and pre-ticks
    ''' them all, then shows the form. Any failure closes the form again.
    ''' </summary>
    Private Sub Tax_010_Crea_frmtaxsel(ByVal Pantalla As String)
        Dim Xml As New Xml.XmlDocument
        Dim ruta As String
        Dim Item As SAPbouiCOM.Item
        Dim oform As Form
        Dim observacion As EditText
        Dim Observac As EditText
        Dim oEditText1 As EditText
        Dim oEditText2 As EditText
        Dim Combo1 As ComboBox
        Dim Chk As CheckBox
        Dim obser As CheckBox
        Dim NCotizacion As String
        Dim form_Compra As String
        Dim region As String
        Dim oBoton As Button
        Dim dtt As System.Data.DataTable
        Dim dtt2 As New System.Data.DataTable
        Dim Columna As Column
        Dim Columna2 As Column
        Dim Columna3 As Column
        Dim Columna4 As Column
        Dim FC As EditText
        Dim T As EditText
        Dim CC As EditText
        Dim COR_T As EditText
        Dim COR_C As EditText
        Dim NLC As CheckBox
        Dim N_Item As SAPbouiCOM.Item
        Dim BTN_NLINEA As SAPbouiCOM.Button
        Dim Datasource_matrix As SAPbouiCOM.DBDataSource
        Dim matrix As SAPbouiCOM.Matrix
        Dim Datasource_matrix1 As SAPbouiCOM.DBDataSource
        Dim matrix1 As SAPbouiCOM.Matrix
        Dim DS As SAPbouiCOM.UserDataSources
        Dim oStatic As SAPbouiCOM.StaticText
        Dim SA As SAPbouiCOM.Item
        Dim rs As Recordset
        Dim mcompany As SAPbobsCOM.Company
        Dim Msg As String
        Dim xtax As ComboBox
        Dim i, y As Integer
        Dim Codigo_Honorarios, r_Honorarios, Trimestre As String

        mcompany = diCnn

        Xml = New Xml.XmlDocument

        Try
            ' The layout file must sit next to the executable under the form id given in Pantalla.
            ' Its XML is passed to LoadBatchActions, which creates the form under that id.
            ruta = System.Windows.Forms.Application.StartupPath & "\" & Pantalla & ".srf"
            Xml.Load(ruta)
            Try
                App.LoadBatchActions(Xml.InnerXml)
            Catch ex As Exception
                App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok")
                ' A failed load can still leave a partly created form, so it is closed by id
                ' before leaving.
                App.Forms.Item(Pantalla).Close()
                Exit Sub
            End Try


            oform = App.Forms.Item(Pantalla)
            Msg = oform.Title
            oform.Title = "Impuestos Retencion Honorarios"

            'CREA COLUMNA 
            DS = oform.DataSources.UserDataSources
            ' Each user data source backs the matrix column of the same name. Code and name are
            ' limited to 15 and 100 characters, and the rate is a percent type.
            DS.Add("c_codigo", BoDataType.dt_SHORT_TEXT, 15)
            DS.Add("c_nombre", BoDataType.dt_SHORT_TEXT, 100)
            DS.Add("c_porc", BoDataType.dt_PERCENT)
            DS.Add("c_selec", BoDataType.dt_SHORT_TEXT, 20)

            matrix = oform.Items.Item("mtx").Specific

            matrix.Columns.Item("c_codigo").Width = 62
            matrix.Columns.Item("c_nombre").Width = 200
            matrix.Columns.Item("c_porc").Width = 20
            matrix.Columns.Item("c_selec").Width = 33

            Dim col1 As SAPbouiCOM.Column = matrix.Columns.Item("c_codigo")
            Dim col2 As SAPbouiCOM.Column = matrix.Columns.Item("c_nombre")
            Dim col3 As SAPbouiCOM.Column = matrix.Columns.Item("c_porc")
            Dim col4 As SAPbouiCOM.Column = matrix.Columns.Item("c_selec")
            ' The select column stores "Y" when ticked and "N" when cleared. It is also the only
            ' editable column, so users can change just the selection.
            col4.ValOn = "Y"
            col4.ValOff = "N"

            col1.DataBind.SetBound(True, "", "c_codigo")
            col2.DataBind.SetBound(True, "", "c_nombre")
            col3.DataBind.SetBound(True, "", "c_porc")
            col4.DataBind.SetBound(True, "", "c_selec")

            col1.Editable = False
            col2.Editable = False
            col3.Editable = False
            col4.Editable = True

            Dim Revision As SAPbobsCOM.Recordset

            Revision = mcompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            dtt2 = Consultas.GETZTAX1()
            ' With no withholding taxes defined, the form is closed at once, so it never appears
            ' empty.
            If dtt2.Rows.Count = 0 Then

                App.MessageBox("No existen impuestos con retencion..proceso abortado", 1, "Ok")
                Consultas.LiberarObjetos(Revision)
                oform.Close()
                Exit Sub
            End If


            ' Rows are added first, then filled one at a time. Matrix lines are 1-based, so y1
            ' starts at 1 while the DataTable index i starts at 0.
            matrix.AddRow(dtt2.Rows.Count)

            Dim y1 As Integer

            'AGREGA LINEAS 
            y1 = 1
            For i = 0 To dtt2.Rows.Count - 1
                ' GetLineData loads line y1 into the data sources, the values are overwritten, and
                ' SetLineData writes them back to that same line.
                matrix.GetLineData(y1)

                DS.Item("c_codigo").Value = dtt2.Rows(i).Item("Code").ToString

                ' The long name U_Lname is shown when present. An empty one falls back to U_Name.
                If dtt2.Rows(i).Item("U_Lname").ToString = "" Then
                    DS.Item("c_nombre").Value = dtt2.Rows(i).Item("U_Name").ToString
                Else
                    DS.Item("c_nombre").Value = dtt2.Rows(i).Item("U_Lname").ToString
                End If


                ' The rate's "." is swapped for the application's decimal separator. For example,
                ' "10.75" becomes "10,75" when the separator is a comma.
                DS.Item("c_porc").Value = Replace(dtt2.Rows(i).Item("U_Rate").ToString, ".", SepDecimalB1)

                ' Every tax starts selected, so pressing OK with no changes passes all of them.
                DS.Item("c_selec").Value = "Y"

                matrix.SetLineData(y1)
                y1 = y1 + 1
            Next
            Consultas.LiberarObjetos(Revision)

            ' A rectangle is added at left 80, top 40, size 250×30 to frame the heading text set
            ' on "Item_0" below.
            Item = oform.Items.Add("Rect1", BoFormItemTypes.it_RECTANGLE)
            Item.Left = 80
            Item.Width = 250
            Item.Top = 40
            Item.Height = 30

            SA = oform.Items.Item("Item_0")
            oStatic = SA.Specific
            oStatic.Caption = "seleccione Impuesto Retencion"
            oStatic.Item.FontSize = 12
            oStatic.Item.TextStyle = BoTextStyle.ts_BOLD


        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok")
            If oform IsNot Nothing Then oform.Close()
            Exit Sub
        End Try

        ' Columns are resized only after the rows exist. The title set here replaces the one set
        ' just after loading, and it is what the user sees when the form becomes visible.
        matrix.AutoResizeColumns()
        oform.Title = "Seleccion Impuestos de Honorarios"


        oform.Visible = True
    End Sub


    'frmtaxsel
    Private Sub Tax_020_Admin_frmtaxsel(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oform As Form
        Dim Mtx As Matrix
        Dim DataS As UserDataSources
        Dim r As Integer

        oform = App.Forms.Item(FormUID)
        Mtx = oform.Items.Item("mtx").Specific

        ' This test has no phase check, so it runs on both the before and after events of the OK
        ' click. When Valida_040_Mtx returns 0, BubbleEvent is set False so the click does not go
        ' ahead.
        If pVal.EventType = BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" Then

            r = Consultas.Valida_040_Mtx(oform)

            If r = 0 Then
                MsgBox("Debe seleccionar uno o mas Codigoc de Impuesto....vuelva a seleccionar")
                BubbleEvent = False
                Exit Sub
            Else

                BubbleEvent = True
            End If

        End If

        ' The form closes only in the after-action phase of an OK click, once the validation above
        ' has not cancelled it.
        If pVal.EventType = BoEventTypes.et_CLICK And pVal.BeforeAction = False Then

            If pVal.ItemUID = "cmdOK" Then
                oform = App.Forms.Item("frmtaxsel")
                oform.Close()
            End If
        End If

    End Sub


End Class
