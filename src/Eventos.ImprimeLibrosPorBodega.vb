' Builds a per-warehouse sales or receipts ledger report from a SAP Business One form, and handles
' the OK button on two balance forms. Imprime_Libros_por_bodega collects the warehouses marked in
' matrix "mtx", reads the date range and option checkboxes, and fetches a DataTable from OBJSCORE.
' It then passes that table and the titles to a Report. The two Admin_ subs branch on the shared
' Tipo value and react only to clicks on cmdOK after the action has run. They pass the branch
' chosen in cmbBran to SetSucursal before printing, then set Actualizo and restore the button
' caption, reusing the shared frm field.
Imports System.Data.SqlClient

Partial Public Class Eventos

    Private Function Imprime_Libros_por_bodega(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer

        Dim desde, hasta, Empresa, checkboxfecha, check_borrador, check_excel, cabecera, pie, Titulo1, Titulo2, Titulo3, desde_ch, hasta_ch, tipo, boleto_boleta As String
        Dim tipo_i As Integer
        Dim oDT_E As System.Data.DataTable = New System.Data.DataTable
        Dim SeleccionoAlMenosUna As Boolean = False

        ' The ListView only carries the selected warehouse codes, each added as a checked item,
        ' into the OBJSCORE queries.
        Dim Lista_Bodegas As New ListView
        Dim row As Integer
        Dim oform As SAPbouiCOM.Form
        Dim etxtdesde, etxthasta As SAPbouiCOM.EditText
        Dim chkbor, chkexcel, chkboleto As SAPbouiCOM.CheckBox
        Dim ocmbtipo As SAPbouiCOM.ComboBox

        oform = App.Forms.Item(pVal.FormUID)

        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oColID As SAPbouiCOM.Column
        Dim oValChk As SAPbouiCOM.Column
        Dim idbode As SAPbouiCOM.EditText
        Dim selbode As SAPbouiCOM.ComboBox
        Dim oItem As ListViewItem

        oMatrix = oform.Items.Item("mtx").Specific
        oColID = oMatrix.Columns.Item("col1")
        oValChk = oMatrix.Columns.Item("col3")

        ' SAP matrix cells are 1-based, so loop index 0..RowCount-1 reads cell row+1; with zero
        ' rows the loop is skipped and the empty-selection message below fires.
        For row = 0 To oMatrix.RowCount - 1

            idbode = oColID.Cells.Item(row + 1).Specific
            selbode = oValChk.Cells.Item(row + 1).Specific

            ' Only rows whose col3 combo holds "Y" are taken; any other value leaves the warehouse
            ' out of the report.
            If selbode.Selected.Value = "Y" Then
                oItem = Lista_Bodegas.Items.Add(idbode.String)
                oItem.Checked = True
            End If
        Next

        ' Stops before reading the other controls, so nothing is queried or opened when no
        ' warehouse is marked.
        If Lista_Bodegas.Items.Count = 0 Then
            App.MessageBox("Debe Seleccionar al menos una Bodega para Generar Informe", 1, "Ok")
            Exit Function
        End If

        chkbor = oform.Items.Item("chkbor").Specific
        chkexcel = oform.Items.Item("chkexcel").Specific
        etxtdesde = oform.Items.Item("txtdesde").Specific
        etxthasta = oform.Items.Item("txthasta").Specific
        chkboleto = oform.Items.Item("chkbol").Specific

        ocmbtipo = oform.Items.Item("cmbtipo").Specific

        desde = etxtdesde.String
        hasta = etxthasta.String

        ' The three checkbox states become "Y"/"N" strings, the form in which they are passed to
        ' the queries and to Report.
        If chkbor.Checked Then
            check_borrador = "Y"
        Else
            check_borrador = "N"
        End If

        If chkexcel.Checked Then
            check_excel = "Y"
        Else
            check_excel = "N"
        End If

        If chkboleto.Checked Then
            boleto_boleta = "Y"
        Else
            boleto_boleta = "N"
        End If
        tipo_i = 0
        Empresa = gral_CompnyName

        ' The Getfecha results feed the queries, while the raw desde and hasta strings are kept
        ' for the report subtitle.
        desde_ch = OBJSCORE.Getfecha(desde)

        hasta_ch = OBJSCORE.Getfecha(hasta)


        ' "VXB" selects the sales book and reads the type combo, so combo value "2" gives tipo_i =
        ' 2; any other ltipo gives the receipts book with tipo_i left at 0, and GetBoletas gets no
        ' receipt flag.
        If ltipo = "VXB" Then
            tipo_i = CInt(ocmbtipo.Selected.Value)
            Titulo1 = " L I B R O   D E   V E N T A S   P O R   B O D E G A"

            ' The shared DocVinculados flag picks the linked-documents query over the plain sales
            ' query; both take the same arguments.
            If DocVinculados Then
                oDT_E = OBJSCORE.GetVentas_vinculados(Lista_Bodegas, desde_ch, hasta_ch, tipo_i, boleto_boleta)
            Else
                oDT_E = OBJSCORE.GetVentas(Lista_Bodegas, desde_ch, hasta_ch, tipo_i, boleto_boleta)
            End If
        Else
            Titulo1 = " L I B R O  d e  B O L E T A S  p o r  B O D E G A"
            oDT_E = OBJSCORE.GetBoletas(Lista_Bodegas, desde_ch, hasta_ch)
        End If

        Titulo2 = "(Desde el : " & desde & "  Hasta el : " & hasta & ")"
        Titulo3 = ""

        ' The report opens only when the query returned rows; an empty result shows a message
        ' instead.
        If oDT_E.Rows.Count <> 0 Then
            Dim oreport As Report = New Report
            With oreport
                .dtt = oDT_E
                .ltipo = ltipo
                .excelflag = check_excel
                ' The report header uses BranchNombre, while Empresa is only assigned and is never
                ' read afterwards.
                .empresa = BranchNombre
                .borrador = check_borrador
                .titulo1 = Titulo1
                .titulo2 = Titulo2
                .titulo3 = Titulo3
                .tipo_inf = tipo_i
                .boleta = boleto_boleta
                .OpenReport()
            End With
        Else
            App.MessageBox("Nada en Rango Especificado", 1, "Ok")
            Exit Function
        End If

    End Function
    ''' <summary>
    ''' Handles only Tipo "BA8" and "BA4", which differ only in the code passed to
    ''' Imprime_Balances_Raltevio; any other Tipo does nothing.
    ''' </summary>
    Private Sub Admin_frmbalancexx(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)

        Select Case Tipo
            Case "BA8"


                ' VB's And evaluates all three tests; together they admit only the after-action
                ' click on cmdOK.
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
                    frm = App.Forms.Item("frmbalancexx")

                    Dim Combo As SAPbouiCOM.ComboBox
                    Combo = frm.Items.Item("cmbBran").Specific

                    ' SetSucursal is called before the print call, with the value selected in
                    ' cmbBran.
                    SetSucursal(Combo.Selected.Value.ToString)

                    Dim Resultado As Integer
                    Resultado = Imprime_Balances_Raltevio("BA8", CStr(FormUID), pVal, BubbleEvent)

                    ' Actualizo is set and the caption is reset to "OK" whatever Resultado holds.
                    Actualizo = True
                    Dim oButton As SAPbouiCOM.Button
                    oButton = frm.Items.Item("cmdOK").Specific
                    oButton.Caption = "OK"
                    frm.Refresh()
                End If

            Case "BA4"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
                    frm = App.Forms.Item("frmbalancexx")

                    Dim Combo As SAPbouiCOM.ComboBox
                    Combo = frm.Items.Item("cmbBran").Specific

                    SetSucursal(Combo.Selected.Value.ToString)

                    Dim Resultado As Integer
                    Resultado = Imprime_Balances_Raltevio("BA4", CStr(FormUID), pVal, BubbleEvent)

                    Actualizo = True
                    Dim oButton As SAPbouiCOM.Button
                    oButton = frm.Items.Item("cmdOK").Specific
                    oButton.Caption = "OK"
                    frm.Refresh()
                End If


        End Select

    End Sub

    ''' <summary>
    ''' Same flow as Admin_frmbalancexx, but it looks up form "frmbalance" and prints through
    ''' Imprime_Balances.
    ''' </summary>
    Private Sub Admin_frmbalance(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)

        Select Case Tipo

            Case "BA8"


                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
                    frm = App.Forms.Item("frmbalance")

                    Dim Combo As SAPbouiCOM.ComboBox
                    Combo = frm.Items.Item("cmbBran").Specific

                    SetSucursal(Combo.Selected.Value.ToString)

                    Dim Resultado As Integer
                    Resultado = Imprime_Balances("BA8", CStr(FormUID), pVal, BubbleEvent)

                    Actualizo = True
                    Dim oButton As SAPbouiCOM.Button
                    oButton = frm.Items.Item("cmdOK").Specific
                    oButton.Caption = "OK"
                    frm.Refresh()
                End If

            ' Identical to the BA8 branch except for the code passed to Imprime_Balances.
            Case "BA4"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
                    frm = App.Forms.Item("frmbalance")

                    Dim Combo As SAPbouiCOM.ComboBox
                    Combo = frm.Items.Item("cmbBran").Specific

                    SetSucursal(Combo.Selected.Value.ToString)

                    Dim Resultado As Integer
                    Resultado = Imprime_Balances("BA4", CStr(FormUID), pVal, BubbleEvent)

                    Actualizo = True
                    Dim oButton As SAPbouiCOM.Button
                    oButton = frm.Items.Item("cmdOK").Specific
                    oButton.Caption = "OK"
                    frm.Refresh()
                End If

        End Select

    End Sub

End Class
