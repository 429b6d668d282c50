' Handles the "frmactcor" form's events. Clicking cmdOK sets the branch from the combo and runs
' Procesa_frmactcor, then sets Actualizo, shows a completion message and closes the form.
' Unchecking chk_transa asks for confirmation first.
Imports System.Data.SqlClient
Imports SAPbouiCOM

Partial Public Class Eventos

    Private Sub Admin_frmactcor(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)
        ' The handler reacts only after the click has been processed, since Before_Action is
        ' False.
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And
            pVal.ItemUID = "cmdOK" And
            pVal.Before_Action = False Then

            frm = App.Forms.Item("frmactcor")
            Dim i As Integer
            Dim cmbranch As SAPbouiCOM.ComboBox = frm.Items.Item("cmbranch").Specific
            ' The branch from the combo's selected value is set before the processing call runs.
            SetSucursal(cmbranch.Selected.Value.ToString)
            i = Procesa_frmactcor(FormUID, pVal, BubbleEvent)
            Actualizo = True

            Dim SbBTProcesar As SAPbouiCOM.Button
            SbBTProcesar = frm.Items.Item("cmdOK").Specific
            SbBTProcesar.Caption = "OK"
            frm.Refresh()

            App.MessageBox("Proceso Contabilización Corrección Monetaria Inventario Finalizado...")
            ' The modal message box must be acknowledged before the form is closed.
            App.Forms.Item("frmactcor").Close()


        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "chk_transa" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmactcor")
            Dim chk_transa As SAPbouiCOM.CheckBox = frm.Items.Item("chk_transa").Specific

            ' The warning appears only when the box has just been cleared.
            If chk_transa.Checked <> True Then
                Dim resultado As Integer
                resultado = App.MessageBox("Cuidado, No verificará la correcta ejecucion del proceso, es recomendable respaldar antes de proceder, Continua ? ", 2, "Si", "No", "")
                ' The second button is "No", so answering No checks the box again.
                If resultado = 2 Then
                    chk_transa.Checked = True
                End If
            End If
        Else

        End If
    End Sub


End Class
