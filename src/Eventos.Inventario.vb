Partial Public Class Eventos

    ''' <summary>
    ''' Value returned by the Imprime_* routines once the report has been opened; 0 means an early
    ''' exit.
    ''' </summary>
    Private Const RTN_SUCCESS As Integer = 1

#Region "Carga de Inventario"
    ''' <summary>
    ''' Loads the stock balance of every item and warehouse, valued at the last day of the chosen
    ''' month, into the books table as "IM" rows of the inventory account already loaded as "GL".
    ''' Rows that are not loaded are logged to txtbitacora.
    ''' </summary>
    Public Sub Carga_Inventario(ByRef txtbitacora As System.Windows.Forms.TextBox, ByVal strano As String, ByVal strmes As String)
        Dim primerDia, ultimoDia As Date
        Dim strfechai, strfechaf As String
        Dim str_condition As String = ""
        Dim dtcuentas As New System.Data.DataTable
        Dim dtsaldos As New System.Data.DataTable
        Dim cuentas As New Dictionary(Of String, DataRow)
        Dim oProgressBar As SAPbouiCOM.ProgressBar
        Dim i, n As Integer
        Dim Contador_Registros As Long = 0
        Dim Sin_Cuenta As Long = 0

        ' Same range as the other modules: from the first day of the year to the last day of the
        ' chosen month.
        primerDia = DateSerial(CInt(strano), 1, 1)
        ultimoDia = DateSerial(CInt(strano), CInt(strmes), 1).AddMonths(1).AddDays(-1)
        strfechai = OBJSCORE.Getfecha(primerDia)
        strfechaf = OBJSCORE.Getfecha(ultimoDia)

        txtbitacora.Text += "Saldos de Inventario" & vbCrLf

        ' The inventory rows hang from the "GL" rows of the year: U_AcctCode is the account the
        ' kardex posts to (InvntAct) and U_Cuenta is the book account shown on the form.
        Select Case Generales.Motor
            Case "SQL"
                str_condition = "U_PkgID = 'GL' and U_ano = " & CInt(strano)
            Case "HANA"
                str_condition = """U_PkgID"" = 'GL' and ""U_ano"" = " & CInt(strano)
        End Select

        Try
            dtcuentas = OBJSCORE.GetCuentasAnalisis(str_condition)
            If dtcuentas.Rows.Count = 0 Then
                txtbitacora.Text += "No Existen Saldos Contables cargados para el año, FALTA Cargar Saldos Contables." & vbCrLf & vbCrLf
                Exit Sub
            End If
            For i = 0 To dtcuentas.Rows.Count - 1
                Dim sAcct As String = Trim(dtcuentas.Rows(i).Item("U_AcctCode").ToString)
                If Not cuentas.ContainsKey(sAcct) Then cuentas.Add(sAcct, dtcuentas.Rows(i))
            Next

            dtsaldos = OBJSCORE.GetSaldosIM(CInt(strano), strfechai, strfechaf)
        Catch ex As Exception
            App.MessageBox("Error : " & vbCrLf & ex.Message, 1, "Ok", "", "")
            txtbitacora.Text += "ERROR al cargar Saldos de Inventario" & vbCrLf & vbCrLf
            Exit Sub
        End Try

        If dtsaldos.Rows.Count = 0 Then
            txtbitacora.Text += "Nada en Rango para Saldos de Inventario." & vbCrLf & vbCrLf
            Exit Sub
        End If

        n = dtsaldos.Rows.Count - 1
        Try
            oProgressBar = App.StatusBar.CreateProgressBar("Espere...", n, True)
            oProgressBar.Text = "Cargando Saldos de Inventario, Espere ..."
            oProgressBar.Value = 0
        Catch ex As Exception
            App.MessageBox("No fue posible Crear Barra de Avance de Proceso " & ex.Message, 1, "Ok", "", "")
            If oProgressBar IsNot Nothing Then oProgressBar.Stop()
            oProgressBar = Nothing
            Exit Sub
        End Try

        Try
            For i = 0 To dtsaldos.Rows.Count - 1
                Dim fila As DataRow = dtsaldos.Rows(i)
                oProgressBar.Value = i
                oProgressBar.Text = "Cargando " & i & " de un total de " & dtsaldos.Rows.Count & " registros"

                Dim sStockAct As String = Trim(fila.Item("StockAct").ToString)
                If Not cuentas.ContainsKey(sStockAct) Then
                    Sin_Cuenta += 1
                    txtbitacora.Text += "Cta :(" & sStockAct & ") Art :(" & fila.Item("Articulo").ToString & ") Bod :(" & fila.Item("Bodega").ToString & ") sin Saldo Contable, no fue Cargado." & vbCrLf
                    Continue For
                End If
                Dim ctaGL As DataRow = cuentas(sStockAct)

                Dim Saldo As Decimal = 0
                Dim Unidades As Decimal = 0
                Dim Costo As Decimal = 0
                If Not IsDBNull(fila.Item("Saldo")) Then Saldo = fila.Item("Saldo")
                If Not IsDBNull(fila.Item("SaldoUnidades")) Then Unidades = fila.Item("SaldoUnidades")
                If Not IsDBNull(fila.Item("CostoUnit")) Then Costo = fila.Item("CostoUnit")

                ' Only the SQL Server query returns the branch of the movement; otherwise the row
                ' takes the branch of its "GL" row.
                Dim BPLId As Integer = -1
                If dtsaldos.Columns.Contains("BPLId") AndAlso IsNumeric(fila.Item("BPLId")) Then
                    BPLId = CInt(fila.Item("BPLId"))
                ElseIf IsNumeric(ctaGL.Item("U_BPLId")) Then
                    BPLId = CInt(ctaGL.Item("U_BPLId"))
                End If

                ' A positive balance goes to the debit column and a negative one to the credit
                ' column, as a positive amount.
                Dim Debito As Decimal = If(Saldo > 0, Saldo, 0D)
                Dim Credito As Decimal = If(Saldo < 0, -Saldo, 0D)

                ' numero and the flag are passed as 0 so that a failed insert returns 0 on both
                ' engines.
                If OBJSCORE.InsertZLIB(0, 0, CInt(strano), Trim(ctaGL.Item("U_Cuenta").ToString), sStockAct, "0", strfechaf, (i + 1), "N",
                                       Trim(ctaGL.Item("U_AcctName").ToString), "IM", Debito, Credito, Saldo,
                                       fila.Item("Articulo").ToString, Unidades, Costo, fila.Item("Bodega").ToString,
                                       " ", 0, "", 0, strfechaf, "Inventario", " ", "Saldo Inventario al " & ultimoDia.ToLongDateString, BPLId) = 0 Then
                    txtbitacora.Text += "Art :(" & fila.Item("Articulo").ToString & ") Bod :(" & fila.Item("Bodega").ToString & ") no fue Cargado." & vbCrLf
                Else
                    Contador_Registros += 1
                End If

                If i Mod 500 = 0 And i > 1 Then
                    App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                End If
            Next
            oProgressBar.Stop()
            oProgressBar = Nothing
        Catch ex As Exception
            App.MessageBox("Error : " & vbCrLf & ex.Message, 1, "Ok", "", "")
            If oProgressBar IsNot Nothing Then oProgressBar.Stop()
            oProgressBar = Nothing
            txtbitacora.Text += "ERROR al cargar Saldos de Inventario" & vbCrLf & vbCrLf
            Exit Sub
        End Try

        txtbitacora.Text += "(" & Contador_Registros & ") Registros Cargados de (" & dtsaldos.Rows.Count & ") Saldos de Inventario." & vbCrLf & vbCrLf
        dtsaldos = Nothing
        dtcuentas = Nothing
    End Sub
#End Region

#Region "Mantención Libro"
    ''' <summary>
    ''' Saves the analysis grid of form frmlibmnt for the account and year shown: the account's
    ''' non-"GL" rows of the year are replaced by the grid rows. Only the editable layouts ("LB"
    ''' and "IM") are saved; "AU" is view-only. Returns RTN_SUCCESS, or 0 when nothing was saved.
    ''' </summary>
    Private Function Actualiza_ZLIB(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim mtx As SAPbouiCOM.Matrix
        Dim oEdit As SAPbouiCOM.EditText
        Dim ano As Integer
        Dim cuenta, nombre As String
        Dim fechaFin As String
        Dim BPLId As Integer = -1
        Dim i As Integer
        Dim grabados As Integer = 0

        If ltipo <> "LB" And ltipo <> "IM" Then
            Return 0
        End If

        Try
            oForm = App.Forms.Item("frmlibmnt")
            oEdit = oForm.Items.Item("txtano").Specific
            ano = CInt(oEdit.String)
            oEdit = oForm.Items.Item("txtcta").Specific
            cuenta = Trim(oEdit.String)
            oEdit = oForm.Items.Item("txtdes").Specific
            nombre = Trim(oEdit.String)
            mtx = oForm.Items.Item("mtx").Specific
        Catch ex As Exception
            App.MessageBox("Error : " & vbCrLf & ex.Message, 1, "Ok", "", "")
            Return 0
        End Try

        If cuenta = "" Then
            App.MessageBox("Debe Seleccionar Cuenta", 1, "Ok", "", "")
            Return 0
        End If

        ' The rows are dated at the close of the year, like the cmdnew default of this form.
        fechaFin = "{d'" & Format(ano, "0000") & "-12-31'}"
        If IsNumeric(Branch) Then BPLId = CInt(Branch)

        Try
            OBJSCORE.DeleteZLIB_Analisis(ano, cuenta)

            For i = 1 To mtx.RowCount
                Dim c1, c2, c3, c4, c5, c6 As String
                oEdit = mtx.Columns.Item("col1").Cells.Item(i).Specific : c1 = Trim(oEdit.String)
                oEdit = mtx.Columns.Item("col2").Cells.Item(i).Specific : c2 = Trim(oEdit.String)
                oEdit = mtx.Columns.Item("col3").Cells.Item(i).Specific : c3 = Trim(oEdit.String)
                oEdit = mtx.Columns.Item("col4").Cells.Item(i).Specific : c4 = Trim(oEdit.String)
                oEdit = mtx.Columns.Item("col5").Cells.Item(i).Specific : c5 = Trim(oEdit.String)
                oEdit = mtx.Columns.Item("col6").Cells.Item(i).Specific : c6 = Trim(oEdit.String)

                ' col5 is the amount in both layouts, read the same way as the balance total of
                ' this form.
                Dim Monto As Decimal = If(c5 = "", 0D, CDec(c5))
                Dim Debito As Decimal = If(Monto > 0, Monto, 0D)
                Dim Credito As Decimal = If(Monto < 0, -Monto, 0D)

                Select Case ltipo
                    Case "LB"
                        ' col1 Tipo Item, col2 Fecha, col3 Número, col4 Rut, col6 Referencia.
                        Dim fechaDoc As String = fechaFin
                        If c2 <> "" Then fechaDoc = OBJSCORE.Getfecha(c2)
                        Dim Numero As Integer = CInt(Val(c3))
                        If OBJSCORE.InsertZLIB(0, 0, ano, cuenta, SyCuenta, Numero.ToString, fechaFin, i, "N", nombre, "LB",
                                               Debito, Credito, Monto, " ", 0, 0, " ", c4, 0, "", Numero, fechaDoc, c1, " ", c6, BPLId) <> 0 Then
                            grabados += 1
                        End If
                    Case "IM"
                        ' col1 Bodega, col2 Artículo, col3 Unidades, col4 Costo Unit, col6
                        ' Referencia.
                        Dim Unidades As Decimal = If(c3 = "", 0D, CDec(c3))
                        Dim Costo As Decimal = If(c4 = "", 0D, CDec(c4))
                        If OBJSCORE.InsertZLIB(0, 0, ano, cuenta, SyCuenta, "0", fechaFin, i, "N", nombre, "IM",
                                               Debito, Credito, Monto, c2, Unidades, Costo, c1, " ", 0, "", 0, fechaFin, "Inventario", " ", c6, BPLId) <> 0 Then
                            grabados += 1
                        End If
                End Select
            Next
        Catch ex As Exception
            App.MessageBox("Error : " & vbCrLf & ex.Message, 1, "Ok", "", "")
            Return 0
        End Try

        App.StatusBar.SetText("(" & grabados & ") Registros actualizados en Libro Inventario y Balance", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        Return RTN_SUCCESS
    End Function
#End Region

#Region "Imprime_Kardex"
    ''' <summary>
    ''' Reads the filters of form frmlibkar, fetches the stock ledger and opens the report. Returns
    ''' 0 when the dates are missing or nothing matches.
    ''' </summary>
    Private Function Imprime_Kardex(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim oEdit As SAPbouiCOM.EditText
        Dim oCheck As SAPbouiCOM.CheckBox
        Dim DESDE, HASTA, desde1, hasta1 As String
        Dim grupo, bodega, articulo As String
        Dim borrador, excelflag, fecctble As String
        Dim Titulo1, Titulo2, Titulo3 As String
        Dim dtKardex As New DataTable

        If gral_pricesys = "Y" Then
            CostoPorBodega = True
        Else
            CostoPorBodega = False
        End If

        Try
            oForm = App.Forms.Item("frmlibkar")
            oEdit = oForm.Items.Item("txtdesde").Specific
            DESDE = oEdit.String
            oEdit = oForm.Items.Item("txthasta").Specific
            HASTA = oEdit.String
            oEdit = oForm.Items.Item("txtgrupo").Specific
            grupo = Trim(oEdit.String)
            oEdit = oForm.Items.Item("txtbodega").Specific
            bodega = Trim(oEdit.String)
            oEdit = oForm.Items.Item("txtitem").Specific
            articulo = Trim(oEdit.String)

            oCheck = oForm.Items.Item("chkbor").Specific
            borrador = IIf(oCheck.Checked, "Y", "N")
            oCheck = oForm.Items.Item("chkexcel").Specific
            excelflag = IIf(oCheck.Checked, "Y", "N")
            oCheck = oForm.Items.Item("chkctble").Specific
            fecctble = IIf(oCheck.Checked, "Y", "N")
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            Return 0
        End Try

        If Trim(DESDE) = "" Or Trim(HASTA) = "" Then
            App.MessageBox("Debe Seleccionar Fecha.", 1, "Ok", "", "")
            Return 0
        End If

        ' "Todos" / "Todas" are the defaults of the filters and mean no filter. The warehouse only
        ' applies with cost by warehouse.
        If grupo = "Todos" Then grupo = ""
        If articulo = "Todos" Then articulo = ""
        If bodega = "Todas" Or Not CostoPorBodega Then bodega = ""

        desde1 = OBJSCORE.Getfecha(DESDE)
        hasta1 = OBJSCORE.Getfecha(HASTA)

        Try
            App.StatusBar.SetText("Generando Información...", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
            dtKardex = OBJSCORE.GetKardex(desde1, hasta1, bodega, articulo, CostoPorBodega, grupo, fecctble)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            Return 0
        End Try

        If dtKardex Is Nothing OrElse dtKardex.Rows.Count = 0 Then
            App.MessageBox("Nada en el rango especificado", 1, "Ok", "", "")
            Return 0
        End If

        If CostoPorBodega Then
            Titulo1 = " LIBRO KARDEX DE EXISTENCIAS (por Bodega)"
        Else
            Titulo1 = " LIBRO KARDEX DE EXISTENCIAS (por Empresa)"
        End If
        Titulo2 = "(Desde el : " & DESDE & "  Hasta el : " & HASTA & ")"
        Titulo3 = "Grupo : " & IIf(grupo = "", "Todos", grupo) & "   Artículo : " & IIf(articulo = "", "Todos", articulo)
        If CostoPorBodega Then Titulo3 &= "   Bodega : " & IIf(bodega = "", "Todas", bodega)

        Dim Reportes As New Report
        Reportes.dtt = dtKardex
        Reportes.ltipo = ltipo
        Reportes.excelflag = excelflag
        Reportes.empresa = BranchNombre
        Reportes.borrador = borrador
        Reportes.titulo1 = Titulo1
        Reportes.titulo2 = Titulo2
        Reportes.titulo3 = Titulo3
        Reportes.lbodega = IIf(bodega = "", "Todas", bodega)
        Reportes.fechaini = DESDE
        Reportes.CostoPorBodega = IIf(CostoPorBodega, "Y", "N")
        Reportes.OpenReport()

        Return RTN_SUCCESS
    End Function
#End Region

End Class
