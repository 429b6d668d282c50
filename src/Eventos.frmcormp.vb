' Loads the raw-material cost correction form for a chosen year and runs the correction when its
' OK button is clicked. The click handler passes the selected branch to SetSucursal, then calls
' the year-level routine. That routine stops if a closing record already exists for the year, and
' otherwise validates the correction factors before running the per-row correction. The per-row
' correction classifies each raw-material row as mixed, national or imported and adds to the
' shared counters MIXTOS, NACIONALES and IMPORTADAS, which are reported in a timestamped log file.
' Every step looks up the open form "frmcormp" by ID, so that form must stay open until the run
' ends.
Imports System.Xml
Imports System.IO
Imports SAPbouiCOM

Partial Public Class Eventos

#Region "Bits"

    ''' <summary>
    ''' Builds the form from frmcormp.srf beside the executable; if the batch actions fail to load,
    ''' the method returns silently and nothing is shown.
    ''' </summary>
    Private Sub Carga_pantalla_corrigeMp(ByVal tipo As String)
        Dim xmldoc As New XmlDocument
        Dim sPath As String
        Dim oForm As SAPbouiCOM.Form
        Dim xIndice As Integer
        Dim xCombo As SAPbouiCOM.ComboBox

        Try
            sPath = Windows.Forms.Application.StartupPath & "\frmcormp.srf"
            xmldoc.Load(sPath)
            Try
                App.LoadBatchActions(xmldoc.InnerXml)
            Catch ex As Exception
                Exit Sub
            End Try

            oForm = App.Forms.Item("frmcormp")
            ' Three user data sources are registered, but only txtano is bound to its edit field
            ' here.
            oForm.DataSources.UserDataSources.Add("txtano", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 254)
            oForm.DataSources.UserDataSources.Add("txtSuc", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("cmbranch", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)

            Dim oEdit As EditText = oForm.Items.Item("txtano").Specific
            oEdit.DataBind.SetBound(True, "", "txtano")

            oForm.Title = "Corrige Mater. Primas"

            xCombo = oForm.Items.Item("cmbranch").Specific

            Dim dt_result As New System.Data.DataTable
            ' The combo gets one entry per branch returned for UsuarioSap, using BPLId as value
            ' and NOMBRE as description; the first entry is preselected when there is any, so the
            ' OK handler can read a selection.
            dt_result = OBJSCORE.GetSucursalesUsuario(UsuarioSap)

            For xIndice = 0 To dt_result.Rows.Count - 1
                xCombo.ValidValues.Add(dt_result.Rows(xIndice).Item("BPLId").ToString(), dt_result.Rows(xIndice).Item("NOMBRE").ToString())
            Next

            If dt_result.Rows.Count > 0 Then
                xCombo.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If
            oForm.Items.Item("txtano").Click(BoCellClickType.ct_Regular)

            ' Branch controls are hidden unless sBranchActivo is "Y"; the combo still keeps its
            ' preselected first branch.
            If sBranchActivo <> "Y" Then
                oForm.Items.Item("txtSuc").Visible = False
                oForm.Items.Item("cmbranch").Visible = False
            End If

        Catch ex As Exception
            ' On any setup failure the form is closed, and the inner Try swallows the error raised
            ' if the form was never created.
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message)
            Try
                App.Forms.Item("frmcormp").Close()
            Catch
            End Try
            Exit Sub
        End Try

        oForm.Items.Item("txtano").Click(BoCellClickType.ct_Regular)
        ' The form becomes visible only after data sources, combo and visibility are all set.
        oForm.Visible = True
    End Sub

    Private Sub Admin_frmcormp(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)
        ' Acts only on the after-action click of cmdOK; every other event falls through untouched.
        If pVal.EventType = BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmcormp")
            Dim oCmb_branch As SAPbouiCOM.ComboBox = frm.Items.Item("cmbranch").Specific
            SetSucursal(oCmb_branch.Selected.Value.ToString)

            Dim Retorno As Integer = Inicia_correccion_mp("COR", FormUID, pVal, BubbleEvent)
            Actualizo = True

            Dim oButton As SAPbouiCOM.Button

            oButton = frm.Items.Item("cmdOK").Specific
            oButton.Caption = "OK"

            frm.Refresh()

            ' The completion message and close run whenever the routine returns, including when it
            ' stopped because the year was already closed.
            App.MessageBox("Proceso Corrección Materias Primas finalizado")
            App.Forms.Item("frmcormp").Close()
        Else
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Year-level driver: resets the counters, opens the log, checks for an existing closing,
    ''' validates factors, corrects, then writes the summary and opens it in Notepad.
    ''' </summary>
    Private Function Inicia_correccion_mp(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim Datos As New System.Data.DataTable
        Dim StMsg As String
        Dim xmsg As System.Windows.Forms.TextBox
        Dim aviso As Integer
        Dim existe_correcion As Boolean
        Dim sw As StreamWriter
        Dim m_local As String = ""
        Dim m_sist As String = ""

        ' Reset so the summary reports only this run; Corrige_materias_primas adds to these
        ' counters.
        MIXTOS = 0
        NACIONALES = 0
        IMPORTADAS = 0

        m_local = gral_MainCurncy
        m_sist = m_local

        ' CostoPorBodega is set from gral_pricesys here and read later by Corrige_materias_primas.
        If gral_pricesys = "Y" Then
            CostoPorBodega = True
        Else
            CostoPorBodega = False
        End If

        Dim oFact As New XmlDocument
        Dim sPath As String

        ' The parts are zero-padded and include the date.
        Dim st_milisecond As String = System.DateTime.Now.ToString("yyyyMMddHHmmssfff")

        Try
            ' The timestamp format yields 17 digits, so the log is StrPathBit plus "Bit_mp", those
            ' digits and ".txt"; False overwrites any same-named file.
            sw = New StreamWriter(StrPathBit & "Bit_mp" & st_milisecond & ".txt", False)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
            If sw IsNot Nothing Then sw.Close()
            Exit Function
        End Try

        Try
        ' The TextBox is never displayed; it serves as a text buffer whose Text becomes the log
        ' content.
        xmsg = New System.Windows.Forms.TextBox
        xmsg.Multiline = True

        Dim oForm_corr As SAPbouiCOM.Form = App.Forms.Item("frmcormp")
        Dim oEdit As EditText = oForm_corr.Items.Item("txtano").Specific

        ' The year text is converted implicitly to Integer; a non-numeric entry throws and ends in
        ' the outer Catch.
        Dim ano_actual As Integer = oEdit.String

        aviso = ano_actual

        Datos = OBJSCORE.GetZCIN1_valida_cierre(ano_actual)

        ' Any row returned means the correction for the year is already recorded; the run is
        ' abandoned and the still-empty log deleted.
        If Datos.Rows.Count <> 0 Then
            existe_correcion = True
        Else
            existe_correcion = False
        End If

        If existe_correcion Then
            MessageBox.Show("Proceso correccion actualizado para año seleccionado", "Proceso Correc. Materias Primas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            sw.Close()
            File.Delete(StrPathBit & "Bit_mp" & st_milisecond & ".txt")
        Else
            xmsg.Text = ""
            xmsg.Text = "Estadísticas del Proceso : " & vbCrLf & vbCrLf
            xmsg.Text &= "Año de Proceso : " & aviso & vbCrLf
            xmsg.Text &= "Validando factores de Correción por Moneda : " & vbCrLf & vbCrLf
            System.Windows.Forms.Application.DoEvents()

            ' The correction runs only if Valida_factores_zcin1 accepts the factors for the year
            ' and local currency; otherwise the log records the abort.
            If Valida_factores_zcin1(ano_actual, m_local, xmsg) = True Then
                xmsg.Text &= "Inicio Corrección Materias Primas : " & vbCrLf & vbCrLf
                xmsg.ScrollToCaret()
                System.Windows.Forms.Application.DoEvents()

                ' Both currency arguments are the main currency here.
                Corrige_materias_primas(ano_actual, m_local, m_sist)
                xmsg.Text &= "Mixtos Actualizados     =  : " & MIXTOS & vbCrLf
                xmsg.Text &= "Nacionales Actualizados =  : " & NACIONALES & vbCrLf
                xmsg.Text &= "Importados Actualizados =  : " & IMPORTADAS & vbCrLf & vbCrLf
            Else
                xmsg.Text &= "Error en factores, proceso será abortado. Verifique y vuelva a ejecutar" & vbCrLf
                xmsg.Text &= "Fin validación de Factores de Corrección" & vbCrLf & vbCrLf & vbCrLf
            End If

            StMsg = "Fin Proceso" & vbCrLf

            xmsg.Text &= StMsg
            ' The whole buffer is written once and the writer closed before Notepad opens the
            ' file, so the content is on disk.
            sw.WriteLine(xmsg.Text)
            sw.Close()

            'Se abre con el Bloc de Notas de Windows.
            Shell("Notepad.exe " & StrPathBit & "Bit_mp" & st_milisecond & ".txt", AppWinStyle.MaximizedFocus)

            xmsg.SelectionStart = xmsg.Text.Length
            xmsg.ScrollToCaret()
            System.Windows.Forms.Application.DoEvents()

            Datos.Clear()
            GC.Collect()
        End If
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok", "", "")
        Finally
            ' Runs on every path, so the writer is closed even after an exception.
            sw.Close()
        End Try
    End Function

    ''' <summary>
    ''' Corrects each row returned by Getzcin1_MP for the year, then regularizes rows from
    ''' Getzcin1_MP_costo_menor_a_1 whose corrected cost differs from unit cost by less than one.
    ''' </summary>
    Function Corrige_materias_primas(ByVal ano As Integer, ByVal moneda_local As String, ByVal moneda_cia As String)
        Dim Datos_mp1 As New System.Data.DataTable
        Dim xmsg As New System.Windows.Forms.TextBox
        xmsg.Multiline = True
        Dim cardtype As String
        Dim itemcode As String
        Dim fecha_primer_sem As Date
        Dim fecha_segundo_sem As Date

        Dim p As Long
        Dim tipo As String
        Dim r_imp As Integer
        Dim tipo_mov As Integer
        Dim Dialog As DialogResult
        Dim xcount As Integer

        Dim ano_anterior As Integer
        ' For year N, the first date is 30 June of N and the second is 31 December of N-1.
        ano_anterior = (ano - 1)

        fecha_primer_sem = DateSerial(ano, 6, 30)
        fecha_segundo_sem = DateSerial(ano_anterior, 12, 31)

        Dim linea As Integer = 0

        Dim oForm_corr As SAPbouiCOM.Form = App.Forms.Item("frmcormp")
        Dim oItem As SAPbouiCOM.Item = oForm_corr.Items.Item("txtmsj")
        Dim oEdit As EditText = oItem.Specific

        Dim pasa As Integer = 0

        Datos_mp1 = OBJSCORE.Getzcin1_MP(itemcode, ano)

        If Datos_mp1.Rows.Count <> 0 Then

            For p = 0 To (Datos_mp1.Rows.Count - 1)

                oForm_corr = App.Forms.Item("frmcormp")
                oItem = oForm_corr.Items.Item("txtmsj")
                oEdit = oItem.Specific

                oEdit.String = "Corrigiendo Materias Primas......." & p

                ' From Version_SQL 882000 upward, rows 500, 1000 and so on pause six seconds and
                ' drop pending timer messages; lower versions never pause.
                If Version_SQL < 882000 Then
                Else
                    If p Mod 500 = 0 And p > 1 Then
                        Threading.Thread.Sleep(6000)
                        App.RemoveWindowsMessage(BoWindowsMessageType.bo_WM_TIMER, True)
                    End If

                End If

                ' A negative quantity is clamped to 0 in the table row itself before the row is
                ' handed to the correction routines.
                If Datos_mp1.Rows(p).Item("U_Qty") < 0 Then
                    Datos_mp1.Rows(p).Item("U_Qty") = 0
                End If

                tipo = Datos_mp1.Rows(p).Item("U_origin")

                ' And binds tighter than Or, so this reads (origin neither N nor I) Or (both costs
                ' non-zero): origin "N" with costs 5 and 3 takes the mixed path, origin "N" with
                ' U_F_UntCst 0 takes the national path. VB And/Or do not short-circuit, so both
                ' cost columns are always read.
                If tipo <> "N" And tipo <> "I" Or (Datos_mp1.Rows(p).Item("U_N_UniCst") <> 0 And Datos_mp1.Rows(p).Item("U_F_UntCst") <> 0) Then
                    tipo_mov = 1
                    ' Mixed path: all three routines run with tipo_mov 1, but only the mixed
                    ' result is counted.
                    Corrige_MP_Nacionales(Datos_mp1, p, fecha_primer_sem, fecha_segundo_sem, tipo, tipo_mov, ano, OBJSCORE)
                    Corrige_MP_Importadas(Datos_mp1, p, fecha_primer_sem, fecha_segundo_sem, tipo, tipo_mov, ano, OBJSCORE)
                    MIXTOS += Corrige_MP_Mixtas(Datos_mp1, p, fecha_primer_sem, fecha_segundo_sem, tipo, tipo_mov, ano, moneda_cia, OBJSCORE)
                Else
                    tipo_mov = 0
                    If tipo = "N" Then   ' compras nacionales
                        r_imp = Corrige_MP_Nacionales(Datos_mp1, p, fecha_primer_sem, fecha_segundo_sem, tipo, tipo_mov, ano, OBJSCORE)
                        ' A result of -1 ends the whole function at once, skipping the
                        ' regularization pass and leaving the counters as accumulated so far.
                        If r_imp = -1 Then Exit Function
                        NACIONALES += r_imp
                    Else
                        ' Only origin "I" can reach here, since other origins took the mixed path.
                        tipo = "I"
                        r_imp = Corrige_MP_Importadas(Datos_mp1, p, fecha_primer_sem, fecha_segundo_sem, tipo, tipo_mov, ano, OBJSCORE)
                        If r_imp = -1 Then Exit Function
                        IMPORTADAS += r_imp
                    End If
                End If

            Next

            oForm_corr = App.Forms.Item("frmcormp")
            oItem = oForm_corr.Items.Item("txtmsj")
            oEdit = oItem.Specific

            oEdit.String = "Regularizando costos Materias Primas......."
            Threading.Thread.Sleep(6000)
            App.RemoveWindowsMessage(BoWindowsMessageType.bo_WM_TIMER, True)

            Dim bodega As String
            ' Not costing by warehouse starts bodega empty, but each row below overwrites it with
            ' U_Wh.
            If CostoPorBodega = False Then
                bodega = ""
            End If

            Datos_mp1 = OBJSCORE.Getzcin1_MP_costo_menor_a_1(itemcode, ano)

            If Datos_mp1.Rows.Count <> 0 Then
                For p = 0 To (Datos_mp1.Rows.Count - 1)

                    oForm_corr = App.Forms.Item("frmcormp")
                    oItem = oForm_corr.Items.Item("txtmsj")
                    oEdit = oItem.Specific

                    oEdit.String = "Regularizando costos Materias Primas......." & p
                    bodega = Datos_mp1.Rows(p).Item("U_Wh")
                    itemcode = Datos_mp1.Rows(p).Item("U_ItemCode")

                    Dim cordef As Decimal
                    Dim xcosto As Decimal
                    Dim xcanti As Decimal
                    Dim xdif As Decimal

                    xcosto = Datos_mp1.Rows(p).Item("U_UnitCost")
                    cordef = Datos_mp1.Rows(p).Item("U_C_UntCst")
                    xcanti = Datos_mp1.Rows(p).Item("U_Balance")
                    ' Example: U_C_UntCst 10.4 and U_UnitCost 10 give a difference of 0.4, inside
                    ' (-1, 1) and non-zero, so the cost is updated to 10 with U_Balance as
                    ' quantity; a difference of exactly 0 or 1 is skipped.
                    xdif = cordef - xcosto

                    If xdif > -1 And xdif < 1 And xdif <> 0 Then
                        cordef = xcosto
                        xcount = OBJSCORE.update_costo_iguales(ano, bodega, itemcode, CType(xcosto, Double), CType(xcanti, Double))
                    End If

                Next
            End If

        End If

        ' Reached only when no row returned -1.
        Datos_mp1.Clear()
        GC.Collect()
    End Function

End Class
