' Sets up filtered choose-from-list pickers on several forms and handles events on the frmlibbod
' form. AddChooseFromList attaches pickers by form UID. Admin_frmlibbod routes frmlibbod events.
' The cmdtodas button goes to Selecciona_Bodegas, the cmbBran combo reloads warehouses, and cmdOK
' stores the branch and prints the book named by the class-level Tipo value. The handler shares
' the class-level frm and Actualizo fields and the App object with other code.
Imports SAPbouiCOM
Partial Public Class Eventos

#Region "Variables"

#End Region


    ''' <summary>
    ''' Adds choose-from-list objects to frm by FormUID; a UID not listed gets none. One
    ''' creation-params object is reused, so each Add takes the MultiSelection, ObjectType and
    ''' UniqueID set just before it. A filter is built by adding a condition to that list's
    ''' conditions and passing them back through SetConditions.
    ''' </summary>
    Private Sub AddChooseFromList(ByVal FormUID As String, ByVal frm As SAPbouiCOM.Form)
        Try

            Dim oCFLs As SAPbouiCOM.ChooseFromListCollection = frm.ChooseFromLists
            Dim oCons As SAPbouiCOM.Conditions
            Dim oCon As SAPbouiCOM.Condition
            Dim oCFL As SAPbouiCOM.ChooseFromList
            Dim oCFLCreationParams As SAPbouiCOM.ChooseFromListCreationParams = App.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_ChooseFromListCreationParams)

            Select Case FormUID
                Case "frmlibkar"
                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "52"
                    oCFLCreationParams.UniqueID = "CFL1"
                    oCFL = oCFLs.Add(oCFLCreationParams)
                    oCons = oCFL.GetConditions()
                    oCon = oCons.Add()

                    ' CFL2 on frmlibkar lists object type "64" records only where U_InRev_fg
                    ' equals "Y".
                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "64"
                    oCFLCreationParams.UniqueID = "CFL2"
                    oCFL = oCFLs.Add(oCFLCreationParams)
                    oCons = oCFL.GetConditions()
                    oCon = oCons.Add()
                    oCon.Alias = "U_InRev_fg"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "Y"
                    oCFL.SetConditions(oCons)

                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = 4
                    oCFLCreationParams.UniqueID = "CFL3"
                    oCFL = oCFLs.Add(oCFLCreationParams)
                    oCons = oCFL.GetConditions()
                    oCon.Alias = ""
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_NONE
                    oCon.CondVal = ""
                    oCFL.SetConditions(oCons)

                Case "frmlibmay"
                    oCFLCreationParams.MultiSelection = False
                    ' frmlibmay, frmlibmnt and frmlibPRT each get CFL1 over object type "1",
                    ' limited to rows whose Postable field is "Y".
                    oCFLCreationParams.ObjectType = "1"
                    oCFLCreationParams.UniqueID = "CFL1"
                    oCFL = oCFLs.Add(oCFLCreationParams)
                    oCons = oCFL.GetConditions()
                    oCon = oCons.Add()
                    oCon.Alias = "Postable"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "Y"
                    oCFL.SetConditions(oCons)

                Case "frmlibmnt"
                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "1"
                    oCFLCreationParams.UniqueID = "CFL1"
                    oCFL = oCFLs.Add(oCFLCreationParams)
                    oCons = oCFL.GetConditions()
                    oCon = oCons.Add()
                    oCon.Alias = "Postable"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "Y"
                    oCFL.SetConditions(oCons)

                Case "frmlibPRT"
                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "1"
                    oCFLCreationParams.UniqueID = "CFL1"
                    oCFL = oCFLs.Add(oCFLCreationParams)
                    oCons = oCFL.GetConditions()
                    oCon = oCons.Add()
                    oCon.Alias = "Postable"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "Y"
                    oCFL.SetConditions(oCons)

                Case "frmlibCXC"
                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "1"
                    oCFLCreationParams.UniqueID = "CFL1"
                    oCFL = oCFLs.Add(oCFLCreationParams)
                    oCons = oCFL.GetConditions()
                    oCon = oCons.Add()
                    oCon.Alias = "Postable"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "Y"
                    oCFL.SetConditions(oCons)

                    ' frmlibCXC also gets CFL2 over object type "2", limited to CardType "C".
                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "2"
                    oCFLCreationParams.UniqueID = "CFL2"
                    oCFL = oCFLs.Add(oCFLCreationParams)
                    oCons = oCFL.GetConditions()
                    oCon = oCons.Add()
                    oCon.Alias = "CardType"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "C"
                    oCFL.SetConditions(oCons)
            End Select

            ' Runs after the first Select, so frmlibmay ends with CFL1 and CFL2, both over object
            ' type "1" with the same Postable = "Y" filter. The distinct UniqueID lets both exist
            ' on one form.
            Select Case FormUID
                Case "frmlibmay"
                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "1"
                    oCFLCreationParams.UniqueID = "CFL2"
                    oCFL = oCFLs.Add(oCFLCreationParams)
                    oCons = oCFL.GetConditions()
                    oCFLCreationParams.MultiSelection = False
                    oCon = oCons.Add()
                    oCon.Alias = "Postable"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "Y"
                    oCFL.SetConditions(oCons)
            End Select
        Catch ex As Exception
            ' Any exception skips the remaining Adds for this form and only shows the error text
            ' held in Err.
            MsgBox(Err.Description)
        End Try
    End Sub

    '********************************************************************
    'Manejador de eventos en la pantalla de Libros por Bodega
    '********************************************************************
    Private Sub Admin_frmlibbod(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)

        ' VB's And evaluates every operand, and pVal is late-bound as Object. The handler acts
        ' only after the event (Before_Action False). A cmdtodas click toggles the warehouse
        ' column and ends handling. Every other event goes on to the cmbBran and Tipo checks.
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdtodas" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmlibbod")
            Selecciona_Bodegas(FormUID, pVal, BubbleEvent)
            frm.Refresh()
        Else
            ' Choosing a branch reloads that branch's warehouses through Get_Bodegas_Branch.
            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_COMBO_SELECT And pVal.ItemUID = "cmbBran" And pVal.Before_Action = False Then
                Get_Bodegas_Branch(FormUID, pVal, BubbleEvent)
            End If
            ' Tipo is class-level state set elsewhere and picks the book that cmdOK prints. Any
            ' value other than "VXB" or "BXB" makes cmdOK do nothing here.
            Select Case Tipo
                Case "VXB" '********************************
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
                        frm = App.Forms.Item("frmlibbod")
                        Dim oCmbBran As SAPbouiCOM.ComboBox = frm.Items.Item("cmbBran").Specific
                        ' The selected branch value is handed to SetSucursal before
                        ' Imprime_Libros_por_bodega is called.
                        SetSucursal(oCmbBran.Selected.Value.ToString)

                        Dim chk1 As SAPbouiCOM.CheckBox
                        chk1 = frm.Items.Item("chkbol").Specific
                        Dim oCmbTipo As SAPbouiCOM.ComboBox
                        oCmbTipo = frm.Items.Item("cmbtipo").Specific
                        ' This check only informs the user. With chkbol checked and cmbtipo value
                        ' "1", it says boletas are included, and printing continues in every case.
                        If chk1.Checked = True And oCmbTipo.Selected.Value = "1" Then
                            App.MessageBox("Libro ventas Tributario...incluye Boletas")
                        End If

                        Dim iResultado As Integer
                        iResultado = Imprime_Libros_por_bodega("VXB", FormUID, pVal, BubbleEvent)
                        ' After printing, the class-level Actualizo flag is raised and cmdOK's
                        ' caption is put back to "OK".
                        Actualizo = True
                        Dim btn As SAPbouiCOM.Button
                        btn = frm.Items.Item("cmdOK").Specific
                        btn.Caption = "OK"
                        frm.Refresh()
                    End If
                Case "BXB" '********************************
                    ' "BXB" runs the same sequence as "VXB" without the chkbol/cmbtipo message.
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
                        frm = App.Forms.Item("frmlibbod")
                        Dim oCmbBran As SAPbouiCOM.ComboBox = frm.Items.Item("cmbBran").Specific
                        SetSucursal(oCmbBran.Selected.Value.ToString)
                        Dim iResultado As Integer = Imprime_Libros_por_bodega("BXB", FormUID, pVal, BubbleEvent)
                        Actualizo = True
                        Dim btn As SAPbouiCOM.Button
                        btn = frm.Items.Item("cmdOK").Specific
                        btn.Caption = "OK"
                        frm.Refresh()
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Toggles the Y/N combos in column col3 of matrix mtx. If any row is "Y", every row becomes
    ''' "N"; if none is, every row becomes "Y". For example, rows Y, N, N become N, N, N, and rows
    ''' N, N become Y, Y. With no rows, both loops are skipped. The three parameters are not read.
    ''' </summary>
    Private Sub Selecciona_Bodegas(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)
        Dim objForm As SAPbouiCOM.Form
        Dim oCol As SAPbouiCOM.Column
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oCombo As SAPbouiCOM.ComboBox

        objForm = App.Forms.Item("frmlibbod")
        oMatrix = objForm.Items.Item("mtx").Specific
        oCol = oMatrix.Columns.Item("col3")
        ' Freezing keeps the form from redrawing after each row change until the second loop has
        ' finished.
        objForm.Freeze(True)

        Dim prim_Bodega As Boolean
        ' Matrix rows are 1-based, hence i + 1. The scan stops at the first "Y".
        For i As Integer = 0 To oMatrix.RowCount - 1
            oCombo = oCol.Cells.Item(i + 1).Specific
            If oCombo.Value = "Y" Then
                prim_Bodega = True
                Exit For
            End If
        Next
        ' prim_Bodega stays False only when no row was "Y". psk_ByValue matches the combo entry by
        ' its value, not its description.
        For i As Integer = 0 To oMatrix.RowCount - 1
            If prim_Bodega = False Then
                oCombo = oCol.Cells.Item(i + 1).Specific
                oCombo.Select("Y", SAPbouiCOM.BoSearchKey.psk_ByValue)
            Else
                oCombo = oCol.Cells.Item(i + 1).Specific
                oCombo.Select("N", SAPbouiCOM.BoSearchKey.psk_ByValue)
            End If
        Next
        objForm.Freeze(False)
    End Sub
End Class
