' Routes SAP Business One menu events to the add-in's screens. In the before-action pass it
' cancels menu entries with UIDs from 51201 to 51299 whose caption starts with one of a fixed set
' of five-character prefixes. In the after-action pass an If/ElseIf chain matches the menu UID and
' runs exactly one loader. Many branches first clear the shared Actualizo flag and set the shared
' Tipo code. Some loaders only run if Verifica_Configuracion passes, the license passes, or the
' OJDT field "Libro" exists. Three branches edit the "mtx" matrix of an already open form
' directly, and any UID the chain does not match sets sw_resp to 1.
Partial Public Class Eventos

    Private Sub SBO_Application_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles App.MenuEvent


        Dim sServer As String
        Dim sDatabase As String
        Dim cMenu As String
        Dim cCampo As Integer = -1
        Dim oMenuItem As SAPbouiCOM.MenuItem

        ' The server and database names are read from the company connection on every menu event,
        ' before any UID is checked.
        sServer = App.Company.ServerName
        sDatabase = App.Company.DatabaseName

        ' BubbleEvent can only stop SAP's own processing during the before-action pass, so
        ' blocking menu entries is done here and not in the dispatch chain below.
        If pVal.BeforeAction = True Then
            Select Case pVal.MenuUID
                ' MenuUID is a string. The range is meant to catch UIDs 51201 through 51299, and
                ' for those the caption decides the outcome rather than the UID.
                Case "51201" To 51299
                    cMenu = App.Menus.Item(pVal.MenuUID).String
                    ' The test uses the first five characters of the caption. A caption starting
                    ' "ZCLA1 ..." yields "ZCLA1", which matches, so BubbleEvent is set False and
                    ' SAP does not open that entry. A caption shorter than five characters is
                    ' compared whole and matches none of the prefixes.
                    Select Case Mid(cMenu, 1, 5)
                        Case "ZOIDC", "ZCLA1", "ZCON1", "ZHON1", "ZTAX1", "ZIPC1", "ZWHS1", "ZSCH1", "ZNUL1", "ZLIB1", "ZFOL1", "ZFAC1", "ZCIN1"
                            BubbleEvent = False
                    End Select
            End Select
        End If

        ' Every branch of this chain requires BeforeAction to be False, and only the first branch
        ' whose UID matches runs. A before-action event therefore always ends in the final Else.
        If pVal.MenuUID = "FrmConfig" And pVal.BeforeAction = False Then
            Carga_Configuracion()
        ElseIf pVal.MenuUID = "frmAcercade" And pVal.BeforeAction = False Then
            Abrir_Acercade()
        ElseIf pVal.MenuUID = "frmsplash" And pVal.BeforeAction = False Then
            Carga_Splash()
        ElseIf pVal.MenuUID = "frmtaxmnt" And pVal.BeforeAction = False Then
            ' The loader runs only when Verifica_Configuracion returns True. Otherwise nothing is
            ' opened by this branch.
            If Verifica_Configuracion() = True Then
                Carga_Asig_Impuestos()
            End If
        ElseIf pVal.MenuUID = "frmbodmnt" And pVal.BeforeAction = False Then
            Carga_Bodegas()
        ElseIf pVal.MenuUID = "frmfolmnt" And pVal.BeforeAction = False Then
            If Verifica_Configuracion() = True Then
                Carga_Folios()
            End If
        ElseIf pVal.MenuUID = "frmclamnt" And pVal.BeforeAction = False Then
            Carga_Clasificacion()
        ElseIf pVal.MenuUID = "frmdsfmnt" And pVal.BeforeAction = False Then
            If Verifica_Configuracion() = True Then
                Carga_Sin_Folios()
            End If
        ElseIf pVal.MenuUID = "frmnulmnt" And pVal.BeforeAction = False Then
            Carga_Nulos()
        ElseIf pVal.MenuUID = "frmIPCmnt" And pVal.BeforeAction = False Then  'Indices de precios al consumidor frmIPCmnt
            ' Crear and Actualizo are cleared before Carga_IPC runs, so the IPC screen starts with
            ' both shared flags False.
            Crear = False
            Actualizo = False
            Carga_IPC()
            ' Relies on Carga_IPC having opened a form with UID "frmIPCmnt". Forms.Item throws if
            ' it is not open, and then nothing more is done.
            Try
                Dim oForm As SAPbouiCOM.Form = App.Forms.Item("frmIPCmnt")
                Dim opcion As SAPbouiCOM.Item = oForm.Items.Item("txtano")
                ' A regular click on "txtano" makes the year field the active item once the form
                ' is shown.
                opcion.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            Catch
            End Try
        ElseIf pVal.MenuUID = "frmlibCOM" And pVal.BeforeAction = False Then 'Libro de Compras y Ventas 
            ' Tipo is given the same code that is passed to Carga_Libro. The shared value is set
            ' even when the configuration check then stops the loader.
            Actualizo = False
            Tipo = "COM"
            If Verifica_Configuracion() = True Then
                Carga_Libro("COM")
            End If
        ElseIf pVal.MenuUID = "frmlibF29" And pVal.BeforeAction = False Then 'Saldos F29 
            Actualizo = False
            Tipo = "F29"
            If Verifica_Configuracion() = True Then
                Carga_Libro("F29")
            End If
        ElseIf pVal.MenuUID = "frmlibHON" And pVal.BeforeAction = False Then 'Honorarios 
            Actualizo = False
            Tipo = "HON"
            If Verifica_Configuracion() = True Then
                Carga_Libro("HON")
            End If
        ElseIf pVal.MenuUID = "frmlibH62" And pVal.BeforeAction = False Then 'Honorarios 
            Actualizo = False
            Tipo = "H62"
            If Verifica_Configuracion() = True Then
                Carga_Libro("H62")
            End If
        ElseIf pVal.MenuUID = "frmlibVTA" And pVal.BeforeAction = False Then 'Imprime Libro De Ventas
            Actualizo = False
            Tipo = "VTA"
            If Verifica_Configuracion() = True Then
                Carga_Libro("VTA")
            End If
        ElseIf pVal.MenuUID = "frmlibBOL" And pVal.BeforeAction = False Then 'Libro de Boletas
            Actualizo = False
            Tipo = "BOL"
            If Verifica_Configuracion() = True Then
                Carga_Libro("BOL")
            End If
        ElseIf pVal.MenuUID = "frmlibDIA" And pVal.BeforeAction = False Then 'Libro diario 
            ' The daily journal book checks the license instead of Verifica_Configuracion. On
            ' failure it sets BubbleEvent False and leaves the Sub.
            If VerificaLicenciaOK() = False Then
                App.MessageBox("Verifique su Licencia")
                BubbleEvent = False
                Exit Sub
            Else
                ' A return of -1 is treated as the "Libro" field missing from the journal entry
                ' header table OJDT. In that case the user is told to run the table creation step
                ' and no form is loaded.
                cCampo = OBJSCORE.Verifica_Existe_Campo("OJDT", "Libro")
                If cCampo = -1 Then
                    App.MessageBox("Campo 'Libro' para IFRS no Existe En Encabezado Comprobantes. " & vbNewLine & "Ejecute 'Crear y Verificar Tablas'")
                Else
                    Actualizo = False
                    Tipo = "DIA"
                    Carga_Libro("DIA")
                End If
            End If

        ElseIf pVal.MenuUID = "frmlibNUL" And pVal.BeforeAction = False Then 'Libro de Documentos nulos 
            ' The void-documents book opens with no configuration, license or field check.
            Actualizo = False
            Tipo = "NUL"
            Carga_Libro("NUL")
        ElseIf pVal.MenuUID = "frmlibBA8" And pVal.BeforeAction = False Then 'Balance 8 Columnas
            ' If the license fails, BA8 exits without touching BubbleEvent, unlike the daily
            ' journal branch.
            If VerificaLicenciaOK() = False Then
                App.MessageBox("Verifique su Licencia")
                Exit Sub
            Else
                cCampo = OBJSCORE.Verifica_Existe_Campo("OJDT", "Libro")
                ' Verifica_Configuracion_LIBROS runs before the field test and its result is not
                ' used. gral_Diario then selects Carga_Balance_Tipo for "Y" and Carga_Balance for
                ' any other value.
                Verifica_Configuracion_LIBROS()
                If cCampo = -1 Then
                    App.MessageBox("Campo 'Libro' para IFRS no Existe En Encabezado Comprobantes. " & vbNewLine & "Ejecute 'Crear y Verificar Tablas'")
                Else
                    Actualizo = False
                    Tipo = "BA8"
                    If gral_Diario = "Y" Then
                        Carga_Balance_Tipo("BA8")
                    Else
                        Carga_Balance("BA8")
                    End If

                End If
            End If

        ElseIf pVal.MenuUID = "frmlibBA4" And pVal.BeforeAction = False Then 'Balance de Apertura
            ' BA4 follows the BA8 flow, with the code "BA4" passed to the same two balance
            ' loaders.
            If VerificaLicenciaOK() = False Then
                App.MessageBox("Verifique su Licencia")
            Else
                cCampo = OBJSCORE.Verifica_Existe_Campo("OJDT", "Libro")
                Verifica_Configuracion_LIBROS()
                If cCampo = -1 Then
                    App.MessageBox("Campo 'Libro' para IFRS no Existe En Encabezado Comprobantes. " & vbNewLine & "Ejecute 'Crear y Verificar Tablas'")
                Else
                    Actualizo = False
                    Tipo = "BA4"
                    If gral_Diario = "Y" Then
                        Carga_Balance_Tipo("BA4")
                    Else
                        Carga_Balance("BA4")
                    End If

                End If
            End If

        ElseIf pVal.MenuUID = "frmlibVXB" And pVal.BeforeAction = False Then 'Ventas por Bodega
            ' The VXB and BXB branches share Carga_por_Bodega and differ only in the code they
            ' pass.
            Actualizo = False
            Tipo = "VXB"
            If Verifica_Configuracion() = True Then
                Carga_por_Bodega("VXB")
            End If

        ElseIf pVal.MenuUID = "frmlibBXB" And pVal.BeforeAction = False Then 'Balance por Bodega
            Actualizo = False
            Tipo = "BXB"
            If Verifica_Configuracion() = True Then
                Carga_por_Bodega("BXB")
            End If

        ElseIf pVal.MenuUID = "frmlibMAY" And pVal.BeforeAction = False Then 'Libro Mayor
            ' The general ledger requires both a valid license and the OJDT "Libro" field before
            ' Carga_Mayor runs.
            If VerificaLicenciaOK() = False Then
                App.MessageBox("Verifique su Licencia")
            Else
                cCampo = OBJSCORE.Verifica_Existe_Campo("OJDT", "Libro")
                If cCampo = -1 Then
                    App.MessageBox("Campo 'Libro' para IFRS no Existe En Encabezado Comprobantes. " & vbNewLine & "Ejecute 'Crear y Verificar Tablas'")
                Else
                    Actualizo = False
                    Tipo = "MAY"
                    Carga_Mayor("MAY")
                End If
            End If

        ElseIf pVal.MenuUID = "frmlibKAR" And pVal.BeforeAction = False Then 'Kardex de Existencias
            ' The Kardex, 3323 and FOL screens load with no configuration or license check.
            Actualizo = False
            Tipo = "KAR"
            Carga_Kardex("KAR")

        ElseIf pVal.MenuUID = "frmlib3323" And pVal.BeforeAction = False Then 'Archivo de Facturas de Activo Fijo
            Actualizo = False
            Tipo = "3323"
            Carga_F3323("3323")

        ElseIf pVal.MenuUID = "frmlibfol" And pVal.BeforeAction = False Then 'Foleador
            Actualizo = False
            Tipo = "FOL"
            Carga_Foleador("FOL")

        ElseIf pVal.MenuUID = "frmlibcer" And pVal.BeforeAction = False Then 'Certificados
            Actualizo = False
            Tipo = "CER"
            If Verifica_Configuracion() = True Then
                Carga_Certificado("CER")
            End If

        ElseIf pVal.MenuUID = "frmlibcon" And pVal.BeforeAction = False Then 'Consolidador C00 C01
            Actualizo = False
            Tipo = "CON"
            If Verifica_Configuracion() = True Then
                Carga_Consolidado("CON")
            End If

        ElseIf pVal.MenuUID = "frmauxCXC" And pVal.BeforeAction = False Then 'Auxiliar por Cuentas por cobrar Aplicadas
            ' Five UIDs share Carga_AuxiliarC and are told apart only by the code they pass: CXC,
            ' CXR, PXC, PXR or MXC. Each is gated by the license alone.
            If VerificaLicenciaOK() = False Then
                App.MessageBox("Verifique su Licencia")
            Else
                Actualizo = False
                Tipo = "CXC"
                Carga_AuxiliarC("CXC")
            End If

        ElseIf pVal.MenuUID = "frmauxCXR" And pVal.BeforeAction = False Then 'Auxiliar por Cuentas por cobrar Realizadas
            If VerificaLicenciaOK() = False Then
                App.MessageBox("Verifique su Licencia")
            Else
                Actualizo = False
                Tipo = "CXR"
                Carga_AuxiliarC("CXR")
            End If

        ElseIf pVal.MenuUID = "frmauxPXC" And pVal.BeforeAction = False Then 'Auxiliar por Cuentas por cobrar 
            If VerificaLicenciaOK() = False Then
                App.MessageBox("Verifique su Licencia")
            Else
                Actualizo = False
                Tipo = "PXC"
                Carga_AuxiliarC("PXC")
            End If

        ElseIf pVal.MenuUID = "frmauxPXR" And pVal.BeforeAction = False Then 'Auxiliar por Cuentas por cobrar
            If VerificaLicenciaOK() = False Then
                App.MessageBox("Verifique su Licencia")
            Else
                Actualizo = False
                Tipo = "PXR"
                Carga_AuxiliarC("PXR")
            End If

        ElseIf pVal.MenuUID = "frmauxMXC" And pVal.BeforeAction = False Then 'Auxiliar por Cuentas por cobrar
            If VerificaLicenciaOK() = False Then
                App.MessageBox("Verifique su Licencia")
            Else
                Actualizo = False
                Tipo = "MXC"
                Carga_AuxiliarC("MXC")
            End If

        ElseIf pVal.MenuUID = "frmlibCLB" And pVal.BeforeAction = False Then 'Carga Libro Contable
            ' CLB checks the "Libro" field but not the license. Tipo and Actualizo change before
            ' that check, so they are updated even when the form is not loaded.
            Actualizo = False
            Tipo = "CLB"
            cCampo = OBJSCORE.Verifica_Existe_Campo("OJDT", "Libro")
            If cCampo = -1 Then
                App.MessageBox("Campo 'Libro' para IFRS no Existe En Encabezado Comprobantes. " & vbNewLine & "Ejecute 'Crear y Verificar Tablas'")
            Else
                Carga_Carga_LIB("CLB")
            End If

        ElseIf pVal.MenuUID = "frmlibmnt" And pVal.BeforeAction = False Then 'Mantencion Tabla Libros
            Actualizo = False
            Tipo = "MLB"
            Carga_Mantencion_LIB("MLB")

        ElseIf pVal.MenuUID = "frmlibPRT" And pVal.BeforeAction = False Then 'Imprime Libro contable
            Actualizo = False
            Tipo = "LIBI"
            Carga_Impresion_LIB("LIBI")

        ElseIf pVal.MenuUID = "frmchkprev" And pVal.BeforeAction = False Then 'Verificacion Previa al proceso
            ' The pre-process validation screen leaves Tipo and Actualizo as they were.
            Carga_Validaciones_previas_al_proceso()

        ElseIf pVal.MenuUID = "frmfacmnt" And pVal.BeforeAction = False Then 'Mantencion factores
            Actualizo = False
            Tipo = "FAC"
            Carga_Mantencion_Factores()

        ElseIf pVal.MenuUID = "frmlstfac" And pVal.BeforeAction = False Then 'Informe de factores ipc
            Actualizo = False
            Tipo = "CFC"
            Carga_Informe_Factores_ipc("CFC")

        ElseIf pVal.MenuUID = "frmcarpro" And pVal.BeforeAction = False Then 'Carga Productos
            ' The product load, correction, report and cost-update screens all set Tipo to "COR".
            ' Tipo alone therefore does not identify which of these screens was opened.
            Actualizo = False
            Tipo = "COR"
            Carga_pantalla_cargaprod(Tipo)

        ElseIf pVal.MenuUID = "frmcormp" And pVal.BeforeAction = False Then 'Corrige Materia Prima
            Actualizo = False
            Tipo = "COR"
            Carga_pantalla_corrigeMp(Tipo)

        ElseIf pVal.MenuUID = "frmcorpt" And pVal.BeforeAction = False Then 'Corrige Producto Terminado
            Actualizo = False
            Tipo = "COR"
            Carga_pantalla_corrigePt(Tipo)

        ElseIf pVal.MenuUID = "frmmntcor" And pVal.BeforeAction = False Then 'Corrige Produccion
            ' frmmntcor also resets Crear, records its UID in form_actual and clears sw_frmmntcor
            ' before it is loaded.
            Crear = False
            Actualizo = False
            form_actual = "frmmntcor"
            Tipo = "COR"
            sw_frmmntcor = False
            Carga_frmmntcor(Tipo)

        ElseIf pVal.MenuUID = "frmlstcor" And pVal.BeforeAction = False Then ' Informe Correccion Monetaria
            Actualizo = False
            Tipo = "COR"
            Carga_Impresion_Correc_monetaria("COR")

        ElseIf pVal.MenuUID = "frmactcor" And pVal.BeforeAction = False Then ' Actualiza los Costos
            Actualizo = False
            Tipo = "COR"
            Carga_frmactcor("COR")

        ElseIf pVal.MenuUID = "frmlstcom" And pVal.BeforeAction = False Then ' Informe Analisis de Compras
            Actualizo = False
            Tipo = "COR"
            Carga_Impresion_Analisis_compra("COR")

        ElseIf pVal.MenuUID = "frmlstord" And pVal.BeforeAction = False Then ' Informe Ordenes Produccion
            Actualizo = False
            Tipo = "COR"
            Carga_Impresion_Ordenes_Produccion("COR")

        ElseIf pVal.MenuUID = "frmcorcta" And pVal.BeforeAction = False Then 'Corrige Cuentas
            Actualizo = False
            Tipo = "CORCTA"
            ' This loader receives the form UID "frmcorcta" instead of the Tipo value "CORCTA".
            Carga_pantalla_frmcorcta("frmcorcta")

        ElseIf pVal.MenuUID = "frmlstcbe" And pVal.BeforeAction = False Then ' Informe Correccion Costo Bienes Exportados
            Actualizo = False
            Tipo = "CBE"
            Carga_frmlstcbe("CBE")

        ElseIf pVal.MenuUID = "frmuser" And pVal.BeforeAction = False Then 'Verificacion del Usuario de Correo
            Actualizo = False
            ' VerificaUsuario is called with no configuration or license gate. Only Actualizo is
            ' reset.
            VerificaUsuario()

        ElseIf pVal.MenuUID = "EliminaLine" And pVal.BeforeAction = False Then 'Eliminar Fila ListaSII grilla a
            ' EliminaLine delegates the row removal to EliminaFila, while DelLine below removes
            ' the row inline.
            EliminaFila()
        ElseIf pVal.MenuUID = "SBOFrmAsigSII" And pVal.BeforeAction = False Then 'Asignacion de cuentas para el proceso SII Formulario
            CreaFormSBOFrmAsigSII()


        ElseIf pVal.MenuUID = "DelLine" And pVal.BeforeAction = False Then 'Eliminar Fila ListaSII grilla a
            ' DelLine removes the first selected row of the "mtx" matrix on the open SBOFrmAsigSII
            ' form.
            Dim j As Integer = 0
            Try
                Dim oForm3 As SAPbouiCOM.Form = App.Forms.Item("SBOFrmAsigSII")
                Dim oMatrix As SAPbouiCOM.Matrix = oForm3.Items.Item("mtx").Specific
                Dim btnGra As SAPbouiCOM.Button = oForm3.Items.Item("btnAct").Specific

                ' RowCount is read once, but the loop leaves right after the first deletion, so
                ' the shrinking count is never reached. With rows 1 to 5 and rows 2 and 4
                ' selected, only row 2 is deleted per click.
                Dim total = oMatrix.RowCount
                For j = 1 To total Step 1
                    ' GetLineData loads row j into the matrix's data sources before the selection
                    ' is tested.
                    oMatrix.GetLineData(j)
                    If oMatrix.IsRowSelected(j) Then
                        oMatrix.DeleteRow(j)
                        ' The "btnAct" caption changes to "Actualizar" only when a row was
                        ' actually deleted.
                        btnGra.Caption = "Actualizar"
                        Exit For
                    End If
                Next j

            Catch ex As Exception
                ' Any failure is shown to the user as the full exception text, such as the form
                ' not being open or an item UID not being found.
                App.MessageBox(ex.ToString)
            End Try

        ElseIf pVal.MenuUID = "frmmnt3327" And pVal.BeforeAction = False Then 'Mantencion de Cuentas Contables del Codigo de Linea 3327 
            CreaFormSBO_frmmnt3327()
        ElseIf pVal.MenuUID = "frmmnt3328" And pVal.BeforeAction = False Then 'Mantencion de Cuentas Contables del Codigo de Linea 3328 
            CreaFormSBO_frmmnt3328()
        ElseIf (pVal.MenuUID = "DelLineLL" Or pVal.MenuUID = "DelLineLL2") And pVal.BeforeAction = False Then 'Eliminar Fila Cuenta Contable
            Dim j As Integer = 0
            Try
                ' DelLineLL is the entry of frmmnt3327, DelLineLL2 the one of frmmnt3328.
                Dim oForm As SAPbouiCOM.Form = App.Forms.Item(If(pVal.MenuUID = "DelLineLL2", "frmmnt3328", "frmmnt3327"))
                Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("mtx").Specific

                Dim total = oMatrix.RowCount
                For j = 1 To total Step 1
                    oMatrix.GetLineData(j)
                    If oMatrix.IsRowSelected(j) Then
                        ' The first selected row is removed and the loop ends. Unlike DelLine, no
                        ' button caption is changed.
                        oMatrix.DeleteRow(j)
                        Exit For
                    End If
                Next j

            Catch ex As Exception
                App.MessageBox(ex.ToString)
            End Try

        ElseIf (pVal.MenuUID = "AddLineLL" Or pVal.MenuUID = "AddLineLL2") And pVal.BeforeAction = False Then 'agregar Fila Cuenta Contable
            Dim j As Integer = 0
            Try
                ' AddLineLL is the entry of frmmnt3327, AddLineLL2 the one of frmmnt3328.
                Dim oForm As SAPbouiCOM.Form = App.Forms.Item(If(pVal.MenuUID = "AddLineLL2", "frmmnt3328", "frmmnt3327"))
                Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("mtx").Specific

                Dim total = oMatrix.RowCount
                For j = 1 To total Step 1
                    oMatrix.GetLineData(j)
                    If oMatrix.IsRowSelected(j) Then
                        ' AddRow(1, j) adds one row, placed using the selected row's index j. If
                        ' no row is selected, or the matrix is empty, the loop finds nothing and
                        ' no row is added.
                        oMatrix.AddRow(1, j)
                        Exit For
                    End If
                Next j

            Catch ex As Exception
                App.MessageBox(ex.ToString)
            End Try
        Else
            ' sw_resp becomes 1 for every event this chain does not match. That includes every
            ' before-action event, even one cancelled in the first block.
            sw_resp = 1
        End If
    End Sub

End Class
