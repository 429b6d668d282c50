' Builds a customer, supplier or general-ledger auxiliary report from the filters entered on a SAP
' Business One form and opens it. Imprime_AuxiliarC reads the form's dates, account, code,
' checkboxes and date-basis combo, and builds title and parameter strings from them. It asks
' OBJSCORE for an opening-balance table and for the movement rows. The balance table goes into the
' class-level dttSALDO, which this method shares with the rest of Eventos. In historical mode one
' movement table goes through an IncorporaSaldos routine; in analytic mode rows are fetched in
' three sets by the sign of Doctotal and handed to an AnalizaPagos routine. A non-empty result is
' passed with the titles to a Report object; an empty one only shows a message.
Imports System.Xml
Imports System.Data.SqlClient

Partial Public Class Eventos

#Region "Imprime analisis cuentas corrientes"
    ''' <summary>
    ''' ltipo picks the report: CXC and PXC filter by account and code, CXR and PXR by RUT code, and
    ''' MXC by ledger account. Any other value matches no branch, so dttAuxiliar stays the empty
    ''' table created below and the user sees the nothing-in-range message.
    ''' </summary>
    Private Function Imprime_AuxiliarC(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer

        ' This flag is passed only to the customer queries (GetAROPNFIL); the supplier and ledger
        ' queries take no decimals argument.
        Dim decimales As Boolean = OBJSCORE.Imprime_decimales
        Dim dession As String
        Dim dtitullib As String
        Dim lfecha_hora As String
        Dim lparams As String
        Dim lhistorico As String
        Dim lnumerodesde As String
        Dim lnumerohasta As String
        Dim lcodigo As String
        Dim lcuenta As String
        Dim titulo1 As String
        Dim lTituloLib As String
        Dim xhis As String
        Dim xopc As String
        Dim xtipotexto As String
        Dim lhasnull As Boolean
        Dim dtt As DataTable
        ' The movement tables start as new empty tables, so the Rows.Count checks further down
        ' work even when a branch fetches nothing into them.
        Dim dttAuxiliar As New DataTable
        Dim dttAuxiliarNeg As New DataTable
        Dim dttAuxiliarPos As New DataTable
        Dim dttAuxiliarCero As New DataTable
        Dim dttAuxiliarTotal As New DataTable
        Dim lmes As String
        Dim lanno As String
        Dim lmoneda As String
        Dim ldesde As String
        Dim lhasta As String
        Dim lcuenta2 As String
        Dim lcodigo2 As String
        Dim oForm As SAPbouiCOM.Form
        Dim chk_Hist As SAPbouiCOM.CheckBox
        Dim chk_Excel As SAPbouiCOM.CheckBox
        Dim txt_desde As SAPbouiCOM.EditText
        Dim txt_hasta As SAPbouiCOM.EditText
        Dim txt_Cuen As SAPbouiCOM.EditText
        Dim txt_Codi As SAPbouiCOM.EditText
        Dim Shis As String
        Dim lExcel As String
        Dim oComboBo As SAPbouiCOM.ComboBox
        Dim sporte As String
        Dim Svencido As Boolean

        ' The form is found through pVal.FormUID, not through the FormUID parameter.
        oForm = App.Forms.Item(pVal.FormUID)
        chk_Hist = oForm.Items.Item("chkhis").Specific
        chk_Excel = oForm.Items.Item("chkexcel").Specific
        txt_desde = oForm.Items.Item("txtdesde").Specific
        txt_hasta = oForm.Items.Item("txthasta").Specific
        txt_Cuen = oForm.Items.Item("txtcta").Specific
        txt_Codi = oForm.Items.Item("txtcod").Specific

        ldesde = txt_desde.String
        lhasta = txt_hasta.String
        lcuenta2 = txt_Cuen.String
        lcodigo2 = txt_Codi.String

        ' The combo's selected value chooses the date basis: "D" is labelled as selection by
        ' document date, and any other value as selection by accounting date.
        oComboBo = oForm.Items.Item("txtpor").Specific

        App.StatusBar.SetText("Generando Información XML...", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)

        ' "Y" means historical mode, with one query per report, and "N" means analytic mode, with
        ' three queries split by sign; the same flag is later passed to the report.
        If chk_Hist.Checked = True Then
            Shis = "Y"
        Else
            Shis = "N"
        End If

        If chk_Excel.Checked = True Then
            lExcel = "Y"
        Else
            lExcel = "N"
        End If

        lTituloLib = gral_CompnyName

        ' Both dates are converted by OBJSCORE.Getfecha before they go into any query, while the
        ' raw text stays in the printed parameter line.
        lnumerodesde = OBJSCORE.Getfecha(ldesde)
        lnumerohasta = OBJSCORE.Getfecha(lhasta)

        xtipotexto = oComboBo.Selected.Value

        Select Case ltipo
            Case "CXC", "PXC"
                If ltipo = "CXC" Then
                    titulo1 = "AUXILIAR CLIENTES POR CUENTA-CLIENTE"
                Else
                    titulo1 = "AUXILIAR PROVEEDORES POR CUENTA-PROVEEDOR"
                End If
                ' The entry "Todas" and an empty box both become an empty string, which is passed
                ' to the queries as no account filter and printed as "Todas".
                If lcuenta2 = "Todas" Or Trim(lcuenta2) = "" Then
                    lcuenta = ""
                Else
                    lcuenta = Trim(lcuenta2)
                End If

                If lcodigo2 = "Todos" Or Trim(lcodigo2) = "" Then
                    lcodigo = ""
                Else
                    lcodigo = Trim(lcodigo2)
                End If

                ' For example, with a blank account, code "C100" and historical mode, the line
                ' reads "Parámetros : Desde el <desde> al <hasta> -  Cuenta : Todas - Código :
                ' C100 - Tipo : Histórico".
                lparams = "Parámetros : Desde el " & ldesde & " al " & lhasta & " -  Cuenta : "

                If lcuenta = "" Then
                    lparams += "Todas - Código : "
                Else
                    lparams += lcuenta & " - Código : "
                End If

                If lcodigo = "" Then
                    lparams += "Todos"
                Else
                    lparams += lcodigo
                End If

                If Shis = "Y" Then
                    lparams += " - Tipo : Histórico"
                Else
                    lparams += " - Tipo : Analítico"
                End If

                ' Only the CXC and PXC reports add the date-basis suffix to the issue-date line;
                ' the RUT and ledger reports print the date alone.
                lfecha_hora = "Fecha Emisión : " & Today.ToLongDateString
                lfecha_hora += "  ( Selección por fecha "
                If xtipotexto = "D" Then
                    lfecha_hora += "Documento )"
                Else
                    lfecha_hora += "Contable )"
                End If

                Select Case ltipo
                    Case "CXC"
                        ' The opening balance is taken at the start date only; the end date does
                        ' not apply to it.
                        dttSALDO = OBJSCORE.GetSaldoAROPNFIL(xtipotexto, "AR", lcuenta, lcodigo, lnumerodesde, "", lhasnull)
                        If Shis = "Y" Then
                            dttAuxiliar = OBJSCORE.GetAROPNFIL(xtipotexto, "AR", lcuenta, lcodigo, lnumerodesde, lnumerohasta, "", decimales)
                        Else
                            ' Analytic mode makes three calls that differ only in the SQL fragment
                            ' filtering Doctotal. The zero-total set goes into dttAuxiliar itself
                            ' and is passed as the third argument to AnalizaPagosC.
                            dttAuxiliarPos = OBJSCORE.GetAROPNFIL(xtipotexto, "AR", lcuenta, lcodigo, lnumerodesde, lnumerohasta, " Doctotal > 0 ", decimales)
                            dttAuxiliarNeg = OBJSCORE.GetAROPNFIL(xtipotexto, "AR", lcuenta, lcodigo, lnumerodesde, lnumerohasta, " Doctotal < 0 ", decimales)
                            dttAuxiliar = OBJSCORE.GetAROPNFIL(xtipotexto, "AR", lcuenta, lcodigo, lnumerodesde, lnumerohasta, " Doctotal = 0 ", decimales)

                        End If
                    Case "PXC"
                        dttSALDO = OBJSCORE.GetSaldoAPOPNFIL(xtipotexto, "AR", lcuenta, lcodigo, lnumerodesde, "")
                        If Shis = "Y" Then
                            dttAuxiliar = OBJSCORE.GetAPOPNFIL(xtipotexto, "AR", lcuenta, lcodigo, lnumerodesde, lnumerohasta, "")
                        Else
                            ' For suppliers the signs are swapped against the customer case: the
                            ' "Pos" table receives Doctotal < 0 and the "Neg" table Doctotal > 0,
                            ' so AnalizaPagosC gets the supplier sets in the same argument slots
                            ' as the customer ones.
                            dttAuxiliarPos = OBJSCORE.GetAPOPNFIL(xtipotexto, "AR", lcuenta, lcodigo, lnumerodesde, lnumerohasta, " Doctotal < 0 ")
                            dttAuxiliarNeg = OBJSCORE.GetAPOPNFIL(xtipotexto, "AR", lcuenta, lcodigo, lnumerodesde, lnumerohasta, " Doctotal > 0 ")
                            dttAuxiliar = OBJSCORE.GetAPOPNFIL(xtipotexto, "AR", lcuenta, lcodigo, lnumerodesde, lnumerohasta, " Doctotal = 0 ")
                        End If
                End Select

                ' IncorporaSaldosC runs only on a non-empty table. AnalizaPagosC is always called
                ' in analytic mode, even when all three sets are empty, and receives ltipo so it
                ' can tell customers from suppliers.
                If Shis = "Y" Then
                    If dttAuxiliar.Rows.Count <> 0 Then
                        dttAuxiliar = IncorporaSaldosC(dttAuxiliar)
                    End If
                Else
                    dttAuxiliar = AnalizaPagosC(ltipo, dttAuxiliarPos, dttAuxiliarNeg, dttAuxiliar)
                End If


            Case "CXR", "PXR"

                If ltipo = "CXR" Then
                    titulo1 = "AUXILIAR CLIENTES POR RUT-CUENTA"
                Else
                    titulo1 = "AUXILIAR PROVEEDORES POR RUT-CUENTA"
                End If

                If lcodigo2 = "Todos" Or Trim(lcodigo2) = "" Then
                    lcodigo = ""
                Else
                    lcodigo = Trim(lcodigo2)
                End If

                lparams = "Parámetros : Desde el " & ldesde & " al " & lhasta & " -  RUT : "

                If lcodigo = "" Then
                    lparams += "Todos"
                Else
                    lparams += lcodigo
                End If

                If Shis = "Y" Then
                    lparams += " - Tipo : Histórico"
                Else
                    lparams += " - Tipo : Analítico"
                End If

                ' No date-basis suffix is added in the RUT reports.
                lfecha_hora = "Fecha Emisión : " & Today.ToLongDateString

                Select Case ltipo
                    Case "CXR"

                        ' In historical mode the RUT reports use the "ARR1" query mode, and in
                        ' analytic mode "ARR2".
                        dttSALDO = OBJSCORE.GetSaldoAROPNFIL(xtipotexto, "ARR1", lcuenta, lcodigo, lnumerodesde, "", lhasnull)

                        If Shis = "Y" Then
                            ' The extra fragment adds an ORDER BY on Lictradnum, FormatCode,
                            ' Refdate, IntrnMatch, tipo, TransID, so rows reach IncorporaSaldosR
                            ' and AnalizaPagosR sorted by RUT, then account, then date.
                            dttAuxiliar = OBJSCORE.GetAROPNFIL(xtipotexto, "ARR1", lcuenta, lcodigo, lnumerodesde, lnumerohasta, " order by Lictradnum,FormatCode,Refdate,IntrnMatch, tipo, TransID", decimales)
                        Else
                            dttAuxiliarPos = OBJSCORE.GetAROPNFIL(xtipotexto, "ARR2", lcuenta, lcodigo, lnumerodesde, lnumerohasta, " Doctotal > 0 order by Lictradnum,FormatCode,Refdate,IntrnMatch, tipo, TransID", decimales)
                            dttAuxiliarNeg = OBJSCORE.GetAROPNFIL(xtipotexto, "ARR2", lcuenta, lcodigo, lnumerodesde, lnumerohasta, " Doctotal < 0 order by Lictradnum,FormatCode,Refdate,IntrnMatch, tipo, TransID", decimales)
                            dttAuxiliar = OBJSCORE.GetAROPNFIL(xtipotexto, "ARR2", lcuenta, lcodigo, lnumerodesde, lnumerohasta, " Doctotal = 0 order by Lictradnum,FormatCode,Refdate,IntrnMatch, tipo, TransID", decimales)

                        End If
                    Case "PXR"
                        dttSALDO = OBJSCORE.GetSaldoAPOPNFIL(xtipotexto, "ARR1", lcuenta, lcodigo, lnumerodesde, "")
                        If Shis = "Y" Then
                            dttAuxiliar = OBJSCORE.GetAPOPNFIL(xtipotexto, "ARR1", lcuenta, lcodigo, lnumerodesde, lnumerohasta, " order by Lictradnum,FormatCode,Refdate,IntrnMatch, tipo, TransID")
                        Else
                            ' The supplier sign swap here is the same as in PXC: "Pos" holds
                            ' Doctotal < 0 and "Neg" holds Doctotal > 0.
                            dttAuxiliarPos = OBJSCORE.GetAPOPNFIL(xtipotexto, "ARR2", lcuenta, lcodigo, lnumerodesde, lnumerohasta, " Doctotal < 0 order by Lictradnum,FormatCode,Refdate,IntrnMatch, tipo, TransID")
                            dttAuxiliarNeg = OBJSCORE.GetAPOPNFIL(xtipotexto, "ARR2", lcuenta, lcodigo, lnumerodesde, lnumerohasta, " Doctotal > 0 order by Lictradnum,FormatCode,Refdate,IntrnMatch, tipo, TransID")
                            dttAuxiliar = OBJSCORE.GetAPOPNFIL(xtipotexto, "ARR2", lcuenta, lcodigo, lnumerodesde, lnumerohasta, " Doctotal = 0 order by Lictradnum,FormatCode,Refdate,IntrnMatch, tipo, TransID")

                        End If

                End Select

                If Shis = "Y" Then
                    If dttAuxiliar.Rows.Count <> 0 Then
                        dttAuxiliar = IncorporaSaldosR(dttAuxiliar)
                    End If
                Else
                    dttAuxiliar = AnalizaPagosR(ltipo, dttAuxiliarPos, dttAuxiliarNeg, dttAuxiliar)
                End If

            Case "MXC"

                ' The ledger report filters by account only; the code box is read but not used in
                ' this branch.
                titulo1 = "AUXILIAR ANALITICO DE CUENTAS"

                If lcuenta2 = "Todas" Or Trim(lcuenta2) = "" Then
                    lcuenta = ""
                Else
                    lcuenta = Trim(lcuenta2)
                End If

                lparams = "Parámetros : Desde el " & ldesde & " al " & lhasta & " -  Cuenta : "

                If lcuenta = "" Then
                    lparams += "Todas - "
                Else
                    lparams += lcuenta & " - "
                End If

                If Shis = "Y" Then
                    lparams += "Tipo : Histórico"
                Else
                    lparams += "Tipo : Analítico"
                End If

                lfecha_hora = "Fecha Emisión : " & Today.ToLongDateString
                Select Case ltipo
                    Case "MXC"
                        ' The ledger balance and movement queries take no code argument and no
                        ' decimals flag.
                        dttSALDO = OBJSCORE.GetSaldosGLANATRX(xtipotexto, "GL", lcuenta, lnumerodesde, "")

                        If Shis = "Y" Then
                            dttAuxiliar = OBJSCORE.GetGLANATRX(xtipotexto, "GL", lcuenta, lnumerodesde, lnumerohasta, "")
                        Else
                            dttAuxiliarPos = OBJSCORE.GetGLANATRX(xtipotexto, "GL", lcuenta, lnumerodesde, lnumerohasta, " Doctotal > 0 ")
                            dttAuxiliarNeg = OBJSCORE.GetGLANATRX(xtipotexto, "GL", lcuenta, lnumerodesde, lnumerohasta, " Doctotal < 0 ")
                            dttAuxiliar = OBJSCORE.GetGLANATRX(xtipotexto, "GL", lcuenta, lnumerodesde, lnumerohasta, " Doctotal = 0 ")
                        End If

                    Case Else

                End Select

                If Shis = "Y" Then
                    If dttAuxiliar.Rows.Count <> 0 Then
                        dttAuxiliar = IncorporaSaldosG(dttAuxiliar)
                    End If
                Else
                    ' AnalizaPagosG takes no ltipo, since MXC is the only report that reaches it.
                    dttAuxiliar = AnalizaPagosG(dttAuxiliarPos, dttAuxiliarNeg, dttAuxiliar)
                End If
        End Select

        ' A report opens only when the processed table has rows. In historical mode that is the
        ' table returned by the IncorporaSaldos routine; in analytic mode it is the table returned
        ' by the AnalizaPagos routine.
        If dttAuxiliar.Rows.Count <> 0 Then
            Dim f As New Report
            f.dtt = dttAuxiliar
            ' The opening-balance table is handed over in both modes, together with ltipo and the
            ' historical flag, and the report uses them to tell the layouts apart.
            f.dttSALDO = dttSALDO
            f.ltipo = ltipo
            ' excelflag carries the checkbox as "Y" or "N", and Version_bd is always set to "N"
            ' here.
            f.excelflag = lExcel
            f.Historico = Shis
            ' The company heading comes from BranchNombre; the gral_CompnyName value read earlier
            ' into lTituloLib is not passed on.
            f.empresa = BranchNombre
            f.titulo1 = titulo1
            f.titulo2 = lparams
            f.titulo3 = lfecha_hora
            f.Version_bd = "N"
            f.OpenReport()
        Else
            App.MessageBox("Nada en el rango especificado")
        End If

    End Function

#End Region


End Class
