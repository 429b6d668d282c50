' Runs the book report chosen by the class-level Tipo code when the user clicks the OK button on
' the "frmlibro" form. Each branch follows the same sequence: reload the form into the shared frm
' field, pass the selected branch to SetSucursal, call Imprime_Libros with the same code, set the
' shared Actualizo flag, and restore the button caption. Only the "VTA" branch does extra work,
' showing a notice about boletas before printing.
Option Explicit On
Imports System.Data.SqlClient

Partial Public Class Eventos

    ''' <summary>
    ''' pVal is typed Object, so EventType, ItemUID and Before_Action are resolved by late binding
    ''' at run time. FormUID, pVal and BubbleEvent are passed unchanged to Imprime_Libros.
    ''' </summary>
    Private Sub Admin_frmlibro(FormUID As Object, pVal As Object, BubbleEvent As Object)
        ' Tipo is not a parameter, so it must already hold a code before this handler runs. A
        ' value that matches no Case is ignored.
        Select Case Tipo
            Case "COM"
                ' Before_Action = False means the branch runs only after SAP has processed the
                ' click. Because And does not short-circuit, all three tests are evaluated every
                ' time.
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then

                    ' The form is fetched by its fixed unique ID rather than FormUID, so the form
                    ' must be open under "frmlibro".
                    frm = App.Forms.Item("frmlibro")
                    Dim bra As SAPbouiCOM.ComboBox = frm.Items.Item("cmbBran").Specific
                    ' The branch combo is read directly from Selected, so a branch must be chosen
                    ' before OK is clicked. SetSucursal is called before Imprime_Libros, so the
                    ' report sees the new branch.
                    SetSucursal(bra.Selected.Value.ToString)
                    Imprime_Libros("COM", FormUID, pVal, BubbleEvent)
                    ' Actualizo is set only after Imprime_Libros returns.
                    Actualizo = True
                    Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                    ' The caption is forced back to "OK" and the form is refreshed, so the button
                    ' looks the same after every run.
                    oButton.Caption = "OK"
                    frm.Refresh()
                End If

            ' Same sequence as the "COM" branch, but passes "F29" to Imprime_Libros.
            Case "F29"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then

                    frm = App.Forms.Item("frmlibro")
                    Dim bra As SAPbouiCOM.ComboBox = frm.Items.Item("cmbBran").Specific
                    SetSucursal(bra.Selected.Value.ToString)
                    Imprime_Libros("F29", FormUID, pVal, BubbleEvent)
                    Actualizo = True
                    Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                    oButton.Caption = "OK"
                    frm.Refresh()
                End If

            ' Same sequence, passing "HON".
            Case "HON"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then

                    frm = App.Forms.Item("frmlibro")
                    Dim bra As SAPbouiCOM.ComboBox = frm.Items.Item("cmbBran").Specific
                    SetSucursal(bra.Selected.Value.ToString)
                    Imprime_Libros("HON", FormUID, pVal, BubbleEvent)
                    Actualizo = True
                    Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                    oButton.Caption = "OK"
                    frm.Refresh()
                End If
            ' Same sequence, passing "H62".
            Case "H62"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then

                    frm = App.Forms.Item("frmlibro")
                    Dim bra As SAPbouiCOM.ComboBox = frm.Items.Item("cmbBran").Specific
                    SetSucursal(bra.Selected.Value.ToString)
                    Imprime_Libros("H62", FormUID, pVal, BubbleEvent)
                    Actualizo = True
                    Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                    oButton.Caption = "OK"
                    frm.Refresh()
                End If

                '*************Libros VTA*****************
            Case "VTA"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then

                    frm = App.Forms.Item("frmlibro")
                    Dim bra As SAPbouiCOM.ComboBox = frm.Items.Item("cmbBran").Specific
                    SetSucursal(bra.Selected.Value.ToString)
                    ' These two controls exist only for the "VTA" check. Their values are read
                    ' here, but they are not passed to Imprime_Libros.
                    Dim oCheck As SAPbouiCOM.CheckBox = frm.Items.Item("chkbol").Specific
                    Dim oTipo As SAPbouiCOM.ComboBox = frm.Items.Item("cmbtipo").Specific
                    ' The notice appears only when the check box is ticked and the type combo's
                    ' value is "1". For example, ticked with "2" selected prints silently. The
                    ' message box appears before the report runs.
                    If oCheck.Checked = True And oTipo.Selected.Value = "1" Then
                        App.MessageBox("Libro ventas Tributario...incluye Boletas")
                    End If
                    Imprime_Libros("VTA", FormUID, pVal, BubbleEvent)
                    Actualizo = True
                    Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                    oButton.Caption = "OK"
                    frm.Refresh()
                End If

            ' Same sequence, passing "BOL".
            Case "BOL"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then

                    frm = App.Forms.Item("frmlibro")
                    Dim bra As SAPbouiCOM.ComboBox = frm.Items.Item("cmbBran").Specific
                    SetSucursal(bra.Selected.Value.ToString)
                    Imprime_Libros("BOL", FormUID, pVal, BubbleEvent)
                    Actualizo = True
                    Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                    oButton.Caption = "OK"
                    frm.Refresh()
                End If


            ' Same sequence, passing "DIA".
            Case "DIA"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then

                    frm = App.Forms.Item("frmlibro")
                    Dim bra As SAPbouiCOM.ComboBox = frm.Items.Item("cmbBran").Specific
                    SetSucursal(bra.Selected.Value.ToString)
                    Imprime_Libros("DIA", FormUID, pVal, BubbleEvent)
                    Actualizo = True
                    Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                    oButton.Caption = "OK"
                    frm.Refresh()
                End If


            ' Same sequence, passing "NUL". It is the last code handled; any other Tipo value
            ' leaves the click with no effect here.
            Case "NUL"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then

                    frm = App.Forms.Item("frmlibro")
                    Dim bra As SAPbouiCOM.ComboBox = frm.Items.Item("cmbBran").Specific
                    SetSucursal(bra.Selected.Value.ToString)
                    Imprime_Libros("NUL", FormUID, pVal, BubbleEvent)
                    Actualizo = True
                    Dim oButton As SAPbouiCOM.Button = frm.Items.Item("cmdOK").Specific
                    oButton.Caption = "OK"
                    frm.Refresh()
                End If

        End Select

    End Sub

End Class
