Imports System.Resources
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.IO
Imports System.Math
Imports System.Diagnostics.Process
Imports System.Data.DataTableExtensions

Partial Public Class Eventos

    ''' <summary>
    ''' This returns the data layer's result, or -1 when validation stops the save. On every -1 path
    ''' nothing is written, modo stays as it was, and the button caption is left unchanged.
    ''' </summary>
    Private Function Actualiza_Configuracion(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer

        Dim Objeto As SAPbouiCOM.Item
        Dim codigo As Integer
        Dim IndNulo, IndNdeb, IndNCE, UbcBol, Ind_Factcom, StrDi, IndNDE, IndBRV, str_LibExx As String
        Dim Msg As String = "Registros Actualizados"
        Dim Iva_Exe, I_iva As String
        Dim lCodigo As Integer
        Dim decimales As String
        Dim showind As String

        Dim oform As SAPbouiCOM.Form = App.Forms.Item(FormUID)

        Dim txtsigcert As SAPbouiCOM.EditText = oform.Items.Item("txtsigcert").Specific
        ' An empty field is written back as "1" before conversion, so a blank next-certificate
        ' number saves as 1.
        If txtsigcert.String = "" Then
            txtsigcert.String = "1"
        End If
        Try
            ' Assigning the text to an Integer converts it implicitly. Text that is not numeric,
            ' such as "abc", raises InvalidCastException, which is caught below.
            codigo = txtsigcert.String
        Catch ex As InvalidCastException
            App.MessageBox("Siguiente N° Certificado no válido", , "Ok")
            Return -1
        End Try


        ' Both tax code fields fall back to visible defaults when blank. The defaults are also
        ' written into the form, so the user sees what was saved.
        Dim txtExe As SAPbouiCOM.EditText = oform.Items.Item("txtivaexe").Specific
        If txtExe.String = "" Then
            txtExe.String = "IVA_exe"
        End If
        Iva_Exe = txtExe.String

        Dim txtIVA As SAPbouiCOM.EditText = oform.Items.Item("txtiva").Specific
        If txtIVA.String = "" Then
            txtIVA.String = "IVA"
        End If
        I_iva = txtIVA.String

        Dim cmbnulo As SAPbouiCOM.ComboBox = oform.Items.Item("cmbnulo").Specific

        ' Each required combo must have a selection. The saved value is then read from the user
        ' data source whose UID matches the combo, not from the combo itself.
        If cmbnulo.Selected Is Nothing Then
            App.MessageBox("Debe Asignar Indicador Nulo. Verifique ...", , "Ok")
            Return -1
        Else
            IndNulo = oform.DataSources.UserDataSources.Item("cmbnulo").Value
        End If

        Dim cmbnotdeb As SAPbouiCOM.ComboBox = oform.Items.Item("cmbndeb").Specific

        If cmbnotdeb.Selected Is Nothing Then
            App.MessageBox("Debe Asignar Indicador Nota Débito Compra. Verifique ...", , "Ok")
            Return -1
        Else
            IndNdeb = oform.DataSources.UserDataSources.Item("cmbndeb").Value
        End If

        Dim cmbnotdebe As SAPbouiCOM.ComboBox = oform.Items.Item("cmbndex").Specific

        If cmbnotdebe.Selected Is Nothing Then
            App.MessageBox("Debe Asignar Indicador Nota Débito Export. Verifique ...", , "Ok")
            Return -1
        Else
            IndNDE = oform.DataSources.UserDataSources.Item("cmbndex").Value
        End If

        Dim cmbnotcre As SAPbouiCOM.ComboBox = oform.Items.Item("cmbncex").Specific

        If cmbnotcre.Selected Is Nothing Then
            App.MessageBox("Debe Asignar Indicador Nota Crédito Export. Verifique ...", , "Ok")
            Return -1
        Else
            IndNCE = oform.DataSources.UserDataSources.Item("cmbncex").Value
        End If

        Dim cmbbolres As SAPbouiCOM.ComboBox = oform.Items.Item("cmbbolres").Specific

        If cmbbolres.Selected Is Nothing Then
            App.MessageBox("Debe Asignar Indicador Boleta Reservada. Verifique ...", , "Ok")
            Return -1
        Else
            IndBRV = oform.DataSources.UserDataSources.Item("cmbbolres").Value
        End If

        Dim cmbubcbol As SAPbouiCOM.ComboBox = oform.Items.Item("cmbubcbol").Specific

        If cmbubcbol.Selected Is Nothing Then
            App.MessageBox("Debe Asignar Ubicación Rango Boletas. Verifique ...", , "Ok")
            Return -1
        Else
            UbcBol = oform.DataSources.UserDataSources.Item("cmbubcbol").Value
        End If

        Dim cmbfactcom As SAPbouiCOM.ComboBox = oform.Items.Item("cmbfactcom").Specific

        If cmbfactcom.Selected Is Nothing Then
            App.MessageBox("Debe Asignar Indicador Factura de Compra 3os. Verifique ...", , "Ok")
            Return -1
        Else
            Ind_Factcom = oform.DataSources.UserDataSources.Item("cmbfactcom").Value
        End If

        Dim cmbfactimp As SAPbouiCOM.ComboBox = oform.Items.Item("cmbDi").Specific

        If cmbfactimp.Selected Is Nothing Then
            App.MessageBox("Debe Asignar Indicador Fact. Importacion, Verifique ...", , "Ok")
            Return -1
        Else
            StrDi = oform.DataSources.UserDataSources.Item("cmbDi").Value
        End If

        Dim chkDecimales As SAPbouiCOM.CheckBox = oform.Items.Item("chkdecim").Specific
        Dim chkMostrar As SAPbouiCOM.CheckBox = oform.Items.Item("chkshowin").Specific
        Dim chkDecimales_Totales As SAPbouiCOM.CheckBox = oform.Items.Item("chklib").Specific

        ' The three check boxes are stored as "Y" or "N" flags. An unchecked box always saves "N",
        ' never an empty value.
        If chkDecimales.Checked = True Then
            decimales = "Y"
        Else
            decimales = "N"
        End If
        If chkMostrar.Checked = True Then
            showind = "Y"
        Else
            showind = "N"
        End If
        If chkDecimales_Totales.Checked = True Then
            str_LibExx = "Y"
        Else
            str_LibExx = "N"
        End If
        Dim cmbKardex As SAPbouiCOM.ComboBox = oform.Items.Item("cmbKardex").Specific
        ' The Kardex combo is not required. Its bound value is read directly, and a blank value
        ' becomes "T" just below.
        Dim TipoKardex_IFRS As String = oform.DataSources.UserDataSources.Item("cmbKardex").Value

        ' 16-12-2019. Conceptos Tributarios
        ' Si no ha seleccionado ninguna opcion y/o la dejo en blanco le asingo T=NO USO
        If TipoKardex_IFRS.ToString.Trim = "" Then
            TipoKardex_IFRS = "T"   ' NO USO (LOS MODULOS ADICIONALES AUTOMATIZAN EL CONCEPTO TRIBUTARIO o No lo utilizan)
        End If

        ' The IFRS check runs only when gLigrosFull is set. If either the OINM or the OITW user
        ' table is missing, choosing "I" is rejected. Other Kardex types still save.
        If gLigrosFull Then
            If OBJSCORE.Verifica_Existe_Tabla_Usuario("OINM") = False Or OBJSCORE.Verifica_Existe_Tabla_Usuario("OITW") = False Then
                If TipoKardex_IFRS = "I" Then
                    App.MessageBox("No existe tabla de Transacciones Tributarias (@OINM)." & vbCrLf & "No puede asignar Tipo de Kardex IFRS." & vbCrLf & vbCrLf & "Instale Addon de 'Kardex Tributario' y vuelva a Intentarlo.", , "Ok")
                    Return -1
                End If
            End If
        End If


        ' This catches selected combos whose bound value is blank. Ind_Factcom and StrDi are not
        ' part of this check.
        If codigo.ToString = "" Or IndNulo.ToString = "" Or IndNdeb.ToString = "" Or IndNDE.ToString = "" Or IndNCE.ToString = "" Or IndBRV.ToString = "" _
            Or UbcBol.ToString = "" Then
            App.MessageBox("Faltan Valores por Asignar. Verifique ....", , "Ok")
            Return -1
        End If


        ' An insert switches modo to "M", so a second save on the same form calls UpdateConfig
        ' instead of inserting again. Both paths set Actualizo.
        If modo = "M" Then
            lCodigo = OBJSCORE.UpdateConfig("1", "R", codigo, IndNulo, IndNdeb, decimales, showind, IndNDE, IndNCE, IndBRV, UbcBol, Ind_Factcom, Iva_Exe, I_iva, TipoKardex_IFRS, StrDi, str_LibExx)
            Actualizo = True
        Else
            lCodigo = OBJSCORE.InsertConfig("1", "R", codigo, IndNulo, IndNdeb, decimales, showind, IndNDE, IndNCE, IndBRV, UbcBol, Ind_Factcom, Iva_Exe, I_iva, TipoKardex_IFRS, StrDi, str_LibExx)
            modo = "M"
            Actualizo = True
        End If
        Dim oButton As SAPbouiCOM.Button
        oButton = oform.Items.Item("cmdOK").Specific
        ' The caption changes to "OK" only after a save call has been made.
        oButton.Caption = "OK"

        Return lCodigo

    End Function

    ''' <summary>
    ''' Motor is first set from the DBServerType parameter, where "6" maps to SQL. It is then
    ''' overwritten from diCnn.DbServerType, so the DI connection decides the final value.
    ''' </summary>
    Public Sub ConectarADO()

        Dim servertype As String = ParamHANA.GetHanaParam("DBServerType", "6")
        Dim Insta_Id As SAPbobsCOM.Recordset
        Dim SQL As String = ""

        If servertype = "6" Then
            Motor = "SQL"
        Else
            Motor = "HANA"
        End If

        If diCnn.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
            Motor = "HANA"
        Else
            Motor = "SQL"
        End If

    End Sub
    ''' <summary>
    ''' The license is valid only if the file loads with at least one row, its Verif field matches
    ''' the computed value, and it has not expired. Only row 0 is used. Load failures return False
    ''' without a message, while the later checks show a message first.
    ''' </summary>
    Public Function VerificaLicenciaOK() As Boolean
        Try
            Dim dstLicencia As New DataSet
            Dim dtLicencia As New System.Data.DataTable

            Dim li_clave_licencia As Decimal
            Dim str_archivo_licencia As String
            Dim fecha_vcto As String()

            Dim fecha_proc As Integer
            Dim fecha_limite As Integer
            Dim i As Integer

            ' The file name is built from the installation id and read from the add-on's startup
            ' folder. Busca_Licencia reloads from this same path.
            str_archivo_licencia = System.Windows.Forms.Application.StartupPath & "\" & str_instal_id & "_LegalesRALTEVIO.DAT"

            Try
                dstLicencia.ReadXml(str_archivo_licencia, XmlReadMode.ReadSchema)
                dttLicencia = dstLicencia.Tables(0)

                If dttLicencia.Rows.Count = 0 Then
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try

            i = 0
            ' Vcto is split on "-" into day, month and year parts. Both the expiry value and
            ' today's value are built as year, two-digit month and two-digit day, so comparing
            ' them as integers orders by year, then month, then day.
            fecha_vcto = dttLicencia.Rows(0)("Vcto").ToString.Split("-")

            '                              fecha                                        mes                                                 dia
            fecha_limite = fecha_vcto(2) & Right("0" & fecha_vcto(1), 2) & Right("0" & fecha_vcto(0), 2)
            fecha_proc = Today.Year & Right("0" & Today.Month, 2) & Right("0" & Today.Day, 2)

            '                                   clave                      rut                                          
            li_clave_licencia = Asc(dttLicencia.Rows(0)("dv")) + (CInt(dttLicencia.Rows(0)("rut")) + CInt(dttLicencia.Rows(0)("Licencia")) + CInt(dttLicencia.Rows(0)("Fono")) + fecha_limite) / 2736 + CInt(str_instal_id) / 26
            ' The computed value combines the first character code of dv, the rut, Licencia and
            ' Fono fields, the expiry number and the installation id. A change to any of these
            ' fields makes the comparison fail.
            If dttLicencia.Rows(0)("Verif") <> li_clave_licencia Then
                App.MessageBox("Error : Archivo de Licencia está Corrupto. Reinstale Licencia ...", , "Ok")
                Return False
            End If

            ' The comparison is strictly greater than, so the expiry day itself still passes.
            If fecha_proc > fecha_limite Then
                App.MessageBox("Su Licencia ha expirado. Contactese con su proveedor para la renovación", , "Ok")
                Return False
            End If

            ' The global license details are filled only after both checks pass. The RUT is shown
            ' as rut, then "-", then dv.
            gLicNumero = dttLicencia.Rows(0)("Licencia").ToString
            gLicNombre = dttLicencia.Rows(0)("Nombre").ToString
            gLicRut = dttLicencia.Rows(0)("rut").ToString() + "-" + dttLicencia.Rows(0)("Dv").ToString()
            gLicDireccion = dttLicencia.Rows(0)("Direccion").ToString() + ", " + dttLicencia.Rows(0)("Comuna").ToString() + ", " + dttLicencia.Rows(0)("Ciudad").ToString()
            gLicVecto = dttLicencia.Rows(0)("Vcto").ToString()

            Return True
        Catch ex As Exception
            ' This catches unexpected errors, such as a missing column or a non-numeric field in
            ' the conversions above. They are shown with a WinForms message box instead of the
            ' client's.
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The user picks a license file. It is copied into the startup folder, and the table is
    ''' reloaded from the fixed license path into the shared dttLicencia. The user is told to
    ''' restart the client.
    ''' </summary>
    Private Sub Busca_Licencia()
        Dim localProcesses() As Process
        Dim dialog As New System.Windows.Forms.OpenFileDialog()
        Dim result As System.Windows.Forms.DialogResult
        Dim archivoSeleccionado As String
        Dim archivo As String
        Dim Datos As String()

        Dim i As Integer
        Dim str_archivo_licencia As String
        Dim dstLicencia As New DataSet
        Dim dtLicencia As New System.Data.DataTable


        ' The reload reads this fixed path. A chosen file whose name differs from the expected one
        ' is copied, but the reload does not read it.
        str_archivo_licencia = System.Windows.Forms.Application.StartupPath & "\" & str_instal_id & "_LegalesRALTEVIO.DAT"

        dialog.FileName = str_instal_id & "_LegalesRALTEVIO.DAT"
        dialog.Title = "Archivo Licencia L.L Full"
        dialog.InitialDirectory = System.Windows.Forms.Application.StartupPath

        ' Only the first process with this name is used, because of the Exit For below. The dialog
        ' is owned by its main window through WindowWrapper. If no such process runs, the dialog
        ' is not shown and only a console line is written.
        localProcesses = Diagnostics.Process.GetProcessesByName("SAP Business One")

        If localProcesses.Length <> 0 Then
            For i = 0 To localProcesses.Length - 1
                Dim afx As New WindowWrapper(localProcesses(i).MainWindowHandle)
                dialog.ShowDialog(afx)
                afx = Nothing

                Exit For
            Next
        Else
            Console.WriteLine("SBO no esta en ejecución.")
        End If

        archivoSeleccionado = dialog.FileName.ToString()

        ' An empty file name leaves the method with no message.
        If archivoSeleccionado.ToString().Trim = "" Then
            Exit Sub
        Else
            ' The path is split on "\" and the last part is kept as the file name. For example, a
            ' file chosen in another folder keeps its name in the startup folder.
            Datos = dialog.FileName.ToString().Split("\")
            archivo = Datos(Datos.Length - 1)
        End If

        Try
            ' The final True overwrites any existing file of the same name. A failure in the copy
            ' or in the XML read ends the method with the error text shown.
            File.Copy(dialog.FileName, System.Windows.Forms.Application.StartupPath & "\" & archivo, True)

            dstLicencia.ReadXml(str_archivo_licencia, XmlReadMode.ReadSchema)
            dttLicencia = dstLicencia.Tables(0)

        Catch ex As Exception
            App.MessageBox("La licencia no se ha podido copiar a la carpeta del addon. El error reportado es " & vbCrLf & vbCrLf & ex.Message, , "Ok")
            Exit Sub
        End Try

        ' A file that loads but has no rows is rejected after it has already been copied.
        If dttLicencia.Rows.Count = 0 Then
            App.MessageBox("Archivo de Licencia Incorrecto. Verifique ...", , "Ok")
            Exit Sub
        End If

        App.MessageBox("Licencia Instalada : " & vbCrLf & "- Salga de Sap Business One y vuelva a ingresar." & vbCrLf & "- Conecte nuevamente addon para que aparezcan las nuevas opciones." & vbCrLf & "- Recuerde instalar la licencia en todos los Clientes SAP." & vbCrLf, , "Ok")

    End Sub

    Private Sub ExistenKeyWin()
    End Sub

End Class
