' Handles item presses on the "frmlibCXC" form for the modes CXC, PXC, CXR, PXR and MXC, read from
' the shared Eventos.Tipo. Pressing cmdOK reads the branch and the RUT-consolidation choice from
' the form. It then starts ProcesaStatusParalelo on a background thread while one of two
' Imprime_AuxiliarC variants runs, and finally clears the thread flag and resets the button
' caption. Presses on cmdcod or cmdcta instead fill txtcod or txtcta with the value returned by
' Busqueda, using a lookup code chosen by mode. Any other mode or event is ignored here.
Imports System.Data.SqlClient
Imports System.Threading
Imports SAPbobsCOM

Partial Public Class Eventos

    ' *******************************************************************
    '// Declaracion de Variables Publicas
    ' *******************************************************************

    ' *******************************************************************
    '// Manejo de Eventos para el formulario de Creacion Libro de Compras/Ventas
    ' *******************************************************************
    Private Sub Admin_frmlibCXC(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)

        Select Case Eventos.Tipo
            Case "CXC", "PXC", "CXR", "PXR", "MXC"

                ' Only the after-action phase of the press is handled, so the form has already
                ' processed the click.
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then


                    ' (29/09/2015) se agrega validacion para remplazar el procedimiento ProcesaStatus para 2007 
                    '              para mejora del performance en hana se debe mantener procesastatus
                    Version_SQL = OBJSCORE.GetVersion_SQL("")
                    Dim bFlag_V2007 As Boolean = False
                    ' Versions above 800000 take the V2007 printing path: 800001 sets the flag,
                    ' while 800000 keeps the general Imprime_AuxiliarC path.
                    If Version_SQL > 800000 Then
                        bFlag_V2007 = True
                    End If

                    '(18/03/2014) Se agrega llamada a sucurales en linea
                    frm = App.Forms.Item("frmlibCXC")
                    Dim c As SAPbouiCOM.ComboBox
                    c = frm.Items.Item("cmbBran").Specific
                    ' This runs outside the Try, so an exception while reading the branch skips
                    ' printing and the caption reset.
                    SetSucursal(c.Selected.Value.ToString)

                    Dim ch As SAPbouiCOM.CheckBox
                    ch = frm.Items.Item("chkrut").Specific
                    If ch.Checked Then
                        ' The checkbox is stored as "Y" or "N" in a shared field rather than
                        ' passed to the printing call.
                        flag_consol_rut = "Y"
                    Else
                        flag_consol_rut = "N"
                    End If

                    ' Revision rendimiento Proceso status
                    Try
                        ' These shared fields name the form the background thread serves and mark
                        ' it active; both are set before Start, so the thread sees them from the
                        ' beginning.
                        threadADO_FormUID = "frmlibCXC"
                        bProcessADOActive = True
                        ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                        ' The apartment state must be set before Start, otherwise setting it
                        ' raises an exception.
                        ProcessADOThread.SetApartmentState(ApartmentState.STA)
                        ProcessADOThread.Start()
                        If bFlag_V2007 = False Then
                            Imprime_AuxiliarC(Eventos.Tipo, FormUID, pVal, BubbleEvent)
                        Else
                            Imprime_AuxiliarC_V2007(Eventos.Tipo, FormUID, pVal, BubbleEvent)
                        End If
                        ' The active flag is cleared once printing returns, and the Catch clears
                        ' it too; the thread is not joined or waited on here.
                        bProcessADOActive = False
                    Catch ex As Exception
                        bProcessADOActive = False
                        App.MessageBox(ex.Message)
                    End Try
                    ' Actualizo is set and the caption restored even when printing raised an
                    ' error.
                    Actualizo = True
                    Dim cmd As SAPbouiCOM.Button
                    cmd = frm.Items.Item("cmdOK").Specific
                    cmd.Caption = "OK"
                    frm.Refresh()
                Else
                    Select Case Eventos.Tipo
                        Case "CXC", "PXC"
                            Dim tipo1 As String
                            ' The code-lookup key depends on mode: CXC uses CODCUS1, PXC uses
                            ' CODVEN1.
                            If Eventos.Tipo = "CXC" Then
                                tipo1 = "CODCUS1"
                            Else
                                tipo1 = "CODVEN1"
                            End If
                            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "cmdcod" And pVal.Before_Action = False Then
                                frm = App.Forms.Item("frmlibCXC")
                                Dim Text1 As SAPbouiCOM.EditText
                                Text1 = frm.Items.Item("txtcod").Specific
                                ' Busqueda receives both target fields and its return value
                                ' overwrites txtcod.
                                Text1.String = Busqueda(pVal.FormUID, "txtcod", "txtcta", "Crear", tipo1, "", "")
                            Else
                                ' The account lookup always uses CODCTA1, whichever of CXC or PXC
                                ' is active.
                                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "cmdcta" And pVal.Before_Action = False Then
                                    frm = App.Forms.Item("frmlibCXC")
                                    Dim Text1 As SAPbouiCOM.EditText
                                    Text1 = frm.Items.Item("txtcta").Specific
                                    Text1.String = Busqueda(pVal.FormUID, "txtcta", "txtcta", "Crear", "CODCTA1", "", "")
                                End If
                            End If

                        ' In these modes only cmdcod is handled; a cmdcta press does nothing.
                        Case "CXR", "PXR"
                            Dim tipo2 As String
                            ' CXR uses CODCUS2 and PXR uses CODVEN2, the second set of lookup
                            ' keys.
                            If Eventos.Tipo = "CXR" Then
                                tipo2 = "CODCUS2"
                            Else
                                tipo2 = "CODVEN2"
                            End If
                            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "cmdcod" And pVal.Before_Action = False Then
                                frm = App.Forms.Item("frmlibCXC")
                                Dim Text1 As SAPbouiCOM.EditText
                                Text1 = frm.Items.Item("txtcod").Specific
                                Text1.String = Busqueda(pVal.FormUID, "txtcod", "txtcta", "Crear", tipo2, "", "")
                            End If

                        ' MXC has only the account button, with the same CODCTA1 lookup as CXC and
                        ' PXC.
                        Case "MXC"

                            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "cmdcta" And pVal.Before_Action = False Then
                                frm = App.Forms.Item("frmlibCXC")
                                Dim Text1 As SAPbouiCOM.EditText
                                Text1 = frm.Items.Item("txtcta").Specific
                                Text1.String = Busqueda(pVal.FormUID, "txtcta", "txtcta", "Crear", "CODCTA1", "", "")

                            End If
                    End Select
                End If
        End Select
    End Sub

End Class
