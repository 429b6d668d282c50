' Posts a year-end inventory cost correction from the frmactcor form. It checks the process date,
' loads one row per item (or per item and warehouse) with the corrected and the current unit cost
' for the year, and resolves revaluation accounts for every row. Posting starts only if every row
' passes that check. The REV choice creates Material Revaluation documents in batches, and the VCH
' choice nets the amounts per account into one journal entry. Report text builds up in an
' off-screen text box, then goes to a timestamped log file that is opened in Notepad, while long
' queries run beside a helper thread started through shared fields.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Threading

Partial Public Class Eventos

#Region "Procesos"
    ''' <summary>
    ''' Works only on the form with UID "frmactcor", whatever FormUID holds. Every exit path closes
    ''' the log writer before it leaves. The function never assigns its own return value.
    ''' </summary>
    Private Function Procesa_frmactcor(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer

        Dim oForm As SAPbouiCOM.Form = App.Forms.Item("frmactcor")
        Dim oDBDataSource As SAPbouiCOM.UserDataSources = oForm.DataSources.UserDataSources
        Dim FechaHasta As SAPbouiCOM.EditText
        ' The date typed by the user is read from the user data source and written back into the
        ' txtdesde edit text. The same string is then checked with IsDate and parsed.
        Dim val As String = oDBDataSource.Item("txtdesde").Value
        FechaHasta = oForm.Items.Item("txtdesde").Specific
        FechaHasta.String = val
        Dim oCombo As SAPbouiCOM.ComboBox
        oCombo = oForm.Items.Item("cmbTipo").Specific
        Dim a_transa As SAPbouiCOM.CheckBox
        a_transa = oForm.Items.Item("chk_transa").Specific
        ' Read once, at the start. When checked, the REV posting runs inside a single DI API
        ' transaction, so a failed document rolls back the ones before it.
        Dim Val_transa As Boolean = a_transa.Checked
        Dim oItemAddR1 As SAPbouiCOM.Item
        Dim txtmsj As SAPbouiCOM.EditText
        oItemAddR1 = oForm.Items.Item("txtmsj")
        txtmsj = oItemAddR1.Specific
        Dim ArchiveBitacora As StreamWriter
        Dim bOk As Boolean
        bOk = False
        Dim er As Long
        ' The log name joins the zero-padded date and time. For example, 5 March 2026 at
        ' 9:05:03.007 gives "Bit_ac20260305090503007.txt".
        Dim sFile As String = DateTime.Now.ToString("yyyyMMddHHmmssfff")
        Try
            ' The writer is opened with append set to False, so each run writes to a new file.
            ' StrPathBit must end with a path separator, because the name is added straight onto
            ' it.
            ArchiveBitacora = New StreamWriter(StrPathBit & "Bit_ac" & sFile & ".txt", False)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            If ArchiveBitacora IsNot Nothing Then ArchiveBitacora.Close()
            Exit Function
        End Try

        ' This multi-line text box is never placed on a form. It serves as a buffer that gathers
        ' the report text, which is later written to the log in a single WriteLine.
        Dim txt_msj As New Windows.Forms.TextBox
        txt_msj.Multiline = True

        Dim odtDocsEnc As New DataTable
        Dim odtDocsDet As New DataTable
        Dim TCbalan As String
        Dim Fechahoy As Date = Today

        If Not IsDate(val) Then
            App.MessageBox("Fecha de proceso no valida", 1, "Ok", "", "")
            ArchiveBitacora.Close()
            Exit Function
        End If
        Dim fecha_Proceso As Date = CDate(val)
        ' Both dates go through OBJSCORE.Getfecha, so they share one string format before they are
        ' compared and sliced.
        Dim fecha1 As String = OBJSCORE.Getfecha(fecha_Proceso.ToShortDateString)
        Dim fechactual As String = OBJSCORE.Getfecha(Fechahoy.ToShortDateString)

        ' This compares the two Getfecha strings as text, not as Date values.
        If fecha1 > fechactual Then

            App.MessageBox("Fecha de proceso NO debe ser mayor a la fecha actual", 1, "Ok", "", "")
            ArchiveBitacora.Close()
            Exit Function

        Else
            Dim ANO_PRO As Integer, Mes_pro As Integer, dia_pro As Integer
            ' The year, month and day are cut from fixed character positions (4–7, 9–10 and 12–13)
            ' of the Getfecha string. A change to that format would break these three lines and
            ' DateSerial further down.
            ANO_PRO = Mid(fecha1, 4, 4)
            Mes_pro = Mid(fecha1, 9, 2)
            dia_pro = Mid(fecha1, 12, 2)

            ' The parts are joined as yyyyMMdd, so month 3 and day 5 append "0305".
            Dim fech_proc As String = ANO_PRO & Format(Mes_pro, "00") & Format(dia_pro, "00")
            Dim mensaje As Integer
            ' When the year is not the previous calendar year, the user must confirm. Button 2
            ' ("No") ends the run.
            If Not ANO_PRO = Today.Year - 1 Then
                mensaje = App.MessageBox("()Usted va a contabilizar el proceso en el año actual. ? ", 2, "Si", "No")
                If mensaje = 2 Then
                    ArchiveBitacora.Close()
                    Exit Function
                End If
            End If
            Try
                ' The helper thread runs ProcesaStatusParalelo while OBJSCORE's blocking query
                ' runs. The shared field bProcessADOActive is set before the thread starts and
                ' cleared after the query returns. The thread is then aborted, and any error from
                ' the abort is ignored.
                threadADO_FormUID = "frmactcor"
                bProcessADOActive = True
                ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                ProcessADOThread.Start()
                ' The rows returned here stand for items whose costing method is not average. An
                ' empty result skips the question below.
                odtDocsEnc = OBJSCORE.GetZCIN1_TIPO_COSTEO(ANO_PRO, CostoPorBodega)
                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch ex2 As Exception
                End Try
            Catch ex2 As Exception
                bProcessADOActive = False
            End Try
            ' If any such rows came back, the user decides whether to go on. Button 2 stops the
            ' run before anything is posted.
            If odtDocsEnc.Rows.Count <> 0 Then
                mensaje = App.MessageBox("Existen Items con costeo distinto a promedio (Average). Desea Continuar? ", 2, "Si", "No")
                If mensaje = 2 Then
                    ArchiveBitacora.Close()
                    Exit Function
                End If
            End If


            txt_msj.Text = ""
            txt_msj.Text = "Estadísticas del Proceso : " & vbNewLine & vbNewLine
            txt_msj.Text += "Año de Proceso : " & ANO_PRO & vbNewLine
            txt_msj.Text += "Contabilizacion Corrección por Monetaria Inventario " & vbNewLine & vbNewLine

            txt_msj.Text += "Tipo Contabilización : " & oCombo.Selected.Description & vbNewLine & vbNewLine
            Windows.Forms.Application.DoEvents()

            Dim Database As String
            Database = gral_CompnyName
            ' Sets CostoPorBodega before the main query. It decides whether rows carry their own
            ' U_Wh warehouse or whether GetBodegactcorr looks one up for each item.
            If gral_pricesys = "Y" Then
                CostoPorBodega = True
            Else
                CostoPorBodega = False

            End If
            Dim obds As SAPbobsCOM.Company
            obds = diCnn
            Dim i As Long = 0, fila As Long = 0, MesIni As Integer = 0, GrabaJE As Integer = 0
            Dim renglon As Long = 0
            Dim bo_reporta As Boolean = False
            Dim Tipo_canal As String = "P"
            Dim oLines1 As SAPbobsCOM.JournalEntries_Lines
            Dim MetodoCosteo As String
            Dim fila_CMBTE As Integer = 0
            ' Holds one row per GL account in the VCH case. The unique constraint and primary key
            ' on U_Cuenta let Rows.Find add amounts into an existing row, so an account used by
            ' many items gets a single journal line. U_Tipo is 1 for revaluation accounts and 0
            ' for inventory balance accounts.
            Dim OCMBTE As DataTable = New DataTable("CMBTE")
            Dim column As DataColumn = New DataColumn
            Dim pk(0) As DataColumn
            column = OCMBTE.Columns.Add("U_Cuenta", GetType(System.String))
            OCMBTE.Columns.Add("U_Saldo", GetType(System.Decimal))
            OCMBTE.Columns.Add("U_Tipo", GetType(System.Int32))
            OCMBTE.Constraints.Add("clave", column, True)
            pk(0) = OCMBTE.Columns("U_Cuenta")
            OCMBTE.PrimaryKey = pk
            OCMBTE.AcceptChanges()

            Dim ItemCode As String = ""
            Dim bodega As String = ""
            Dim ctaORT As String = ""
            Dim ctaOFF As String = ""
            Dim ProcesaCorrecto As Boolean = True
            Try
                threadADO_FormUID = "frmactcor"
                bProcessADOActive = True
                ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                ProcessADOThread.Start()
                ' When uso_cuenta_ampliada is "N", the plain query is used. Any other value
                ' selects the extended-account query.
                If uso_cuenta_ampliada = "N" Then
                    odtDocsEnc = OBJSCORE.GetZCIN1_Actcorr(ANO_PRO, CostoPorBodega)
                Else
                    odtDocsEnc = OBJSCORE.GetZCIN1_Actcorr_ampliada(ANO_PRO, CostoPorBodega)
                End If
                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch ex2 As Exception
                End Try
            Catch ex2 As Exception
                bProcessADOActive = False
                App.MessageBox(ex2.Message, 1, "Ok", "", "")
                ArchiveBitacora.Close()
                Exit Function
            End Try
            If odtDocsEnc Is Nothing Then
                ArchiveBitacora.Close()
                Exit Function
            End If
            If odtDocsEnc.Rows.Count <> 0 Then
                ' This first pass only validates and posts nothing. It checks every row, even
                ' after an error, so the log lists every faulty item at once.
                For i = 0 To odtDocsEnc.Rows.Count - 1
                    oForm = App.Forms.Item("frmactcor")
                    txtmsj = oForm.Items.Item("txtmsj").Specific
                    txtmsj.String = "Validando Corrección monetaria, Espere..." & i
                    ' The run pauses for six seconds at rows 500, 1000, 1500 and so on, then
                    ' clears pending UI timer messages. The check i > 1 skips row 0.
                    If i Mod 500 = 0 And i > 1 Then
                        System.Threading.Thread.Sleep(6000)
                        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                    End If
                    MetodoCosteo = odtDocsEnc.Rows(i).Item("GLMethod")
                    ctaORT = ""
                    ctaOFF = ""
                    ' Accounts follow the GLMethod of the row: "L" uses the tw_ columns, "C" uses
                    ' the tb_ columns, and any other value uses the ow_ columns. The fallbacks
                    ' below try ow, then tw, then tb. For example, a "C" row with blank tb
                    ' accounts ends up with ow accounts, or with tw accounts if ow is blank as
                    ' well.
                    If MetodoCosteo = "L" Then
                        ctaORT = odtDocsEnc.Rows(i).Item("tw_stk_rval").ToString
                        ctaOFF = odtDocsEnc.Rows(i).Item("tw_stk_off").ToString
                    Else
                        If MetodoCosteo = "C" Then
                            ctaORT = odtDocsEnc.Rows(i).Item("tb_stk_rval").ToString
                            ctaOFF = odtDocsEnc.Rows(i).Item("tb_stk_off").ToString
                        Else
                            ctaORT = odtDocsEnc.Rows(i).Item("ow_stk_rval").ToString
                            ctaOFF = odtDocsEnc.Rows(i).Item("ow_stk_off").ToString
                        End If
                    End If

                    If ctaORT = "" Or ctaOFF = "" Then
                        ctaORT = odtDocsEnc.Rows(i).Item("ow_stk_rval").ToString
                        ctaOFF = odtDocsEnc.Rows(i).Item("ow_stk_off").ToString
                    End If
                    If ctaORT = "" Or ctaOFF = "" Then
                        ctaORT = odtDocsEnc.Rows(i).Item("tw_stk_rval").ToString
                        ctaOFF = odtDocsEnc.Rows(i).Item("tw_stk_off").ToString
                    End If
                    If ctaORT = "" Or ctaOFF = "" Then
                        ctaORT = odtDocsEnc.Rows(i).Item("tb_stk_rval").ToString
                        ctaOFF = odtDocsEnc.Rows(i).Item("tb_stk_off").ToString
                    End If

                    ' With extended accounts switched on, the ow accounts replace the result of
                    ' the fallback chain.
                    If uso_cuenta_ampliada = "Y" Then
                        TCbalan = odtDocsEnc.Rows(fila_CMBTE).Item("ow_BalInvntAc").ToString
                        ctaORT = odtDocsEnc.Rows(i).Item("ow_stk_rval").ToString
                        ctaOFF = odtDocsEnc.Rows(i).Item("ow_stk_off").ToString
                    End If
                    ItemCode = odtDocsEnc.Rows(i).Item("U_ItemCode").ToString
                    ' Single quotes are doubled, so "A'B" becomes "A''B". The escaped code is what
                    ' gets passed to GetBodegactcorr and written to the log.
                    ItemCode = Replace(ItemCode, "'", "''")

                    Dim costoCM As Decimal = odtDocsEnc.Rows(i).Item("U_C_UntCst")
                    Dim costoANT As Decimal = odtDocsEnc.Rows(i).Item("U_UnitCost")

                    If CostoPorBodega Then
                        bodega = odtDocsEnc.Rows(i).Item("U_Wh")
                    Else
                        bodega = OBJSCORE.GetBodegactcorr(ItemCode)
                    End If

                    ' A row fails when an account, the warehouse or the item code is blank, or
                    ' when both costs are zero. A row that has one cost of zero and one nonzero
                    ' passes.
                    If ctaORT = "" Or ctaOFF = "" Or bodega = "" Or ItemCode = "" Or (costoCM = 0 And costoANT = 0) Then
                        txt_msj.Text += "Error en Item : " & ItemCode & "  Bodega: " & bodega & "  Costo Correg.: " & costoCM & "  Costo Actual : " & costoANT & vbNewLine
                        Windows.Forms.Application.DoEvents()
                        If ctaORT = "" Then
                            ' "En blanco" only affects this logging pass. Posting reads the
                            ' accounts again from the row.
                            ctaORT = "En blanco"
                            txt_msj.Text += "Cuenta incremento en blanco" & vbNewLine
                        End If
                        If ctaOFF = "" Then
                            ctaOFF = "En blanco"
                            txt_msj.Text += "Cuenta decremento en blanco" & vbNewLine
                        End If
                        Windows.Forms.Application.DoEvents()
                        ProcesaCorrecto = False
                    End If
                Next i
            End If

            ' Any failed row stops the run before posting. The gathered errors are written to the
            ' log, which is then opened in Notepad.
            If Not ProcesaCorrecto Then
                ArchiveBitacora.WriteLine(txt_msj.Text)
                ArchiveBitacora.Close()
                Shell("Notepad.exe " & StrPathBit & "Bit_ac" & sFile & ".txt", AppWinStyle.MaximizedFocus, False)
                txt_msj.SelectionStart = txt_msj.Text.Length
                txt_msj.ScrollToCaret()
                Windows.Forms.Application.DoEvents()
                Exit Function
            End If

            ' MaxAdON caps the number of lines in each revaluation document. Its default is 400.
            Dim MaxAdON As Integer = 400
            Dim BPLId As String = " "
            Dim sFileR As String
            sFileR = Application.StartupPath & "\CM.TXT"
            ' The cap comes from the first three characters of the first line of CM.TXT in the
            ' application startup folder. For example, "250 lines" gives 250. An empty file keeps
            ' 400, and text that does not convert becomes 0.
            Dim objReader As System.IO.StreamReader = New System.IO.StreamReader(sFileR, System.Text.Encoding.Default)
            If Not (objReader.Peek() = -1) Then
                Dim objResults As Object
                objResults = objReader.ReadLine()
                Try
                    MaxAdON = Mid(objResults, 1, 3)
                Catch ex As Exception
                    MaxAdON = 0
                End Try

            Else
                MaxAdON = 400
            End If
            objReader.Close()

            ' Any value outside 1 to 999, including 0 from a failed conversion, falls back to 400.
            If MaxAdON <= 0 Or MaxAdON > 999 Then
                MaxAdON = 400
            End If
            ' fila_CMBTE is the cursor into odtDocsEnc. In REV it carries over from one document
            ' to the next, so each batch starts where the previous one stopped.
            fila_CMBTE = 0
            Select Case oCombo.Selected.Value
                Case "REV"
                    If odtDocsEnc.Rows.Count <> 0 And ProcesaCorrecto Then
                        Dim oMtData As SAPbobsCOM.MaterialRevaluation
                        Dim oMtData_lines As SAPbobsCOM.MaterialRevaluation_lines
                        Dim bandera As Boolean = False
                        Dim lRetCode As Integer
                        oMtData = obds.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oMaterialRevaluation)


                        ' The transaction is started once, before all batches. It is committed
                        ' after the loop, or rolled back on the first failed Add.
                        If Val_transa Then obds.StartTransaction()
                        ' Each pass builds one revaluation document. bandera becomes True only
                        ' when the last row is placed. For example, 1000 rows with a cap of 400
                        ' give documents of 400, 400 and 200 lines.
                        While Not bandera

                            oMtData = obds.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oMaterialRevaluation)
                            oMtData.Comments = "Correccion Monetaria " & ANO_PRO
                            oMtData.DocDate = DateSerial(ANO_PRO, Mes_pro, dia_pro)
                            oMtData.TaxDate = DateSerial(ANO_PRO, Mes_pro, dia_pro)
                            oMtData.JournalMemo = "Corrección Monetaria " & ANO_PRO
                            ' When branches are active, the document takes the branch of its first
                            ' row, and its Series comes from the first row GetNNM1 returns for
                            ' that branch.
                            If sBranchActivo = "Y" Then
                                BPLId = odtDocsEnc.Rows(fila_CMBTE).Item("U_BPLId").ToString
                                odtDocsDet = OBJSCORE.GetNNM1(BPLId)
                                If odtDocsDet.Rows.Count <> 0 Then
                                    oMtData.Series = odtDocsDet(0).Item("Series").ToString
                                End If
                            End If
                            ' InflationRevaluation is set only when Version_SQL is 881000 or more.
                            If Version_SQL >= 881000 Then
                                oMtData.InflationRevaluation = SAPbobsCOM.BoYesNoEnum.tYES
                            End If

                            oMtData_lines = oMtData.Lines
                            For fila = 1 To MaxAdON
                                ' A change of branch ends the batch early without moving the
                                ' cursor, so the row with the new branch opens the next document.
                                ' Every document then holds a single branch.
                                If BPLId <> odtDocsEnc.Rows(fila_CMBTE).Item("U_BPLId").ToString And sBranchActivo = "Y" Then
                                    BPLId = odtDocsEnc.Rows(fila_CMBTE).Item("U_BPLId").ToString
                                    Exit For
                                End If
                                renglon += 1
                                oForm = App.Forms.Item("frmactcor")
                                oItemAddR1 = oForm.Items.Item("txtmsj")
                                txtmsj = oItemAddR1.Specific
                                txtmsj.String = "Actualizando Corrección monetaria, Espere..." & renglon
                                MetodoCosteo = odtDocsEnc.Rows(fila_CMBTE).Item("GLMethod")
                                If MetodoCosteo = "L" Then
                                    ctaORT = odtDocsEnc.Rows(fila_CMBTE).Item("tw_stk_rval").ToString
                                    ctaOFF = odtDocsEnc.Rows(fila_CMBTE).Item("tw_stk_off").ToString
                                Else
                                    If MetodoCosteo = "C" Then
                                        ctaORT = odtDocsEnc.Rows(fila_CMBTE).Item("tb_stk_rval").ToString
                                        ctaOFF = odtDocsEnc.Rows(fila_CMBTE).Item("tb_stk_off").ToString
                                    Else
                                        ctaORT = odtDocsEnc.Rows(fila_CMBTE).Item("ow_stk_rval").ToString
                                        ctaOFF = odtDocsEnc.Rows(fila_CMBTE).Item("ow_stk_off").ToString
                                    End If
                                End If

                                If ctaORT = "" Or ctaOFF = "" Then
                                    ctaORT = odtDocsEnc.Rows(fila_CMBTE).Item("ow_stk_rval").ToString
                                    ctaOFF = odtDocsEnc.Rows(fila_CMBTE).Item("ow_stk_off").ToString
                                End If
                                If ctaORT = "" Or ctaOFF = "" Then
                                    ctaORT = odtDocsEnc.Rows(fila_CMBTE).Item("tw_stk_rval").ToString
                                    ctaOFF = odtDocsEnc.Rows(fila_CMBTE).Item("tw_stk_off").ToString
                                End If
                                If ctaORT = "" Or ctaOFF = "" Then
                                    ctaORT = odtDocsEnc.Rows(fila_CMBTE).Item("tb_stk_rval").ToString
                                    ctaOFF = odtDocsEnc.Rows(fila_CMBTE).Item("tb_stk_off").ToString
                                End If

                                ItemCode = odtDocsEnc.Rows(fila_CMBTE).Item("U_ItemCode")
                                Dim costoCM As Decimal = odtDocsEnc.Rows(fila_CMBTE).Item("U_C_UntCst")
                                Dim costoANT As Decimal = odtDocsEnc.Rows(fila_CMBTE).Item("U_UnitCost")
                                Dim DiffCosto As Decimal = costoCM - costoANT
                                If CostoPorBodega Then
                                    bodega = odtDocsEnc.Rows(fila_CMBTE).Item("U_Wh")
                                Else
                                    bodega = OBJSCORE.GetBodegactcorr(ItemCode)
                                End If
                                ' The lines object already holds one line. Lines are added only
                                ' from the second row on, and SetCurrentLine(fila - 1) then
                                ' selects the line just added.
                                If fila > 1 Then
                                    oMtData_lines.Add()
                                End If

                                ' A per-unit difference strictly between -1 and 1 only triggers a
                                ' warning. The line is still added to the document.
                                If DiffCosto > -1 And DiffCosto < 1 Then
                                    App.MessageBox("Codigo con Diff < a 1 " & ItemCode & ":" & DiffCosto, 1, "Ok", "", "")

                                End If

                                oMtData_lines.SetCurrentLine(fila - 1)
                                oMtData_lines.ItemCode = ItemCode
                                ' Price receives the corrected unit cost, not the difference, so
                                ' the document revalues the item to costoCM.
                                oMtData_lines.Price = costoCM
                                If CostoPorBodega Then
                                    oMtData_lines.WarehouseCode = bodega
                                End If
                                oMtData_lines.RevaluationDecrementAccount = ctaOFF
                                oMtData_lines.RevaluationIncrementAccount = ctaORT

                                ' The last row sets bandera and leaves the loop before the cursor
                                ' moves, so the While loop ends after this document is added.
                                If odtDocsEnc.Rows.Count = fila_CMBTE + 1 Then
                                    bandera = True
                                    Exit For
                                End If
                                fila_CMBTE += 1
                            Next fila

                            lRetCode = oMtData.Add()
                            oMtData_lines = Nothing
                            ' A failed Add shows the DI API error. With a transaction, everything
                            ' is rolled back and the loop ends. Without one, the rows of this
                            ' batch have already been passed, so the next pass goes on with the
                            ' following rows.
                            If Not lRetCode = 0 Then
                                Dim sError As String
                                obds.GetLastError(lRetCode, sError)

                                Windows.Forms.MessageBox.Show(ItemCode & "Error DI-API : " & lRetCode & System.Environment.NewLine & " Desc: " & sError, ItemCode, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                If Val_transa Then
                                    If obds.InTransaction Then
                                        obds.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                    End If
                                    Exit While
                                End If
                            Else

                                ' er counts the documents added successfully. The log reports it
                                ' as the number of vouchers posted.
                                er += 1

                            End If
                            ' After each successful document, the loop pauses for six seconds and
                            ' clears pending UI timer messages before it builds the next batch.
                            If lRetCode = 0 Then
                                System.Threading.Thread.Sleep(6000)
                                App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                            End If

                        End While
                        ' This commits only if the transaction is still open. The rollback path
                        ' has already closed it.
                        If Val_transa Then
                            If obds.InTransaction Then
                                obds.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                            End If
                        End If
                    End If
                    txt_msj.Text += "comprobantes contabilizados : " & er & vbNewLine
                    Windows.Forms.Application.DoEvents()
                    ArchiveBitacora.WriteLine(txt_msj.Text)
                    ArchiveBitacora.Close()
                    Shell("Notepad.exe " & StrPathBit & "Bit_ac" & sFile & ".txt", AppWinStyle.MaximizedFocus, False)

                    txt_msj.SelectionStart = txt_msj.Text.Length
                    txt_msj.ScrollToCaret()
                    Windows.Forms.Application.DoEvents()
                    ' The rows are cleared once posting and logging are finished.
                    odtDocsEnc.Clear()
                    GC.Collect()
                Case "VCH"
                    If odtDocsEnc.Rows.Count <> 0 And ProcesaCorrecto Then
                        txt_msj.Text += "comprobante IFRS contabilizado : " & vbNewLine & vbNewLine
                        Dim bLine As Boolean = False
                        fila_CMBTE = 0
                        ' Builds no documents. Each row adds its rounded amount into the
                        ' per-account table in OCMBTE.
                        For fila_CMBTE = 0 To odtDocsEnc.Rows.Count - 1
                            oForm = App.Forms.Item("frmactcor")
                            oItemAddR1 = oForm.Items.Item("txtmsj")
                            txtmsj = oItemAddR1.Specific
                            txtmsj.String = "Actualizando Corrección monetaria IFRS, Espere..." & GrabaJE
                            ' The account rules and fallbacks follow those of the validation pass.
                            ' Here the inventory balance account in TCbalan also comes from the
                            ' same group of columns as the chosen accounts.
                            MetodoCosteo = odtDocsEnc.Rows(fila_CMBTE).Item("GLMethod")
                            If MetodoCosteo = "L" Then
                                ctaORT = odtDocsEnc.Rows(fila_CMBTE).Item("tw_stk_rval").ToString
                                ctaOFF = odtDocsEnc.Rows(fila_CMBTE).Item("tw_stk_off").ToString
                                TCbalan = odtDocsEnc.Rows(fila_CMBTE).Item("tw_BalInvntAc").ToString
                            Else
                                If MetodoCosteo = "C" Then
                                    ctaORT = odtDocsEnc.Rows(fila_CMBTE).Item("tb_stk_rval").ToString
                                    ctaOFF = odtDocsEnc.Rows(fila_CMBTE).Item("tb_stk_off").ToString
                                    TCbalan = odtDocsEnc.Rows(fila_CMBTE).Item("tb_BalInvntAc").ToString
                                Else
                                    ctaORT = odtDocsEnc.Rows(fila_CMBTE).Item("ow_stk_rval").ToString
                                    ctaOFF = odtDocsEnc.Rows(fila_CMBTE).Item("ow_stk_off").ToString
                                    TCbalan = odtDocsEnc.Rows(fila_CMBTE).Item("ow_BalInvntAc").ToString
                                End If
                            End If

                            If ctaORT = "" Or ctaOFF = "" Then
                                TCbalan = odtDocsEnc.Rows(fila_CMBTE).Item("ow_BalInvntAc").ToString
                                ctaORT = odtDocsEnc.Rows(fila_CMBTE).Item("ow_stk_rval").ToString
                                ctaOFF = odtDocsEnc.Rows(fila_CMBTE).Item("ow_stk_off").ToString
                            End If

                            If ctaORT = "" Or ctaOFF = "" Then
                                ctaORT = odtDocsEnc.Rows(fila_CMBTE).Item("tw_stk_rval").ToString
                                ctaOFF = odtDocsEnc.Rows(fila_CMBTE).Item("tw_stk_off").ToString
                                TCbalan = odtDocsEnc.Rows(fila_CMBTE).Item("tw_BalInvntAc").ToString
                            End If

                            If ctaORT = "" Or ctaOFF = "" Then
                                TCbalan = odtDocsEnc.Rows(fila_CMBTE).Item("tb_BalInvntAc").ToString
                                ctaORT = odtDocsEnc.Rows(fila_CMBTE).Item("tb_stk_rval").ToString
                                ctaOFF = odtDocsEnc.Rows(fila_CMBTE).Item("tb_stk_off").ToString
                            End If


                            ItemCode = odtDocsEnc.Rows(fila_CMBTE).Item("U_ItemCode")
                            Dim costoCM As Decimal = odtDocsEnc.Rows(fila_CMBTE).Item("U_C_UntCst")
                            Dim costoANT As Decimal = odtDocsEnc.Rows(fila_CMBTE).Item("U_UnitCost")
                            ' The amount is the difference in unit cost times the quantity,
                            ' rounded to whole units. For example, (12.40 - 10.00) × 5 gives 12.
                            Dim DiffCosto As Decimal = Math.Round((costoCM - costoANT) * odtDocsEnc.Rows(fila_CMBTE).Item("U_Qty"), 0)


                            If CostoPorBodega Then
                                bodega = odtDocsEnc.Rows(fila_CMBTE).Item("U_Wh")
                            Else
                                bodega = OBJSCORE.GetBodegactcorr(ItemCode)
                            End If


                            Dim ROW_cuenta As DataRow
                            ROW_cuenta = OCMBTE.Rows.Find(ctaORT)
                            ' A positive amount is added to the increase account. A zero or
                            ' negative amount is added to the decrease account.
                            If DiffCosto > 0 Then
                                If ROW_cuenta Is Nothing Then
                                    OCMBTE.Rows.Add(ctaORT, DiffCosto, 1)
                                Else
                                    ROW_cuenta.Item("U_Saldo") += DiffCosto
                                End If
                            Else
                                ROW_cuenta = OCMBTE.Rows.Find(ctaOFF)
                                If ROW_cuenta Is Nothing Then
                                    OCMBTE.Rows.Add(ctaOFF, DiffCosto, 1)
                                Else
                                    ROW_cuenta.Item("U_Saldo") += DiffCosto
                                End If

                            End If
                            ' The negated amount is added to the balance account. Each row
                            ' therefore adds d and -d, and the U_Saldo values of the whole table
                            ' always sum to zero.
                            DiffCosto = DiffCosto * -1
                            ROW_cuenta = OCMBTE.Rows.Find(TCbalan)
                            If ROW_cuenta Is Nothing Then
                                OCMBTE.Rows.Add(TCbalan, DiffCosto, 0)
                            Else
                                ROW_cuenta.Item("U_Saldo") += DiffCosto
                            End If
                        Next
                        ' An empty table means no amounts were collected, and the user is told so.
                        If OCMBTE.Rows.Count <> 0 Then
                            Try
                                txtmsj.String = "Generando Comprobante Contable, Espere..."
                                Dim oJournal As SAPbobsCOM.JournalEntries = obds.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oJournalEntries)
                                bLine = False
                                oJournal = obds.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oJournalEntries)
                                oJournal.Memo = "Correccion Monetaria " & ANO_PRO
                                ' U_Libro is set when the user field exists. Any error while
                                ' setting it is ignored.
                                Try
                                    oJournal.UserFields.Fields.Item("U_Libro").Value = "01TR"
                                Catch ex As Exception

                                End Try

                                oJournal.ReferenceDate = DateSerial(ANO_PRO, Mes_pro, dia_pro)
                                oLines1 = oJournal.Lines
                                Dim SaldoDebe As Double = 0.0
                                Dim SaldoHaber As Double = 0.0

                                ' Each row of the table becomes one journal line and one line in
                                ' the log report. A positive balance becomes a credit and a
                                ' negative one a debit. In the example, the increase account gets
                                ' a credit of 12 and the balance account a debit of 12.
                                For renglon = 0 To OCMBTE.Rows.Count - 1
                                    txtmsj.String = "Generando Comprobante Contable, Espere..." & renglon & " De " & OCMBTE.Rows.Count
                                    txt_msj.Text += "Cuenta : " & vbTab & OCMBTE.Rows(renglon).Item("U_Cuenta").ToString & vbTab & vbTab
                                    txt_msj.Text += "Monto  : " & vbTab & Format(Math.Round(OCMBTE.Rows(renglon).Item("U_Saldo"), 0), "#,##0.00") & vbNewLine

                                    oLines1.SetCurrentLine(renglon)
                                    oLines1.AccountCode = OCMBTE.Rows(renglon).Item("U_Cuenta").ToString
                                    If OCMBTE.Rows(renglon).Item("U_Saldo") > 0 Then
                                        SaldoHaber += Math.Abs(OCMBTE.Rows(renglon).Item("U_Saldo"))
                                        oLines1.Credit = Math.Abs(OCMBTE.Rows(renglon).Item("U_Saldo"))
                                        oLines1.Debit = 0
                                    Else
                                        oLines1.Debit = Math.Abs(OCMBTE.Rows(renglon).Item("U_Saldo"))
                                        oLines1.Credit = 0
                                        SaldoDebe += Math.Abs(OCMBTE.Rows(renglon).Item("U_Saldo"))
                                    End If

                                    oLines1.LineMemo = "Corr. Monetaria " & ANO_PRO

                                    ' A new line is added after every row except the last, so the
                                    ' journal ends with exactly as many lines as the table has
                                    ' rows.
                                    If renglon < OCMBTE.Rows.Count - 1 Then

                                        oLines1.Add()
                                    Else
                                        Dim DeBeHaber As Double = SaldoDebe - SaldoHaber
                                        Select Case True
                                            Case DeBeHaber > 0
                                                oLines1.Debit = SaldoHaber * -1
                                            Case DeBeHaber < 0
                                                oLines1.Credit = SaldoDebe * -1
                                        End Select

                                        Exit For
                                    End If

                                Next
                                ' Only one journal entry is posted. A nonzero return shows the DI
                                ' API error and is counted nowhere.
                                GrabaJE = oJournal.Add
                                oLines1 = Nothing
                                If Not GrabaJE = 0 Then
                                    Dim sError As String
                                    obds.GetLastError(GrabaJE, sError)
                                    Windows.Forms.MessageBox.Show(ItemCode & "Error DI-API : " & GrabaJE & System.Environment.NewLine & " Desc: " & sError, ItemCode, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Else

                                    er += 1

                                    ' The tax kardex update runs only after the journal is posted,
                                    ' and only when gKardexIFRS is set and both user tables are
                                    ' found. It takes the yyyyMMdd date in fech_proc. The row
                                    ' count it returns replaces the value in GrabaJE for display.
                                    If gKardexIFRS Then
                                        If (OBJSCORE.Verifica_Existe_Tabla_Usuario("OINM") And OBJSCORE.Verifica_Existe_Tabla_Usuario("OITW")) Then
                                            txtmsj.String = "Generando Revaluacion en Kardex Tributario (@OINM), Espere..."
                                            Try
                                                threadADO_FormUID = "frmactcor"
                                                bProcessADOActive = True
                                                ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                                ProcessADOThread.Start()
                                                GrabaJE = OBJSCORE.ActualizaCosto_OITW_OINM_IFRS(ANO_PRO, CostoPorBodega, fech_proc)
                                                bProcessADOActive = False
                                                Try
                                                    ProcessADOThread.Abort()
                                                Catch ex6 As Exception
                                                End Try
                                            Catch ex6 As Exception
                                                bProcessADOActive = False
                                            End Try

                                            txtmsj.String = "Registros Creados en (@OINM) : " & GrabaJE
                                            txt_msj.Text += vbNewLine & vbNewLine & "Registros Actualizados en Kardex Tributario (@OINM)  : " & Format(GrabaJE, "#,##0") & vbNewLine
                                        End If

                                    End If
                                End If
                                Windows.Forms.Application.DoEvents()
                                ' In the VCH case, the log is written and opened only in this
                                ' branch. The path with no data below writes it without opening
                                ' Notepad.
                                ArchiveBitacora.WriteLine(txt_msj.Text)
                                ArchiveBitacora.Close()
                                Shell("Notepad.exe " & StrPathBit & "Bit_ac" & sFile & ".txt", AppWinStyle.MaximizedFocus, False)
                                txt_msj.SelectionStart = txt_msj.Text.Length
                                txt_msj.ScrollToCaret()
                                Windows.Forms.Application.DoEvents()
                                odtDocsEnc = Nothing
                                OCMBTE = Nothing
                            Catch ex As Exception
                                System.Windows.Forms.MessageBox.Show(ex.ToString)
                                ArchiveBitacora.Close()
                                Exit Function
                            End Try
                        Else
                            App.MessageBox("Nada en el rango especificado", 1, "Ok", "", "")
                        End If

                    Else
                        ArchiveBitacora.WriteLine(txt_msj.Text)
                        ArchiveBitacora.Close()
                        App.MessageBox("Nada en el rango especificado", 1, "Ok", "", "")
                    End If
            End Select
            ' This final close also runs on paths that have already closed the writer. Closing a
            ' StreamWriter a second time has no effect.
            ArchiveBitacora.Close()
        End If

    End Function

#End Region
End Class
