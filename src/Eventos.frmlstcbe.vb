' Builds and runs a posting-summary screen for inventory cost correction on the SAP Business One
' UI API. Carga_frmlstcbe loads the form from an .srf file, binds the date and branch fields and
' fills the branch list. Admin_frmlstcbe handles the OK click: it stores the chosen branch, runs
' Imprime_frmlstcbe and closes the form. Imprime_frmlstcbe takes the year from the bound date and
' queries item cost rows for that year. It nets each row's cost difference into per-account
' balances and opens a draft report from them. All three share class-level state such as OBJSCORE,
' sBranchActivo, uso_cuenta_ampliada, CostoPorBodega and the status-thread fields.
Imports System.Threading
Imports System.Xml

Partial Public Class Eventos

#Region "frmlstcbe"

    Private Sub Carga_frmlstcbe(ByVal tipo As String)
        Dim oXmlDoc As New XmlDocument
        Dim sPath As String
        Dim frml As SAPbouiCOM.Form
        Try
            ' The form layout is read from an .srf file beside the executable, so that file must
            ' ship with the add-on.
            sPath = System.Windows.Forms.Application.StartupPath & "\frmlstcbe.srf"
            oXmlDoc.Load(sPath)

            Try
                ' If the batch load fails, the method leaves silently without any message, and the
                ' form is never looked up or shown.
                Me.App.LoadBatchActions(oXmlDoc.InnerXml)
            Catch ex As Exception
                Exit Sub
            End Try

            'Get the userDataSources object of the form
            frml = App.Forms.Item("frmlstcbe")
            ' These user data sources must exist before SetBound, because the edit text binds to
            ' "txtdesde" by its name; Imprime_frmlstcbe later reads the date back from this same
            ' source.
            frml.DataSources.UserDataSources.Add("txtdesde", SAPbouiCOM.BoDataType.dt_DATE)
            frml.DataSources.UserDataSources.Add("cmbranch", SAPbouiCOM.BoDataType.dt_SHORT_TEXT)
            Dim itxtdesde As SAPbouiCOM.EditText = frml.Items.Item("txtdesde").Specific
            Dim fecha As String = itxtdesde.String
            itxtdesde.DataBind.SetBound(True, "", "txtdesde")
            frml.Title = "Resumen Contabilizacion Correc. Monetaria"

            Dim cmbranch As SAPbouiCOM.ComboBox = frml.Items.Item("cmbranch").Specific


            Dim rsbranch As New DataTable
            Dim i As Integer
            ' Each branch row gives a BPLId, which becomes the combo value passed to SetSucursal,
            ' and a NOMBRE, which becomes the shown description.
            rsbranch = OBJSCORE.GetSucursalesUsuario(UsuarioSap)
            For i = 0 To rsbranch.Rows.Count - 1
                cmbranch.ValidValues.Add(rsbranch.Rows(i).Item("BPLId").ToString(), rsbranch.Rows(i).Item("NOMBRE").ToString())
            Next
            ' The first branch is selected by index so the OK handler has a value to read; with no
            ' rows nothing is selected.
            If rsbranch.Rows.Count > 0 Then cmbranch.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)


            frml.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            ' Branch selection is hidden unless branches are active, but the combo still holds its
            ' first entry, and that entry is what the OK handler passes on.
            If sBranchActivo <> "Y" Then
                frml.Items.Item("txtSuc").Visible = False

                frml.Items.Item("cmbranch").Visible = False
            End If
        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok", "", "")
            ' On a load error the half-built form is closed so it is not left open in the client.
            If frml IsNot Nothing Then frml.Close()
            Exit Sub
        End Try


        frml.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        frml.Visible = True

    End Sub

    ''' <summary>
    ''' Acts only on the post-action click of cmdOK; every other event falls through unchanged. frm
    ''' here is not declared locally, so this writes a class-level field.
    ''' </summary>
    Private Sub Admin_frmlstcbe(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)
        'boton de ok
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmlstcbe")

            Dim cmbranch As SAPbouiCOM.ComboBox = frm.Items.Item("cmbranch").Specific
            ' The branch is set before the summary runs, so later queries and the report's branch
            ' name reflect the choice.
            SetSucursal(cmbranch.Selected.Value.ToString())

            Dim i As Integer
            ' The returned value is 1 after a full run and 0 if reading the date fails.
            i = Imprime_frmlstcbe(FormUID, pVal, BubbleEvent)

            'boton de ok
            Actualizo = True
            Dim boton As SAPbouiCOM.Button
            boton = CType(frm.Items.Item("cmdOK").Specific, SAPbouiCOM.Button)
            boton.Caption = "OK"
            frm.Refresh()

            App.MessageBox("Proceso Resumen Contabilización Finalizado...", 1, "Ok", "", "")
            App.Forms.Item(FormUID).Close()
        Else

        End If

    End Sub

    ''' <summary>
    ''' Reads the date, queries cost rows for its year, accumulates per-account balances and opens
    ''' the report; the pVal and BubbleEvent parameters are not used in the body.
    ''' </summary>
    Private Function Imprime_frmlstcbe(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim frm As SAPbouiCOM.Form
        Dim itxtdesde As SAPbouiCOM.EditText

        Dim fecha_d As String

        frm = App.Forms.Item("frmlstcbe")
        Dim datasource As SAPbouiCOM.UserDataSources

        datasource = frm.DataSources.UserDataSources
        fecha_d = datasource.Item("txtdesde").Value

        Dim Entity As String = "CBE"

        Try
            itxtdesde = frm.Items.Item("txtdesde").Specific
            ' Writes the bound date back into the field and the source so both hold the same value
            ' before it is parsed.
            itxtdesde.String = fecha_d
            datasource.Item("txtdesde").Value = fecha_d
        Catch ex As Exception
            App.MessageBox(ex.Message)
            Exit Function
        End Try

        Dim fecha_char As String
        fecha_char = OBJSCORE.Getfecha(fecha_d)
        ' Getfecha returns a fixed-layout string, and the year, month and day are cut out of it at
        ' positions 4, 9 and 12.
        Dim ano As Integer = CInt(Mid(fecha_char, 4, 4))
        Dim mes_d As Integer = CInt(Mid(fecha_char, 9, 2))
        Dim dia_d As Integer = CInt(Mid(fecha_char, 12, 2))
        Dim title13 As String = ""

        Dim Compañia As String = gral_CompnyName
        If gral_pricesys = "Y" Then
            CostoPorBodega = True
        Else
            CostoPorBodega = False

        End If
        ' The date is parsed again with CDate and normalized through its short-date form, so
        ' fecha_d and ano come from the same reformatted string.
        Dim fecha As Date = CDate(fecha_d)

        fecha_char = OBJSCORE.Getfecha(fecha.ToShortDateString)
        fecha_d = fecha_char
        ano = CInt(Mid(fecha_char, 4, 4))

        Dim x As Long
        Dim item As String = ""
        Dim cuentaoff As String = ""
        Dim cuentaR As String = ""
        Dim cuentaS As String = ""

        Dim dataTableR As New System.Data.DataTable("CMBTE")
        Dim myDataColumn As DataColumn = New DataColumn
        Dim PrimaryKeyColumns(0) As DataColumn
        myDataColumn = dataTableR.Columns.Add("U_Cuenta", GetType(String))
        dataTableR.Columns.Add("U_Saldo", GetType(Decimal))
        dataTableR.Columns.Add("U_Tipo", GetType(Integer))
        ' U_Cuenta is made unique and set as the primary key so Rows.Find can look up an account's
        ' running balance.
        dataTableR.Constraints.Add("clave", myDataColumn, True)
        PrimaryKeyColumns(0) = dataTableR.Columns("U_Cuenta")
        dataTableR.PrimaryKey = PrimaryKeyColumns
        dataTableR.AcceptChanges()


        Dim title11, title12 As String
        title11 = " RESUMEN DE CONTABILIZACION"
        title12 = "(Fecha de proceso : " & fecha_d & ")"

        threadADO_FormUID = "frmlstcbe"
        ' A background STA thread runs ProcesaStatusParalelo while the query blocks, and clearing
        ' the flag then aborting it ends that status display; any abort error is swallowed.
        bProcessADOActive = True
        ProcessADOThread = New Threading.Thread(AddressOf ProcesaStatusParalelo)
        ProcessADOThread.SetApartmentState(ApartmentState.STA)
        ProcessADOThread.Start()

        Dim rsComp As New Data.DataTable
        ' The expanded-account query is used when uso_cuenta_ampliada is not "N", and both queries
        ' take the year and the per-warehouse costing flag.
        If uso_cuenta_ampliada = "N" Then
            rsComp = OBJSCORE.GetZCIN1_Actcorr((ano), (CostoPorBodega))
        Else
            rsComp = OBJSCORE.GetZCIN1_Actcorr_ampliada((ano), (CostoPorBodega))
        End If


        bProcessADOActive = False
        Try
            ProcessADOThread.Abort()
        Catch ex As Exception
        End Try

        If rsComp.Rows.Count <> 0 Then

            Dim hay As Boolean = False
            Dim tope As Integer = 0

            While hay = False

                Dim i As Integer
                ' The inner counter only feeds the progress text, so it counts 1 to 200 and
                ' restarts, while tope is the real row index.
                For i = 1 To 200
                    frm = App.Forms.Item("frmlstcbe")
                    Dim txtmsj As SAPbouiCOM.EditText = frm.Items.Item("txtmsj").Specific

                    txtmsj.String = "Generando comprobante ....." & CStr(i)

                    ' GLMethod picks the account set: "L" uses the tw_ columns, "C" the tb_
                    ' columns, anything else the ow_ columns.
                    Select Case CStr(rsComp.Rows(tope).Item("GLMethod"))
                        Case "L"
                            cuentaS = rsComp.Rows(tope)("tw_stk_rval").ToString()
                            cuentaoff = rsComp.Rows(tope)("tw_stk_off").ToString()
                            cuentaR = rsComp.Rows(tope)("tw_BalInvntAc").ToString()
                        Case "C"
                            cuentaS = rsComp.Rows(tope)("tb_stk_rval").ToString()
                            cuentaoff = rsComp.Rows(tope)("tb_stk_off").ToString()
                            cuentaR = rsComp.Rows(tope)("tb_BalInvntAc").ToString()
                        Case Else
                            cuentaS = rsComp.Rows(tope)("ow_stk_rval").ToString()
                            cuentaoff = rsComp.Rows(tope)("ow_stk_off").ToString()
                            cuentaR = rsComp.Rows(tope)("ow_BalInvntAc").ToString()
                    End Select
                    ' If the revaluation or offset account is still empty, the ow_, then tw_, then
                    ' tb_ accounts are tried in turn, and each attempt overwrites all three
                    ' accounts.
                    If cuentaS = "" Or cuentaoff = "" Then
                        cuentaR = rsComp.Rows(tope)("ow_BalInvntAc").ToString()
                        cuentaS = rsComp.Rows(tope)("ow_stk_rval").ToString()
                        cuentaoff = rsComp.Rows(tope)("ow_stk_off").ToString()
                    End If
                    If cuentaS = "" Or cuentaoff = "" Then
                        cuentaS = rsComp.Rows(tope)("tw_stk_rval").ToString()
                        cuentaoff = rsComp.Rows(tope)("tw_stk_off").ToString()
                        cuentaR = rsComp.Rows(tope)("tw_BalInvntAc").ToString()
                    End If
                    If cuentaS = "" Or cuentaoff = "" Then
                        cuentaR = rsComp.Rows(tope)("tb_BalInvntAc").ToString()
                        cuentaS = rsComp.Rows(tope)("tb_stk_rval").ToString()
                        cuentaoff = rsComp.Rows(tope)("tb_stk_off").ToString()
                    End If
                    ' With expanded accounts on, the ow_ accounts always win, whatever the
                    ' GLMethod or fallbacks chose.
                    If uso_cuenta_ampliada = "Y" Then
                        cuentaR = rsComp.Rows(tope)("ow_BalInvntAc").ToString()
                        cuentaS = rsComp.Rows(tope)("ow_stk_rval").ToString()
                        cuentaoff = rsComp.Rows(tope)("ow_stk_off").ToString()
                    End If


                    item = CStr(rsComp.Rows(tope)("U_ItemCode"))
                    'TRAE EL COSTO UNITARIO



                    Dim costopost As Decimal = rsComp.Rows(tope)("U_C_UntCst")
                    Dim UnitCost As Decimal = rsComp.Rows(tope)("U_UnitCost")
                    Dim saldoac As Decimal
                    ' Example: new unit cost 12.5, old 10 and quantity 4 give 10, which goes to
                    ' the revaluation account cuentaS; new cost 8 gives -8, which goes to the
                    ' offset account cuentaoff. Zero also takes the offset branch.
                    saldoac = CDec((costopost - UnitCost) * rsComp.Rows(tope)("U_Qty"))
                    Dim Row As DataRow
                    If saldoac > 0 Then 'en costo en menos 
                        Row = dataTableR.Rows.Find(cuentaS)
                        If Row Is Nothing Then
                            ' U_Tipo is set only when an account is first inserted, with 1 for
                            ' revaluation or offset and 0 for the balance account, so a later hit
                            ' on that account keeps its first type.
                            dataTableR.Rows.Add(cuentaS, saldoac, 1)
                        Else
                            Row("U_Saldo") += saldoac
                        End If
                    Else
                        Row = dataTableR.Rows.Find(cuentaoff)
                        If Row Is Nothing Then
                            dataTableR.Rows.Add(cuentaoff, saldoac, 1)
                        Else

                            Row("U_Saldo") += saldoac
                        End If
                    End If
                    ' The balance account gets the opposite sign, so each row adds x and -x and
                    ' the U_Saldo column always sums to zero.
                    saldoac = saldoac * -1
                    Row = dataTableR.Rows.Find(cuentaR)
                    If Row Is Nothing Then
                        dataTableR.Rows.Add(cuentaR, saldoac, 0)
                    Else
                        Row("U_Saldo") += saldoac
                    End If
                    ' The loop ends after the last row, when tope + 1 equals the row count.
                    If rsComp.Rows.Count = (tope + 1) Then

                        hay = True
                        Exit For
                    Else
                        tope = tope + 1
                    End If

                Next
            End While

            If dataTableR.Rows.Count <> 0 Then
                'titulos del reporte
                Dim _Report As New Report
                title11 = "RESUMEN CONTABILIZACION "
                ' The report titles use the processing year instead of the full date shown in the
                ' earlier title12.
                title12 = "(Año de proceso : " & ano & ")"
                title13 = ""
                _Report.dtt = dataTableR
                _Report.ltipo = Entity
                _Report.ano = ""
                _Report.excelflag = "N"
                _Report.empresa = Compañia

                If sBranchActivo = "Y" Then
                    _Report.sucursal = "Sucursal : " & BranchNombre

                Else
                    _Report.sucursal = " "

                End If
                ' The report is always opened as a draft with Excel output off.
                _Report.borrador = True
                _Report.titulo1 = title11

                _Report.titulo2 = title12
                _Report.titulo3 = title13
                _Report.LCostoPorBodega = "N"
                _Report.empresa = Compañia
                _Report.OpenReport()
            Else
                App.MessageBox("Nada en el rango especificado", 1, "Ok", "", "")

            End If


        Else
            App.MessageBox("Nada en el rango especificado", 1, "Ok", "", "")
        End If

        ' Reached after every path except the date-read failure, which returns the default 0.
        Return 1

    End Function


#End Region

End Class
