' Builds the warehouse-selection form shown as "Libro de Ventas por Bodega" or "Libro de Boletas
' por Bodega", and refills its warehouse list for a chosen branch. Carga_por_Bodega loads the
' layout from an .srf file next to the executable. It binds the controls to user data sources,
' fills the branch combo and the matrix of @ZWHS1 rows flagged U_LvBodFg = 'Y', then sets the
' title from tipo and shows the form. Get_Bodegas_Branch finds the same form by its UID
' "frmlibbod" and rebuilds the matrix, narrowed to the selected branch. It depends on the column
' bindings and Y/N values that Carga_por_Bodega set up first.
Imports System.Xml

Partial Public Class Eventos

    ''' <summary>
    ''' tipo "VXB" shows the boleta checkbox and book-type combo and gets the sales title. "BXB"
    ''' hides them and gets the boletas title. Any other value also hides them and keeps whatever
    ''' title the layout file gives.
    ''' </summary>
    Private Sub Carga_por_Bodega(tipo As String)
        Dim miXml As New XmlDocument
        Dim sRutaXml As String

        Dim oDtBodegas As New DataTable
        ' The two queries differ only in quoting: SQL Server brackets the table name, while the
        ' other engine needs table and column names in double quotes.
        If Generales.Motor = "SQL" Then
            oDtBodegas = OBJSCORE.GetUnaTabla("[@ZWHS1]", "U_LvBodFg = 'Y'")
        Else
            oDtBodegas = OBJSCORE.GetUnaTabla("@ZWHS1", """U_LvBodFg"" = 'Y'")
        End If

        ' This check runs before the form is loaded, so when no warehouse is flagged no form is
        ' created at all.
        If oDtBodegas.Rows.Count = 0 Then
            App.MessageBox("No Hay Bodegas Asignadas a Libro, Verifique ...", 1, "Ok")
            Exit Sub
        End If

        Dim oform As SAPbouiCOM.Form

        Try
            sRutaXml = System.Windows.Forms.Application.StartupPath & "\frmlibbod.srf"
            miXml.Load(sRutaXml)

            Try
                ' If the batch load fails, the message is shown and the method returns.
                App.LoadBatchActions(miXml.InnerXml)

            Catch ex As Exception
                App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok")
                Exit Sub
            End Try

            ' oform is assigned only here, after the batch load. An error while reading the file
            ' therefore leaves it Nothing, and the outer Catch closes nothing.
            oform = App.Forms.Item("frmlibbod")

            ' These sources must exist before the SetBound calls below refer to them by UID.
            oform.DataSources.UserDataSources.Add("chkbor", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oform.DataSources.UserDataSources.Add("chkexcel", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oform.DataSources.UserDataSources.Add("chkbol", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oform.DataSources.UserDataSources.Add("txtdesde", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oform.DataSources.UserDataSources.Add("txthasta", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oform.DataSources.UserDataSources.Add("cmbtipo", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oform.DataSources.UserDataSources.Add("lbltipo", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oform.DataSources.UserDataSources.Add("cmbBran", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)

            Dim txtdesde As SAPbouiCOM.EditText = oform.Items.Item("txtdesde").Specific
            Dim txthasta As SAPbouiCOM.EditText = oform.Items.Item("txthasta").Specific

            txtdesde.DataBind.SetBound(True, "", "txtdesde")
            txthasta.DataBind.SetBound(True, "", "txthasta")

            ' An EditText bound to a dt_DATE source takes its value as yyyyMMdd, so both ends of
            ' the range start on today.
            txtdesde.Value = Format(Today, "yyyyMMdd")
            txthasta.Value = Format(Today, "yyyyMMdd")


            Dim chkbor As SAPbouiCOM.CheckBox = oform.Items.Item("chkbor").Specific
            chkbor.DataBind.SetBound(True, "", "chkbor")
            ' ValOn and ValOff set what the bound source holds: "Y" when checked, "N" when not.
            chkbor.ValOff = "N"
            chkbor.ValOn = "Y"
            chkbor.Checked = True

            Dim chkexcel As SAPbouiCOM.CheckBox = oform.Items.Item("chkexcel").Specific
            chkexcel.DataBind.SetBound(True, "", "chkexcel")
            chkexcel.ValOff = "N"
            chkexcel.ValOn = "Y"
            chkexcel.Checked = False

            Dim cmbtipo As SAPbouiCOM.ComboBox = oform.Items.Item("cmbtipo").Specific
            Dim cmbBran As SAPbouiCOM.ComboBox = oform.Items.Item("cmbBran").Specific
            Dim oDt As New DataTable
            ' Each branch row supplies BPLId as the combo value and NOMBRE as the shown text. The
            ' first entry is selected only at the end of the Try, after the matrix is filled.
            oDt = OBJSCORE.GetSucursalesUsuario(UsuarioSap)
            For i = 0 To oDt.Rows.Count - 1
                cmbBran.ValidValues.Add(oDt.Rows(i)("BPLId").ToString(), oDt.Rows(i)("NOMBRE").ToString())
            Next
            ' Without active branches, the branch label and combo are hidden and focus moves to
            ' the start date.
            If sBranchActivo <> "Y" Then
                oform.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                oform.Items.Item("txtSuc").Visible = False
                oform.Items.Item("cmbBran").Visible = False
            End If
            Dim chkbol As SAPbouiCOM.CheckBox = oform.Items.Item("chkbol").Specific
            chkbol.DataBind.SetBound(True, "", "chkbol")
            chkbol.ValOff = "N"
            chkbol.ValOn = "Y"
            chkbol.Checked = False

            If tipo = "VXB" Then
                oform.Items.Item("chkbol").Visible = True
                oform.Items.Item("cmbtipo").Visible = True
                oform.Items.Item("lbltipo").Visible = True

                ' Only the sales book offers a type choice, and "1" is preselected.
                cmbtipo.ValidValues.Add("1", "Tributario")
                cmbtipo.ValidValues.Add("2", "Financiero")

                cmbtipo.Select("1", SAPbouiCOM.BoSearchKey.psk_ByValue)
            Else
                oform.Items.Item("chkbol").Visible = False
                oform.Items.Item("cmbtipo").Visible = False
                oform.Items.Item("lbltipo").Visible = False
            End If


            ' col3 holds the per-warehouse Y/N flag and shows "Si"/"No" because DisplayDesc is
            ' set.
            oform.DataSources.UserDataSources.Add("col1", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oform.DataSources.UserDataSources.Add("col2", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oform.DataSources.UserDataSources.Add("col3", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)

            Dim oMatrix As SAPbouiCOM.Matrix
            oMatrix = oform.Items.Item("mtx").Specific

            Dim oColumn As SAPbouiCOM.Column
            Dim oColumn2 As SAPbouiCOM.Column
            Dim oColumn3 As SAPbouiCOM.Column
            oColumn = oMatrix.Columns.Item("col1")
            oColumn2 = oMatrix.Columns.Item("col2")
            oColumn3 = oMatrix.Columns.Item("col3")
            oColumn.DataBind.SetBound(True, "", "col1")
            oColumn2.DataBind.SetBound(True, "", "col2")
            oColumn3.DataBind.SetBound(True, "", "col3")

            oColumn3.ValidValues.Add("Y", "Si")
            oColumn3.ValidValues.Add("N", "No")
            oColumn3.DisplayDesc = True

            Dim lblexcel As SAPbouiCOM.PictureBox = oform.Items.Item("lblexcel").Specific

            lblexcel.Picture = System.Windows.Forms.Application.StartupPath & "\logoExcel.jpg"
            oMatrix.AutoResizeColumns()

            Dim Edt_Cod As SAPbouiCOM.EditText
            Dim Edt_Name As SAPbouiCOM.EditText
            Dim cmb_chk As SAPbouiCOM.ComboBox

            ' Matrix rows are 1-based, so data row i goes into cell i + 1; for example, the first
            ' warehouse (row 0) fills matrix row 1. Every flag starts at "N", so no warehouse is
            ' included until the user changes it.
            For i As Integer = 0 To oDtBodegas.Rows.Count - 1
                oMatrix.AddRow(1)

                Edt_Cod = oColumn.Cells.Item(i + 1).Specific
                Edt_Cod.String = oDtBodegas.Rows(i)("Code")

                Edt_Name = oColumn2.Cells.Item(i + 1).Specific
                Edt_Name.String = oDtBodegas.Rows(i)("name")

                cmb_chk = oColumn3.Cells.Item(i + 1).Specific
                cmb_chk.Select("N", SAPbouiCOM.BoSearchKey.psk_ByValue)

            Next

            ' Index 0 selects the first branch returned; with no branches the combo stays empty.
            If oDt.Rows.Count > 0 Then
                cmbBran.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If

        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok")

            If oform IsNot Nothing Then oform.Close()
            Exit Sub
        End Try

        ' Titles are set outside the main Try, so a failure here closes the form through its own
        ' handler.
        Select Case tipo
            Case "VXB"
                Try
                    oform.Title = "Libro de Ventas por Bodega"


                Catch ex As Exception
                    App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok")
                    App.Forms.Item("frmlibbod").Close()
                    Exit Sub
                End Try
            Case "BXB"
                Try
                    oform.Title = "Libro de Boletas por Bodega"

                Catch ex As Exception
                    App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok")
                    oform.Close()
                    Exit Sub
                End Try
        End Select


        ' The form is made visible last, once all controls and rows are set, with focus on the
        ' start date.
        oform.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        oform.Visible = True
    End Sub

    Private Sub Get_Bodegas_Branch(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)
        Try
            frm = App.Forms.Item("frmlibbod")
            Dim cmbBran As SAPbouiCOM.ComboBox = frm.Items.Item("cmbBran").Specific
            ' Freeze stops redrawing while the matrix is cleared and refilled. The Finally
            ' unfreezes on every way out, including the early Exit Sub when nothing matches.
            frm.Freeze(True)
            Dim matrixLib As SAPbouiCOM.Matrix = frm.Items.Item("mtx").Specific
            matrixLib.Clear()
            Dim oDtBodegas As New DataTable
            If Generales.Motor = "SQL" Then
                ' "-1" stands for all branches. Any other value is appended unquoted as a number:
                ' for example, value 2 gives "U_LvBodFg = 'Y' AND U_BPLId = 2 ".
                If cmbBran.Selected.Value = "-1" Then
                    oDtBodegas = OBJSCORE.GetUnaTabla("[@ZWHS1]", "U_LvBodFg = 'Y'")
                Else
                    oDtBodegas = OBJSCORE.GetUnaTabla("[@ZWHS1]", "U_LvBodFg = 'Y' AND " & "U_BPLId" & " = " & cmbBran.Selected.Value & " ")
                End If
            Else
                If cmbBran.Selected.Value = "-1" Then
                    oDtBodegas = OBJSCORE.GetUnaTabla("@ZWHS1", """U_LvBodFg"" = 'Y'")
                Else
                    oDtBodegas = OBJSCORE.GetUnaTabla("@ZWHS1", """U_LvBodFg"" = 'Y' AND " & """U_BPLId""" & " = " & cmbBran.Selected.Value & " ")
                End If

            End If

            ' The matrix was already cleared above, so it stays empty after this message.
            If oDtBodegas.Rows.Count = 0 Then
                App.MessageBox("No Hay Bodegas Asignadas a Libro, Verifique ...", 1, "Ok")
                Exit Sub
            End If
            Dim oColumn As SAPbouiCOM.Column = matrixLib.Columns.Item("col1")
            Dim oColumn2 As SAPbouiCOM.Column = matrixLib.Columns.Item("col2")
            Dim oColumn3 As SAPbouiCOM.Column = matrixLib.Columns.Item("col3")
            ' The column bindings and col3's valid values carry over from Carga_por_Bodega; only
            ' the description display and column widths are applied again.
            oColumn3.DisplayDesc = True
            matrixLib.AutoResizeColumns()
            Dim Edt_Cod As SAPbouiCOM.EditText
            Dim Edt_Name As SAPbouiCOM.EditText
            Dim cmb_chk As SAPbouiCOM.ComboBox
            ' The loop fills rows as in Carga_por_Bodega. Every flag is reset to "N", so choices
            ' made before a branch change are lost.
            For i = 0 To oDtBodegas.Rows.Count - 1
                matrixLib.AddRow(1)

                Edt_Cod = oColumn.Cells.Item(i + 1).Specific
                Edt_Cod.String = oDtBodegas.Rows(i)("Code")

                Edt_Name = oColumn2.Cells.Item(i + 1).Specific
                Edt_Name.String = oDtBodegas.Rows(i)("name")

                cmb_chk = oColumn3.Cells.Item(i + 1).Specific
                cmb_chk.Select("N", SAPbouiCOM.BoSearchKey.psk_ByValue)
            Next
            frm.Freeze(False)
        Catch ex As Exception
            frm.Freeze(False)
            App.MessageBox("No se pudo Cargar Bodegas" & vbCrLf & vbCrLf & ex.Message, 1, "Ok")
        Finally
            frm.Freeze(False)
        End Try
    End Sub
End Class
