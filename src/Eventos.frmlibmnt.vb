' Drives the frmlibmnt form after each event has been processed, using the shared fields frm,
' modulo and Actualizo. The user first picks an account, either through the Busqueda lookup behind
' cmdcta or by typing it into txtcta, where leaving the field fills txtdes with the account name.
' cmdver then sets the branch and builds the matrix through Crea_Matrix. From that point cmdnew
' adds adjustment rows, cmddelete removes a row, and edits to the amount column recompute the
' txtsala total. cmdOK works in two steps controlled by Actualizo: the first click saves through
' Actualiza_ZLIB and resets the form, and the next click closes it.
Imports System.Data.SqlClient

Partial Public Class Eventos


#Region "ADMINISTRACION DE LIBROS"

    ''' <summary>
    ''' Every branch tests Before_Action = False, so nothing here runs before the event. BubbleEvent
    ''' is never changed here and is only passed on to Crea_Matrix, Actualiza_ZLIB and
    ''' Resetea_Formulario.
    ''' </summary>
    Private Sub Admin_frmlibmnt(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)

        If (pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK) And (pVal.ItemUID = "cmdcta") And (pVal.Before_Action = False) Then
            Dim etcta As SAPbouiCOM.EditText
            Dim codcta As String
            frm = App.Forms.Item("frmlibmnt")
            etcta = frm.Items.Item("txtcta").Specific
            ' Busqueda receives the txtcta and txtano item ids and the "CODCTA1" key, and whatever
            ' string it returns overwrites txtcta.
            codcta = Busqueda(pVal.FormUID, "txtcta", "txtano", "Crear", "CODCTA1", "", "")
            etcta.String = codcta

        ElseIf (pVal.EventType = SAPbouiCOM.BoEventTypes.et_LOST_FOCUS) And (pVal.ItemUID = "txtcta") And (pVal.Before_Action = False) Then
            Dim et, et2 As SAPbouiCOM.EditText
            frm = App.Forms.Item("frmlibmnt")

            et = frm.Items.Item("txtcta").Specific
            et2 = frm.Items.Item("txtdes").Specific
            ' The account name is looked up only when txtcta holds text, so clearing the field
            ' leaves the previous description in txtdes.
            If et.String.ToString <> "" Then
                et2.String = OBJSCORE.GetNombreCuenta(et.String)
            End If
        End If

        '----------------
        If (pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And (pVal.ItemUID = "cmdver") And (pVal.Before_Action = False)) Then
            frm = App.Forms.Item("frmlibmnt")
            Dim cmbranch As SAPbouiCOM.ComboBox
            cmbranch = frm.Items.Item("cmbranch").Specific
            ' The branch chosen in the combo is passed to SetSucursal before the matrix is built.
            SetSucursal(cmbranch.Selected.Value.ToString)

            Dim etcta, ettit As SAPbouiCOM.EditText
            ettit = frm.Items.Item("txtdes").Specific
            etcta = frm.Items.Item("txtcta").Specific

            ' Focus moves to txtano first because SAP Business One refuses to disable the item
            ' that currently has focus, and txtcta is disabled on the next step.
            frm.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            frm.Items.Item("txtcta").Enabled = False

            ' The buttons change only when Crea_Matrix returns True: cmdver is disabled, cmdOK is
            ' enabled and cmdcta is hidden. In module AU, Actualizo becomes True, so the first
            ' cmdOK click only closes the form. Any other module gets the caption Actualizar, and
            ' that first click saves.
            If Crea_Matrix("MLB", FormUID, pVal, BubbleEvent) = True Then
                frm.Items.Item("cmdver").Enabled = False
                frm.Items.Item("cmdOK").Enabled = True
                frm.Items.Item("cmdcta").Visible = False
                If modulo = "AU" Then
                    Actualizo = True
                    Dim bt As SAPbouiCOM.Button
                    bt = frm.Items.Item("cmdOK").Specific
                    bt.Caption = "OK"
                Else
                    Actualizo = False
                    Dim bt As SAPbouiCOM.Button
                    bt = frm.Items.Item("cmdOK").Specific
                    bt.Caption = "Actualizar"
                End If
            End If

        ElseIf (pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And (pVal.ItemUID = "cmdOK") And (pVal.Before_Action = False)) Then
            frm = App.Forms.Item("frmlibmnt")
            ' When Actualizo is True the click only closes the form and clears the flag. Otherwise
            ' the data is saved and the flag is set, so the button becomes a close button
            ' captioned OK.
            If Actualizo Then
                Actualizo = False
                frm.Close()
            Else
                Actualiza_ZLIB(modulo, FormUID, pVal, BubbleEvent)
                Resetea_Formulario(FormUID, pVal, BubbleEvent)
                Actualizo = True
                Dim bt As SAPbouiCOM.Button
                bt = frm.Items.Item("cmdOK").Specific
                bt.Caption = "OK"
                frm.Refresh()
            End If

        ElseIf (pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And (pVal.ItemUID = "cmdnew") And (pVal.Before_Action = False)) Then
            frm = App.Forms.Item("frmlibmnt")
            Dim eta As SAPbouiCOM.EditText
            Dim anno As String
            Dim fecha As Date
            Dim mtx As SAPbouiCOM.Matrix
            eta = frm.Items.Item("txtano").Specific
            anno = eta.String
            fecha = DateSerial(anno, 12, 31)
            mtx = frm.Items.Item("mtx").Specific
            Dim col1, col2, col3, col4, col5 As SAPbouiCOM.Column
            Dim col6 As SAPbouiCOM.Column

            Select Case modulo
                Case "LB"
                    col1 = mtx.Columns.Item("col1")
                    col2 = mtx.Columns.Item("col2")
                    col3 = mtx.Columns.Item("col3")
                    col4 = mtx.Columns.Item("col4")
                    col5 = mtx.Columns.Item("col5")
                    col6 = mtx.Columns.Item("col6")

                    ' The columns are bound to user data sources whose names carry the module
                    ' prefix. The values placed in those sources just before AddRow become the
                    ' contents of the new row.
                    col1.DataBind.SetBound(True, "", "LBcol1")
                    col2.DataBind.SetBound(True, "", "LBcol2")
                    col3.DataBind.SetBound(True, "", "LBcol3")
                    col4.DataBind.SetBound(True, "", "LBcol4")
                    col5.DataBind.SetBound(True, "", "LBcol5")
                    col6.DataBind.SetBound(True, "", "LBcol6")

                    frm.DataSources.UserDataSources.Item("LBcol1").Value = "Ajuste"
                    frm.DataSources.UserDataSources.Item("LBcol2").Value = Today.Date
                    ' col3 gets the next row number. For example, with 3 rows the new row shows 4.
                    frm.DataSources.UserDataSources.Item("LBcol3").Value = mtx.RowCount + 1
                    frm.DataSources.UserDataSources.Item("LBcol4").Value = " "
                    ' The new amount starts at 0, so adding a row leaves the txtsala total
                    ' unchanged until the user types a value.
                    frm.DataSources.UserDataSources.Item("LBcol5").Value = 0
                    frm.DataSources.UserDataSources.Item("LBcol6").Value = "Ajuste Manual"

                    mtx.AddRow(1, mtx.RowCount + 1)

                    ' Clicking col5 of the last row puts the cursor in the new row's amount cell.
                    col5.Cells.Item(mtx.RowCount).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                Case "IM"
                    col1 = mtx.Columns.Item("col1")
                    col2 = mtx.Columns.Item("col2")
                    col3 = mtx.Columns.Item("col3")
                    col4 = mtx.Columns.Item("col4")
                    col5 = mtx.Columns.Item("col5")
                    col6 = mtx.Columns.Item("col6")

                    col1.DataBind.SetBound(True, "", "IMcol1")
                    col2.DataBind.SetBound(True, "", "IMcol2")
                    col3.DataBind.SetBound(True, "", "IMcol3")
                    col4.DataBind.SetBound(True, "", "IMcol4")
                    col5.DataBind.SetBound(True, "", "IMcol5")
                    col6.DataBind.SetBound(True, "", "IMcol6")

                    frm.DataSources.UserDataSources.Item("IMcol1").Value = " "
                    frm.DataSources.UserDataSources.Item("IMcol2").Value = "Ajuste"
                    ' In IM the numeric columns col3 to col5 all start at 0, and the cursor again
                    ' goes to col5.
                    frm.DataSources.UserDataSources.Item("IMcol3").Value = 0
                    frm.DataSources.UserDataSources.Item("IMcol4").Value = 0
                    frm.DataSources.UserDataSources.Item("IMcol5").Value = 0
                    frm.DataSources.UserDataSources.Item("IMcol6").Value = "Ajuste Manual"
                    mtx.AddRow(1, mtx.RowCount + 1)

                    col5.Cells.Item(mtx.RowCount).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                ' Module AU adds no row.
                Case "AU"
            End Select
        ElseIf (pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And (pVal.ItemUID = "cmddelete") And (pVal.Before_Action = False)) Then
            frm = App.Forms.Item("frmlibmnt")
            Dim mtx As SAPbouiCOM.Matrix
            mtx = frm.Items.Item("mtx").Specific
            Dim row, j As Integer
            Dim et As SAPbouiCOM.EditText
            Dim total As Decimal
            row = mtx.RowCount
            j = 1
            ' The scan stops at the first selected row. If no row is selected, j ends at RowCount
            ' + 1 and nothing is deleted.
            While j <= row
                If mtx.IsRowSelected(j) = True Then
                    Exit While
                End If
                j = j + 1
            End While

            If j <= row Then
                mtx.DeleteRow(j)
            End If

            Dim col5 As SAPbouiCOM.Column

            ' The total is rebuilt from col5 over every remaining row and shown with the
            ' "#,##0.00" pattern. For example, 1200.5 and 300 display as "1,500.50".
            col5 = mtx.Columns.Item("col5")
            row = mtx.RowCount
            j = 1
            While j <= row
                et = col5.Cells.Item(j).Specific
                total = total + CDec(et.String)
                j = j + 1
            End While
            et = frm.Items.Item("txtsala").Specific
            et.String = Format(total, "#,##0.00")

        ElseIf (pVal.EventType = SAPbouiCOM.BoEventTypes.et_LOST_FOCUS And (pVal.Before_Action = False)) Then

            ' A lost focus on any item reaches this branch, but only matrix cells in col5 or col6
            ' trigger a recount.
            frm = App.Forms.Item("frmlibmnt")
            If pVal.ItemUID = "mtx" Then
                Dim i As Integer
                Dim mtx As SAPbouiCOM.Matrix
                Dim col5 As SAPbouiCOM.Column
                Dim total As Decimal
                Dim et As SAPbouiCOM.EditText
                Dim et2 As SAPbouiCOM.EditText
                Dim row As Integer
                ' i is reset to 1 before the loop, so the recount adds up all rows rather than
                ' only the edited one.
                i = pVal.Row
                If pVal.ColUID = "col5" Or pVal.ColUID = "col6" Then
                    mtx = frm.Items.Item("mtx").Specific
                    ' Module AU sums col6, and every other module sums col5. In LB and IM, a
                    ' change in col6 therefore recomputes the same col5 total.
                    If modulo = "AU" Then
                        col5 = mtx.Columns.Item("col6")
                    Else
                        col5 = mtx.Columns.Item("col5")
                    End If
                    et2 = frm.Items.Item("txtsala").Specific
                    row = mtx.RowCount
                    i = 1
                    While i <= row
                        et = col5.Cells.Item(i).Specific
                        total = total + CDec(et.String)
                        i = i + 1
                    End While
                    et = frm.Items.Item("txtsala").Specific
                    et.String = Format(total, "#,##0.00")
                End If
            End If
        End If
    End Sub
#End Region
End Class
