' Drives a splash form that refreshes catalogue tables and dynamic views, and a generic lookup
' form whose columns, query and returned field come from a stored search definition. The splash OK
' button works in two clicks: the first runs the checks and view creation while a second thread
' animates the form title, and the second closes the form. Busqueda is first called with Crear to
' build the lookup form. Admin_busqueda_frmsrcch then calls it with Buscar to fill the matrix and
' with OK to write the chosen value back. Formulario, CampoOrigen, CampoDestino and sDevuelve
' carry state between these calls.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Threading

Partial Public Class Eventos

    ''' <summary>
    ''' Builds the splash form from frmsplash.srf in the startup folder, sets the button caption and
    ''' logo, and shows the form with Actualizo cleared. Clearing Actualizo makes the next OK click
    ''' run the refresh instead of closing the form.
    ''' </summary>
    Private Sub Carga_Splash()

        Dim v_oXMLDoc As New System.Xml.XmlDocument
        Dim cPath As String
        Dim dt As String

        Dim v_oForm As SAPbouiCOM.Form
        Dim oItem As SAPbouiCOM.Item
        Dim lblform As SAPbouiCOM.StaticText
        Dim oButton As SAPbouiCOM.Button
        Dim obtnok As SAPbouiCOM.Item
        Dim opic As SAPbouiCOM.Item
        Dim oPicture As SAPbouiCOM.PictureBox


        cPath = System.Windows.Forms.Application.StartupPath & "\frmsplash.srf"
        ' Load sits outside the Try, so a missing or malformed .srf file raises to the caller
        ' instead of showing the message below.
        v_oXMLDoc.Load(cPath)

        Try
            Try
                ' If the batch load fails, the method returns without a message and no form is
                ' shown.
                App.LoadBatchActions(v_oXMLDoc.InnerXml)
            Catch ex As Exception
                Exit Sub
            End Try

            ' ------------------------------------
            v_oForm = App.Forms.Item("frmsplash")


            oButton = v_oForm.Items.Item("cmdOK").Specific
            oButton.Caption = "Iniciar"

            opic = v_oForm.Items.Item("piclogo")
            oPicture = opic.Specific
            oPicture.Picture = System.Windows.Forms.Application.StartupPath + "\logosap.bmp"
            v_oForm.Visible = True
            Actualizo = False

        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario", 1, "Ok", "", "")
            ' Any failure after the form was created closes it, so a half-configured splash is not
            ' left open.
            App.Forms.Item("frmsplash").Close()
        End Try
    End Sub

    ''' <summary>
    ''' Handles the splash OK click after the event has been processed. Actualizo acts as a
    ''' two-state toggle. When it is False, the click runs the catalogue checks and possibly view
    ''' creation, then sets it True and relabels the button OK. When it is True, the click resets it
    ''' and closes the form.
    ''' </summary>
    Private Sub Admin_frmsplash(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim dt As System.Data.DataTable
        Dim iErrCode, iError, iinserta, ilibid As Integer


        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmsplash")

            If Actualizo = True Then
                Actualizo = False
                frm.Close()
                Exit Sub
            End If


            iError = 0
            iinserta = 0

            ' Both verifications run every time; a positive count from either one diverts to the
            ' company-data message and view creation is skipped.
            iinserta = OBJSCORESBO.Verifica_Catalogo(FormUID, pVal, BubbleEvent)
            iError = OBJSCOREVERIF.Verifica_Catalogo(FormUID, pVal, BubbleEvent)

            Dim lReserved0 As Long
            Dim lReserved1 As Long
            Dim sTempData As String = ""
            Dim sTempFrom As String
            Dim sTempItemDesc As String = ""
            Dim texto As String = "competa No. de Decreto en Setup >> Infomacion Tributaria "

            Dim lOrdNum As Long
            Dim iLine As Long

            Dim sResult As Long
            Dim sQuery As String = ""
            Dim sCardCode As String = ""

            Dim oID As Object

            Dim StrConection As String = ""
            Dim SQL As String = ""

            Dim Ot As SAPbouiCOM.EditText
            Dim bErrorVistas As Boolean = False

            With frm.Items
                Ot = .Item("txtstatus").Specific
                Ot.String = "Creando Vistas Dinamicas. Espere ..."
            End With

            If iinserta > 0 Or iError > 0 Then
                Dim iMuestra As Integer
                iMuestra = 0

                'Mensaje datos de Empresas
                Call despliega_mensaje(iMuestra)

            Else
                ' Views are created only when verifica_zcon1 reports a count above zero; otherwise
                ' the flow goes straight to the final status text.
                iinserta = OBJSCORE.verifica_zcon1()
                If iinserta > 0 Then
                    Try
                        ' The spinner thread reads threadADO_FormUID and loops while
                        ' bProcessADOActive is True. Both must be set before Start, or the thread
                        ' could exit at once or target the wrong form.
                        threadADO_FormUID = frm.UniqueID
                        bProcessADOActive = True
                        ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                        ProcessADOThread.SetApartmentState(ApartmentState.STA)
                        ProcessADOThread.Start()
                        ' crea_vistas runs on this thread and blocks it, while the second thread
                        ' keeps updating the title.
                        OBJSCORE.crea_vistas()

                        ' Clearing the flag stops the spinner loop, but only after it finishes its
                        ' current four-frame pass, which can take up to about 400 ms.
                        bProcessADOActive = False
                    Catch ex As Exception
                        bProcessADOActive = False
                        App.MessageBox("No se pudo crear Vistas" & vbNewLine & vbNewLine & ex.Message, 1, "Ok", "", "")
                        bErrorVistas = True
                    End Try

                End If

            End If
            Ot = frm.Items.Item("txtstatus").Specific
            Ot.String = "Fin del Proceso. Presione 'OK'"
            ' This message appears on every path, including when view creation was skipped, but
            ' not after a failed view creation, which has shown its error instead.
            If Not bErrorVistas Then App.MessageBox("Tablas y Vistas Han sido refrescadas ", 1, "Ok", "", "")

            ' From here on, the next OK click closes the form instead of repeating the refresh.
            Actualizo = True
            Dim oButton As SAPbouiCOM.Button
            oButton = frm.Items.Item("cmdOK").Specific
            oButton.Caption = "OK"
            frm.Refresh()

            ' --------------------------------------

        End If
    End Sub

    ''' <summary>
    ''' Handles the Buscar and OK buttons of the lookup form. Both read the search field from the
    ''' combo description, the search text, and the search definition name kept in txtname. They
    ''' pass these to Busqueda together with the caller form and fields stored at creation.
    ''' </summary>
    Private Sub Admin_busqueda_frmsrcch(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sDesc As String
        Dim dt As New Data.DataTable
        Dim p, m As String

        Dim Ot, otxto As SAPbouiCOM.EditText
        Dim ocm As SAPbouiCOM.ComboBox

        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdbuscar" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmsrch")

            ocm = frm.Items.Item("cmbpor").Specific

            p = ocm.Selected.Description
            otxto = frm.Items.Item("txttexto").Specific
            Ot = frm.Items.Item("txtname").Specific
            m = Ot.String
            ' --------------     m = mEncabezado    p - por texto 
            Busqueda(Formulario, CampoOrigen, CampoDestino, "Buscar", m, otxto.String, p)
            Exit Sub
        End If
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmsrch")

            ocm = frm.Items.Item("cmbpor").Specific

            p = ocm.Selected.Description
            otxto = frm.Items.Item("txttexto").Specific
            Ot = frm.Items.Item("txtname").Specific
            m = Ot.String
            ' --------------     m = mEncabezado    p - por texto 
            Busqueda(Formulario, CampoOrigen, CampoDestino, "OK", m, otxto.String, p)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Runs one step of the lookup form, selected by accion. The search definition is loaded on
    ''' every call, because each branch needs the U_InSelect column list. For example, an InSelect
    ''' value of "CardCode,CardName" gives two combo entries with values 0 and 1. It also gives
    ''' matrix columns col1 and col2, bound to data sources LBCOL1 and LBCOL2.
    ''' </summary>
    Public Function Busqueda(ByVal FormUID As String, ByVal VengoDeCampo As String, ByVal VuelvoalCampo As String, ByVal accion As String, ByVal Nombre As String, ByVal texto As String, ByVal por As String) As String

        Dim v_oXMLDoc As New System.Xml.XmlDocument
        Dim cPath As String
        Dim dt As String

        Dim err As Integer
        Dim errc As String
        Dim i, j, H As Integer
        Dim EncontroSeleccionado As Boolean = False
        Dim encontre As Boolean = False

        Dim frm As SAPbouiCOM.Form
        Dim oItem As SAPbouiCOM.Item
        Dim lblform As SAPbouiCOM.StaticText

        Dim Ot, Ote, OtNombre As SAPbouiCOM.EditText

        Dim oComboBox As SAPbouiCOM.ComboBox
        Dim oCol As SAPbouiCOM.Column
        Dim oMtx As SAPbouiCOM.Matrix


        Dim arregloS As Array 'define matriz
        Dim tabla, nombreBusqueda, inselect, campos, Inwhere, InOrder, query, sBoondicion, value, filas As String
        Dim dtData As New DataTable
        Dim bBucando As Boolean


        dtData = OBJSCORE.GetSearchFields(Nombre)

        ' Without a matching definition, the function returns an empty string on every action,
        ' including OK.
        If dtData.Rows.Count = 0 Then
            App.MessageBox("No Existe búsqueda", 1, "Ok", "", "")
            Busqueda = ""
            Exit Function
        End If
        ' ------------------  Toamos Datos del SelectorDeBusqueda
        inselect = dtData.Rows(0).Item("U_InSelect").ToString


        ' --- Cargamos un un Arreglo los Campos del Select
        arregloS = Split(inselect, ",", -1, CompareMethod.Text)
        ' -----------------------------------------------------------------

        If accion = "Crear" Then
            Try
                ' These shared fields are what Admin_busqueda_frmsrcch later passes back, so they
                ' must be set before the form's buttons can be used.
                Formulario = FormUID
                CampoOrigen = VengoDeCampo
                CampoDestino = VuelvoalCampo

                cPath = System.Windows.Forms.Application.StartupPath & "\frmsrch.srf"
                v_oXMLDoc.Load(cPath)
                Try
                    App.LoadBatchActions(v_oXMLDoc.InnerXml)
                Catch ex As Exception
                    Exit Function
                End Try
                ' ------------------------------------
                frm = App.Forms.Item("frmsrch")

                frm.Title = dtData.Rows(0).Item("U_Descrip").ToString

                oComboBox = frm.Items.Item("cmbpor").Specific

                For i = 0 To arregloS.Length - 1
                    oComboBox.ValidValues.Add(i, arregloS(i))
                Next
                If arregloS.Length > 0 Then
                    oComboBox.Select(1, SAPbouiCOM.BoSearchKey.psk_Index)
                Else
                    App.MessageBox("No Existen Campos para buscar", 1, "Ok", "", "")
                    Busqueda = ""
                    Exit Function
                End If
                ' ------------------------   CREA LAS COLUMNAS DE LA MATRIZ      CREA LAS COLUMNAS DE LA MATRIZ       CREA LAS COLUMNAS DE LA MATRIZ
                ' --------- Coloca el GRID  lo presenta

                oMtx = frm.Items.Item("mtx").Specific
                For i = 0 To arregloS.Length - 1
                    ' Column ids and data source ids are numbered in the same way (col1/LBCOL1 and
                    ' so on). The Buscar and OK branches rely on that pairing to reach each column
                    ' by position.
                    oCol = oMtx.Columns.Add("col" & i + 1, SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    oCol.TitleObject.Caption = arregloS(i)
                    oCol.Width = 60
                    oCol.Editable = False
                    oCol.RightJustified = False
                    Dim strGUID As String = "LBCOL" & i + 1
                    frm.DataSources.UserDataSources.Add(strGUID, SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                    ' Binding each column to its own user data source lets Buscar fill a row by
                    ' setting the source values and then calling AddRow.
                    oCol.DataBind.SetBound(True, "", strGUID)
                Next
                oMtx.AutoResizeColumns()
                oMtx.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto

                ' ---------- f)a textbox de Nombre 
                OtNombre = frm.Items.Item("txtname").Specific
                ' The definition name is stored on the form so later button clicks can reload the
                ' same definition.
                OtNombre.String = Nombre

                frm.Visible = True

            Catch ex As Exception
                App.MessageBox("No se pudo Cargar Formulario", 1, "Ok", "", "")
                ' frm is set only once the batch load has succeeded, so the check skips Close when
                ' the form was never created.
                If frm IsNot Nothing Then frm.Close()
            End Try
        End If '  ----- Fin de la creacion del formulario

        '    ----------------------------------------------------------------
        If accion = "Buscar" Then

            frm = App.Forms.Item("frmsrch")

            oMtx = frm.Items.Item("mtx").Specific


            ' ------------------------------- Creamos el Query para la busqueda LOGICA DE LA BUSQUEDA        LOGICA DE BUSQUEDA   
            tabla = dtData.Rows(0).Item("U_tabla").ToString
            nombreBusqueda = dtData.Rows(0).Item("U_nombre").ToString
            inselect = dtData.Rows(0).Item("U_InSelect").ToString
            Inwhere = dtData.Rows(0).Item("U_Inwhere").ToString
            InOrder = dtData.Rows(0).Item("U_InOrder").ToString
            ' sDevuelve is assigned only here, so the OK branch compares against the value left by
            ' the most recent Buscar.
            sDevuelve = dtData.Rows(0).Item("U_Devuelve").ToString
            sBoondicion = "comienza con"

            If Generales.Motor = "SQL" Then
                ' On the SQL engine the result is limited with top 100; other engines get no row
                ' limit from this value.
                filas = "top 100"
            Else
                filas = ""
            End If

            Dim dtLB As New DataTable

            ' Result columns are read by position below, so the query must return its fields in
            ' the same order as U_InSelect.
            dtLB = OBJSCORE.EnsambleSearchQuery(inselect, tabla, Inwhere, InOrder, sBoondicion, filas, True, texto, por)

            ' --------- PROCESA LOS REGISTROS AGREGANDOLOS EN LAS COLUMANS DE LA MATRIX
            oMtx.Clear()
            ' --------- 1 Nos Mostramos >> no se presenta visible

            frm.Items.Item("mtx").Visible = False
            For j = 0 To dtLB.Rows.Count - 1
                For i = 0 To arregloS.Length - 1
                    Dim strGUID As String = "LBCOL" & i + 1
                    oCol = oMtx.Columns.Item("col" & i + 1)
                    ' Each row is staged by writing the j-th result values into LBCOL1..LBCOLn.
                    ' AddRow then appends a line taking those bound values, which is why the
                    ' sources must be filled before AddRow.
                    frm.DataSources.UserDataSources.Item(strGUID).Value = dtLB.Rows(j).Item(i).ToString
                Next
                oMtx.AddRow(1, j + 1) ' Para añadir la línea al grid

            Next
            oMtx.AutoResizeColumns()
            frm.Items.Item("mtx").Visible = True
            ' ---------------------------------- BBuzcamos los seleccionados
        End If
        If accion = "OK" Then


            frm = App.Forms.Item("frmsrch")
            oMtx = frm.Items.Item("mtx").Specific

            oMtx = frm.Items.Item("mtx").Specific

            ' Matrix rows are 1-based. Exit For leaves i at the first selected row, and the loop
            ' below uses that i to read the cells.
            For i = 1 To oMtx.RowCount
                If oMtx.IsRowSelected(i) Then
                    EncontroSeleccionado = True
                    Exit For
                End If
            Next

            If EncontroSeleccionado = True Then

                For j = 0 To arregloS.Length - 1
                    oCol = oMtx.Columns.Item("col" & j + 1)
                    ' The returned column is found by matching its title against sDevuelve, so
                    ' sDevuelve must equal one of the U_InSelect entries exactly.
                    If oCol.Title = sDevuelve Then
                        Ote = oCol.Cells.Item(i).Specific
                        ValorBusqueda = Ote.String
                        ' -------------------------------------------  Registramos el valor ENCONTRADO
                        If FormUID = "frmlibmnt" Then  ' Lo requiere para plan de ctas
                            Dim oColor, oColn As SAPbouiCOM.Column
                            Dim OteDesc As SAPbouiCOM.EditText

                            ' For frmlibmnt the description is always taken from the second
                            ' column, whatever field is returned.
                            oColn = oMtx.Columns.Item("col2")
                            OteDesc = oColn.Cells.Item(i).Specific
                            DescripCta = OteDesc.String
                        End If


                        ' The lookup form is closed before the caller form is fetched again, so
                        ' frm then refers to the base form.
                        frm.Close()
                        ' -------------------------------------------   REstreamos el valor al formulario Base
                        frm = App.Forms.Item(FormUID)

                        Ot = frm.Items.Item(CampoOrigen).Specific
                        Ot.String = ValorBusqueda
                        '---------------------------------------- Llenamos la celda objetivo con el valor FindBucado
                        frm.Items.Item(CampoDestino).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        If FormUID = "frmlibmnt" Then
                            Dim Ott As SAPbouiCOM.EditText
                            Ott = frm.Items.Item("txtdes").Specific
                            Ott.String = DescripCta
                        End If

                        ' ---------- Aqui Donde se rgeresa a la Busqueda
                        Exit For
                    End If
                Next
            Else
                ' With no row selected, the caller field is cleared and focus goes back to
                ' CampoOrigen itself.
                DescripCta = ""
                ValorBusqueda = ""
                frm.Close()
                frm = App.Forms.Item(FormUID)
                Ot = frm.Items.Item(CampoOrigen).Specific
                Ot.String = ValorBusqueda
                frm.Items.Item(CampoOrigen).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            End If
        End If

    End Function

    ''' <summary>
    ''' Animates the title of the form named by threadADO_FormUID until bProcessADOActive turns
    ''' False. Each frame strips the spinner characters from the title and appends the next one,
    ''' cycling through /, -, \ and -. Any of these characters that are part of the real title are
    ''' stripped as well.
    ''' </summary>
    Private Sub ProcesaStatusParalelo()
        Dim oForm As SAPbouiCOM.Form
        Dim sCaption, sChar As String
        Dim arrProcess() As String

        sCaption = ""
        sChar = "/;-;\;-"
        arrProcess = Split(sChar, ";")


        While bProcessADOActive = True
            For j As Integer = 0 To arrProcess.Length - 1
                Try
                    oForm = App.Forms.Item(threadADO_FormUID)
                    sCaption = oForm.Title.ToString
                    sCaption = Replace(sCaption, "/", "")
                    sCaption = Replace(sCaption, "-", "")
                    sCaption = Replace(sCaption, "\", "")
                    sCaption = Replace(sCaption, "-", "")
                    sCaption = RTrim(sCaption)
                    oForm.Title = sCaption & "  " & arrProcess(j).ToString
                    ' At 100 ms per frame, one pass through the four frames takes about 400 ms.
                    Thread.Sleep(100)
                    k_hilo = k_hilo + 1
                    ' k_hilo is shared and counts frames. Every 500 frames, about 50 seconds,
                    ' pending timer messages are removed and the count restarts.
                    If k_hilo = 500 Then
                        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                        k_hilo = 0
                    End If
                Catch ex As Exception
                    ' Any failure while reading or setting the title also removes pending timer
                    ' messages and resets the counter. The loop then keeps running while the flag
                    ' stays True.
                    App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                    k_hilo = 0
                End Try
            Next
        End While
        oForm = Nothing
    End Sub
End Class
