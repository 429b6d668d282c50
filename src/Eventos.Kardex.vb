' Builds and drives the Kardex ledger form in the SAP Business One UI. Carga_Kardex loads the form
' layout from an XML file beside the executable, binds its date and checkbox controls, fills
' default values and the branch combo, and shows or hides the warehouse filter according to
' gral_pricesys. Admin_frmlibkar then handles clicks on that form while Tipo is "KAR": OK passes
' the chosen branch to SetSucursal and calls Imprime_Kardex, and the three search buttons fill
' their text fields from Busqueda. Both methods find controls by fixed uids, so the layout file
' must define every uid used here.
Imports SAPbouiCOM
Imports System.Xml
Imports System.Data
Imports SAPbobsCOM

Partial Public Class Eventos
#Region "Sobrecarga Libros"
    Private Sub Carga_Kardex(ByVal tipo As String)
        Dim oXML As New XmlDocument
        Dim stPath As String
        Dim oForm As SAPbouiCOM.Form

        ' CostoPorBodega is True only when gral_pricesys is exactly "Y"; any other value,
        ' including an empty one, gives the per-company layout.
        If gral_pricesys = "Y" Then
            CostoPorBodega = True
        Else
            CostoPorBodega = False
        End If
        ' Any failure during setup shows the message, tries to close the form and returns, so a
        ' half-built form does not stay open.
        Try
            stPath = System.Windows.Forms.Application.StartupPath & "\frmlibkar.srf"
            oXML.Load(stPath)
            ' If the batch load fails, for example because the form cannot be created, the message
            ' is shown and the method returns with no form.
            Try : App.LoadBatchActions(oXML.InnerXml) : Catch ex As Exception : App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message) : Exit Sub : End Try

            Dim oItem As SAPbouiCOM.Item
            Dim oEdit As SAPbouiCOM.EditText
            Dim oEditDesde As SAPbouiCOM.EditText
            Dim oEditHasta As SAPbouiCOM.EditText
            Dim oEditgrupo As SAPbouiCOM.EditText
            Dim oEditbodega As SAPbouiCOM.EditText
            Dim oEditItem As SAPbouiCOM.EditText
            Dim oChkbox As SAPbouiCOM.CheckBox
            Dim oChkboxExcel As SAPbouiCOM.CheckBox
            Dim oChkboxCtble As SAPbouiCOM.CheckBox
            Dim oFilter As Object
            Dim VVArtDsc, VVArtHst, VVsGrpDsc, VVsGrpHst, VVbodDsc, VVbodHst As String
            Dim VVitmDsc, VVitmHst, VVitmGrp, VVitmCstm, VVitmMnfc, VVitmBod As String
            Dim BTN As SAPbouiCOM.Button
            Dim oCombo As SAPbouiCOM.ComboBox
            ' The batch load creates the form under the uid "frmlibkar", and every later lookup
            ' depends on that uid.
            oForm = App.Forms.Item("frmlibkar")

            ' The data sources must exist before SetBound refers to them by name. A missing source
            ' would throw into the Catch below.
            oForm.DataSources.UserDataSources.Add("chkbor", BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chkexcel", BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chkctble", BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("txtdesde", BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("txthasta", BoDataType.dt_DATE, 254)

            oEditDesde = oForm.Items.Item("txtdesde").Specific
            oEditHasta = oForm.Items.Item("txthasta").Specific

            oEditDesde.DataBind.SetBound(True, "", "txtdesde")
            oEditHasta.DataBind.SetBound(True, "", "txthasta")

            ' Date fields bound to dt_DATE take their value as yyyyMMdd, so both dates start at
            ' today and the first range covers a single day.
            oEditDesde.Value = Format(Today, "yyyyMMdd")
            oEditHasta.Value = Format(Today, "yyyyMMdd")

            oEditGrupo = oForm.Items.Item("txtgrupo").Specific
            oEditBodega = oForm.Items.Item("txtbodega").Specific
            oEditItem = oForm.Items.Item("txtitem").Specific

            oChkbox = oForm.Items.Item("chkbor").Specific
            oChkbox.DataBind.SetBound(True, "", "chkbor")
            ' ValOn and ValOff set the text written to the bound source, "Y" when checked and "N"
            ' when not. The Checked value below then sets the starting state.
            oChkbox.ValOff = "N"
            oChkbox.ValOn = "Y"
            oChkbox.Checked = True

            oChkboxExcel = oForm.Items.Item("chkexcel").Specific
            oChkboxExcel.DataBind.SetBound(True, "", "chkexcel")
            oChkboxExcel.ValOff = "N"
            oChkboxExcel.ValOn = "Y"
            oChkboxExcel.Checked = False

            oChkboxCtble = oForm.Items.Item("chkctble").Specific
            oChkboxCtble.DataBind.SetBound(True, "", "chkctble")
            oChkboxCtble.ValOff = "N"
            oChkboxCtble.ValOn = "Y"
            oChkboxCtble.Checked = True

            oForm.Title = "Libro Kardex de Existencias"
            ' These texts stay in the fields until a search button puts a returned value there.
            oEditBodega.String = "Todas"
            oEditItem.String = "Todos"
            oEditGrupo.String = "Todos"

            Dim oPict As SAPbouiCOM.PictureBox
            oPict = oForm.Items.Item("lblexcel").Specific
            oPict.Picture = System.Windows.Forms.Application.StartupPath & "\logoExcel.jpg"

            BTN = oForm.Items.Item("cmdgrupo").Specific
            BTN.Image = System.Windows.Forms.Application.StartupPath & "\srch2.jpg"
            BTN = oForm.Items.Item("cmdbod").Specific
            BTN.Image = System.Windows.Forms.Application.StartupPath & "\srch2.jpg"
            BTN = oForm.Items.Item("cmditem").Specific
            BTN.Image = System.Windows.Forms.Application.StartupPath & "\srch2.jpg"

            ' Each branch row adds one entry, with the value taken from BPLId and the description
            ' from NOMBRE. The first entry is selected only when there is at least one row.
            oCombo = oForm.Items.Item("cmbBran").Specific
            Dim oDt As New System.Data.DataTable
            oDt = OBJSCORE.GetSucursalesUsuario(UsuarioSap)
            Dim Iter As Integer
            For Iter = 0 To oDt.Rows.Count - 1
                oCombo.ValidValues.Add(oDt.Rows(Iter).Item("BPLId").ToString, oDt.Rows(Iter).Item("NOMBRE").ToString)
            Next
            If oDt.Rows.Count > 0 Then
                oCombo.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If

            ' When branches are not active, focus moves to the start date first, so neither item
            ' being hidden has focus.
            If sBranchActivo <> "Y" Then
                oForm.Items.Item("txtdesde").Click(BoCellClickType.ct_Regular)
                oForm.Items.Item("txtSuc").Visible = False
                oForm.Items.Item("cmbBran").Visible = False
            End If

        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message)
            Try : App.Forms.Item("frmlibkar").Close() : Catch : End Try
            Exit Sub
        End Try

        ' This block runs after setup, so its title replaces the one set earlier. When
        ' CostoPorBodega is False, the warehouse field, its label and its search button are
        ' hidden.
        Try
            If CostoPorBodega = False Then
                oForm.Items.Item("txtbodega").Visible = False
                oForm.Items.Item("lblbodega").Visible = False
                oForm.Items.Item("cmdbod").Visible = False
                oForm.Title = "Libro Kardex (por Empresa)"
            Else
                oForm.Items.Item("txtbodega").Visible = True
                oForm.Items.Item("lblbodega").Visible = True
                oForm.Items.Item("cmdbod").Visible = True
                oForm.Title = "Libro Kardex (por Bodega)"
            End If

        Catch ex As Exception
            App.MessageBox(" Error :" & vbNewLine & ex.Message)
            App.Forms.Item("frmlibkar").Close()
            Exit Sub
        End Try

        ' Focus goes to the start date before the form becomes visible, so the user starts on that
        ' field.
        oForm.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Visible = True
        Exit Sub

    End Sub

    ''' <summary>
    ''' Dispatch uses the shared Tipo, not a parameter. The parameters are untyped, so members of
    ''' pVal are resolved late-bound. Only after-action clicks on the four listed buttons are
    ''' handled.
    ''' </summary>
    Private Sub Admin_frmlibkar(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)
        Select Case Tipo
            Case "KAR"
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then

                    frm = App.Forms.Item("frmlibkar")
                    Dim oCmbBranch As SAPbouiCOM.ComboBox
                    oCmbBranch = frm.Items.Item("cmbBran").Specific
                    ' The selected BPLId goes to SetSucursal before Imprime_Kardex is called, so
                    ' keep this order.
                    SetSucursal(oCmbBranch.Selected.Value.ToString)
                    Imprime_Kardex("KAR", FormUID, pVal, BubbleEvent)
                    ' After the report call, Actualizo is set and the button caption goes back to
                    ' "OK".
                    Actualizo = True
                    Dim boton As SAPbouiCOM.Button
                    boton = frm.Items.Item("cmdOK").Specific
                    boton.Caption = "OK"
                    frm.Refresh()
                ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdgrupo" And pVal.Before_Action = False Then

                    frm = App.Forms.Item("frmlibkar")
                    Dim oEditGrupo As SAPbouiCOM.EditText
                    oEditGrupo = frm.Items.Item("txtgrupo").Specific
                    ' Busqueda receives the field to fill, the next field, the mode "Crear" and a
                    ' query code, and its return value replaces the group text.
                    oEditGrupo.String = Busqueda(pVal.FormUID, "txtgrupo", "txtbodega", "Crear", "CODGRP1", "", "")

                ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmdbod" And pVal.Before_Action = False Then

                    frm = App.Forms.Item("frmlibkar")
                    Dim oEditBodega As SAPbouiCOM.EditText
                    oEditBodega = frm.Items.Item("txtbodega").Specific
                    oEditBodega.String = Busqueda(pVal.FormUID, "txtbodega", "txtitem", "Crear", "CODBOD1", "", "")

                ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "cmditem" And pVal.Before_Action = False Then

                    frm = App.Forms.Item("frmlibkar")
                    Dim oEditItem As SAPbouiCOM.EditText
                    oEditItem = frm.Items.Item("txtitem").Specific
                    ' The item search passes "txtitem" as both the field to fill and the next
                    ' field.
                    oEditItem.String = Busqueda(pVal.FormUID, "txtitem", "txtitem", "Crear", "CODITM1", "", "")

                Else
                    ' Every other event or phase leaves the form unchanged.
                    Exit Sub
                End If
        End Select
    End Sub
#End Region

End Class
