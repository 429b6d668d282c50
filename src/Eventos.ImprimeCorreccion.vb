Partial Public Class Eventos

#Region "Corrección Monetaria"

#Region "Carga Saldos"
    ''' <summary>
    ''' Rebuilds the stock balances of @ZCIN1 for the year of fp_fecha: when fp_truncar is set the
    ''' year is emptied first, then the balances at the month of fp_fecha are loaded with
    ''' SBO_SP_CARGA_SDO_ZCIN1. The options "chk_saldo" (items without stock) and "chksdoinv"
    ''' (validate stock) are read from form frmcarpro. Sets sw_saldo_error when the load fails or
    ''' the stock validation finds items with problems, so the purchases are not loaded.
    ''' </summary>
    Private Sub Carga_saldos_stock_zcin1(ByVal sMoneda As String, ByVal fp_fecha As Date, ByVal fp_truncar As Boolean, ByRef ElTextBox As System.Windows.Forms.TextBox)
        ' Year and month both come from fp_fecha: a date in March of some year gives that year as
        ' ano and 3 as mes, so the load covers that month within that year.
        Dim ano As Integer = fp_fecha.Year
        Dim mes As Integer = fp_fecha.Month
        Dim Prox_num As Long
        Dim Registros As Long
        ' qty is passed as the last argument of SBO_SP_CARGA_SDO_ZCIN1 and stays 0 unless
        ' chk_saldo is ticked.
        Dim qty As Decimal = 0
        Dim bValidaStock As Boolean = True
        Dim oForm As SAPbouiCOM.Form
        Dim oCheck As SAPbouiCOM.CheckBox

        ' Cleared first so the flag reflects only this run; every failure path below sets it to
        ' True before leaving.
        sw_saldo_error = False

        ' If frmcarpro is not open or an item is missing, the Catch puts back qty 0 and validation
        ' on, even when chk_saldo had already been read as ticked.
        Try
            oForm = App.Forms.Item("frmcarpro")
            oCheck = oForm.Items.Item("chk_saldo").Specific
            ' With items without stock the minimum balance goes below zero, so zero balances are
            ' loaded too.
            If oCheck.Checked Then qty = -1
            oCheck = oForm.Items.Item("chksdoinv").Specific
            bValidaStock = oCheck.Checked
        Catch ex As Exception
            qty = 0
            bValidaStock = True
        End Try

        ElTextBox.Text += "Carga Saldos de Inventario al " & fp_fecha.ToShortDateString & vbNewLine

        ' A failed delete stops before anything is loaded, and the text box records which year
        ' could not be emptied.
        If fp_truncar Then
            If Not OBJSCORE.SBO_SP_DELETE_ZCIN1(ano) Then
                ElTextBox.Text += "ERROR al eliminar Saldos de Inventario del año " & ano & vbNewLine & vbNewLine
                sw_saldo_error = True
                Exit Sub
            End If
            ElTextBox.Text += "Registros del año " & ano & " eliminados." & vbNewLine
        End If

        Try
            App.StatusBar.SetText("Cargando Saldos de Inventario, Espere ...", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)

            ' The next code is read after the optional delete, so it reflects whatever rows of the
            ' year remain at this point.
            Prox_num = OBJSCORE.Get_max_code_ZCIN1(ano)
            ' IIf turns CostoPorBodega into the "Y"/"N" flag the procedure takes; the month,
            ' currency, Version and qty complete its inputs.
            If Not OBJSCORE.SBO_SP_CARGA_SDO_ZCIN1(IIf(CostoPorBodega, "Y", "N"), ano, mes, Prox_num, sMoneda, Version, qty) Then
                ElTextBox.Text += "ERROR al cargar Saldos de Inventario" & vbNewLine & vbNewLine
                sw_saldo_error = True
                Exit Sub
            End If

            ' Negative balances are left at zero, and the purchase dates start at the load date.
            OBJSCORE.UPD_SDO_ZCIN1(ano)
            ' The date goes through ToShortDateString before Getfecha, so its text follows the
            ' current culture's short date format.
            OBJSCORE.Act_fecha_N_I(ano, OBJSCORE.Getfecha(fp_fecha.ToShortDateString()), sMoneda)

            ' Get_count_ZCIN1 returns the count plus one.
            Registros = OBJSCORE.Get_count_ZCIN1(ano) - 1
            ' The log line reports the count already corrected by one.
            ElTextBox.Text += "(" & Registros & ") Saldos de Inventario Cargados para el año " & ano & vbNewLine & vbNewLine
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            ElTextBox.Text += "ERROR al cargar Saldos de Inventario" & vbNewLine & vbNewLine
            sw_saldo_error = True
            Exit Sub
        End Try

        ' Reached only after a successful load, because every failure path exits earlier; the
        ' validation result then replaces sw_saldo_error and decides the final flag.
        If bValidaStock Then
            sw_saldo_error = Valida_stock(ElTextBox, ano)
        End If
    End Sub
#End Region

#Region "Informes"
    ''' <summary>
    ''' Prints the monetary correction of the year from form frmlstcor (report "COR"). chkmp and
    ''' chkpt choose raw materials (origin other than "P") and finished products (origin "P"),
    ''' chkcc keeps only the items with correction.
    ''' </summary>
    Private Function Imprime_frmlstcor(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim oEdit As SAPbouiCOM.EditText
        Dim oCheck As SAPbouiCOM.CheckBox
        Dim ano, bodega, articulo As String
        Dim bMP, bPT As Boolean
        Dim concorreccion, excelflag, imprime_tipo As String
        Dim dtCor As New DataTable

        ' CostoPorBodega is a shared field, set again from gral_pricesys on each call;
        ' Carga_saldos_stock_zcin1 also reads it, so a later load sees the value set here.
        If gral_pricesys = "Y" Then
            CostoPorBodega = True
        Else
            CostoPorBodega = False
        End If

        ' A missing form or item ends the print with the exception message, before any validation
        ' or query.
        Try
            oForm = App.Forms.Item("frmlstcor")
            oEdit = oForm.Items.Item("txtano").Specific
            ano = Trim(oEdit.String)
            oEdit = oForm.Items.Item("txtbodega").Specific
            bodega = Trim(oEdit.String)
            oEdit = oForm.Items.Item("txtitem").Specific
            articulo = Trim(oEdit.String)
            oCheck = oForm.Items.Item("chkmp").Specific
            bMP = oCheck.Checked
            oCheck = oForm.Items.Item("chkpt").Specific
            bPT = oCheck.Checked
            oCheck = oForm.Items.Item("chkcc").Specific
            concorreccion = IIf(oCheck.Checked, "Y", "N")
            oCheck = oForm.Items.Item("chkexcel").Specific
            excelflag = IIf(oCheck.Checked, "Y", "N")
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            Return 0
        End Try

        ' IsNumeric runs before the later CInt(ano); a value that passes here but does not fit an
        ' Integer fails inside the query's Try and is shown there.
        If Not IsNumeric(ano) Then
            App.MessageBox("Error en Año ingresado, favor reingresar.", 1, "Ok", "", "")
            Return 0
        End If
        ' At least one origin must be ticked, otherwise imprime_tipo would have no meaning for the
        ' query.
        If Not bMP And Not bPT Then
            App.MessageBox("Debe Seleccionar Materia Prima y/o Producto Terminado", 1, "Ok", "", "")
            Return 0
        End If

        ' "1" leaves out origin "P" and "2" keeps only origin "P"; both ticked take every origin.
        imprime_tipo = ""
        If bMP And Not bPT Then imprime_tipo = "1"
        If bPT And Not bMP Then imprime_tipo = "2"

        If articulo = "Todos" Then articulo = ""
        ' Without per-warehouse cost the warehouse field is ignored, whatever was typed.
        If bodega = "Todas" Or Not CostoPorBodega Then bodega = ""

        Try
            App.StatusBar.SetText("Generando Información...", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
            dtCor = OBJSCORE.GetZCIN1_INF(articulo, bodega, CInt(ano), CostoPorBodega, imprime_tipo, concorreccion)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            Return 0
        End Try

        ' A Nothing result and an empty table both end with the same message and return 0.
        If dtCor Is Nothing OrElse dtCor.Rows.Count = 0 Then
            App.MessageBox("Nada en el rango especificado", 1, "Ok", "", "")
            Return 0
        End If

        Dim titulo3 As String = "Artículo : " & IIf(articulo = "", "Todos", articulo)
        If CostoPorBodega Then titulo3 &= "   Bodega : " & IIf(bodega = "", "Todas", bodega)

        Dim _Report As New Report
        _Report.dtt = dtCor
        _Report.ltipo = ltipo
        _Report.excelflag = excelflag
        _Report.empresa = gral_CompnyName
        ' With branches off, a single space is passed rather than the branch name.
        _Report.sucursal = IIf(sBranchActivo = "Y", "Sucursal : " & BranchNombre, " ")
        _Report.borrador = "N"
        _Report.titulo1 = "CORRECCION MONETARIA INVENTARIO"
        _Report.titulo2 = "(Periodo de proceso : " & ano & ")"
        _Report.titulo3 = titulo3
        ' The report receives both options as "Y"/"N" strings, not Booleans.
        _Report.LCostoPorBodega = IIf(CostoPorBodega, "Y", "N")
        _Report.lconcorreccion = concorreccion
        _Report.OpenReport()

        ' Success returns RTN_SUCCESS; each early exit above returns 0.
        Return RTN_SUCCESS
    End Function

    ''' <summary>
    ''' Prints the monetary correction of the year grouped by correction account, from form
    ''' frmcorcta (report "CORCTA"). txtcta holds the account's formatted code or "Todos".
    ''' </summary>
    Private Function Imprime_frmcorcta(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim oEdit As SAPbouiCOM.EditText
        Dim oCheck As SAPbouiCOM.CheckBox
        Dim ano, cuenta, cta, excelflag As String
        Dim dtCor As New DataTable

        ' Same shared CostoPorBodega refresh as the other correction prints.
        If gral_pricesys = "Y" Then
            CostoPorBodega = True
        Else
            CostoPorBodega = False
        End If

        Try
            oForm = App.Forms.Item("frmcorcta")
            oEdit = oForm.Items.Item("txtano").Specific
            ano = Trim(oEdit.String)
            oEdit = oForm.Items.Item("txtcta").Specific
            cuenta = Trim(oEdit.String)
            oCheck = oForm.Items.Item("chkexcel").Specific
            excelflag = IIf(oCheck.Checked, "Y", "N")
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            Return 0
        End Try

        If Not IsNumeric(ano) Then
            App.MessageBox("Error en Año ingresado, favor reingresar.", 1, "Ok", "", "")
            Return 0
        End If

        ' The queries filter on the internal account code (cuenta_correc), while the search on
        ' this form returns the formatted code.
        cta = ""
        If cuenta <> "" And cuenta <> "Todos" Then
            cta = OBJSCORE.GetCuenta_ACCTCODE(cuenta)
            If cta = "" Then cta = cuenta
        End If

        Try
            App.StatusBar.SetText("Generando Información...", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
            ' Only "N" picks the plain query; any other value of uso_cuenta_ampliada uses the
            ' extended one.
            If uso_cuenta_ampliada = "N" Then
                dtCor = OBJSCORE.GetZCIN1_frmcorcta(CInt(ano), cta, CostoPorBodega)
            Else
                dtCor = OBJSCORE.GetZCIN1_frmcorcta_ampliada(CInt(ano), cta, CostoPorBodega)
            End If
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            Return 0
        End Try

        If dtCor Is Nothing OrElse dtCor.Rows.Count = 0 Then
            App.MessageBox("Nada en el rango especificado", 1, "Ok", "", "")
            Return 0
        End If

        Dim _Report As New Report
        _Report.dtt = dtCor
        _Report.ltipo = ltipo
        _Report.excelflag = excelflag
        _Report.empresa = gral_CompnyName
        _Report.sucursal = IIf(sBranchActivo = "Y", "Sucursal : " & BranchNombre, " ")
        _Report.borrador = "N"
        _Report.titulo1 = "CORRECCION MONETARIA POR CUENTA CONTABLE"
        _Report.titulo2 = "(Periodo de proceso : " & ano & ")"
        ' The test is on cta but the printed value is cuenta, so the heading shows the code as the
        ' user typed it.
        _Report.titulo3 = "Cuenta : " & IIf(cta = "", "Todas", cuenta)
        _Report.LCostoPorBodega = IIf(CostoPorBodega, "Y", "N")
        _Report.OpenReport()

        Return RTN_SUCCESS
    End Function

    ''' <summary>
    ''' Prints the purchase analysis of the year from form frmlstcom: the purchased items (origin
    ''' other than "P") of @ZCIN1 with their original and corrected cost, through the "COR" report.
    ''' </summary>
    Private Function Imprime_frmlstcom(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim oEdit As SAPbouiCOM.EditText
        Dim ano, articulo As String
        Dim dtCom As New DataTable

        If gral_pricesys = "Y" Then
            CostoPorBodega = True
        Else
            CostoPorBodega = False
        End If

        Try
            oForm = App.Forms.Item("frmlstcom")
            oEdit = oForm.Items.Item("txtano").Specific
            ano = Trim(oEdit.String)
            oEdit = oForm.Items.Item("txtitem").Specific
            articulo = Trim(oEdit.String)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            Return 0
        End Try

        ' Checked here so CInt(ano) below only meets numeric text.
        If Not IsNumeric(ano) Then
            App.MessageBox("Error en Año ingresado, favor reingresar.", 1, "Ok", "", "")
            Return 0
        End If
        If articulo = "Todos" Then articulo = ""

        Try
            App.StatusBar.SetText("Generando Información...", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
            ' Fixed arguments: no warehouse filter, type "1" to leave out origin "P", and an empty
            ' correction flag, so every purchased item of the year is listed.
            dtCom = OBJSCORE.GetZCIN1_INF(articulo, "", CInt(ano), CostoPorBodega, "1", "")
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            Return 0
        End Try

        If dtCom Is Nothing OrElse dtCom.Rows.Count = 0 Then
            App.MessageBox("Nada en el rango especificado", 1, "Ok", "", "")
            Return 0
        End If

        Dim _Report As New Report
        _Report.dtt = dtCom
        _Report.ltipo = ltipo
        ' This form's Excel checkbox is never read, so output always goes to the printed report.
        _Report.excelflag = "N"
        _Report.empresa = gral_CompnyName
        _Report.sucursal = IIf(sBranchActivo = "Y", "Sucursal : " & BranchNombre, " ")
        _Report.borrador = "N"
        _Report.titulo1 = "INFORME ANALISIS DE COMPRAS"
        _Report.titulo2 = "(Periodo de proceso : " & ano & ")"
        _Report.titulo3 = "Artículo : " & IIf(articulo = "", "Todos", articulo)
        _Report.LCostoPorBodega = IIf(CostoPorBodega, "Y", "N")
        ' The correction-only filter never applies to the purchase analysis.
        _Report.lconcorreccion = "N"
        _Report.OpenReport()

        Return RTN_SUCCESS
    End Function

    ''' <summary>
    ''' Prints the correction of the finished products of the year by production order, from form
    ''' frmlstord. The caller passes the menu group code ("COR"); the production order listing is
    ''' report "LOR".
    ''' </summary>
    Private Function Imprime_frmlstord(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim oEdit As SAPbouiCOM.EditText
        Dim oCheck As SAPbouiCOM.CheckBox
        Dim ano, articulo, excelflag As String
        Dim dtOrd As New DataTable

        If gral_pricesys = "Y" Then
            CostoPorBodega = True
        Else
            CostoPorBodega = False
        End If

        Try
            oForm = App.Forms.Item("frmlstord")
            oEdit = oForm.Items.Item("txtano").Specific
            ano = Trim(oEdit.String)
            oEdit = oForm.Items.Item("txtitem").Specific
            articulo = Trim(oEdit.String)
            oCheck = oForm.Items.Item("chkexcel").Specific
            excelflag = IIf(oCheck.Checked, "Y", "N")
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            Return 0
        End Try

        ' Validated before CInt(ano) in the query call.
        If Not IsNumeric(ano) Then
            App.MessageBox("Error en Año ingresado, favor reingresar.", 1, "Ok", "", "")
            Return 0
        End If
        If articulo = "Todos" Then articulo = ""

        Try
            App.StatusBar.SetText("Generando Información...", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
            ' GetZCIN1_INF_PT receives no warehouse argument; CostoPorBodega is passed as a flag
            ' only.
            dtOrd = OBJSCORE.GetZCIN1_INF_PT(articulo, CInt(ano), CostoPorBodega)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            Return 0
        End Try

        If dtOrd Is Nothing OrElse dtOrd.Rows.Count = 0 Then
            App.MessageBox("Nada en el rango especificado", 1, "Ok", "", "")
            Return 0
        End If

        Dim _Report As New Report
        _Report.dtt = dtOrd
        ' The report type is fixed to "LOR" here, so the ltipo passed by the caller has no effect
        ' on the layout.
        _Report.ltipo = "LOR"
        _Report.excelflag = excelflag
        _Report.empresa = gral_CompnyName
        _Report.sucursal = IIf(sBranchActivo = "Y", "Sucursal : " & BranchNombre, " ")
        _Report.borrador = "N"
        _Report.titulo1 = "CORRECCION PRODUCTOS TERMINADOS"
        _Report.titulo2 = "(Periodo de proceso : " & ano & ")"
        _Report.titulo3 = "Producto : " & IIf(articulo = "", "Todos", articulo)
        _Report.LCostoPorBodega = IIf(CostoPorBodega, "Y", "N")
        ' The report opens only after a non-empty result; the function then returns RTN_SUCCESS.
        _Report.OpenReport()

        Return RTN_SUCCESS
    End Function
#End Region

#End Region

End Class
