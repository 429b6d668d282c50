' Handles a form event that builds purchase and sales ledger CSV files for the 3327/3328 report
' type, using a date range and tax codes chosen on the form. The single method reads the form
' controls and rejects missing selections with a message box. It then checks that the ledger views
' for the chosen currency expose a TOTAL column, and runs the purchase and sales queries through
' OBJSCORE while a separate status thread runs. Class-level state carries data between steps:
' sTipoMoneda holds the currency choice, bProcessADOActive and threadADO_FormUID drive the status
' thread, and sMsgCompras and sMsgVentas feed the final message. Files are written only when the
' generate checkbox is ticked and at least one query returned rows.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Data.SqlDbType




Partial Public Class Eventos

#Region "Definiciones"

#End Region

#Region "3227/3328"
    ''' <summary>
    ''' Every exit path yields 0, whether through Return 0, Exit Function or the end of the body, so
    ''' callers learn the outcome only from the message boxes. ltipo must equal "33273328" for any
    ''' query to run. Any other value leaves both tables empty and ends in the "Nada en el rango
    ''' especificado" message.
    ''' </summary>
    Private Function Genera_F3327F3328(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim lcod_sucursal As String
        Dim lhasta As String
        Dim ldesde As String
        Dim vcc As Boolean
        Dim oForm As SAPbouiCOM.Form
        Dim odesde As SAPbouiCOM.EditText
        Dim ohasta As SAPbouiCOM.EditText
        Dim vdesde As String
        Dim vhasta As String
        Dim mes_y_ano As String
        Dim fechaString As String
        Dim codigo_iva_debito As String
        Dim codigo_iva_credito As String
        Dim codigo_retencion_debito As String
        Dim codigo_retencion_credito As String
        Dim codigo_impuesto_exe As String
        Dim ometodo As SAPbouiCOM.ComboBox
        Dim tipo_fecha As String
        Dim cedula As String
        Dim cmbivac As SAPbouiCOM.ComboBox
        Dim cmbrivac As SAPbouiCOM.ComboBox
        Dim cmbivad As SAPbouiCOM.ComboBox
        Dim cmbrivad As SAPbouiCOM.ComboBox
        Dim fecha_desde As String
        Dim fecha_hasta As String
        Dim fecha_inicial_periodo As String
        Dim fecha_final_periodo As String
        Dim vconvalor As SAPbouiCOM.CheckBox
        Dim cmbtipo As SAPbouiCOM.ComboBox
        Dim cmbmoneda As SAPbouiCOM.ComboBox
        Dim dt_campos As New System.Data.DataTable
        Dim lIndicadorNulo As String
        Dim vec_impuesto_debito As String
        Dim vec_impuesto_credito As String
        Dim valor_columna_haba As String
        Dim dt_ventas3328 As New System.Data.DataTable
        Dim dt_compras3327 As New System.Data.DataTable
        Dim NombreColumnas As String

#Region "Obtiene Parametros"
        ' All controls are read from the form that raised the event, located through pVal.FormUID.
        oForm = App.Forms.Item(pVal.FormUID)
        odesde = oForm.Items.Item("txtdesde").Specific
        ohasta = oForm.Items.Item("txthasta").Specific
        vdesde = odesde.String
        vhasta = ohasta.String
        Dim lfecha As Date
        ' mes_y_ano is set only when an end date exists. The empty-range check below returns
        ' before the file names use it. The date is read from the stored year-month-day value.
        If Trim(vhasta) <> "" Then
            lfecha = Date.ParseExact(ohasta.Value, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
            mes_y_ano = Microsoft.VisualBasic.Strings.Format(lfecha, "MMMMM_yyyy")
        End If

        ometodo = oForm.Items.Item("cmbpor").Specific
        vconvalor = oForm.Items.Item("chkgenera").Specific
        vcc = vconvalor.Checked
        cmbivad = oForm.Items.Item("ivad").Specific
        cmbrivad = oForm.Items.Item("rivad").Specific
        cmbivac = oForm.Items.Item("ivac").Specific
        cmbrivac = oForm.Items.Item("rivac").Specific
#End Region


#Region "valida que no existan campos sin informacion y crea instancias para las consultas"
        ' Checks run in a fixed order and stop at the first gap, so the user sees one message per
        ' attempt. The date range is checked before any combo box.
        If Trim(vdesde) = "" Or Trim(vhasta) = "" Then
            Call App.MessageBox("Debe Seleccionar rango de Fecha")
            Return 0
        End If

        If cmbivad.Selected Is Nothing Then
            Call App.MessageBox("Debe Seleccionar Impuesto Débito")
            Return 0
        End If

        If cmbivac.Selected Is Nothing Then
            Call App.MessageBox("Debe Seleccionar Impuesto Crédito")
            Return 0
        End If

        If cmbrivad.Selected Is Nothing Then
            Call App.MessageBox("Debe Seleccionar Retencion Débito")
            Return 0
        End If

        If cmbrivac.Selected Is Nothing Then
            Call App.MessageBox("Debe Seleccionar Retención Crédito")
            Return 0
        End If

        If ometodo.Selected Is Nothing Then
            Call App.MessageBox("Debe Seleccionar Tipo de Fecha")
            Return 0
        End If


        cmbmoneda = oForm.Items.Item("cmbmoneda").Specific
        If cmbmoneda.Selected Is Nothing Then
            Call App.MessageBox("Debe Seleccionar Tipo de moneda (local o sistema)")
            Return 0
        End If

        ' sTipoMoneda is a class field rather than a local, so the chosen currency stays set after
        ' this method returns. "1" selects the LIBRO_* views and the plain queries, and "2"
        ' selects the _SY views and the _SY queries.
        sTipoMoneda = cmbmoneda.Selected.Value
        tipo_fecha = ometodo.Selected.Value

        codigo_iva_debito = cmbivad.Selected.Value
        codigo_retencion_debito = cmbrivad.Selected.Value

        ' The credit VAT code comes from ivac, and the value passed on as the exempt code comes
        ' from rivac, the credit retention combo.
        vec_impuesto_credito = cmbivac.Selected.Value.ToString
        codigo_impuesto_exe = cmbrivac.Selected.Value.ToString

        ' A blank debit VAT value ends the function, because the combo can be selected yet hold an
        ' empty value.
        If Trim(codigo_iva_debito) = "" Then
            Call App.MessageBox("Debe Asignar IVA Débito")
            Exit Function
        End If

        ' The literal "No" in a retention combo means no retention code. It becomes an empty
        ' string, which is then passed trimmed to the queries.
        If Trim(codigo_retencion_debito) = "No" Then
            codigo_retencion_debito = ""
        End If

        If Trim(codigo_impuesto_exe) = "No" Then
            codigo_impuesto_exe = ""
        End If

        If Trim(vec_impuesto_credito) = "" Then
            Call App.MessageBox("Debe Asignar IVA Crédito")
            Exit Function
        End If

        ' The file type combo is required only when the generate checkbox is ticked. Without the
        ' checkbox, the queries still run but no file is produced.
        If vcc = True Then
            cmbtipo = oForm.Items.Item("cmbtipo").Specific
            If cmbtipo.Selected Is Nothing Then
                Call App.MessageBox("Debe Seleccionar Tipo de Archivo")
                Return 0
            End If
        End If


        ' The displayed date strings are converted by OBJSCORE.Getfecha. The converted values go
        ' to the queries, while the raw vhasta string is later handed to the file writers.
        fecha_desde = OBJSCORE.Getfecha(vdesde)
        fecha_hasta = OBJSCORE.Getfecha(vhasta)

#Region "Validaciones y obtencion de nombre de columnas de combar"
        Select Case ltipo
            Case "33273328"

                NombreColumnas = ""

                ' The column filter is written in the dialect of the database engine: SQL takes
                ' the bare column name and HANA a double-quoted identifier. Any other
                ' Generales.Motor value leaves the filter empty.
                Select Case Generales.Motor
                    Case "SQL"
                        NombreColumnas = "COLUMN_NAME = 'TOTAL'"

                    Case "HANA"
                        NombreColumnas = """COLUMN_NAME"" = 'TOTAL'"

                End Select

                ' A view counts as complete when the filter finds a TOTAL column, and zero rows
                ' stops the run. If sTipoMoneda is neither "1" nor "2", both checks and both
                ' queries are skipped, and the run ends with the empty-range message.
                If sTipoMoneda = "1" Then
                    dt_campos = OBJSCORE.GetCamposTabla("LIBRO_VENTAS", NombreColumnas)
                    If dt_campos.Rows.Count = 0 Then
                        Call App.MessageBox("Vista (LIBRO_VENTAS) está Incompleta." & vbCrLf & "Ejecute Asignar Códigos de Impuestos. Verifique ...")
                        Exit Function
                    End If

                    ' dt_campos is reused for every lookup, so it is cleared after each check.
                    dt_campos.Clear()

                ElseIf sTipoMoneda = "2" Then
                    dt_campos = OBJSCORE.GetCamposTabla("LIBRO_VENTAS_SY", NombreColumnas)
                    If dt_campos.Rows.Count = 0 Then
                        Call App.MessageBox("Vista (LIBRO_VENTAS_SY) está Incompleta." & vbCrLf & "Ejecute Asignar Códigos de Impuestos. Verifique ...")
                        Exit Function
                    End If

                    dt_campos.Clear()

                End If

                If sTipoMoneda = "1" Then
                    dt_campos = OBJSCORE.GetCamposTabla("LIBRO_COMPRAS", NombreColumnas)
                    If dt_campos.Rows.Count = 0 Then
                        Call App.MessageBox("Vista (Libro_Compras) está Incompleta." & vbCrLf & "Ejecute Asignar Códigos de Impuestos. Verifique ...")
                        Exit Function
                    End If

                    dt_campos.Clear()

                ElseIf sTipoMoneda = "2" Then
                    dt_campos = OBJSCORE.GetCamposTabla("LIBRO_COMPRAS_SY", NombreColumnas)
                    If dt_campos.Rows.Count = 0 Then
                        Call App.MessageBox("Vista (Libro_Compras_SY) está Incompleta." & vbCrLf & "Ejecute Asignar Códigos de Impuestos. Verifique ...")
                        Exit Function
                    End If

                    dt_campos.Clear()

                End If

                dt_campos.Clear()
                ' The null indicator is passed only to the sales file writer. It is checked here,
                ' so a missing setting stops the run before any query starts.
                lIndicadorNulo = OBJSCORE.GetINdicadorNulo()
                If lIndicadorNulo = "" Then
                    Call App.MessageBox("Falta indicar indicador nulo, opcion configuracion libros legales...")
                    Exit Function
                End If

#End Region

#Region "Ensaya proceso Compras y Ventas"
                If sTipoMoneda = "1" Then
                    Try

                        ' The status thread state is set before the thread starts.
                        ' bProcessADOActive is raised first and lowered once both queries return,
                        ' and the thread runs in a single-threaded apartment.
                        threadADO_FormUID = "frmlib3323"

                        bProcessADOActive = True
                        ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                        ProcessADOThread.SetApartmentState(System.Threading.ApartmentState.STA)
                        ProcessADOThread.Start()

                        ' Both queries take the same arguments in the same order: the four trimmed
                        ' tax codes, the date type, the converted range, an empty string, and the
                        ' end date again as the last argument.
                        dt_compras3327 = OBJSCORE.GetCompras3327(Trim(codigo_iva_debito), Trim(codigo_retencion_debito), Trim(vec_impuesto_credito), Trim(codigo_impuesto_exe), tipo_fecha, fecha_desde, fecha_hasta, "", fecha_hasta)
                        dt_ventas3328 = OBJSCORE.GetVentas3328(Trim(codigo_iva_debito), Trim(codigo_retencion_debito), Trim(vec_impuesto_credito), Trim(codigo_impuesto_exe), tipo_fecha, fecha_desde, fecha_hasta, "", fecha_hasta)

                        bProcessADOActive = False

                        Try
                            ' Any exception from Abort is swallowed here, so the outer handler
                            ' does not report it as a query failure.
                            ProcessADOThread.Abort()
                        Catch ex As Exception
                        End Try

                    Catch ex As Exception
                        ' On a query error the status thread is not aborted. The error is shown
                        ' and the function ends without the row check.
                        bProcessADOActive = False
                        Call App.MessageBox(ex.Message)
                        Exit Function
                    End Try

                ElseIf sTipoMoneda = "2" Then

                    Try

                        threadADO_FormUID = "frmlib3323"

                        bProcessADOActive = True
                        ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                        ProcessADOThread.SetApartmentState(System.Threading.ApartmentState.STA)
                        ProcessADOThread.Start()

                        ' Follows the same flow as the currency "1" branch, but calls the _SY
                        ' query variants.
                        dt_compras3327 = OBJSCORE.GetCompras3327_SY(Trim(codigo_iva_debito), Trim(codigo_retencion_debito), Trim(vec_impuesto_credito), Trim(codigo_impuesto_exe), tipo_fecha, fecha_desde, fecha_hasta, "", fecha_hasta)
                        dt_ventas3328 = OBJSCORE.GetVentas3328_SY(Trim(codigo_iva_debito), Trim(codigo_retencion_debito), Trim(vec_impuesto_credito), Trim(codigo_impuesto_exe), tipo_fecha, fecha_desde, fecha_hasta, "", fecha_hasta)

                        bProcessADOActive = False

                        Try
                            ProcessADOThread.Abort()
                        Catch ex As Exception
                        End Try

                    Catch ex As Exception
                        bProcessADOActive = False
                        Call App.MessageBox(ex.Message)
                        Exit Function
                    End Try


                End If

#End Region

        End Select

#End Region


        ' Files are attempted when either table has rows. An empty purchase table with a non-empty
        ' sales table still reaches both writers.
        If dt_compras3327.Rows.Count <> 0 Or dt_ventas3328.Rows.Count <> 0 Then
            Select Case UCase(ltipo)

                Case "33273328"


                    Dim ok_compras3327 As Boolean = False
                    Dim ok_ventas3328 As Boolean = False

                    ' With the generate checkbox cleared, nothing is written and no message is
                    ' shown, even when rows were found.
                    If vcc = True Then
                        Dim iva_exe As String
                        iva_exe = ""

                        ' The exempt VAT setting is read only at this point, after the queries, so
                        ' a missing setting is reported only when there is data to write.
                        iva_exe = OBJSCORE.GetIva_Exe()
                        If iva_exe = "" Then
                            Call App.MessageBox("Falta indicar iva exe opcion configuracion libros legales...")
                            Exit Function
                        End If

                        ' The file names take the month-year suffix built from the end date, for
                        ' example LibroCompras3327_ followed by that suffix and .csv. Unlike the
                        ' purchase writer, the sales writer also receives the null indicator.
                        ok_compras3327 = CrearArchivoCompras3327(iva_exe, codigo_iva_debito, codigo_iva_credito, codigo_retencion_credito, vec_impuesto_debito, vhasta, fechaString, lcod_sucursal, cedula, dt_compras3327, "LibroCompras3327_" & mes_y_ano & ".csv")
                        ok_ventas3328 = CrearArchivoVentas3328(iva_exe, lIndicadorNulo, codigo_iva_debito, codigo_iva_credito, codigo_retencion_credito, vec_impuesto_debito, vhasta, fechaString, lcod_sucursal, cedula, dt_ventas3328, "LibroVentas3328_" & mes_y_ano & ".csv")

                        ' A message appears only when both writers fail or both succeed. When
                        ' exactly one succeeds, the function ends without one.
                        If ok_compras3327 = False And ok_ventas3328 = False Then
                            Call App.MessageBox("Error: No se genero archivos compras y ventas ")
                            Exit Function

                        ElseIf ok_compras3327 = True And ok_ventas3328 = True Then
                            Call App.MessageBox("Informacion: se generaron los siguientes archivos" & vbCrLf & " - " & sMsgCompras & vbCrLf & " - " & sMsgVentas)
                            Exit Function

                        End If
                    End If
            End Select
        Else
            Call App.MessageBox("Nada en el rango especificado")
        End If
    End Function

#End Region

End Class
