' Builds and runs the dialog that prints the inventory and balance book. Carga_Impresion_LIB loads
' the form layout from an .srf XML file in the startup folder, binds the checkboxes and fills the
' defaults. Admin_frmlibPRT handles clicks on that form: the search button fills the account box,
' and OK sets the branch and calls Imprime_LIB. Imprime_LIB reads the form's values, fetches rows
' through OBJSCORE.GetZLIB and passes them to a Report. The handler and the printer both look the
' form up by the id "frmlibPRT", so it must be loaded first.
#Region "Imports"

Imports System
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient

#End Region

Partial Public Class Eventos

#Region "Carga_Impresion_LIB"

  Private Sub Carga_Impresion_LIB(tipo As String)

    Dim xmlstr As New System.Xml.XmlDocument

    Dim fname As String
    Dim frm As SAPbouiCOM.Form
    Dim itm, itm2 As SAPbouiCOM.ComboBox
    Dim stxt, stxtcta, stxtcalc, stxt3 As SAPbouiCOM.EditText
    Dim chk, chk2 As SAPbouiCOM.CheckBox
    Dim csel, titulo As String
    Dim oFolder As SAPbouiCOM.Folder
    Dim igrid As Integer
    Dim btn, btnper As SAPbouiCOM.Button
    Dim dtTemp As New System.Data.DataTable
    Dim dtTemp2 As New System.Data.DataTable
    Dim udb, default_bpc As SAPbouiCOM.DBDataSource
    Try

      fname = Windows.Forms.Application.StartupPath & "\frmlibPRT.srf"
      xmlstr.Load(fname)
      Try
        ' If the batch load throws, the method returns without a message and no form is shown.
        App.LoadBatchActions(xmlstr.InnerXml)
      Catch ex As Exception
        Exit Sub
      End Try


      frm = App.Forms.Item("frmlibPRT")

      ' These data sources must exist before the SetBound calls below, which bind the checkboxes
      ' by these names.
      frm.DataSources.UserDataSources.Add("chkbor", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
      frm.DataSources.UserDataSources.Add("chkexcel", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
      frm.DataSources.UserDataSources.Add("txtano", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)

      stxt = frm.Items.Item("txtano").Specific
      ' The default year is the current year minus one.
      stxt.String = Today.Year - 1

      chk = frm.Items.Item("chkbor").Specific
      chk.DataBind.SetBound(True, "", "chkbor")
      ' With these values, a checked box is stored as "Y" and an unchecked one as "N".
      chk.ValOff = "N"
      chk.ValOn = "Y"
      chk.Checked = True

      chk2 = frm.Items.Item("chkexcel").Specific
      chk2.DataBind.SetBound(True, "", "chkexcel")
      chk2.ValOff = "N"
      chk2.ValOn = "Y"
      chk2.Checked = False

      Dim pic As SAPbouiCOM.PictureBox
      pic = frm.Items.Item("lblexcel").Specific
      pic.Picture = Windows.Forms.Application.StartupPath & "\logoExcel.jpg"
      frm.Title = "Libro Inventario y Balance"

      Dim itm3 As SAPbouiCOM.ComboBox
      itm3 = frm.Items.Item("cmbranch").Specific
      dtTemp = New System.Data.DataTable

      dtTemp = OBJSCORE.GetSucursalesUsuario(UsuarioSap)

      Dim i As Integer
      ' Each branch row adds an entry, with BPLId as the value and NOMBRE as the description. The
      ' first entry is only preselected when at least one row came back.
      For i = 0 To dtTemp.Rows.Count - 1
        itm3.ValidValues.Add(dtTemp.Rows(i)("BPLId").ToString(), dtTemp.Rows(i)("NOMBRE").ToString())
      Next
      If dtTemp.Rows.Count > 0 Then itm3.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)

      ' Unless sBranchActivo is "Y", the branch label and combo are hidden, though the combo stays
      ' enabled.
      If sBranchActivo <> "Y" Then
        frm.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        frm.Items.Item("txtSuc").Visible = False
        frm.Items.Item("cmbranch").Enabled = True
        frm.Items.Item("cmbranch").Visible = False
      End If

      frm.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
      stxtcta = frm.Items.Item("txtcta").Specific
      ' "Todas" is the placeholder for no account filter, and Imprime_LIB reads it that way.
      stxtcta.String = "Todas"


      btnper = frm.Items.Item("cmdcta").Specific
      btnper.Image = Windows.Forms.Application.StartupPath & "\srch2.jpg"

    Catch ex As Exception
      ' On any load error the partly built form is closed, and any error from closing it is
      ' ignored.
      App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message)
      Try
        App.Forms.Item("frmlibPRT").Close()
      Catch
      End Try
      Exit Sub
    End Try

    frm.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

    frm.Visible = True


  End Sub
