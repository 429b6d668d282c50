' Builds the annual purchases-and-sales summary (Form 3323) for a date range entered on an SAP
' Business One form and opens it as a report. Imprime_F3323 reads and validates the dates and the
' four tax-code combos. When file generation is checked, it also validates the file type, company
' data and declaration fields. It checks that the LIBRO_VENTAS and LIBRO_COMPRAS views expose a
' TOTAL column, then asks OBJSCORE for the summary table, choosing the query by file type and the
' F3323_Nuevo_proced flag. If rows come back, it can write a text file through one of three
' writers, saves purchase VAT figures for type 4, and hands titles and flags to a Report.
#Region "Imports"

Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Runtime.InteropServices.Marshal


#End Region


Partial Public Class Eventos

#Region "3323"

    ''' <summary>
    ''' Reads every parameter from the form identified by pVal.FormUID. Each validation failure
    ''' shows a message and leaves through Return Nothing or Exit Function, so the Integer result is
    ''' 0 on every path; callers cannot tell success from failure by it. ltipo selects the report,
    ''' and only "3323" produces data.
    ''' </summary>
    Private Function Imprime_F3323(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim sTitulo As String
        Dim sTitulo2 As String
        Dim Archivo As String
        Dim FlagBorrador As String
        Dim oform As SAPbouiCOM.Form
        Dim chkbor As SAPbouiCOM.CheckBox
        Dim aLinea As String
        Dim cmbpor As SAPbouiCOM.ComboBox
        Dim fecha_i, fecha_f As String

        'Parametros v10
        Dim txtdesde, txthasta, txtname, txtrutr, txtfolio, txtarch, txtrut As SAPbouiCOM.EditText
        Dim cmbtipo, cmbtipod As SAPbouiCOM.ComboBox
        Dim FechaDesde, FechaHasta As String
        Dim Rut, Nombre, tipo, Archivoscvmh As String
        Dim RutRepresentante As String

        Dim cmbivad, cmbriva, cmbiva, cmbrivac As SAPbouiCOM.ComboBox
        Dim genera As Boolean
        Dim tabla As System.Data.DataTable = New System.Data.DataTable
        Dim tipodeclaracion, Folio As String
        Dim retVal_generar As Boolean
        Dim chkgen As SAPbouiCOM.CheckBox

        oform = App.Forms.Item(pVal.FormUID)

        txtdesde = DirectCast(oform.Items.Item("txtdesde").Specific, SAPbouiCOM.EditText)
        txthasta = DirectCast(oform.Items.Item("txthasta").Specific, SAPbouiCOM.EditText)
        ' The displayed text of the dates is kept as typed for the subtitle and the file writers;
        ' the query format is derived later through Getfecha.
        FechaDesde = txtdesde.String
        FechaHasta = txthasta.String
        cmbpor = DirectCast(oform.Items.Item("cmbpor").Specific, SAPbouiCOM.ComboBox)
        chkgen = DirectCast(oform.Items.Item("chkgenera").Specific, SAPbouiCOM.CheckBox)
        genera = chkgen.Checked

        cmbivad = DirectCast(oform.Items.Item("ivad").Specific, SAPbouiCOM.ComboBox)
        cmbriva = DirectCast(oform.Items.Item("rivad").Specific, SAPbouiCOM.ComboBox)
        cmbiva = DirectCast(oform.Items.Item("ivac").Specific, SAPbouiCOM.ComboBox)
        cmbrivac = DirectCast(oform.Items.Item("rivac").Specific, SAPbouiCOM.ComboBox)
        ' Or evaluates both sides, which is harmless here because both are plain string reads.
        If Trim(FechaDesde) = "" Or Trim(FechaHasta) = "" Then
            App.MessageBox("Debe Seleccionar rango de Fecha")
            Return Nothing
        End If
        If cmbivad.Selected Is Nothing Then
            App.MessageBox("Debe Seleccionar Impuesto Débito")
            Return Nothing
        End If
        If cmbiva.Selected Is Nothing Then
            App.MessageBox("Debe Seleccionar Impuesto Crédito")
            Return Nothing
        End If
        If cmbriva.Selected Is Nothing Then
            App.MessageBox("Debe Seleccionar Retencion Débito")
            Return Nothing
        End If
        If cmbrivac.Selected Is Nothing Then
            App.MessageBox("Debe Seleccionar Retención Crédito")
            Return Nothing
        End If
        If cmbpor.Selected Is Nothing Then
            App.MessageBox("Debe Seleccionar Tipo de Fecha")
            Return Nothing
        End If

        ' Safe to read Selected.Value only after the Nothing checks above; reordering these lines
        ' would raise a null reference when a combo has no choice.
        Dim tipofecha As String = cmbpor.Selected.Value
        Dim ivd As String = cmbivad.Selected.Value
        Dim rivd As String = cmbriva.Selected.Value
        Dim ivc As String = cmbiva.Selected.Value.ToString
        Dim rivc As String = cmbrivac.Selected.Value.ToString
        If Trim(ivd) = "" Then
            App.MessageBox("Debe Asignar IVA Débito")
            Exit Function
        End If
        ' A retention combo set to "No" means no retention code, so it becomes an empty string and
        ' every query receives "" after Trim.
        If Trim(rivd) = "No" Then
            rivd = ""
        End If
        If Trim(rivc) = "No" Then
            rivc = ""
        End If
        If Trim(ivc) = "" Then
            App.MessageBox("Debe Asignar IVA Crédito")
            Exit Function
        End If

        ' File-generation fields are read only when chkgenera is checked; otherwise tipo, Rut and
        ' the others stay Nothing, which steers the later branches.
        If genera = True Then
            cmbtipo = DirectCast(oform.Items.Item("cmbtipo").Specific, SAPbouiCOM.ComboBox)
            If cmbtipo.Selected Is Nothing Then
                App.MessageBox("Debe Seleccionar Tipo de Archivo")
                Return Nothing
            End If
            tipo = cmbtipo.Selected.Value
            txtarch = DirectCast(oform.Items.Item("txtarch").Specific, SAPbouiCOM.EditText)
            Archivoscvmh = txtarch.String
            ' Only type "1" needs the taxpayer header, so only that type reads and validates RUT,
            ' name, representative RUT, declaration type and folio.
            If tipo = "1" Then
                txtrut = DirectCast(oform.Items.Item("txtrut").Specific, SAPbouiCOM.EditText)
                Rut = txtrut.String
                If Trim(Rut) = "" Then
                    App.MessageBox("Debe ingresar RUT empresa")
                    Return Nothing
                End If

                ' Rut_Validate's result is forced to Boolean with CBool, so it must return
                ' something convertible, such as True/False or "True"/"False".
                If CBool(OBJSCORE.Rut_Validate(Rut)) = False Then
                    App.MessageBox("Rut Empresa Erroneo. Verifique ....")
                    Return Nothing
                End If

                txtname = DirectCast(oform.Items.Item("txtname").Specific, SAPbouiCOM.EditText)
                Nombre = txtname.String
                If Trim(Nombre) = "" Then
                    App.MessageBox("Debe ingresar Razón Social")
                    Return Nothing
                End If
                txtrutr = DirectCast(oform.Items.Item("txtrutr").Specific, SAPbouiCOM.EditText)
                RutRepresentante = txtrutr.String
                If Trim(RutRepresentante) = "" Then
                    App.MessageBox("Debe ingresar RUT Representante")
                    Return Nothing
                End If
                If CBool(OBJSCORE.Rut_Validate(RutRepresentante)) = False Then
                    App.MessageBox("Rut Representante Erroneo. Verifique ....")
                    Return Nothing
                End If
                cmbtipod = DirectCast(oform.Items.Item("cmbtipod").Specific, SAPbouiCOM.ComboBox)
                If cmbtipod.Selected Is Nothing Then
                    App.MessageBox("Debe Seleccionar tipo Declaración")
                    Return Nothing
                End If
                tipodeclaracion = cmbtipod.Selected.Value
                txtfolio = DirectCast(oform.Items.Item("txtfolio").Specific, SAPbouiCOM.EditText)
                Folio = txtfolio.String
            Else
                ' Other file types get blank identification fields, which are still passed to the
                ' writers below.
                Rut = ""
                Nombre = ""
                RutRepresentante = ""
                Folio = ""
            End If
            If Trim(tipo) = "" Then
                App.MessageBox("Debe Seleccionar tipo de Archivo a Generar")
                Exit Function
            End If
            If Trim(Archivoscvmh) = "" Then
                App.MessageBox("Debe ingresar Nombre de Archivo")
                Exit Function
            End If
            If tipo = "1" Then
                If Trim(tipodeclaracion) = "" Then
                    App.MessageBox("Debe Seleccionar tipo Declaración")
                    Exit Function
                End If
            End If
        End If

            ' The draft checkbox is read whether or not a file is generated and becomes "Y" or "N"
            ' for the report's borrador setting.
            chkbor = DirectCast(oform.Items.Item("chkbor").Specific, SAPbouiCOM.CheckBox)
            If chkbor.Checked = True Then FlagBorrador = "Y" Else FlagBorrador = "N"

        Archivo = gral_CompnyName
        ' F3323_Nuevo_proced switches both the summary query and the VAT lookups below to their
        ' _agrupado variants.
        Dim alt_ley20210 As Boolean = OBJSCORE.F3323_Nuevo_proced
        fecha_i = OBJSCORE.Getfecha(FechaDesde)
        fecha_f = OBJSCORE.Getfecha(FechaHasta)

        ' Any ltipo other than "3323" leaves tabla as the empty DataTable created at declaration,
        ' so the user only sees "Nada en el rango especificado".
        Select Case ltipo
            Case "3323"    'Informe Resumen Anual de Compras y ventas

                sTitulo = " RESUMEN ANUAL DE COMPRAS Y VENTAS (Form.3323)"
                Dim nombre_campo As String = ""
                ' The column filter must match the database engine: HANA needs the identifier in
                ' double quotes, SQL Server takes it bare. Any other Motor value leaves the filter
                ' empty.
                Select Case Motor
                    Case "SQL"
                        nombre_campo = "COLUMN_NAME = 'TOTAL'"
                    Case "HANA"
                        nombre_campo = """COLUMN_NAME"" = 'TOTAL'"
                End Select

                ' A missing TOTAL column means the view was not built with tax codes assigned, so
                ' the report stops before querying.
                tabla = OBJSCORE.GetCamposTabla("LIBRO_VENTAS", nombre_campo)
                If tabla.Rows.Count = 0 Then
                    App.MessageBox("Vista (LIBRO_VENTAS) está Incompleta." & vbCrLf & "Ejecute Asignar Códigos de Impuestos. Verifique ...")
                    Exit Function ' No existe  CAMPO 
                Else
                    tabla.Clear()
                End If

                tabla = OBJSCORE.GetCamposTabla("LIBRO_COMPRAS", nombre_campo)
                If tabla.Rows.Count = 0 Then
                    App.MessageBox("Vista (Libro_Compras) está Incompleta." & vbCrLf & "Ejecute Asignar Códigos de Impuestos. Verifique ...")
                    Exit Function ' No existe  CAMPO 
                Else
                    tabla.Clear()
                End If

                tabla.Clear()

                ' Without file generation, tipo is Nothing, which matches none of "1", "2", "3",
                ' so the 2006 query runs. For example, with the checkbox cleared and the flag off,
                ' GetResumenVentasCompras2006 is called, with fecha_f passed again as the last
                ' argument.
                If tipo = "1" Or tipo = "2" Or tipo = "3" Then
                    tabla = OBJSCORE.GetResumenVentasCompras(Trim(ivd), Trim(rivd), Trim(ivc), Trim(rivc), tipofecha, fecha_i, fecha_f, "")
                Else
                    If Not alt_ley20210 Then
                        tabla = OBJSCORE.GetResumenVentasCompras2006(Trim(ivd), Trim(rivd), Trim(ivc), Trim(rivc), tipofecha, fecha_i, fecha_f, "", fecha_f)
                    Else
                        tabla = OBJSCORE.GetResumenVentasCompras2006_agrupado(Trim(ivd), Trim(rivd), Trim(ivc), Trim(rivc), tipofecha, fecha_i, fecha_f, "", fecha_f)
                    End If
                End If

            Case Else

        End Select

        sTitulo2 = "(Desde el : " & FechaDesde & "  Hasta el : " & FechaHasta & ")"
        aLinea = ""

        'Generar TXT
        If tabla.Rows.Count <> 0 Then
            Select Case UCase(ltipo)
                Case "3323"
                    ' Each file type has its own writer. The file name is the trimmed text plus
                    ' ".TXT", e.g. "resumen " becomes "resumen.TXT". A writer returning False
                    ' stops here, so no report opens.
                    If genera = True Then
                        If tipo = "1" Then
                            retVal_generar = CrearArchivoASCII(tipo, Rut, tipodeclaracion, FechaHasta, Folio, Nombre, RutRepresentante, tabla, Trim(Archivoscvmh) & ".TXT")
                        End If
                        If tipo = "2" Or tipo = "3" Then
                            retVal_generar = CrearArchivoDECLARACION(tipo, Rut, tipodeclaracion, FechaHasta, Folio, Nombre, RutRepresentante, tabla, Trim(Archivoscvmh) & ".TXT")
                        End If
                        If tipo = "4" Then
                            retVal_generar = CrearArchivoDECLARACION2006(tipo, Rut, tipodeclaracion, FechaHasta, Folio, Nombre, RutRepresentante, tabla, Trim(Archivoscvmh) & ".TXT")
                        End If
                        If retVal_generar = False Then
                            Exit Function
                        End If
                    Else
                        ' With no file requested, the report is forced to type 4. The integer 4 is
                        ' stored as the string "4", so the test below succeeds.
                        tipo = 4
                    End If

                    ' Type 4 needs purchase VAT from before and after the range. fecha_i and
                    ' fecha_f are each passed twice: as the range and as the cut-off date.
                    If tipo = "4" Then
                        Dim IvaAnterior, IvaPosterior As Decimal
                        If Not alt_ley20210 Then
                            IvaAnterior = OBJSCORE.GetIVAComprasAñoAnterior(ivc, fecha_i, fecha_f, fecha_i)
                            IvaPosterior = OBJSCORE.GetIVAComprasAñoPosterior(ivc, fecha_i, fecha_f, fecha_f)
                        Else
                            IvaAnterior = OBJSCORE.GetIVAComprasAñoAnterior_AGRUPADO(ivc, fecha_i, fecha_f, fecha_i)
                            IvaPosterior = OBJSCORE.GetIVAComprasAñoPosterior_AGRUPADO(ivc, fecha_i, fecha_f, fecha_f)
                        End If

                        ' Values are written to the VB application settings under "SAPMENU" with
                        ' ltipo as the section and two decimals, e.g. 1234.5 becomes "1234.50".
                        ' They can be read back with GetSetting using the same keys.
                        SaveSetting("SAPMENU", ltipo, "IVAant", Format(IvaAnterior, "##0.00"))
                        SaveSetting("SAPMENU", ltipo, "IVAPost", Format(IvaPosterior, "##0.00"))
                    End If

                    Dim dts As New DataSet
                    dts.Clear()
                    dts.Tables.Add(tabla)

                    ' The Report gets the titles, the draft flag, excelflag "N" and the file type,
                    ' which selects the layout through TipoInf. aLinea is always empty here.
                    Dim s As New Report
                    s.ltipo = ltipo
                    s.excelflag = "N"
                    s.borrador = FlagBorrador

                    s.titulo1 = sTitulo
                    s.titulo2 = sTitulo2
                    s.titulo3 = aLinea

                    s.TipoInf = tipo
                    s.OpenReport()

                Case Else
            End Select
        Else
            App.MessageBox("Nada en el rango especificado")
        End If

        ' Forces a collection after the COM UI objects taken from the form are no longer needed,
        ' so their interop wrappers are released promptly.
        GC.Collect()
    End Function

#End Region

End Class
