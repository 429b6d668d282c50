Imports System.Data.SqlClient
Imports System.Math

Partial Public Class Eventos

	Private Sub Admin_frmcorpt(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)
		' Acts only after the click on cmdOK has been handled (Before_Action False); every other
		' event on this form falls through to the empty Else.
		If (pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK) And (pVal.ItemUID = "cmdOK") And (pVal.Before_Action = False) Then
			frm = App.Forms.Item("frmcorpt")
			Dim cmbranch As SAPbouiCOM.ComboBox = frm.Items.Item("cmbranch").Specific
			' The branch picked in the combo is set first, so the correction below runs against
			' it.
			SetSucursal(cmbranch.Selected.Value.ToString)
			' Starts the correction with the mode code "COR".
			Dim i As Integer = Inicia_correccion_Pt("COR", FormUID, pVal, BubbleEvent)
			Actualizo = True
			Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
			oButton.Caption = "OK"
			frm.Refresh()
			App.MessageBox("Proceso Corrección Productos Terminados Finalizado", 1, "Ok")
			' The form closes only after the modal message box is dismissed.
			App.Forms.Item("frmcorpt").Close()
		Else
		End If
	End Sub

End Class