#End Region
#Region "Admin_frmlibPRT"
  Private Sub Admin_frmlibPRT(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)

    Select Case Tipo
      Case "LIBI"
        ' Only clicks with Before_Action False are handled, so the default click handling has
        ' already run.
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK AndAlso pVal.ItemUID = "cmdcta" AndAlso pVal.Before_Action = False Then
          frm = App.Forms.Item("frmlibPRT")
          Dim stxtcta As SAPbouiCOM.EditText
          stxtcta = frm.Items.Item("txtcta").Specific
          stxtcta.String = Busqueda(pVal.FormUID, "txtcta", "txtano", "Crear", "CODCTA1", "", "")

        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK AndAlso pVal.ItemUID = "cmdOK" AndAlso pVal.Before_Action = False Then
          frm = App.Forms.Item("frmlibPRT")
          Dim cmbsuc2 As SAPbouiCOM.ComboBox
          cmbsuc2 = frm.Items.Item("cmbranch").Specific
          ' The selected branch value is passed to SetSucursal before printing.
          SetSucursal(cmbsuc2.Selected.Value.ToString())
          Imprime_LIB("LIBI", FormUID, pVal, BubbleEvent)
          Actualizo = True
          Dim oBtn As SAPbouiCOM.Button
          oBtn = frm.Items.Item("cmdOK").Specific
          ' The button caption is set back to "OK" after printing.
          oBtn.Caption = "OK"
          frm.Refresh()

        End If

    End Select


  End Sub
#End Region

#Region "Imprime_LIB"
  Private Function Imprime_LIB(ltipo As String, FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer

    Dim frm As SAPbouiCOM.Form
    Dim paran, parancta, parsuc, parbal, calculo, borrador, excelflag As String
    Dim Checkbox As SAPbouiCOM.CheckBox
    Dim Checkbox2 As SAPbouiCOM.CheckBox
    Dim sel As String
    Dim itm As SAPbouiCOM.ComboBox
    Dim igrid As Integer
    Dim btn As SAPbouiCOM.Button
    Dim dtTemp As New System.Data.DataTable
    Dim dtTemp2 As New System.Data.DataTable

    frm = App.Forms.Item("frmlibPRT")

    Try
      Dim txtany As SAPbouiCOM.EditText
      Dim txtctaa As SAPbouiCOM.EditText

      txtany = frm.Items.Item("txtano").Specific
      paran = txtany.String

      txtctaa = frm.Items.Item("txtcta").Specific
      parancta = txtctaa.String

      Checkbox = frm.Items.Item("chkbor").Specific
      ' Each checkbox becomes a "Y" or "N" flag for the report.
      If Checkbox.Checked Then
        borrador = "Y"
      Else
        borrador = "N"
      End If

      Checkbox2 = frm.Items.Item("chkexcel").Specific
      If Checkbox2.Checked Then
        excelflag = "Y"
      Else
        excelflag = "N"
      End If

    Catch ex As Exception
      App.MessageBox(ex.Message)
      Exit Function
    End Try

    Dim empresa = gral_CompnyName

    Dim nro_dec As Integer


    Dim linea As String


    Dim cuentas, cuentas2 As String

    ' "Todas" or an empty box gives an empty filter, which also leaves the second title blank. A
    ' value such as "1.1.01" gives the title "Cuenta : (1.1.01)".
    If parancta = "Todas" Or parancta = "" Then
      cuentas2 = ""
    Else
      cuentas2 = Trim(parancta)
    End If

    Dim titulo1, titulo2, titulo3 As String
    titulo1 = " LIBRO INVENTARIO Y BALANCE (" & paran & ")"

    If cuentas2 = "" Then
      titulo2 = " "
    Else
      titulo2 = "Cuenta : (" & cuentas2 & ")"
    End If
    titulo3 = ""
    Dim cuentas3 As String
    ' The year box must hold a whole number, otherwise a message is shown and nothing is printed.
    Dim anio As Integer
    If Not Integer.TryParse(paran, anio) Then
      App.MessageBox("Año no válido")
      Exit Function
    End If
    ' Rows are fetched for the parsed year, with the account filter when one is given.
    dtTemp = OBJSCORE.GetZLIB(anio, cuentas2)

    ' If no rows come back, a message is shown and no report is opened.
    If dtTemp.Rows.Count <> 0 Then

      Dim act As New Report

      act.dtt = dtTemp
      act.ltipo = ltipo
      act.excelflag = excelflag
      ' The report's company heading comes from Eventos.BranchNombre.
      act.empresa = Eventos.BranchNombre
      act.borrador = borrador
      act.titulo1 = titulo1
      act.titulo2 = titulo2
      act.titulo3 = titulo3
      ' The number of decimals is fixed at zero for this report.
      act.nro_dec = 0
      act.OpenReport()
    Else
      App.MessageBox("Nada en el rango especificado")
    End If


  End Function


#End Region


End Class
