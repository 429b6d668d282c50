' Builds and opens one of five subledger reports (customers or suppliers by account, by RUT, or
' the general ledger analytic) from the filter values on a SAP Business One form. The routine
' reads the form's controls, checks that a chosen account belongs to the requested ledger, and
' turns the checkboxes into "Y"/"N" flags. It then picks the query pair for the report type and
' mode: one query for opening balances, stored in the shared dttSALDO field, and one for detail
' rows. The detail rows pass through the IncorporaSaldos helper for that report type before both
' tables go to a Report object, which renders them.
Option Strict Off
Option Explicit On

Partial Public Class Eventos

#Region "IMPRIME VERSION 2007"
    ''' <summary>
    ''' ltipo selects the report: CXC/PXC group customers or suppliers by account, CXR/PXR group
    ''' them by RUT, and MXC gives the general ledger analytic. The function exits early with a
    ''' message box if the account does not match the ledger or the queries return no rows.
    ''' </summary>
    Private Function Imprime_AuxiliarC_V2007(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim sFechaD As String
        'Variables para la cantidad de decimales de impresion
        Dim Imprime_decimales As Boolean = OBJSCORE.Imprime_decimales

        ' oParam holds the currency flag from chkmone. "Y" titles the second currency column as
        ' the supplier's currency, and "N" titles it as the system currency.
        Dim oParam, oPer, sHistorico, Tit1 As String
        Dim sTit2, sTit3, Sdesde, Shasta As String
        Dim sFecha3, sFecha4 As Date
        Dim oDt As New DataTable
        Dim oDt1 As New DataTable
        Dim ODTRExc As New DataTable
        Dim oDTFinal As New DataTable
        Dim ODTAux2 As New DataTable
        Dim oForm As SAPbouiCOM.Form
        Dim sFechaRep As String
        Dim sFechaD2, sFechaH2 As String
        Dim ocheck, ocheck1, ochkmone As SAPbouiCOM.CheckBox
        Dim otxt, otxt1, otxtNom, otxtCod As SAPbouiCOM.EditText
        Dim ocmb As SAPbouiCOM.ComboBox
        Dim bExcel, sFiltro2, sFiltro3, sPor, sCuenta, sCodigo As String
        ' The form is looked up through pVal.FormUID, so the event's own form is used rather than
        ' the FormUID argument.
        oForm = App.Forms.Item(pVal.FormUID)
        ochkmone = oForm.Items.Item("chkmone").Specific
        ocheck = oForm.Items.Item("chkhis").Specific
        ocheck1 = oForm.Items.Item("chkexcel").Specific
        otxt = oForm.Items.Item("txtdesde").Specific
        otxt1 = oForm.Items.Item("txthasta").Specific
        otxtNom = oForm.Items.Item("txtcta").Specific
        otxtCod = oForm.Items.Item("txtcod").Specific
        Sdesde = otxt.String
        Shasta = otxt1.String
        sCuenta = otxtNom.String
        sCodigo = otxtCod.String
        ocmb = oForm.Items.Item("txtpor").Specific

        ' MXC skips this check because a general ledger account has no customer or supplier ledger
        ' to match. An empty account or "Todas" also skips it, because then there is no single
        ' account to check.
        If ltipo <> "MXC" Then
            If sCuenta <> "" And sCuenta <> "Todas" Then
                Select Case ltipo
                    Case "CXC"
                        ' The second argument is 1 for the customer types and 2 for the supplier
                        ' types, so the lookup searches the matching ledger.
                        oPer = OBJSCORE.GetCuenta_v2007(ltipo, 1, sCuenta)
                    Case "CXR"
                        oPer = OBJSCORE.GetCuenta_v2007(ltipo, 1, sCuenta)
                    Case "PXC"
                        oPer = OBJSCORE.GetCuenta_v2007(ltipo, 2, sCuenta)
                    Case "PXR"
                        oPer = OBJSCORE.GetCuenta_v2007(ltipo, 2, sCuenta)
                End Select

                ' A blank lookup (the engines answer " " for no row) means the account is not of the
                ' chosen ledger type. Stopping here keeps the queries from running on a mismatched account.
                If Trim(oPer) = "" Then
                    App.MessageBox("Cuenta no corresponde al auxiliar seleccionado")
                    Exit Function
                End If
            End If
        End If
        If ocheck.Checked = True Then
            sHistorico = "Y"
        Else
            sHistorico = "N"
        End If
        If ocheck1.Checked = True Then
            bExcel = "Y"
        Else
            bExcel = "N"
        End If
        If ochkmone.Checked = True Then
            oParam = "Y"
        Else
            oParam = "N"
        End If
        sFechaRep = gral_CompnyName
        ' The typed "from" and "to" texts are converted by Getfecha into the date form that the
        ' query methods expect. In analytic mode the converted start date is later replaced.
        sFechaD2 = OBJSCORE.Getfecha(Sdesde)
        sFechaH2 = OBJSCORE.Getfecha(Shasta)

        ' Option Strict Off lets the "to" text be assigned straight to a Date, so the conversion
        ' follows the current culture and fails at run time on unparsable text.
        sFecha4 = Shasta
        sFecha3 = Shasta
        ' sFechaD is the day before the "to" date, written as an ODBC date escape {d'yyyy-mm-dd'}.
        ' If "to" is the first of a month, it becomes the last day of the previous month. The "00"
        ' prefix plus Right keeps the month and day at two digits, so month 3 becomes "003" and
        ' then "03".
        sFecha3 = sFecha3.AddDays(-1)
        Dim sAnio As String = Right("00" & sFecha3.Year, 4)
        Dim sMes As String = Right("00" & sFecha3.Month, 2)
        Dim sDia As String = Right("00" & sFecha3.Day, 2)
        sFechaD = "{d'" & sAnio & "-" & sMes & "-" & sDia & "'}"

        ' "D" selects filtering by document date, and any other value selects filtering by posting
        ' date, as the title text shows.
        sPor = ocmb.Selected.Value
        'Paso los saldos iniciales del reporte de saldos al principio para
        'hacerlos coincidir con estos
        Select Case ltipo
            Case "CXC", "PXC"
                Select Case ltipo
                    Case "CXC"
                        Tit1 = "AUXILIAR CLIENTES POR CUENTA-CLIENTE"
                    Case "PXC"
                        Tit1 = "AUXILIAR PROVEEDORES POR CUENTA-PROVEEDOR"
                End Select
                If sCuenta = "Todas" Or Trim(sCuenta) = "" Then
                    sFiltro2 = ""
                Else
                    sFiltro2 = Trim(sCuenta)
                End If
                If sCodigo = "Todos" Or Trim(sCodigo) = "" Then
                    sFiltro3 = ""
                Else
                    sFiltro3 = Trim(sCodigo)
                End If
                ' Each piece of sTit2 is appended in a fixed order: dates, account, code, type and
                ' currency. The report prints it as one parameter line.
                sTit2 = "Parámetros : Desde el " & Sdesde & " al " & Shasta & " -  Cuenta : "
                If sFiltro2 = "" Then
                    sTit2 = sTit2 & "Todas - Código : "
                Else
                    sTit2 = sTit2 & sFiltro2 & " - Código : "
                End If
                If sFiltro3 = "" Then
                    sTit2 = sTit2 & "Todos"
                Else
                    sTit2 = sTit2 & sFiltro3
                End If
                If sHistorico = "Y" Then
                    sTit2 = sTit2 & " - Tipo : Histórico"
                Else
                    sTit2 = sTit2 & " - Tipo : Analítico"
                End If
                If oParam = "Y" Then
                    sTit2 = sTit2 & " - Moneda Local - Moneda Proveedor"
                Else
                    sTit2 = sTit2 & " - Moneda Local - Moneda Sistema"
                End If

                sTit3 = "Fecha Emisión : " & Today.ToLongDateString
                sTit3 = sTit3 & "  ( Selección por fecha "
                If sPor = "D" Then
                    sTit3 = sTit3 & "Documento )"
                Else
                    sTit3 = sTit3 & "Contable )"
                End If
                Select Case ltipo
                    Case "CXC"
                        'Agrego el reporte de saldos iniciales aqui
                        If sHistorico = "Y" Then
                            dttSALDO = OBJSCORE.GetSaldoAROPNFIL_V2007(sPor, "AR", sFiltro2, sFiltro3, sFechaD2, "", sHistorico)
                            oDt = OBJSCORE.GetAROPNFIL_V2007_HISTORICO(sPor, "AR", sFiltro2, sFiltro3, sFechaD2, sFechaH2, "", Imprime_decimales, sHistorico, sFechaD)
                        Else
                            'Todos los valores de cuenta y saldo inicial corridos
                            sFechaD2 = "{d'1980-01-01'}"
                            dttSALDO = OBJSCORE.GetSaldoAROPNFIL_V2007(sPor, "AR", sFiltro2, sFiltro3, sFechaD2, "", sHistorico)
                            oDt = OBJSCORE.GetAROPNFIL_V2007_ANALITICO(sPor, "AR", sFiltro2, sFiltro3, sFechaD2, sFechaH2, " ", Imprime_decimales, sHistorico, sFechaD)
                        End If
                    Case "PXC"
                        If sHistorico = "Y" Then
                            dttSALDO = OBJSCORE.GetSaldoAPOPNFIL_V2007(sPor, "AP", sFiltro2, sFiltro3, sFechaD2, "", sHistorico)
                            oDt = OBJSCORE.GetAPOPNFIL_V2007_HISTORICO(sPor, "AP", sFiltro2, sFiltro3, sFechaD2, sFechaH2, "", Imprime_decimales, sHistorico, sFechaD)
                        Else
                            'Todos los valores de cuenta y saldo inicial corridos
                            sFechaD2 = "{d'1980-01-01'}"
                            dttSALDO = OBJSCORE.GetSaldoAPOPNFIL_V2007(sPor, "AP", sFiltro2, sFiltro3, sFechaD2, "", sHistorico)
                            oDt = OBJSCORE.GetAPOPNFIL_V2007_ANALITICO(sPor, "AP", sFiltro2, sFiltro3, sFechaD2, sFechaH2, " ", Imprime_decimales, sHistorico, sFechaD)
                        End If
                End Select
                ' The merge runs only when rows exist. Opening balances alone never produce a
                ' report, because the empty check below comes afterwards.
                If oDt.Rows.Count <> 0 Then
                    oDt = IncorporaSaldosC(oDt)
                End If
            Case "CXR", "PXR"
                Select Case ltipo
                    Case "CXR"
                        Tit1 = "AUXILIAR CLIENTES POR RUT-CUENTA"
                    Case "PXR"
                        Tit1 = "AUXILIAR PROVEEDORES POR RUT-CUENTA"
                End Select
                ' The RUT reports filter only by the code field. The account entered on the form
                ' is used only for the ledger check at the top.
                If sCodigo = "Todos" Or Trim(sCodigo) = "" Then
                    sFiltro3 = ""
                Else
                    sFiltro3 = Trim(sCodigo)
                End If

                sTit2 = "Parámetros : Desde el " & Sdesde & " al " & Shasta & " -  RUT : "
                If sFiltro3 = "" Then
                    sTit2 = sTit2 & "Todos"
                Else
                    sTit2 = sTit2 & sFiltro3
                End If
                If sHistorico = "Y" Then
                    sTit2 = sTit2 & " - Tipo : Histórico"
                Else
                    sTit2 = sTit2 & " - Tipo : Analítico"
                End If
                If oParam = "Y" Then
                    sTit2 = sTit2 & " - Moneda Local - Moneda Proveedor"
                Else
                    sTit2 = sTit2 & " - Moneda Local - Moneda Sistema"
                End If

                sTit3 = "Fecha Emisión : " & Today.ToLongDateString

                Select Case ltipo
                    Case "CXR"
                        'Agrego el reporte de saldos iniciales aqui
                        If sHistorico = "Y" Then
                            ' The ARR1/ARR2 and APR1/APR2 group keys request the RUT-grouped
                            ' queries. The order clause sorts by Lictradnum, then FormatCode,
                            ' date, match number, type and transaction, so each RUT's rows for
                            ' each account stay together for IncorporaSaldosR.
                            dttSALDO = OBJSCORE.GetSaldoAROPNFIL_V2007(sPor, "ARR1", sFiltro2, sFiltro3, sFechaD2, "", sHistorico)
                            oDt = OBJSCORE.GetAROPNFIL_V2007_HISTORICO(sPor, "ARR1", sFiltro2, sFiltro3, sFechaD2, sFechaH2, " order by Lictradnum,FormatCode,Refdate,IntrnMatch, tipo, TransID", Imprime_decimales, sHistorico, sFechaD)
                        Else
                            'Todos los valores de cuenta y saldo inicial corridos
                            sFechaD2 = "{d'1980-01-01'}"
                            dttSALDO = OBJSCORE.GetSaldoAROPNFIL_V2007(sPor, "ARR2", sFiltro2, sFiltro3, sFechaD2, "", sHistorico)
                            oDt = OBJSCORE.GetAROPNFIL_V2007_ANALITICO(sPor, "ARR2", sFiltro2, sFiltro3, sFechaD2, sFechaH2, " order by Lictradnum,FormatCode,Refdate,IntrnMatch, tipo, TransID", Imprime_decimales, sHistorico, sFechaD)
                        End If
                    Case "PXR"
                        If sHistorico = "Y" Then
                            dttSALDO = OBJSCORE.GetSaldoAPOPNFIL_V2007(sPor, "APR1", sFiltro2, sFiltro3, sFechaD2, "", sHistorico)
                            oDt = OBJSCORE.GetAPOPNFIL_V2007_HISTORICO(sPor, "APR1", sFiltro2, sFiltro3, sFechaD2, sFechaH2, " order by Lictradnum,FormatCode,Refdate,IntrnMatch, tipo, TransID", Imprime_decimales, sHistorico, sFechaD)
                        Else
                            'Todos los valores de cuenta y saldo inicial corridos
                            sFechaD2 = "{d'1980-01-01'}"
                            dttSALDO = OBJSCORE.GetSaldoAPOPNFIL_V2007(sPor, "APR2", sFiltro2, sFiltro3, sFechaD2, "", sHistorico)
                            oDt = OBJSCORE.GetAPOPNFIL_V2007_ANALITICO(sPor, "APR2", sFiltro2, sFiltro3, sFechaD2, sFechaH2, "  order by Lictradnum,FormatCode,Refdate,IntrnMatch, tipo, TransID", Imprime_decimales, sHistorico, sFechaD)
                        End If
                End Select
                If oDt.Rows.Count <> 0 Then
                    oDt = IncorporaSaldosR(oDt)
                End If
            Case "MXC"
                Tit1 = "AUXILIAR ANALITICO DE CUENTAS"

                If sCuenta = "Todas" Or Trim(sCuenta) = "" Then
                    sFiltro2 = ""
                Else
                    sFiltro2 = Trim(sCuenta)
                End If
                sTit2 = "Parámetros : Desde el " & Sdesde & " al " & Shasta & " -  Cuenta : "
                If sFiltro2 = "" Then
                    sTit2 = sTit2 & "Todas - "
                Else
                    sTit2 = sTit2 & sFiltro2 & " - "
                End If
                If sHistorico = "Y" Then
                    sTit2 = sTit2 & "Tipo : Histórico"
                Else
                    sTit2 = sTit2 & "Tipo : Analítico"
                End If

                sTit3 = "Fecha Emisión : " & Today.ToLongDateString

                Select Case ltipo
                    Case "MXC"
                        If sHistorico = "Y" Then
                            ' The ledger queries take no code filter and no historic flag, only
                            ' the date basis, group "GL", account and dates.
                            dttSALDO = OBJSCORE.GetSaldosGLANATRX_V2007(sPor, "GL", sFiltro2, sFechaD2, "")
                            oDt = OBJSCORE.GetGLANATRX_V2007(sPor, "GL", sFiltro2, sFechaD2, sFechaH2, "")
                        Else
                            'Todos los valores de cuenta y saldo inicial corridos
                            sFechaD2 = "{d'1980-01-01'}"
                            dttSALDO = OBJSCORE.GetSaldosGLANATRX_V2007(sPor, "GL", sFiltro2, sFechaD2, "")
                            ' Analytic ledger detail is given the condition "Doctotal <> 0" in the
                            ' last slot, where the other calls pass empty text.
                            oDt = OBJSCORE.GetGLANATRX_V2007_ANALITICO(sPor, "GL", sFiltro2, sFechaD2, sFechaH2, " Doctotal <> 0 ")
                        End If
                End Select

                If oDt.Rows.Count <> 0 Then
                    oDt = IncorporaSaldosG(oDt)
                End If
        End Select

        ' This check runs after the merge, so it looks at the final detail table, whichever branch
        ' filled it.
        If oDt.Rows.Count = 0 Then
            App.MessageBox("Nada en el rango especificado")
            Exit Function
        End If

        ' dttSALDO is a shared field and not a local, so the Report gets the balances the branch
        ' above just queried. All properties must be set before OpenReport, which is called last.
        Dim cSheet As Report
        cSheet = New Report
        cSheet.dtt = oDt
        cSheet.dttSALDO = dttSALDO
        cSheet.ltipo = ltipo
        cSheet.excelflag = bExcel
        cSheet.Historico = sHistorico
        cSheet.empresa = BranchNombre
        cSheet.titulo1 = Tit1
        cSheet.titulo2 = sTit2
        cSheet.titulo3 = sTit3
        ' Version_bd is fixed to "Y" on this path, which is the version 2007 printing routine.
        cSheet.Version_bd = "Y"
        cSheet.Moneda = oParam
        cSheet.OpenReport()
    End Function
#End Region

End Class
